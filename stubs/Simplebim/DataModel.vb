' Stand-in for the host's API (Datacubist.Simplebim.Developer.Core.DataCube.DataModel): a working in-memory
' model of tables, typed columns, rows, cells and references. Only what the add-on calls.
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.Simplebim.Developer.Core.DataCube.Query
Imports Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.Simplebim.Developer.Core.Units

Namespace Datacubist.Simplebim.Developer.Core.DataCube.DataModel

    Public Class Model
        Public ReadOnly Property Cube As Cube
        Public ReadOnly Property Tables As TableCollection
        Public ReadOnly Property Helper As ModelHelper
        Public ReadOnly Property Units As New ModelUnits
        Public ReadOnly Property ReferenceGeometry3D As New ReferenceGeometry3D
        Public ReadOnly Property ObjectGroups As New List(Of ObjectGroup)
        Public ReadOnly Property IsSuspendedEvents As Boolean
        Friend ReadOnly RowsById As New Dictionary(Of Long, Row)
        Friend NextRowId As Long

        Public Sub New(cube As Cube)
            Me.Cube = cube
            Tables = New TableCollection(Me)
            Helper = New ModelHelper(Me)
        End Sub

        Public Sub SuspendEvents(suspend As Boolean)
            _IsSuspendedEvents = suspend
        End Sub

        Public Sub ResumeEvents()
            _IsSuspendedEvents = False
        End Sub
    End Class

    Public Class ModelUnits
        Public Property LengthUnit As New LengthUnit(DimensionalUnitName.Milli)
    End Class

    Public Class ModelHelper
        Private ReadOnly _model As Model

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Public Function TryGetTableRow(reference As ReferenceValue, ByRef row As Row) As Boolean
            Return reference.TryGetRow(_model, row)
        End Function
    End Class

    ''' <summary>A named group of rows in a group category (classification), with values of its own.</summary>
    Public Class ObjectGroup
        Public ReadOnly Property Category As ClassificationBase
        Public ReadOnly Property Name As String
        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Values As New Dictionary(Of String, Object)

        Public Sub New(category As ClassificationBase, name As String, rows As RowCollection)
            Me.Category = category
            Me.Name = name
            Me.Rows = rows
        End Sub
    End Class

    Public Class TableCollection
        Implements IEnumerable(Of Table)
        Private ReadOnly _model As Model
        Private ReadOnly _tables As New List(Of Table)

        Friend Sub New(model As Model)
            _model = model
        End Sub

        Public Function Contains(key As String) As Boolean
            Return Me(key) IsNot Nothing
        End Function

        ''' <summary>The table of that key, or Nothing.</summary>
        Default Public ReadOnly Property Item(key As String) As Table
            Get
                Return _tables.FirstOrDefault(Function(t) t.Key = key)
            End Get
        End Property

        ''' <summary>Adds a table for the cube's identity of that key.</summary>
        Public Function Add(key As String) As Table
            Dim table As New Table(_model, _model.Cube.Identities.Add(key, key))
            _tables.Add(table)
            Return table
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Table) Implements IEnumerable(Of Table).GetEnumerator
            Return _tables.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Table
        Public ReadOnly Property Model As Model
        Public ReadOnly Property SourceIdentity As IdentityBase
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection
        Public ReadOnly Property Columns As ColumnCollection
        Public ReadOnly Property Rows As TableRows

        Friend Sub New(model As Model, identity As IdentityBase)
            Me.Model = model
            SourceIdentity = identity
            Identities.Add(identity)
            Columns = New ColumnCollection(Me)
            Rows = New TableRows(Me)
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return SourceIdentity.Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return SourceIdentity.Name
            End Get
        End Property

        Public Function TryGetColumn(key As String, ByRef column As ColumnBase) As Boolean
            column = Columns(key)
            Return column IsNot Nothing
        End Function

        Public Shared Operator =(a As Table, b As Table) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Table, b As Table) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class ColumnCollection
        Implements IEnumerable(Of ColumnBase)
        Private ReadOnly _table As Table
        Private ReadOnly _columns As New List(Of ColumnBase)

        Friend Sub New(table As Table)
            _table = table
        End Sub

        ''' <summary>The column of that key, or Nothing.</summary>
        Default Public ReadOnly Property Item(key As String) As ColumnBase
            Get
                Return _columns.FirstOrDefault(Function(c) c.Key = key)
            End Get
        End Property

        ''' <summary>Adds a column for the identity; measure value columns get a unit (metres by default).</summary>
        Public Function Add(identity As IdentityBase, columnType As ColumnType, Optional unit As UnitBase = Nothing) As ColumnBase
            Dim column As ColumnBase
            If columnType = ColumnType.MeasureValue Then
                column = New MeasureValueColumn(_table, identity, If(unit, New LengthUnit(DimensionalUnitName.Default)))
            Else
                column = New ColumnBase(_table, identity, columnType)
            End If
            _columns.Add(column)
            Return column
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ColumnBase) Implements IEnumerable(Of ColumnBase).GetEnumerator
            Return _columns.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ColumnBase
        Public ReadOnly Property Table As Table
        Public ReadOnly Property ColumnType As ColumnType
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection

        Friend Sub New(table As Table, identity As IdentityBase, columnType As ColumnType)
            Me.Table = table
            Me.ColumnType = columnType
            Identities.Add(identity)
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return Identities(0).Key
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Identities(0).Name
            End Get
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return Table.Model
            End Get
        End Property
    End Class

    ''' <summary>The rows of one table. Clearing a table removes its rows from the model.</summary>
    Public Class TableRows
        Implements IEnumerable(Of Row)
        Private ReadOnly _table As Table
        Private ReadOnly _rows As New List(Of Row)

        Friend Sub New(table As Table)
            _table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public Function Add() As Row
            _table.Model.NextRowId += 1
            Dim row As New Row(_table, _table.Model.NextRowId)
            _rows.Add(row)
            _table.Model.RowsById.Add(row.Id, row)
            Return row
        End Function

        Public Sub Clear()
            For Each row In _rows
                _table.Model.RowsById.Remove(row.Id)
            Next
            _rows.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return _rows.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Row
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Id As Long
        Public ReadOnly Property Cells As CellCollection
        Public ReadOnly Property Helper As RowHelper
        Public ReadOnly Property ReferenceGeometry3D As New RowReferenceGeometry3D

        Friend Sub New(table As Table, id As Long)
            Me.Table = table
            Me.Id = id
            Cells = New CellCollection(Me)
            Helper = New RowHelper(Me)
        End Sub

        Public ReadOnly Property Model As Model
            Get
                Return Table.Model
            End Get
        End Property

        Public ReadOnly Property Reference As ReferenceValue
            Get
                Return New ReferenceValue(Id)
            End Get
        End Property

        Public ReadOnly Property HasReferenceGeometry As Boolean
            Get
                Return ReferenceGeometry3D.ActorKeys.Count > 0
            End Get
        End Property

        ''' <summary>The value of the table's first text column, else the table name.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim column = Table.Columns.FirstOrDefault(Function(c) c.ColumnType = ColumnType.Text)
                Dim value As String = Nothing
                If column IsNot Nothing AndAlso Helper.TryGetString(column, value) Then Return value
                Return Table.Name
            End Get
        End Property

        ''' <summary>References to the rows of the model whose reference cells point at this row.</summary>
        Public ReadOnly Property ReferencedBy As ReferenceValueList
            Get
                Dim result As New ReferenceValueList
                For Each other In Model.RowsById.Values
                    If other.Cells.Values.Values.Any(Function(v) v.Refers(Id)) Then result.Add(other.Reference)
                Next
                Return result
            End Get
        End Property
    End Class

    Public Class Cell
        Public ReadOnly Property Column As ColumnBase
        Public ReadOnly Property Value As CellValue

        Friend Sub New(column As ColumnBase, value As CellValue)
            Me.Column = column
            Me.Value = value
        End Sub

        Public ReadOnly Property HasNonEmptyValue As Boolean
            Get
                Return Value IsNot Nothing AndAlso Not Value.IsEmpty
            End Get
        End Property
    End Class

    ''' <summary>The cells of a row by column key. Adding a value for a key replaces the earlier one.</summary>
    Public Class CellCollection
        Private ReadOnly _row As Row
        Friend ReadOnly Values As New Dictionary(Of String, CellValue)

        Friend Sub New(row As Row)
            _row = row
        End Sub

        ''' <summary>The cell of that column; its value is Nothing when the row has none.</summary>
        Default Public ReadOnly Property Item(key As String) As Cell
            Get
                Dim value As CellValue = Nothing
                Values.TryGetValue(key, value)
                Return New Cell(_row.Table.Columns(key), value)
            End Get
        End Property

        Default Public ReadOnly Property Item(column As ColumnBase) As Cell
            Get
                Return Me(column.Key)
            End Get
        End Property

        ''' <summary>Stores a cell value, or a plain value converted to the column's type.</summary>
        Public Sub Add(key As String, value As Object)
            Dim column = _row.Table.Columns(key)
            If TypeOf value Is CellValue Then
                Values(key) = DirectCast(value, CellValue)
                Return
            End If
            Select Case column.ColumnType
                Case ColumnType.Text : Values(key) = New StringValue(CStr(value))
                Case ColumnType.Boolean : Values(key) = New BooleanValue(CBool(value))
                Case ColumnType.MeasureValue : Values(key) = New MeasureValue(CDbl(value))
                Case ColumnType.Integer : Values(key) = New IntegerValue(CInt(value))
                Case Else : Values(key) = New DoubleValue(CDbl(value))
            End Select
        End Sub
    End Class

    ''' <summary>Typed getters of a row's values, by column key, column or identity.</summary>
    Public Class RowHelper
        Private ReadOnly _row As Row

        Friend Sub New(row As Row)
            _row = row
        End Sub

        Private Function TryGet(Of T As CellValue)(key As String, ByRef value As T) As Boolean
            Dim found = TryCast(_row.Cells(key).Value, T)
            If found Is Nothing OrElse found.IsEmpty Then Return False
            value = found
            Return True
        End Function

        Public Function TryGetString(key As String, ByRef value As String) As Boolean
            Dim text As StringValue = Nothing
            If Not TryGet(key, text) Then Return False
            value = text.Value
            Return True
        End Function

        Public Function TryGetString(column As ColumnBase, ByRef value As String) As Boolean
            Return TryGetString(column.Key, value)
        End Function

        Public Function GetString(key As String) As String
            Dim value As String = Nothing
            TryGetString(key, value)
            Return value
        End Function

        Public Function TryGetBooleanValue(column As ColumnBase, ByRef value As BooleanValue) As Boolean
            Return TryGet(column.Key, value)
        End Function

        Public Function GetBooleanValue(key As String) As BooleanValue
            Dim value As BooleanValue = Nothing
            TryGet(key, value)
            Return value
        End Function

        Public Function TryGetDoubleValue(column As ColumnBase, ByRef value As DoubleValue) As Boolean
            Return TryGet(column.Key, value)
        End Function

        Public Function TryGetMeasureValue(key As String, ByRef value As MeasureValue) As Boolean
            Return TryGet(key, value)
        End Function

        Public Function TryGetMeasureValue(column As ColumnBase, ByRef value As MeasureValue) As Boolean
            Return TryGet(column.Key, value)
        End Function

        Public Function GetMeasureValue(key As String) As MeasureValue
            Dim value As MeasureValue = Nothing
            TryGet(key, value)
            Return value
        End Function

        Public Function TryGetReferenceValueList(identity As IdentityBase, ByRef value As ReferenceValueList) As Boolean
            Return TryGet(identity.Key, value)
        End Function

        Public Function TryGetReferencedRows(identity As IdentityBase, ByRef rows As RowCollection) As Boolean
            Dim list As ReferenceValueList = Nothing
            If Not TryGet(identity.Key, list) Then Return False
            rows = New RowCollection
            rows.AddRange(list.Rows(_row.Model))
            Return rows.Count > 0
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns

    Public Enum ColumnType
        Text = 1
        Number = 2
        [Double] = 3
        [Integer] = 4
        [Boolean] = 5
        Reference = 7
        ReferenceList = 8
        MeasureValue = 9
    End Enum

    Public MustInherit Class MeasureValueColumnBase
        Inherits ColumnBase
        Public ReadOnly Property Unit As UnitBase

        Friend Sub New(table As Table, identity As IdentityBase, unit As UnitBase)
            MyBase.New(table, identity, ColumnType.MeasureValue)
            Me.Unit = unit
        End Sub

        Public ReadOnly Property UnitType As UnitType
            Get
                Return Unit.UnitType
            End Get
        End Property
    End Class

    Public Class MeasureValueColumn
        Inherits MeasureValueColumnBase

        Friend Sub New(table As Table, identity As IdentityBase, unit As UnitBase)
            MyBase.New(table, identity, unit)
        End Sub
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues

    ''' <summary>A cell's value. Values of one type and content are equal.</summary>
    Public MustInherit Class CellValue
        Public Overridable ReadOnly Property IsEmpty As Boolean
            Get
                Return False
            End Get
        End Property

        Protected MustOverride ReadOnly Property Content As Object

        Friend Overridable Function Refers(rowId As Long) As Boolean
            Return False
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return obj IsNot Nothing AndAlso obj.GetType() Is Me.GetType() AndAlso Object.Equals(Content, DirectCast(obj, CellValue).Content)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Content Is Nothing, 0, Content.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Return Convert.ToString(Content, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public MustInherit Class CellValue(Of T)
        Inherits CellValue
        Public ReadOnly Property Value As T

        Public Sub New(value As T)
            Me.Value = value
        End Sub

        Protected Overrides ReadOnly Property Content As Object
            Get
                Return Value
            End Get
        End Property
    End Class

    Public Class StringValue
        Inherits CellValue(Of String)
        Public Sub New(value As String)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return String.IsNullOrEmpty(Value)
            End Get
        End Property
    End Class

    Public Class DoubleValue
        Inherits CellValue(Of Double)
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class MeasureValue
        Inherits CellValue(Of Double)
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class

    Public Class IntegerValue
        Inherits CellValue(Of Integer)
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class BooleanValue
        Inherits CellValue(Of Boolean)
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>True, False or Nothing (unknown).</summary>
    Public Class LogicalValue
        Inherits CellValue(Of Nullable(Of Boolean))
        Public Sub New(value As Boolean?)
            MyBase.New(value)
        End Sub
    End Class

    ''' <summary>Points at a row of the model by its id.</summary>
    Public Class ReferenceValue
        Inherits CellValue(Of Long)
        Public Sub New(rowId As Long)
            MyBase.New(rowId)
        End Sub

        Public Function TryGetRow(model As Model, ByRef row As Row) As Boolean
            Return model.RowsById.TryGetValue(Value, row)
        End Function

        Friend Overrides Function Refers(rowId As Long) As Boolean
            Return Value = rowId
        End Function
    End Class

    Public Class ReferenceValueList
        Inherits CellValue
        Implements IEnumerable(Of ReferenceValue)
        Private ReadOnly _items As New List(Of ReferenceValue)

        Public Sub New(ParamArray items As ReferenceValue())
            _items.AddRange(items)
        End Sub

        Public Sub Add(item As ReferenceValue)
            _items.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Protected Overrides ReadOnly Property Content As Object
            Get
                Return String.Join(",", _items.Select(Function(i) i.Value))
            End Get
        End Property

        ''' <summary>The rows that the references resolve to in the model.</summary>
        Public Function Rows(model As Model) As IEnumerable(Of Row)
            Dim result As New List(Of Row)
            Dim row As Row = Nothing
            For Each item In _items
                If item.TryGetRow(model, row) Then result.Add(row)
            Next
            Return result
        End Function

        Friend Overrides Function Refers(rowId As Long) As Boolean
            Return _items.Any(Function(i) i.Value = rowId)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ReferenceValue) Implements IEnumerable(Of ReferenceValue).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Helpers

    Public NotInheritable Class ActorHelper
        ''' <summary>The row's actors in the model's reference geometry; False when none resolves.</summary>
        Public Shared Function TryGetActors(row As Row, model As Model, ByRef actors As List(Of Actor3D)) As Boolean
            Dim found As New List(Of Actor3D)
            Dim actor As Actor3D = Nothing
            For Each key In row.ReferenceGeometry3D.ActorKeys
                If model.ReferenceGeometry3D.Actors.TryGetActor(key, actor) Then found.Add(actor)
            Next
            If found.Count = 0 Then Return False
            actors = found
            Return True
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.Query

    Public Class RowCollection
        Inherits List(Of DataModel.Row)
    End Class

End Namespace
