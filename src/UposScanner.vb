Imports Microsoft.PointOfService
Imports System.Text

Public Class UposScanner
    Implements IDisposable

    Private ScanObjName As String
    Public ScanObject As Scanner
    Private ErrorLogPath As String = Nothing
    Public LastDataReading As String
    Public Event DataRead()
    Public ReadCount As Integer = 0
    Public Sub New(ByVal oScanner As String, Optional ByVal ErrorPath As String = Nothing)

        Dim PosExplorerObj As PosExplorer

        ' Set the scanner device name, error objects and logging locations in the system
        ScanObjName = oScanner

        PosExplorerObj = New PosExplorer

        ' If logging location is set in the calling system then use it.
        If Not String.IsNullOrEmpty(ErrorPath) Then
            ErrorLogPath = ErrorPath
        End If
        ScanObject = Nothing

        ' Locate the scanner device based on the configuration setting
        ' passed in the constructor
        Try
            For Each DeviceInfo In PosExplorerObj.GetDevices("Scanner")
                ' The match ignores case. If no device matches, ScanObject stays Nothing, Open
                ' below fails, and that failure is logged.
                If DeviceInfo.ServiceObjectName.ToLower = ScanObjName.ToLower Then
                    ScanObject = PosExplorerObj.CreateInstance(DeviceInfo)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' A failed device search is logged and leaves ScanObject Nothing.
            ErrorLog(ex, "UPOSObjectNewLD", ErrorLogPath)
            ScanObject = Nothing
            Exit Sub
        End Try

        Try
            ScanObject.Open()
            ' Waits up to 1000 ms for exclusive access to the device.
            ScanObject.Claim(1000)
            ScanObject.DeviceEnabled = True

            ' Start the asynchronous read of the device
            ScanObject.DataEventEnabled = True
            ' ScanDataLabel is only filled when decoding is on, and the data handler reads that
            ' property.
            ScanObject.DecodeData = True
            AddHandler ScanObject.DataEvent, AddressOf Scanner_DataEvent

            ' adding error handler for the reader
            AddHandler ScanObject.ErrorEvent, AddressOf Scanner_ErrorEvent
        Catch ex As Exception
            ErrorLog(ex, "UPOSObjectNewLD", ErrorLogPath)
            If ScanObject IsNot Nothing Then
                ' Only a device that opened is closed; Close on a closed device throws.
                If ScanObject.State <> ControlState.Closed Then ScanObject.Close()
                ScanObject = Nothing
            End If
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Non-ASCII bytes in the label turn into "?" in LastDataReading.
    ''' </summary>
    Private Sub Scanner_DataEvent(sender As Object, e As DataEventArgs)

        ' Read the data label from the device
        LastDataReading = Encoding.ASCII.GetString(sender.ScanDataLabel)

        ' Data events are switched off by the device after each one is delivered, so re-enabling
        ' here keeps later scans coming; without it only the first label would be reported.
        sender.DataEventEnabled = True

        ' increment the number of reads the device has processed
        ReadCount += 1

        ' Report the label
        RaiseEvent DataRead()


    End Sub
    Private Sub Scanner_ErrorEvent(sender As Object, e As DeviceErrorEventArgs)

        ErrorLog("POS OPOS Scanner error: " & e.ErrorCodeExtended.ToString, ErrorLogPath)


    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If ScanObject IsNot Nothing Then
                    Try
                        ' Release gives up the claim before Close. Close is still tried if either
                        ' call fails.
                        ScanObject.Release()
                        ScanObject.Close()
                    Catch ex As Exception
                        ScanObject.Close()
                        ScanObject = Nothing
                    End Try

                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
