Imports Datacubist.Simplebim.Developer.Core.Settings
Imports Datacubist.Simplebim.Developer.Desktop.Workspace
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' The host's part. Usage: SeltaDexExample MODELFILE [workspaces]
''' </summary>
Public Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: SeltaDexExample MODELFILE [workspaces]")
            Return 2
        End If
        Dim view As New ModelView(New ModelFile(args(0), New Cube).Model)
        Template.Apply(view)
        PrintTable(view.Model.Tables("SELTATOR:MAT"))
        If args.Contains("workspaces") Then PrintWorkspaces()
        Return 0
    End Function

    Sub PrintTable(table As Table)
        Console.WriteLine($"{table.Name} ({table.Key}): {table.Rows.Count} rows")
        For Each row In table.Rows
            Dim cells = table.Columns.Where(Function(c) row.Cells(c).HasNonEmptyValue)
            Console.WriteLine("  " & String.Join("; ", cells.Select(Function(c) $"{c.Name}={CellText(row.Cells(c))}")))
        Next
    End Sub

    Function CellText(cell As Cell) As String
        Dim target As Row = Nothing
        If TypeOf cell.Value Is ReferenceValue AndAlso DirectCast(cell.Value, ReferenceValue).TryGetRow(cell.Column.Model, target) Then Return target.Name
        If TypeOf cell.Value Is MeasureValue Then Return Application.UnitUtility.MeasureValueString(DirectCast(cell.Value, MeasureValue).Value, DirectCast(cell.Column, MeasureValueColumn).Unit)
        Return cell.Value.ToString()
    End Function

    ''' <summary>Builds every workspace module of the add-on, as the host does, and prints its layout.</summary>
    Sub PrintWorkspaces()
        For Each type In GetType(ToolAddMaterialTable).Assembly.GetTypes().Where(Function(t) GetType(IWorkspaceModule).IsAssignableFrom(t))
            Dim workspace = DirectCast(Activator.CreateInstance(type), IWorkspaceModule)
            Dim layout = DirectCast(workspace.Layout, SimpleWorkspaceLayout)
            Console.WriteLine($"Workspace {workspace.Name}: {workspace.Description}")
            Console.WriteLine($"  configuration: {ConfigurationText(DirectCast(workspace, IWithModuleConfiguration).Configuration)}")
            Console.WriteLine($"  canvas {layout.CanvasName} {{{layout.CanvasGuid}}}: {ConfigurationText(layout.CanvasConfiguration)}")
            For Each area In {Tuple.Create("left", layout.AreaLeft), Tuple.Create("right", layout.AreaRight)}.Where(Function(a) a.Item2.Panels.Count > 0)
                Console.WriteLine($"  {area.Item1} area, {area.Item2.InitialExtents.RelativeExtent} %")
                For Each panel In area.Item2.Panels
                    Console.WriteLine($"    palette {{{panel.PaletteGuid}}}, {panel.RelativeExtent} %: {ConfigurationText(panel.PaletteConfiguration)}")
                    If panel.PaletteSettings IsNot Nothing Then PrintSettings(panel.PaletteSettings, "      ")
                Next
            Next
        Next
    End Sub

    Function ConfigurationText(configuration As ModuleConfiguration) As String
        Return String.Join(", ", configuration.Select(Function(p) If(p.Value Is Nothing, p.Key, $"{p.Key}={p.Value}")))
    End Function

    Sub PrintSettings(node As SettingsNode, indent As String)
        Console.WriteLine($"{indent}{node.Name}: {String.Join(", ", node.Values.Select(Function(p) $"{p.Key}={p.Value}"))}")
        For Each child In node.Nodes
            PrintSettings(child, indent & "  ")
        Next
    End Sub

End Module
