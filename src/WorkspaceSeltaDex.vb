' Describes a Simplebim workspace module made of a 3D canvas and two stacked palette panels in the
' left area. The layout and the module configuration are built lazily on first read and cached in
' fields, so every later read returns the same objects. Both panels use the same palette GUID and
' differ only in size share and in their configuration keys. The configuration carries a single
' HIDE_IN_RIBBON flag.
Imports System.Drawing
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.Settings
Imports Datacubist.Simplebim.Developer.Desktop.Workspace
Imports Datacubist.Simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDex
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Stays Nothing until Layout is first read. After that it holds the one built layout.
    ''' </summary>
    Private _layout As SimpleWorkspaceLayout
    Private _configuration As ModuleConfiguration

#Region "IWorkspaceModule"

    ''' <summary>
    ''' A new Guid object is created on each call, but it always has the same value, so the module's
    ''' identity is stable.
    ''' </summary>
    Public ReadOnly Property Guid As Guid Implements IWorkspaceModule.Guid
        Get
            Return New Guid("106A6891-160F-4BBE-BE49-FDAD083BE543")
        End Get
    End Property

    ''' <summary>
    ''' The name of the module
    ''' </summary>
    Public ReadOnly Property Name As String Implements IWorkspaceModule.Name
        Get
            Return "SeltaDex"
        End Get
    End Property

    ''' <summary>
    ''' The description for the module
    ''' </summary>
    Public ReadOnly Property Description As String Implements IWorkspaceModule.Description
        Get
            Return "This workspace is to be used with the SeltaDex® add-on"
        End Get
    End Property

    ''' <summary>
    ''' The image for the module
    ''' </summary>
    Public ReadOnly Property Image As Bitmap Implements IWorkspaceModule.Image
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' True if module is enabled
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean Implements IWorkspaceModule.Enabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Defines layout of the workspace
    ''' </summary>
    Public ReadOnly Property Layout As WorkspaceLayoutBase Implements IWorkspaceModule.Layout
        Get
            ' Without this guard, each read would create another layout object with its own
            ' freshly added panels.
            If _layout IsNot Nothing Then Return _layout

            _layout = New SimpleWorkspaceLayout(New Guid(Constants.Palette3D), "DATACUBIST3DPALETTE")

            'this makes the 3D view always in the same position, can be modified via predefined catalogue of cameras
            _layout.CanvasConfiguration.Add("USECUSTOMCONFIGURATIONS")
            ' Keys with a value use the two-argument Add. Bare flags such as
            ' USECUSTOMCONFIGURATIONS and SPECIALFIRSTBUCKET use the one-argument form.
            _layout.CanvasConfiguration.Add("BUCKETTYPE", "CONTAINER")
            _layout.CanvasConfiguration.Add("NUMBEROFVIEWPORTS", "1")
            _layout.CanvasConfiguration.Add("SPECIALFIRSTBUCKET")

            _layout.CanvasConfiguration.Add("RENDERERTYPE", Constants.Palette3DName)

            'this to enable bucket dragging inside the 3D canvas
            _layout.CanvasConfiguration.Add("ENABLELANDINGZONE")

            _layout.CanvasConfiguration.Add("SPEAK", "ON_HIDDEN")
            _layout.CanvasConfiguration.Add("PEELING", "OFF_HIDDEN")
            Dim palette As WorkspacePalettePanel

            ' The upper panel takes 65 and the lower panel 35, which together total 100. The left
            ' area itself starts at a relative extent of 30.
            palette = New WorkspacePalettePanel(65, New Guid("157E3BAD-26EA-4feb-B3B5-DAD75E40E436"))
            _layout.AreaLeft.Panels.Add(palette)
            _layout.AreaLeft.InitialExtents.RelativeExtent = 30
            ' The same three NO_ flags are repeated for the lower panel, so changing one panel's
            ' behaviour means editing both blocks.
            palette.PaletteConfiguration.Add("NO_CLOSE")
            palette.PaletteConfiguration.Add("NO_DRAG")
            palette.PaletteConfiguration.Add("NO_MAXIMIZE")

            ' The upper panel has SPEAK ON_HIDDEN and LISTEN OFF_HIDDEN, while the lower panel is
            ' set the other way round with SPEAK ON and LISTEN ON_HIDDEN.
            palette.PaletteConfiguration.Add("SPEAK", "ON_HIDDEN")
            palette.PaletteConfiguration.Add("LISTEN", "OFF_HIDDEN")
            palette.PaletteConfiguration.Add("DESCRIPTION", "COLLAPSED")
            palette.PaletteConfiguration.Add("HIGHLIGHT_RELATED_VALUES", "ON")
            ' The upper panel opens on the SELTATOR:MAT table. The lower panel sets no table.
            palette.PaletteConfiguration.Add("SELECTED_TABLE", "SELTATOR:MAT")
            ' The upper panel hides both RESET and GROUP_BY. The lower panel hides only GROUP_BY.
            palette.PaletteConfiguration.Add("RESET", "HIDDEN")
            palette.PaletteConfiguration.Add("GROUP_BY", "HIDDEN")

            ' Reusing the palette variable does not remove the first panel, which is already held
            ' in AreaLeft.Panels.
            palette = New WorkspacePalettePanel(35, New Guid("157E3BAD-26EA-4feb-B3B5-DAD75E40E436"))
            _layout.AreaLeft.Panels.Add(palette)
            palette.PaletteConfiguration.Add("NO_CLOSE")
            palette.PaletteConfiguration.Add("NO_DRAG")
            palette.PaletteConfiguration.Add("NO_MAXIMIZE")

            palette.PaletteConfiguration.Add("SPEAK", "ON")
            palette.PaletteConfiguration.Add("LISTEN", "ON_HIDDEN")
            palette.PaletteConfiguration.Add("DESCRIPTION", "COLLAPSED")
            palette.PaletteConfiguration.Add("HIGHLIGHT_RELATED_VALUES", "ON")
            palette.PaletteConfiguration.Add("GROUP_BY", "HIDDEN")

            Return _layout
        End Get
    End Property

    ''' <summary>
    ''' Settings of module
    ''' </summary>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' Built once and cached, like the layout, so flags added later to the returned object
            ' persist.
            If Me._configuration IsNot Nothing Then
                Return Me._configuration
            End If

            Me._configuration = New ModuleConfiguration()
            Me._configuration.Add("HIDE_IN_RIBBON")

            Return Me._configuration
        End Get
    End Property

#End Region

End Class
