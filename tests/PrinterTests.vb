Imports System.Drawing
Imports Microsoft.PointOfService
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test and disposes it afterwards, so each test claims
''' SimPrinter in the field below and releases it in Dispose.
''' </summary>
Public Class PrinterTests
    Implements IDisposable

    Private ReadOnly Log As String = NewLogFolder()
    Private ReadOnly Printer As New UposPrinter("simPRINTER", Log)

    Public Sub Dispose() Implements IDisposable.Dispose
        Printer.Dispose()
    End Sub

    <Fact>
    Public Sub OpensThePrinterByNameWithCodePage1252()
        Assert.True(Printer.PosPrinterObject.DeviceEnabled)
        ' The printer is expected to be set to code page 1252 when it opens.
        Assert.Equal(1252, Printer.PosPrinterObject.CharacterSet)
    End Sub

    <Fact>
    Public Sub AnUnknownPrinterIsLoggedAndLaterCallsDoNothing()
        ' An unknown name is expected to be logged under NEWPOSPrinter and to leave every later
        ' call silent, with TestPrinter returning False.
        Using Unknown As New UposPrinter("NoSuchPrinter", Log)
            Assert.Contains("NEWPOSPrinter: ", LogIn(Log))
            Assert.Equal("", Output(Sub()
                                        Unknown.PrintLine("Milk")
                                        Unknown.PrintTitle("SHOP")
                                        Unknown.CutPaper(80, 2)
                                        Unknown.PrintBitmapImage(New Bitmap(8, 8))
                                        Unknown.OpenDrawer()
                                    End Sub))
            Assert.False(Unknown.TestPrinter())
        End Using
    End Sub

    <Fact>
    Public Sub APrinterClaimedByAnotherIsNotOpened()
        ' The field's printer still holds the claim, so the stub's Claim times out and throws. The
        ' second printer is expected to stay Nothing and to log that message.
        Using Second As New UposPrinter("SimPrinter", Log)
            Assert.Null(Second.PosPrinterObject)
            Assert.Contains("NEWPOSPrinter: PosPrinter is claimed by another", LogIn(Log))
        End Using
    End Sub

    <Fact>
    Public Sub PrintLineAlignsAndStylesOneLine()
        ' Each line starts with ESC|N. Alignment 2 adds ESC|cA and bold adds ESC|bC; alignment 3
        ' adds ESC|rA and tall adds ESC|3C. With FeedLine False no line end is sent, so the stub
        ' keeps the line open and Next follows on it.
        Assert.Equal(Shown("PosPrinter", "<ESC>|NLeft", "<ESC>|N<ESC>|cA<ESC>|bCCentre", "<ESC>|N<ESC>|rA<ESC>|3CRight<ESC>|NNext"),
                     Output(Sub()
                                Printer.PrintLine("Left")
                                Printer.PrintLine("Centre", 2, True)
                                Printer.PrintLine("Right", 3, TallSize:=True, FeedLine:=False)
                                Printer.PrintLine("Next")
                            End Sub))
    End Sub

    ''' <summary>
    ''' Lines are 40 columns, or 20 when Wide. Bread is padded to column 19 and x2 to 36, so 4.50
    ''' ends at 40. Fill repeats Data1 across the line. A Data1 or Data3 too long for its place is
    ''' split at a space, with the rest on a second line. The last case is only joined with single
    ''' spaces, and ~ marks a line break.
    ''' </summary>
    <Theory>
    <InlineData("Bread", "x2", "4.50", False, False, "<ESC>|NBread              x2               4.50")>
    <InlineData("-", "", "", False, True, "<ESC>|N----------------------------------------")>
    <InlineData("", "Thanks", "", False, False, "<ESC>|N<ESC>|cAThanks")>
    <InlineData("", "", "9.99", False, False, "<ESC>|N<ESC>|rA9.99")>
    <InlineData("Milk", "", "1.99", True, False, "<ESC>|N<ESC>|3CMilk            1.99")>
    <InlineData("Organic whole milk from the farm", "", "1.99", False, False, "<ESC>|NOrganic whole milk~<ESC>|Nfrom the farm                       1.99")>
    <InlineData("Milk", "", "Price reduced today 1.99", False, False, "<ESC>|NMilk                 Price reduced today~<ESC>|N                                    1.99")>
    <InlineData("Extra large family pizza with everything", "x2", "4.50", False, False, "<ESC>|NExtra large family pizza with everything x2 4.50")>
    Public Sub PrintSpecialLineLaysOutTheFields(ByVal Data1 As String, ByVal Data2 As String, ByVal Data3 As String, ByVal Wide As Boolean, ByVal Fill As Boolean, ByVal Expected As String)
        Assert.Equal(Shown("PosPrinter", Expected.Split("~"c)),
                     Output(Sub() Printer.PrintSpecialLine(Data1, Data2, Data3, Wide:=Wide, FillData1:=Fill)))
    End Sub

    <Fact>
    Public Sub PrintTitlePrintsALargeTitle()
        Assert.Equal(Shown("PosPrinter", "<ESC>|cA<ESC>|bC<ESC>|4CSHOP"), Output(Sub() Printer.PrintTitle("SHOP")))
    End Sub

    <Fact>
    Public Sub FeedsAndCutsThePaper()
        ' CutPaper(90, 1) is expected to feed one line before cutting. The stub shows the cut on a
        ' line of its own, so both feeds share the first line.
        Assert.Equal(Shown("PosPrinter", "<ESC>|N<ESC>|2lF<ESC>|N<ESC>|1lF", "----- paper cut 90% -----", "<ESC>|N<ESC>|fP"),
                     Output(Sub()
                                Printer.FeedLine(2)
                                Printer.CutPaper(90, 1)
                                Printer.FeedCutPaper()
                            End Sub))
    End Sub

    <Fact>
    Public Sub StoresAndPrintsALogo()
        ' The image is stored as bitmap 2, centred and 300 dots wide. Printing logo 2 sends
        ' ESC|2B, after which the stub prints what it stored. The file name varies, hence \S+.
        Assert.Matches("bitmap 2 stored: bitmap \S+, 60x20 printed 300 wide, centred\n.*<ESC>\|2B\n.*\[bitmap \S+, 60x20 ",
                       Output(Sub()
                                  Printer.SetBitmapImageForPrinting(New Bitmap(60, 20), 2)
                                  Printer.PrintStoredLogo(2)
                              End Sub))
    End Sub

    <Fact>
    Public Sub PrintsABitmapImage()
        Assert.Matches("^PosPrinter: \[bitmap \S+, 60x20 printed 200 wide, centred\]\n$", Output(Sub() Printer.PrintBitmapImage(New Bitmap(60, 20), 200)))
    End Sub

    <Fact>
    Public Sub PrinterErrorsAreLogged()
        ' A text file named as a bitmap makes the stub throw when it loads the file, and each of
        ' the two calls is expected to log that.
        Dim NotAnImage As String = IO.Path.Combine(Log, "logo.bmp")
        IO.File.WriteAllText(NotAnImage, "text")
        Printer.SetBitmapImageForPrinting(NotAnImage)
        Printer.PrintBitmapImage(NotAnImage)
        ' With the device disabled, PrintLine hits the stub's CheckEnabled, whose message is
        ' expected in the log.
        Printer.PosPrinterObject.DeviceEnabled = False
        Printer.PrintLine("Milk")
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(LogIn(Log), "logo.bmp is not an image").Count)
        Assert.Contains("PosPrinter is not enabled", LogIn(Log))
    End Sub

    <Fact>
    Public Sub OpensTheDrawerThroughTheDrawerOrTheKickCode()
        Dim Kick As String = Shown("PosPrinter", "<ESC>|N ", "<ESC>|N<ESC>p07y")
        ' With no drawer set, OpenDrawer is expected to print the same kick as when the bytes are
        ' passed explicitly.
        Assert.Equal(Kick & Kick, Output(Sub()
                                             Printer.OpenDrawer()
                                             Printer.OpenDrawer({27, 112, 48, 55, 121})
                                         End Sub))
        Printer.clCdrawer = New UposCashDrawer("SimDrawer", Log)
        Assert.Equal(Shown("CashDrawer", "drawer opened", "drawer opened"), Output(Sub()
                                                                                       Printer.OpenDrawer()
                                                                                       ' The sleep gives OpenDrawerAssync time to write
                                                                                       ' before the capture ends.
                                                                                       Printer.OpenDrawerAssync()
                                                                                       Threading.Thread.Sleep(500)
                                                                                   End Sub))
        Printer.clCdrawer.CdrObject.Close()
    End Sub

    <Fact>
    Public Sub TestPrinterTellsWhetherThePrinterWorks()
        Assert.True(Printer.TestPrinter())
        ' Closing the stub releases its claim and disables it, so the health check fails with the
        ' not-enabled message.
        Printer.PosPrinterObject.Close()
        Assert.False(Printer.TestPrinter())
        Assert.Contains("UPOSObjectTestPrinter: PosPrinter is not enabled", LogIn(Log))
    End Sub

    <Fact>
    Public Sub DisposeReleasesAndClosesThePrinter()
        Dim Device As PosPrinter = Printer.PosPrinterObject
        ' The class's Dispose then disposes this printer a second time, and that must not throw.
        Printer.Dispose()
        Assert.Equal(ControlState.Closed, Device.State)
        ' A new printer of the same name opens only if Dispose released the claim.
        Using Again As New UposPrinter("SimPrinter", Log)
            Assert.NotNull(Again.PosPrinterObject)
        End Using
    End Sub
End Class
