' Wraps one UPOS receipt printer chosen by service object name. The constructor opens, claims and
' enables it, and leaves PosPrinterObject Nothing on failure. The printing methods put UPOS escape
' sequences, ESC followed by codes such as |N, |cA and |bC, in front of the text and send the
' result to the receipt station through PrintLine or PrintNormal. PrintSpecialLine lays out up to
' three values on a 40-column line, or a 20-column line when wide, wrapping long left and right
' values with WrapData. Drawer opening goes through clCdrawer when one is assigned, and otherwise
' prints drawer codes.
Imports System.Threading
Imports System.Text
Imports System.Drawing
Imports Microsoft.PointOfService
Imports System.IO


Public Class UposPrinter
    Implements IDisposable

#Region "Class Variables"
    Private PrinterLogicalName As String
    Public PosPrinterObject As PosPrinter
    ''' <summary>
    ''' Prefix of every UPOS escape sequence built below.
    ''' </summary>
    Private ESC As String = Chr(27)
    Private bSetBitmapSuccess As Boolean = False
    ''' <summary>
    ''' Assigned by the caller; when it is not Nothing, the parameterless OpenDrawer delegates to it
    ''' instead of printing a code.
    ''' </summary>
    Public clCdrawer As UposCashDrawer
    Private ErrorLogPath As String = Nothing
#End Region

#Region "Constructors"
    Public Sub New(ByVal PrtName As String, Optional ErrorPath As String = Nothing)
        PrinterLogicalName = PrtName
        If Not String.IsNullOrEmpty(ErrorPath) Then
            ErrorLogPath = ErrorPath
        End If

        Try
            Dim DeviceInfo As Object
            Dim PosExplorerObj As New PosExplorer

            PosPrinterObject = Nothing
            ' The first device whose ServiceObjectName matches ignoring case is used; with no
            ' match, the Open call below fails, is handed to ErrorLog, and the field stays
            ' Nothing.
            For Each DeviceInfo In PosExplorerObj.GetDevices("POSPrinter") 'Loop through Devices
                If DeviceInfo.ServiceObjectName.ToLower = PrinterLogicalName.ToLower Then
                    PosPrinterObject = PosExplorerObj.CreateInstance(DeviceInfo)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ErrorLog(ex, "NEWPOSPrinter", ErrorLogPath)
            PosPrinterObject = Nothing
            Exit Sub
        End Try

        'Open, claim and enable printer
        Try
            PosPrinterObject.Open()
            PosPrinterObject.Claim(1000)
            PosPrinterObject.DeviceEnabled = True

            Try
                ' 1252 is the Windows-1252 code page; a device that rejects it keeps its own set,
                ' and construction still succeeds.
                PosPrinterObject.CharacterSet = 1252 'Enable support for accented characters
            Catch ex1 As Exception
                'Not supported by device
            End Try
        Catch ex As Exception
            ErrorLog(ex, "NEWPOSPrinter", ErrorLogPath)
            ' A printer that opened but could not be claimed or enabled is closed, so it is not left open.
            If PosPrinterObject IsNot Nothing AndAlso PosPrinterObject.State <> ControlState.Closed Then PosPrinterObject.Close()
            PosPrinterObject = Nothing
        End Try
    End Sub

#End Region

#Region "Public Methods"
    Public Sub PrintLine(ByVal str As String, Optional ByVal Position As Byte = 1, _
                               Optional ByVal Bold As Boolean = False, _
                               Optional ByVal TallSize As Boolean = False, _
                               Optional ByVal FeedLine As Boolean = True)
        If PosPrinterObject Is Nothing Then Exit Sub
        Dim FmTxt As String
        ' Every line starts with ESC|N, the normal-format reset, so alignment, bold or size from
        ' an earlier line does not carry over.
        FmTxt = ESC & "|N"

        ' Position 1, or any value other than 2 or 3, leaves the text left-aligned.
        If Position = 2 Then
            FmTxt = FmTxt & ESC & "|cA" 'Centre text
        ElseIf Position = 3 Then
            FmTxt = FmTxt & ESC & "|rA" 'Right text
        End If

        If Bold Then
            FmTxt = FmTxt & ESC & "|bC" 'Bold text
        End If

        If TallSize Then
            FmTxt = FmTxt & ESC & "|3C" 'Select 2*size text line
        End If
        str = FmTxt & str

        Try
            ' With FeedLine set to False, callers such as the FeedLine method can send a pure
            ' escape command without an extra line break.
            If FeedLine Then str = str & vbCrLf
            PosPrinterObject.PrintNormal(PrinterStation.Receipt, str)
        Catch ex As PosControlException
            ErrorLog(ex, , ErrorLogPath)
        End Try
    End Sub

    ''' <summary>
    ''' Packs space-separated words greedily into lines of at most MaxLine characters joined by
    ''' vbCrLf, and a word longer than MaxLine stays unbroken on its own line. For example, "one two
    ''' three" with MaxLine 7 gives "one two" and then "three". Runs of spaces collapse to one, and
    ''' input no longer than MaxLine is returned untouched.
    ''' </summary>
    Private Function WrapData(ByVal st As String, ByVal MaxLine As Integer) As String
        Dim St2 As String
        Dim w As String
        Dim WordArray() As String
        Dim TextWrapped As String

        If st.Length <= MaxLine Then
            TextWrapped = st
        Else
            WordArray = st.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
            TextWrapped = ""

            For Each w In WordArray
                St2 = (TextWrapped & " " & w).Trim
                If St2.Contains(vbCrLf) Then
                    ' The +1 skips only the carriage return, and Trim drops the line feed, so the
                    ' measured length is the last line plus the new word.
                    If St2.Substring(St2.LastIndexOf(vbCrLf) + 1).Trim.Length > MaxLine Then
                        TextWrapped = TextWrapped & vbCrLf
                    Else
                        TextWrapped = TextWrapped & " "
                    End If
                Else
                    If St2.Length > MaxLine Then
                        TextWrapped = TextWrapped & vbCrLf
                    Else
                        TextWrapped = TextWrapped & " "
                    End If
                End If

                ' Trim removes the leading space added when TextWrapped was still empty.
                TextWrapped = (TextWrapped & w).Trim
            Next
        End If


        Return TextWrapped
    End Function

    Public Sub PrintSpecialLine(ByVal Data1 As String, ByVal Data2 As String, _
                                ByVal Data3 As String, Optional ByVal Bold As Boolean = False, _
                                Optional ByVal Wide As Boolean = False, Optional ByVal Centre As Boolean = False, _
                                Optional FillData1 As Boolean = False)
        Dim str As String
        Dim MaxSize As Integer
        Dim St1Array(), St2Array() As String
        Dim index, index1 As Integer
        Dim difLeng As Integer

        ' Nothing is printed when all three values are empty.
        If String.IsNullOrEmpty(Data1) And String.IsNullOrEmpty(Data2) And String.IsNullOrEmpty(Data3) Then
            Exit Sub
        End If

        ' Wide is passed to PrintLine as TallSize, whose ESC|3C enlarges the characters, so the
        ' column budget halves to 20.
        MaxSize = 40
        If Wide Then
            MaxSize = MaxSize \ 2
        End If

        ' With only Data1, it prints as a plain line, or with FillData1 as a rule of its first
        ' character repeated MaxSize times, so "-" gives 40 dashes. Only Data2 prints centred, and
        ' only Data3 prints right-aligned.
        If String.IsNullOrEmpty(Data2) And String.IsNullOrEmpty(Data3) Then
            If FillData1 = False Then
                PrintLine(Data1, , Bold, Wide)
            Else
                PrintLine(Data1.Substring(0, 1).PadLeft(MaxSize, Data1.Substring(0, 1)), , Bold)
            End If
        ElseIf String.IsNullOrEmpty(Data1) And String.IsNullOrEmpty(Data3) Then
            PrintLine(Data2, 2, Bold, Wide)
        ElseIf String.IsNullOrEmpty(Data1) And String.IsNullOrEmpty(Data2) Then
            PrintLine(Data3, 3, Bold, Wide)
        Else
            If String.IsNullOrEmpty(Data2) Then
                'multiline print
                'warp the text of mains sizes to 20 characteres
                Data1 = WrapData(Data1, (MaxSize \ 2))
                Data3 = WrapData(Data3, (MaxSize \ 2))

                'Data1 and Data3 have the same size.
                St1Array = Data1.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                St2Array = Data3.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

                ' Line i of the left column is paired with line i of the right, the right text
                ' padded so the total is MaxSize; for example, "Tea" and "2.50" give "Tea", 33
                ' spaces, then "2.50".
                If St1Array.Length = St2Array.Length Then
                    For index1 = 0 To St1Array.Length - 1
                        str = St1Array(index1) & St2Array(index1).PadLeft(MaxSize - St1Array(index1).Length, " ")
                        PrintLine(str, , Bold, Wide)
                    Next
                ElseIf St1Array.Length > St2Array.Length Then
                    ' difLeng is negative, so the right column's lines line up with the last left
                    ' lines and earlier left lines print alone; with 3 left lines and 1 right,
                    ' difLeng is -2 and the right line joins the third left line.
                    difLeng = St2Array.Length - St1Array.Length
                    For index = 0 To St1Array.Length - 1
                        If index + difLeng >= 0 Then
                            str = St1Array(index) & St2Array(index + difLeng).PadLeft(MaxSize - St1Array(index).Length, " ")
                        Else
                            str = St1Array(index)
                        End If

                        PrintLine(str, , Bold, Wide)
                    Next

                ElseIf St1Array.Length < St2Array.Length Then
                    ' When the right column is longer, lines pair from the top and the extra right
                    ' lines print right-aligned to MaxSize.
                    For index = 0 To St2Array.Length - 1
                        If index < St1Array.Length Then
                            str = St1Array(index) & St2Array(index).PadLeft(MaxSize - St1Array(index).Length, " ")
                        Else
                            str = St2Array(index).PadLeft(MaxSize, " ")
                        End If

                        PrintLine(str, , Bold, Wide)
                    Next
                End If

            Else
                Try
                    ' Data1 is padded so that Data2 starts near the middle, then Data3 fills to
                    ' the right edge. For example, "Qty", "2", "9.00" gives Data1 padded to 19,
                    ' Data2 at column 20, and 16 spaces before "9.00" to reach 40.
                    str = Data1.PadRight((MaxSize - Data2.Length) \ 2, " ") & Data2
                    str = str & Data3.PadLeft(MaxSize - str.Length, " ")

                    PrintLine(str, , Bold, Wide)
                Catch ex As Exception
                    ' Reached when a pad width comes out negative because the values are longer
                    ' than the line, or when Data1 is Nothing; the values are then joined with
                    ' single spaces.
                    Try
                        str = Data1 & " " & Data2 & " " & Data3

                        PrintLine(str, , Bold, Wide)
                    Catch

                    End Try
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike PrintLine, no ESC|N reset is prefixed, and the default Position 2 centres the text;
    ''' all errors are ignored.
    ''' </summary>
    Public Sub PrintTitle(ByVal str As String, Optional ByVal Position As Byte = 2, Optional ByVal bold As Boolean = True, Optional AddCR As Boolean = True)
        If PosPrinterObject Is Nothing Then Exit Sub
        Dim FmTxt As String
        FmTxt = ""

        If Position = 2 Then
            FmTxt = ESC & "|cA" 'Centre text
        ElseIf Position = 3 Then
            FmTxt = ESC & "|rA" 'Right text
        End If

        If bold Then
            FmTxt = FmTxt & ESC & "|bC" 'Bold text
        End If

        str = FmTxt & ESC & "|4C" & str 'Select 3*size text line

        If AddCR Then str = str & vbCrLf

        Try
            PosPrinterObject.PrintNormal(PrinterStation.Receipt, str)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Perctg is the cut percentage handed to the device, 80 by default; any feed goes first
    ''' through FeedLine's escape sequence.
    ''' </summary>
    Public Sub CutPaper(Optional ByVal Perctg As Integer = 80, Optional FeedLinesBeforeCut As Integer = 0)
        If PosPrinterObject Is Nothing Then Exit Sub
        Try
            If FeedLinesBeforeCut > 0 Then
                FeedLine(FeedLinesBeforeCut)
            End If
            PosPrinterObject.CutPaper(Perctg)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub FeedCutPaper()
        ' ESC|fP asks for feed and cut in one sequence; going through PrintLine, it gets the ESC|N
        ' prefix and a trailing line break.
        PrintLine(ESC & "|fP")
    End Sub

    Public Sub PrintStoredLogo(Optional ByVal ImgIndex As Integer = 1)
        ' ESC|nB prints the bitmap stored under index n, so index 1 gives ESC|1B, matching the
        ' index given to SetBitmapImageForPrinting.
        PrintLine(ESC & "|" & ImgIndex & "B")
    End Sub

    Public Sub PrintBitmapImage(ByVal ImagePath As String, Optional ByVal ImgWidth As Integer = 300, Optional ByVal ImgHeight As Integer = 150)
        Try
            ' A missing file or an unopened printer returns silently, and only PosControlException
            ' is handed to ErrorLog.
            If Not File.Exists(ImagePath) Then Exit Sub
            If PosPrinterObject Is Nothing Then Exit Sub

            ' PrintBitmap takes no height; the bitmap is centred, as for SetBitmap.
            PosPrinterObject.PrintBitmap(PrinterStation.Receipt, ImagePath, ImgWidth, PosPrinter.PrinterBitmapCenter)
        Catch ex As PosControlException
            ErrorLog(ex.Message, ErrorLogPath)
        End Try
    End Sub

    Public Sub PrintBitmapImage(ByVal ImageObj As Image, Optional ByVal ImgWidth As Integer = 300, Optional ByVal ImgHeight As Integer = 150)
        Dim ImagePath As String

        ' The image is written to a temporary file because PrintBitmap only accepts a file path; the
        ' file is deleted once printed.
        ImagePath = My.Computer.FileSystem.GetTempFileName
        ImageObj.Save(ImagePath)

        PrintBitmapImage(ImagePath, ImgWidth, ImgHeight)
        File.Delete(ImagePath)
    End Sub

    Public Sub SetBitmapImageForPrinting(ByVal ImagePath As String, Optional ByVal ImgIdx As Integer = 1, Optional ByVal ImgWidth As Integer = 300)
        Try
            If Not File.Exists(ImagePath) Then Exit Sub
            If PosPrinterObject Is Nothing Then Exit Sub
            ' Printers without receipt bitmap support are skipped without any log entry.
            If PosPrinterObject.CapRecBitmap = False Then Exit Sub

            PosPrinterObject.SetBitmap(ImgIdx, PrinterStation.Receipt, ImagePath, ImgWidth, PosPrinter.PrinterBitmapCenter)
        Catch ex As PosControlException
            ErrorLog(ex.Message, ErrorLogPath)
        End Try
    End Sub

    Public Sub SetBitmapImageForPrinting(ByVal ImageObj As Image, Optional ByVal ImgIdx As Integer = 1, Optional ByVal ImgWidth As Integer = 300)
        Dim ImagePath As String

        ' The image is saved to a temporary file for the path overload, which does the checks and
        ' the SetBitmap call.
        ImagePath = My.Computer.FileSystem.GetTempFileName
        ImageObj.Save(ImagePath)

        SetBitmapImageForPrinting(ImagePath, ImgIdx, ImgWidth)
    End Sub

    Public Sub OpenDrawer(ByVal Codes() As Integer)
        Dim str As String = ""
        'The Codes are ascii codes to open the casher = 27+112+x1+x2+y 
        'where x1+x2 nis the pulse lenght (in 20ms)
        'y is milliseconds per unit

        For Each cd As Integer In Codes
            ' Each code becomes one character, so {27, 112} gives ESC followed by "p"; a blank
            ' line is printed first, then the string after PrintLine's ESC|N prefix.
            str = str & Chr(cd)
        Next

        PrintLine(" ")
        PrintLine(str)
    End Sub

    Public Sub OpenDrawer(Optional ByVal TryPrintingOpenCode As Boolean = True)
        If Not clCdrawer Is Nothing Then
            clCdrawer.OpenDrawer()
        ElseIf TryPrintingOpenCode Then
            Dim Codes As String
            ' The fixed code is printed as text after a blank line, the same way as in the array
            ' overload.
            Codes = ESC & "p07y"
            PrintLine(" ")
            PrintLine(Codes)
        End If
    End Sub

    Public Sub OpenDrawerAssync()
        ' Calls the parameterless overload, so TryPrintingOpenCode is True, and the caller does
        ' not wait for it.
        Dim thd As New Thread(Sub() OpenDrawer)
        thd.Start()
    End Sub

    Public Sub FeedLine(Optional ByVal nLines As Integer = 1)
        ' ESC|nlF feeds n lines, so 3 gives ESC|3lF; FeedLine False stops PrintLine from adding
        ' another break.
        PrintLine(ESC & "|" & nLines & "lF", , , , False)
    End Sub

    Public Function TestPrinter() As Boolean
        If PosPrinterObject Is Nothing Then Return False
        Try
            PosPrinterObject.CheckHealth(HealthCheckLevel.Internal)
            ' Only these two exact texts count as healthy; any other text falls through to return
            ' False.
            If PosPrinterObject.CheckHealthText = "Internal HCheck:Successful" Or PosPrinterObject.CheckHealthText = "Internal HCheck: Complete" Then
                Return True
            End If
        Catch ex As Exception
            Try
                ' If the check itself throws, a device in the Idle state still counts as working.
                If PosPrinterObject.State = ControlState.Idle Then
                    Return True
                End If
            Catch

            End Try

            ErrorLog(ex, "UPOSObjectTestPrinter", ErrorLogPath)
            Return False
        End Try

        Return False

    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not PosPrinterObject Is Nothing Then
                    Try
                        PosPrinterObject.DeviceEnabled = False
                        PosPrinterObject.Release()
                    Catch ex As Exception

                    Finally
                        ' Close runs in Finally even when disabling or releasing throws, and the
                        ' field is cleared so later calls see Nothing.
                        PosPrinterObject.Close()
                        PosPrinterObject = Nothing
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
