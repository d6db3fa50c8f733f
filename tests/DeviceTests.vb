Imports Microsoft.PointOfService
Imports Xunit

Public Class LineDisplayTests
    Private ReadOnly Log As String = NewLogFolder()
    ''' <summary>
    ''' One empty 20-column row, written between bars the way the stub display shows its rows.
    ''' </summary>
    Private Const Blank As String = "|                    |"

    <Fact>
    Public Sub OpensTheDisplayByName()
        ' The name differs in case from the stub's SimDisplay, so the display opens only if the
        ' lookup ignores case.
        Using Display As New UposLineDisplay("simDISPLAY", False, Log)
            Assert.True(Display.LndObject.DeviceEnabled)
        End Using
    End Sub

    <Fact>
    Public Sub DisplayMarqueeScrollsAWindowOnlyWhenTheMarqueeIsOn()
        Using Display As New UposLineDisplay("SimDisplay", True, Log)
            ' The loop runs five times, and the stub has four windows; CreateWindow throws once
            ' all four exist. The test passes only if repeated marquees do not use up windows.
            For Times As Integer = 0 To Display.LndObject.DeviceWindows
                ' EndsWith skips whatever a call writes first. Each call must end with a blank
                ' row, the text's first 20 letters, and then the marquee turned Left.
                Assert.EndsWith(Shown("LineDisplay", Blank, "|Welcome to the corne|", "marquee Left"),
                                Output(Sub() Display.DisplayMarquee("Welcome to the corner shop")))
            Next
        End Using
        ' With False as the second argument, the same call is expected to write the text on the
        ' screen's first row and to show no marquee.
        Using Display As New UposLineDisplay("SimDisplay", False, Log)
            Assert.Equal(Shown("LineDisplay", "|Welcome to the corne|", Blank),
                         Output(Sub() Display.DisplayMarquee("Welcome to the corner shop")))
        End Using
    End Sub

    <Fact>
    Public Sub StopMarqueeDestroysItsWindowAndBlanksTheDisplay()
        Using Display As New UposLineDisplay("SimDisplay", True, Log)
            Display.DisplayMarquee("Welcome to the corner shop")
            ' Stopping is expected to turn the marquee off and then show the two-row screen twice,
            ' all blank.
            Assert.Equal(Shown("LineDisplay", "marquee None", Blank, Blank, Blank, Blank), Output(Sub() Display.StopMarquee()))
            Assert.Equal(Shown("LineDisplay", Blank, "|Next                |"), Output(Sub() Display.DisplayText(1, 0, "Next")))
        End Using
    End Sub

    <Fact>
    Public Sub DisplayTextWritesPlainLettersAtTheCursor()
        Using Display As New UposLineDisplay("SimDisplay", False, Log)
            ' Six letters are written from column 2 with their accents dropped, so Café ñandú
            ' becomes Cafe n in columns 2 to 7. The cursor then sits at 8, where the next call's
            ' text follows.
            Display.DisplayText(0, 2, "Café ñandú", 6)
            Assert.Equal(Shown("LineDisplay", "|  Cafe n ok         |", Blank), Output(Sub() Display.DisplayText(" ok")))
        End Using
    End Sub

    <Fact>
    Public Sub DisposeStopsTheMarqueeAndReleasesTheDisplay()
        ' The device is kept outside the Using so it can be checked after Dispose.
        Dim Device As LineDisplay
        Using Display As New UposLineDisplay("SimDisplay", True, Log)
            Device = Display.LndObject
            Display.DisplayMarquee("Welcome to the corner shop")
        End Using
        Assert.Equal(DisplayMarqueeType.None, Device.MarqueeType)
        Assert.False(Device.DeviceEnabled)
        Assert.Equal(ControlState.Closed, Device.State)
        ' The stub's Claim throws after its timeout while another instance holds the claim, so
        ' this opens only if Dispose released it.
        Using Again As New UposLineDisplay("SimDisplay", False, Log)
            Assert.NotNull(Again.LndObject)
        End Using
    End Sub
End Class

Public Class ScannerTests
    Private ReadOnly Log As String = NewLogFolder()

    ''' <summary>
    ''' Labels that the scanner reads only once the test lets it.
    ''' </summary>
    Private Class HeldLabels
        Inherits IO.StringReader
        ''' <summary>
        ''' Every ReadLine blocks on this gate, so no label is read before the test has added its
        ''' handler.
        ''' </summary>
        Public ReadOnly Gate As New Threading.ManualResetEventSlim

        Public Sub New(ByVal labels As String)
            MyBase.New(labels)
        End Sub

        Public Overrides Function ReadLine() As String
            Gate.Wait()
            Return MyBase.ReadLine()
        End Function
    End Class

    <Fact>
    Public Sub ReportsEveryLabelRead()
        Dim Labels As New HeldLabels("4006381333931" & vbLf & "5012345678900" & vbLf)
        Dim Reported As New List(Of String)
        ' The stub scanner's reader thread takes Console.In when the device is enabled, so the
        ' input is set before the scanner is built.
        Console.SetIn(Labels)
        Using Reader As New UposScanner("simSCANNER", Log)
            AddHandler Reader.DataRead, Sub() Reported.Add(Reader.LastDataReading & " " & Reader.ReadCount)
            Labels.Gate.Set()
            ' The handler runs on the scanner's thread. The wait gives up after 5000 ms, and the
            ' assertion below then shows what arrived.
            Threading.SpinWait.SpinUntil(Function() Reported.Count = 2, 5000)
        End Using
        Assert.Equal({"4006381333931 1", "5012345678900 2"}, Reported)
    End Sub

    <Fact>
    Public Sub AFailedReadIsLogged()
        ' The stub treats an empty first line as a failed read and raises ErrorEvent. The label
        ' after it lets ReadCount reach 1 once the failure has passed.
        Console.SetIn(New IO.StringReader(vbLf & "5012345678900" & vbLf))
        Using Reader As New UposScanner("SimScanner", Log)
            Threading.SpinWait.SpinUntil(Function() Reader.ReadCount = 1, 5000)
        End Using
        Assert.Contains("POS OPOS Scanner error: 0", LogIn(Log))
    End Sub

    <Fact>
    Public Sub DisposeReleasesAndClosesTheScanner()
        ' With empty input, the stub's reader thread ends at once.
        Console.SetIn(New IO.StringReader(""))
        Dim Device As Scanner
        Using Reader As New UposScanner("SimScanner", Log)
            Device = Reader.ScanObject
        End Using
        Assert.Equal(ControlState.Closed, Device.State)
    End Sub
End Class

Public Class CashDrawerTests
    <Fact>
    Public Sub OpensTheDrawerByName()
        Dim Drawer As New UposCashDrawer("simDRAWER")
        Assert.Equal(Shown("CashDrawer", "drawer opened"), Output(Sub() Drawer.OpenDrawer()))
        ' Closing releases the stub's claim on SimDrawer so that another test can claim it.
        Drawer.CdrObject.Close()
    End Sub
End Class

Public Class ErrorLogTests
    <Fact>
    Public Sub ADeviceThatCannotBeOpenedIsLoggedInTheDefaultPlace()
        Dim Log As String = IO.Path.Combine(IO.Path.GetTempPath(), "clUposObjectsErrorLog.txt")
        ' Only what this test appends is checked, so the log's earlier length is skipped.
        Dim Before As Long = If(IO.File.Exists(Log), New IO.FileInfo(Log).Length, 0)
        Using Display As New UposLineDisplay("NoSuchDisplay", False)
        End Using
        ' One line is expected: the timestamp, the source UPOSObjectNewLD and a message.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d UPOSObjectNewLD: .+\r?\n$", IO.File.ReadAllText(Log).Substring(CInt(Before)))
    End Sub
End Class
