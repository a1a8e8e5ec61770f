''' <summary>The rules that fill SELTATOR:MAT (job 2).</summary>
Public Class ToolPopulateMaterialTableTests

    ''' <summary>
    ''' Each test instance gets its own populated sample, so the rows are never shared between
    ''' tests.
    ''' </summary>
    Private ReadOnly _sample As List(Of Row) = MaterialRows(Populate(SamplePath))

    Private Function Sample(usedBy As String, Optional material As String = Nothing) As Row
        ' Material is optional. Without it, the first row used by that object is returned in table
        ' order, as for the facade's Brick.
        Return _sample.First(Function(r) Text(r, "USEDBY") = usedBy AndAlso (material Is Nothing OrElse Text(r, "MATERIAL_NAME") = material))
    End Function

    <Fact>
    Public Sub LayersShareTheVolumeByTheirThickness()
        Dim facade = _sample.Where(Function(r) Text(r, "USEDBY") = "Facade wall").ToList()
        ' The facade's layers keep the layer-set order.
        Assert.Equal({"Brick", "Mineral wool", "Concrete"}, facade.Select(Function(r) Text(r, "MATERIAL_NAME")))
        ' The wall's 12 m³ is shared by thickness out of 400 mm: 12 × 100/400 = 3 and 12 × 150/400
        ' = 4.5.
        Assert.Equal({"3 m³", "4.5 m³", "4.5 m³"}, facade.Select(Function(r) Text(r, "NET_VOLUME")))
        ' Calculated volume is calculated area times layer thickness: 29.5 m² × 0.1 m = 2.95 m³,
        ' and 29.5 × 0.15 = 4.425.
        Assert.Equal({"2.95 m³", "4.425 m³", "4.425 m³"}, facade.Select(Function(r) Text(r, "NET_VOLUME_(CALC)")))
        Assert.Equal({"100 mm", "150 mm", "150 mm"}, facade.Select(Function(r) Text(r, "THICKNESS")))
        Assert.All(facade, Sub(r) Assert.Equal("29.5 m²", Text(r, "NET_AREA_(CALC)")))
    End Sub

    <Fact>
    Public Sub LayersWithoutThicknessGetZeroVolumeAndTheArea()
        ' The header's layer table has a LayerThickness column, but these layers set no value, so
        ' each thickness counts as zero.
        Const Model = "table; IFC4:IfcMaterialLayer; Material Layer
row; L1; IFC4:IfcMaterialLayer.Material=@CONCRETE
row; L2; IFC4:IfcMaterialLayer.Material=@WOOL
table; IFC4:IfcMaterialLayerSet; Material Layer Set
row; LS; IFC4:IfcMaterialLayerSet.MaterialLayers=@L1,@L2
table; IFC4:IfcWall; Wall
column; IFC4:Qto_WallBaseQuantities.NetSideArea; Net Side Area; MeasureValue; Area:Default
column; IFC:J:IfcObjectDefinition.HasAssociations; Has Associations; ReferenceList
row; W; IFC4:Qto_WallBaseQuantities.NetSideArea=12; IFC:J:IfcObjectDefinition.HasAssociations=@LS
"
        ' PopulateText writes the header plus these records to a temp file and populates it.
        Dim rows = MaterialRows(PopulateText(Model))
        Assert.Equal({"Concrete", "Mineral wool"}, rows.Select(Function(r) Text(r, "MATERIAL_NAME")))
        Assert.All(rows, Sub(r)
                             Assert.Equal("0 mm", Text(r, "THICKNESS"))
                             Assert.Equal("12 m²", Text(r, "NET_AREA"))
                             ' Zero thickness gives zero volume, but each layer still takes the
                             ' wall's full 12 m² side area.
                             Assert.Equal("0 m³", Text(r, "NET_VOLUME"))
                             Assert.Null(Text(r, "BROKEN_GEOMETRY"))
                         End Sub)

        ' IFCWarnings=on is the only setting in SeltaDex.ini while the model is populated. The
        ' file is restored afterwards.
        WithCalculationSettings("IFCWarnings=on", Sub() rows = MaterialRows(PopulateText(Model)))
        Assert.All(rows, Sub(r) Assert.Equal("IFC: layer geometric thickness is zero", Text(r, "BROKEN_GEOMETRY")))
    End Sub

    <Fact>
    Public Sub LayersThatMissTheGeometricThicknessGetAMessage()
        Const Message = "Total material layer thicknesses 75 % of geometric thickness"
        ' The message goes on every layer of the short wall, not only on one of them.
        Assert.Equal(Message, Text(Sample("Old wall", "Concrete"), "BROKEN_GEOMETRY"))
        Assert.Equal(Message, Text(Sample("Old wall", "Mineral wool"), "BROKEN_GEOMETRY"))
        Assert.Null(Text(Sample("Facade wall"), "BROKEN_GEOMETRY"))

        Dim rows As List(Of Row) = Nothing
        ' At 75%, the layers fall 25 points short. With the threshold at 25, that shortfall no
        ' longer raises the message.
        WithCalculationSettings("thickness_check_threshold=25", Sub() rows = MaterialRows(Populate(SamplePath)))
        Assert.Null(Text(rows.First(Function(r) Text(r, "USEDBY") = "Old wall"), "BROKEN_GEOMETRY"))
    End Sub

    <Fact>
    Public Sub SolidityIsTheVolumeShareOfTheBoxBelowTheThreshold()
        Assert.Equal("98", Text(Sample("Facade wall"), "SOLIDITY"))
        Assert.Equal("98", Text(Sample("Ground floor"), "SOLIDITY"))
        ' The railing's box is 30 times its volume: over the default threshold of 25.
        Assert.Null(Text(Sample("Balcony railing"), "SOLIDITY"))

        Dim rows As List(Of Row) = Nothing
        ' With the threshold at 50, the railing's box-to-volume ratio of 30 is accepted, and 1/30
        ' ≈ 3.3% prints as "3".
        WithCalculationSettings("solidity_threshold=50", Sub() rows = MaterialRows(Populate(SamplePath)))
        Assert.Equal("3", Text(rows.First(Function(r) Text(r, "USEDBY") = "Balcony railing"), "SOLIDITY"))

        Dim overfull = MaterialRows(PopulateText("table; IFC4:IfcBeam; Beam
column; DC:QTO:BEAM.VOLUME-NET; Volume Net (DC); MeasureValue; Volume:Default
row; B; DC:QTO:BEAM.VOLUME-NET=0.9; IFC:J:IfcObjectDefinition.HasAssociations=@CONCRETE
geometry; B; box=0,0,0,1,1,0.6
"))
        ' The net volume exceeds the box, and solidity is capped at 100 instead of going above it.
        Assert.Equal("100", Text(overfull.Single(), "SOLIDITY"))
    End Sub

    <Fact>
    Public Sub ClassesComeFromTheObjectTableFlagsRolesAndGeometry()
        Assert.Equal("EXTERNAL WALL", Text(Sample("Facade wall"), "BELONGS_TO_CLASS"))
        Assert.Equal("INTERNAL WALL", Text(Sample("Partition"), "BELONGS_TO_CLASS"))
        Assert.Equal("WALL", Text(Sample("Old wall"), "BELONGS_TO_CLASS"))
        Assert.Equal("FLOOR COVERING", Text(Sample("Living room floor"), "BELONGS_TO_CLASS"))
        Assert.Equal("HORIZONTAL COVERING", Text(Sample("Ceiling lining"), "BELONGS_TO_CLASS"))
        Assert.Equal("WALL COVERING", Text(Sample("Wall panel"), "BELONGS_TO_CLASS"))
        Assert.Equal("FLOOR", Text(Sample("Ground floor"), "BELONGS_TO_CLASS"))
        Assert.Equal("BEAM", Text(Sample("Ridge beam"), "BELONGS_TO_CLASS"))
        Assert.Equal("Railing", Text(Sample("Balcony railing"), "BELONGS_TO_CLASS"))

        Dim beams = MaterialRows(PopulateText("table; IFC4:IfcBeam; Beam
row; B1; IFC4:IfcBeam.PredefinedType=LINTEL; IFC:J:IfcObjectDefinition.HasAssociations=@CONCRETE
row; B2; IFC4:IfcBeam.PredefinedType=NOTDEFINED; IFC:J:IfcObjectDefinition.HasAssociations=@CONCRETE
"))
        ' A LINTEL predefined type becomes the class. NOTDEFINED falls back to the table's display
        ' name "Beam".
        Assert.Equal({"LINTEL", "Beam"}, beams.Select(Function(r) Text(r, "BELONGS_TO_CLASS")))
        ' The role column keeps the raw predefined type, NOTDEFINED included.
        Assert.Equal({"LINTEL", "NOTDEFINED"}, beams.Select(Function(r) Text(r, "USED_BY_ROLE")))

        ' A building element part takes the class of the wall that contains it, or its own when none does.
        Dim parts = MaterialRows(PopulateText("table; IFC4:IfcWall; Wall
column; DC:COL:ISEXTERNAL; External; Boolean
row; W; DC:COL:ISEXTERNAL=true
table; IFC4:IfcBuildingElementPart; Building Element Part; classifications=IFC4:HIERARCHY:IfcBuildingElementComponent
column; IFC:J:IfcObjectDefinition.HasAssociations; Has Associations; ReferenceList
column; DC:CONTAINEDBY; Contained By; ReferenceList
row; P1; IFC:J:IfcObjectDefinition.HasAssociations=@WOOL; DC:CONTAINEDBY=@W
row; P2; IFC:J:IfcObjectDefinition.HasAssociations=@WOOL
"))
        Assert.Equal({"EXTERNAL WALL", "Building Element Part"}, parts.Select(Function(r) Text(r, "BELONGS_TO_CLASS")))
    End Sub

    <Fact>
    Public Sub MaterialListsNoMaterialAndTypeMaterials()
        Dim window = Sample("Window")
        Assert.Equal("Glass|Aluminium", Text(window, "MATERIAL_NAME"))
        ' More than one material, joined with "|", marks the row as composite.
        Assert.Equal("Yes", Text(window, "COMPOSITE"))
        Assert.Equal("Area", Text(window, "QUANTITY_TYPE"))
        Assert.Equal("1.75 m²", Text(window, "NET_AREA_(CALC)"))
        Assert.Equal("No", Text(Sample("Ground floor"), "COMPOSITE"))

        Dim column = Sample("Steel column")
        Assert.Equal("[NO MATERIAL]", Text(column, "MATERIAL_NAME"))
        ' A row without a material gets no quantity type, so it has nothing to measure.
        Assert.Null(Text(column, "QUANTITY_TYPE"))

        Dim door = Sample("Front door")
        ' The door's material, Oak, is found for the door even though it is not one of the
        ' IfcMaterial rows in the test header.
        Assert.Equal("Oak", Text(door, "MATERIAL_NAME"))
        Assert.Equal("Door", Text(door, "BELONGS_TO_CLASS"))
        Assert.Equal("2.05 m²", Text(door, "NET_AREA_(CALC)"))
    End Sub

    <Fact>
    Public Sub SingleMaterialsGetTheirThickness()
        Dim slab = Sample("Ground floor")
        Assert.Equal("250 mm", Text(slab, "THICKNESS"))
        Assert.Equal("250 mm", Text(slab, "THICKNESS_(CALC)"))
        ' 25 m³ at 0.25 m thick implies a 100 m² slab.
        Assert.Equal("25 m³", Text(slab, "NET_VOLUME"))
        ' A beam takes the smaller side of its profile.
        Assert.Equal("200 mm", Text(Sample("Ridge beam"), "THICKNESS_(CALC)"))
    End Sub

    <Fact>
    Public Sub TextValuesBecomeAdditionalColumnsAndOtherColumnsAreReadOnly()
        Dim table = _sample.First().Table
        Assert.Equal("EI60", Text(Sample("Facade wall"), "ADD:FIRE_RATING"))
        ' Cells stay empty where the object has no such text value, so the column exists without
        ' forcing a value.
        Assert.Null(Text(Sample("Partition"), "ADD:FIRE_RATING"))
        Assert.Equal("Partition", Text(Sample("Partition"), "ADD:NAME"))
        Dim fireRating = table.Columns("SELTATOR:MAT:ADD:FIRE_RATING")
        Assert.True(fireRating.Classifications.Contains("SELTATOR:CLASSIFICATION:ADDITIONAL"))
        Assert.True(fireRating.Classifications.Contains("DC:FROMTEMPLATE"))

        ' Substring(13) strips "SELTATOR:MAT:", which is 13 characters long, leaving keys such as
        ' "ADD:FIRE_RATING".
        Dim readOnlyColumns = table.Columns.Where(Function(c) c.Classifications.Contains("DC:COLREADONLY")).Select(Function(c) c.Key.Substring(13)).ToList()
        Assert.Contains("NET_VOLUME", readOnlyColumns)
        Assert.Contains("USEDBY", readOnlyColumns)
        Assert.Contains("ADD:FIRE_RATING", readOnlyColumns)
        ' These columns hold user-editable inputs and must not carry DC:COLREADONLY.
        For Each editable In {"MATERIAL_NAME", "BELONGS_TO_CLASS", "ADD:NAME", "FULL_NAME_SELTADEX", "EPDNUMBER", "SOLIDITYUSER", "MATERIAL_DESCRIPTION", "QUANTITY_TYPE"}
            Assert.DoesNotContain(editable, readOnlyColumns)
        Next
    End Sub

End Class
