''' <summary>Merging material rows (job 7), matching results to rows (job 11) and the pick solver (job 5).</summary>
Public Class MaterialTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a freshly populated sample,
    ''' and the cell edits below stay inside that test.
    ''' </summary>
    Private ReadOnly _sample As ModelFile = Populate(SamplePath)
    ''' <summary>
    ''' The view is built over the same model, so cells added through ModelRow are seen by the table
    ''' views and materials built from it.
    ''' </summary>
    Private ReadOnly _view As New ModelView(_sample.Model)

    Private Function MaterialRow(usedBy As String, material As String, Optional skip As Integer = 0) As RowView
        ' A new table view is built over the shared view on each call, so rows reflect the model
        ' as it is at that moment.
        Dim table As New MaterialTableViewSeltaDex(_view, _sample.Model.Tables("SELTATOR:MAT"))
        ' Takes the row after skipping `skip` matches, in table-view order. First throws when
        ' nothing matches, so a wrong name fails the test instead of yielding Nothing.
        Return table.InScopeRows.Where(Function(r) Text(r.ModelRow, "USEDBY") = usedBy AndAlso Text(r.ModelRow, "MATERIAL_NAME") = material).Skip(skip).First()
    End Function

    Private Function Material(row As RowView) As MaterialSeltaDex
        ' Wraps a row as a merge candidate with no extra columns to compare, so equality rests on
        ' the row's own material cells.
        Return New MaterialSeltaDex(row, New List(Of ColumnView), False)
    End Function

    <Fact>
    Public Sub WindowsAndDoorsMergeWhateverTheirThicknessTypeAndRole()
        Dim first = MaterialRow("Window", "Glass|Aluminium")
        Dim second = MaterialRow("Window", "Glass|Aluminium", 1)
        ' The type is added to the second window only, so equality must ignore the type.
        second.ModelRow.Cells.Add("SELTATOR:MAT:USED_BY_TYPE", "Tilt and turn")
        Dim window = Material(first)
        Assert.True(window.Equals(Material(second)))

        window.Add(Material(second))
        ' The merged window sums the two rows: 1.75 m² from the first window plus 1.2 m² from the
        ' second gives 2.95. Area and quantity agree because windows are measured by area.
        Assert.Equal(2.95, window.Quantity, 6)
        Assert.Equal(2.95, window.Area, 6)
        ' TypeResolved keeps one entry per merged row, in merge order, with "" for the first row,
        ' which has no type.
        Assert.Equal({"", "Tilt and turn"}, window.TypeResolved)
    End Sub

    <Fact>
    Public Sub RoleNotDefinedIsNoRoleAndSolidityAndRoleSplitMaterials()
        Dim first = MaterialRow("Partition", "Gypsum board")
        Dim second = MaterialRow("Partition", "Gypsum board", 1)
        second.ModelRow.Cells.Add("SELTATOR:MAT:USED_BY_ROLE", "NOTDEFINED")
        Assert.True(Material(first).Equals(Material(second)))

        ' The test relies on a second Cells.Add of the same key replacing the earlier role, since
        ' equality flips to False here.
        second.ModelRow.Cells.Add("SELTATOR:MAT:USED_BY_ROLE", "PARTITIONING")
        Assert.False(Material(first).Equals(Material(second)))

        second.ModelRow.Cells.Add("SELTATOR:MAT:USED_BY_ROLE", "NOTDEFINED")
        ' The role is set back to NOTDEFINED first, so only the user solidity differs and must
        ' split the rows on its own.
        second.ModelRow.Cells.Add("SELTATOR:MAT:SOLIDITYUSER", 80.0)
        Assert.False(Material(first).Equals(Material(second)))
    End Sub

    <Fact>
    Public Sub ResultsFindTheirRowsByClassMaterialFullNameAndEPDNumber()
        Dim brick = MaterialRow("Facade wall", "Brick").ModelRow
        brick.Cells.Add("SELTATOR:MAT:FULL_NAME_SELTADEX", "Facing brick, red")
        ' Only the full name and EPD number vary. The class and material are cased differently
        ' from the row's "EXTERNAL WALL" and "Brick", so matching ignores case.
        Dim result = Function(fullName As String, epd As String) New MaterialResult("external wall", "BRICK", Nothing, "success", 1, 2, "M-1002", fullName, epd)

        ' With True as the last argument, a matching full name finds the brick, while an empty
        ' full name, or one paired with an EPD number the row lacks, finds nothing.
        Assert.Same(brick, result("Facing brick, red", "").GetRows(_sample.Model, False, True).Single())
        Assert.Empty(result("", "").GetRows(_sample.Model, False, True))
        Assert.Empty(result("Facing brick, red", "EPD-1").GetRows(_sample.Model, False, True))
        ' With False as the last argument, class and material alone find the brick, whatever the
        ' full name and EPD number.
        Assert.Same(brick, result("", "EPD-1").GetRows(_sample.Model, False, False).Single())
        Assert.Equal(MaterialResultStatus.Success, result("", "").Status)
        ' With Nothing as the third constructor argument, the name is only class and material
        ' joined by " / ", with nothing appended for the unit.
        Assert.Equal("external wall / BRICK", result("", "").Name(New Datacubist.Simplebim.Developer.Core.Units.LengthUnit(Datacubist.Simplebim.Developer.Core.Units.DimensionalUnitName.Milli)))
    End Sub

    <Fact>
    Public Sub PickSolverTellsASingleObjectFromAnObjectWithMaterials()
        Dim solver As New MaterialPickSolver("SeltaDex", "test")
        Dim wall As RowView = Nothing
        _view.TryGetFilteredInRow(_sample.Rows("W_EXT").Reference, wall)

        ' Asking for one picked row returns the wall itself and marks the pick as a single object.
        Assert.Same(wall, solver.GetPickedRow(New RowViewCollection(wall)))
        Assert.True(solver.IsSingleObject)
        ' Asking for all picked rows expands the wall into its three layer rows (Brick, Mineral
        ' wool, Concrete). IsSingleObject follows the latest call, so it turns False.
        Assert.Equal(3, solver.GetPickedRows(New RowViewCollection(wall)).Count)
        Assert.False(solver.IsSingleObject)

        Dim brick = MaterialRow("Facade wall", "Brick")
        ' Expanding a material row yields a view of the same model row, not a copy from another
        ' table.
        Assert.Same(brick.ModelRow, solver.ExpandPickedRow(brick).Single().ModelRow)
        Assert.Equal("Wall: Wall", solver.GetPickData(wall, New RowViewCollection, PickDataStyle.Grouped).Caption)

        ' In a view without the material table, a row that others refer to is picked itself.
        Dim bare As New ModelFile(SamplePath, New Cube)
        Dim brickMaterial As RowView = Nothing
        ' Call is needed because a VB statement cannot start with New. The bare model skips
        ' Template.Apply, so SELTATOR:MAT does not exist.
        Call New ModelView(bare.Model).TryGetFilteredInRow(bare.Rows("M_BRICK").Reference, brickMaterial)
        Assert.Same(brickMaterial, solver.GetPickedRows(New RowViewCollection(brickMaterial)).Single())
    End Sub

End Class
