' Exposes a COM-visible object that lets a caller build a document page by page and send it either
' straight to a Windows printer or into preview pages that are shown in a viewer form or saved as
' PDF. A caller stores the connection and design path with connectCn, picks a printer with
' setPrintName, starts the document with setPaperSize, draws with the Write methods and
' writeBarcode, adds pages with newPage, and finishes with endDoc; closeComEPT then releases the
' drawing objects. Every drawing method branches on the shared TempDocType, drawing through
' vbPrinter for Print and through grp for Preview. Each one records start and end marks with
' timeAnalysisFunction and logs failures with writeErrorLog instead of passing them to the caller.
' The rest of the class opens editor and maintenance forms against a SQL Server database described
' through the RLE_ methods, sends raw strings to a printer, and checks whether the printer object
' can be read.
Imports System.IO
Imports EPTRegLib.ModCommon
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6


''' <summary>
''' COM registration takes the class, interface and events identifiers from this attribute, in that
''' order; the three constants below hold the same values and must be kept identical to them.
''' </summary>
<Microsoft.VisualBasic.ComClass("e78f5d87-1666-46c0-8996-c12fb706c310", "d845bcbc-02b2-4101-96f3-fcc30124663d", "33448c6a-abaf-4d9e-8aba-2c58e87302a1")> _
Public Class ComEPT

#Region "COM GUIDs"
    Public Const ClassId As String = "e78f5d87-1666-46c0-8996-c12fb706c310"
    Public Const InterfaceId As String = "d845bcbc-02b2-4101-96f3-fcc30124663d"
    Public Const EventsId As String = "33448c6a-abaf-4d9e-8aba-2c58e87302a1"
#End Region

    ''' <summary>
    ''' COM creation needs a public constructor without parameters, so this one exists even though
    ''' it only calls the base constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Print:Print my form.
    ''' Preview:Preview my form before print.
    ''' </summary>
    ''' <remarks></remarks>

    Enum DocType
        ''' <summary>
        ''' Print draws through vbPrinter, whose units become millimetres in setPrintName; Preview
        ''' draws through grp, and endDoc then shows those pages in the viewer form or saves them as
        ''' PDF.
        ''' </summary>
        Print
        Preview
    End Enum


#Region "---PrintPreview--"

    '----EPT Main Begin------

    ''' <summary>
    ''' connect Connect database
    ''' </summary>
    ''' <param name="cnString">Connect database name</param>
    ''' <param name="designPath">Design path</param>
    ''' <returns>Value</returns>
    ''' <remarks></remarks>
    Public Function connectCn(ByVal cnString As String, ByVal designPath As String) As Boolean
        ' Only stores the two strings and clears old log files; no database is opened here.
        ' Returns True when that succeeds and the default False when anything throws, after
        ' logging it.
        Try
            eptCnString = cnString
            ' eptDesignPath is read again by setPaperSize to locate the eptBarcodeImage folder.
            eptDesignPath = designPath

            deleteLogFile()
            deleteTimeLogFile()
            connectCn = True
        Catch ex As Exception
            writeErrorLog("connectCn", ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' setPaperSize Set paper size
    '''     profileId=Profile id
    '''     tDocType=Doc type
    '''     Width=Paper size width
    '''     Height=Paper size height
    '''     convertToPdf = convert pdf file
    '''     orientation=1 is portrait, 2 is landscape
    '''     createTimeLogFile=Create time analysis (1 is yes,0 isno)(Use for check the function process time)
    '''     offLineSystem=1 as yes
    ''' </summary>
    ''' <param name="profileSeqNo">Profile sequence no</param>
    ''' <param name="profileId">Profile id</param>
    ''' <param name="profileType">Profile type</param>
    ''' <param name="profileName">Profile name</param>
    ''' <param name="tDocType">doc type</param>
    ''' <param name="Width">Width</param>
    ''' <param name="Height">Height</param>
    ''' <param name="convertToPdf">convert pdf file</param>
    ''' <param name="orientation">1 is portrait, 2 is landscape</param>
    ''' <param name="createTimeLogFile">Create time analysis</param>
    ''' <param name="offLineSystem">offline sytem (1=yes)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function setPaperSize(ByVal profileSeqNo As String, ByVal profileId As Long, ByVal profileType As String, _
                                 ByVal profileName As String, ByVal tDocType As DocType, ByVal Width As Single, _
                                 ByVal Height As Single, ByVal convertToPdf As Integer, ByVal orientation As Integer, _
                                 ByVal createTimeLogFile As Integer, ByVal offLineSystem As Integer) As Boolean

        ' Must run before any Write method, newPage or endDoc, because it creates pic and sets
        ' TempDocType, which all of them read. The result is True for Print, whatever
        ' CreateBitMapImage returns for Preview, and the default False after any caught exception.
        Try
            ' Old .gif files in the design path's eptBarcodeImage folder are removed at the start
            ' of each document.
            Dim sourcePath As String = eptDesignPath & "\eptBarcodeImage"

            deleteAllTempFiles(sourcePath, "gif")

            ' PageIndex restarts at zero for each new document.
            PageIndex = 0
            TempDocType = tDocType

            eptProfileId = profileId
            eptProfileSeqNo = profileSeqNo
            eptProfileType = profileType
            eptProfileName = profileName
            eptConvertToPdf = convertToPdf
            ' Cleared on every call so the previous document's setting does not carry over; only
            ' the PDF branch below can set it to True.
            eptOpenPdfFile = False

            eptOrientation = orientation
            eptCreateTimeLogFile = createTimeLogFile
            eptOffLineSystem = offLineSystem

            ' A fresh viewer form is made for each document; newPage and endDoc use it in Preview
            ' mode.
            pic = New FrmViewPrint

            ' -------  Start Create Loh File
            timeAnalysisFunction("setPaperSize", "S")

            '''If convert to pdf =1 , no open file , tDocType as Preview
            If eptConvertToPdf = 1 Then
                ' With PDF output, a Print request is rendered as Preview so that there are pages
                ' to convert, and the open flag stays False; a Preview request stays Preview and
                ' the open flag is set. Example: tDocType Print with convertToPdf 1 gives
                ' TempDocType Preview and eptOpenPdfFile False.
                If TempDocType = ComEPT.DocType.Print Then
                    TempDocType = ComEPT.DocType.Preview
                Else
                    eptOpenPdfFile = True
                End If
            End If

            '---delete time log file
            deleteLogFile()
            deleteTimeLogFile()

            If TempDocType = ComEPT.DocType.Preview Then
                ' Preview adds 2 to each dimension before scaling by pixelSize; for example, Width
                ' 210 becomes 212 times pixelSize.
                PageWidth = (Width + 2) * pixelSize
                PageHeight = (Height + 2) * pixelSize

                ' The page index is cleared and a first page created in the viewer before the
                ' bitmap for drawing is made.
                pic.ClearPageIndex()
                pic.CreateNewPage()

                timeAnalysisFunction("setPaperSize", "E")
                'Create Image Page
                setPaperSize = CreateBitMapImage()
            Else
                ' Print keeps the sizes as given; WriteWaterMark compares them with printer text
                ' sizes, which are in millimetres after setPrintName.
                PageWidth = Width
                PageHeight = Height

                timeAnalysisFunction("setPaperSize", "E")

                setPaperSize = True
            End If

        Catch er As OutOfMemoryException

            ' Both handlers close the timing mark and log the error, after which the function
            ' returns its default False.
            timeAnalysisFunction("setPaperSize", "E")
            writeErrorLog("setPaperSize", er.ToString)

        Catch ex As Exception

            timeAnalysisFunction("setPaperSize", "E")
            writeErrorLog("setPaperSize", ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' newPage() Create a new page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function newPage() As Boolean

        timeAnalysisFunction("newPage", "S")

        Try

            ' Adds a page on whichever target setPaperSize chose: a new printer page for Print, or
            ' another page in the viewer form for Preview.
            If TempDocType = ComEPT.DocType.Print Then
                vbPrinter.NewPage()
            Else
                pic.CreateNewPage()
            End If

        Catch er As OutOfMemoryException

            timeAnalysisFunction("newPage", "E")
            writeErrorLog("newPage", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("newPage", "E")
            writeErrorLog("newPage", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("newPage", "E")
            writeErrorLog("newPage", ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' setPrintName() Set printer name
    ''' </summary>
    ''' <param name="eptPrinter">Printer Name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function setPrintName(ByVal eptPrinter As String) As Boolean

        timeAnalysisFunction("setPrintName", "S")

        Try
            ' check starts True and turns False only when the current printer already has the
            ' requested name, so the printer list is searched only when a change is needed.
            Dim check As Boolean = True
            Dim j As Integer

            '---- Create Instance of First Connected Printer.
            If Not vbPrinter Is Nothing Then
                If vbPrinter.DeviceName.ToLower = eptPrinter.ToLower Then
                    check = False
                End If
            End If

            If check Then
                ' Printers is walked in order, and the first matching name wins.
                For j = 0 To Printers.Count - 1
                    ' Compared ignoring case, as above. If no name matches, vbPrinter stays as it
                    ' was; if it is still Nothing, the ScaleMode line throws and False is
                    ' returned.
                    If Printers(j).DeviceName.ToLower = eptPrinter.ToLower Then
                        vbPrinter = Printers(j)
                        Exit For
                    End If
                Next j
            End If


            ' Millimetre scale makes every later Print-mode coordinate, and every TextWidth and
            ' TextHeight result, count in millimetres; it is set even when the printer was not
            ' changed.
            vbPrinter.ScaleMode = vbMillimeters
            setPrintName = True


        Catch er As OutOfMemoryException

            timeAnalysisFunction("setPrintName", "E")
            writeErrorLog("setPrintName", er.ToString)
            setPrintName = False


        Catch ot As StackOverflowException

            timeAnalysisFunction("setPrintName", "E")
            writeErrorLog("setPrintName", ot.ToString)
            setPrintName = False

        Catch ex As Exception

            timeAnalysisFunction("setPrintName", "E")
            writeErrorLog("setPrintName", ex.ToString)
            setPrintName = False
        End Try
    End Function

    ''' <summary>
    ''' WriteWaterMark()
    '''	 perSheetColumn= Per sheet column
    '''	 columnPosition = column print position...(1 as Horizontal, 2 as Vertical)
    '''     inCenter = print one water mark in center of page.
    '''	 printContent= Display content
    ''' </summary>
    ''' <param name="perSheetColumn">Per Sheet Column</param>
    ''' <param name="columnPosition">Column print position</param>
    ''' <param name="inCenter">Print one watermark in center of page</param>
    ''' <param name="printContent">Print watermark</param>
    ''' <param name="fontName">Font-setType(e.g: Arial, Courier...)</param>
    ''' <param name="fontSize">Font size</param>
    ''' <param name="foreColor">Text color</param>
    ''' <param name="fontBold">Watermark Bold</param>
    ''' <param name="fontUnderLine">Underline</param>
    ''' <param name="fontItalic">Italic</param>
    ''' <param name="fontStrikethru">Strikethru</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteWaterMark(ByVal perSheetColumn As Integer, ByVal columnPosition As Integer, ByVal inCenter As Boolean, ByVal printContent As String, _
                                   ByVal fontName As String, ByVal fontSize As Integer, ByVal foreColor As String, _
                                   ByVal fontBold As Integer, ByVal fontUnderLine As Integer, _
                                   ByVal fontItalic As Integer, ByVal fontStrikethru As Integer) As Boolean
        ' Repeats printContent across the page as a watermark, either tiled in rows or once per
        ' column band when inCenter is True, on the printer or on the preview surface.
        Dim i As Integer

        Dim width As Integer
        Dim height As Integer
        Dim wordHeight As Single
        Dim wordWidth As Single
        Dim checkWidth As Single
        Dim checkHeight As Single

        Dim startX As Integer
        Dim startY As Integer

        timeAnalysisFunction("WriteWaterMark", "S")

        Try
            If TempDocType = ComEPT.DocType.Print Then

                ' Font flags are reset before being set from the 1/0 arguments, so styles from an
                ' earlier call do not carry over; any value other than 1 means off.
                vbPrinter.FontName = fontName
                vbPrinter.FontSize = fontSize
                vbPrinter.FontBold = False
                vbPrinter.FontUnderline = False
                vbPrinter.FontItalic = False
                vbPrinter.FontStrikethru = False

                If fontBold = 1 Then vbPrinter.FontBold = True
                If fontUnderLine = 1 Then vbPrinter.FontUnderline = True
                If fontItalic = 1 Then vbPrinter.FontItalic = True
                If fontStrikethru = 1 Then vbPrinter.FontStrikethru = True

                ' The string colour is converted to a number for the printer, as in WriteText.
                vbPrinter.ForeColor = foreColor

                ' Text sizes come from the printer in its scale units, millimetres after
                ' setPrintName.
                wordWidth = vbPrinter.TextWidth(printContent)
                wordHeight = vbPrinter.TextHeight(printContent)

                ' The quotients are rounded when stored in Integers; for example, PageHeight 297
                ' over wordHeight 10 is 29.7, giving 30 rows. The +1 in the column divisor lowers
                ' the column count, while the step between copies below is wordWidth alone.
                height = PageHeight / wordHeight
                width = PageWidth / (wordWidth + 1)

                startX = 0
                startY = 0

                ' checkWidth or checkHeight becomes the size of one column band; each copy is
                ' centred across its band and placed half a band down, less one text height.
                ' Example: PageWidth 200, perSheetColumn 2, columnPosition 1 and wordWidth 40 give
                ' bands of 100, with startX 30 and then 130.
                If inCenter = True Then
                    checkWidth = PageWidth
                    checkHeight = PageHeight
                    ' columnPosition 1 splits the width and 2 splits the height; any other value
                    ' leaves one full-page band, and every later copy is then printed at the same
                    ' spot as the first.
                    If columnPosition = 1 Then
                        checkWidth = checkWidth / perSheetColumn
                    ElseIf columnPosition = 2 Then
                        checkHeight = checkHeight / perSheetColumn
                    End If

                    ' With perSheetColumn 0 and columnPosition 1 or 2, the band size is infinite,
                    ' so storing this result in the Integer startX throws; the exception is caught
                    ' and logged below.
                    startX = (checkWidth - wordWidth) / 2
                    startY = (checkHeight / 2) - wordHeight

                    For i = 1 To perSheetColumn
                        If i > 1 Then
                            If columnPosition = 1 Then
                                startX = checkWidth + startX
                            ElseIf columnPosition = 2 Then
                                startY = checkHeight + startY
                            End If
                        End If
                        vbPrinter.CurrentX = startX
                        vbPrinter.CurrentY = startY
                        vbPrinter.Print(printContent)
                    Next i

                Else
                    ' Copies run left to right with a step of wordWidth; after each row, X goes
                    ' back to the printer's ScaleLeft and Y moves down one text height.
                    For h = 1 To Int(height)

                        For w = 1 To Int(width)
                            vbPrinter.CurrentX = startX
                            vbPrinter.CurrentY = startY
                            vbPrinter.Print(printContent)
                            startX = startX + wordWidth
                        Next w

                        startX = vbPrinter.ScaleLeft
                        startY = startY + wordHeight

                    Next h
                End If

                '-------------------------------------------------------------------------------
            ElseIf TempDocType = ComEPT.DocType.Preview Then


                ' Preview repeats the same layout on grp, but it takes the page size from the
                ' bitmap divided by pixelSize and the text size from MeasureString.
                Dim wordStyle As FontStyle = Nothing
                Dim wordAlignment As New StringFormat
                Dim wordcolor As Color
                Dim realHeight As SizeF

                ' getColorCode turns the colour string into a Color for the brush, whereas the
                ' printer branch assigns the string directly.
                wordcolor = getColorCode(foreColor)
                wordAlignment.Alignment = StringAlignment.Near

                ' Each branch tests all four flags exactly, so a combination not named here falls
                ' to the single-style branches at the end, which take the first set flag in the
                ' order bold, italic, underline, strikeout.
                If fontBold = 1 And fontUnderLine = 1 And fontItalic = 1 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontUnderLine = 1 And fontItalic = 1 And fontStrikethru = 0 Then
                    wordStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
                ElseIf fontBold = 1 And fontUnderLine = 0 And fontItalic = 1 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontUnderLine = 0 And fontItalic = 0 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Bold Or FontStyle.Strikeout
                ElseIf fontBold = 0 And fontUnderLine = 1 And fontItalic = 1 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Italic Or FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 0 And fontUnderLine = 1 And fontItalic = 1 And fontStrikethru = 0 Then
                    wordStyle = FontStyle.Italic Or FontStyle.Underline
                ElseIf fontBold = 0 And fontUnderLine = 0 And fontItalic = 1 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Italic Or FontStyle.Strikeout
                ElseIf fontBold = 0 And fontUnderLine = 1 And fontItalic = 0 And fontStrikethru = 1 Then
                    wordStyle = FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 Then
                    wordStyle = FontStyle.Bold
                ElseIf fontItalic = 1 Then
                    wordStyle = FontStyle.Italic
                ElseIf fontUnderLine = 1 Then
                    wordStyle = FontStyle.Underline
                ElseIf fontStrikethru = 1 Then
                    wordStyle = FontStyle.Strikeout
                Else
                    wordStyle = FontStyle.Regular
                End If

                Dim wordSetting As Font = New Font(fontName, fontSize, wordStyle)

                ' Text is measured on grp with the same font that is then drawn.
                realHeight = grp.MeasureString(printContent, wordSetting)
                wordHeight = realHeight.Height
                wordWidth = realHeight.Width

                ' Unlike the Print branch, the +1 here is added after the division, giving one
                ' extra column; for example, a width of 200 and a wordWidth of 40 give 6 columns.
                height = bmap.Size.Height / pixelSize / wordHeight
                width = bmap.Size.Width / pixelSize / wordWidth + 1

                startX = 0
                startY = 0

                If inCenter = True Then
                    ' Centring works as in the Print branch, but the bands are measured from the
                    ' bitmap size divided by pixelSize.
                    checkWidth = bmap.Size.Width / pixelSize
                    checkHeight = bmap.Size.Height / pixelSize
                    If columnPosition = 1 Then
                        checkWidth = checkWidth / perSheetColumn
                    ElseIf columnPosition = 2 Then
                        checkHeight = checkHeight / perSheetColumn
                    End If

                    startX = (checkWidth - wordWidth) / 2
                    startY = (checkHeight / 2) - wordHeight

                    For i = 1 To perSheetColumn
                        If i > 1 Then
                            If columnPosition = 1 Then
                                startX = checkWidth + startX
                            ElseIf columnPosition = 2 Then
                                startY = checkHeight + startY
                            End If
                        End If
                        grp.DrawString(printContent, wordSetting, New SolidBrush(wordcolor), startX, startY, _
                                       wordAlignment)
                    Next i
                Else

                    For h = 1 To Int(height)

                        For w = 1 To Int(width)
                            grp.DrawString(printContent, wordSetting, New SolidBrush(wordcolor), startX, startY, _
                                           wordAlignment)
                            startX = startX + wordWidth
                        Next w
                        ' Rows restart at X 0 here, where the printer branch uses ScaleLeft.
                        startX = 0
                        startY = startY + wordHeight
                    Next h

                End If

            End If

            timeAnalysisFunction("WriteWaterMark", "E")

            '-------------------------------------------------------------------------------
        Catch er As OutOfMemoryException

            timeAnalysisFunction("WriteWaterMark", "E")
            writeErrorLog("WriteWaterMark", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("WriteWaterMark", "E")
            writeErrorLog("WritWaterMark", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("WriteWaterMark", "E")
            writeErrorLog("WritWaterMark", ex.ToString)

        End Try
    End Function


    ''' <summary>
    '''    2.Box, HLine, VLine    
    '''    CurrentX =  Set Current x-coordinate
    '''    CurrentY =  Set Current y-coordinate
    '''    Box (BHVWidth & BHVHeight)
    '''    BHVWidth= Set box width
    '''    BHVHeight= Set box height
    '''    Border Color = Set box border color
    '''    Fill Color =  Filling color 
    '''	 Fill Style = Filling style
    '''	 BorderWidth = Border width(Mostly set like 5)
    '''    ShapeType = Shape type(1 as Box, 2 as Vertical Line, 3 as Horizontal line)
    ''' </summary>
    ''' <param name="CurrentX">Current x position</param>
    ''' <param name="CurrentY">Current Y position</param>
    ''' <param name="BHVWidth">Box, Vline, Hline width</param>
    ''' <param name="BHVHeight">Box, Vline, Hline height</param>
    ''' <param name="borderColor">Border color</param>
    ''' <param name="fillColor">Box Filling color</param>
    ''' <param name="fillStyle">Filling style</param>
    ''' <param name="borderWidth">Border width</param>
    ''' <param name="shapeType">Shape type(1 as Box, 2 as Vertical Line, 3 as Horizontal line)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteBoxHLineVLine(ByVal CurrentX As Single, ByVal CurrentY As Single, ByVal BHVWidth As Single, _
                                ByVal BHVHeight As Single, _
                                ByVal borderColor As String, ByVal fillColor As String, ByVal fillStyle As Integer, _
                                ByVal borderWidth As Integer, ByVal shapeType As Integer) As Boolean

        ' Draws a box for shapeType 1, a vertical line for 2, or a horizontal line for 3; any
        ' other shapeType draws nothing.
        timeAnalysisFunction("WriteBoxHLineVLine", "S")

        Try

            ' Both colour strings go through getColorCode, and the border colour also becomes an
            ' ARGB integer for the printer's Line call.
            Dim fillcolor1 As Color
            Dim boxcolor As Color
            fillcolor1 = getColorCode(fillColor)

            boxcolor = getColorCode(borderColor)

            Dim BorderColor1 As Integer
            BorderColor1 = boxcolor.ToArgb

            If TempDocType = ComEPT.DocType.Print Then

                If shapeType = 1 Then       'Box
                    ' On the printer, the fill colour string is assigned directly and fillStyle is
                    ' passed through unchanged, so its meaning follows the printer's own fill
                    ' styles.
                    vbPrinter.FillColor = fillColor
                    vbPrinter.FillStyle = fillStyle
                    vbPrinter.DrawWidth = borderWidth
                    ' For a box, BHVWidth and BHVHeight are its size; Line takes the far corner.
                    vbPrinter.Line(CurrentX, CurrentY, CurrentX + BHVWidth, CurrentY + BHVHeight, BorderColor1, True)

                ElseIf shapeType = 2 Then
                    ' For a vertical line, BHVHeight is the end Y coordinate, not a length: the
                    ' line runs from (CurrentX, CurrentY) to (CurrentX, BHVHeight). Lines on the
                    ' printer use whatever DrawWidth the last box left set.
                    vbPrinter.Line(CurrentX, CurrentY, CurrentX, BHVHeight, BorderColor1)

                ElseIf shapeType = 3 Then
                    ' For a horizontal line, BHVWidth is the end X coordinate, and the line runs
                    ' to (BHVWidth, CurrentY).
                    vbPrinter.Line(CurrentX, CurrentY, BHVWidth, CurrentY, BorderColor1)

                End If
            ElseIf TempDocType = ComEPT.DocType.Preview Then

                ' Example: borderWidth 5 gives a pen 1.67 units wide.
                Dim BorderPen As New Pen(boxcolor, borderWidth / 3) 'Pen width correction factor of 3
                If shapeType = 1 Then       'Box
                    ' As on the printer: fillStyle 0 fills solid, 2 to 7 with hatch lines, 1 leaves it clear.
                    If fillStyle = 0 Then
                        grp.FillRectangle(New SolidBrush(fillcolor1), CurrentX, CurrentY, BHVWidth, BHVHeight)
                    ElseIf fillStyle >= 2 And fillStyle <= 7 Then
                        ' The index is fillStyle minus 2: 2 Horizontal, 3 Vertical, 4
                        ' BackwardDiagonal, 5 ForwardDiagonal, 6 Cross, 7 DiagonalCross. The hatch
                        ' lines use the fill colour on a transparent background.
                        Dim hatches() As Drawing2D.HatchStyle = {Drawing2D.HatchStyle.Horizontal, Drawing2D.HatchStyle.Vertical, _
                            Drawing2D.HatchStyle.BackwardDiagonal, Drawing2D.HatchStyle.ForwardDiagonal, _
                            Drawing2D.HatchStyle.Cross, Drawing2D.HatchStyle.DiagonalCross}
                        grp.FillRectangle(New Drawing2D.HatchBrush(hatches(fillStyle - 2), fillcolor1, Color.Transparent), _
                                          CurrentX, CurrentY, BHVWidth, BHVHeight)
                    End If
                    ' The border is drawn after any fill so that it stays on top.
                    grp.DrawRectangle(BorderPen, CurrentX, CurrentY, BHVWidth, BHVHeight)

                ElseIf shapeType = 2 Then
                    ' Preview lines use the same end-coordinate meaning as the printer branch.
                    grp.DrawLine(BorderPen, CurrentX, CurrentY, CurrentX, BHVHeight)

                ElseIf shapeType = 3 Then
                    grp.DrawLine(BorderPen, CurrentX, CurrentY, BHVWidth, CurrentY)

                End If

            End If

        Catch er As OutOfMemoryException

            timeAnalysisFunction("WriteBoxHLineVLine", "E")
            writeErrorLog("WriteBoxHLineVLine", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("WriteBoxHLineVLine", "E")
            writeErrorLog("WritBoxHLineVLine", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("WriteBoxHLineVLine", "E")
            writeErrorLog("WritBoxHLineVLine", ex.ToString)

        End Try
    End Function

    ''' <summary>
    '''    3.Image
    '''    img=Image file name
    '''    CurrentX =  Set Current x-coordinate
    '''    CurrentY =  Set Current y-coordinate
    '''    Width = Width of image
    '''    Height = Height of image
    ''' </summary>
    ''' <param name="imagePath">Image name</param>
    ''' <param name="CurrentX">Current x-coordinate</param>
    ''' <param name="CurrentY">Current y-coordinate</param>
    ''' <param name="ImgWidth">Width of Image</param>
    ''' <param name="ImgHeight">Height of Image</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteImage(ByVal imagePath As String, ByVal CurrentX As Single, ByVal CurrentY As Single, _
                               ByVal ImgWidth As Single, ByVal ImgHeight As Single) As Boolean

        timeAnalysisFunction("WriteImage", "S")

        Try

            Dim currentImg As System.Drawing.Image
            ' A file that does not exist is skipped without error or log entry.
            If System.IO.File.Exists(imagePath) Then

                ' Image.FromFile keeps the file locked until the image is disposed, which is why
                ' it is disposed right after drawing.
                currentImg = System.Drawing.Image.FromFile(imagePath)

                If TempDocType = ComEPT.DocType.Print Then

                    ' PaintPicture scales the image to the given width and height in the printer's
                    ' millimetre units.
                    vbPrinter.PaintPicture(currentImg, CurrentX, CurrentY, ImgWidth, ImgHeight)

                ElseIf TempDocType = ComEPT.DocType.Preview Then

                    ' Rectangle takes integers, so the Single position and size are rounded; for
                    ' example, 10.6 becomes 11.
                    grp.DrawImage(currentImg, New Rectangle(CurrentX, CurrentY, ImgWidth, ImgHeight))

                End If

                currentImg.Dispose()
                currentImg = Nothing
            End If

            timeAnalysisFunction("WriteImage", "E")
        Catch er As OutOfMemoryException

            timeAnalysisFunction("WriteImage", "E")
            writeErrorLog("WriteImage", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("WriteImage", "E")
            writeErrorLog("WritImage", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("WriteImage", "E")
            writeErrorLog("WritImage", ex.ToString)

        End Try
    End Function

    ''' <summary>
    '''    3.1.Word Rotate Image
    '''    img=Image file name
    '''    CurrentX =  Set Current x-coordinate
    '''    CurrentY =  Set Current y-coordinate
    '''    Width = Width of image
    '''    Height = Height of image
    ''' </summary>
    ''' <param name="imagePath">Image name</param>
    ''' <param name="CurrentX">Current x-coordinate</param>
    ''' <param name="CurrentY">Current y-coordinate</param>
    ''' <param name="ImgWidth">Width of Image</param>
    ''' <param name="ImgHeight">Height of Image</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteWordRotateImage(ByVal imagePath As String, ByVal CurrentX As Single, ByVal CurrentY As Single, _
                              ByVal ImgWidth As Single, ByVal ImgHeight As Single) As Boolean

        ' Follows the same steps as WriteImage; no rotation is applied in this method, so the
        ' image is drawn as it is stored in the file.
        timeAnalysisFunction("WriteWordRotateImage", "S")

        Try

            Dim currentImg As System.Drawing.Image
            If System.IO.File.Exists(imagePath) Then

                currentImg = System.Drawing.Image.FromFile(imagePath)

                If TempDocType = ComEPT.DocType.Print Then

                    vbPrinter.PaintPicture(currentImg, CurrentX, CurrentY, ImgWidth, ImgHeight)

                ElseIf TempDocType = ComEPT.DocType.Preview Then

                    grp.DrawImage(currentImg, New Rectangle(CurrentX, CurrentY, ImgWidth, ImgHeight))

                End If

                currentImg.Dispose()
                currentImg = Nothing
            End If

            timeAnalysisFunction("WriteWordRotateImage", "E")
        Catch er As OutOfMemoryException

            timeAnalysisFunction("WriteWordRotateImage", "E")
            writeErrorLog("WriteWordRotateImage", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("WriteWordRotateImage", "E")
            writeErrorLog("WriteWordRotateImage", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("WriteWordRotateImage", "E")
            writeErrorLog("WriteWordRotateImage", ex.ToString)

        End Try
    End Function


    ''' <summary>
    '''    4.Paragraph    
    '''    CurrentX =  Set Current x-coordinate
    '''    CurrentY =  Set Current y-coordinate  
    '''    Font Size = Font size
    '''    Font Name = FontName(e.g: Arial, Courier...)
    '''    Print Content = Display content
    '''		Font Color(Connect to EPT vb library)(e.g:0 = black, 1 = dark red, 255 = red, 255*16*16*16 = pink, 255*16*16*16*16 = yellow, 16711680  = green, 4210816  = word color, 16777215 = white
    '''    fontBold = Bold property
    '''    fontUnderLine = UnderLine property
    '''    fontItalic = Italic Property
    '''    fontStrikethru = Strike through property
    ''' </summary>
    ''' <param name="printContent">Print data</param>
    ''' <param name="fontName">Font set type</param>
    ''' <param name="fontSize">Font set size</param>
    ''' <param name="foreColor">Forecolor</param>
    ''' <param name="CurrentX">Current x-coordinate</param>
    ''' <param name="CurrentY">Current y-coordinate</param>
    ''' <param name="fontBold">Bold</param>
    ''' <param name="fontUnderLine">Underline</param>
    ''' <param name="fontItalic">Italic</param>
    ''' <param name="fontStrikethru">Strikethru</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteText(ByVal printContent As String, ByVal fontName As String, _
                              ByVal fontSize As Integer, ByVal foreColor As String, ByVal CurrentX As Single, ByVal CurrentY As Single, _
                              ByVal fontBold As Integer, ByVal fontUnderLine As Integer, _
                              ByVal fontItalic As Integer, ByVal fontStrikethru As Integer) As Boolean

        ' Prints one string at (CurrentX, CurrentY) with the given font, size, colour and 1/0
        ' style flags.
        timeAnalysisFunction("WriteText", "S")

        Try

            Dim wordcolor As Color

            If TempDocType = ComEPT.DocType.Print Then

                ' All four style flags are cleared before the requested ones are set, so a style
                ' from the previous call is not kept.
                vbPrinter.FontName = fontName
                vbPrinter.FontSize = fontSize
                vbPrinter.FontBold = False
                vbPrinter.FontUnderline = False
                vbPrinter.FontItalic = False
                vbPrinter.FontStrikethru = False

                If fontBold = 1 Then vbPrinter.FontBold = True
                If fontUnderLine = 1 Then vbPrinter.FontUnderline = True
                If fontItalic = 1 Then vbPrinter.FontItalic = True
                If fontStrikethru = 1 Then vbPrinter.FontStrikethru = True

                vbPrinter.CurrentX = CurrentX
                vbPrinter.CurrentY = CurrentY

                ' The colour string is assigned to the printer directly, whereas Preview passes it
                ' through getColorCode.
                vbPrinter.ForeColor = foreColor

                vbPrinter.Print(printContent)

            ElseIf TempDocType = ComEPT.DocType.Preview Then

                wordcolor = getColorCode(foreColor)
                ' fontAlg and fontSetting are shared with writeBarcode, so each call sets them
                ' again before drawing.
                fontAlg.Alignment = System.Drawing.StringAlignment.Near

                ' The chain covers all 16 combinations of the four flags. The four-flag and
                ' three-flag tests must stay ahead of the two-flag ones; otherwise, a combination
                ' such as bold, underline and strikeout would stop at a shorter branch.
                If fontBold = 1 And fontUnderLine = 1 And fontItalic = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontUnderLine = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontItalic = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout
                ElseIf fontItalic = 1 And fontUnderLine = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Italic Or FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Strikeout
                ElseIf fontStrikethru = 1 And fontItalic = 1 Then
                    fontStyle = FontStyle.Italic Or FontStyle.Strikeout
                ElseIf fontUnderLine = 1 And fontStrikethru = 1 Then
                    fontStyle = FontStyle.Underline Or FontStyle.Strikeout
                ElseIf fontBold = 1 And fontUnderLine = 1 And fontItalic = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline
                ElseIf fontBold = 1 And fontUnderLine = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Underline
                ElseIf fontBold = 1 And fontItalic = 1 Then
                    fontStyle = FontStyle.Bold Or FontStyle.Italic
                ElseIf fontUnderLine = 1 And fontItalic = 1 Then
                    fontStyle = FontStyle.Italic Or FontStyle.Underline
                ElseIf fontBold = 1 Then
                    fontStyle = FontStyle.Bold
                ElseIf fontItalic = 1 Then
                    fontStyle = FontStyle.Italic
                ElseIf fontUnderLine = 1 Then
                    fontStyle = FontStyle.Underline
                ElseIf fontStrikethru = 1 Then
                    fontStyle = FontStyle.Strikeout
                Else
                    fontStyle = FontStyle.Regular
                End If

                fontSetting = New Font(fontName, fontSize, fontStyle)
                grp.DrawString(printContent, fontSetting, New SolidBrush(wordcolor), CurrentX, CurrentY, fontAlg)
            End If

            timeAnalysisFunction("WriteText", "E")

        Catch er As OutOfMemoryException

            timeAnalysisFunction("WriteText", "E")
            writeErrorLog("WriteText", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("WriteText", "E")
            writeErrorLog("WritText", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("WriteText", "E")
            writeErrorLog("WritText", ex.ToString)

        End Try
    End Function

    ''' <summary>
    '''    End Doc Convert Image To PDF Doucment
    '''    Convert create convert pdf file(0=not create, 1=create)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function endDoc() As Boolean

        timeAnalysisFunction("endDoc", "S")

        Try
            '--- Kill Process File
            killProcessFile("AlreLinStopWatch")

            ' Print ends the job with EndDoc, then writes the timing file and clears memory.
            If TempDocType = ComEPT.DocType.Print Then

                vbPrinter.EndDoc()

                timeAnalysisFunction("endDoc", "E")
                ' ------- Stop creating log file
                createTimeAnalysisFile()

                '--- For clear memory
                clearMemory()

            ElseIf TempDocType = ComEPT.DocType.Preview Then

                ' grp is disposed before the pages are shown or saved, and the viewer is set back
                ' to its first page.
                grp.Dispose()
                pic.SetFirstPage()

                timeAnalysisFunction("endDoc", "E")

                ' With PDF output, the pages are saved and memory is cleared without showing the
                ' form; otherwise, ShowDialog blocks until the user closes the viewer.
                If eptConvertToPdf = 1 Then

                    ' ------- Stop creating log file
                    createTimeAnalysisFile()

                    saveToPdf()

                    '--- For clear memory
                    clearMemory()

                Else
                    ' ------- Stop creating log file
                    createTimeAnalysisFile()

                    pic.ShowDialog()

                End If
            End If

            timeAnalysisFunction("endDoc", "E")

        Catch er As OutOfMemoryException

            timeAnalysisFunction("endDoc", "E")
            writeErrorLog("endDoc", er.ToString)

        Catch ot As StackOverflowException

            timeAnalysisFunction("endDoc", "E")
            writeErrorLog("endDoc", ot.ToString)

        Catch ex As Exception

            timeAnalysisFunction("endDoc", "E")
            writeErrorLog("endDoc", ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' getPdfFileName() Get PDF file name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getPdfFileName() As String
        ' Returns eptPdfFileName as it currently stands; nothing in this class assigns it.
        getPdfFileName = eptPdfFileName
    End Function
#End Region

#Region "--Print Barcode--"

    ''' <summary>
    ''' Draws a barcode either as text in a barcode font when oldBarcode is True, or from an image
    ''' file when it is False. BarCodeFontEncode turns printContent, enCode, fontVersion and
    ''' humanRead into a two-element array whose elements are used below.
    ''' </summary>
    Public Function writeBarcode(ByVal currentX As Single, ByVal currentY As Single, ByVal oldBarcode As Boolean, _
                                 ByRef printContent As String, ByRef enCode As String, ByRef fontVersion As Integer, _
                                 ByRef humanRead As Boolean, ByRef fontSize As Integer, _
                                 ByRef barcodeImageFileName As String) As Boolean

        Dim bcodestr() As String

        timeAnalysisFunction("writeBarcode", "S")

        Try
            If oldBarcode Then
                '----Barcode Font Encode-----
                bcodestr = BarCodeFontEncode(printContent, enCode, fontVersion, humanRead)

                If TempDocType = ComEPT.DocType.Print Then

                    ' Every style flag is cleared so that the barcode glyphs are not altered by a
                    ' style left over from WriteText.
                    vbPrinter.FontName = bcodestr(1)
                    vbPrinter.FontSize = fontSize
                    vbPrinter.FontBold = False
                    vbPrinter.FontUnderline = False
                    vbPrinter.FontItalic = False
                    vbPrinter.FontStrikethru = False
                    ' Black, as in Preview, whatever colour an earlier call left.
                    vbPrinter.ForeColor = 0
                    vbPrinter.CurrentX = currentX
                    vbPrinter.CurrentY = currentY

                    vbPrinter.Print(bcodestr(0))
                Else

                    fontAlg.Alignment = System.Drawing.StringAlignment.Near
                    fontSetting = New Font(bcodestr(1), fontSize, FontStyle.Regular)
                    ' The Preview branch draws the encoded bcodestr(0) in the font named by bcodestr(1).
                    grp.DrawString(bcodestr(0), fontSetting, New SolidBrush(Color.Black), currentX, currentY, fontAlg)
                End If

            Else

                '--- Draw barcode from image (jpg or gif)

                If barcodeImageFileName.Trim <> "" Then
                    Dim currentImg As System.Drawing.Image

                    ' A blank or whitespace-only name, or a file that does not exist, draws
                    ' nothing; a name that is Nothing throws on Trim and is caught and logged.
                    If File.Exists(barcodeImageFileName) Then
                        currentImg = System.Drawing.Image.FromFile(barcodeImageFileName)

                        If TempDocType = ComEPT.DocType.Print Then
                            ' Without a size, both branches draw the image at its own size.
                            vbPrinter.PaintPicture(currentImg, currentX, currentY)
                        Else
                            grp.DrawImage(currentImg, currentX, currentY)
                        End If

                        ' Disposed straight after drawing, as in WriteImage, so the file is not
                        ' held locked.
                        currentImg.Dispose()
                    End If
                End If
            End If
            timeAnalysisFunction("writeBarcode", "E")
        Catch ex As OutOfMemoryException

            timeAnalysisFunction("writeBarcode", "E")
            ' Errors are logged under the name printBarcode, while the timing marks use
            ' writeBarcode.
            writeErrorLog("printBarcode", ex.ToString)
        Catch ex As Exception
            timeAnalysisFunction("writeBarcode", "E")
            writeErrorLog("printBarcode", ex.ToString)
        End Try
    End Function

#End Region

#Region "---closeComEPT--"

    Public Function closeComEPT() As Boolean
        ' Releases the timer, printer list, bitmap, drawing surface and viewer picture in that
        ' order. Any exception is swallowed and the steps after the failing one are skipped, for
        ' example when bmap is already Nothing from an earlier call.
        Try
            timerPrintList.Dispose()
            printerlist = Nothing

            bmap.Dispose()
            bmap = Nothing

            grp.Dispose()
            grp = Nothing
            pic.PicBox = Nothing

            ' With vbPrinter cleared, setPrintName has to run again before anything is printed.
            vbPrinter = Nothing

        Catch erA As OutOfMemoryException
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region " ----ComEPT Main Ended------"

    ''' <summary>
    '''	 showRegionalEditor() Call Regional editor
    '''     cnString = Connect to database OR DSN name
    '''	 profileId = BuyerMaster.ProfileId
    ''' </summary>
    ''' <param name="cnString">Connect to database OR DSN name</param>
    ''' <param name="profileId">ProfileId</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function showRegionalEditor(ByVal cnString As String, ByVal profileId As Long) As Boolean
        ' Stores the connection string and profile id in shared variables, then shows
        ' FrmUniCodeEditer modally; the call returns when the form closes.
        cnRegLangString = cnString
        regLangProfileId = profileId

        Dim frm As New FrmUniCodeEditer

        frm.ShowDialog()

    End Function

#Region "---Regional Language Edior using for RPOS programs--"


    Public Sub RLE_Product(ByVal value As String)

        ' Names are matched ignoring case; any other value leaves glb_RLE_ProductCode as it was,
        ' and a code still at 0 makes ShowCustomerMaster and ShowRegLanguageEditor refuse to open.
        If value.ToLower.Equals("rpos6") Then
            glb_RLE_ProductCode = 1
        ElseIf value.ToLower.Equals("rpos7") Then
            glb_RLE_ProductCode = 2
        ElseIf value.ToLower.Equals("de") Then
            glb_RLE_ProductCode = 3
        End If

    End Sub

    Public Sub RLE_ServerName(ByVal value As String)
        ' The three RLE_Server setters only store their values; the Show methods check them and
        ' build the connection from them.
        glb_RLE_EditorServerName = value
    End Sub

    Public Sub RLE_ServerPassword(ByVal value As String)
        glb_RLE_EditorServerPassword = value
    End Sub

    Public Sub RLE_ServerDatabaseName(ByVal value As String)
        glb_RLE_EditorServerDatabase = value
    End Sub

    ''' <summary>
    ''' ShowCustomerMaster Show customer Maintanence screen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowCustomerMaster(ByVal customerCode As Long)

        Dim frm As FrmCustomerMaster

        ' The checks run in order, and the first empty setting shows its message and returns. A
        ' setting left as Nothing throws on Equals instead, and the catch reports it.
        Try
            '4) Checking Database Connection and Variables is initialized
            '----------------------------------------------------
            If glb_RLE_EditorServerName.Equals("") Then MessageBox.Show("Server name empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_EditorServerPassword.Equals("") Then MessageBox.Show("Server password empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_EditorServerDatabase.Equals("") Then MessageBox.Show("Server database empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_ProductCode.Equals(0) Then MessageBox.Show("Product not defined.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub

            glb_RLE_CON = New SqlClient.SqlConnection
            ' Server names that contain this text, compared in lower case, are refused with a
            ' message before any connection is tried.
            If glb_RLE_EditorServerName.ToLower.Contains("mygft") Then
                MsgBox("SQL Localdb not support")
                Exit Sub
            Else
                ' The builder escapes the server, database and password values into the connection
                ' string; the login name is fixed on the UserID line.
                Dim conStr As New SqlConnectionStringBuilder
                conStr.DataSource = glb_RLE_EditorServerName
                conStr.InitialCatalog = glb_RLE_EditorServerDatabase
                conStr.UserID = "sa"
                conStr.Password = glb_RLE_EditorServerPassword
                glb_RLE_CON = New SqlClient.SqlConnection(conStr.ConnectionString)
                ' Open throws when the server cannot be reached or the login fails; the catch then
                ' shows the message and the form is not opened. The opened connection is kept in
                ' glb_RLE_CON.
                glb_RLE_CON.Open()
            End If

            '5) Call Language Modal

            glb_CustomerCode = customerCode

            ' glb_CustomerCode is assigned before the form is created and shown modally.
            frm = New FrmCustomerMaster()
            frm.ShowDialog()

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK)
        End Try

    End Sub

    ''' <summary>
    '''	 ShowRegLanguageEditor() Call Regional editor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub ShowRegLanguageEditor(Optional ByVal itemCode As Long = 0)

        ' Uses the same checks and connection steps as ShowCustomerMaster; itemCode defaults to 0
        ' and is stored in glb_ItemCode before openEditor shows the editor.
        Try
            '4) Checking Database Connection and Variables is initialized
            '----------------------------------------------------
            If glb_RLE_EditorServerName.Equals("") Then MessageBox.Show("Server name empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_EditorServerPassword.Equals("") Then MessageBox.Show("Server password empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_EditorServerDatabase.Equals("") Then MessageBox.Show("Server database empty.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub
            If glb_RLE_ProductCode.Equals(0) Then MessageBox.Show("Product not defined.", "Regional Language Editor", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1) : Exit Sub

            glb_RLE_CON = New SqlClient.SqlConnection
            If glb_RLE_EditorServerName.ToLower.Contains("mygft") Then
                MsgBox("SQL Localdb not support")
                Exit Sub
            Else
                Dim conStr As New SqlConnectionStringBuilder
                conStr.DataSource = glb_RLE_EditorServerName
                conStr.InitialCatalog = glb_RLE_EditorServerDatabase
                conStr.UserID = "sa"
                conStr.Password = glb_RLE_EditorServerPassword
                glb_RLE_CON = New SqlClient.SqlConnection(conStr.ConnectionString)
                glb_RLE_CON.Open()
            End If

            '5) Call Language Modal
            glb_ItemCode = itemCode

            openEditor()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK)

        End Try

    End Sub


    Private Sub openEditor()

        Try
            ' glb_RLE_FilterMenuFontName is cleared before each FrmEditor opens, so a value set
            ' during an earlier opening does not carry over.
            glb_RLE_FilterMenuFontName = ""
            Dim frm As New FrmEditor
            frm.ShowDialog()

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK)

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' RawPrinter.rawPrinter_SendToPrinter() Connect to RawPrinter Library  and send string
    ''' </summary>
    ''' <param name="printerJobName"></param>
    ''' <param name="rawStringToSendToThePrinter">String for send</param>
    ''' <param name="printerNameAsDescribedByPrintManager">Printer name</param>
    ''' <remarks></remarks>
    Public Sub SendToPrinter(ByVal printerJobName As String, ByVal rawStringToSendToThePrinter As String, ByVal printerNameAsDescribedByPrintManager As String)
        ' Passes the three strings straight to RawPrinter.rawPrinter_SendToPrinter; a failure is
        ' shown in a message box and is not returned to the caller.
        Try
            RawPrinter.rawPrinter_SendToPrinter(printerJobName, rawStringToSendToThePrinter, printerNameAsDescribedByPrintManager)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    '''  deleteAllTempFiles() Delete all temp files with the given extention
    ''' </summary>
    ''' <param name="deletePath">Delete path</param>
    ''' <param name="extentionName">Extention name</param>
    ''' <remarks></remarks>
    Private Sub deleteAllTempFiles(ByVal deletePath As String, ByVal extentionName As String)
        Try
            ' The pattern is built as "*." plus the extension, so "gif" gives "*.gif", and a
            ' missing folder is skipped. Only IOException is swallowed, for example for a file in
            ' use; the first one ends the loop and leaves later files in place, while other errors
            ' reach the caller's handler.
            If Directory.Exists(deletePath) = True Then
                For Each deleteFile As String In Directory.GetFiles(deletePath, "*." & extentionName)
                    File.Delete(deleteFile)
                Next
            End If
        Catch ex As IOException

        End Try
    End Sub

    Public Function checkVBPowerpackInstalled() As Boolean
        Try
            ' DeviceName is read only to see whether it throws: the result is True when it can be
            ' read, and False otherwise, including when vbPrinter is Nothing.
            Dim devicename As String = vbPrinter.DeviceName.ToLower
            checkVBPowerpackInstalled = True
        Catch ex As Exception
            checkVBPowerpackInstalled = False
        End Try

    End Function

    Public Function downloadVBPowerpackFrameWork() As Boolean

        Try

            ' Shows FrmDownloadWindow modally, and any error is swallowed.
            Dim frm As FrmDownloadWindow = New FrmDownloadWindow

            frm.ShowDialog()
        Catch ex As Exception

        End Try

    End Function


#End Region

End Class
