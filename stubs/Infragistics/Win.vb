' Stand-in for Infragistics.Win (Infragistics WinForms suite): the Appearance and font settings
' and the shared enums that the parts set. Plain properties; the controls of this stand-in read
' them where WinForms has a counterpart (colours, gradients, bold, size, alignment).
Imports System.Drawing.Drawing2D

Namespace Win

    Public Enum DefaultableBoolean
        [Default] = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum HAlign
        [Default] = 0
        Left = 1
        Center = 2
        Right = 3
    End Enum

    Public Enum VAlign
        [Default] = 0
        Top = 1
        Middle = 2
        Bottom = 3
    End Enum

    Public Enum Alpha
        [Default] = 0
        Opaque = 1
        Transparent = 2
        UseAlphaLevel = 3
    End Enum

    Public Enum GradientStyle
        [Default] = 0
        None = 1
        Vertical = 2
        Horizontal = 3
        BackwardDiagonal = 4
        ForwardDiagonal = 5
        Elliptical = 6
        Rectangular = 7
        Circular = 8
        VerticalBump = 9
        HorizontalBump = 10
        RadialPath = 11
    End Enum

    Public Enum GradientAlignment
        [Default] = 0
        Element = 1
        Form = 2
        Client = 3
        Container = 4
    End Enum

    Public Enum BackHatchStyle
        [Default] = 0
        None = 1
        DiagonalBrick = 2
    End Enum

    Public Enum UIElementBorderStyle
        [Default] = 0
        None = 1
        Solid = 2
        Dashed = 3
        Dotted = 4
        Inset = 5
        InsetSoft = 6
        Raised = 7
        RaisedSoft = 8
        Etched = 9
        Rounded1 = 10
    End Enum

    Public Enum UIElementButtonStyle
        [Default] = 0
        Flat = 1
        FlatBorderless = 2
    End Enum

    Public Enum HeaderStyle
        [Default] = 0
        Standard = 1
        XPThemed = 2
        WindowsXPCommand = 3
    End Enum

    Public Enum ShowInkButton
        [Default] = 0
        UseControlDefault = 1
        Always = 2
        Never = 3
    End Enum

    Public Enum TextTrimming
        [Default] = 0
        None = 1
        Character = 2
        Word = 3
        EllipsisCharacter = 4
    End Enum

    ''' <summary>Font settings of an Appearance; Bold and size change the control's font.</summary>
    Public Class FontData
        Public Property Bold As DefaultableBoolean
        Public Property SizeInPoints As Single

        ''' <summary>The font to draw with: the base font with this bold and size, if set.</summary>
        Friend Function Apply(ByVal baseFont As Font) As Font
            If baseFont Is Nothing Then baseFont = Control.DefaultFont
            If Bold = DefaultableBoolean.Default AndAlso SizeInPoints <= 0 Then Return baseFont
            Dim style As FontStyle = baseFont.Style
            If Bold = DefaultableBoolean.True Then style = style Or FontStyle.Bold
            If Bold = DefaultableBoolean.False Then style = style And Not FontStyle.Bold
            Dim size As Single = If(SizeInPoints > 0, SizeInPoints, baseFont.SizeInPoints)
            ' The last font made is reused while it still fits (painting asks for it often).
            If _made Is Nothing OrElse _made.Style <> style OrElse _made.SizeInPoints <> size OrElse Not _made.FontFamily.Equals(baseFont.FontFamily) Then
                _made = New Font(baseFont.FontFamily, size, style, GraphicsUnit.Point)
            End If
            Return _made
        End Function

        Private _made As Font
    End Class

    ''' <summary>Colours, gradient, alignment, image and font of one element.</summary>
    Public Class Appearance
        Public Property BackColor As Color = Color.Empty
        Public Property BackColor2 As Color = Color.Empty
        Public Property BackColorDisabled As Color = Color.Empty
        Public Property BackColorDisabled2 As Color = Color.Empty
        Public Property BackColorAlpha As Alpha
        Public Property BackGradientStyle As GradientStyle
        Public Property BackGradientAlignment As GradientAlignment
        Public Property BackHatchStyle As BackHatchStyle
        Public Property ForeColor As Color = Color.Empty
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderColor2 As Color = Color.Empty
        Public Property BorderColor3DBase As Color = Color.Empty
        Public Property BorderAlpha As Alpha
        Public Property ThemedElementAlpha As Alpha
        Public Property TextHAlign As HAlign
        Public Property TextVAlign As VAlign
        Public Property TextTrimming As TextTrimming
        Public Property ImageHAlign As HAlign
        Public Property ImageVAlign As VAlign
        Public Property Image As Object
        Public Property StyleLibraryName As String
        ''' <summary>
        ''' FontData here holds only Bold and SizeInPoints, which Apply reads; the Infragistics
        ''' FontData also carries Name, Italic, Underline and Strikeout, and this stub has none of
        ''' them.
        ''' </summary>
        Public ReadOnly Property FontData As New FontData

        Public Property TextHAlignAsString As String
            Get
                Return TextHAlign.ToString()
            End Get
            Set(ByVal value As String)
                TextHAlign = CType([Enum].Parse(GetType(HAlign), value, True), HAlign)
            End Set
        End Property

        Public Property TextVAlignAsString As String
            Get
                Return TextVAlign.ToString()
            End Get
            Set(ByVal value As String)
                TextVAlign = CType([Enum].Parse(GetType(VAlign), value, True), VAlign)
            End Set
        End Property

        ''' <summary>Fills rect with BackColor, as a gradient towards BackColor2 where one is set.</summary>
        Friend Sub PaintBack(ByVal g As Graphics, ByVal rect As Rectangle, ByVal fallback As Color)
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Return
            Dim c1 As Color = If(BackColor.IsEmpty, fallback, BackColor)
            Dim c2 As Color = If(BackColor2.IsEmpty, c1, BackColor2)
            If c1.A = 0 Then Return
            Dim mode As LinearGradientMode = LinearGradientMode.Vertical
            Select Case BackGradientStyle
                Case GradientStyle.Horizontal, GradientStyle.HorizontalBump : mode = LinearGradientMode.Horizontal
                Case GradientStyle.ForwardDiagonal : mode = LinearGradientMode.ForwardDiagonal
                Case GradientStyle.BackwardDiagonal : mode = LinearGradientMode.BackwardDiagonal
            End Select
            ' Only Horizontal, HorizontalBump and the two diagonals change the direction. The
            ' bump, Elliptical, Rectangular, Circular and RadialPath styles are painted here as a
            ' plain linear gradient, unlike Infragistics, which draws those shapes.
            ' BackColorAlpha, BackHatchStyle and BackGradientAlignment are not applied at all.
            If c2 = c1 OrElse BackGradientStyle = GradientStyle.None OrElse BackGradientStyle = GradientStyle.Default Then
                Using b As New SolidBrush(c1)
                    g.FillRectangle(b, rect)
                End Using
            Else
                Using b As New LinearGradientBrush(rect, c1, c2, mode)
                    g.FillRectangle(b, rect)
                End Using
            End If
        End Sub

        ''' <summary>Text alignment for TextRenderer from TextHAlign/TextVAlign (left/middle unset).</summary>
        Friend Function TextFlags(ByVal defaultH As HAlign) As TextFormatFlags
            Dim h As HAlign = If(TextHAlign = HAlign.Default, defaultH, TextHAlign)
            ' TextTrimming is not read: text always wraps at words and ends with an ellipsis,
            ' whereas Infragistics trims as TextTrimming says.
            Dim f As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.EndEllipsis
            If h = HAlign.Center Then f = f Or TextFormatFlags.HorizontalCenter
            If h = HAlign.Right Then f = f Or TextFormatFlags.Right
            Select Case TextVAlign
                Case VAlign.Top : f = f Or TextFormatFlags.Top
                Case VAlign.Bottom : f = f Or TextFormatFlags.Bottom
                Case Else : f = f Or TextFormatFlags.VerticalCenter
            End Select
            Return f
        End Function

        Friend Shared Function ToAlignment(ByVal h As HAlign) As DataGridViewContentAlignment
            Select Case h
                Case HAlign.Center : Return DataGridViewContentAlignment.MiddleCenter
                Case HAlign.Right : Return DataGridViewContentAlignment.MiddleRight
                Case HAlign.Left : Return DataGridViewContentAlignment.MiddleLeft
                Case Else : Return DataGridViewContentAlignment.NotSet
            End Select
        End Function
    End Class

End Namespace

Namespace Win.UltraWinScrollBar

    Public Enum ScrollBarViewStyle
        [Default] = 0
        Standard = 1
        Office2003 = 2
    End Enum

    ''' <summary>Scroll bar look of a control; kept, WinForms scroll bars have no counterpart.</summary>
    Public Class ScrollBarLook
        Public Property ViewStyle As ScrollBarViewStyle
    End Class

End Namespace
