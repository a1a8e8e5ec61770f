' Stand-in for the host's API: settings, workspace layouts, the single-model player, and the editor's
' common services (Broker, Tools, add-on settings). Only what the add-on calls; no user interface of the host.
Imports System.IO
Imports System.Windows.Forms
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.Settings
Imports Datacubist.Simplebim.Developer.Desktop.Players

Namespace Datacubist.Simplebim.Developer.Core.Settings

    Public Enum EncryptionType
        None = 0
        Obfuscated = 1
        LocalMachine = 2
        CurrentUser = 3
    End Enum

    Public Class SettingValue(Of T)
        Public ReadOnly Property Value As T

        Public Sub New(value As T)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Named values and child nodes.</summary>
    Public Class SettingsNode
        Public ReadOnly Property Name As String
        Public ReadOnly Property Values As New Dictionary(Of String, Object)
        Public ReadOnly Property Nodes As New List(Of SettingsNode)
        Friend Changed As Action

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub SetOrAddValue(key As String, value As Object, Optional encryption As EncryptionType = EncryptionType.None)
            Values(key) = value
            Changed?.Invoke()
        End Sub

        Public Function GetStringValue(key As String, defaultValue As String) As SettingValue(Of String)
            Return New SettingValue(Of String)(If(Values.ContainsKey(key), CStr(Values(key)), defaultValue))
        End Function

        Public Function GetOrAddNode(name As String) As SettingsNode
            Dim node = Nodes.FirstOrDefault(Function(n) n.Name = name)
            If node Is Nothing Then
                node = New SettingsNode(name)
                Nodes.Add(node)
            End If
            Return node
        End Function
    End Class

    Public Class StandaloneSettings
        Inherits SettingsNode

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Desktop.Workspace

    Public Interface IWorkspaceModule
        Inherits IDescribable, IUsable
        ReadOnly Property Layout As WorkspaceLayoutBase
    End Interface

    Public MustInherit Class WorkspaceLayoutBase
        Public ReadOnly Property AreaLeft As New WorkspaceArea
        Public ReadOnly Property AreaRight As New WorkspaceArea
    End Class

    ''' <summary>A canvas palette in the middle with palette areas around it.</summary>
    Public Class SimpleWorkspaceLayout
        Inherits WorkspaceLayoutBase
        Public ReadOnly Property CanvasGuid As Guid
        Public ReadOnly Property CanvasName As String
        Public ReadOnly Property CanvasConfiguration As New ModuleConfiguration

        Public Sub New(canvasGuid As Guid, canvasName As String)
            Me.CanvasGuid = canvasGuid
            Me.CanvasName = canvasName
        End Sub
    End Class

    Public Class WorkspaceArea
        Public ReadOnly Property Panels As New List(Of WorkspacePalettePanel)
        Public ReadOnly Property InitialExtents As New WorkspaceExtents
    End Class

    Public Class WorkspaceExtents
        ''' <summary>Percent of the window.</summary>
        Public Property RelativeExtent As Integer
    End Class

    Public Class WorkspacePalettePanel
        Public ReadOnly Property RelativeExtent As Integer
        Public ReadOnly Property PaletteGuid As Guid
        Public ReadOnly Property PaletteConfiguration As New ModuleConfiguration
        Public Property PaletteSettings As SettingsNode

        ''' <summary>relativeExtent: percent of the area.</summary>
        Public Sub New(relativeExtent As Integer, paletteGuid As Guid)
            Me.RelativeExtent = relativeExtent
            Me.PaletteGuid = paletteGuid
        End Sub
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Desktop.Players

    Public Class RowViewSelectionChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Selection As RowViewCollection

        Public Sub New(selection As RowViewCollection)
            Me.Selection = selection
        End Sub

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return Selection.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>Shows one model. A pick in its 3D view goes through the pick solver into the selection.</summary>
    Public Class SingleModelPlayer
        Public ReadOnly Property ModelView As ModelView
        Public Property PickSolver As PickSolverBase
        Public Property Selection As New RowViewCollection
        Public Event RowViewSelectionChanged(source As SingleModelPlayer, e As RowViewSelectionChangedEventArgs)

        Public Sub New(modelView As ModelView)
            Me.ModelView = modelView
        End Sub

        Public ReadOnly Property ActiveModel As Model
            Get
                Return ModelView.Model
            End Get
        End Property

        ''' <summary>Selects what the solver makes of the rows under the cursor and describes the pick.</summary>
        Public Function Pick(candidates As RowViewCollection, style As PickDataStyle) As PickData
            If PickSolver Is Nothing OrElse Not PickSolver.IsRelevant(ModelView) Then
                Selection = candidates
                RaiseEvent RowViewSelectionChanged(Me, New RowViewSelectionChangedEventArgs(Selection))
                Return New PickData(candidates.First.Name)
            End If
            Selection = PickSolver.GetPickedRows(candidates)
            RaiseEvent RowViewSelectionChanged(Me, New RowViewSelectionChangedEventArgs(Selection))
            Return PickSolver.GetPickData(candidates.First, Selection, style)
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Editor.Desktop.Common

    ''' <summary>What the host hands to its add-ons: its main window and its player.</summary>
    Public NotInheritable Class Broker
        Public Shared Property Frame As IWin32Window
        Public Shared Property Player As SingleModelPlayer
    End Class

    Public NotInheritable Class Constants
        Public Const Palette3D As String = "6F1A8C2E-3B4D-4E5F-9A0B-1C2D3E4F5A6B"
        Public Const Palette3DName As String = "DATACUBIST3DRENDERER"
    End Class

End Namespace

Namespace Datacubist.Simplebim.Editor.Core.Common

    Public NotInheritable Class Tools
        ''' <summary>Reads the key=value lines of one [section] of an ini file; False when the section is missing.</summary>
        Public Shared Function TryReadConfigurationFromIniFile(path As String, section As String, configuration As ModuleConfiguration) As Boolean
            Dim found = False, inSection = False
            For Each line In File.ReadAllLines(path).Select(Function(l) l.Trim())
                If line.StartsWith("[") Then
                    inSection = String.Equals(line.Trim("["c, "]"c), section, StringComparison.OrdinalIgnoreCase)
                    found = found OrElse inSection
                ElseIf inSection AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim at = line.IndexOf("="c)
                    configuration(line.Substring(0, at).Trim()) = line.Substring(at + 1).Trim()
                End If
            Next
            Return found
        End Function
    End Class

    ''' <summary>
    ''' The host's settings of its add-ons, one node an add-on, kept in a file (FilePath) between runs.
    ''' Values are stored as given: the stand-in applies no encryption.
    ''' </summary>
    Public NotInheritable Class Settings
        Public Shared Property FilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Simplebim", "AddonSettings.txt")

        Public Shared Function GetOrAddAddonSettingsNode(name As String, addon As Guid) As SettingsNode
            Dim node As SettingsNode = Nothing
            If Not TryGetAddonSettingsNode(addon, node) Then node = New SettingsNode(addon.ToString())
            node.Changed = Sub() Save(node)
            Return node
        End Function

        Public Shared Function TryGetAddonSettingsNode(addon As Guid, ByRef node As SettingsNode) As Boolean
            Dim lines = If(File.Exists(FilePath), File.ReadAllLines(FilePath), {}).Select(Function(l) l.Split(ControlChars.Tab)).Where(Function(p) p(0) = addon.ToString()).ToList()
            If lines.Count = 0 Then Return False
            node = New SettingsNode(addon.ToString())
            For Each parts In lines.Where(Function(p) p.Length = 3)
                node.Values(parts(1)) = parts(2)
            Next
            Return True
        End Function

        Private Shared Sub Save(node As SettingsNode)
            Dim others = If(File.Exists(FilePath), File.ReadAllLines(FilePath), {}).Where(Function(l) l.Split(ControlChars.Tab)(0) <> node.Name)
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            File.WriteAllLines(FilePath, others.Concat({node.Name}).Concat(node.Values.Select(Function(v) $"{node.Name}{ControlChars.Tab}{v.Key}{ControlChars.Tab}{v.Value}")))
        End Sub
    End Class

End Namespace

Namespace Datacubist.Simplebim.Editor.Desktop.Modules.Basic

    ''' <summary>An editable table view: subclasses wrap the model's columns and rows and filter them.</summary>
    Public MustInherit Class TableViewEditor
        Inherits TableView

        Public Sub New(modelView As ModelView, modelTable As Table)
            MyBase.New(modelView, modelTable)
        End Sub
    End Class

End Namespace
