Imports Datacubist.Simplebim.Developer.Core.Units

Public Class ValueTests

    Private ReadOnly _table As Table

    Public Sub New()
        ' Number, length-in-mm and text columns are built on an empty cube, so each test starts
        ' without any template.
        _table = New Model(New Cube).Tables.Add("T")
        _table.Columns.Add(New Identification.IdentityBase("N", "Number"), ColumnType.Number)
        _table.Columns.Add(New Identification.IdentityBase("L", "Length"), ColumnType.MeasureValue, New LengthUnit(DimensionalUnitName.Milli))
        _table.Columns.Add(New Identification.IdentityBase("S", "Text"), ColumnType.Text)
    End Sub

    Private Function Cell(key As String, value As Object) As Value
        ' Each call adds a new row, so every cell is fresh and never overwrites another.
        Dim row = _table.Rows.Add()
        row.Cells.Add(key, value)
        Return New Value(row.Cells(key))
    End Function

    <Fact>
    Public Sub ReadsNumbersTextAndUnits()
        Dim length = Cell("L", 200.4)
        Assert.Equal(200.4, length.GetDoubleValue())
        ' The raw 200.4 is kept, but the UI string rounds to whole millimetres.
        Assert.Equal("200 mm", length.GetValueAsUIString())
        Assert.Equal(3.0, Cell("N", 3.0).GetDoubleValue())

        Dim text = Cell("S", "Concrete")
        ' Text has no number: Double.MinValue stands for "no value", and the string form is
        ' STR_NoValue.
        Assert.Equal(Double.MinValue, text.GetDoubleValue())
        Assert.Equal(Value.STR_NoValue, text.GetValueAsString())

        Dim empty As New Value(Nothing)
        Assert.True(empty.IsEmpty())
        Assert.Equal(Double.MinValue, empty.GetDoubleValue())
        ' A Value over Nothing is empty and answers with the same markers as text does.
        Assert.Equal(Value.STR_NoValue, empty.GetValueAsUIString())
    End Sub

    <Fact>
    Public Sub ComparesAndOrders()
        Assert.True(Cell("S", "Brick").Equals(Cell("S", "Brick")))
        Assert.Equal(Cell("S", "Brick").GetHashCode(), Cell("S", "Brick").GetHashCode())
        Assert.False(Cell("S", "Brick").Equals(Cell("S", "Steel")))
        Assert.False(New Value(Nothing).Equals(Cell("S", "Brick")))
        Assert.False(Cell("S", "Brick").Equals(New Value(Nothing)))
        ' Two empty values are equal, but empty never equals a filled value, whichever side it is
        ' on.
        Assert.True(New Value(Nothing).Equals(New Value(Nothing)))

        Dim values = {Cell("N", 5.0), New Value(Nothing), Cell("N", 2.0)}.OrderBy(Function(v) v).ToList()
        ' Empty sorts first, and numbers follow in ascending order.
        Assert.True(values(0).IsEmpty())
        Assert.Equal({2.0, 5.0}, values.Skip(1).Select(Function(v) v.GetDoubleValue()))
        ' Text columns are not ordered.
        Assert.Equal(0, Cell("S", "A").CompareTo(Cell("S", "B")))
    End Sub

End Class
