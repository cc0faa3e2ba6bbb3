' Stand-in for Infragistics.Win.UltraWinExplorerBar (Infragistics WinForms suite): an XP-style
' side bar of groups with clickable items, painted on a ScrollableControl. A click on a group
' header toggles the group and raises GroupClick; a click on an item makes it ActiveItem and
' raises ItemClick.
Imports System.ComponentModel

Namespace Win.UltraWinExplorerBar

    Public Enum ItemHotTrackStyle
        [Default] = 0
        None = 1
        Underline = 2
        HighlightEntireItem = 3
    End Enum

    Public Enum UltraExplorerBarViewStyle
        [Default] = 0
        Standard = 1
        XP = 2
        Office2003 = 3
    End Enum

    Public Class GroupEventArgs
        Inherits EventArgs
        Public Sub New(ByVal group As UltraExplorerBarGroup)
            Me.Group = group
        End Sub
        Public ReadOnly Property Group As UltraExplorerBarGroup
    End Class

    Public Class ItemEventArgs
        Inherits EventArgs
        Public Sub New(ByVal item As UltraExplorerBarItem)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As UltraExplorerBarItem
    End Class

    Public Class Margins
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Right As Integer
        Public Property Bottom As Integer
    End Class

    ''' <summary>The appearances of a group or item (large and small).</summary>
    Public Class AppearancesHolder
        Public Property Appearance As New Appearance
        Public Property ActiveAppearance As New Appearance
        Public Property ActiveHeaderAppearance As New Appearance
        Public Property HeaderAppearance As New Appearance
        Public Property HeaderHotTrackAppearance As New Appearance
        Public Property ItemAreaAppearance As New Appearance
    End Class

    Public Class UltraExplorerBarGroupSettings
        Public ReadOnly Property AppearancesLarge As New AppearancesHolder
        Public ReadOnly Property AppearancesSmall As New AppearancesHolder
        Public ReadOnly Property ItemAreaInnerMargins As New Margins
        Public ReadOnly Property ItemAreaOuterMargins As New Margins
        Public Property BorderStyleItemArea As UIElementBorderStyle
        Public Property HeaderButtonStyle As UIElementButtonStyle
        Public Property HotTracking As DefaultableBoolean
        Public Property ShowInkButton As ShowInkButton
    End Class

    Public Class UltraExplorerBarItemSettings
        Public ReadOnly Property AppearancesSmall As New AppearancesHolder
        Public Property HotTrackStyle As ItemHotTrackStyle
        Public Property Indent As Integer
        Public Property ShowInkButton As ShowInkButton
        Public Property UseDefaultImage As DefaultableBoolean
    End Class

    Public Class UltraExplorerBarItem
        Friend Sub New(ByVal group As UltraExplorerBarGroup, ByVal key As String, ByVal text As String)
            Me.Group = group
            Me.Key = key
            Me.Text = text
        End Sub

        Public ReadOnly Property Group As UltraExplorerBarGroup
        Public ReadOnly Property Key As String
        Public Property Text As String
        Public ReadOnly Property Settings As New UltraExplorerBarItemSettings
        Friend Bounds As Rectangle
    End Class

    Public Class UltraExplorerBarItemsCollection
        Inherits ReadOnlyCollectionBase
        Private ReadOnly _group As UltraExplorerBarGroup

        Friend Sub New(ByVal group As UltraExplorerBarGroup)
            _group = group
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraExplorerBarItem
            Get
                Return CType(InnerList(index), UltraExplorerBarItem)
            End Get
        End Property

        Public Function Add(ByVal key As String, ByVal text As String) As UltraExplorerBarItem
            Dim it As New UltraExplorerBarItem(_group, key, text)
            InnerList.Add(it)
            _group.Bar?.Relayout()
            Return it
        End Function
    End Class

    Public Class UltraExplorerBarGroup
        Private _expanded As Boolean = True

        Friend Sub New(ByVal bar As UltraExplorerBar, ByVal key As String, ByVal text As String)
            Me.Bar = bar
            Me.Key = key
            Me.Text = text
            Items = New UltraExplorerBarItemsCollection(Me)
        End Sub

        Friend ReadOnly Bar As UltraExplorerBar
        Friend HeaderBounds As Rectangle
        Public ReadOnly Property Key As String
        Public Property Text As String
        Public ReadOnly Property Items As UltraExplorerBarItemsCollection
        Public ReadOnly Property Settings As New UltraExplorerBarGroupSettings

        Public Property Expanded As Boolean
            Get
                Return _expanded
            End Get
            Set(ByVal value As Boolean)
                _expanded = value
                Bar.Relayout()
            End Set
        End Property
    End Class

    Public Class UltraExplorerBarGroupsCollection
        Inherits ReadOnlyCollectionBase
        Private ReadOnly _bar As UltraExplorerBar

        Friend Sub New(ByVal bar As UltraExplorerBar)
            _bar = bar
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraExplorerBarGroup
            Get
                Return CType(InnerList(index), UltraExplorerBarGroup)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As UltraExplorerBarGroup
            Get
                For Each g As UltraExplorerBarGroup In InnerList
                    If String.Equals(g.Key, key, StringComparison.OrdinalIgnoreCase) Then Return g
                Next
                Throw New ArgumentException("Key not found: " & key, NameOf(key))
            End Get
        End Property

        ''' <summary>Adds a group at the end and raises the bar's GroupAdded.</summary>
        Public Function Add(ByVal key As String, ByVal text As String) As UltraExplorerBarGroup
            Dim g As New UltraExplorerBarGroup(_bar, key, text)
            InnerList.Add(g)
            _bar.OnGroupAdded(g)
            _bar.Relayout()
            Return g
        End Function

        Public Sub Clear()
            InnerList.Clear()
            _bar.ActiveItem = Nothing
            _bar.Relayout()
        End Sub
    End Class

    ''' <summary>A vertical bar of groups, each a header over its items.</summary>
    Public Class UltraExplorerBar
        Inherits ScrollableControl
        Implements ISupportInitialize

        Private _hotGroup As UltraExplorerBarGroup
        Private _hotItem As UltraExplorerBarItem
        Private _active As UltraExplorerBarItem

        Public Event GroupAdded(ByVal sender As Object, ByVal e As GroupEventArgs)
        Public Event GroupClick(ByVal sender As Object, ByVal e As GroupEventArgs)
        Public Event ItemClick(ByVal sender As Object, ByVal e As ItemEventArgs)

        Public Sub New()
            Groups = New UltraExplorerBarGroupsCollection(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            AutoScroll = True
            BackColor = Color.FromArgb(214, 223, 247)
        End Sub

        Public ReadOnly Property Groups As UltraExplorerBarGroupsCollection
        Public ReadOnly Property GroupSettings As New UltraExplorerBarGroupSettings
        Public ReadOnly Property ItemSettings As New UltraExplorerBarItemSettings
        Public Property Appearance As New Appearance
        Public Property AcceptsFocus As DefaultableBoolean
        Public Shadows Property BorderStyle As UIElementBorderStyle
        Public Property ColumnSpacing As Integer
        Public Property GroupSpacing As Integer = 8
        ''' <summary>
        ''' Stored only: the scroll bars stay the plain ones that ScrollableControl shows, whereas
        ''' the library styles its scroll bars from this ScrollBarLook.
        ''' </summary>
        Public Property ScrollBarLook As New UltraWinScrollBar.ScrollBarLook
        Public Property UseLargeGroupHeaderImages As DefaultableBoolean
        Public Property UseOsThemes As DefaultableBoolean
        ''' <summary>
        ''' Stored only, like UseOsThemes above: OnPaint always draws one fixed look, whereas in the
        ''' library ViewStyle picks the visual style of the whole bar (Standard, XP, Office2003).
        ''' </summary>
        Public Property ViewStyle As UltraExplorerBarViewStyle

        ''' <summary>The item last clicked (or set), or Nothing.</summary>
        Public Property ActiveItem As UltraExplorerBarItem
            Get
                Return _active
            End Get
            Set(ByVal value As UltraExplorerBarItem)
                _active = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Does nothing in this stub, so nothing is held back between BeginInit and EndInit; the
        ''' library's control uses these calls to defer its setup until initialization ends.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub OnGroupAdded(ByVal g As UltraExplorerBarGroup)
            RaiseEvent GroupAdded(Me, New GroupEventArgs(g))
        End Sub

        Private ReadOnly Property HeaderHeight As Integer
            Get
                Return Font.Height + 12
            End Get
        End Property

        Private ReadOnly Property ItemHeight As Integer
            Get
                Return Font.Height + 8
            End Get
        End Property

        ''' <summary>Places the headers and the items of expanded groups one under another.</summary>
        Friend Sub Relayout()
            Dim y As Integer = GroupSpacing
            Dim w As Integer = Math.Max(20, ClientSize.Width - 2 * 6)
            For Each g As UltraExplorerBarGroup In Groups
                g.HeaderBounds = New Rectangle(6, y, w, HeaderHeight)
                y += HeaderHeight
                For Each it As UltraExplorerBarItem In g.Items
                    it.Bounds = If(g.Expanded, New Rectangle(6, y, w, ItemHeight), Rectangle.Empty)
                    If g.Expanded Then y += ItemHeight
                Next
                y += GroupSpacing
            Next
            AutoScrollMinSize = New Size(0, y)
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Relayout()
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            Relayout()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Appearance.PaintBack(g, ClientRectangle, BackColor)
            g.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)
            ' Only the bar-wide GroupSettings and ItemSettings are read here; each group's and
            ' item's own Settings are ignored, whereas the library lets those per-object settings
            ' override the bar-wide ones.
            Dim large As AppearancesHolder = GroupSettings.AppearancesLarge
            Using bold As New Font(Font, FontStyle.Bold), underline As New Font(Font, FontStyle.Underline), active As New Font(Font, FontStyle.Bold Or FontStyle.Underline)
            For Each grp As UltraExplorerBarGroup In Groups
                Dim hdr As Appearance = large.HeaderAppearance
                If grp Is _hotGroup AndAlso Not large.HeaderHotTrackAppearance.BackColor.IsEmpty Then hdr = large.HeaderHotTrackAppearance
                hdr.PaintBack(g, grp.HeaderBounds, Color.FromArgb(49, 106, 197))
                Dim fore As Color = If(hdr.ForeColor.IsEmpty, If(large.HeaderAppearance.BackColor.IsEmpty, Color.White, Color.Black), hdr.ForeColor)
                Dim textRect As Rectangle = grp.HeaderBounds
                textRect.Inflate(-6, 0)
                TextRenderer.DrawText(g, grp.Text, bold, textRect, fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                If grp.Items.Count > 0 Then
                    ' Draws a plain "^" or "v" as the expansion mark and ignores
                    ' HeaderButtonStyle, whereas the library draws an expansion button in the
                    ' header.
                    TextRenderer.DrawText(g, If(grp.Expanded, "^", "v"), bold, textRect, fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
                End If
                If Not grp.Expanded OrElse grp.Items.Count = 0 Then Continue For
                Dim area As Rectangle = Rectangle.Union(grp.Items(0).Bounds, grp.Items(grp.Items.Count - 1).Bounds)
                large.ItemAreaAppearance.PaintBack(g, area, Color.White)
                For Each it As UltraExplorerBarItem In grp.Items
                    Dim ia As Appearance = ItemSettings.AppearancesSmall.Appearance
                    If it Is _active OrElse it Is _hotItem Then ia.PaintBack(g, it.Bounds, Color.FromArgb(230, 236, 250))
                    Dim hot As Boolean = it Is _hotItem AndAlso ItemSettings.HotTrackStyle <> ItemHotTrackStyle.None
                    Dim f As Font = If(it Is _active, If(hot, active, bold), If(hot, underline, Font))
                    Dim r As Rectangle = it.Bounds
                    r.Inflate(-(8 + ItemSettings.Indent), 0)
                    TextRenderer.DrawText(g, it.Text, f, r, If(ia.ForeColor.IsEmpty, Color.FromArgb(33, 93, 198), ia.ForeColor),
                                          TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                Next
                ControlPaint.DrawBorder(g, area, Color.White, ButtonBorderStyle.Solid)
            Next
            End Using
        End Sub

        Private Function HitTest(ByVal p As Point, ByRef item As UltraExplorerBarItem) As UltraExplorerBarGroup
            p.Offset(-AutoScrollPosition.X, -AutoScrollPosition.Y)
            item = Nothing
            For Each g As UltraExplorerBarGroup In Groups
                If g.HeaderBounds.Contains(p) Then Return g
                For Each it As UltraExplorerBarItem In g.Items
                    If it.Bounds.Contains(p) Then
                        item = it
                        Return Nothing
                    End If
                Next
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim it As UltraExplorerBarItem = Nothing
            Dim g As UltraExplorerBarGroup = HitTest(e.Location, it)
            If g IsNot _hotGroup OrElse it IsNot _hotItem Then
                _hotGroup = g : _hotItem = it
                Cursor = If(g IsNot Nothing OrElse it IsNot Nothing, Cursors.Hand, Cursors.Default)
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            _hotGroup = Nothing : _hotItem = Nothing
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If e.Button <> MouseButtons.Left Then Return
            Dim it As UltraExplorerBarItem = Nothing
            Dim g As UltraExplorerBarGroup = HitTest(e.Location, it)
            If g IsNot Nothing Then
                ' Toggles the group and raises only GroupClick; the library also raises its group
                ' expanding and collapsing events around the change, and a handler can cancel it
                ' there, which cannot happen here.
                If g.Items.Count > 0 Then g.Expanded = Not g.Expanded
                RaiseEvent GroupClick(Me, New GroupEventArgs(g))
            ElseIf it IsNot Nothing Then
                ActiveItem = it
                RaiseEvent ItemClick(Me, New ItemEventArgs(it))
            End If
        End Sub
    End Class

End Namespace
