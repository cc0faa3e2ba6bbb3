' Stand-in for Infragistics.Win.UltraWinGrid (Infragistics WinForms suite): UltraGrid shows its
' DataSource (a DataTable, DataView or DataSet) in a DataGridView, keeps DisplayLayout (bands,
' columns, summaries, Override and Appearance settings) and applies the settings that WinForms
' has a counterpart for. Rows and cells read and write the bound rows in display order.
Imports System.ComponentModel

Namespace Win.UltraWinGrid

#Region "Enums"
    Public Enum Activation
        AllowEdit = 0
        ActivateOnly = 1
        NoEdit = 2
        Disabled = 3
    End Enum

    Public Enum AllowAddNew
        [Default] = 0
        Yes = 1
        No = 2
    End Enum

    Public Enum AllowRowSummaries
        [Default] = 0
        [False] = 1
        [True] = 2
    End Enum

    Public Enum CellClickAction
        [Default] = 0
        Edit = 1
        EditAndSelectText = 2
        RowSelect = 3
        CellSelect = 4
    End Enum

    Public Enum ColumnAutoSizeMode
        [Default] = 0
        None = 1
        VisibleRows = 2
        AllRowsInBand = 3
    End Enum

    Public Enum ColumnStyle
        [Default] = 0
        Edit = 1
        CheckBox = 2
    End Enum

    Public Enum GroupByRowInitialExpansionState
        [Default] = 0
        Collapsed = 1
        Expanded = 2
    End Enum

    Public Enum HeaderClickAction
        [Default] = 0
        [Select] = 1
        SortSingle = 2
        SortMulti = 3
    End Enum

    Public Enum RowConnectorStyle
        [Default] = 0
        None = 1
        Dotted = 2
        Solid = 3
    End Enum

    Public Enum RowFilterAction
        [Default] = 0
        HideFilteredOutRows = 1
        DisableFilteredOutRows = 2
    End Enum

    Public Enum ScrollBounds
        ScrollToLastItem = 0
        ScrollToFill = 1
    End Enum

    Public Enum ScrollStyle
        Deferred = 0
        Immediate = 1
    End Enum

    Public Enum SelectType
        [Default] = 0
        None = 1
        [Single] = 2
        Extended = 3
    End Enum

    Public Enum SortIndicator
        None = 0
        Ascending = 1
        Descending = 2
        Disabled = 3
    End Enum

    Public Enum SummaryType
        Average = 0
        Sum = 1
        Minimum = 2
        Maximum = 3
        Count = 4
    End Enum

    Public Enum SummaryPosition
        Left = 0
        Center = 1
        Right = 2
        UseSummaryPositionColumn = 3
    End Enum

    <Flags()> Public Enum SummaryDisplayAreas
        [Default] = 0
        None = 1
        Top = 2
        Bottom = 4
        TopFixed = 8
        BottomFixed = 16
    End Enum

    Public Enum TabNavigation
        NextCell = 0
        NextControl = 1
    End Enum

    Public Enum ViewStyle
        SingleBand = 0
        MultiBand = 1
    End Enum

    Public Enum ViewStyleBand
        Vertical = 0
        Horizontal = 1
        OutlookGroupBy = 2
    End Enum
#End Region

#Region "Event args"
    Public Class InitializeLayoutEventArgs
        Inherits EventArgs
        Public Sub New(ByVal layout As UltraGridLayout)
            Me.Layout = layout
        End Sub
        Public ReadOnly Property Layout As UltraGridLayout
    End Class

    Public Class ClickCellEventArgs
        Inherits EventArgs
        Public Sub New(ByVal cell As UltraGridCell)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As UltraGridCell
    End Class

    Public Class DoubleClickHeaderEventArgs
        Inherits EventArgs
        Public Sub New(ByVal column As UltraGridColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As UltraGridColumn
    End Class
#End Region

#Region "Layout settings"
    ''' <summary>Per-grid (or per-band) behaviour and appearance defaults.</summary>
    Public Class UltraGridOverride
        Public Property ActiveCellAppearance As New Appearance
        Public Property ActiveRowAppearance As New Appearance
        Public Property ActiveRowCellAppearance As New Appearance
        Public Property CardAreaAppearance As New Appearance
        Public Property CellAppearance As New Appearance
        Public Property FixedHeaderAppearance As New Appearance
        Public Property GroupByColumnHeaderAppearance As New Appearance
        Public Property GroupByRowAppearance As New Appearance
        Public Property HeaderAppearance As New Appearance
        Public Property RowAppearance As New Appearance
        Public Property RowSelectorAppearance As New Appearance
        Public Property SelectedRowAppearance As New Appearance
        Public Property SummaryValueAppearance As New Appearance
        Public Property TemplateAddRowAppearance As New Appearance
        Public Property AllowAddNew As AllowAddNew
        Public Property AllowDelete As DefaultableBoolean
        Public Property AllowUpdate As DefaultableBoolean
        ''' <summary>
        ''' Stored only: no filter row or filter drop-down is shown, whereas the library offers row
        ''' filtering when this is True.
        ''' </summary>
        Public Property AllowRowFiltering As DefaultableBoolean
        Public Property AllowRowSummaries As AllowRowSummaries
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property ColumnAutoSizeMode As ColumnAutoSizeMode
        Public Property GroupByRowInitialExpansionState As GroupByRowInitialExpansionState
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property RowFilterAction As RowFilterAction
        Public Property RowSelectors As DefaultableBoolean
        Public Property RowSelectorWidth As Integer
        Public Property RowSpacingBefore As Integer
        Public Property SelectTypeCell As SelectType
        Public Property SelectTypeCol As SelectType
        Public Property SelectTypeRow As SelectType
        ''' <summary>
        ''' Stored only: summaries always show in one footer under the grid, whatever areas are set
        ''' here.
        ''' </summary>
        Public Property SummaryDisplayArea As SummaryDisplayAreas
    End Class

    Public Class GroupByBox
        Public Property Appearance As New Appearance
        Public Property BandLabelAppearance As New Appearance
        Public Property PromptAppearance As New Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property Hidden As Boolean
    End Class

    ''' <summary>The grid's layout: bands of the bound data and the display settings.</summary>
    Public Class UltraGridLayout
        Friend ReadOnly Grid As UltraGrid

        Friend Sub New(ByVal grid As UltraGrid)
            Me.Grid = grid
        End Sub

        Public ReadOnly Property Bands As New BandsCollection
        Public ReadOnly Property Override As New UltraGridOverride
        ''' <summary>
        ''' Never shown: this stub has no group-by area, whereas the library shows a GroupByBox
        ''' above the rows unless Hidden is True.
        ''' </summary>
        Public ReadOnly Property GroupByBox As New GroupByBox
        Public Property Appearance As New Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public Property InterBandSpacing As Integer
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property RowConnectorColor As Color
        Public Property RowConnectorStyle As RowConnectorStyle
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Public Property TabNavigation As TabNavigation
        ''' <summary>
        ''' Stored only, like ViewStyleBand below: rows are always one flat list, so OutlookGroupBy
        ''' does no grouping and MultiBand adds no child bands.
        ''' </summary>
        Public Property ViewStyle As ViewStyle
        Public Property ViewStyleBand As ViewStyleBand
    End Class

    Public Class BandsCollection
        Inherits ReadOnlyCollectionBase

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridBand
            Get
                Return CType(InnerList(index), UltraGridBand)
            End Get
        End Property

        ''' <summary>
        ''' The collection holds at most one band, built from a single table, whereas the library
        ''' keeps one band per level of related tables.
        ''' </summary>
        Friend Sub SetBand(ByVal band As UltraGridBand)
            InnerList.Clear()
            If band IsNot Nothing Then InnerList.Add(band)
        End Sub
    End Class

    ''' <summary>The bound table's columns, its summaries, card view and band-level Override.</summary>
    Public Class UltraGridBand
        Friend ReadOnly Grid As UltraGrid
        Private _cardView As Boolean

        Friend Sub New(ByVal grid As UltraGrid)
            Me.Grid = grid
            Columns = New ColumnsCollection()
            Summaries = New SummarySettingsCollection(grid)
        End Sub

        Public ReadOnly Property Columns As ColumnsCollection
        Public ReadOnly Property Summaries As SummarySettingsCollection
        Public ReadOnly Property Override As New UltraGridOverride

        Public Property CardView As Boolean
            Get
                Return _cardView
            End Get
            Set(ByVal value As Boolean)
                _cardView = value
                Grid.ApplyLayout()
            End Set
        End Property
    End Class

    Public Class ColumnsCollection
        Inherits ReadOnlyCollectionBase

        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridColumn
            Get
                Return CType(InnerList(index), UltraGridColumn)
            End Get
        End Property

        ''' <summary>The column whose Key matches key without regard to case.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridColumn
            Get
                For Each c As UltraGridColumn In InnerList
                    If String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Throw New ArgumentException("Key not found: " & key, NameOf(key))
            End Get
        End Property

        Friend Sub Add(ByVal c As UltraGridColumn)
            InnerList.Add(c)
        End Sub
    End Class

    ''' <summary>One column of the bound table; changes show at once in the grid.</summary>
    Public Class UltraGridColumn
        Private ReadOnly _grid As UltraGrid
        Private _width As Integer = 100
        Private _format As String
        Private _activation As Activation
        Private _style As ColumnStyle
        Private _sort As SortIndicator

        Friend Sub New(ByVal grid As UltraGrid, ByVal key As String, ByVal index As Integer)
            _grid = grid
            Me.Key = key
            Me.Index = index
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Index As Integer

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(ByVal value As Integer)
                _width = value : _grid.ApplyLayout()
            End Set
        End Property

        Public Property Format As String
            Get
                Return _format
            End Get
            Set(ByVal value As String)
                _format = value : _grid.ApplyLayout()
            End Set
        End Property

        Public Property CellActivation As Activation
            Get
                Return _activation
            End Get
            Set(ByVal value As Activation)
                _activation = value : _grid.ApplyLayout()
            End Set
        End Property

        Public Property Style As ColumnStyle
            Get
                Return _style
            End Get
            Set(ByVal value As ColumnStyle)
                _style = value : _grid.ApplyLayout()
            End Set
        End Property

        ''' <summary>Ascending or Descending sorts the rows by this column.</summary>
        Public Property SortIndicator As SortIndicator
            Get
                Return _sort
            End Get
            Set(ByVal value As SortIndicator)
                _sort = value
                ' Sorts by setting the DataView's own Sort, so the order also changes for anything
                ' else bound to the same view (for a DataTable, its DefaultView); the library
                ' sorts its own rows and leaves the data source's view as it is. None and Disabled
                ' leave the last Sort in place here.
                If _grid.View IsNot Nothing AndAlso (value = SortIndicator.Ascending OrElse value = SortIndicator.Descending) Then
                    _grid.View.Sort = "[" & Key & "]" & If(value = SortIndicator.Descending, " DESC", " ASC")
                End If
                _grid.ApplyLayout()
            End Set
        End Property
    End Class

    ''' <summary>A total over one column's values in the grid's rows, shown under the column.</summary>
    Public Class SummarySettings
        Private ReadOnly _grid As UltraGrid
        Private _format As String

        Friend Sub New(ByVal grid As UltraGrid, ByVal key As String, ByVal type As SummaryType, ByVal column As UltraGridColumn, ByVal position As SummaryPosition)
            _grid = grid
            Me.Key = key
            SummaryType = type
            SourceColumn = column
            SummaryPosition = position
            _format = type.ToString() & " = {0}"
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property SummaryType As SummaryType
        Public ReadOnly Property SourceColumn As UltraGridColumn
        Public ReadOnly Property SummaryPosition As SummaryPosition

        ''' <summary>Composite format with {0} for the value, e.g. "{0:N2}".</summary>
        Public Property DisplayFormat As String
            Get
                Return _format
            End Get
            Set(ByVal value As String)
                _format = value : _grid.RefreshSummaries()
            End Set
        End Property

        ''' <summary>The summary of the column over the grid's rows (numbers only).</summary>
        Friend Function Compute() As Object
            Dim nums As New List(Of Decimal)
            Dim n As Integer = 0
            For Each r As UltraGridRow In _grid.Rows
                Dim v As Object = r.Cells(SourceColumn.Key).Value
                If v Is Nothing OrElse IsDBNull(v) Then Continue For
                n += 1
                Dim d As Decimal
                If TypeOf v Is IConvertible AndAlso Decimal.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture),
                        Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then nums.Add(d)
            Next
            Select Case SummaryType
                Case SummaryType.Count : Return n
                Case SummaryType.Average : Return If(nums.Count = 0, CObj(DBNull.Value), nums.Average())
                Case SummaryType.Minimum : Return If(nums.Count = 0, CObj(DBNull.Value), nums.Min())
                Case SummaryType.Maximum : Return If(nums.Count = 0, CObj(DBNull.Value), nums.Max())
                Case Else : Return nums.Sum()
            End Select
        End Function

        Friend Function DisplayText() As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, If(_format, "{0}"), Compute())
        End Function
    End Class

    Public Class SummarySettingsCollection
        Inherits ReadOnlyCollectionBase
        Private ReadOnly _grid As UltraGrid

        Friend Sub New(ByVal grid As UltraGrid)
            _grid = grid
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As SummarySettings
            Get
                Return CType(InnerList(index), SummarySettings)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal key As String) As SummarySettings
            Get
                Dim i As Integer = IndexOf(key)
                If i < 0 Then Throw New ArgumentException("Key not found: " & key, NameOf(key))
                Return Item(i)
            End Get
        End Property

        Public Function Add(ByVal key As String, ByVal type As SummaryType, ByVal column As UltraGridColumn, ByVal position As SummaryPosition) As SummarySettings
            If Exists(key) Then Throw New ArgumentException("Key already exists: " & key, NameOf(key))
            Dim s As New SummarySettings(_grid, key, type, column, position)
            InnerList.Add(s)
            _grid.RefreshSummaries()
            Return s
        End Function

        Public Function Exists(ByVal key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        Public Function IndexOf(ByVal key As String) As Integer
            For i As Integer = 0 To InnerList.Count - 1
                If String.Equals(Item(i).Key, key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Sub RemoveAt(ByVal index As Integer)
            InnerList.RemoveAt(index)
            _grid.RefreshSummaries()
        End Sub
    End Class
#End Region

#Region "Rows and cells"
    ''' <summary>The grid's rows in display (sorted) order.</summary>
    Public Class RowsCollection
        Implements IEnumerable
        Private ReadOnly _grid As UltraGrid

        Friend Sub New(ByVal grid As UltraGrid)
            _grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return If(_grid.View Is Nothing, 0, _grid.View.Count)
            End Get
        End Property

        ''' <summary>
        ''' Each access builds a new UltraGridRow over the DataRowView now at that index, so two
        ''' reads of the same row give different objects and a row object does not follow its data
        ''' after a re-sort; the library keeps one row object for each data row.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridRow
            Get
                Return New UltraGridRow(_grid.View(index), index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of UltraGridRow)
            For i As Integer = 0 To Count - 1
                list.Add(Item(i))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class UltraGridRow
        Friend ReadOnly RowView As DataRowView

        Friend Sub New(ByVal rowView As DataRowView, ByVal index As Integer)
            Me.RowView = rowView
            Me.Index = index
            Cells = New CellsCollection(Me)
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Cells As CellsCollection
    End Class

    Public Class CellsCollection
        Private ReadOnly _row As UltraGridRow

        Friend Sub New(ByVal row As UltraGridRow)
            _row = row
        End Sub

        ''' <summary>The cell of the column named key (any case).</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridCell
            Get
                Dim col As DataColumn = _row.RowView.Row.Table.Columns(key)
                If col Is Nothing Then Throw New ArgumentException("Key not found: " & key, NameOf(key))
                Return New UltraGridCell(_row, col)
            End Get
        End Property
    End Class

    Public Class UltraGridCell
        Private ReadOnly _col As DataColumn

        Friend Sub New(ByVal row As UltraGridRow, ByVal col As DataColumn)
            Me.Row = row
            _col = col
        End Sub

        Public ReadOnly Property Row As UltraGridRow

        ''' <summary>The bound row's value of this column (DBNull for none); set writes it.</summary>
        Public Property Value As Object
            Get
                Return Row.RowView.Row(_col)
            End Get
            Set(ByVal v As Object)
                Row.RowView.Row(_col) = If(v, DBNull.Value)
            End Set
        End Property
    End Class
#End Region

    ''' <summary>A data grid over a DataGridView. Setting DataSource builds Bands(0) from the table,
    ''' raises InitializeLayout and shows the rows with the layout's settings; summaries show in a
    ''' footer under their columns; a band in CardView shows one card per row.</summary>
    Public Class UltraGrid
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly _dgv As New DataGridView
        Private ReadOnly _footer As New Panel
        Private ReadOnly _cards As New FlowLayoutPanel
        Private _dataSource As Object
        Private _applying As Boolean
        Private _headerFlags As TextFormatFlags = TextFormatFlags.VerticalCenter
        Friend View As DataView

        Public Event InitializeLayout(ByVal sender As Object, ByVal e As InitializeLayoutEventArgs)
        Public Event ClickCell(ByVal sender As Object, ByVal e As ClickCellEventArgs)
        Public Event DoubleClickHeader(ByVal sender As Object, ByVal e As DoubleClickHeaderEventArgs)

        Public Sub New()
            DisplayLayout = New UltraGridLayout(Me)
            Rows = New RowsCollection(Me)
            _dgv.Dock = DockStyle.Fill
            _dgv.AutoGenerateColumns = False
            _dgv.AllowUserToAddRows = False
            _dgv.EnableHeadersVisualStyles = False
            _dgv.Name = "Grid"
            _footer.Dock = DockStyle.Bottom
            _footer.Visible = False
            _footer.Name = "Summaries"
            _cards.Dock = DockStyle.Fill
            _cards.AutoScroll = True
            _cards.Visible = False
            Controls.Add(_dgv)
            Controls.Add(_cards)
            Controls.Add(_footer)
            AddHandler _footer.Paint, AddressOf PaintFooter
            AddHandler _dgv.Scroll, Sub() _footer.Invalidate()
            AddHandler _dgv.ColumnWidthChanged, Sub() _footer.Invalidate()
            AddHandler _dgv.CellClick, AddressOf OnGridCellClick
            AddHandler _dgv.CellPainting, AddressOf PaintCell
            AddHandler _dgv.Sorted, Sub()
                                        For Each gc As DataGridViewColumn In _dgv.Columns
                                            If gc IsNot _dgv.SortedColumn Then gc.HeaderCell.SortGlyphDirection = SortOrder.None
                                        Next
                                    End Sub
            AddHandler _dgv.MouseDoubleClick, Sub(s, e)
                                                  Dim hit As DataGridView.HitTestInfo = _dgv.HitTest(e.X, e.Y)
                                                  If hit.Type = DataGridViewHitTestType.ColumnHeader AndAlso hit.ColumnIndex >= 0 Then
                                                      RaiseEvent DoubleClickHeader(Me, New DoubleClickHeaderEventArgs(DisplayLayout.Bands(0).Columns(hit.ColumnIndex)))
                                                  End If
                                              End Sub
            AddHandler _dgv.KeyDown, Sub(s, e) OnKeyDown(e)
        End Sub

        Public ReadOnly Property DisplayLayout As UltraGridLayout
        Public ReadOnly Property Rows As RowsCollection

        ''' <summary>The row of the current cell, or Nothing.</summary>
        Public ReadOnly Property ActiveRow As UltraGridRow
            Get
                ' ActiveRow has no setter here, whereas the library lets code set ActiveRow to
                ' move the active row.
                If _dgv.CurrentRow Is Nothing OrElse _dgv.CurrentRow.Index >= Rows.Count Then Return Nothing
                Return Rows(_dgv.CurrentRow.Index)
            End Get
        End Property

        ''' <summary>A DataTable, DataView or DataSet (first table); Nothing clears the grid.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                If View IsNot Nothing Then RemoveHandler View.ListChanged, AddressOf OnListChanged
                View = Nothing
                If TypeOf value Is DataView Then
                    View = CType(value, DataView)
                ElseIf TypeOf value Is DataTable Then
                    View = CType(value, DataTable).DefaultView
                ElseIf TypeOf value Is DataSet AndAlso CType(value, DataSet).Tables.Count > 0 Then
                    ' Only the first table of a DataSet is shown; its relations to other tables
                    ' give no child rows, whereas the library shows related tables as child bands.
                    View = CType(value, DataSet).Tables(0).DefaultView
                End If
                _dgv.DataSource = Nothing
                _dgv.Columns.Clear()
                If View Is Nothing Then
                    DisplayLayout.Bands.SetBand(Nothing)
                    ApplyLayout()
                    Return
                End If
                Dim band As New UltraGridBand(Me)
                _applying = True
                For Each c As DataColumn In View.Table.Columns
                    band.Columns.Add(New UltraGridColumn(Me, c.ColumnName, c.Ordinal))
                Next
                _applying = False
                DisplayLayout.Bands.SetBand(band)
                AddHandler View.ListChanged, AddressOf OnListChanged
                _applying = True
                Try
                    RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs(DisplayLayout))
                Finally
                    _applying = False
                End Try
                ApplyLayout()
            End Set
        End Property

        ''' <summary>
        ''' Does nothing in this stub: settings made between BeginInit and EndInit are applied at
        ''' once by each property setter.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub OnListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            RefreshSummaries()
        End Sub

        ''' <summary>Check box cells, and column headers with HeaderAppearance's colours and gradient,
        ''' aligned text and the sort arrow.</summary>
        Private Sub PaintCell(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
            If e.ColumnIndex < 0 Then Return
            If e.RowIndex >= 0 Then
                If Not TypeOf _dgv.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then Return
                ' Check box cells: ticked when the value reads as True ("True", True or non-zero).
                e.PaintBackground(e.ClipBounds, True)
                Dim box As New Rectangle(e.CellBounds.X + (e.CellBounds.Width - 13) \ 2, e.CellBounds.Y + (e.CellBounds.Height - 13) \ 2, 13, 13)
                ControlPaint.DrawCheckBox(e.Graphics, box, If(IsTrue(e.Value), ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
                e.Handled = True
                Return
            End If
            Dim r As Rectangle = e.CellBounds
            DisplayLayout.Override.HeaderAppearance.PaintBack(e.Graphics, r, SystemColors.Control)
            e.Graphics.DrawLine(SystemPens.ControlDark, r.Right - 1, r.Top, r.Right - 1, r.Bottom - 1)
            e.Graphics.DrawLine(SystemPens.ControlDark, r.Left, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
            r.Inflate(-3, 0)
            Dim glyph As SortOrder = _dgv.Columns(e.ColumnIndex).HeaderCell.SortGlyphDirection
            If glyph <> SortOrder.None Then
                r.Width -= 12
                Dim x As Integer = r.Right + 2, y As Integer = r.Top + r.Height \ 2
                Dim pts As Point() = If(glyph = SortOrder.Ascending,
                    {New Point(x, y + 3), New Point(x + 8, y + 3), New Point(x + 4, y - 3)},
                    {New Point(x, y - 3), New Point(x + 8, y - 3), New Point(x + 4, y + 3)})
                e.Graphics.FillPolygon(Brushes.Black, pts)
            End If
            TextRenderer.DrawText(e.Graphics, Convert.ToString(e.Value), e.CellStyle.Font, r, e.CellStyle.ForeColor, _headerFlags Or TextFormatFlags.EndEllipsis)
            e.Handled = True
        End Sub

        Private Shared Function IsTrue(ByVal v As Object) As Boolean
            If v Is Nothing OrElse IsDBNull(v) Then Return False
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is String Then
                Dim b As Boolean
                Return Boolean.TryParse(CStr(v).Trim(), b) AndAlso b
            End If
            Return Convert.ToDouble(v) <> 0
        End Function

        ''' <summary>A click on an editable check box cell flips its value; then ClickCell.</summary>
        Private Sub OnGridCellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.RowIndex >= Rows.Count Then Return
            Dim key As String = DisplayLayout.Bands(0).Columns(e.ColumnIndex).Key
            Dim cell As UltraGridCell = Rows(e.RowIndex).Cells(key)
            Dim gc As DataGridViewColumn = _dgv.Columns(e.ColumnIndex)
            If TypeOf gc Is DataGridViewCheckBoxColumn AndAlso Equals(gc.Tag, True) AndAlso Not _dgv.ReadOnly Then
                Dim t As Type = View.Table.Columns(key).DataType
                Dim v As Boolean = Not IsTrue(cell.Value)
                cell.Value = If(t Is GetType(String), CObj(v.ToString()), Convert.ChangeType(v, t))
                _dgv.InvalidateCell(e.ColumnIndex, e.RowIndex)
            End If
            RaiseEvent ClickCell(Me, New ClickCellEventArgs(cell))
        End Sub

        ''' <summary>Shows the bound rows with the current layout.</summary>
        Friend Sub ApplyLayout()
            If _applying Then Return
            Dim band As UltraGridBand = If(DisplayLayout.Bands.Count > 0, DisplayLayout.Bands(0), Nothing)
            Dim o As UltraGridOverride = DisplayLayout.Override
            ApplyStyles()
            ' Settings made right after this call (as callers do after binding) show as well.
            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf ApplyStyles))

            Dim cardView As Boolean = band IsNot Nothing AndAlso band.CardView
            _dgv.Visible = Not cardView
            _cards.Visible = cardView
            If band Is Nothing Then
                _cards.Controls.Clear()
                RefreshSummaries()
                Return
            End If

            ' Columns: one DataGridView column per band column, with its width, format and style.
            _dgv.DataSource = Nothing
            _dgv.Columns.Clear()
            ' With Automatic sort mode a header click sorts by that one column only, so SortMulti
            ' acts like SortSingle here; in the library SortMulti lets further columns be added to
            ' the sort.
            Dim sortable As Boolean = o.HeaderClickAction <> HeaderClickAction.Select
            For Each c As UltraGridColumn In band.Columns
                Dim dc As DataColumn = View.Table.Columns(c.Key)
                Dim gc As DataGridViewColumn
                If c.Style = ColumnStyle.CheckBox OrElse dc.DataType Is GetType(Boolean) Then
                    ' The grid paints and toggles these cells itself, over any column type.
                    gc = New DataGridViewCheckBoxColumn With {.Tag = c.CellActivation = Activation.AllowEdit}
                Else
                    gc = New DataGridViewTextBoxColumn
                End If
                gc.Name = c.Key
                gc.HeaderText = c.Key
                gc.DataPropertyName = c.Key
                gc.Width = Math.Max(c.Width, 5)
                gc.Visible = c.Width > 0
                gc.DefaultCellStyle.Format = c.Format
                ' ActivateOnly is not made read-only here, so such cells can be edited as with
                ' AllowEdit, whereas the library lets an ActivateOnly cell take focus but not
                ' change its value; Disabled cells are only greyed here and can still be selected.
                gc.ReadOnly = c.CellActivation = Activation.Disabled OrElse c.CellActivation = Activation.NoEdit OrElse TypeOf gc Is DataGridViewCheckBoxColumn
                If c.CellActivation = Activation.Disabled Then gc.DefaultCellStyle.ForeColor = SystemColors.GrayText
                gc.SortMode = If(sortable, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
                _dgv.Columns.Add(gc)
            Next
            _dgv.DataSource = View
            For Each c As UltraGridColumn In band.Columns
                If c.SortIndicator = SortIndicator.Ascending Then _dgv.Columns(c.Index).HeaderCell.SortGlyphDirection = SortOrder.Ascending
                If c.SortIndicator = SortIndicator.Descending Then _dgv.Columns(c.Index).HeaderCell.SortGlyphDirection = SortOrder.Descending
            Next

            If cardView Then BuildCards(band)
            RefreshSummaries()
        End Sub

        ''' <summary>Applies the Override and Appearance settings that DataGridView has.</summary>
        Private Sub ApplyStyles()
            If IsDisposed Then Return
            Dim band As UltraGridBand = If(DisplayLayout.Bands.Count > 0, DisplayLayout.Bands(0), Nothing)
            Dim o As UltraGridOverride = DisplayLayout.Override
            ' The band's Override is read only for the header text alignment; every other setting
            ' comes from the layout's Override, whereas the library lets band Override settings
            ' take precedence over the layout's for all properties.
            Dim bo As UltraGridOverride = If(band Is Nothing, o, band.Override)
            Dim hdr As Appearance = If(bo.HeaderAppearance.TextHAlign <> HAlign.Default, bo.HeaderAppearance, o.HeaderAppearance)
            _dgv.RowHeadersVisible = o.RowSelectors <> DefaultableBoolean.False
            If o.RowSelectorWidth > 4 Then _dgv.RowHeadersWidth = o.RowSelectorWidth
            _dgv.ReadOnly = o.AllowUpdate = DefaultableBoolean.False
            _dgv.AllowUserToDeleteRows = o.AllowDelete <> DefaultableBoolean.False
            ' Always off, so AllowAddNew is ignored: no add row or template row is shown, whereas
            ' the library offers one when AllowAddNew allows it.
            _dgv.AllowUserToAddRows = False
            _dgv.SelectionMode = If(o.CellClickAction = CellClickAction.RowSelect, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            _dgv.MultiSelect = o.SelectTypeCell = SelectType.Extended OrElse o.SelectTypeRow = SelectType.Extended
            If Not DisplayLayout.Appearance.BackColor.IsEmpty Then _dgv.BackgroundColor = DisplayLayout.Appearance.BackColor
            _dgv.CellBorderStyle = If(o.BorderStyleCell = UIElementBorderStyle.None, DataGridViewCellBorderStyle.None, DataGridViewCellBorderStyle.Single)
            With _dgv.ColumnHeadersDefaultCellStyle
                If Not o.HeaderAppearance.BackColor.IsEmpty Then .BackColor = o.HeaderAppearance.BackColor
                If Not o.HeaderAppearance.ForeColor.IsEmpty Then .ForeColor = o.HeaderAppearance.ForeColor
                .Font = o.HeaderAppearance.FontData.Apply(Font)
                .Alignment = Appearance.ToAlignment(hdr.TextHAlign)
            End With
            _headerFlags = hdr.TextFlags(HAlign.Left) And Not TextFormatFlags.WordBreak
            _dgv.Invalidate()
            With _dgv.DefaultCellStyle
                Dim back As Color = If(o.CellAppearance.BackColor.IsEmpty, o.RowAppearance.BackColor, o.CellAppearance.BackColor)
                Dim fore As Color = If(o.CellAppearance.ForeColor.IsEmpty, o.RowAppearance.ForeColor, o.CellAppearance.ForeColor)
                If Not back.IsEmpty Then .BackColor = back
                If Not fore.IsEmpty Then .ForeColor = fore
                If Not o.SelectedRowAppearance.BackColor.IsEmpty Then .SelectionBackColor = o.SelectedRowAppearance.BackColor
                If Not o.SelectedRowAppearance.ForeColor.IsEmpty Then .SelectionForeColor = o.SelectedRowAppearance.ForeColor
            End With

        End Sub

        ''' <summary>One card per row: each column's key and value on its own line.</summary>
        Private Sub BuildCards(ByVal band As UltraGridBand)
            _cards.SuspendLayout()
            _cards.Controls.Clear()
            Dim back As Color = DisplayLayout.Override.CardAreaAppearance.BackColor
            If Not back.IsEmpty AndAlso back.A > 0 Then _cards.BackColor = back
            For Each r As UltraGridRow In Rows
                Dim lines As New List(Of String)
                For Each c As UltraGridColumn In band.Columns
                    Dim v As Object = r.Cells(c.Key).Value
                    Dim s As String = If(IsDBNull(v), "", If(String.IsNullOrEmpty(c.Format) OrElse Not TypeOf v Is IFormattable,
                                                         Convert.ToString(v), CType(v, IFormattable).ToString(c.Format, Nothing)))
                    lines.Add(c.Key & ": " & s)
                Next
                _cards.Controls.Add(New Label With {.AutoSize = True, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White,
                                                    .Padding = New Padding(4), .Margin = New Padding(6), .Text = String.Join(Environment.NewLine, lines)})
            Next
            _cards.ResumeLayout()
        End Sub

        ''' <summary>Recomputes the summaries and shows them in the footer (its Text lists them).</summary>
        Friend Sub RefreshSummaries()
            If _applying Then Return
            Dim band As UltraGridBand = If(DisplayLayout.Bands.Count > 0, DisplayLayout.Bands(0), Nothing)
            Dim any As Boolean = band IsNot Nothing AndAlso band.Summaries.Count > 0 AndAlso View IsNot Nothing
            _footer.Visible = any AndAlso Not band.CardView
            If Not any Then
                _footer.Text = ""
                Return
            End If
            Dim texts As New List(Of String)
            For Each s As SummarySettings In band.Summaries
                texts.Add(s.SourceColumn.Key & ": " & s.DisplayText())
            Next
            _footer.Text = String.Join("; ", texts)
            _footer.Height = Font.Height + 8
            _footer.Invalidate()
        End Sub

        Private Sub PaintFooter(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim band As UltraGridBand = If(DisplayLayout.Bands.Count > 0, DisplayLayout.Bands(0), Nothing)
            If band Is Nothing Then Return
            Dim app As Appearance = DisplayLayout.Override.SummaryValueAppearance
            Dim f As Font = app.FontData.Apply(Font)
            e.Graphics.Clear(SystemColors.Control)
            For Each s As SummarySettings In band.Summaries
                ' Each summary is drawn under its SourceColumn with right-aligned text (unless
                ' SummaryValueAppearance sets another), so SummaryPosition is ignored, whereas the
                ' library places the value left, centred or right, or under another column.
                Dim i As Integer = s.SourceColumn.Index
                If i >= _dgv.Columns.Count Then Continue For
                Dim r As Rectangle = _dgv.GetColumnDisplayRectangle(i, False)
                If r.Width <= 0 Then Continue For
                Dim cell As New Rectangle(r.X, 2, r.Width - 2, _footer.Height - 4)
                ControlPaint.DrawBorder(e.Graphics, cell, SystemColors.ControlDark, ButtonBorderStyle.Solid)
                TextRenderer.DrawText(e.Graphics, s.DisplayText(), f, cell, ForeColor, app.TextFlags(HAlign.Right) And Not TextFormatFlags.WordBreak)
            Next
        End Sub
    End Class

End Namespace
