' Wraps one UPOS line display chosen by service object name. The constructor finds it through
' PosExplorer, then opens, claims and enables it, and leaves LndObject Nothing if any step fails.
' The text methods pass strings through FixString, which swaps accented Latin letters for plain
' ones, and optionally through CutSizeString before writing. DisplayMarquee scrolls text inside a
' window when the device supports horizontal marquee and marquee was enabled at construction, and
' StopMarquee removes that window and blanks the screen. Dispose stops any marquee, then clears,
' disables, releases and closes the device in that order.
Imports Microsoft.PointOfService

Public Class UposLineDisplay
    Implements IDisposable

#Region "Class Variables"
    ''' <summary>
    ''' Service object name; it is compared with each device's ServiceObjectName ignoring case.
    ''' </summary>
    Private LndObjName As String
    ''' <summary>
    ''' Holds Nothing when no device matched or opening failed; StopMarquee and Dispose check for
    ''' that before touching it.
    ''' </summary>
    Public LndObject As LineDisplay
    ''' <summary>
    ''' Lets callers turn scrolling off even on a device that supports it; DisplayMarquee and
    ''' StopMarquee require both this flag and CapHMarquee.
    ''' </summary>
    Private EnableMarquee As Boolean = True
    Private ErrorLogPath As String = Nothing
#End Region

#Region "Constructors"
    Public Sub New(ByVal LnDisplay As String, ByVal EnableMQ As Boolean, Optional ByVal ErrorPath As String = Nothing)
        LndObjName = LnDisplay
        EnableMarquee = EnableMQ
        Dim PosExplorerObj As New PosExplorer
        Dim DeviceInfo As Object
        If Not String.IsNullOrEmpty(ErrorPath) Then
            ErrorLogPath = ErrorPath
        End If

        LndObject = Nothing
        Try
            ' The first device whose name matches wins. If none matches, LndObject stays Nothing,
            ' the Open call below fails and is handed to ErrorLog, and LndObject remains Nothing.
            For Each DeviceInfo In PosExplorerObj.GetDevices("LineDisplay") 'Loop through Devices
                If DeviceInfo.ServiceObjectName.ToLower = LndObjName.ToLower Then
                    LndObject = PosExplorerObj.CreateInstance(DeviceInfo)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ErrorLog(ex, "UPOSObjectNewLD", ErrorLogPath)
            LndObject = Nothing
            Exit Sub
        End Try

        'Open, claim and enable line display
        Try
            LndObject.Open()
            ' Claim waits up to 1000 ms for exclusive access, and the device is enabled only after
            ' the claim succeeds.
            LndObject.Claim(1000)
            LndObject.DeviceEnabled = True
        Catch ex As Exception
            ErrorLog(ex, "UPOSObjectNewLD", ErrorLogPath)
            If Not LndObject Is Nothing AndAlso LndObject.State <> ControlState.Closed Then
                ' A device that was opened but could not be claimed or enabled is closed, so it
                ' is not left open.
                LndObject.Close()
            End If
            LndObject = Nothing
        End Try
    End Sub

#End Region


#Region "Public Methods"
    Public Sub DisplayMarquee(ByVal textDisplay As String, Optional ByVal clear As Boolean = False, Optional ByVal RowIdx As Integer = 0, Optional ByVal ColIdx As Integer = 0)
        Dim cols As Integer
        Try
            If clear Then LndObject.ClearText()

            cols = LndObject.Columns

            ' Scrolling needs both device support and EnableMarquee; otherwise the text is written
            ' once at RowIdx, ColIdx.
            If LndObject.CapHMarquee And EnableMarquee Then
                ' The viewport is one row by cols columns, while the window buffer is one row of
                ' text length plus cols, so the text can walk fully off screen; for example, 25
                ' characters on a 20-column display give a 1 by 45 buffer.
                Dim szText As Integer = textDisplay.Length + cols

                ' The window of an earlier marquee is destroyed first, so windows do not pile up.
                If LndObject.CurrentWindow <> 0 Then LndObject.DestroyWindow()
                LndObject.CreateWindow(RowIdx, ColIdx, 1, cols, 1, szText)
                LndObject.DisplayTextAt(RowIdx, ColIdx, FixString(textDisplay), DisplayTextMode.Normal)
                LndObject.MarqueeType = DisplayMarqueeType.Left
                LndObject.MarqueeFormat = DisplayMarqueeFormat.Walk
            Else
                ' The text is cut to the display's column count.
                LndObject.DisplayTextAt(RowIdx, ColIdx, FixString(CutSizeString(textDisplay, cols)), DisplayTextMode.Normal)
            End If
        Catch ex As Exception
            ErrorLog(ex, "UPOSObjectDisplayMarquees", ErrorLogPath)
        End Try
    End Sub

    Public Sub StopMarquee()
        If LndObject Is Nothing Then Exit Sub

        Try
            If LndObject.CapHMarquee And EnableMarquee Then
                LndObject.MarqueeType = DisplayMarqueeType.None
                LndObject.DestroyWindow()
            End If
            ' ClearText runs even when no marquee was active, so StopMarquee also blanks the
            ' display; any failure is ignored.
            LndObject.ClearText() 'Clear previous text in front panel
        Catch ex As Exception
        End Try

    End Sub

    Public Sub DisplayText(ByVal rIdx As Integer, ByVal cIdx As Integer, ByVal txtDisplay As String, Optional ByVal LimitStr As Integer = 0)
        Try
            ' A LimitStr of zero or less means no cut. Because FixString swaps each accented
            ' character for exactly one letter, cutting first gives the same length as cutting
            ' after; for example, LimitStr 5 turns "Coffee" into "Coffe".
            If LimitStr > 0 Then
                txtDisplay = CutSizeString(txtDisplay, LimitStr)
            End If
            LndObject.DisplayTextAt(rIdx, cIdx, FixString(txtDisplay), DisplayTextMode.Normal)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes at the device's current cursor position instead of an explicit row and column; errors
    ''' are ignored.
    ''' </summary>
    Public Sub DisplayText(ByVal txtDisplay As String, Optional ByVal LimitStr As Integer = 0)
        Try
            If LimitStr > 0 Then
                txtDisplay = CutSizeString(txtDisplay, LimitStr)
            End If
            LndObject.DisplayText(FixString(txtDisplay), DisplayTextMode.Normal)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Each Replace swaps one accented Latin letter for its plain letter, keeping case and length,
    ''' so "Ação" becomes "Acao"; characters not listed pass through unchanged.
    ''' </summary>
    Private Function FixString(ByVal stToFix As String) As String
        Dim strfix As String
        strfix = stToFix.Replace("Á", "A")
        strfix = strfix.Replace("á", "a")
        strfix = strfix.Replace("ã", "a")
        strfix = strfix.Replace("Ã", "A")
        strfix = strfix.Replace("à", "a")
        strfix = strfix.Replace("À", "A")
        strfix = strfix.Replace("Â", "A")
        strfix = strfix.Replace("â", "a")
        strfix = strfix.Replace("é", "e")
        strfix = strfix.Replace("É", "E")
        strfix = strfix.Replace("ê", "e")
        strfix = strfix.Replace("Ê", "E")
        strfix = strfix.Replace("í", "i")
        strfix = strfix.Replace("Í", "I")
        strfix = strfix.Replace("ó", "o")
        strfix = strfix.Replace("Ó", "O")
        strfix = strfix.Replace("ô", "o")
        strfix = strfix.Replace("Ô", "O")
        strfix = strfix.Replace("ú", "u")
        strfix = strfix.Replace("Ú", "U")
        strfix = strfix.Replace("ü", "u")
        strfix = strfix.Replace("Ü", "U")
        strfix = strfix.Replace("ç", "c")
        strfix = strfix.Replace("Ç", "C")
        strfix = strfix.Replace("ñ", "n")
        strfix = strfix.Replace("Ñ", "N")

        Return strfix
    End Function

    ''' <summary>
    ''' Keeps the first Lengh characters, so ("Hello", 3) gives "Hel"; strings at or below that
    ''' length are returned as they are.
    ''' </summary>
    Private Function CutSizeString(ByVal St As String, ByVal Lengh As Integer) As String
        If St.Length > Lengh Then
            Return St.Substring(0, Lengh)
        Else
            Return St
        End If
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' disposedValue is set even when disposing is False, so a later call does nothing. If
    ''' clearing, disabling or releasing throws, the device is still closed and LndObject is set to
    ''' Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not LndObject Is Nothing Then
                    ' Any marquee window is torn down before the text is cleared and the device
                    ' released and closed.
                    StopMarquee()
                    Try
                        LndObject.ClearText() 'Clear previous text in front panel
                        LndObject.DeviceEnabled = False
                        LndObject.Release()
                        LndObject.Close()
                    Catch ex As Exception
                        LndObject.Close()
                        LndObject = Nothing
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
