' Template module that, when applied to a model view, creates the SELTATOR:MAT material table with
' one reference column and a resource classification, but only if the model lacks that table.
' ModelChanged and ModelViewChanged then report whether the last apply created it. The identity,
' names and configuration are fixed values that the host reads.
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.DataCube
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.Simplebim.Developer.Core.Libraries.DC
Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' Template tool that adds the SELTATOR:MAT table when the model lacks it. Its configuration
''' hides it from the ribbon.
''' </summary>
Public Class ToolAddMaterialTable
    Implements ITemplateModule2, IWithModuleConfiguration

    ''' <summary>
    ''' Set by Apply and read by ModelChanged and ModelViewChanged. It stays False until the first
    ''' Apply.
    ''' </summary>
    Private _added As Boolean
    Private _configuration As ModuleConfiguration

    ''' <summary>
    ''' Each read builds a new Guid with the same fixed value, so the tool's identity never varies.
    ''' </summary>
    Public ReadOnly Property Guid As Guid Implements IDescribable.Guid
        Get
            Return New System.Guid("9CBE7E9D-7213-4181-BB1F-6046582DFAF1")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDescribable.Name
        Get
            Return "Add SeltaDex® Material Table"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IDescribable.Description
        Get
            Return "This tool adds an empty SeltaDex® material table to the model if it is not already there"
        End Get
    End Property

    Public ReadOnly Property Image As Drawing.Bitmap Implements IDescribable.Image
        Get
            ' No image is supplied for the tool.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Always True, so the tool can be applied whether or not the table already exists.
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean Implements IUsable.Enabled
        Get
            Return True
        End Get
    End Property

    Public Sub Apply(modelView As ModelView) Implements ITemplateModule2.Apply
        ' Runs only when the table is missing, so applying again leaves an existing table and
        ' its columns untouched and reports no change.
        _added = False
        If Not modelView.Model.Tables.Contains("SELTATOR:MAT") Then
            Dim newTable = modelView.Model.Tables.Add("SELTATOR:MAT")
            ' The new table gets only the SELTATOR:MAT:USEDBY column. It is then brought into
            ' the view's scope and classified as DC:RESOURCE.
            Dim usedByIdentity = modelView.Cube.Identities("SELTATOR:MAT:USEDBY")
            newTable.Columns.Add(usedByIdentity, ColumnType.Reference)
            Dim newTableView = modelView.InScopeTables(newTable)
            modelView.TableClassifications.Add(Classifications.GetClassification("DC:RESOURCE", modelView.Cube), newTableView)
            ' Both ModelChanged and ModelViewChanged report this flag of the last apply.
            _added = True
        End If
    End Sub

    Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule2.ModelChanged
        Get
            Return _added
        End Get
    End Property

    Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
        Get
            Return _added
        End Get
    End Property

    ''' <summary>
    ''' Apply changes only tables, columns and classifications, so reference geometry is never
    ''' reported as changed.
    ''' </summary>
    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule2.ReferenceGeometryChanged
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Changes made by Apply are reported as not undoable.
    ''' </summary>
    Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Earlier display names, listed alongside Name. A new list is built on every read.
    ''' </summary>
    Public ReadOnly Property OldNames As ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
        Get
            Return (New List(Of String) From {"Add SeltaDex Material Table", "Add 360optimi Material Table"}).AsReadOnly
        End Get
    End Property

    Public ReadOnly Property Configuration As ModuleConfiguration Implements IWithModuleConfiguration.Configuration
        Get
            ' Created on first read and then reused, so every caller gets the same instance
            ' holding the single HIDE_IN_RIBBON entry.
            If _configuration Is Nothing Then
                _configuration = New ModuleConfiguration()
                _configuration.Add("HIDE_IN_RIBBON")
            End If
            Return _configuration
        End Get
    End Property
End Class
