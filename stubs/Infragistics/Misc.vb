' Stand-in for Infragistics.Win.Misc (Infragistics WinForms suite): UltraButton and UltraLabel over
' Button and Label, and UltraDesktopAlert, which shows a small top-most window with a caption and
' a marked-up text at the corner of the screen.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace Win.Misc

    ''' <summary>A push button; WinForms' Button does all the work.</summary>
    Public Class UltraButton
        Inherits Button
    End Class

    ''' <summary>A label painted with its Appearance (gradient, text alignment, font), and with
    ''' HotTrackAppearance while the mouse is over it.</summary>
    Public Class UltraLabel
        Inherits Label

        Private _hot As Boolean
        Public Property Appearance As New Appearance
        Public Property HotTrackAppearance As New Appearance
        ''' <summary>
        ''' Stored only: OnPaint never draws an inner border, whereas the library draws
        ''' BorderStyleInner inside the outer border.
        ''' </summary>
        Public Property BorderStyleInner As UIElementBorderStyle
        Public Property BorderStyleOuter As UIElementBorderStyle

        Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
            _hot = True : Invalidate()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            _hot = False : Invalidate()
            MyBase.OnMouseLeave(e)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim app As Appearance = If(_hot AndAlso Not HotTrackAppearance.BackColor.IsEmpty, HotTrackAppearance, Appearance)
            app.PaintBack(e.Graphics, ClientRectangle, BackColor)
            Dim fore As Color = If(app.ForeColor.IsEmpty, ForeColor, app.ForeColor)
            TextRenderer.DrawText(e.Graphics, Text, app.FontData.Apply(Font), ClientRectangle, fore, app.TextFlags(HAlign.Left))
            ' Every outer style other than None and Default comes out as one solid line, whereas
            ' the library draws each UIElementBorderStyle in its own way (raised, inset, dotted
            ' and so on).
            If BorderStyleOuter <> UIElementBorderStyle.None AndAlso BorderStyleOuter <> UIElementBorderStyle.Default Then
                Dim bc As Color = If(app.BorderColor.IsEmpty, SystemColors.ControlDark, app.BorderColor)
                ControlPaint.DrawBorder(e.Graphics, ClientRectangle, bc, ButtonBorderStyle.Solid)
            End If
        End Sub
    End Class

    Public Enum DesktopAlertStyle
        [Default] = 0
        WindowsLive = 1
        Office2007 = 2
    End Enum

    Public Enum MultipleWindowDisplayStyle
        [Default] = 0
        Standard = 1
        Tiled = 2
    End Enum

    Public Enum AnimationSpeed
        [Default] = 0
        Slow = 1
        Medium = 2
        Fast = 3
    End Enum

    Public Enum AnimationScrollDirection
        [Default] = 0
        BottomToTop = 1
        TopToBottom = 2
    End Enum

    ''' <summary>What one alert window shows.</summary>
    Public Class UltraDesktopAlertShowWindowInfo
        Public Property Caption As String
        Public Property Text As String
    End Class

    ''' <summary>Shows desktop alerts: each Show opens a borderless top-most window at the
    ''' bottom-right corner of the screen (stacked above the ones still open), with the caption, the
    ''' image and the text, which may carry &lt;font color&gt;, &lt;b&gt; and &lt;br/&gt;. It closes on its
    ''' close box, or by itself after AutoCloseDelay ms when AutoClose is True (or Default).</summary>
    Public Class UltraDesktopAlert
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly _open As New List(Of Form)

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>
        ''' Stored only: Show always builds the same plain window, whereas in the library Style
        ''' picks the look of the alert window.
        ''' </summary>
        Public Property Style As DesktopAlertStyle
        Public Property Appearance As New Appearance
        Public Property CaptionAppearance As New Appearance
        Public Property CaptionAreaAppearance As New Appearance
        Public Property TextAppearance As New Appearance
        Public Property ImageSize As Size = New Size(32, 32)
        Public Property CaptionAreaImageSize As Size
        Public Property MainImageAreaBorderColor As Color
        Public Property MultipleWindowDisplayStyle As MultipleWindowDisplayStyle
        ''' <summary>
        ''' The animation settings here are stored only: Show opens the window at once and the timer
        ''' closes it at once, whereas the library scrolls or fades alert windows in and out at the
        ''' chosen speed and direction.
        ''' </summary>
        Public Property AnimationSpeed As AnimationSpeed
        Public Property AnimationScrollDirectionShow As AnimationScrollDirection
        Public Property AnimationScrollDirectionAutoClose As AnimationScrollDirection
        Public Property AutoClose As DefaultableBoolean
        Public Property AutoCloseDelay As Integer = 5000
        ''' <summary>
        ''' Stored only: the borderless window has no drag handling, so it cannot be moved.
        ''' </summary>
        Public Property AllowMove As DefaultableBoolean
        ''' <summary>
        ''' Stored only, like TreatTextAsLink: the caption and text are drawn as plain text that
        ''' raises no link event when clicked.
        ''' </summary>
        Public Property TreatCaptionAsLink As DefaultableBoolean
        Public Property TreatTextAsLink As DefaultableBoolean
        Public Property Opacity As Single = 1.0!

        ''' <summary>
        ''' Does nothing in this stub; no setting waits for EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Opens one alert window for info and returns at once.</summary>
        Public Sub Show(ByVal info As UltraDesktopAlertShowWindowInfo)
            Dim f As New Form With {.FormBorderStyle = FormBorderStyle.None, .TopMost = True, .ShowInTaskbar = False,
                                    .StartPosition = FormStartPosition.Manual, .Size = New Size(320, 130),
                                    .BackColor = If(Appearance.BackColor.IsEmpty, Color.White, Appearance.BackColor),
                                    .Text = info.Caption}
            If Opacity > 0 AndAlso Opacity < 1 Then f.Opacity = Opacity

            Dim capFont As Font = CaptionAppearance.FontData.Apply(New Font(Control.DefaultFont, FontStyle.Bold))
            Dim cap As New Panel With {.Dock = DockStyle.Top, .Height = capFont.Height + 10}
            AddHandler cap.Paint, Sub(s, e)
                                      CaptionAreaAppearance.PaintBack(e.Graphics, cap.ClientRectangle, Color.FromArgb(213, 228, 242))
                                      Dim fore As Color = If(CaptionAppearance.ForeColor.IsEmpty, Color.Black, CaptionAppearance.ForeColor)
                                      TextRenderer.DrawText(e.Graphics, info.Caption, capFont, New Rectangle(6, 0, cap.Width - 30, cap.Height), fore,
                                                            TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                                  End Sub
            Dim closeBox As New Label With {.Text = "x", .Dock = DockStyle.Right, .Width = 22, .TextAlign = ContentAlignment.MiddleCenter,
                                            .BackColor = Color.Transparent, .Cursor = Cursors.Hand}
            AddHandler closeBox.Click, Sub() f.Close()
            cap.Controls.Add(closeBox)

            Dim body As New MarkupText With {.Dock = DockStyle.Fill, .BackColor = f.BackColor, .Padding = New Padding(6),
                                             .Font = TextAppearance.FontData.Apply(Control.DefaultFont),
                                             .ForeColor = If(TextAppearance.ForeColor.IsEmpty, Color.Black, TextAppearance.ForeColor),
                                             .Text = If(info.Text, "")}
            f.Controls.Add(body)
            Dim img As Image = TryCast(Appearance.Image, Image)
            If img IsNot Nothing AndAlso ImageSize.Width > 0 AndAlso ImageSize.Height > 0 Then
                f.Controls.Add(New PictureBox With {.Image = img, .SizeMode = PictureBoxSizeMode.Zoom, .Dock = DockStyle.Left,
                                                    .Width = ImageSize.Width + 12, .Padding = New Padding(6)})
            End If
            f.Controls.Add(cap)
            AddHandler f.Paint, Sub(s, e) ControlPaint.DrawBorder(e.Graphics, f.ClientRectangle, Color.SteelBlue, ButtonBorderStyle.Solid)
            f.Padding = New Padding(1)

            ' Bottom-right of the working area, above any alert windows still open.
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim top As Integer = area.Bottom - f.Height - 4
            For Each other As Form In _open
                top = Math.Min(top, other.Top - f.Height - 4)
            Next
            f.Location = New Point(area.Right - f.Width - 4, Math.Max(area.Top, top))
            _open.Add(f)
            AddHandler f.FormClosed, Sub() _open.Remove(f)

            If (AutoClose = DefaultableBoolean.True OrElse AutoClose = DefaultableBoolean.Default) AndAlso AutoCloseDelay > 0 Then
                Dim t As New Timer With {.Interval = AutoCloseDelay}
                AddHandler t.Tick, Sub()
                                       t.Stop() : t.Dispose()
                                       If Not f.IsDisposed Then f.Close()
                                   End Sub
                t.Start()
            End If
            f.Show()
        End Sub
    End Class

    ''' <summary>Shows text with simple markup: &lt;br/&gt; breaks the line, &lt;b&gt; is bold and
    ''' &lt;font color=..&gt; colours its text; other tags are dropped. Words wrap at the width.</summary>
    Friend Class MarkupText
        Inherits Control

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim colors As New Stack(Of Color)
            colors.Push(ForeColor)
            Dim bold As Integer = If(Font.Bold, 1, 0)
            Dim left As Integer = Padding.Left, right As Integer = Width - Padding.Right
            Dim x As Integer = left, y As Integer = Padding.Top
            Using boldFont As New Font(Font, Font.Style Or FontStyle.Bold), plainFont As New Font(Font, Font.Style And Not FontStyle.Bold)
                For Each m As Match In Regex.Matches(If(Text, ""), "<(/?)(\w+)([^>]*)>|[^<]+|<", RegexOptions.IgnoreCase)
                    If m.Groups(2).Success Then
                        Dim closing As Boolean = m.Groups(1).Value = "/"
                        Select Case m.Groups(2).Value.ToLowerInvariant()
                            Case "br"
                                x = left : y += Font.Height
                            Case "b", "strong"
                                bold += If(closing, -1, 1)
                            Case "font", "span"
                                If closing Then
                                    If colors.Count > 1 Then colors.Pop()
                                Else
                                    Dim c As Match = Regex.Match(m.Groups(3).Value, "color\s*=\s*['""]?([#\w]+)", RegexOptions.IgnoreCase)
                                    colors.Push(If(c.Success, ColorTranslator.FromHtml(c.Groups(1).Value), colors.Peek()))
                                End If
                        End Select
                        Continue For
                    End If
                    Dim f As Font = If(bold > 0, boldFont, plainFont)
                    For Each word As Match In Regex.Matches(System.Net.WebUtility.HtmlDecode(m.Value), "\S+|\s+")
                        Dim w As Integer = TextRenderer.MeasureText(e.Graphics, word.Value, f, Size.Empty, TextFormatFlags.NoPadding).Width
                        If x + w > right AndAlso x > left Then
                            x = left : y += Font.Height
                            If word.Value.Trim() = "" Then Continue For
                        End If
                        TextRenderer.DrawText(e.Graphics, word.Value, f, New Point(x, y), colors.Peek(), TextFormatFlags.NoPadding)
                        x += w
                    Next
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace Win.Misc

    ''' <summary>The suite's built-in UI strings, which Customizer replaces by name.</summary>
    Public NotInheritable Class Resources
        Public Shared ReadOnly Property Customizer As New ResourceCustomizer
    End Class

    Public Class ResourceCustomizer
        Private ReadOnly _strings As New Dictionary(Of String, String)

        ''' <summary>
        ''' The value is only stored, and no code reads _strings back, so customized strings change
        ''' no text shown; in the library, SetCustomizedString replaces the named built-in UI
        ''' string.
        ''' </summary>
        Public Sub SetCustomizedString(ByVal name As String, ByVal value As String)
            _strings(name) = value
        End Sub
    End Class

End Namespace
