Imports Datacubist.Simplebim.Developer.Core.Settings
Imports Datacubist.Simplebim.Developer.Desktop.Players
Imports Datacubist.Simplebim.Developer.Desktop.Workspace
Imports Datacubist.Simplebim.Editor.Core.Common
Imports Datacubist.Simplebim.Editor.Desktop.Common
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' The host's part. Usage: SeltaDexExample MODELFILE [workspaces] [oneclick [pick ID...]]
''' or SeltaDexExample --credentials USERNAME PASSWORD
''' </summary>
Public Module Program

    ''' <summary>The add-on's node in the host's add-on settings.</summary>
    Public ReadOnly AddonGuid As New Guid("3A11B8A6-F440-4770-9D31-33795B8A69CD")

    ''' <summary>
    ''' Returns the exit code: 2 for the usage message, otherwise 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' "--credentials" is recognised only with exactly two further arguments; any other count
        ' makes it fall through and be read as the model file path.
        If args.Length = 3 AndAlso args(0) = "--credentials" Then
            ' As the host's options page keeps them.
            Dim node = Settings.GetOrAddAddonSettingsNode("SeltaDex®", AddonGuid)
            node.SetOrAddValue("Username", args(1))
            ' Only the password is given EncryptionType.CurrentUser; the username is stored
            ' without an encryption type.
            node.SetOrAddValue("Password", args(2), EncryptionType.CurrentUser)
            Console.WriteLine($"Credentials of {args(1)} kept in {Settings.FilePath}")
            Return 0
        ElseIf args.Length = 0 Then
            Console.WriteLine("usage: SeltaDexExample MODELFILE [workspaces] [oneclick [pick ID...]] | --credentials USERNAME PASSWORD")
            Return 2
        End If
        ' The model gets a fresh cube. Template.Apply then adds the template's identities and runs
        ' its steps before anything is printed, so columns added by those steps also show.
        Dim file As New ModelFile(args(0), New Cube)
        Dim view As New ModelView(file.Model)
        Template.Apply(view)
        PrintTable(view.Model.Tables("SELTATOR:MAT"))
        ' Flags are matched as whole arguments anywhere after the model file, so their order does
        ' not matter, except that the ids must follow "pick".
        If args.Contains("workspaces") Then PrintWorkspaces()
        If args.Contains("oneclick") Then
            ' Set before the tool runs, because ToolOneClick.Apply uses Broker.Player for the pick
            ' solver and the material window.
            Broker.Player = New SingleModelPlayer(view)
            ' The watcher's WinForms timer ticks on this thread, so modal dialogs raised by the
            ' tool's steps get closed while they pump messages; disposing the watcher stops the
            ' timer.
            Using New DialogWatcher()
                Call New ToolOneClick().Apply(view)
            End Using
            PrintGroups(view.Model)
            ' Takes every argument after "pick" up to the end, so "m.txt oneclick pick w1 w2"
            ' picks w1 and then w2; an id not in the file throws KeyNotFoundException.
            For Each id In args.SkipWhile(Function(a) a <> "pick").Skip(1)
                PrintPick(view, file.Rows(id))
            Next
        End If
        Return 0
    End Function

    Sub PrintGroups(model As Model)
        Console.WriteLine($"Result groups: {model.ObjectGroups.Count}")
        For Each group In model.ObjectGroups
            Console.WriteLine($"  {group.Name}: {group.Rows.Count} rows; {String.Join("; ", group.Values.Select(Function(v) $"{v.Key}={v.Value}"))}")
        Next
    End Sub

    ''' <summary>Picks the row in the player's 3D view, in each style, and prints what the material window shows.</summary>
    Sub PrintPick(view As ModelView, row As Row)
        Dim candidate As RowView = Nothing
        ' Finds the row's view in the model view through its reference; the Boolean result is not
        ' read.
        view.TryGetFilteredInRow(row.Reference, candidate)
        ' The same row is picked once for every PickDataStyle value.
        For Each style As PickDataStyle In [Enum].GetValues(GetType(PickDataStyle))
            Dim data = Broker.Player.Pick(New RowViewCollection(candidate), style)
            Console.WriteLine($"Pick {row.Name} ({style}): {data.Caption}")
            For Each section In data.Sections
                Console.WriteLine($"  {section.Caption}: {String.Join(", ", section.Items.Select(Function(i) $"{i.Key}={i.Value}"))}")
            Next
        Next
        ' The material window shown by ToolOneClick.Apply, if any; it is absent when the tool
        ' stopped at a failed step.
        Dim browser = System.Windows.Forms.Application.OpenForms.OfType(Of FormMaterialBrowser)().LastOrDefault()
        If browser IsNot Nothing Then Console.WriteLine($"  material window: {browser.Text} | {browser.Url}")
    End Sub

    Sub PrintTable(table As Table)
        Console.WriteLine($"{table.Name} ({table.Key}): {table.Rows.Count} rows")
        For Each row In table.Rows
            ' Only cells with a non-empty value are printed.
            Dim cells = table.Columns.Where(Function(c) row.Cells(c).HasNonEmptyValue)
            Console.WriteLine("  " & String.Join("; ", cells.Select(Function(c) $"{c.Name}={CellText(row.Cells(c))}")))
        Next
    End Sub

    Function CellText(cell As Cell) As String
        Dim target As Row = Nothing
        ' A reference prints as its target row's name when it resolves in the column's model; a
        ' measure is formatted in its column's unit; anything else uses ToString.
        If TypeOf cell.Value Is ReferenceValue AndAlso DirectCast(cell.Value, ReferenceValue).TryGetRow(cell.Column.Model, target) Then Return target.Name
        If TypeOf cell.Value Is MeasureValue Then Return Application.UnitUtility.MeasureValueString(DirectCast(cell.Value, MeasureValue).Value, DirectCast(cell.Column, MeasureValueColumn).Unit)
        Return cell.Value.ToString()
    End Function

    ''' <summary>Builds every workspace module of the add-on, as the host does, and prints its layout.</summary>
    Sub PrintWorkspaces()
        ' Each type in the add-on's assembly that is assignable to IWorkspaceModule is created
        ' with its parameterless constructor.
        For Each type In GetType(ToolAddMaterialTable).Assembly.GetTypes().Where(Function(t) GetType(IWorkspaceModule).IsAssignableFrom(t))
            Dim workspace = DirectCast(Activator.CreateInstance(type), IWorkspaceModule)
            ' Assumes a SimpleWorkspaceLayout and a module that implements
            ' IWithModuleConfiguration; any other kind throws InvalidCastException.
            Dim layout = DirectCast(workspace.Layout, SimpleWorkspaceLayout)
            Console.WriteLine($"Workspace {workspace.Name}: {workspace.Description}")
            Console.WriteLine($"  configuration: {ConfigurationText(DirectCast(workspace, IWithModuleConfiguration).Configuration)}")
            Console.WriteLine($"  canvas {layout.CanvasName} {{{layout.CanvasGuid}}}: {ConfigurationText(layout.CanvasConfiguration)}")
            ' Only the left and right areas are printed, and only when they hold at least one
            ' panel.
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
        ' A key with value Nothing is printed bare, so the output looks like "a, b=1".
        Return String.Join(", ", configuration.Select(Function(p) If(p.Value Is Nothing, p.Key, $"{p.Key}={p.Value}")))
    End Function

    Sub PrintSettings(node As SettingsNode, indent As String)
        Console.WriteLine($"{indent}{node.Name}: {String.Join(", ", node.Values.Select(Function(p) $"{p.Key}={p.Value}"))}")
        ' Recurses through child nodes, adding two spaces of indent at each level.
        For Each child In node.Nodes
            PrintSettings(child, indent & "  ")
        Next
    End Sub

End Module
