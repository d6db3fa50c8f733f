Imports Microsoft.PointOfService

Public Class UposCashDrawer

#Region "Class Variables"
    Private CdrObjName As String
    Public CdrObject As CashDrawer
    Private ErrorLogPath As String = Nothing
#End Region

#Region "Constructors"
    Public Sub New(ByVal CshDrawer As String, Optional ByVal ErrorPath As String = Nothing)
        CdrObjName = CshDrawer
        Dim PosExplorerObj As New PosExplorer
        Dim DeviceInfo As Object
        If Not String.IsNullOrEmpty(ErrorPath) Then
            ErrorLogPath = ErrorPath
        End If

        CdrObject = Nothing
        'Find, open, claim and enable cash drawer
        Try
            For Each DeviceInfo In PosExplorerObj.GetDevices("CashDrawer") 'Loop through Devices
                ' The service object name is matched without regard to case. If nothing matches,
                ' CdrObject stays Nothing and Open fails into the catch below.
                If DeviceInfo.ServiceObjectName.ToLower = CdrObjName.ToLower Then
                    CdrObject = PosExplorerObj.CreateInstance(DeviceInfo)
                    Exit For
                End If
            Next

            CdrObject.Open()
            CdrObject.Claim(1000)
            CdrObject.DeviceEnabled = True
        Catch ex As Exception
            ErrorLog(ex, "UPOSObjectNewCD", ErrorLogPath)
            ' A drawer that opened but could not be claimed or enabled is closed, so it is not left open.
            If CdrObject IsNot Nothing AndAlso CdrObject.State <> ControlState.Closed Then CdrObject.Close()
            CdrObject = Nothing
        End Try
    End Sub
#End Region

#Region "Public Methods"
    Public Sub OpenDrawer()
        If CdrObject Is Nothing Then Exit Sub
        Try
            CdrObject.OpenDrawer()
        Catch ex As PosControlException
            ErrorLog(ex, "UPOSObjectOpenDrawer", ErrorLogPath)
        End Try
    End Sub
#End Region

End Class
