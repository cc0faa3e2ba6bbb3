' The state and helpers that ComEPT and the editor windows share.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public Module ModCommon

    Public Const vbMillimeters As Short = ScaleModeConstants.vbMillimeters

    '---- document settings
    Public eptCnString As String = ""
    Public eptDesignPath As String = ""
    Public eptPdfFileName As String = ""
    Public PageIndex As Integer
    Public TempDocType As ComEPT.DocType
    Public eptProfileId As Long
    Public eptProfileSeqNo As String = ""
    Public eptProfileType As String = ""
    Public eptProfileName As String = ""
    Public eptConvertToPdf As Integer
    Public eptOpenPdfFile As Boolean
    Public eptOrientation As Integer
    Public eptCreateTimeLogFile As Integer
    Public eptOffLineSystem As Integer

    '---- pages and drawing. A preview page unit is one millimetre of pixelSize pixels.
    Public pic As FrmViewPrint
    Public PageWidth As Single
    Public PageHeight As Single
    Public pixelSize As Single = 4
    Public vbPrinter As Printer
    Public Printers As New PrinterCollection
    Public grp As PreviewGraphics
    Public bmap As Bitmap
    Public fontAlg As New StringFormat
    Public fontSetting As Font
    Public fontStyle As FontStyle
    Public timerPrintList As New Timer
    Public printerlist As Object

    '---- editors
    Public cnRegLangString As String = ""
    Public regLangProfileId As Long
    Public glb_RLE_ProductCode As Integer
    Public glb_RLE_EditorServerName As String = ""
    Public glb_RLE_EditorServerPassword As String = ""
    Public glb_RLE_EditorServerDatabase As String = ""
    Public glb_RLE_CON As SqlConnection
    Public glb_CustomerCode As Long
    Public glb_ItemCode As Long
    Public glb_RLE_FilterMenuFontName As String = ""

    Private ReadOnly timeLog As New StringBuilder

    ' Logs go to the design folder given to connectCn (the temp folder before that).
    Private Function logFile(name As String) As String
        Return Path.Combine(If(eptDesignPath = "", Path.GetTempPath(), eptDesignPath), name)
    End Function

    Public Sub writeErrorLog(ByVal methodName As String, ByVal errorText As String)
        Try
            File.AppendAllText(logFile("eptErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & methodName & ": " & errorText & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ' Marks the start ("S") or end ("E") of a method while createTimeLogFile is 1; the marks are kept
    ' until createTimeAnalysisFile writes them.
    Public Sub timeAnalysisFunction(ByVal methodName As String, ByVal phase As String)
        If eptCreateTimeLogFile = 1 Then
            timeLog.AppendLine(DateTime.Now.ToString("HH:mm:ss.fff") & vbTab & methodName & vbTab & phase)
        End If
    End Sub

    Public Sub createTimeAnalysisFile()
        If timeLog.Length > 0 Then
            File.AppendAllText(logFile("eptTimeLog.txt"), timeLog.ToString)
            timeLog.Clear()
        End If
    End Sub

    Public Sub deleteLogFile()
        If File.Exists(logFile("eptErrorLog.txt")) Then File.Delete(logFile("eptErrorLog.txt"))
    End Sub

    Public Sub deleteTimeLogFile()
        If File.Exists(logFile("eptTimeLog.txt")) Then File.Delete(logFile("eptTimeLog.txt"))
    End Sub

    Public Sub killProcessFile(ByVal processName As String)
        For Each p In Process.GetProcessesByName(processName)
            Try
                p.Kill()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub clearMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ' A blank PageWidth x PageHeight pixel page for the preview's current page, with grp drawing
    ' on it in millimetres (pixelSize pixels each).
    Public Function CreateBitMapImage() As Boolean
        bmap = New Bitmap(CInt(PageWidth), CInt(PageHeight))
        grp = New PreviewGraphics(bmap)
        If pic IsNot Nothing Then pic.SetCurrentPage(bmap)
        Return True
    End Function

    ' A VB colour number (&HBBGGRR, e.g. 255 = red) as a Color.
    Public Function getColorCode(ByVal colorNumber As String) As Color
        Return ColorTranslator.FromOle(CInt(colorNumber))
    End Function

    ' The text a barcode font draws, (0), and the font's name, (1). enCode "128" gives Code 128 (set B,
    ' start, check and stop characters), anything else Code 39 (*TEXT*). fontVersion 1-5 picks the
    ' bar height XS, S, M, L, XL (M otherwise); humanRead picks the Code 39 font with the text under it.
    Public Function BarCodeFontEncode(ByRef barcodeText As String, ByRef enCode As String, ByRef fontVersion As Integer, ByRef humanRead As Boolean) As String()
        Dim sizes() As String = {"XS", "S", "M", "L", "XL"}
        Dim size = If(fontVersion >= 1 AndAlso fontVersion <= 5, sizes(fontVersion - 1), "M")
        If enCode IsNot Nothing AndAlso enCode.Contains("128") Then
            Dim sum As Integer = 104
            For i = 1 To barcodeText.Length
                sum += (AscW(barcodeText(i - 1)) - 32) * i
            Next
            Dim check = sum Mod 103
            Return {ChrW(204) & barcodeText & ChrW(If(check < 95, check + 32, check + 100)) & ChrW(206), "IDAutomationC128" & size}
        End If
        Return {"*" & barcodeText.ToUpper & "*", If(humanRead, "IDAutomationHC39", "IDAutomationC39") & size}
    End Function

    ' Writes the preview pages as a PDF into <design path>\PDF and opens it when eptOpenPdfFile is set.
    Public Sub saveToPdf()
        Dim folder = Path.Combine(If(eptDesignPath = "", Path.GetTempPath(), eptDesignPath), "PDF")
        Directory.CreateDirectory(folder)
        Dim fileName = Path.Combine(folder, If(eptProfileName = "", "ept", eptProfileName) & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & ".pdf")
        Using doc As New PdfDocument
            For Each pageImage In pic.Pages
                Dim ms As New MemoryStream
                pageImage.Save(ms, Imaging.ImageFormat.Png)
                ms.Position = 0
                Dim pdfPage = doc.AddPage()
                pdfPage.Width = XUnit.FromMillimeter(pageImage.Width / pixelSize)
                pdfPage.Height = XUnit.FromMillimeter(pageImage.Height / pixelSize)
                Using gfx = XGraphics.FromPdfPage(pdfPage), img = XImage.FromStream(ms)
                    gfx.DrawImage(img, 0, 0, pdfPage.Width.Point, pdfPage.Height.Point)
                End Using
            Next
            doc.Save(fileName)
        End Using
        eptPdfFileName = fileName
        If eptOpenPdfFile Then
            Try
                Process.Start(fileName)
            Catch ex As Exception
                writeErrorLog("saveToPdf", ex.ToString)
            End Try
        End If
    End Sub

End Module

' The preview page's drawing surface (grp): the Graphics members ComEPT calls, in millimetres of
' pixelSize pixels. Under that scale libgdiplus takes a font's points and a picture's pixels for
' millimetres, and loses underline and strikeout of a font sized in millimetres; so text is drawn
' unscaled, at its point size in the page's pixels, and a picture drawn without a size keeps its
' own size, as on the printer.
Public Class PreviewGraphics
    Implements IDisposable
    Private ReadOnly g As Graphics

    Public Sub New(page As Bitmap)
        g = Graphics.FromImage(page)
        g.Clear(Color.White)
        g.PageUnit = GraphicsUnit.Pixel
        g.ScaleTransform(pixelSize, pixelSize)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    End Sub

    Private Shared Function PixelFont(font As Font) As Font
        Return New Font(font.FontFamily, font.SizeInPoints / 72 * 25.4F * pixelSize, font.Style, GraphicsUnit.Pixel)
    End Function

    Public Function MeasureString(text As String, font As Font) As SizeF
        Using f = PixelFont(font)
            Dim size = g.MeasureString(text, f)
            Return New SizeF(size.Width / pixelSize, size.Height / pixelSize)
        End Using
    End Function

    Public Sub DrawString(text As String, font As Font, brush As Brush, x As Single, y As Single, format As StringFormat)
        Dim state = g.Save()
        g.ResetTransform()
        Using f = PixelFont(font)
            g.DrawString(text, f, brush, x * pixelSize, y * pixelSize, format)
        End Using
        g.Restore(state)
    End Sub

    Public Sub DrawLine(pen As Pen, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
        g.DrawLine(pen, x1, y1, x2, y2)
    End Sub

    Public Sub DrawRectangle(pen As Pen, x As Single, y As Single, width As Single, height As Single)
        g.DrawRectangle(pen, x, y, width, height)
    End Sub

    Public Sub FillRectangle(brush As Brush, x As Single, y As Single, width As Single, height As Single)
        g.FillRectangle(brush, x, y, width, height)
    End Sub

    Public Sub DrawImage(picture As Image, rect As Rectangle)
        g.DrawImage(picture, rect)
    End Sub

    Public Sub DrawImage(picture As Image, x As Single, y As Single)
        g.DrawImage(picture, x, y, picture.Width / picture.HorizontalResolution * 25.4F, picture.Height / picture.VerticalResolution * 25.4F)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        g.Dispose()
    End Sub
End Class
