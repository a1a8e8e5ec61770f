' Describes a Simplebim workspace module that shows a 3D canvas and one results palette in the
' right area. The canvas setup matches the other SeltaDex workspace key for key. The palette,
' however, is configured through a StandaloneSettings tree instead of PaletteConfiguration keys.
' That tree holds panel switches, a caption, and a Results tab with feature options and a
' classification filter. The layout and the configuration are built lazily on first read and then
' cached. The configuration only hides the module in the ribbon.
Imports System.Drawing
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.Settings
Imports Datacubist.Simplebim.Developer.Desktop.Workspace
Imports Datacubist.Simplebim.Editor.Desktop.Common

Public Class WorkspaceSeltaDexResults
    Implements IWorkspaceModule
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' Stays Nothing until the first Layout read, then holds the single built layout.
    ''' </summary>
    Private _layout As SimpleWorkspaceLayout
    Private _configuration As ModuleConfiguration

#Region "IWorkspaceModule"

    Public ReadOnly Property Guid As Guid Implements IWorkspaceModule.Guid
        Get
            ' This GUID differs from the other SeltaDex workspace's GUID, so the two register as
            ' separate modules.
            Return New Guid("0C694993-B88E-479F-B302-2595875EE4FD")
        End Get
    End Property

    ''' <summary>
    ''' The name of the module
    ''' </summary>
    Public ReadOnly Property Name As String Implements IWorkspaceModule.Name
        Get
            Return "SeltaDex Results"
        End Get
    End Property

    ''' <summary>
    ''' The description for the module
    ''' </summary>
    Public ReadOnly Property Description As String Implements IWorkspaceModule.Description
        Get
            Return "This workspace is to be used with the SeltaDex® add-on for viewing the calculation results"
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
            ' This guard keeps one layout instance. Without it, every read would build a new panel
            ' and settings tree.
            If _layout IsNot Nothing Then Return _layout

            _layout = New SimpleWorkspaceLayout(New Guid(Constants.Palette3D), "DATACUBIST3DPALETTE")

            'this makes the 3D view always in the same position, can be modified via predefined catalogue of cameras
            _layout.CanvasConfiguration.Add("USECUSTOMCONFIGURATIONS")
            _layout.CanvasConfiguration.Add("BUCKETTYPE", "CONTAINER")
            _layout.CanvasConfiguration.Add("NUMBEROFVIEWPORTS", "1")
            _layout.CanvasConfiguration.Add("SPECIALFIRSTBUCKET")

            _layout.CanvasConfiguration.Add("RENDERERTYPE", Constants.Palette3DName)

            'this to enable bucket dragging inside the 3D canvas
            _layout.CanvasConfiguration.Add("ENABLELANDINGZONE")

            _layout.CanvasConfiguration.Add("SPEAK", "ON_HIDDEN")
            _layout.CanvasConfiguration.Add("PEELING", "OFF_HIDDEN")
            Dim palette As WorkspacePalettePanel

            ' The single panel takes the full share of 100 with a palette GUID different from the
            ' left-area palette, and the right area starts at half the relative extent.
            palette = New WorkspacePalettePanel(100, New Guid("FE1ECD82-AD93-435c-B5BD-49AC2B3C0DBF"))
            _layout.AreaRight.Panels.Add(palette)
            _layout.AreaRight.InitialExtents.RelativeExtent = 50

            'normally, this is set from settings file, but for the embedded mode, changes with a single element in selection set do not fire update events
            Dim st As New StandaloneSettings("Settings")
            ' The settings object is attached first and then filled. Every value below is written
            ' into st after this assignment.
            palette.PaletteSettings = st
            ' All eight panel chrome switches, from AllowClose to ShowQuickAccessTools, are set to
            ' False.
            st.SetOrAddValue("AllowClose", False)
            st.SetOrAddValue("AllowMaximize", False)
            st.SetOrAddValue("AllowDrag", False)
            st.SetOrAddValue("ShowTabs", False)
            st.SetOrAddValue("ShowFooter", False)
            st.SetOrAddValue("ShowRibbon", False)
            st.SetOrAddValue("ShowContextMenu", False)
            st.SetOrAddValue("ShowQuickAccessTools", False)

            st.SetOrAddValue("Caption", "SeltaDex Results")

            ' The node path is PaletteTabs, then Results. Both the Features/Configuration node and
            ' the Data node hang off this tab node.
            Dim tab As SettingsNode = st.GetOrAddNode("PaletteTabs").GetOrAddNode("Results")
            Dim feature As SettingsNode = tab.GetOrAddNode("Features").GetOrAddNode("Configuration")
            feature.SetOrAddValue("COLUMN_ORDER", "ORIGINAL")

            ' A pipe-separated list naming four columns, three bracketed and one plain, to hide in
            ' the results tab.
            feature.SetOrAddValue("COLUMN_FILTER_HIDE", "[GroupName]|[GroupCategory]|[GroupObjectCount]|CO2 intensity")
            feature.SetOrAddValue("EMPTY_COLUMNS", "OFF")
            feature.SetOrAddValue("FILTER_ROW", "VISIBLE")
            feature.SetOrAddValue("COLORIZE", "OFF_HIDDEN")
            feature.SetOrAddValue("AUTOSIZE_COLUMNS_ON_LOAD", "ON")
            feature.SetOrAddValue("SPEAK", "ON_HIDDEN")
            ' Under Data/ObjectGroupCategory, the Classification value names the
            ' SELTATOR:CLASSIFICATION:RESULTS classification for this tab.
            Dim data As SettingsNode = tab.GetOrAddNode("Data")
            Dim filterGroup As SettingsNode = data.GetOrAddNode("ObjectGroupCategory")
            filterGroup.SetOrAddValue("Classification", "SELTATOR:CLASSIFICATION:RESULTS")

            Return _layout
        End Get
    End Property

    ''' <summary>
    ''' Settings of module
    ''' </summary>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' Built once and cached, so every read returns the same configuration with its
            ' HIDE_IN_RIBBON flag.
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
