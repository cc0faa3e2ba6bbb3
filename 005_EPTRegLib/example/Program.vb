' Example host: does what the POS program does with the EPTRegLib.ComEPT COM object, and no more.
' Usage: EPTExample.exe <printer> <output folder> [<server> <password> <database>]
' It prints a two-page document on the printer, writes a PDF of a preview into <output folder>\PDF and,
' when a server is given, opens the regional language editor, the customer master and the unicode editor.
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim printerName = If(args.Length > 0, args(0), "EPT Printer")
        Dim designPath = If(args.Length > 1, args(1), IO.Path.Combine(Environment.CurrentDirectory, "ept"))
        IO.Directory.CreateDirectory(designPath)
        Dim logo = IO.Path.Combine(designPath, "logo.png")
        Using bmp As New Bitmap(120, 60), g = Graphics.FromImage(bmp)
            g.Clear(Color.LightSkyBlue)
            g.FillEllipse(Brushes.DarkBlue, 30, 5, 60, 50)
            bmp.Save(logo, Imaging.ImageFormat.Png)
        End Using

        Dim ept = CreateObject("EPTRegLib.ComEPT")
        ept.connectCn("medishopdb", designPath)

        ' A two-page document on the printer (Print = 0).
        Console.WriteLine("setPrintName: " & ept.setPrintName(printerName))
        Console.WriteLine("setPaperSize (print): " & ept.setPaperSize("1", 1, "INV", "Invoice", 0, 210, 297, 0, 1, 0, 0))
        WriteDocument(ept, logo)
        ept.endDoc()
        Console.WriteLine("Printed two pages on " & printerName & ".")

        ' The same document as a PDF: with convertToPdf = 1 the print is drawn as a preview and saved.
        Console.WriteLine("setPaperSize (pdf): " & ept.setPaperSize("1", 1, "INV", "Invoice", 0, 210, 297, 1, 1, 0, 0))
        WriteDocument(ept, logo)
        ept.endDoc()
        Console.WriteLine("PDF: " & ept.getPdfFileName())
        ept.closeComEPT()

        If args.Length >= 5 Then
            ept.RLE_Product("rpos6")
            ept.RLE_ServerName(args(2))
            ept.RLE_ServerPassword(args(3))
            ept.RLE_ServerDatabaseName(args(4))
            ept.ShowRegLanguageEditor(0)
            ept.ShowCustomerMaster(1)
            ept.showRegionalEditor(args(4), 1)
        End If
    End Sub

    Private Sub WriteDocument(ept As Object, logo As String)
        ept.WriteWaterMark(1, 1, True, "SAMPLE", "DejaVu Sans", 20, "12632256", 1, 0, 0, 0)
        ept.WriteImage(logo, 10, 10, 30, 15)
        ept.WriteText("INVOICE", "DejaVu Sans", 20, "255", 50, 12, 1, 0, 0, 0)
        ept.WriteText("Customer: Cash customer", "DejaVu Serif", 11, "0", 10, 35, 0, 0, 1, 0)
        ept.WriteBoxHLineVLine(10, 45, 190, 60, "8388608", "15794160", 0, 2, 1)
        ept.WriteBoxHLineVLine(10, 55, 200, 0, "0", "0", 1, 1, 3)
        ept.WriteText("Item           Qty    Amount", "DejaVu Sans Mono", 10, "0", 12, 48, 1, 1, 0, 0)
        ept.WriteText("Paracetamol      2      40.00", "DejaVu Sans Mono", 10, "0", 12, 58, 0, 0, 0, 0)
        ept.writeBarcode(10, 110, True, "INV0001", "39", 3, True, 24, "")
        ept.newPage()
        ept.WriteText("Page 2: terms and conditions", "DejaVu Sans", 12, "16711680", 10, 20, 0, 0, 0, 1)
        ept.WriteBoxHLineVLine(105, 30, 0, 120, "0", "0", 1, 1, 2)
    End Sub

End Module
