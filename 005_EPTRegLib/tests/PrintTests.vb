Imports System.IO

' The print engine as the POS host drives it: Print to the printer stand-in, Preview in the window,
' PDF output, and the rules they rest on.
Public Class PrintTests
    ''' <summary>
    ''' These two values are the fifth argument of setPaperSize and choose between sending pages to
    ''' the printer and showing them in the preview window.
    ''' </summary>
    Private Const Print As Integer = 0, Preview As Integer = 1

    Public Sub New()
        ' xUnit builds a new instance of the class for each test, so Init runs again before every
        ' test.
        Init()
    End Sub

    ''' <summary>
    ''' Draws one busy sample page: a watermark, a title, a filled box, a line, the logo picture, a
    ''' coded barcode and a barcode drawn from a picture file.
    ''' </summary>
    Private Shared Sub WritePage(ept As Object)
        Dim logo = Path.Combine(Root, "logo.gif")
        ' The logo is a solid blue 80 by 40 GIF, so wherever it is drawn it shows up as blue
        ' pixels.
        Using bmp As New Bitmap(80, 40), g = Graphics.FromImage(bmp)
            g.Clear(Color.Blue)
            bmp.Save(logo, Imaging.ImageFormat.Gif)
        End Using
        ept.WriteWaterMark(2, 1, True, "COPY", "DejaVu Sans", 20, "12632256", 1, 0, 0, 0)
        ept.WriteText("INVOICE", "DejaVu Sans", 28, "255", 20, 10, 1, 1, 0, 0)
        ept.WriteBoxHLineVLine(10, 40, 200, 80, "0", "65280", 0, 2, 1)
        ept.WriteBoxHLineVLine(10, 90, 200, 0, "0", "0", 1, 1, 3)
        ept.WriteImage(logo, 150, 5, 40, 20)
        ept.writeBarcode(10, 100, True, "INV42", "128", 3, False, 20, "")
        ' An empty barcode type with a file path as the last argument draws that file as the
        ' barcode, the same form the size test uses.
        ept.writeBarcode(100, 100, False, "INV42", "", 0, False, 0, logo)
    End Sub

    <Fact>
    Public Sub PrintWritesEachPageAsAnImageOnTheChosenPrinter()
        Dim ept = NewEPT()
        ' Counting the printer files first lets Skip(before) keep only the pages this test made.
        ' This assumes new file names sort after the older ones.
        Dim before = PrinterFiles("Office Printer").Length
        Assert.True(ept.setPrintName("Office Printer"))
        ' 210 by 297 is the page size in millimetres, and the eighth argument, 0 here, turns PDF
        ' output off.
        Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Print, 210, 297, 0, 1, 0, 0))
        WritePage(ept)
        ept.newPage()
        ept.WriteText("Page two", "DejaVu Sans", 12, "0", 10, 10, 0, 0, 0, 0)
        ept.endDoc()
        ept.closeComEPT()

        ' Two files are expected: the sample page and the one started by newPage.
        Dim pages = PrinterFiles("Office Printer").OrderBy(Function(f) f).Skip(before).ToArray()
        Assert.Equal(2, pages.Length)
        Using page1 As New Bitmap(pages(0))
            ' The red title, the green box and the blue picture are on the first page.
            Dim colours As New HashSet(Of String)
            ' Every third pixel of the top half is sampled and sorted by channel thresholds.
            ' Pixels that fit none of the three give an empty string.
            For x = 0 To page1.Width - 1 Step 3
                For y = 0 To page1.Height \ 2 Step 3
                    Dim c = page1.GetPixel(x, y)
                    colours.Add(If(c.R > 200 AndAlso c.G < 60 AndAlso c.B < 60, "red", If(c.G > 200 AndAlso c.R < 60 AndAlso c.B < 60, "green", If(c.B > 200 AndAlso c.R < 60 AndAlso c.G < 60, "blue", ""))))
                Next
            Next
            Assert.Subset(colours, New HashSet(Of String) From {"red", "green", "blue"})
        End Using
    End Sub

    <Fact>
    Public Sub PreviewShowsThePagesInTheViewerWindow()
        Dim ept = NewEPT()
        Dim pageLabels As New List(Of String)
        Dim seen = WithWindows(
            Sub()
                Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Preview, 210, 297, 0, 1, 0, 0))
                WritePage(ept)
                ept.newPage()
                ept.WriteText("Page two", "DejaVu Sans", 12, "0", 10, 10, 0, 0, 0, 0)
                ept.endDoc()
            End Sub,
            Sub(viewer)
                ' The viewer must hold a page image. Its page label is read before and after
                ' pressing next.
                Assert.NotNull(DirectCast(viewer, FrmViewPrint).PicBox.Image)
                pageLabels.Add(Find(Of Label)(viewer, "lblPage").Text)
                Find(Of Button)(viewer, "btnNext").PerformClick()
                pageLabels.Add(Find(Of Label)(viewer, "lblPage").Text)
            End Sub)
        ept.closeComEPT()
        Assert.Equal({"Print Preview"}, seen)
        Assert.Equal({"Page 1 of 2", "Page 2 of 2"}, pageLabels)
    End Sub

    ' With convertToPdf a Print request is drawn as a preview and saved as a PDF, not printed.
    <Fact>
    Public Sub PdfOutputTurnsPrintIntoPreviewAndWritesAPdf()
        Dim ept = NewEPT()
        Dim before = PrinterFiles("EPT Printer").Length
        Assert.True(ept.setPrintName("EPT Printer"))
        ' The eighth argument set to 1 asks for PDF, so no new printer file may appear afterwards.
        Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Print, 210, 297, 1, 1, 0, 0))
        WritePage(ept)
        ept.newPage()
        ept.endDoc()
        Dim pdf As String = ept.getPdfFileName()
        ept.closeComEPT()

        Assert.Equal(before, PrinterFiles("EPT Printer").Length)
        Dim content = File.ReadAllText(pdf, System.Text.Encoding.ASCII)
        Assert.StartsWith("%PDF-", content)
        ' [^s] rejects "/Type /Pages", the page tree node, so only the two page objects are
        ' counted.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(content, "/Type\s*/Page[^s]").Count)
    End Sub

    ' Preview (and the PDF made of its pages) draws a watermark at its point size and a barcode picture
    ' at its own size, as Print does: (watermark height, barcode width) in millimetres.
    <Fact>
    Public Sub PreviewAndPdfDrawTheWatermarkAndABarcodePictureAtThePrintedSize()
        ' A 300 by 80 all-black PNG serves as the barcode picture, so its drawn width is easy to
        ' measure.
        Dim bars = Path.Combine(Root, "bars.png")
        Using bmp As New Bitmap(300, 80), g = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            bmp.Save(bars, Imaging.ImageFormat.Png)
        End Using
        Dim sizes As New List(Of SizeF)
        ' The same page is made once printed (0) and once as a PDF (1), and the two sets of sizes
        ' are compared.
        For Each pdf In {0, 1}
            Dim ept = NewEPT()
            Dim before = PrinterFiles("EPT Printer").Length
            Assert.True(ept.setPrintName("EPT Printer"))
            Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Print, 210, 297, pdf, 1, 0, 0))
            ept.WriteWaterMark(1, 1, True, "HHH", "DejaVu Sans", 20, "0", 0, 0, 0, 0)
            ept.writeBarcode(10, 200, False, "X", "", 0, False, 0, bars)
            ept.endDoc()
            ' In PDF mode the preview bitmap ModCommon.bmap is measured instead of the printer's
            ' output file.
            Dim page = If(pdf = 1, ModCommon.bmap, New Bitmap(PrinterFiles("EPT Printer").OrderBy(Function(f) f).Skip(before).First()))
            ' The preview page is two units wider than the paper, so it is divided by 212. For
            ' example, a preview 2120 pixels wide gives 10 pixels per millimetre.
            Dim pxPerMm = page.Width / If(pdf = 1, 212, 210)
            ' The watermark is measured in the rows above 190 mm, and the barcode, drawn at 200
            ' mm, in the rows from 195 mm down.
            Dim wm = Ink(page, 0, CInt(190 * pxPerMm)), bc = Ink(page, CInt(195 * pxPerMm), page.Height)
            sizes.Add(New SizeF(wm.Height / pxPerMm, bc.Width / pxPerMm))
            ept.closeComEPT()
        Next
        ' The barcode width in the PDF must be within 10% of the printed width.
        Assert.InRange(sizes(1).Width, sizes(0).Width * 0.9, sizes(0).Width * 1.1)
        Assert.InRange(sizes(0).Height, 79.4 - 1, 79.4 + 1)
        Assert.InRange(sizes(1).Height, 79.4 - 1, 79.4 + 1)
    End Sub

    ' Print and Preview (PDF) alike: a box at its position with its width and height, filled with its
    ' colour; the watermark in its own colour and a barcode in black after a red title.
    <Fact>
    Public Sub PrintAndPdfDrawAFilledBoxAtItsSizeAndTheWatermarkAndBarcodeInTheirColours()
        Dim green As Func(Of Color, Boolean) = Function(c) c.G > 200 AndAlso c.R < 60 AndAlso c.B < 60
        Dim blue As Func(Of Color, Boolean) = Function(c) c.B > 200 AndAlso c.R < 60 AndAlso c.G < 60
        ' The red test is looser than the other two (R above 150), so a dimmer red title still
        ' counts.
        Dim red As Func(Of Color, Boolean) = Function(c) c.R > 150 AndAlso c.G < 60 AndAlso c.B < 60
        For Each pdf In {0, 1}
            Dim ept = NewEPT()
            Dim before = PrinterFiles("EPT Printer").Length
            Assert.True(ept.setPrintName("EPT Printer"))
            Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Print, 210, 297, pdf, 1, 0, 0))
            ept.WriteText("INVOICE", "DejaVu Sans", 28, "255", 20, 10, 1, 0, 0, 0)
            ept.WriteWaterMark(1, 1, True, "COPY", "DejaVu Sans", 20, "16711680", 1, 0, 0, 0)
            ept.WriteBoxHLineVLine(20, 160, 60, 30, "65280", "65280", 0, 2, 1)
            ept.writeBarcode(10, 250, True, "INV42", "128", 3, False, 20, "")
            ept.endDoc()
            Dim page = If(pdf = 1, ModCommon.bmap, New Bitmap(PrinterFiles("EPT Printer").OrderBy(Function(f) f).Skip(before).First()))
            Dim pxPerMm = page.Width / If(pdf = 1, 212, 210)
            ' The box spans 160 to 190 mm, inside the 150 to 200 mm band. Its 60 by 30 mm size is
            ' checked with about a millimetre of slack.
            Dim box = Ink(page, CInt(150 * pxPerMm), CInt(200 * pxPerMm), green)
            Assert.InRange(box.Width / pxPerMm, 59, 62)
            Assert.InRange(box.Height / pxPerMm, 29, 32)
            ' A green centre pixel shows that the box is filled and not just outlined.
            Assert.True(green(page.GetPixel(box.X + box.Width \ 2, box.Y + box.Height \ 2)), "filled")
            Assert.True(Ink(page, CInt(100 * pxPerMm), CInt(155 * pxPerMm), blue).Width > 0, "blue watermark")
            ' The barcode band must hold dark pixels but none that pass the red test.
            Assert.True(Ink(page, CInt(245 * pxPerMm), CInt(280 * pxPerMm)).Width > 0, "barcode")
            Assert.True(Ink(page, CInt(245 * pxPerMm), CInt(280 * pxPerMm), red).Width <= 0, "black barcode")
            ept.closeComEPT()
        Next
    End Sub

    ' The bounds of the dark pixels (or those isInk picks) between rows top and bottom.
    Private Shared Function Ink(page As Bitmap, top As Integer, bottom As Integer, Optional isInk As Func(Of Color, Boolean) = Nothing) As Rectangle
        ' The bounds start out empty. If no pixel matches, FromLTRB(Width, bottom, 0, 0) gives a
        ' width of 0 - Width, which is negative, and callers test for that with Width <= 0.
        Dim x0 = page.Width, y0 = bottom, x1 = -1, y1 = -1
        For y = top To bottom - 1 Step 1
            For x = 0 To page.Width - 1 Step 1
                ' With no predicate, any pixel with brightness below 0.5 counts as ink.
                If If(isInk Is Nothing, page.GetPixel(x, y).GetBrightness() < 0.5, isInk(page.GetPixel(x, y))) Then
                    x0 = Math.Min(x0, x) : x1 = Math.Max(x1, x) : y0 = Math.Min(y0, y) : y1 = Math.Max(y1, y)
                End If
            Next
        Next
        ' Adding 1 makes the right and bottom edges exclusive, so a single inked pixel gives a 1
        ' by 1 rectangle.
        Return Rectangle.FromLTRB(x0, y0, x1 + 1, y1 + 1)
    End Function

    <Fact>
    Public Sub PreviewPageIsTheSizeGivenPlusTwoInPixelSizeUnits()
        Dim ept = NewEPT()
        Assert.True(ept.setPaperSize("1", 7, "INV", "Invoice", Preview, 100, 150, 0, 1, 0, 0))
        ' The preview bitmap is (100 + 2) by (150 + 2) times ModCommon.pixelSize.
        Assert.Equal(New Size(CInt(102 * ModCommon.pixelSize), CInt(152 * ModCommon.pixelSize)), ModCommon.bmap.Size)
        ept.closeComEPT()
    End Sub

    <Fact>
    Public Sub PrinterIsChosenByItsNameInAnyCase()
        Dim ept = NewEPT()
        ' With no printer chosen, the test expects checkVBPowerpackInstalled to return False, and
        ' True once a printer has been set.
        ModCommon.vbPrinter = Nothing
        Assert.False(ept.checkVBPowerpackInstalled())
        ' While no printer is chosen, an unknown name returns False. Once a printer is set, an
        ' unknown name returns True instead.
        Assert.False(ept.setPrintName("No Such Printer"))
        Assert.True(ept.setPrintName("EPT Printer"))
        Assert.True(ept.checkVBPowerpackInstalled())
        Assert.True(ept.setPrintName("Office Printer"))
        Assert.Equal("Office Printer", ModCommon.vbPrinter.DeviceName)
        ' The lookup ignores case; an unknown name keeps the printer already chosen.
        Assert.True(ept.setPrintName("ept printer"))
        Assert.Equal("EPT Printer", ModCommon.vbPrinter.DeviceName)
        Assert.True(ept.setPrintName("No Such Printer"))
        Assert.Equal("EPT Printer", ModCommon.vbPrinter.DeviceName)
    End Sub

    <Fact>
    Public Sub SendToPrinterPassesTheRawTextToThePrinter()
        Dim ept = NewEPT()
        Dim prn = Path.Combine(Root, "printers", "EPT Printer.prn")
        ' The raw text lands in a .prn file named after the printer. Deleting it first means
        ' ReadAllText sees only this test's output.
        If File.Exists(prn) Then File.Delete(prn)
        Dim seen = WithWindows(
            Sub()
                ept.SendToPrinter("Receipt", "RECEIPT 42" & vbCrLf, "EPT Printer")
                ' An unknown printer must raise exactly one window, and that window's text names
                ' the printer.
                ept.SendToPrinter("Receipt", "lost", "No Such Printer")
            End Sub)
        Assert.Equal("RECEIPT 42" & vbCrLf, File.ReadAllText(prn))
        Assert.Single(seen)
        Assert.Contains("No Such Printer", seen(0))
    End Sub

    <Fact>
    Public Sub DownloadWindowOffersThePowerPacks()
        Dim ept = NewEPT()
        ' Exactly one window, titled "Visual Basic Power Packs", is expected.
        Dim seen = WithWindows(Sub() ept.downloadVBPowerpackFrameWork())
        Assert.Equal({"Visual Basic Power Packs"}, seen)
    End Sub
End Class
