' Stand-in for POS for .NET's PosPrinter: a simulated receipt printer that writes what it prints
' to standard output. It is not the real library or a real device.
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class PosPrinter
    Inherits PosCommon

    ' What SetBitmap stored, by bitmap number.
    Private ReadOnly Bitmaps As New Dictionary(Of Integer, String)
    Private LineOpen As Boolean

    ' The bitmap alignment that centres a bitmap on the station.
    Public Const PrinterBitmapCenter As Integer = -2

    Public Property CharacterSet As Integer
    Public ReadOnly Property CapRecBitmap As Boolean = True

    Friend Sub New(ByVal name As String)
        MyBase.New("PosPrinter", name)
    End Sub

    ''' <summary>
    ''' Writes the data as received, with ESC shown as &lt;ESC&gt;: text after the last line end
    ''' stays on its line until more data ends it. A line that holds ESC|nB is followed by the
    ''' bitmap stored under n.
    ''' </summary>
    Public Sub PrintNormal(ByVal station As PrinterStation, ByVal data As String)
        CheckEnabled()
        Dim text As String = Regex.Replace(data.Replace(Chr(27), "<ESC>"), "\n(?=.)", vbLf & "PosPrinter: ", RegexOptions.Singleline)
        Console.Write(If(LineOpen, "", "PosPrinter: ") & text)
        LineOpen = Not data.EndsWith(vbLf)
        For Each logo As Match In Regex.Matches(data, Chr(27) & "\|(\d+)B")
            If Bitmaps.ContainsKey(CInt(logo.Groups(1).Value)) Then ShowLine("[" & Bitmaps(CInt(logo.Groups(1).Value)) & "]")
        Next
    End Sub

    ''' <summary>
    ''' Shows what the printer does on a line of its own, ending the line that is still open.
    ''' </summary>
    Private Sub ShowLine(ByVal text As String)
        If LineOpen Then Console.WriteLine()
        LineOpen = False
        Show(text)
    End Sub

    Public Sub CutPaper(ByVal percentage As Integer)
        CheckEnabled()
        ShowLine("----- paper cut " & percentage & "% -----")
    End Sub

    Public Sub SetBitmap(ByVal bitmapNumber As Integer, ByVal station As PrinterStation, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer)
        Bitmaps(bitmapNumber) = LoadBitmap(fileName, width, alignment)
        ShowLine("bitmap " & bitmapNumber & " stored: " & Bitmaps(bitmapNumber))
    End Sub

    Public Sub PrintBitmap(ByVal station As PrinterStation, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer)
        ShowLine("[" & LoadBitmap(fileName, width, alignment) & "]")
    End Sub

    ''' <summary>
    ''' Alignment -1, -2 and -3 put the bitmap left, centred or right; any other value is its first dot.
    ''' </summary>
    Private Function LoadBitmap(ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As String
        CheckEnabled()
        Try
            Using img As Image = Image.FromFile(fileName)
                Return "bitmap " & IO.Path.GetFileName(fileName) & ", " & img.Width & "x" & img.Height & " printed " & width & " wide, " &
                    If(alignment = -1, "left", If(alignment = -2, "centred", If(alignment = -3, "right", "from dot " & alignment)))
            End Using
        Catch ex As Exception
            Throw New PosControlException(fileName & " is not an image", ErrorCode.Failure)
        End Try
    End Function
End Class

Public Enum PrinterStation
    Receipt = 2
End Enum
