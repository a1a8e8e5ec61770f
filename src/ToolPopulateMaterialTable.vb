' Rebuilds a material table in a Simplebim model from the IFC material associations of each
' included object. Apply clears the table and walks the filtered-in, included, non-container rows
' of every non-spatial table that has an associations column. For each object it resolves
' materials from the object first and from its type object second. The association kind picks
' which Add method runs, and all of them end in the six-argument AddMaterial, which writes one
' table row with the material name, class, role, quantities, thickness, structural flag, copied
' text attributes and an error summary. Apply fills the table, column and identity fields before
' any Add call and releases the model view and engine fields when it finishes, so the helpers only
' work while Apply is running.
Imports Datacubist.Simplebim.Developer
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.Application
Imports Datacubist.Simplebim.Developer.Core.DataCube
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.Simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry
Imports Datacubist.Simplebim.Developer.Core.DataCube.Utility
Imports Datacubist.Simplebim.Developer.Core.Units
Imports Datacubist.Simplebim.Editor.Core.Common
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.IO

Public Class ToolPopulateMaterialTable
    Implements Datacubist.Simplebim.Developer.Core.DataCube.Layers.ITemplateModule2
    Implements IWithModuleConfiguration

    ''' <summary>
    ''' The material table being rebuilt and its in-scope view. After the model reload at the end of
    ''' Apply, the view is looked up again by key.
    ''' </summary>
    Private _matTable As Table
    Private _matTableView As TableView

    ''' <summary>
    ''' Material-table columns, resolved by key in Apply and written through their Key by
    ''' AddMaterial and its helpers. The (CALC) columns are filled from columns that carry a DC
    ''' identity. The plain area, volume and thickness columns are filled from quantity columns
    ''' without one, or from IFC layer thicknesses.
    ''' </summary>
    Private _matColMaterialName As ColumnBase
    Private _matColUsedBy As ColumnBase
    Private _matColUsedByObjectClass As ColumnBase
    Private _matColUsedByType As ColumnBase
    Private _matColUsedByRole As ColumnBase
    Private _matColThickness As ColumnBase
    Private _matColThicknessCalc As ColumnBase
    Private _matColNetArea As ColumnBase
    Private _matColNetAreaCalc As ColumnBase
    Private _matColNetVolume As ColumnBase
    Private _matColNetVolumeCalc As ColumnBase
    Private _matColComposite As ColumnBase
    Private _matColQuantityType As ColumnBase
    Private _matColBrokenGeometry As ColumnBase
    Private _matColStructural As ColumnBase
    Private _matFullName As ColumnBase
    Private _matSolidity As ColumnBase

    ''' <summary>
    ''' Element tables whose rows take their single-material thickness from two profile bounding-box
    ''' dimensions instead of a general length column. The check is done with reference equality
    ''' against the describing row's table.
    ''' </summary>
    Private _beamTable As Table
    Private _columnTable As Table
    Private _memberTable As Table
    Private _buildingElementPartTable As Table

    ''' <summary>
    ''' Profile dimension columns for those tables. HandleSingleMaterial takes the smaller value of
    ''' each pair. Each column is checked for Nothing before it is read.
    ''' </summary>
    Private _beamWidth As ColumnBase
    Private _beamHeight As ColumnBase
    Private _memberWidth As ColumnBase
    Private _memberHeight As ColumnBase
    Private _columnWidth As ColumnBase
    Private _columnDepth As ColumnBase
    ''' <summary>
    ''' Area columns of building element parts. AddMaterial uses them as the calculated net area
    ''' when no quantity branch added an area, trying the slab top area before the largest-surface
    ''' area.
    ''' </summary>
    Private _buildingElementPartSlabArea As ColumnBase
    Private _buildingElementPartWallArea As ColumnBase


    ''' <summary>
    ''' Copied text-attribute columns, keyed by GetAdditionalColumnKey. The dictionary is created
    ''' fresh in each Apply and shared by every AddMaterial call of that run, so each key creates at
    ''' most one material-table column per run.
    ''' </summary>
    Private _additionalColumns As Dictionary(Of String, ColumnBase)

    ''' <summary>
    ''' Both classifications are attached to each generated attribute column when AddMaterial
    ''' creates it.
    ''' </summary>
    Private _addedFromTemplateClassification As ClassificationBase
    Private _additionalClassification As ClassificationBase

    ''' <summary>
    ''' Containment identities. IsContainerRow reads the first to skip container rows, and
    ''' GetContainerRow reads the second to find the row a component belongs to.
    ''' </summary>
    Private _containsIdentity As IdentityBase
    Private _containedByIdentity As IdentityBase


    ''' <summary>
    ''' Inheritance-hierarchy key that AddMaterial tests on the instance's table to decide whether
    ''' descriptive data comes from the containing row.
    ''' </summary>
    Private _buildingElementComponentClassificationKey As String

    ''' <summary>
    ''' Volume unit of the reference geometry. CheckVolume converts bounding-box volumes from this
    ''' unit to the default volume unit before comparing them with object volumes.
    ''' </summary>
    Private _refGeometryVolumeUnit As VolumeUnit

    ''' <summary>
    ''' Solidity threshold: the largest bounding-box-to-volume ratio for which CheckVolume still
    ''' writes a solidity.
    ''' </summary>
    Private _solidityThreshold As Double
    ''' <summary>
    ''' Thickness threshold: the allowed deviation, in percentage points, between total layer
    ''' thickness and geometric thickness in CheckThickness.
    ''' </summary>
    Private _thicknessCheckThreshold As Double
    ''' <summary>
    ''' When False, warnings collected under the IFC prefix in AddMaterial are dropped instead of
    ''' being written to the error column.
    ''' </summary>
    Private _showIFCWarnings As Boolean

    ''' <summary>
    ''' Records how a material reached AddMaterial. It picks the quantity branch and the composite
    ''' flag. notFound matches none of the quantity branches, so such rows get only the fallback
    ''' area and the structural flag.
    ''' </summary>
    Private Enum enumMaterialType
        singleMaterial
        materialLayer
        materialLayerSet
        materialList
        notFound
    End Enum

    Private Function TryLoadSeltaDexSolidityThresholdSettingsFromFile(ByRef setting As Double) As Boolean

        Dim seltaDexSettings As ModuleConfiguration = Nothing

        Dim settingValue As String

        settingValue = Nothing

        Try

            Dim myApplicationPath As String = My.Application.Info.DirectoryPath

            Dim seltaDexSettingsFile As New System.IO.FileInfo(myApplicationPath & "\SeltaDex.ini")

            seltaDexSettings = New ModuleConfiguration()
            ' The configuration object is filled by the read. Any exception, including a failed
            ' conversion below, is caught and turned into False.
            If Tools.TryReadConfigurationFromIniFile(seltaDexSettingsFile.FullName, "Calculation", seltaDexSettings) Then

                If seltaDexSettings.TryGetValue("solidity_threshold", settingValue) Then
                    setting = Convert.ToDouble(settingValue)
                    Return True
                End If

            End If

        Catch ex As System.Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same lookup as the solidity reader, for thickness_check_threshold. The value is a
    ''' percentage, as CheckThickness compares it with a percent deviation.
    ''' </summary>
    Private Function TryLoadSeltaDexThicknessThresholdSettingsFromFile(ByRef setting As Double) As Boolean

        Dim seltaDexSettings As ModuleConfiguration = Nothing

        Dim settingValue As String

        settingValue = Nothing

        Try

            Dim myApplicationPath As String = My.Application.Info.DirectoryPath

            Dim seltaDexSettingsFile As New System.IO.FileInfo(myApplicationPath & "\SeltaDex.ini")

            seltaDexSettings = New ModuleConfiguration()
            If Tools.TryReadConfigurationFromIniFile(seltaDexSettingsFile.FullName, "Calculation", seltaDexSettings) Then

                If seltaDexSettings.TryGetValue("thickness_check_threshold", settingValue) Then
                    setting = Convert.ToDouble(settingValue)
                    Return True
                End If

            End If

        Catch ex As System.Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads IFCWarnings. Any value present other than "off" (in any case) turns warnings on: "OFF"
    ''' gives False, while "yes" or an empty value gives True. A missing key returns False, and
    ''' Apply then keeps warnings off.
    ''' </summary>
    Private Function TryLoadSeltaDexIFCWarningsSettingsFromFile(ByRef setting As Boolean) As Boolean

        Dim seltaDexSettings As ModuleConfiguration = Nothing

        Dim settingValue As String

        settingValue = Nothing

        Try

            Dim myApplicationPath As String = My.Application.Info.DirectoryPath

            Dim seltaDexSettingsFile As New System.IO.FileInfo(myApplicationPath & "\SeltaDex.ini")

            seltaDexSettings = New ModuleConfiguration()
            If Tools.TryReadConfigurationFromIniFile(seltaDexSettingsFile.FullName, "Calculation", seltaDexSettings) Then

                If seltaDexSettings.TryGetValue("IFCWarnings", settingValue) Then
                    If settingValue.ToLower = "off" Then
                        setting = False
                    Else
                        setting = True
                    End If
                    Return True
                End If

            End If

        Catch ex As System.Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Created lazily by the Configuration property and kept for the life of the instance.
    ''' </summary>
    Private _configuration As ModuleConfiguration

#Region "ITemplateModule2 Implementation"

    ''' <summary>
    ''' A new Guid instance is built on each read, but always from the same literal, so the module's
    ''' identity stays constant.
    ''' </summary>
    Public ReadOnly Property [Guid] As Guid Implements ITemplateModule2.Guid
        Get
            Return New Guid("18B5022C-C6F2-447B-845A-CC3A4E0FBB9E")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ITemplateModule2.Name
        Get
            Return "Populate SeltaDex® Material Table"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements ITemplateModule2.Description
        Get
            Return "This tool first wipes the SeltaDex® material table empty and then populates it"
        End Get
    End Property

    ''' <summary>
    ''' No ribbon image is supplied.
    ''' </summary>
    Public ReadOnly Property Image As Bitmap Implements ITemplateModule2.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements ITemplateModule2.Enabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Together with the next two flags, tells the host that running the module may change the
    ''' model, the view and the reference geometry.
    ''' </summary>
    Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule2.ModelChanged
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule2.ReferenceGeometryChanged
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reports the module as not undoable. Apply clears and rewrites the material table directly.
    ''' </summary>
    Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Alternative names the module is also known by. A new read-only list is built on every read.
    ''' </summary>
    Public ReadOnly Property OldNames As ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
        Get
            Dim oldNamesList As New List(Of String)
            oldNamesList.Add("Populate SeltaDex Material Table")
            oldNamesList.Add("Populate 360optimi Material Table")
            Return oldNamesList.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Set at the start of Apply and set back to Nothing at its end. Every helper that filters by
    ''' view or resolves references reads it.
    ''' </summary>
    Private _modelView As ModelView

    ''' <summary>
    ''' Decides which row views count as included. It is created and reloaded in Apply before the
    ''' row loop reads it.
    ''' </summary>
    Private _includeExcludeEngine As IncludeExcludeEngine

    ''' <summary>
    ''' Order matters here. Handles and settings are loaded before the table is cleared, the table
    ''' is filled while events are suspended, and events are resumed before rows are classified and
    ''' the model is reloaded, so the reload sees the finished table.
    ''' </summary>
    Public Sub Apply(modelView As DataModelView.ModelView) Implements ITemplateModule2.Apply

        Dim wasEventsSuspended As Boolean
        ' Suspends events only when the caller has not already done so, and resumes them only in
        ' that case, so a suspension set by the caller stays in place.
        If modelView.Model.IsSuspendedEvents Then
            wasEventsSuspended = True
        Else
            wasEventsSuspended = False
            modelView.Model.SuspendEvents(True)
        End If

        Dim objectTable As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Table
        Dim objectRow As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Row
        Dim associationHasAssociationsColumn As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.ColumnBase = Nothing
        Dim associationIsDefinedByColumn As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.ColumnBase = Nothing
        Dim associationCellType As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Cell
        Dim associationCellRefValueList As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.ReferenceValueList
        Dim associationCellRefValue As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.ReferenceValue
        Dim objectTypeRow As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Row = Nothing
        Dim hasAssociation As Boolean

        _modelView = modelView

        ' Reload runs before the loop so IsRowViewIncluded reflects the current include and
        ' exclude settings.
        _includeExcludeEngine = IncludeExcludeEngine.CreateEngine(modelView)
        _includeExcludeEngine.Reload()

        _addedFromTemplateClassification = Core.Libraries.DC.Classifications.GetClassificationIdentity("DC:FROMTEMPLATE", modelView.Model)

        _additionalColumns = New Dictionary(Of String, ColumnBase)()
        ' The classification is added to the cube on each run. AddMaterial attaches it to every
        ' generated attribute column.
        _additionalClassification = _modelView.Cube.Classifications.Add("SELTATOR:CLASSIFICATION:ADDITIONAL", "Additional Data", "Additional data for the 360optimi Cloud", False)

        ' Every lookup below indexes by key and expects the table and columns to exist. The table
        ' view is taken now so its rows can be classified after the loop.
        _matTable = modelView.Model.Tables("SELTATOR:MAT")
        _matTableView = _modelView.InScopeTables(_matTable)

        _matColUsedBy = _matTable.Columns("SELTATOR:MAT:USEDBY")
        _matColMaterialName = _matTable.Columns("SELTATOR:MAT:MATERIAL_NAME")
        _matColUsedByObjectClass = _matTable.Columns("SELTATOR:MAT:BELONGS_TO_CLASS")
        _matColUsedByType = _matTable.Columns("SELTATOR:MAT:USED_BY_TYPE")
        _matColUsedByRole = _matTable.Columns("SELTATOR:MAT:USED_BY_ROLE")
        _matColComposite = _matTable.Columns("SELTATOR:MAT:COMPOSITE")
        _matColQuantityType = _matTable.Columns("SELTATOR:MAT:QUANTITY_TYPE")
        _matColBrokenGeometry = _matTable.Columns("SELTATOR:MAT:BROKEN_GEOMETRY")
        _matColStructural = _matTable.Columns("SELTATOR:MAT:STRUCTURAL")
        _matFullName = _matTable.Columns("SELTATOR:MAT:FULL_NAME_SELTADEX")
        _matSolidity = _matTable.Columns("SELTATOR:MAT:SOLIDITY")

        _matColThickness = _matTable.Columns("SELTATOR:MAT:THICKNESS")

        _matColNetArea = _matTable.Columns("SELTATOR:MAT:NET_AREA")
        _matColNetVolume = _matTable.Columns("SELTATOR:MAT:NET_VOLUME")
        _matColThicknessCalc = _matTable.Columns("SELTATOR:MAT:THICKNESS_(CALC)")
        _matColNetAreaCalc = _matTable.Columns("SELTATOR:MAT:NET_AREA_(CALC)")
        _matColNetVolumeCalc = _matTable.Columns("SELTATOR:MAT:NET_VOLUME_(CALC)")

        ' Both identities are fetched once per run, so the per-row containment checks do not
        ' repeat the lookup.
        _containsIdentity = Core.Libraries.DC.Identities.GetIdentity("DC:CONTAINS", _modelView.Model)
        _containedByIdentity = Core.Libraries.DC.Identities.GetIdentity("DC:CONTAINEDBY", _modelView.Model)

        _buildingElementComponentClassificationKey = Core.Libraries.IFC4.Classifications.GetInheritanceHierarchyKey("IfcBuildingElementComponent")


        ' These four element tables are fetched by key. HandleSingleMaterial and the fallback area
        ' compare the describing row's table against them by reference.
        _beamTable = _modelView.Model.Tables("IFC4:IfcBeam")
        _columnTable = _modelView.Model.Tables("IFC4:IfcColumn")
        _memberTable = _modelView.Model.Tables("IFC4:IfcMember")
        _buildingElementPartTable = _modelView.Model.Tables("IFC4:IfcBuildingElementPart")

        ' Member tables reuse the beam profile keys, while column tables use width and depth.
        _beamWidth = _beamTable.Columns("DC:QTO:BEAM.PROFILE-WIDTH-BB")
        _beamHeight = _beamTable.Columns("DC:QTO:BEAM.PROFILE-HEIGHT-BB")
        _memberWidth = _memberTable.Columns("DC:QTO:BEAM.PROFILE-WIDTH-BB")
        _memberHeight = _memberTable.Columns("DC:QTO:BEAM.PROFILE-HEIGHT-BB")
        _columnWidth = _columnTable.Columns("DC:QTO:COLUMN.PROFILE-WIDTH-BB")
        _columnDepth = _columnTable.Columns("DC:QTO:COLUMN.PROFILE-DEPTH-BB")

        _buildingElementPartSlabArea = _buildingElementPartTable.Columns("DC:QTO:SLAB.AREA-TOP-NET")
        _buildingElementPartWallArea = _buildingElementPartTable.Columns("DC:QTO:ALL.AREA-LARGEST-SURFACE-NET")

        ' The reference geometry is cast to its base type to read its volume unit.
        _refGeometryVolumeUnit = DirectCast(modelView.Model.ReferenceGeometry3D, Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry.ReferenceGeometryBase).VolumeUnit

        ' Defaults
        _solidityThreshold = 25

        ' Defaults are assigned before loading and again after a failed load, so a failure leaves
        ' 25 and 10 in place.
        _thicknessCheckThreshold = 10

        ' The load functions write through ByRef only on success.
        If Not TryLoadSeltaDexSolidityThresholdSettingsFromFile(_solidityThreshold) Then
            _solidityThreshold = 25
        End If

        If Not TryLoadSeltaDexThicknessThresholdSettingsFromFile(_thicknessCheckThreshold) Then
            _thicknessCheckThreshold = 10
        End If

        ' With no setting, IFC warnings stay off.
        If Not TryLoadSeltaDexIFCWarningsSettingsFromFile(_showIFCWarnings) Then
            _showIFCWarnings = False
        End If

        ' All rows are removed before the loop, so each run rebuilds the table from nothing.
        _matTable.Rows.Clear()

#Region "Handle Associations"

        ' Tables in the spatial hierarchy and tables without a HasAssociations column are skipped,
        ' so no material rows come from them.
        For Each modelViewTable In modelView.FilteredInTables

            objectTable = modelViewTable.ModelTable
            If Not IsSpatialHierarchyTable(objectTable) AndAlso objectTable.TryGetColumn("IFC:J:IfcObjectDefinition.HasAssociations", associationHasAssociationsColumn) Then

                For Each modelViewRow In modelViewTable.FilteredInRows

                    ' Container rows are skipped. Their contained components produce rows instead,
                    ' and AddMaterial describes those rows through the container.
                    If _includeExcludeEngine.IsRowViewIncluded(modelViewRow) AndAlso Not IsContainerRow(modelViewRow) Then

                        hasAssociation = False

                        objectRow = modelViewRow.ModelRow
                        ' Reset for each row so that a type object found for the previous row does
                        ' not carry over.
                        objectTypeRow = Nothing

                        ' Searches the IsDefinedBy references for the first one whose table is
                        ' classified as a type object. Any other resolved reference sets
                        ' objectTypeRow back to Nothing, so only a type object survives the loop.
                        If objectTable.TryGetColumn("IFC:J:IfcObject.IsDefinedBy", associationIsDefinedByColumn) Then
                            associationCellType = objectRow.Cells(associationIsDefinedByColumn.Key)

                            If associationCellType.HasNonEmptyValue Then
                                associationCellRefValueList = associationCellType.Value

                                For Each associationCellRefValue In associationCellRefValueList
                                    If _modelView.Model.Helper.TryGetTableRow(associationCellRefValue, objectTypeRow) Then

                                        ' The hierarchy key is computed again for every reference.
                                        If objectTypeRow.Table.Classifications.Contains(Core.Libraries.IFC4.Classifications.GetInheritanceHierarchyKey("IfcTypeObject")) Then
                                            ' Object type found.
                                            Exit For
                                        Else
                                            objectTypeRow = Nothing
                                        End If

                                    End If
                                Next

                            End If

                        End If

                        ' The instance's own associations come first. The type's associations are
                        ' read only when the instance has none that HandleAssociations handles.
                        ' The first call passes no type row, so rows built from instance
                        ' associations take their role from the instance alone.
                        If HandleAssociations(associationHasAssociationsColumn, Nothing, objectRow) Then

                            hasAssociation = True
                        ElseIf objectTypeRow IsNot Nothing Then

                            If HandleAssociations(associationHasAssociationsColumn, objectTypeRow, objectRow) Then
                                hasAssociation = True
                            End If
                        End If

                        ' Every included object gets at least one row. With no handled
                        ' association, the row shows [NO MATERIAL] and has no quantity type.
                        If Not hasAssociation Then
                            AddMaterial(String.Empty, Nothing, -1,
                                enumMaterialType.notFound, objectTypeRow, objectRow)
                        End If

                    End If

                Next

            End If

        Next

#End Region

        ' Resumed before classification and reload, so those steps run with events active.
        If (Not wasEventsSuspended) Then _modelView.Model.ResumeEvents()

        ' Marks the newly added material rows as included so they pass the include and exclude
        ' filter.
        IncludeExcludeEngine.ClassifyRowViewsAsIncluded(_matTableView.InScopeRows)

        ' After the reload the table view is fetched again by key instead of reusing the reference
        ' taken before, so later column lookups go through the reloaded view.
        _modelView.ReloadModel(False, False, True)

        _matTableView = _modelView.InScopeTables(_matTableView.Key)

        ' Add DataTransform columns of additional columns as in-scope
        For Each colMapping In _additionalColumns

            ' Brings every generated attribute column into scope. The lookup by key expects the
            ' reloaded view to contain each of them.
            IncludeExcludeEngine.IncludeColumnView(_matTableView.InScopeColumns(colMapping.Value.Key))

        Next

        Dim colIdentity As ClassificationBase = Core.Libraries.DC.Classifications.GetClassificationIdentity("DC:COLREADONLY", _modelView.Model)

        ' Add DC:COLREADONLY classification to all Columns
        For Each colView As ColumnView In _matTableView.InScopeColumns
            ' Every in-scope material column becomes read-only except these eight, which stay
            ' editable: name, class, additional name, full name, EPD number, user solidity,
            ' description and quantity type.
            If Not colView.Identities.Contains("SELTATOR:MAT:MATERIAL_NAME") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:BELONGS_TO_CLASS") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:ADD:NAME") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:FULL_NAME_SELTADEX") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:EPDNUMBER") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:SOLIDITYUSER") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:MATERIAL_DESCRIPTION") AndAlso
                Not colView.Identities.Contains("SELTATOR:MAT:QUANTITY_TYPE") Then
                colView.ModelColumn.Classifications.Add(colIdentity)
            End If
        Next

        ' Released so the instance holds no model references between runs. The helpers below
        ' expect Apply to set these fields again first.
        _includeExcludeEngine = Nothing
        _modelView = Nothing

    End Sub

#End Region

#Region "Helper Functions"

#Region "Load Settings"
    ''' <summary>
    ''' Created on first read with a HIDE_IN_RIBBON entry. The same object is returned afterwards.
    ''' </summary>
    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration
                _configuration.Add("HIDE_IN_RIBBON")
            End If
            Return _configuration
        End Get
    End Property

#End Region

#Region "Associations"

    ''' <summary>
    ''' Returns True as soon as one association reference resolves to a handled material kind and
    ''' the matching Add method has run, so only that first handled association is turned into rows.
    ''' With typeRow given, the associations are read from the type; otherwise from the instance.
    ''' </summary>
    Private Function HandleAssociations(hasAssociationsColumn As ColumnBase,
                                        typeRow As Row,
                                        instanceRow As Row) As Boolean

        Dim associationCellType As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Cell
        Dim associationCellRefValueList As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.ReferenceValueList
        Dim associationCellRefValue As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.ReferenceValue
        Dim associationRow As Row = Nothing

        If typeRow Is Nothing Then
            associationCellType = instanceRow.Cells(hasAssociationsColumn.Key)
        Else
            associationCellType = typeRow.Cells(hasAssociationsColumn.Key)
        End If

        If associationCellType.HasNonEmptyValue Then

            associationCellRefValueList = associationCellType.Value
            associationRow = Nothing

            ' References that do not resolve, or that resolve to an unhandled kind, are passed
            ' over and the next reference is tried.
            For Each associationCellRefValue In associationCellRefValueList
                If _modelView.Model.Helper.TryGetTableRow(associationCellRefValue, associationRow) Then
                    Select Case associationRow.Table.SourceIdentity.SourceKey
                        Case "IFC4:IfcMaterial"
                            ' The -1 total keeps the layer-set branch in AddMaterial from treating
                            ' this material as area-based.
                            AddMaterial(associationRow, Nothing, -1, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialList"
                            AddMaterialList(associationRow, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialLayer"
                            ' A single layer goes to the shared single-material quantity path, not
                            ' to the layer-set path.
                            AddMaterialLayer(associationRow, typeRow, instanceRow, -1, enumMaterialType.materialLayer)
                            Return True
                        Case "IFC4:IfcMaterialLayerSet"
                            AddMaterialLayerSet(associationRow, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialLayerSetUsage"
                            AddMaterialLayerSetUsage(associationRow, typeRow, instanceRow)
                            Return True
                        Case "IFC4:IfcMaterialConstituent"
                            ' NOT HANDLED
                        Case "IFC4:IfcMaterialConstituentSet"
                            ' NOT HANDLED
                        Case "IFC4:IfcMaterialProfile"
                            ' NOT HANDLED
                        Case "IFC4:IfcMaterialProfileSet"
                            ' NOT HANDLED
                    End Select

                End If

            Next

        End If

        ' False lets Apply fall back to the type object, or to a [NO MATERIAL] row.
        Return False

    End Function

    ''' <summary>
    ''' Returns an empty string when the material row has no readable name. AddMaterial turns an
    ''' empty name into [NO MATERIAL].
    ''' </summary>
    Private Function GetMaterialName(matRow As Row) As String

        Dim returnValue As String = String.Empty

        If matRow.Helper.TryGetString("IFC4:IfcMaterial.Name", returnValue) Then
            Return returnValue
        Else
            Return String.Empty
        End If

    End Function

#End Region

    ''' <summary>
    ''' Overload for a single material row. It resolves the name and tags the row as singleMaterial.
    ''' </summary>
    Private Sub AddMaterial(ifcMaterialRow As Row, layerThicknessInMM As MeasureValue, totalLayerThicknessInMM As Double, typeRow As Row, instanceRow As Row)

        AddMaterial(GetMaterialName(ifcMaterialRow), layerThicknessInMM, totalLayerThicknessInMM, enumMaterialType.singleMaterial, typeRow, instanceRow)

    End Sub

    ''' <summary>
    ''' Writes exactly one material-table row per call. totalLayerThicknessInMM only matters for
    ''' materialLayerSet: a total of 0 sends volumes through area times thickness, and other callers
    ''' pass -1. layerThicknessInMM is Nothing when the layer thickness could not be read.
    ''' </summary>
    Private Sub AddMaterial(material As String, layerThicknessInMM As MeasureValue, totalLayerThicknessInMM As Double, materialType As enumMaterialType, typeRow As Row, instanceRow As Row)

        Dim tempRow As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Row

        Dim quantity As MeasureValue = Nothing
        Dim modelViewRow As RowView = Nothing
        Dim modelViewColumn As ColumnView
        Dim modelViewCell As Cell
        Dim addColumn As ColumnBase = Nothing
        Dim addColumnKey As String
        Dim addIdentity As IdentityBase
        Dim thicknessIssuePercent As Integer = 0
        ' A zero measure written to the thickness columns when a layer has no thickness.
        Dim emptyValue As New MeasureValue(0)

        Dim containerRow As Row

        ' Building element components are described through the row that contains them, or through
        ' themselves when nothing contains them. Quantities are still read from the component itself.
        If instanceRow.Table.Classifications.Contains(_buildingElementComponentClassificationKey) Then
            containerRow = If(GetContainerRow(instanceRow), instanceRow)
        Else
            containerRow = instanceRow
        End If

        ' The row is added before any lookup, so a row exists even when every quantity lookup
        ' fails.
        tempRow = _matTable.Rows.Add
        ' UsedBy always points to the actual instance, even when class, type, role and structural
        ' flag come from the container.
        tempRow.Cells.Add(_matColUsedBy.Key, instanceRow.Reference)

        ' The role comes from the container, or the component itself, first and the type row
        ' second. The class name below depends on it.
        Dim objectRole As String = GetObjectRole(typeRow, containerRow)

        If String.IsNullOrEmpty(material) Then
            tempRow.Cells.Add(_matColMaterialName.Key, "[NO MATERIAL]")
        Else
            tempRow.Cells.Add(_matColMaterialName.Key, material.Trim)
        End If

        tempRow.Cells.Add(_matColUsedByType.Key, GetObjectType(containerRow))
        tempRow.Cells.Add(_matColUsedByRole.Key, objectRole)
        tempRow.Cells.Add(_matColUsedByObjectClass.Key, GetResolvedClassName(containerRow, objectRole))

        ' Only material lists count as composite. Each layer of a layer set gets its own row
        ' marked No.
        If materialType = enumMaterialType.materialList Then
            tempRow.Cells.Add(_matColComposite.Key, "Yes")
        Else
            tempRow.Cells.Add(_matColComposite.Key, "No")
        End If

        ' Error texts build up with a leading comma for each entry. The leading commas are trimmed
        ' just before writing.
        Dim areaAdded As Boolean = False
        Dim calculationErrors As String = String.Empty
        Dim otherErrors As String = String.Empty
        Dim ifcWarnings As String = String.Empty

        If materialType = enumMaterialType.materialLayerSet Then

            ' Layer-set rows are always volume-based. Their thickness comes from the layer, not
            ' from geometry.
            tempRow.Cells.Add(_matColQuantityType.Key, "Volume")

            If layerThicknessInMM IsNot Nothing Then

                tempRow.Cells.Add(_matColThickness.Key, layerThicknessInMM)
                tempRow.Cells.Add(_matColThicknessCalc.Key, layerThicknessInMM)

            Else
                tempRow.Cells.Add(_matColThickness.Key, emptyValue)
                tempRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
            End If

            ' A zero total means the set's layers have no usable summed thickness, so volume is
            ' taken as layer thickness times the object's area. Example: a 200 mm layer over 12 m²
            ' gives 0.2 × 12 = 2.4 m³.
            If totalLayerThicknessInMM = 0 Then

                areaAdded = True

                If layerThicknessInMM IsNot Nothing Then

                    If TryGetIfcAreaInM2(instanceRow, quantity) Then
                        tempRow.Cells.Add(_matColNetArea.Key, quantity)
                        tempRow.Cells.Add(_matColNetVolume.Key, New MeasureValue((layerThicknessInMM.Value / 1000) * quantity.Value))
                    End If

                    If TryGetDatacubistAreaInM2(instanceRow, tempRow, calculationErrors, quantity) Then
                        tempRow.Cells.Add(_matColNetAreaCalc.Key, quantity)
                        tempRow.Cells.Add(_matColNetVolumeCalc.Key, New MeasureValue((layerThicknessInMM.Value / 1000) * quantity.Value))
                    End If

                    ' A zero layer thickness still gives a zero volume. The warning appears only
                    ' when IFC warnings are on.
                    If layerThicknessInMM.Value = 0 Then
                        ifcWarnings = ifcWarnings + "," + "IFC: layer geometric thickness is zero"
                    End If

                Else

                    ' With no layer thickness, the area is still recorded but both volumes are set
                    ' to 0.
                    If TryGetIfcAreaInM2(instanceRow, quantity) Then
                        tempRow.Cells.Add(_matColNetArea.Key, quantity)
                        tempRow.Cells.Add(_matColNetVolume.Key, New MeasureValue(0))
                    End If

                    If TryGetDatacubistAreaInM2(instanceRow, tempRow, calculationErrors, quantity) Then
                        tempRow.Cells.Add(_matColNetAreaCalc.Key, quantity)
                        tempRow.Cells.Add(_matColNetVolumeCalc.Key, New MeasureValue(0))
                    End If

                    ifcWarnings = ifcWarnings + "," + "IFC: layer geometric thickness is zero"

                End If

            Else

                If layerThicknessInMM IsNot Nothing Then

                    If TryGetIfcVolumeInM3(instanceRow, quantity) Then
                        ' Each layer gets a share of the object volume in proportion to its
                        ' thickness. Example: an object of 6 m³ with layers of 100, 50 and 150 mm
                        ' (300 total) gives 2 m³ to the 100 mm layer.
                        tempRow.Cells.Add(_matColNetVolume.Key, New MeasureValue((layerThicknessInMM.Value / totalLayerThicknessInMM) * quantity.Value))
                    End If

                    ' The computed volume is split by the same thickness proportion. The call may
                    ' also write a solidity through CheckVolume.
                    If TryGetDatacubistVolumeInM3(instanceRow, tempRow, calculationErrors, quantity) Then
                        tempRow.Cells.Add(_matColNetVolumeCalc.Key, New MeasureValue((layerThicknessInMM.Value / totalLayerThicknessInMM) * quantity.Value))
                    End If

                    ' Compares the set's total thickness with the object's computed length and
                    ' adds a message when they differ by more than the threshold.
                    CheckThickness(instanceRow, tempRow, totalLayerThicknessInMM, otherErrors, thicknessIssuePercent)

                    If layerThicknessInMM.Value = 0 Then
                        ifcWarnings = ifcWarnings + "," + "IFC: layer geometric thickness is zero"
                    End If

                Else
                    ' With no layer thickness and a nonzero total, no quantity is written here.
                    ' areaAdded stays False, so the fallback area below applies.
                    ifcWarnings = ifcWarnings + "," + "IFC: layer geometric thickness is zero"
                End If

            End If

        ElseIf materialType = enumMaterialType.materialLayer Then
            ' Single layers, lists and single materials all take their quantities and thickness
            ' through HandleSingleMaterial, with the container row used for profile dimensions.
            HandleSingleMaterial(instanceRow, containerRow, tempRow, areaAdded, calculationErrors, otherErrors)
        ElseIf materialType = enumMaterialType.materialList Then
            HandleSingleMaterial(instanceRow, containerRow, tempRow, areaAdded, calculationErrors, otherErrors)
        ElseIf materialType = enumMaterialType.singleMaterial Then
            HandleSingleMaterial(instanceRow, containerRow, tempRow, areaAdded, calculationErrors, otherErrors)
        End If

        ' Reached by every row where no branch recorded an area: volume-based single materials,
        ' layer sets with a nonzero total, and notFound rows.
        If Not areaAdded Then

            ' Building element parts take their calculated area from their own area columns, slab
            ' top area first. Other rows use the first computed area column, which adds an error
            ' text when it is empty.
            If containerRow.Table Is _buildingElementPartTable Then

                ' Try to read the Real Net Area from the Building Element Part
                Dim area2 As MeasureValue = Nothing

                If _buildingElementPartSlabArea IsNot Nothing AndAlso containerRow.Helper.TryGetMeasureValue(_buildingElementPartSlabArea, area2) Then
                    tempRow.Cells.Add(_matColNetAreaCalc.Key, area2)
                ElseIf _buildingElementPartWallArea IsNot Nothing AndAlso containerRow.Helper.TryGetMeasureValue(_buildingElementPartWallArea, area2) Then
                    tempRow.Cells.Add(_matColNetAreaCalc.Key, area2)
                End If

            Else
                If TryGetDatacubistAreaInM2(instanceRow, tempRow, calculationErrors, quantity) Then
                    tempRow.Cells.Add(_matColNetAreaCalc.Key, quantity)
                End If
            End If

            ' The IFC area is written in both cases when the instance has one.
            If TryGetIfcAreaInM2(instanceRow, quantity) Then
                tempRow.Cells.Add(_matColNetArea.Key, quantity)
            End If

        End If

        Dim structuralColumn As ColumnBase = Nothing
        Dim structuralValue As BooleanValue = Nothing

        ' The structural flag is False when the describing row's table has no load-bearing column
        ' or the value cannot be read.
        If Not containerRow.Table.TryGetColumn("DC:COL:LOADBEARING", structuralColumn) Then
            tempRow.Cells.Add(_matColStructural.Key, False)
        Else
            If Not containerRow.Helper.TryGetBooleanValue(structuralColumn, structuralValue) Then
                tempRow.Cells.Add(_matColStructural.Key, False)
            Else
                tempRow.Cells.Add(_matColStructural.Key, structuralValue.Value)
            End If
        End If

        ' Copies attributes only when the instance itself is filtered in. Only filtered-in,
        ' non-aggregated text columns whose cell on the instance has a value are copied.
        If _modelView.TryGetFilteredInRow(instanceRow.Reference, modelViewRow) Then

            For Each modelViewColumn In modelViewRow.Table.FilteredInColumns

                If modelViewColumn.ColumnType = ColumnType.Text AndAlso
                    modelViewColumn.AggregationType = AggregationType.none Then

                    modelViewCell = instanceRow.Cells(modelViewColumn.ModelColumn)

                    If modelViewCell.HasNonEmptyValue Then

                        addColumnKey = GetAdditionalColumnKey(modelViewColumn)

                        ' The first occurrence of a key creates the identity, the text column and
                        ' both classifications. Later rows reuse the column from the dictionary.
                        If Not _additionalColumns.TryGetValue(addColumnKey, addColumn) Then
                            addIdentity = _modelView.Cube.Identities.Add(addColumnKey, modelViewColumn.Name)
                            addColumn = _matTable.Columns.Add(addIdentity, ColumnType.Text)
                            addColumn.Classifications.Add(_addedFromTemplateClassification)
                            addColumn.Classifications.Add(_additionalClassification)
                            _additionalColumns.Add(addColumnKey, addColumn)
                        End If

                        tempRow.Cells.Add(addColumn.Key, modelViewCell.Value)

                    End If

                End If

            Next

        End If

        ' CALCULATION ERROR CHECK

        If Not String.IsNullOrEmpty(otherErrors) Then
            ' Thickness and zero-thickness messages join the calculation errors here. IFC warnings
            ' join only when enabled.
            AddToCalculationErrorMessage(otherErrors, calculationErrors)
        End If

        If _showIFCWarnings AndAlso Not String.IsNullOrEmpty(ifcWarnings) Then
            AddToCalculationErrorMessage(ifcWarnings, calculationErrors)
        End If

        ' Only leading commas are trimmed. Example: ",Volume calculation error" is written as
        ' "Volume calculation error". A row with no collected text gets no error cell.
        If Not String.IsNullOrEmpty(calculationErrors) Then
            calculationErrors = calculationErrors.TrimStart(",".ToCharArray())
            tempRow.Cells.Add(_matColBrokenGeometry.Key, calculationErrors)
        End If

    End Sub

    ''' <summary>
    ''' Reads quantities from instanceRow and profile dimensions from instanceInfoRow, which is the
    ''' container row for components. areaAdded is set only for window, door and covering rows.
    ''' Error texts are appended to the two ByRef strings.
    ''' </summary>
    Private Sub HandleSingleMaterial(instanceRow As Row,
                                     instanceInfoRow As Row,
                                     matRow As Row,
                                     ByRef areaAdded As Boolean,
                                     ByRef calculationErrors As String,
                                     ByRef otherErrors As String)

        Dim quantity As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.MeasureValue = Nothing
        Dim emptyValue As New MeasureValue(0)

        ' Windows, doors and coverings are measured by area. Every other class is measured by
        ' volume.
        If IsAreaRow(instanceRow) Then
            ' Row is area row, let's add the area

            areaAdded = True

            matRow.Cells.Add(_matColQuantityType.Key, "Area")

            If (TryGetIfcAreaInM2(instanceRow, quantity)) Then
                matRow.Cells.Add(_matColNetArea.Key, quantity)
            End If

            If TryGetDatacubistAreaInM2(instanceRow, matRow, calculationErrors, quantity) Then
                matRow.Cells.Add(_matColNetAreaCalc.Key, quantity)
            End If

        Else
            ' Not an area row, let's add the volume

            matRow.Cells.Add(_matColQuantityType.Key, "Volume")

            If TryGetIfcVolumeInM3(instanceRow, quantity) Then
                matRow.Cells.Add(_matColNetVolume.Key, quantity)
            End If

            If TryGetDatacubistVolumeInM3(instanceRow, matRow, calculationErrors, quantity) Then
                matRow.Cells.Add(_matColNetVolumeCalc.Key, quantity)
            End If

        End If

        ' In addition get a thickness if there is a single material

        Dim datacubistThickness As MeasureValue = Nothing
        ' Holders for the two profile dimensions. Both must be read before a thickness is chosen.
        Dim thickness_temp1 As MeasureValue = Nothing
        Dim thickness_temp2 As MeasureValue = Nothing

        ' Beams, columns and members use the smaller of their two profile dimensions. Example: 200
        ' × 400 gives 200. When the two are equal, the second one is used. For beams and columns,
        ' a zero value writes 0 and records a zero-thickness message.
        If instanceInfoRow.Table Is _beamTable Then
            If _beamWidth IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_beamWidth, thickness_temp1) Then
                If _beamHeight IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_beamHeight, thickness_temp2) Then

                    If thickness_temp1.Value < thickness_temp2.Value Then
                        If Not IsZeroThickness(thickness_temp1.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp1)
                        Else
                            matRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
                        End If
                    Else
                        If Not IsZeroThickness(thickness_temp2.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp2)
                        Else
                            matRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
                        End If
                    End If

                End If
            End If

        ElseIf instanceInfoRow.Table Is _columnTable Then
            If _columnWidth IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_columnWidth, thickness_temp1) Then
                If _columnDepth IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_columnDepth, thickness_temp2) Then

                    If thickness_temp1.Value < thickness_temp2.Value Then
                        If Not IsZeroThickness(thickness_temp1.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp1)
                        Else
                            matRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
                        End If
                    Else
                        If Not IsZeroThickness(thickness_temp2.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp2)
                        Else
                            matRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
                        End If
                    End If

                End If
            End If

        ElseIf instanceInfoRow.Table Is _memberTable Then
            If _memberWidth IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_memberWidth, thickness_temp1) Then
                If _memberHeight IsNot Nothing AndAlso instanceInfoRow.Helper.TryGetMeasureValue(_memberHeight, thickness_temp2) Then

                    If thickness_temp1.Value < thickness_temp2.Value Then
                        If Not IsZeroThickness(thickness_temp1.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp1)
                        End If
                    Else
                        If Not IsZeroThickness(thickness_temp2.Value, otherErrors) Then
                            matRow.Cells.Add(_matColThicknessCalc.Key, thickness_temp2)
                        End If
                    End If

                End If
            End If
        Else

            ' Other tables use the first filtered-in computed length column, converted to
            ' millimetres.
            If TryGetDatacubistLengthMM(instanceRow, matRow, datacubistThickness) Then
                If Not IsZeroThickness(datacubistThickness.Value, otherErrors) Then
                    matRow.Cells.Add(_matColThicknessCalc.Key, datacubistThickness)
                Else
                    matRow.Cells.Add(_matColThicknessCalc.Key, emptyValue)
                End If
            End If
        End If

        ' The IFC thickness is written for every table, independent of the calculated thickness
        ' chosen above.
        If TryGetIfcLengthInMM(instanceRow, datacubistThickness) Then
            matRow.Cells.Add(_matColThickness.Key, datacubistThickness)
        End If

    End Sub

    ''' <summary>
    ''' Adds a message when the total layer thickness deviates from the computed length by more than
    ''' the threshold in percentage points. Example with threshold 10: 250 mm of layers against 300
    ''' mm gives 83.3%, a deviation of 16.7, so the text "83 %" is added. 280 mm gives 93.3% and
    ''' adds nothing.
    ''' </summary>
    Private Sub CheckThickness(instanceRow As Row, matRow As Row, totalLayerThicknessInMM As Double, ByRef otherErrors As String, ByRef thicknessIssuePercent As Integer)
        Dim datacubistThickness As MeasureValue = Nothing

        If TryGetDatacubistLengthMM(instanceRow, matRow, datacubistThickness) Then
            ' A zero computed length adds the zero-thickness message instead, and the division is
            ' skipped.
            If Not IsZeroThickness(datacubistThickness.Value, otherErrors) Then
                If Math.Abs((totalLayerThicknessInMM / datacubistThickness.Value) * 100 - 100) > _thicknessCheckThreshold Then
                    ' CInt rounds to the nearest whole number, with halves going to the even
                    ' number.
                    thicknessIssuePercent = CInt((totalLayerThicknessInMM / datacubistThickness.Value) * 100)
                    otherErrors = otherErrors + "," + String.Format("Total material layer thicknesses {0} % of geometric thickness", thicknessIssuePercent.ToString())
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only an exact zero counts. It appends the message to otherErrors as a side effect.
    ''' </summary>
    Private Function IsZeroThickness(value As Double, ByRef otherErrors As String) As Boolean
        If value = 0 Then
            otherErrors = otherErrors + "," + "Object modeled with zero thickness"
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Adds a comma before every new error, so the first one also starts with a comma. An empty
    ''' newError changes nothing.
    ''' </summary>
    Private Sub AddToCalculationErrorMessage(newError As String, ByRef message As String)
        If String.IsNullOrEmpty(newError) Then Exit Sub

        message &= "," & newError
    End Sub

    ''' <summary>
    ''' Produces one composite row whose name joins the list's material names with "|". Example:
    ''' concrete and steel give "Concrete|Steel". A "|" is added only once the text so far is not
    ''' empty.
    ''' </summary>
    Private Sub AddMaterialList(ifcMaterialListRow As Row, parentRow As Row, originalRow As Row)

        Dim returnValue As String = String.Empty
        Dim refListColumn As ColumnBase
        Dim refListCell As Cell = Nothing
        Dim refList As ReferenceValueList = Nothing

        refListColumn = ifcMaterialListRow.Table.Columns("IFC4:IfcMaterialList.Materials")
        refListCell = ifcMaterialListRow.Cells(refListColumn.Key)

        ' Material List is empty
        If Not refListCell.HasNonEmptyValue Then
            returnValue = String.Empty
        Else

            refList = refListCell.Value

            For Each material As Row In refList.Rows(_modelView.Model)
                If Not String.IsNullOrEmpty(returnValue) Then returnValue += "|"
                returnValue += GetMaterialName(material)
            Next

        End If

        AddMaterial(returnValue, Nothing, -1, enumMaterialType.materialList, parentRow, originalRow)

    End Sub

    ''' <summary>
    ''' The material name stays empty, and so becomes [NO MATERIAL], when the layer has no material
    ''' reference or the reference does not resolve.
    ''' </summary>
    Private Sub AddMaterialLayer(ifcMaterialLayerRow As Row, parentRow As Row, originalRow As Row, totalThickness As Double, materialType As enumMaterialType)

        Dim returnValue As String = String.Empty
        Dim matColumn As ColumnBase
        Dim matCell As Cell = Nothing
        Dim materialRow As Row = Nothing

        matColumn = ifcMaterialLayerRow.Table.Columns("IFC4:IfcMaterialLayer.Material")
        matCell = ifcMaterialLayerRow.Cells(matColumn.Key)

        If matCell.HasNonEmptyValue Then
            If DirectCast(matCell.Value, ReferenceValue).TryGetRow(_modelView.Model, materialRow) Then
                returnValue = GetMaterialName(materialRow)
            End If
        End If

        Dim layerThickness As Double

        ' The thickness is passed as Nothing when it cannot be read. AddMaterial then writes 0 and
        ' adds the zero-thickness warning.
        If TryGetMaterialLayerThicknessInMM(ifcMaterialLayerRow, layerThickness) Then
            AddMaterial(returnValue, New MeasureValue(layerThickness), totalThickness, materialType, parentRow, originalRow)
        Else
            AddMaterial(returnValue, Nothing, totalThickness, materialType, parentRow, originalRow)
        End If

    End Sub

    ''' <summary>
    ''' Returns the layer thickness in millimetres. A plain double column is read in the model's
    ''' length unit and a measure column in its own unit. Example: 0.2 in metres gives 200. Other
    ''' column types, or a missing value, return False.
    ''' </summary>
    Private Function TryGetMaterialLayerThicknessInMM(ifcMaterialLayerRow As Row, ByRef thicknessInMM As Double) As Boolean

        Dim thicknessColumn As ColumnBase
        Dim thickness As MeasureValue = Nothing
        Dim thickness2 As DoubleValue = Nothing

        thicknessColumn = ifcMaterialLayerRow.Table.Columns("IFC4:IfcMaterialLayer.LayerThickness")

        Select Case thicknessColumn.ColumnType

            Case ColumnType.Double
                ' The result of the TryGet call is not checked. The Nothing test below decides.
                ifcMaterialLayerRow.Helper.TryGetDoubleValue(thicknessColumn, thickness2)
                If thickness2 IsNot Nothing Then
                    thicknessInMM = UnitUtility.ConvertMeasureValue(thickness2.Value, thicknessColumn.Model.Units.LengthUnit, New LengthUnit(DimensionalUnitName.Milli))
                    Return True
                Else
                    Return False
                End If

            Case ColumnType.MeasureValue

                ifcMaterialLayerRow.Helper.TryGetMeasureValue(thicknessColumn, thickness)
                If thickness IsNot Nothing Then
                    thicknessInMM = UnitUtility.ConvertMeasureValue(thickness.Value, DirectCast(thicknessColumn, Columns.MeasureValueColumnBase).Unit, New LengthUnit(DimensionalUnitName.Milli))
                    Return True
                Else
                    Return False
                End If

            Case Else
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Two passes over the layers: the first sums the readable thicknesses, and the second writes
    ''' one row per layer with that sum. Example: layers of 100, 50 and 150 mm give a total of 300
    ''' for each of the three rows.
    ''' </summary>
    Private Sub AddMaterialLayerSet(ifcMaterialLayerSetRow As Row, parentRow As Row, originalRow As Row)

        Dim matLayerColumn As ColumnBase = ifcMaterialLayerSetRow.Table.Columns("IFC4:IfcMaterialLayerSet.MaterialLayers")
        Dim matLayerCell As Cell = ifcMaterialLayerSetRow.Cells(matLayerColumn.Key)
        Dim layerThickness As Double

        If matLayerCell.HasNonEmptyValue Then

            Dim matLayers As ReferenceValueList = matLayerCell.Value

            Dim totalThickness As Double = 0

            For Each materialLayer As Row In matLayers.Rows(_modelView.Model)
                ' A layer without a readable thickness adds nothing to the total.
                If TryGetMaterialLayerThicknessInMM(materialLayer, layerThickness) Then
                    totalThickness = totalThickness + layerThickness
                End If
            Next

            For Each materialLayer As Row In matLayers.Rows(_modelView.Model)
                AddMaterialLayer(materialLayer, parentRow, originalRow, totalThickness, enumMaterialType.materialLayerSet)
            Next

        Else
            ' An empty layer set gives one [NO MATERIAL] row. Its -1 total and missing thickness
            ' lead only to the zero-thickness warning plus the fallback area.
            AddMaterial(String.Empty, Nothing, -1, enumMaterialType.materialLayerSet, parentRow, originalRow)
        End If

    End Sub

    ''' <summary>
    ''' Follows the usage's reference to its layer set and handles it like a directly associated
    ''' set. An empty reference gives a notFound row.
    ''' </summary>
    Private Sub AddMaterialLayerSetUsage(ifcMaterialLayerSetUsageRow As Row, parentRow As Row, originalRow As Row)

        Dim forLayerSetColumn As ColumnBase
        Dim forLayerSetCell As Cell = Nothing
        Dim layerSetRow As Row = Nothing

        forLayerSetColumn = ifcMaterialLayerSetUsageRow.Table.Columns("IFC4:IfcMaterialLayerSetUsage.ForLayerSet")
        forLayerSetCell = ifcMaterialLayerSetUsageRow.Cells(forLayerSetColumn.Key)

        If forLayerSetCell.HasNonEmptyValue Then
            If DirectCast(forLayerSetCell.Value, ReferenceValue).TryGetRow(_modelView.Model, layerSetRow) Then
                AddMaterialLayerSet(layerSetRow, parentRow, originalRow)
            End If
        Else
            AddMaterial(String.Empty, Nothing, -1, enumMaterialType.notFound, parentRow, originalRow)
        End If

    End Sub

    Private Function TryGetDatacubistThicknessColumn(row As Row, ByRef column As ColumnBase) As Boolean

        Dim rowView As RowView = Nothing
        Dim columnView As ColumnView

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False

        For Each columnView In rowView.Table.FilteredInColumns
            If Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then
                column = columnView.ModelColumn
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Picks the first filtered-in area measure column without a DC identity from the row's table
    ''' view. Only the first match is considered.
    ''' </summary>
    Private Function TryGetIfcAreaColumn(row As Row, ByRef column As Columns.MeasureValueColumn) As Boolean

        Dim tableView As TableView = Nothing
        Dim columnView As ColumnView

        If Not _modelView.FilteredInTables.TryGetTable(row.Table, tableView) Then Return False

        For Each columnView In tableView.FilteredInColumns
            If columnView.ColumnType = ColumnType.MeasureValue AndAlso
               CType(columnView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Area AndAlso
               Not Core.Libraries.DC.Identities.HasDatacubistIdentity(columnView.ModelColumn) Then
                column = columnView.ModelColumn
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' The value is converted from the column's unit to the default area unit and returned as a new
    ''' MeasureValue. An empty cell returns False.
    ''' </summary>
    Private Function TryGetIfcAreaInM2(row As Row, ByRef value As MeasureValue) As Boolean

        Dim column As MeasureValueColumn = Nothing
        Dim cell As Cell
        Dim valueInM2 As Double

        If Not TryGetIfcAreaColumn(row, column) Then Return False

        cell = row.Cells(column.Key)

        If Not cell.HasNonEmptyValue Then Return False

        value = cell.Value
        valueInM2 = UnitUtility.ConvertMeasureValue(value.Value, column.Unit, New AreaUnit(DimensionalUnitName.Default))
        value = New MeasureValue(valueInM2)
        Return True

    End Function

    ''' <summary>
    ''' Uses the first filtered-in volume column without a DC identity. If that cell is empty, the
    ''' search stops and returns False without trying later columns.
    ''' </summary>
    Private Function TryGetIfcVolumeInM3(row As Row, ByRef value As MeasureValue) As Boolean

        Dim rowView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False

        For Each colView As ColumnView In rowView.Table.FilteredInColumns

            If colView.ColumnType = ColumnType.MeasureValue AndAlso
               CType(colView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Volume AndAlso
                Not Core.Libraries.DC.Identities.HasDatacubistIdentity(colView.ModelColumn) Then

                Dim cell As Cell = row.Cells(colView.Key)

                If Not cell.HasNonEmptyValue Then Exit For

                value = cell.Value

                Dim valueInM3 As Double = UnitUtility.ConvertMeasureValue(value.Value, CType(colView.ModelColumn, MeasureValueColumn).Unit, New VolumeUnit(DimensionalUnitName.Default))
                value = New MeasureValue(valueInM3)
                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Same search as the IFC volume lookup, for length columns, with the result converted to
    ''' millimetres.
    ''' </summary>
    Private Function TryGetIfcLengthInMM(row As Row, ByRef value As MeasureValue) As Boolean

        Dim rowView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(row.Reference, rowView) Then Return False

        For Each colView As ColumnView In rowView.Table.FilteredInColumns

            If colView.ColumnType = ColumnType.MeasureValue AndAlso
               CType(colView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Length AndAlso
                Not Core.Libraries.DC.Identities.HasDatacubistIdentity(colView.ModelColumn) Then

                Dim cell As Cell = row.Cells(colView.Key)

                If Not cell.HasNonEmptyValue Then Exit For

                value = cell.Value

                Dim valueInMM As Double = UnitUtility.ConvertMeasureValue(value.Value, CType(colView.ModelColumn, MeasureValueColumn).Unit, New LengthUnit(DimensionalUnitName.Milli))
                value = New MeasureValue(valueInMM)
                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Same search pattern as the IFC length lookup, but only among columns that carry a DC
    ''' identity. The row must itself be filtered in.
    ''' </summary>
    Private Function TryGetDatacubistLengthMM(instanceRow As Row, materialRow As Row, ByRef value As MeasureValue) As Boolean

        Dim instanceView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, instanceView) Then Return False

        For Each colView As ColumnView In instanceView.Table.FilteredInColumns

            If colView.ColumnType = ColumnType.MeasureValue AndAlso
                CType(colView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Length AndAlso
                Core.Libraries.DC.Identities.HasDatacubistIdentity(colView.ModelColumn) Then

                Dim cell As Cell = instanceRow.Cells(colView.Key)

                If Not cell.HasNonEmptyValue Then Exit For

                value = cell.Value

                Dim valueInMM As Double = UnitUtility.ConvertMeasureValue(value.Value, CType(colView.ModelColumn, MeasureValueColumn).Unit, New LengthUnit(DimensionalUnitName.Milli))
                value = New MeasureValue(valueInMM)
                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Uses the first filtered-in area column with a DC identity. If its cell is empty, it appends
    ''' "Area calculation error" to errorMessage and returns False.
    ''' </summary>
    Private Function TryGetDatacubistAreaInM2(instanceRow As Row, materialRow As Row, ByRef errorMessage As String, ByRef value As MeasureValue) As Boolean

        Dim instanceView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, instanceView) Then Return False

        For Each colView As ColumnView In instanceView.Table.FilteredInColumns

            If colView.ColumnType = ColumnType.MeasureValue AndAlso
                CType(colView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Area AndAlso
                Core.Libraries.DC.Identities.HasDatacubistIdentity(colView.ModelColumn) Then

                Dim cell As Cell = instanceRow.Cells(colView.Key)

                If Not cell.HasNonEmptyValue Then
                    AddToCalculationErrorMessage("Area calculation error", errorMessage)
                    Exit For
                End If

                value = cell.Value

                Dim valueInM2 As Double = UnitUtility.ConvertMeasureValue(value.Value, CType(colView.ModelColumn, MeasureValueColumn).Unit, New AreaUnit(DimensionalUnitName.Default))
                value = New MeasureValue(valueInM2)
                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Same as the computed area lookup, for volume. On success it also passes the converted volume
    ''' to CheckVolume, which may write a solidity on the material row.
    ''' </summary>
    Private Function TryGetDatacubistVolumeInM3(instanceRow As Row, materialRow As Row, ByRef errorMessage As String, ByRef value As MeasureValue) As Boolean

        Dim instanceView As RowView = Nothing

        If Not _modelView.TryGetFilteredInRow(instanceRow.Reference, instanceView) Then Return False

        For Each colView As ColumnView In instanceView.Table.FilteredInColumns

            If colView.ColumnType = ColumnType.MeasureValue AndAlso
                CType(colView.ModelColumn, MeasureValueColumn).UnitType = UnitType.Volume AndAlso
                Core.Libraries.DC.Identities.HasDatacubistIdentity(colView.ModelColumn) Then

                Dim cell As Cell = instanceRow.Cells(colView.Key)

                If Not cell.HasNonEmptyValue Then
                    AddToCalculationErrorMessage("Volume calculation error", errorMessage)
                    Exit For
                End If

                value = cell.Value

                Dim valueInM3 As Double = UnitUtility.ConvertMeasureValue(value.Value, CType(colView.ModelColumn, MeasureValueColumn).Unit, New VolumeUnit(DimensionalUnitName.Default))
                value = New MeasureValue(valueInM3)

                CheckVolume(value.Value, instanceRow, materialRow)

                Return True

            End If

        Next

        Return False

    End Function

    Private Function GetAdditionalColumnKey(originalColView As ColumnView) As String

        ' Spaces become underscores and the name is upper-cased. Example: "Fire Rating" becomes
        ' "SELTATOR:MAT:ADD:FIRE_RATING". Columns whose names differ only in case or in space
        ' versus underscore map to the same additional column.
        Return String.Format("SELTATOR:MAT:ADD:{0}", originalColView.Name.ToUpper.Replace(" ", "_"))

    End Function

    ''' <summary>
    ''' Builds the class label from the table and role. Walls use the external flag, coverings use
    ''' role or orientation, slabs and beams use role or the table view's name, and every other
    ''' class uses the table view's name.
    ''' </summary>
    Private Function GetResolvedClassName(row As Row, role As String) As String

        Dim resolvedClass As String
        Dim temp As String = String.Empty
        Dim value As BooleanValue

        If row.Table.Identities.Contains("IFC4:IfcWall") Then
            ' A missing value gives plain WALL, False gives INTERNAL WALL and True gives EXTERNAL
            ' WALL.
            value = row.Helper.GetBooleanValue("DC:COL:ISEXTERNAL")
            If value Is Nothing Then
                resolvedClass = "WALL"
            ElseIf Not value.Value Then
                resolvedClass = "INTERNAL WALL"
            Else
                resolvedClass = "EXTERNAL WALL"
            End If
        ElseIf row.Table.Identities.Contains("IFC4:IfcCovering") Then

            ' Try with role
            If Not String.IsNullOrEmpty(role) Then
                ' Only these three covering roles are mapped. Any other role, such as a cladding
                ' role, falls through to the orientation test below.
                Select Case role
                    Case "ROOFING"
                        temp = "ROOF COVERING"
                    Case "FLOORING"
                        temp = "FLOOR COVERING"
                    Case "CEILING"
                        temp = "CEILING COVERING"
                End Select
            End If

            If String.IsNullOrEmpty(temp) Then
                ' Horizontal coverings, and coverings without geometry that count as not
                ' horizontal, are told apart here.
                If Me.IsCoveringHorizontal(row) Then
                    temp = "HORIZONTAL COVERING"
                Else
                    temp = "WALL COVERING"
                End If
            End If

            resolvedClass = temp

        ElseIf row.Table.Identities.Contains("IFC4:IfcSlab") Then

            ' Try with role
            If Not String.IsNullOrEmpty(role) Then
                ' Listed slab roles are kept as they are. Any other role, or no role, gives the
                ' slab table view's name.
                Select Case role
                    Case "ROOF"
                        temp = "ROOF"
                    Case "FLOOR"
                        temp = "FLOOR"
                    Case "BASESLAB"
                        temp = "BASESLAB"
                    Case "LANDING"
                        temp = "LANDING"
                End Select
            End If

            If String.IsNullOrEmpty(temp) Then

                ' Otherwise use the original table
                temp = _modelView.InScopeTables(row.Table).Name

            End If

            resolvedClass = temp

        ElseIf row.Table.Identities.Contains("IFC4:IfcBeam") Then

            ' Try with role
            If Not String.IsNullOrEmpty(role) Then
                ' Listed beam roles are kept as they are. Anything else gives the beam table
                ' view's name.
                Select Case role
                    Case "SPANDREL"
                        temp = "SPANDREL"
                    Case "T_BEAM"
                        temp = "T_BEAM"
                    Case "BEAM"
                        temp = "BEAM"
                    Case "LINTEL"
                        temp = "LINTEL"
                    Case "JOIST"
                        temp = "JOIST"
                    Case "HOLLOWCORE"
                        temp = "HOLLOWCORE"
                End Select
            End If

            If String.IsNullOrEmpty(temp) Then

                ' Otherwise use the original table
                temp = _modelView.InScopeTables(row.Table).Name

            End If

            resolvedClass = temp

        Else
            resolvedClass = _modelView.InScopeTables(row.Table).Name
        End If

        Return resolvedClass

    End Function

    ''' <summary>
    ''' Treats a covering as horizontal when every vertex of the first actor's largest surface has
    ''' exactly the Z of the first vertex. A row without actors returns False.
    ''' </summary>
    Private Function IsCoveringHorizontal(row As Row) As Boolean

        Dim actors As New List(Of Actor3D)
        If TryGetActors(row, actors) Then

            For Each actor As Actor3D In actors
                Dim largestSurface As Surface = actor.Helper.GetLargestSurface(String.Empty)

                Dim isSameZ As Boolean = True
                Dim z As Double = 0
                ' The first triangle sets z from its first vertex and checks its other two
                ' vertices. Every later triangle checks all three. A single mismatch returns False
                ' at once.
                For Each triangle As Triangle3DWithNormals In largestSurface.Triangles
                    If isSameZ Then
                        isSameZ = False
                        z = triangle.Vertex1.Z
                        If Not CompareZ(z, triangle.Vertex2) Then
                            Return False
                        End If
                        If CompareZ(z, triangle.Vertex3) Then
                            Continue For
                        Else
                            Return False
                        End If
                    End If
                    If Not CompareZ(z, triangle.Vertex1) Then
                        Return False
                    End If
                    If Not CompareZ(z, triangle.Vertex2) Then
                        Return False
                    End If
                    If Not CompareZ(z, triangle.Vertex3) Then
                        Return False
                    End If
                Next
                ' Only the first actor is examined.
                Exit For
            Next
        End If

        ' Reaching this point with actors means no vertex check failed.
        If actors.Count > 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Exact floating-point equality, with no tolerance, so slightly tilted surfaces count as not
    ''' horizontal.
    ''' </summary>
    Private Function CompareZ(z As Double, vertex As Vertex3DWithNormal) As Boolean
        If z = vertex.Z Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Collects the actors behind the row's reference geometry keys, skipping keys that do not
    ''' resolve. actors is replaced only when at least one actor is found.
    ''' </summary>
    Private Function TryGetActors(row As Row, ByRef actors As List(Of Actor3D)) As Boolean

        Dim tempActors As New List(Of Actor3D)

        If row.HasReferenceGeometry Then

            Dim actorKeys As IEnumerable(Of Actor3DKey) = row.ReferenceGeometry3D.ActorKeys
            Dim tempActor As Actor3D = Nothing

            For Each actorKey As Actor3DKey In actorKeys
                If _modelView.Model.ReferenceGeometry3D.Actors.TryGetActor(actorKey, tempActor) Then
                    tempActors.Add(tempActor)
                End If
            Next

        End If

        If tempActors.Count > 0 Then
            actors = tempActors
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' For each actor with a bounding box, solidity is floor(100 × volume ÷ box volume), capped at
    ''' 100. It is written only when box volume ÷ volume is below the threshold. Example with
    ''' threshold 25: 2 m³ in a 4 m³ box gives solidity 50 with ratio 2, so it is written; 0.1 m³ in
    ''' a 5 m³ box has ratio 50, so nothing is written.
    ''' </summary>
    Private Sub CheckVolume(volume As Double, instanceRow As Row, matRow As Row)

        Dim actors As New List(Of Actor3D)
        Dim aabb As Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry.AxisAlignedBoundingBox
        Dim boxVolume As Double = 0
        Dim solidity As Double = 0

        If Not instanceRow.HasReferenceGeometry Then
            Exit Sub
        End If

        If Not Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Helpers.ActorHelper.TryGetActors(instanceRow, instanceRow.Model, actors) Then
            Exit Sub
        End If

        ' Compare Volume Against Bounding Box Volume and Write to Solidity.
        For Each actor As Actor3D In actors

            aabb = actor.AABB

            ' Actors without a bounding box are skipped.
            If aabb = Nothing Then
                Continue For
            End If

            boxVolume = AABBVolume(aabb)

            ' The bounding box is in the reference geometry's volume unit, while volume arrives in
            ' the default unit, so they are aligned before dividing.
            boxVolume = UnitUtility.ConvertMeasureValue(boxVolume, _refGeometryVolumeUnit, New VolumeUnit(DimensionalUnitName.Default))

            ' Skipping zeros avoids dividing by zero in both the solidity and the ratio below.
            If volume = 0 OrElse boxVolume = 0 Then
                ' No volume or area
                Continue For
            End If

            solidity = volume / boxVolume
            solidity = Math.Floor(100 * solidity)
            If solidity > 100 Then solidity = 100

            ' With several qualifying actors, each one writes to the same solidity column of the
            ' row.
            If boxVolume / volume < _solidityThreshold Then
                matRow.Cells.Add(_matSolidity.Key, solidity)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Product of the three extents. Example: 2 × 3 × 0.5 gives 3.
    ''' </summary>
    Private Function AABBVolume(AABB As Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry.AxisAlignedBoundingBox) As Double

        Dim width As Double = 0
        Dim length As Double = 0
        Dim height As Double = AABB.ZMax - AABB.ZMin

        width = AABB.XMax - AABB.XMin
        length = AABB.YMax - AABB.YMin

        Return height * width * length

    End Function

#Region "Classifications"

    ''' <summary>
    ''' Project, site, building and storey tables are excluded from material reporting in Apply.
    ''' </summary>
    Private Function IsSpatialHierarchyTable(item As Table) As Boolean
        Return item.Identities.Contains("IFC4:IfcProject") OrElse item.Identities.Contains("IFC4:IfcSite") OrElse item.Identities.Contains("IFC4:IfcBuilding") OrElse item.Identities.Contains("IFC4:IfcBuildingStorey")
    End Function

    ''' <summary>
    ''' Rows of these tables are measured by area in HandleSingleMaterial.
    ''' </summary>
    Private Function IsAreaRow(item As Row) As Boolean
        Return item.Table.Identities.Contains("IFC4:IfcWindow") OrElse item.Table.Identities.Contains("IFC4:IfcDoor") OrElse item.Table.Identities.Contains("IFC4:IfcCovering")
    End Function

#End Region

#Region "Get Object Function"

    ''' <summary>
    ''' A row counts as a container when its contains-list is present and not empty. A row without
    ''' that list is never a container.
    ''' </summary>
    Private Function IsContainerRow(item As RowView) As Boolean

        Dim refListCell As ReferenceValueList = Nothing

        If Not item.ModelRow.Helper.TryGetReferenceValueList(_containsIdentity, refListCell) Then Return False

        Return refListCell.Count > 0

    End Function

    ''' <summary>
    ''' Returns the first containing row, or Nothing when the relation cannot be read, which makes
    ''' AddMaterial fall back to the component itself.
    ''' </summary>
    Private Function GetContainerRow(item As DataModel.Row) As DataModel.Row

        Dim refList As Query.RowCollection = Nothing

        If Not item.Helper.TryGetReferencedRows(_containedByIdentity, refList) Then Return Nothing

        Return refList.First

    End Function

    ''' <summary>
    ''' Returns the construction type text, or an empty string when the row has none.
    ''' </summary>
    Private Function GetObjectType(item As DataModel.Row) As String

        Dim returnString As String = String.Empty

        If Not item.Helper.TryGetString("DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE", returnString) Then
            Return String.Empty
        Else
            Return returnString
        End If

    End Function

    ''' <summary>
    ''' The instance's role wins over the type's. typeRow may be Nothing, which TryGetRole turns
    ''' into False.
    ''' </summary>
    Private Function GetObjectRole(typeRow As Row, instanceRow As Row) As String

        Dim returnValue As String = String.Empty

        ' Try to get role from instance
        If TryGetRole(instanceRow, returnValue) Then

            Return returnValue

        ElseIf TryGetRole(typeRow, returnValue) Then

            Return returnValue

        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Scans the row's text columns for one carrying an identity named PredefinedType and returns
    ''' its first non-empty value. A USERDEFINED value, in any case, is replaced by the object's
    ''' ObjectType text when that is not empty. Otherwise the scan goes on to the remaining columns.
    ''' </summary>
    Private Function TryGetRole(item As DataModel.Row, ByRef role As String) As Boolean
        Dim returnString As String = String.Empty
        If item Is Nothing Then Return False

        ' The role is found as Predefined Type. We use it to resolve class name.
        For Each col As DataModel.ColumnBase In item.Table.Columns
            If col.ColumnType = DataModel.Columns.ColumnType.Text Then
                For Each identity As IdentityBase In col.Identities
                    If identity.Name = "PredefinedType" Then
                        If item.Helper.TryGetString(col, returnString) Then
                            If Not String.IsNullOrEmpty(returnString) Then
                                If Not returnString.ToLower = "userdefined" Then
                                    role = returnString
                                    Return True
                                Else
                                    If item.Helper.TryGetString("IFC4:IfcObject.ObjectType", returnString) Then
                                        If Not String.IsNullOrEmpty(returnString) Then
                                            role = returnString
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

#End Region

#End Region


End Class
