''' <summary>
''' Applies ToolAddMaterialTable to a model lacking SELTATOR:MAT. The tool must create the table
''' with a Reference column for the cube's USEDBY identity and the DC:RESOURCE classification, and
''' report both changes. A second tool instance on the same view then changes nothing and adds no
''' column.
''' </summary>
Public Class ToolAddMaterialTableTests

    <Fact>
    Public Sub AddsTheTableOnlyWhenMissing()
        Dim cube As New Cube
        cube.Identities.Add("SELTATOR:MAT:USEDBY", "Used By")
        Dim view As New ModelView(New Model(cube))
        Dim tool As New ToolAddMaterialTable

        tool.Apply(view)

        Dim table = view.Model.Tables("SELTATOR:MAT")
        Assert.Equal(ColumnType.Reference, table.Columns("SELTATOR:MAT:USEDBY").ColumnType)
        Assert.True(table.Classifications.Contains("DC:RESOURCE"))
        Assert.True(tool.ModelChanged AndAlso tool.ModelViewChanged)
        Assert.Contains("HIDE_IN_RIBBON", tool.Configuration.Keys)

        Dim again As New ToolAddMaterialTable
        again.Apply(view)
        Assert.False(again.ModelChanged OrElse again.ModelViewChanged)
        Assert.Single(table.Columns)
    End Sub

End Class
