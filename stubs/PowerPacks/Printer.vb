' Stand-in for Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6 (Printer, PrinterCollection,
' ScaleModeConstants): only the members EPTRegLib calls. There are no real printers here: each printer
' draws its pages onto A4 bitmaps and, at EndDoc, writes them as PNG files into a folder named after the
' printer. The printers are the names listed (separated by ";") in the environment setting VB6_PRINTERS;
' the folders are made under VB6_PRINTER_DIR (default: <temp>/printers).
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.IO

Namespace Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6

    Public Enum ScaleModeConstants As Short
        vbUser = 0
        vbTwips = 1
        vbPoints = 2
        vbPixels = 3
        vbCharacters = 4
        vbInches = 5
        vbMillimeters = 6
        vbCentimeters = 7
    End Enum

    Public Class PrinterCollection
        Private ReadOnly list As New List(Of Printer)

        Public Sub New()
            Dim names = If(Environment.GetEnvironmentVariable("VB6_PRINTERS"), "")
            For Each n In names.Split(";"c)
                If n.Trim <> "" Then list.Add(New Printer(n.Trim))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Printer
            Get
                Return list(index)
            End Get
        End Property
    End Class

    Public Class Printer
        Private Const Dpi As Single = 150
        Private ReadOnly pages As New List(Of Bitmap)
        Private page As Graphics
        Private _scaleMode As Short = ScaleModeConstants.vbTwips
        Private jobNo As Integer

        Public ReadOnly Property DeviceName As String
        Public Property FontName As String = "Arial"
        Public Property FontSize As Single = 10
        Public Property FontBold As Boolean
        Public Property FontUnderline As Boolean
        Public Property FontItalic As Boolean
        Public Property FontStrikethru As Boolean
        Public Property CurrentX As Single
        Public Property CurrentY As Single
        Public Property ForeColor As Integer = 0
        Public Property FillColor As Integer = 0
        Public Property FillStyle As Short = 1   ' 1 = transparent, 0 = solid
        Public Property DrawWidth As Short = 1   ' in device pixels

        Public Sub New(deviceName As String)
            Me.DeviceName = deviceName
        End Sub

        Public Property ScaleMode As Short
            Get
                Return _scaleMode
            End Get
            Set(value As Short)
                _scaleMode = value
                CurrentX = 0
                CurrentY = 0
            End Set
        End Property

        ''' <summary>
        ''' ScaleLeft is always 0 and read-only here, unlike the PowerPacks Printer, whose ScaleLeft
        ''' can be set to shift the user origin. So Print's return to the left edge always goes to x
        ''' = 0.
        ''' </summary>
        Public ReadOnly Property ScaleLeft As Single
            Get
                Return 0
            End Get
        End Property

        ' Device pixels per scale unit.
        Private ReadOnly Property UnitPx As Single
            Get
                Select Case _scaleMode
                    Case ScaleModeConstants.vbPoints : Return Dpi / 72
                    Case ScaleModeConstants.vbPixels : Return 1
                    Case ScaleModeConstants.vbInches : Return Dpi
                    Case ScaleModeConstants.vbMillimeters : Return Dpi / 25.4F
                    Case ScaleModeConstants.vbCentimeters : Return Dpi / 2.54F
                    ' vbUser and vbCharacters fall through to twips here. The PowerPacks Printer
                    ' scales vbCharacters as 120 twips across and 240 down, and vbUser by the
                    ' Scale properties.
                    Case Else : Return Dpi / 1440
                End Select
            End Get
        End Property

        Private Function CurrentPage() As Graphics
            If page Is Nothing Then
                ' Every page is an A4 bitmap at 150 dpi, 1240 x 1754 pixels (210 / 25.4 * 150 and
                ' 297 / 25.4 * 150, rounded), whatever paper size or resolution a real printer
                ' would report.
                Dim bmp As New Bitmap(CInt(210 / 25.4 * Dpi), CInt(297 / 25.4 * Dpi))
                bmp.SetResolution(Dpi, Dpi)
                pages.Add(bmp)
                page = Graphics.FromImage(bmp)
                page.Clear(Color.White)
                page.PageUnit = GraphicsUnit.Pixel
                page.SmoothingMode = SmoothingMode.AntiAlias
            End If
            Return page
        End Function

        Private Function CurrentFont() As Font
            Dim style = FontStyle.Regular
            If FontBold Then style = style Or FontStyle.Bold
            If FontItalic Then style = style Or FontStyle.Italic
            If FontUnderline Then style = style Or FontStyle.Underline
            If FontStrikethru Then style = style Or FontStyle.Strikeout
            Return New Font(FontName, FontSize * Dpi / 72, style, GraphicsUnit.Pixel)
        End Function

        Private Function Measure(text As String) As SizeF
            Using f = CurrentFont()
                Dim s = CurrentPage().MeasureString(text, f, PointF.Empty, StringFormat.GenericTypographic)
                Return New SizeF(s.Width / UnitPx, f.GetHeight(Dpi) / UnitPx)
            End Using
        End Function

        Public Function TextWidth(text As String) As Single
            Return Measure(text).Width
        End Function

        Public Function TextHeight(text As String) As Single
            Return Measure(text).Height
        End Function

        ' Draws the text at CurrentX/CurrentY; the next line starts at the left edge below it.
        Public Sub Print(ParamArray args() As Object)
            Dim text = String.Join(" ", Array.ConvertAll(args, Function(a) CStr(a)))
            Using f = CurrentFont(), b As New SolidBrush(ColorTranslator.FromOle(ForeColor))
                CurrentPage().DrawString(text, f, b, CurrentX * UnitPx, CurrentY * UnitPx, StringFormat.GenericTypographic)
            End Using
            CurrentY += TextHeight(text)
            CurrentX = ScaleLeft
        End Sub

        ' A line from (x1,y1) to (x2,y2), or with box a rectangle with those corners, filled with
        ' FillColor when FillStyle is solid.
        Public Sub Line(x1 As Single, y1 As Single, x2 As Single, y2 As Single, Optional color As Integer = -1, Optional box As Boolean = False)
            Dim g = CurrentPage()
            Dim c = ColorTranslator.FromOle(If(color = -1, ForeColor, color))
            If color <> -1 AndAlso (color >> 24) <> 0 Then c = System.Drawing.Color.FromArgb(color)
            Using p As New Pen(c, Math.Max(1, CInt(DrawWidth)))
                If box Then
                    Dim r = RectangleF.FromLTRB(Math.Min(x1, x2) * UnitPx, Math.Min(y1, y2) * UnitPx, Math.Max(x1, x2) * UnitPx, Math.Max(y1, y2) * UnitPx)
                    ' Only FillStyle 0 fills the box. The hatch fill styles 2 to 7 that the
                    ' PowerPacks Printer draws leave the box unfilled here.
                    If FillStyle = 0 Then
                        Using b As New SolidBrush(ColorTranslator.FromOle(FillColor))
                            g.FillRectangle(b, r)
                        End Using
                    End If
                    g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
                Else
                    g.DrawLine(p, x1 * UnitPx, y1 * UnitPx, x2 * UnitPx, y2 * UnitPx)
                End If
            End Using
            CurrentX = x2
            CurrentY = y2
        End Sub

        ' Draws the picture at (x,y); without a size it keeps the picture's own size.
        Public Sub PaintPicture(picture As Image, x As Single, y As Single, Optional width As Object = Nothing, Optional height As Object = Nothing)
            Dim w = If(width Is Nothing, picture.Width / picture.HorizontalResolution * Dpi, CSng(width) * UnitPx)
            Dim h = If(height Is Nothing, picture.Height / picture.VerticalResolution * Dpi, CSng(height) * UnitPx)
            CurrentPage().DrawImage(picture, x * UnitPx, y * UnitPx, w, h)
        End Sub

        Public Sub NewPage()
            CurrentPage()
            page.Dispose()
            page = Nothing
            CurrentPage()
            CurrentX = 0
            CurrentY = 0
        End Sub

        ' Ends the job: the pages go to <VB6_PRINTER_DIR>/<printer name>/<time>_<job>_page<N>.png.
        Public Sub EndDoc()
            If page IsNot Nothing Then page.Dispose()
            page = Nothing
            If pages.Count = 0 Then Return
            Dim root = Environment.GetEnvironmentVariable("VB6_PRINTER_DIR")
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Path.GetTempPath(), "printers")
            Dim folder = Path.Combine(root, DeviceName)
            Directory.CreateDirectory(folder)
            jobNo += 1
            Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_" & jobNo
            For i = 0 To pages.Count - 1
                pages(i).Save(Path.Combine(folder, stamp & "_page" & (i + 1) & ".png"), Imaging.ImageFormat.Png)
                pages(i).Dispose()
            Next
            pages.Clear()
            CurrentX = 0
            CurrentY = 0
        End Sub
    End Class

End Namespace
