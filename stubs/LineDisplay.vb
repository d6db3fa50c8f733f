' Stand-in for POS for .NET's LineDisplay: a simulated display of 2 rows of 20 columns that writes
' its rows to standard output after each change. It is not the real library or a real device.

Public Class LineDisplay
    Inherits PosCommon

    Private ReadOnly Screen() As String = {Space(20), Space(20)}
    ' The rows of the window that CreateWindow made current; Nothing while the screen is current.
    Private Window() As String
    ' How many windows exist. Only the current window can be destroyed, and it is the last one made.
    Private WindowCount As Integer
    Private ViewportHeight, ViewportWidth As Integer
    Private CursorRow, CursorColumn As Integer
    Private Marquee As DisplayMarqueeType

    Public ReadOnly Property Columns As Integer = 20
    Public ReadOnly Property CapHMarquee As Boolean = True
    Public ReadOnly Property DeviceWindows As Integer = 4
    Public Property MarqueeFormat As DisplayMarqueeFormat

    Friend Sub New(ByVal name As String)
        MyBase.New("LineDisplay", name)
    End Sub

    Public Property MarqueeType As DisplayMarqueeType
        Get
            Return Marquee
        End Get
        Set(ByVal value As DisplayMarqueeType)
            CheckEnabled()
            Marquee = value
            Show("marquee " & value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' The number of the current window; 0 is the screen.
    ''' </summary>
    Public ReadOnly Property CurrentWindow As Integer
        Get
            Return If(Window Is Nothing, 0, WindowCount)
        End Get
    End Property

    Private ReadOnly Property Rows As String()
        Get
            Return If(Window, Screen)
        End Get
    End Property

    Public Sub ClearText()
        CheckEnabled()
        For row As Integer = 0 To Rows.Length - 1
            Rows(row) = Space(Rows(row).Length)
        Next
        CursorRow = 0
        CursorColumn = 0
        ShowRows()
    End Sub

    Public Sub DisplayText(ByVal data As String, ByVal attribute As DisplayTextMode)
        DisplayTextAt(CursorRow, CursorColumn, data, attribute)
    End Sub

    ''' <summary>
    ''' Writes over the row from the column on, cut at the row's end; the cursor follows the text.
    ''' </summary>
    Public Sub DisplayTextAt(ByVal row As Integer, ByVal column As Integer, ByVal data As String, ByVal attribute As DisplayTextMode)
        CheckEnabled()
        If row < 0 Or row >= Rows.Length Or column < 0 Or column >= Rows(0).Length Then
            Throw New PosControlException("No row " & row & ", column " & column, ErrorCode.Illegal)
        End If
        Dim width As Integer = Rows(row).Length
        Rows(row) = (Rows(row).Substring(0, column) & data & Rows(row).Substring(Math.Min(column + data.Length, width))).Substring(0, width)
        CursorRow = row
        CursorColumn = column + data.Length
        If CursorColumn >= width Then
            CursorRow = (row + 1) Mod Rows.Length
            CursorColumn = 0
        End If
        ShowRows()
    End Sub

    Public Sub CreateWindow(ByVal viewportRow As Integer, ByVal viewportColumn As Integer, ByVal viewportHeight As Integer, ByVal viewportWidth As Integer, ByVal windowHeight As Integer, ByVal windowWidth As Integer)
        CheckEnabled()
        If WindowCount = DeviceWindows Then Throw New PosControlException("LineDisplay has no window left", ErrorCode.Illegal)
        WindowCount += 1
        Window = Enumerable.Repeat(Space(windowWidth), windowHeight).ToArray()
        Me.ViewportHeight = viewportHeight
        Me.ViewportWidth = viewportWidth
        CursorRow = 0
        CursorColumn = 0
        ShowRows()
    End Sub

    Public Sub DestroyWindow()
        CheckEnabled()
        If Window IsNot Nothing Then WindowCount -= 1
        Window = Nothing
        CursorRow = 0
        CursorColumn = 0
        ShowRows()
    End Sub

    ''' <summary>
    ''' The screen's rows, or the viewport's part of the window while one is current.
    ''' </summary>
    Private Sub ShowRows()
        For Each row As String In If(Window Is Nothing, Screen, Window.Take(ViewportHeight).Select(Function(r) r.Substring(0, ViewportWidth)))
            Show("|" & row & "|")
        Next
    End Sub
End Class

Public Enum DisplayTextMode
    Normal = 0
End Enum

Public Enum DisplayMarqueeType
    None = 0
    Left = 3
End Enum

Public Enum DisplayMarqueeFormat
    Walk = 0
End Enum
