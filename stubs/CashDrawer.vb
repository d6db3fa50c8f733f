' Stand-in for POS for .NET's CashDrawer: a simulated drawer that tells on standard output that
' it opened. It is not the real library or a real device.

Public Class CashDrawer
    Inherits PosCommon

    Friend Sub New(ByVal name As String)
        MyBase.New("CashDrawer", name)
    End Sub

    Public Sub OpenDrawer()
        CheckEnabled()
        Show("drawer opened")
    End Sub
End Class
