Imports Datacubist.Simplebim.Developer.Desktop.Workspace
Imports Datacubist.Simplebim.Developer.Core.Settings

''' <summary>Jobs 2-4 as the example (the host's part) starts them.</summary>
Public Class TemplateTests

    <Fact>
    Public Sub TheTemplateWipesAndFillsTheMaterialTable()
        Dim file = Populate(SamplePath)
        ' The model is populated a second time on purpose: the 19 rows show that the table is
        ' emptied before it is refilled, not appended to.
        Template.Apply(New ModelView(file.Model))

        Dim rows = MaterialRows(file)
        Assert.Equal(19, rows.Count)
        Dim brick = rows.Single(Function(r) Text(r, "MATERIAL_NAME") = "Brick")
        Assert.Equal("Facade wall", Text(brick, "USEDBY"))
        Assert.Equal("EXTERNAL WALL", Text(brick, "BELONGS_TO_CLASS"))
        Assert.Equal("Volume", Text(brick, "QUANTITY_TYPE"))
        ' The calculated thickness prints in the model's length unit, here mm.
        Assert.Equal("100 mm", Text(brick, "THICKNESS_(CALC)"))
        Assert.Equal("True", Text(brick, "STRUCTURAL"))
    End Sub

    <Fact>
    Public Sub SeltaDexWorkspaceStacksTheMaterialTableOverTheObjectPalette()
        Dim workspace As New WorkspaceSeltaDex
        Dim layout = DirectCast(workspace.Layout, SimpleWorkspaceLayout)

        ' The left area takes 30% of the width, split 65/35 between the material table and the
        ' object palette.
        Assert.Equal(30, layout.AreaLeft.InitialExtents.RelativeExtent)
        Assert.Equal({65, 35}, layout.AreaLeft.Panels.Select(Function(p) p.RelativeExtent))
        Assert.Equal("SELTATOR:MAT", layout.AreaLeft.Panels(0).PaletteConfiguration("SELECTED_TABLE"))
        ' The second panel sets no table, so it shows the palette's default instead of
        ' SELTATOR:MAT.
        Assert.False(layout.AreaLeft.Panels(1).PaletteConfiguration.ContainsKey("SELECTED_TABLE"))
        Assert.Empty(layout.AreaRight.Panels)
        Assert.Contains("HIDE_IN_RIBBON", workspace.Configuration.Keys)
    End Sub

    <Fact>
    Public Sub ResultsWorkspaceShowsTheResultGroups()
        Dim workspace As New WorkspaceSeltaDexResults
        Dim layout = DirectCast(workspace.Layout, SimpleWorkspaceLayout)

        Dim palette = Assert.Single(layout.AreaRight.Panels)
        Dim tab = palette.PaletteSettings.GetOrAddNode("PaletteTabs").GetOrAddNode("Results")
        ' The Results tab lists only object groups classified as SELTATOR:CLASSIFICATION:RESULTS,
        ' which are the groups the one-click command writes.
        Assert.Equal("SELTATOR:CLASSIFICATION:RESULTS", tab.GetOrAddNode("Data").GetOrAddNode("ObjectGroupCategory").Values("Classification"))
        ' AllowClose is False, so the results palette cannot be closed.
        Assert.Equal(False, palette.PaletteSettings.Values("AllowClose"))
        Assert.Empty(layout.AreaLeft.Panels)
        Assert.Contains("HIDE_IN_RIBBON", workspace.Configuration.Keys)
    End Sub

End Class
