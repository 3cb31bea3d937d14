' Stand-in for Infragistics.Win.UltraWinGrid: the drop-down UltraCombo on a WinForms ComboBox
' (it binds a DataTable, lists the rows by their visible columns, sorts and filters them), its layout
' objects as plain properties, and the grid's cell, row and column objects over a DataRow that
' the handler reaches late-bound from the processor's grid events.
Imports System.Data
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic

Namespace Infragistics.Win.UltraWinGrid

    Public Enum CellClickAction
        EditAndSelectText
    End Enum

    Public Enum HeaderClickAction
        SortMulti
    End Enum

    Public Enum ScrollBounds
        ScrollToFill
    End Enum

    Public Enum ScrollStyle
        Immediate
    End Enum

    Public Enum ViewStyleBand
        OutlookGroupBy
    End Enum

    Public Enum UltraComboStyle
        DropDown
        DropDownList
    End Enum

    Public Enum PerformAutoSizeType
        VisibleRows
    End Enum

    Public Enum FilterComparisionOperator
        Equals
    End Enum

    Public Class GroupByBox
        Public Property Appearance As Appearance
        Public Property BandLabelAppearance As Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property PromptAppearance As Appearance
    End Class

    Public Class UltraGridOverride
        Public Property ActiveCellAppearance As Appearance
        Public Property ActiveRowAppearance As Appearance
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property CardAreaAppearance As Appearance
        Public Property CellAppearance As Appearance
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property GroupByRowAppearance As Appearance
        Public Property HeaderAppearance As Appearance
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property RowAppearance As Appearance
        Public Property RowSelectors As DefaultableBoolean
        Public Property TemplateAddRowAppearance As Appearance
    End Class

    Public Class UltraGridLayout
        Friend ReadOnly Band As UltraGridBand

        Friend Sub New(ByVal combo As UltraCombo)
            Band = New UltraGridBand(combo)
        End Sub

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

        ''' <summary>
        ''' The index is ignored in this stub, so every index gives the one band, unlike
        ''' Infragistics, which returns the band at that index.
        ''' </summary>
        Public ReadOnly Property Bands(ByVal index As Integer) As UltraGridBand
            Get
                Return Band
            End Get
        End Property
    End Class

    Public Class UltraGridColumn
        Public Property Key As String
        ''' <summary>
        ''' Width is stored but never read, since Rebuild lists each row as one joined string, while
        ''' Infragistics sizes the column by it.
        ''' </summary>
        Public Property Width As Integer
        Public Property Hidden As Boolean
    End Class

    Public Class ColumnsCollection
        Inherits List(Of UltraGridColumn)

        Default Public Overloads ReadOnly Property Item(ByVal key As String) As UltraGridColumn
            Get
                Return Find(Function(c) c.Key = key)
            End Get
        End Property
    End Class

    Public Class SortedColumnsCollection
        Private ReadOnly _combo As UltraCombo

        Friend Sub New(ByVal combo As UltraCombo)
            _combo = combo
        End Sub

        ''' <summary>
        ''' Each call replaces the sort with this one column in this stub, unlike Infragistics,
        ''' where the rows sort by every column added, in order.
        ''' </summary>
        Public Sub Add(ByVal key As String, ByVal descending As Boolean)
            _combo.Sort = key & If(descending, " DESC", "")
            _combo.Rebuild()
        End Sub
    End Class

    Public Class FilterConditionsCollection
        Private ReadOnly _combo As UltraCombo
        Private ReadOnly _key As String

        Friend Sub New(ByVal combo As UltraCombo, ByVal key As String)
            _combo = combo
            _key = key
        End Sub

        ''' <summary>
        ''' The comparison is ignored here, so every condition tests for equality on the value's
        ''' text, ANDed with the others in Rebuild, whereas Infragistics applies the operator given.
        ''' </summary>
        Public Sub Add(ByVal comparison As FilterComparisionOperator, ByVal value As Object)
            _combo.Filters.Add(String.Format("[{0}] = '{1}'", _key, Convert.ToString(value).Replace("'", "''")))
            _combo.Rebuild()
        End Sub
    End Class

    Public Class ColumnFilter
        Public ReadOnly Property FilterConditions As FilterConditionsCollection

        Friend Sub New(ByVal combo As UltraCombo, ByVal key As String)
            FilterConditions = New FilterConditionsCollection(combo, key)
        End Sub
    End Class

    Public Class ColumnFiltersCollection
        Private ReadOnly _combo As UltraCombo

        Friend Sub New(ByVal combo As UltraCombo)
            _combo = combo
        End Sub

        Public Sub ClearAllFilters()
            _combo.Filters.Clear()
            _combo.Rebuild()
        End Sub

        Default Public ReadOnly Property Item(ByVal key As String) As ColumnFilter
            Get
                Return New ColumnFilter(_combo, key)
            End Get
        End Property
    End Class

    Public Class UltraGridBand
        ''' <summary>
        ''' Stored but never read, and the stub's list draws no headers, unlike Infragistics, where
        ''' this shows or hides the column headers.
        ''' </summary>
        Public Property ColHeadersVisible As Boolean = True
        Public ReadOnly Property Columns As New ColumnsCollection
        Public ReadOnly Property SortedColumns As SortedColumnsCollection
        Public ReadOnly Property ColumnFilters As ColumnFiltersCollection

        Friend Sub New(ByVal combo As UltraCombo)
            SortedColumns = New SortedColumnsCollection(combo)
            ColumnFilters = New ColumnFiltersCollection(combo)
        End Sub

        ''' <summary>
        ''' The body is empty, so widths never change in this stub, unlike Infragistics, which sizes
        ''' the columns to the rows' content.
        ''' </summary>
        Public Sub PerformAutoResizeColumns(ByVal sameWidth As Boolean, ByVal type As PerformAutoSizeType)
        End Sub
    End Class

    Public Class RowsCollection
        Public ReadOnly Property ColumnFilters As ColumnFiltersCollection

        Friend Sub New(ByVal combo As UltraCombo)
            ColumnFilters = New ColumnFiltersCollection(combo)
        End Sub
    End Class

    Public Class InitializeLayoutEventArgs
        Inherits EventArgs
        Public ReadOnly Property Layout As UltraGridLayout

        Public Sub New(ByVal layout As UltraGridLayout)
            Me.Layout = layout
        End Sub
    End Class

    ''' <summary>
    ''' A drop-down of a table's rows. The list shows the rows that pass the filters, in the sorted
    ''' order, by the values of their visible columns (laid out anew as the list opens); Value is
    ''' the ValueMember column's (the first column when none is set). Value stays as it
    ''' was set or picked even when a filter hides its row, as the grid's combo keeps it.
    ''' </summary>
    Public Class UltraCombo
        Inherits ComboBox
        Implements ISupportInitialize

        Public Event ValueChanged As EventHandler
        Public Event InitializeLayout(ByVal sender As Object, ByVal e As InitializeLayoutEventArgs)

        Friend Sort As String = String.Empty
        Friend ReadOnly Filters As New List(Of String)
        Private _dataSource As DataTable
        Private _valueMember As String
        Private _value As Object
        Private _values As New List(Of Object)
        Private _rebuilding As Boolean

        Public ReadOnly Property DisplayLayout As UltraGridLayout
        Public ReadOnly Property Rows As RowsCollection

        Public Sub New()
            DisplayLayout = New UltraGridLayout(Me)
            Rows = New RowsCollection(Me)
            MyBase.DropDownStyle = ComboBoxStyle.DropDownList
        End Sub

        ''' <summary>
        ''' Stored only, since the base ComboBox stays a DropDownList and text can't be typed even
        ''' with DropDown, which Infragistics allows.
        ''' </summary>
        Public Shadows Property DropDownStyle As UltraComboStyle

        Public Shadows Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                ' Only a DataTable binds here, because the cast throws for any other value, while
                ' Infragistics also binds lists, views and data sets.
                _dataSource = CType(value, DataTable)
                DisplayLayout.Band.Columns.Clear()
                For Each column As DataColumn In _dataSource.Columns
                    DisplayLayout.Band.Columns.Add(New UltraGridColumn With {.Key = column.ColumnName})
                Next
                Rebuild()
                RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs(DisplayLayout))
            End Set
        End Property

        Public Shadows Property ValueMember As String
            Get
                Return If(_valueMember, If(_dataSource IsNot Nothing AndAlso _dataSource.Columns.Count > 0, _dataSource.Columns(0).ColumnName, Nothing))
            End Get
            Set(ByVal value As String)
                _valueMember = value
                Rebuild()
            End Set
        End Property

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(ByVal value As Object)
                _value = value
                Rebuild()
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return If(_value Is Nothing OrElse IsDBNull(_value), String.Empty, _value.ToString)
            End Get
            Set(ByVal value As String)
                Me.Value = value
            End Set
        End Property

        Friend Sub Rebuild()
            If _dataSource Is Nothing OrElse ValueMember Is Nothing Then Return
            _rebuilding = True
            Dim view As New DataView(_dataSource, String.Join(" AND ", Filters), Sort, DataViewRowState.CurrentRows)
            Items.Clear()
            _values.Clear()
            Dim shown As List(Of UltraGridColumn) = DisplayLayout.Band.Columns.FindAll(Function(c) Not c.Hidden)
            For Each row As DataRowView In view
                _values.Add(row(ValueMember))
                Items.Add(String.Join("  ", shown.ConvertAll(Function(c) row(c.Key).ToString)))
            Next
            SelectedIndex = _values.FindIndex(Function(v) Equals(v.ToString, Text))
            _rebuilding = False
        End Sub

        Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
            Rebuild()
            MyBase.OnDropDown(e)
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            If Not _rebuilding AndAlso SelectedIndex >= 0 Then Value = _values(SelectedIndex)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' A grid cell over one column of a section's row; setting Value writes the row.
    ''' </summary>
    Public Class UltraGridCell
        Public ReadOnly Property Column As UltraGridColumn
        Public ReadOnly Property Row As UltraGridRow

        Public Sub New(ByVal row As UltraGridRow, ByVal key As String)
            Me.Row = row
            Column = New UltraGridColumn With {.Key = key}
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(ByVal value As Object)
                Row.ListObject.Row(Column.Key) = If(value, DBNull.Value)
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Value.ToString
            End Get
        End Property
    End Class

    Public Class CellsCollection
        Private ReadOnly _row As UltraGridRow

        Friend Sub New(ByVal row As UltraGridRow)
            _row = row
        End Sub

        ''' <summary>
        ''' A key the row's section does not have throws, as the grid does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridCell
            Get
                If Not _row.ListObject.Row.Table.Columns.Contains(key) Then Throw New ArgumentException("Key not found: " & key, "key")
                Return New UltraGridCell(_row, key)
            End Get
        End Property
    End Class

    Public Class UltraGridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As CellsCollection

        Public Sub New(ByVal row As DataRow)
            For Each view As DataRowView In row.Table.DefaultView
                If view.Row Is row Then ListObject = view
            Next
            Cells = New CellsCollection(Me)
        End Sub
    End Class

    ''' <summary>
    ''' The argument of the grid's cell events.
    ''' </summary>
    Public Class CellEventArgs
        Inherits EventArgs
        Public ReadOnly Property Cell As UltraGridCell

        Public Sub New(ByVal cell As UltraGridCell)
            Me.Cell = cell
        End Sub
    End Class

End Namespace
