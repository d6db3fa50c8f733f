' Stand-in for POS for .NET's PosExplorer: it lists the simulated devices of this folder, one of
' each type, and creates them. It is not the real library and finds no installed device.

Public NotInheritable Class PosExplorer
    Private Shared ReadOnly Devices() As DeviceInfo = {
        New DeviceInfo("PosPrinter", "SimPrinter"), New DeviceInfo("LineDisplay", "SimDisplay"),
        New DeviceInfo("Scanner", "SimScanner"), New DeviceInfo("CashDrawer", "SimDrawer")}

    ''' <summary>
    ''' The devices of the type, whose name is matched ignoring case.
    ''' </summary>
    Public Function GetDevices(ByVal type As String) As DeviceCollection
        Return New DeviceCollection(Devices.Where(Function(d) d.Type.Equals(type, StringComparison.OrdinalIgnoreCase)))
    End Function

    Public Function CreateInstance(ByVal device As DeviceInfo) As PosDevice
        Select Case device.Type
            Case "PosPrinter"
                Return New PosPrinter(device.ServiceObjectName)
            Case "LineDisplay"
                Return New LineDisplay(device.ServiceObjectName)
            Case "Scanner"
                Return New Scanner(device.ServiceObjectName)
            Case Else
                Return New CashDrawer(device.ServiceObjectName)
        End Select
    End Function
End Class

Public Class DeviceInfo
    Public ReadOnly Property Type As String
    Public ReadOnly Property ServiceObjectName As String

    Friend Sub New(ByVal type As String, ByVal serviceObjectName As String)
        Me.Type = type
        Me.ServiceObjectName = serviceObjectName
    End Sub
End Class

Public Class DeviceCollection
    Inherits ReadOnlyCollectionBase

    Friend Sub New(ByVal devices As IEnumerable(Of DeviceInfo))
        InnerList.AddRange(devices.ToArray())
    End Sub
End Class
