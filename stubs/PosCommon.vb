' Stand-in for POS for .NET (Microsoft.PointOfService), which no package registry serves: the
' UnifiedPOS rules that its simulated devices share, and the types that go with them. It is not
' the real library and drives no hardware.
Imports System.Threading

Public MustInherit Class PosDevice
End Class

Public MustInherit Class PosCommon
    Inherits PosDevice

    ' Which instance holds the claim of each device, by service object name.
    Private Shared ReadOnly Owners As New Dictionary(Of String, PosCommon)
    Private ReadOnly Kind As String
    Private ReadOnly Name As String
    Private Enabled As Boolean

    Public ReadOnly Property State As ControlState = ControlState.Closed
    Public ReadOnly Property CheckHealthText As String = ""

    Protected Sub New(ByVal kind As String, ByVal name As String)
        Me.Kind = kind
        Me.Name = name
    End Sub

    Public Sub Open()
        _State = ControlState.Idle
    End Sub

    ''' <summary>
    ''' Waits up to timeout milliseconds while another open instance holds the claim.
    ''' </summary>
    Public Sub Claim(ByVal timeout As Integer)
        If State = ControlState.Closed Then Throw New PosControlException(Kind & " is not open", ErrorCode.Closed)
        Dim limit As Date = Now.AddMilliseconds(timeout)
        Do
            SyncLock Owners
                If Not Owners.ContainsKey(Name) OrElse Owners(Name) Is Me Then
                    Owners(Name) = Me
                    Return
                End If
            End SyncLock
            If Now >= limit Then Throw New PosControlException(Kind & " is claimed by another", ErrorCode.Timeout)
            Thread.Sleep(10)
        Loop
    End Sub

    Private ReadOnly Property Claimed As Boolean
        Get
            SyncLock Owners
                Return Owners.ContainsKey(Name) AndAlso Owners(Name) Is Me
            End SyncLock
        End Get
    End Property

    Public Overridable Property DeviceEnabled As Boolean
        Get
            Return Enabled
        End Get
        Set(ByVal value As Boolean)
            If value And Not Claimed Then Throw New PosControlException(Kind & " is not claimed", ErrorCode.NotClaimed)
            Enabled = value
        End Set
    End Property

    Public Sub Release()
        If Not Claimed Then Throw New PosControlException(Kind & " is not claimed", ErrorCode.NotClaimed)
        Enabled = False
        SyncLock Owners
            Owners.Remove(Name)
        End SyncLock
    End Sub

    Public Sub Close()
        If Claimed Then Release()
        _State = ControlState.Closed
    End Sub

    Public Function CheckHealth(ByVal level As HealthCheckLevel) As String
        CheckEnabled()
        _CheckHealthText = "Internal HCheck: Complete"
        Return CheckHealthText
    End Function

    Protected Sub CheckEnabled()
        If Not Enabled Then Throw New PosControlException(Kind & " is not enabled", ErrorCode.Disabled)
    End Sub

    ''' <summary>
    ''' Writes one line of what the device does to standard output, headed by its kind.
    ''' </summary>
    Protected Sub Show(ByVal text As String)
        Console.WriteLine(Kind & ": " & text)
    End Sub
End Class

Public Class PosControlException
    Inherits Exception

    Public ReadOnly Property ErrorCode As ErrorCode

    Public Sub New(ByVal message As String, ByVal errorCode As ErrorCode)
        MyBase.New(message)
        Me.ErrorCode = errorCode
    End Sub
End Class

Public Class DataEventArgs
    Inherits EventArgs
End Class

Public Class DeviceErrorEventArgs
    Inherits EventArgs

    Public ReadOnly Property ErrorCode As ErrorCode
    Public ReadOnly Property ErrorCodeExtended As Integer

    Public Sub New(ByVal errorCode As ErrorCode, ByVal errorCodeExtended As Integer)
        Me.ErrorCode = errorCode
        Me.ErrorCodeExtended = errorCodeExtended
    End Sub
End Class

Public Enum ErrorCode
    Closed = 101
    NotClaimed = 103
    Disabled = 105
    Illegal = 106
    Failure = 111
    Timeout = 112
End Enum

Public Enum ControlState
    Closed = 1
    Idle = 2
End Enum

Public Enum HealthCheckLevel
    Internal = 1
End Enum
