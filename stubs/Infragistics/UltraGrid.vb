' Stand-in for the Infragistics WinForms grid (UltraGrid over a DataGridView): written for VATGenerator's calls only.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms
Imports Infragistics.Win

Namespace Infragistics.Win.UltraWinGrid

    Public Enum SelectType
        [Default]
        [Single]
        None
    End Enum

    Public Enum HeaderClickAction
        [Default]
        SortMulti
        [Select]
    End Enum

    Public Enum ViewStyleBand
        [Default]
        OutlookGroupBy
    End Enum

    Public Enum ScrollStyle
        [Default]
        Immediate
    End Enum

    Public Enum ScrollBounds
        [Default]
        ScrollToFill
    End Enum

    Public Enum CellClickAction
        [Default]
        EditAndSelectText
    End Enum

    Public Enum Activation
        AllowEdit
        Disabled
    End Enum

    Public Enum ColumnStyle
        [Default]
        CheckBox
    End Enum

    Public Enum SortIndicator
        [Default]
        None
        Ascending
        Descending
    End Enum

    Public Class InitializeLayoutEventArgs
        Inherits EventArgs

        Public ReadOnly Property Layout As UltraGridLayout

        Public Sub New(layout As UltraGridLayout)
            Me.Layout = layout
        End Sub
    End Class

    ''' <summary>
    ''' Names no cell, unlike Infragistics, whose arguments carry the clicked cell.
    ''' </summary>
    Public Class ClickCellEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Names no header, unlike Infragistics, whose arguments carry the double-clicked header.
    ''' </summary>
    Public Class DoubleClickHeaderEventArgs
        Inherits EventArgs
    End Class

    Public Class GroupByBox
        Public Property Appearance As Appearance
        Public Property BandLabelAppearance As Appearance
        Public Property PromptAppearance As Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property Hidden As Boolean
    End Class

    Public Class UltraGridOverride
        Public Property ActiveCellAppearance As New Appearance
        Public Property ActiveRowAppearance As New Appearance
        Public Property CardAreaAppearance As New Appearance
        Public Property CellAppearance As New Appearance
        Public Property FixedHeaderAppearance As New Appearance
        Public Property GroupByRowAppearance As New Appearance
        Public Property HeaderAppearance As New Appearance
        Public Property RowAppearance As New Appearance
        Public Property SelectedRowAppearance As New Appearance
        Public Property TemplateAddRowAppearance As New Appearance
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property RowSelectors As DefaultableBoolean
        Public Property SelectTypeCell As SelectType
        Public Property SelectTypeCol As SelectType
        Public Property SelectTypeRow As SelectType
    End Class

    ''' <summary>
    ''' The grid here reads only Bands; every other setting, including GroupByBox and Override, is
    ''' just stored, so unlike UltraGrid it changes nothing on screen.
    ''' </summary>
    Public Class UltraGridLayout
        ''' <summary>
        ''' Nothing until assigned, as are GroupByBox's appearances, so reading a member through it
        ''' throws here, while UltraGrid creates the appearance on first read.
        ''' </summary>
        Public Property Appearance As Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Public Property ViewStyleBand As ViewStyleBand
        Public ReadOnly Property GroupByBox As New GroupByBox
        Public ReadOnly Property Override As New UltraGridOverride
        Public ReadOnly Property Bands As New List(Of UltraGridBand)
    End Class

    Public Class UltraGridBand
        Public ReadOnly Property Columns As New ColumnsCollection
    End Class

    ' Columns by position or by key; keys compare without case, as DataTable column names do.
    Public Class ColumnsCollection
        Inherits KeyedCollection(Of String, UltraGridColumn)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Protected Overrides Function GetKeyForItem(item As UltraGridColumn) As String
            Return item.Key
        End Function
    End Class

    ' One column of the band; Width, CellActivation and Style act on the DataGridView column at Index.
    Public Class UltraGridColumn
        Private ReadOnly _view As DataGridView
        Private ReadOnly _index As Integer
        Private _activation As Activation
        Private _style As ColumnStyle

        Public ReadOnly Property Key As String
        ''' <summary>
        ''' Only stored: rows are neither sorted nor marked, whereas setting it in UltraGrid sorts
        ''' the band by this column.
        ''' </summary>
        Public Property SortIndicator As SortIndicator

        Friend Sub New(view As DataGridView, index As Integer, key As String)
            _view = view
            _index = index
            Me.Key = key
            ' NotSortable, so a header click never sorts, even with HeaderClickAction set to
            ' SortMulti, which in UltraGrid lets header clicks sort.
            _view.Columns.Add(New DataGridViewTextBoxColumn With {.Name = key, .HeaderText = key, .DataPropertyName = key, .SortMode = DataGridViewColumnSortMode.NotSortable})
        End Sub

        Public Property Width As Integer
            Get
                Return _view.Columns(_index).Width
            End Get
            Set(value As Integer)
                _view.Columns(_index).Width = value
            End Set
        End Property

        Public Property CellActivation As Activation
            Get
                Return _activation
            End Get
            Set(value As Activation)
                _activation = value
                ' Disabled only makes the column read-only here; UltraGrid also keeps such cells
                ' from being activated and draws them disabled.
                _view.Columns(_index).ReadOnly = (_activation = Activation.Disabled) Or (_style = ColumnStyle.CheckBox)
            End Set
        End Property

        ' A check box column is read-only to the DataGridView: UltraGrid toggles the bound value itself.
        Public Property Style As ColumnStyle
            Get
                Return _style
            End Get
            Set(value As ColumnStyle)
                _style = value
                ' Setting Style back to Default leaves the check box column in place, whereas
                ' UltraGrid returns the column to its default editor.
                If _style = ColumnStyle.CheckBox And Not TypeOf _view.Columns(_index) Is DataGridViewCheckBoxColumn Then
                    Dim old = _view.Columns(_index)
                    _view.Columns.RemoveAt(_index)
                    _view.Columns.Insert(_index, New DataGridViewCheckBoxColumn With {.CellTemplate = New CheckBoxCell, .Name = Key, .HeaderText = Key, .DataPropertyName = Key, .Width = old.Width, .SortMode = DataGridViewColumnSortMode.NotSortable})
                End If
                CellActivation = _activation
            End Set
        End Property
    End Class

    ' A check box over a text column (the program's "Select" holds "True"/"False"): Mono paints the raw value, so it is
    ' handed over as a Boolean.
    Friend Class CheckBoxCell
        Inherits DataGridViewCheckBoxCell

        Protected Overrides Function GetValue(rowIndex As Integer) As Object
            Dim value = MyBase.GetValue(rowIndex)
            Return If(TypeOf value Is String, CObj(CBool(value)), value)
        End Function
    End Class

    Public Class UltraGridCell
        Private ReadOnly _row As DataRow
        Private ReadOnly _column As Object

        Friend Sub New(row As DataRow, column As Object)
            _row = row
            _column = column
        End Sub

        Public Property Value As Object
            Get
                Return _row(_column)
            End Get
            Set(value As Object)
                _row(_column) = value
            End Set
        End Property
    End Class

    Public Class CellsCollection
        Private ReadOnly _row As DataRow

        Friend Sub New(row As DataRow)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(column As Object) As UltraGridCell
            Get
                Return New UltraGridCell(_row, column)
            End Get
        End Property
    End Class

    Public Class UltraGridRow
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Cells As CellsCollection

        Friend Sub New(row As DataRow, index As Integer)
            Me.Index = index
            Cells = New CellsCollection(row)
        End Sub
    End Class

    ' The grid's rows are the bound table's default view, in the order the DataGridView shows them.
    Public Class RowsCollection
        Implements IEnumerable(Of UltraGridRow)

        Private ReadOnly _view As DataView

        Friend Sub New(view As DataView)
            _view = view
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return If(_view Is Nothing, 0, _view.Count)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As UltraGridRow
            Get
                Return New UltraGridRow(_view(index).Row, index)
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator(Of UltraGridRow) Implements IEnumerable(Of UltraGridRow).GetEnumerator
            For i = 0 To Count - 1
                Yield Item(i)
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class UltraGrid
        Inherits Control
        Implements ISupportInitialize

        Private WithEvents _view As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .MultiSelect = False}
        Private _dataSource As Object

        Public ReadOnly Property DisplayLayout As New UltraGridLayout

        Public Event InitializeLayout As EventHandler(Of InitializeLayoutEventArgs)
        Public Event ClickCell As EventHandler(Of ClickCellEventArgs)
        Public Event DoubleClickHeader As EventHandler(Of DoubleClickHeaderEventArgs)

        Public Sub New()
            Controls.Add(_view)
        End Sub

        ' Binding builds one band with a column per table column, raises InitializeLayout, then shows the rows.
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                ' Only a DataTable binds; a DataSet, list or other source leaves no columns, bands
                ' or rows, though UltraGrid binds those too.
                _dataSource = value
                _view.DataSource = Nothing
                _view.Columns.Clear()
                DisplayLayout.Bands.Clear()
                Dim table = TryCast(value, DataTable)
                If table Is Nothing Then Return
                Dim band As New UltraGridBand
                For Each column As DataColumn In table.Columns
                    band.Columns.Add(New UltraGridColumn(_view, band.Columns.Count, column.ColumnName))
                Next
                DisplayLayout.Bands.Add(band)
                RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs(DisplayLayout))
                _view.DataSource = table
            End Set
        End Property

        Public ReadOnly Property Rows As RowsCollection
            Get
                Return New RowsCollection(TryCast(_dataSource, DataTable)?.DefaultView)
            End Get
        End Property

        Public ReadOnly Property ActiveRow As UltraGridRow
            Get
                If _view.CurrentRow Is Nothing Then Return Nothing
                Return Rows(_view.CurrentRow.Index)
            End Get
        End Property

        Private Sub View_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles _view.CellClick
            If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Return
            Dim column = DisplayLayout.Bands(0).Columns(e.ColumnIndex)
            If column.Style = ColumnStyle.CheckBox And column.CellActivation <> Activation.Disabled Then
                Dim cell = Rows(e.RowIndex).Cells(column.Key)
                cell.Value = Not (Not IsDBNull(cell.Value) AndAlso CBool(cell.Value))
            End If
            RaiseEvent ClickCell(Me, New ClickCellEventArgs)
        End Sub

        ' Mono's DataGridView raises no ColumnHeaderMouseDoubleClick, so the header is found by hit test.
        Private Sub View_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles _view.MouseDoubleClick
            If _view.HitTest(e.X, e.Y).Type = DataGridViewHitTestType.ColumnHeader Then
                RaiseEvent DoubleClickHeader(Me, New DoubleClickHeaderEventArgs)
            End If
        End Sub

        Private Sub View_KeyDown(sender As Object, e As KeyEventArgs) Handles _view.KeyDown
            OnKeyDown(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
