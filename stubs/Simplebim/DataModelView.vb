' Stand-in for the host's API (Datacubist.Simplebim.Developer.Core.DataCube.DataModelView): a view over the
' model in which every table, column and row is in scope and filtered in; pick solving. Only what the add-on calls.
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification

Namespace Datacubist.Simplebim.Developer.Core.DataCube.DataModelView

    Public Class ModelView
        Public ReadOnly Property Model As Model
        Public ReadOnly Property InScopeTables As TableViewCollection
        Public ReadOnly Property TableClassifications As New TableClassificationCollection

        Public Sub New(model As Model)
            Me.Model = model
            InScopeTables = New TableViewCollection(Me)
        End Sub

        Public ReadOnly Property Cube As Cube
            Get
                Return Model.Cube
            End Get
        End Property

        Public ReadOnly Property FilteredInTables As TableViewCollection
            Get
                Return InScopeTables
            End Get
        End Property

        Public Function TryGetFilteredInRow(reference As ReferenceValue, ByRef rowView As RowView) As Boolean
            Dim row As Row = Nothing
            If Not reference.TryGetRow(Model, row) Then Return False
            rowView = InScopeTables(row.Table).GetRowView(row)
            Return True
        End Function

        ''' <summary>Views follow the model as it changes, so a reload has nothing to rebuild.</summary>
        Public Sub ReloadModel(resetScope As Boolean, resetFilters As Boolean, keepSelection As Boolean)
        End Sub
    End Class

    Public Class TableClassificationCollection
        Public Sub Add(classification As ClassificationBase, table As TableView)
            table.ModelTable.Classifications.Add(classification)
        End Sub
    End Class

    Public Class TableViewCollection
        Implements IEnumerable(Of TableView)
        Private ReadOnly _modelView As ModelView
        Private ReadOnly _views As New Dictionary(Of Table, TableView)

        Friend Sub New(modelView As ModelView)
            _modelView = modelView
        End Sub

        Default Public ReadOnly Property Item(table As Table) As TableView
            Get
                If Not _views.ContainsKey(table) Then _views(table) = New TableView(_modelView, table)
                Return _views(table)
            End Get
        End Property

        ''' <summary>Nothing when the model has no such table, as for a table out of the view's scope.</summary>
        Default Public ReadOnly Property Item(key As String) As TableView
            Get
                Dim table = _modelView.Model.Tables(key)
                Return If(table Is Nothing, Nothing, Me(table))
            End Get
        End Property

        Public Function TryGetTable(table As Table, ByRef view As TableView) As Boolean
            view = Me(table)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TableView) Implements IEnumerable(Of TableView).GetEnumerator
            Return _modelView.Model.Tables.Select(Function(t) Me(t)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A view of one table. Subclasses choose how columns and rows are wrapped and which are shown.</summary>
    Public Class TableView
        Public ReadOnly Property ModelView As ModelView
        Public ReadOnly Property ModelTable As Table
        Private ReadOnly _columns As New Dictionary(Of ColumnBase, ColumnView)
        Private ReadOnly _rows As New Dictionary(Of Row, RowView)

        Public Sub New(modelView As ModelView, table As Table)
            Me.ModelView = modelView
            ModelTable = table
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return ModelTable.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return ModelTable.Name
            End Get
        End Property

        Protected Overridable Function GetNewColumn(modelColumn As ColumnBase) As ColumnView
            Return New ColumnView(Me, modelColumn)
        End Function

        Protected Overridable Function GetNewRow(modelRow As Row) As RowView
            Return New RowView(Me, modelRow)
        End Function

        Protected Overridable Function ColumnFilter(item As ColumnView) As Boolean
            Return True
        End Function

        Protected Overridable Function RowFilter(item As RowView) As Boolean
            Return True
        End Function

        Friend Function GetRowView(row As Row) As RowView
            If Not _rows.ContainsKey(row) Then _rows(row) = GetNewRow(row)
            Return _rows(row)
        End Function

        Public ReadOnly Property InScopeColumns As ColumnViewCollection
            Get
                Dim result As New ColumnViewCollection
                For Each column In ModelTable.Columns
                    If Not _columns.ContainsKey(column) Then _columns(column) = GetNewColumn(column)
                    If ColumnFilter(_columns(column)) Then result.Add(_columns(column))
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property FilteredInColumns As ColumnViewCollection
            Get
                Return InScopeColumns
            End Get
        End Property

        Public ReadOnly Property InScopeRows As RowViewCollection
            Get
                Return New RowViewCollection(ModelTable.Rows.Select(AddressOf GetRowView).Where(AddressOf RowFilter))
            End Get
        End Property

        Public ReadOnly Property FilteredInRows As RowViewCollection
            Get
                Return InScopeRows
            End Get
        End Property
    End Class

    Public Enum AggregationType
        None
    End Enum

    Public Class ColumnView
        Public ReadOnly Property Table As TableView
        Public ReadOnly Property ModelColumn As ColumnBase

        Public Sub New(table As TableView, modelColumn As ColumnBase)
            Me.Table = table
            Me.ModelColumn = modelColumn
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return ModelColumn.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return ModelColumn.Name
            End Get
        End Property

        Public ReadOnly Property ColumnType As ColumnType
            Get
                Return ModelColumn.ColumnType
            End Get
        End Property

        Public ReadOnly Property Identities As IdentityCollection
            Get
                Return ModelColumn.Identities
            End Get
        End Property

        ''' <summary>The model's own columns hold one value a row.</summary>
        Public ReadOnly Property AggregationType As AggregationType
            Get
                Return AggregationType.None
            End Get
        End Property
    End Class

    Public Class ColumnViewCollection
        Inherits List(Of ColumnView)

        ''' <summary>The column view of that key, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(key As String) As ColumnView
            Get
                Return Me.FirstOrDefault(Function(c) c.Key = key)
            End Get
        End Property
    End Class

    Public Class RowView
        Public ReadOnly Property Table As TableView
        Public ReadOnly Property ModelRow As Row

        Public Sub New(table As TableView, modelRow As Row)
            Me.Table = table
            Me.ModelRow = modelRow
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return ModelRow.Name
            End Get
        End Property
    End Class

    Public Class RowViewCollection
        Inherits List(Of RowView)

        Public Sub New()
        End Sub

        Public Sub New(row As RowView)
            Add(row)
        End Sub

        Public Sub New(rows As IEnumerable(Of RowView))
            MyBase.New(rows)
        End Sub

        ''' <summary>Adds the rows that are not in the collection yet.</summary>
        Public Sub Merge(rows As IEnumerable(Of RowView))
            AddRange(rows.Where(Function(r) Not Contains(r)).ToList())
        End Sub
    End Class

    ''' <summary>Everything is included here, so the engine has nothing to decide or record.</summary>
    Public Class IncludeExcludeEngine
        Public Shared Function CreateEngine(modelView As ModelView) As IncludeExcludeEngine
            Return New IncludeExcludeEngine
        End Function

        Public Sub Reload()
        End Sub

        Public Function IsRowViewIncluded(row As RowView) As Boolean
            Return True
        End Function

        Public Shared Sub ClassifyRowViewsAsIncluded(rows As IEnumerable(Of RowView))
        End Sub

        Public Shared Sub IncludeColumnView(column As ColumnView)
        End Sub
    End Class

    Public Enum PickDataStyle
        Grouped
        Compact
        UserAddedUserRemoved
    End Enum

    ''' <summary>Decides which rows a pick in the 3D view selects, and how the pick is described.</summary>
    Public MustInherit Class PickSolverBase
        Public ReadOnly Property Name As String
        Public ReadOnly Property Description As String

        Public Sub New(name As String, description As String)
            Me.Name = name
            Me.Description = description
        End Sub

        Public MustOverride Function IsRelevant(modelView As ModelView) As Boolean
        Public MustOverride ReadOnly Property IsSingleObject As Boolean
        Public MustOverride Function GetPickedRow(candidates As RowViewCollection) As RowView
        Public MustOverride Function GetPickedRows(candidates As RowViewCollection) As RowViewCollection
        Public MustOverride Function ExpandPickedRow(sampleRow As RowView) As RowViewCollection
        Public MustOverride Function GetPickData(sampleRow As RowView, pickedRows As RowViewCollection, style As PickDataStyle) As PickData
    End Class

    Public Class PickData
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Sections As New List(Of PickDataSectionSingle)

        Public Sub New(caption As String)
            Me.Caption = caption
        End Sub
    End Class

    Public Class PickDataSectionSingle
        Public ReadOnly Property Id As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Expanded As Boolean
        Public ReadOnly Property Items As New Dictionary(Of String, String)

        Public Sub New(id As String, caption As String, expanded As Boolean)
            Me.Id = id
            Me.Caption = caption
            Me.Expanded = expanded
        End Sub
    End Class

    ''' <summary>Standard sections of a pick description: who was picked, and the sums of their measures.</summary>
    Public NotInheritable Class PickHelper
        Public Shared Function GetIdentificationSection(row As RowView, expanded As Boolean) As PickDataSectionSingle
            Return GetIdentificationSection(New RowViewCollection(row), expanded)
        End Function

        Public Shared Function GetIdentificationSection(rows As RowViewCollection, expanded As Boolean) As PickDataSectionSingle
            Dim section As New PickDataSectionSingle("ID", "Identification", expanded)
            section.Items.Add("Table", rows.First.Table.Name)
            section.Items.Add("Rows", rows.Count.ToString)
            section.Items.Add("Names", String.Join(", ", rows.Select(Function(r) r.Name).Distinct()))
            Return section
        End Function

        Public Shared Function GetMeasureValuesSection(row As RowView, expanded As Boolean) As PickDataSectionSingle
            Return GetMeasureValuesSection(New RowViewCollection(row), expanded)
        End Function

        Public Shared Function GetMeasureValuesSection(rows As RowViewCollection, expanded As Boolean) As PickDataSectionSingle
            Dim section As New PickDataSectionSingle("MV", "Measure Values", expanded)
            For Each column In rows.First.Table.InScopeColumns.Where(Function(c) c.ColumnType = ColumnType.MeasureValue)
                Dim values = rows.Select(Function(r) r.ModelRow.Helper.GetMeasureValue(column.Key)).Where(Function(v) v IsNot Nothing).ToList()
                If values.Count > 0 Then
                    section.Items.Add(column.Name, Application.UnitUtility.MeasureValueString(values.Sum(Function(v) v.Value), DirectCast(column.ModelColumn, MeasureValueColumn).Unit))
                End If
            Next
            Return section
        End Function
    End Class

End Namespace
