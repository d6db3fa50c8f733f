' Stand-in for POS for .NET's Scanner: a simulated scanner that reads its labels from standard
' input, one a line, an empty line being a failed read. It is not the real library or a real
' device.
Imports System.Text
Imports System.Threading

Public Class Scanner
    Inherits PosCommon

    Private Reader As Thread

    Public Property DecodeData As Boolean
    Public Property DataEventEnabled As Boolean
    Public ReadOnly Property ScanDataLabel As Byte() = {}

    Public Event DataEvent(ByVal sender As Object, ByVal e As DataEventArgs)
    Public Event ErrorEvent(ByVal sender As Object, ByVal e As DeviceErrorEventArgs)

    Friend Sub New(ByVal name As String)
        MyBase.New("Scanner", name)
    End Sub

    Public Overrides Property DeviceEnabled As Boolean
        Get
            Return MyBase.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.DeviceEnabled = value
            If value And Reader Is Nothing Then
                ' Not a background thread: it keeps the program alive until the input ends.
                Reader = New Thread(AddressOf ReadLabels)
                Reader.Start(Console.In)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each label waits in the device until data events are enabled and handled, then turns them
    ''' off as it is delivered. Reading stops when the input ends or the device is disabled.
    ''' </summary>
    Private Sub ReadLabels(ByVal stream As Object)
        Dim input As IO.TextReader = DirectCast(stream, IO.TextReader)
        Dim label As String = input.ReadLine()
        Do While label IsNot Nothing
            Do Until DataEventEnabled And DataEventEvent IsNot Nothing Or Not DeviceEnabled
                Thread.Sleep(10)
            Loop
            If Not DeviceEnabled Then Exit Do

            If label = "" Then
                RaiseEvent ErrorEvent(Me, New DeviceErrorEventArgs(ErrorCode.Failure, 0))
            Else
                _ScanDataLabel = If(DecodeData, Encoding.UTF8.GetBytes(label), New Byte() {})
                DataEventEnabled = False
                RaiseEvent DataEvent(Me, New DataEventArgs())
            End If
            label = input.ReadLine()
        Loop
    End Sub
End Class
