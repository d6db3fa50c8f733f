' The library's example: a point-of-sale program on the stand-in devices of stubs/. It prints a
' receipt, opens the drawer, then shows each label scanned (from standard input, one a line) on
' the line display, and ends when the input does.
Imports System.Drawing
Imports clUposObjects

Module Program
    Private Display As UposLineDisplay
    Private WithEvents Reader As UposScanner

    Sub Main()
        Dim Logo As New Bitmap(120, 40)
        Using g As Graphics = Graphics.FromImage(Logo)
            g.Clear(Color.White)
            g.FillEllipse(Brushes.Black, 40, 0, 40, 40)
        End Using

        Using Printer As New UposPrinter("SimPrinter")
            Printer.clCdrawer = New UposCashDrawer("SimDrawer")
            Printer.SetBitmapImageForPrinting(Logo)
            Printer.PrintStoredLogo()
            Printer.PrintTitle("THE CORNER SHOP")
            Printer.PrintLine("Main Street 1", 2)
            Printer.PrintSpecialLine("-", "", "", FillData1:=True)
            Printer.PrintSpecialLine("Milk", "", "1.99")
            Printer.PrintSpecialLine("Bread", "x2", "4.50")
            Printer.PrintSpecialLine("TOTAL", "", "6.49", Bold:=True)
            Printer.FeedLine(2)
            Printer.PrintBitmapImage(Logo)
            Printer.CutPaper(FeedLinesBeforeCut:=3)
            Console.WriteLine("TestPrinter: " & Printer.TestPrinter())
            Printer.OpenDrawer()
        End Using

        Display = New UposLineDisplay("SimDisplay", True)
        Display.DisplayMarquee("Welcome! Please scan your items")
        Reader = New UposScanner("SimScanner")
    End Sub

    Private Sub Reader_DataRead() Handles Reader.DataRead
        If Reader.ReadCount = 1 Then Display.StopMarquee()
        Display.DisplayText(0, 0, Reader.LastDataReading.PadRight(20), 20)
        Display.DisplayText(1, 0, "Read count: " & Reader.ReadCount)
    End Sub
End Module
