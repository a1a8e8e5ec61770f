Imports System.IO

''' <summary>Models loaded and given the SeltaDex template the way the example (the host's part) does it.</summary>
Friend Module Models

    Friend ReadOnly Property SamplePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.model")

    ''' <summary>The tables that the populate tool reads in every model, and some materials.</summary>
    Private Const Header As String = "units; length=Milli; geometry=Default
table; IFC4:IfcMaterial; Material
column; IFC4:IfcMaterial.Name; Name; Text
row; CONCRETE; IFC4:IfcMaterial.Name=Concrete
row; WOOL; IFC4:IfcMaterial.Name=Mineral wool
table; IFC4:IfcMaterialLayer; Material Layer
column; IFC4:IfcMaterialLayer.Material; Material; Reference
column; IFC4:IfcMaterialLayer.LayerThickness; Layer Thickness; MeasureValue; Length:Milli
table; IFC4:IfcMaterialLayerSet; Material Layer Set
column; IFC4:IfcMaterialLayerSet.MaterialLayers; Material Layers; ReferenceList
table; IFC4:IfcBeam; Beam
column; IFC4:IfcBeam.PredefinedType; PredefinedType; Text
column; IFC:J:IfcObjectDefinition.HasAssociations; Has Associations; ReferenceList
table; IFC4:IfcColumn; Column
table; IFC4:IfcMember; Member
table; IFC4:IfcBuildingElementPart; Building Element Part
"

    Friend Function Populate(path As String) As ModelFile
        Dim file As New ModelFile(path, New Cube)
        Template.Apply(New ModelView(file.Model))
        Return file
    End Function

    ''' <summary>Populates a model of the header above and the given records.</summary>
    Friend Function PopulateText(records As String) As ModelFile
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllText(path, Header & records)
        Return Populate(path)
    End Function

    Friend Function MaterialRows(file As ModelFile) As List(Of Row)
        Return file.Model.Tables("SELTATOR:MAT").Rows.ToList()
    End Function

    ''' <summary>The cell of SELTATOR:MAT:name as the example prints it, or Nothing when empty.</summary>
    Friend Function Text(row As Row, name As String) As String
        Dim cell = row.Cells("SELTATOR:MAT:" & name)
        Return If(cell.HasNonEmptyValue, Program.CellText(cell), Nothing)
    End Function

    ''' <summary>Runs the action with the [Calculation] settings given, then puts the shipped SeltaDex.ini back.</summary>
    Friend Sub WithCalculationSettings(settings As String, action As Action)
        Dim ini = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SeltaDex.ini")
        Dim shipped = File.ReadAllText(ini)
        File.WriteAllText(ini, "[Calculation]" & vbLf & settings)
        Try
            action()
        Finally
            File.WriteAllText(ini, shipped)
        End Try
    End Sub

End Module
