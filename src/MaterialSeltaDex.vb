' Builds one material record from a SELTATOR:MAT row view by reading class, structural flag,
' names, broken-geometry text, type, role, EPD number, solidity and quantities, plus any extra
' columns the caller passes. Equals and GetHashCode decide which records count as the same
' material, and Add merges another record into this one by summing quantity and area and
' collecting distinct type, role and extra-column values. The Resolved collections stay Nothing
' until the first Add call. The ifcQuantity flag picks whether quantities come from the plain or
' the (CALC) columns.
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Friend Class MaterialSeltaDex

    ''' <summary>
    ''' Unreadable cells fall back to String.Empty for text, False for flags, 0 for measures and -1
    ''' for solidity. The text fields are read through column views in the table's scope, while
    ''' COMPOSITE and the quantity columns are read by name straight from the model row.
    ''' </summary>
    Friend Sub New(matRowView As RowView, additionalColumns As List(Of ColumnView), ifcQuantity As Boolean)
        Dim tableView As TableView = matRowView.Table
        Dim colView As ColumnView
        Dim stringValue As String = String.Empty
        _additionalData = New Dictionary(Of String, String)

        'SELTATOR:MAT:BELONGS_TO_CLASS
        colView = tableView.InScopeColumns("SELTATOR:MAT:BELONGS_TO_CLASS")
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _class = stringValue
        Else
            _class = String.Empty
        End If
        colView = tableView.InScopeColumns("SELTATOR:MAT:STRUCTURAL")
        Dim matQty As MeasureValue
        Dim fromVolumeName As String
        Dim fromAreaName As String
        Dim fromThickName As String
        Dim booleanValue As BooleanValue = Nothing
        ' A missing or unreadable structural cell counts as not structural, so it will equal any
        ' row whose flag is False.
        If matRowView.ModelRow.Helper.TryGetBooleanValue(colView.ModelColumn, booleanValue) Then
            _structural = booleanValue.Value
        Else
            _structural = False
        End If

        'SELTATOR:MAT:MATERIAL_NAME
        colView = tableView.InScopeColumns("SELTATOR:MAT:MATERIAL_NAME")
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _ifcMaterial = stringValue
        Else
            _ifcMaterial = String.Empty
        End If

        'SELTATOR:MAT:FULL_NAME_SELTADEX
        colView = tableView.InScopeColumns("SELTATOR:MAT:FULL_NAME_SELTADEX")
        ' Full name and EPD number each have a second column name under SELTATOR:MAT:ADD, tried
        ' only when the first is not in scope; if neither is, the value is empty.
        If colView Is Nothing Then
            colView = tableView.InScopeColumns("SELTATOR:MAT:ADD:FULL_NAME_SELTADEX")
        End If
        If colView IsNot Nothing AndAlso matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _fullName = stringValue
        Else
            _fullName = String.Empty
        End If

        'SELTATOR:MAT:BROKEN_GEOMETRY
        colView = tableView.InScopeColumns("SELTATOR:MAT:BROKEN_GEOMETRY")
        ' The raw broken-geometry text is kept in _quantitySuccess and compared in Equals; any
        ' non-empty text marks the geometry as broken, so "" gives False.
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _quantitySuccess = stringValue
            If String.IsNullOrEmpty(stringValue) Then
                _hasBrokenGeometry = False
            Else
                _hasBrokenGeometry = True
            End If
        Else
            _quantitySuccess = String.Empty
            _hasBrokenGeometry = False
        End If

        'SELTATOR:MAT:USED_BY_TYPE
        colView = tableView.InScopeColumns("SELTATOR:MAT:USED_BY_TYPE")
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _type = stringValue
        Else
            _type = String.Empty
        End If
        'SELTATOR:MAT:USED_BY_ROLE
        colView = tableView.InScopeColumns("SELTATOR:MAT:USED_BY_ROLE")
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _role = stringValue
        Else
            _role = String.Empty
        End If

        'SELTATOR:MAT:EPDNUMBER
        colView = tableView.InScopeColumns("SELTATOR:MAT:EPDNUMBER")
        If colView Is Nothing Then
            colView = tableView.InScopeColumns("SELTATOR:MAT:ADD:EPD_NUMBER")
        End If
        If colView IsNot Nothing AndAlso matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn, stringValue) Then
            _EPDNumber = stringValue
        Else
            _EPDNumber = String.Empty
        End If

        'SELTATOR:MAT:SOLIDITYUSER
        colView = tableView.InScopeColumns("SELTATOR:MAT:SOLIDITYUSER")
        Dim doubleValue As DoubleValue = Nothing
        ' -1 marks a solidity that could not be read; Equals compares it like any other value, so
        ' a missing solidity only equals another missing one.
        If matRowView.ModelRow.Helper.TryGetDoubleValue(colView.ModelColumn, doubleValue) Then
            _solidity = doubleValue.Value
        Else
            _solidity = -1
        End If

        'SELTATOR:MAT:QUANTITY_TYPE
        colView = tableView.InScopeColumns("SELTATOR:MAT:QUANTITY_TYPE")
        ' The match is exact: "Area", "Volume" and "Count" map to M2, M3 and COUNT, and anything
        ' else, such as "area" or an empty cell, becomes "???". Such rows get quantity 0 below and
        ' so end up as COUNT with quantity 1.
        If matRowView.ModelRow.Helper.TryGetString(colView.ModelColumn.Key, stringValue) Then
            Select Case stringValue
                Case "Area"
                    _qtyType = "M2"
                Case "Volume"
                    _qtyType = "M3"
                Case "Count"
                    _qtyType = "COUNT"
                Case Else
                    _qtyType = "???"
            End Select
        Else
            _qtyType = "???"
        End If
        ' Thickness, net area and net volume are all read from the same family of columns, either
        ' the plain ones or the (CALC) ones, never a mix.
        If ifcQuantity Then
            fromVolumeName = "SELTATOR:MAT:NET_VOLUME"
            fromAreaName = "SELTATOR:MAT:NET_AREA"
            fromThickName = "SELTATOR:MAT:THICKNESS"
        Else
            fromVolumeName = "SELTATOR:MAT:NET_VOLUME_(CALC)"
            fromAreaName = "SELTATOR:MAT:NET_AREA_(CALC)"
            fromThickName = "SELTATOR:MAT:THICKNESS_(CALC)"
        End If


        'SELTATOR:MAT:quantity
        Select Case _qtyType
            Case "M2"
                matQty = matRowView.ModelRow.Helper.GetMeasureValue(fromAreaName)
                If matQty Is Nothing Then
                    _quantity = 0
                Else
                    _quantity = matQty.Value
                End If
            Case "M3"
                matQty = matRowView.ModelRow.Helper.GetMeasureValue(fromVolumeName)
                ' A zero volume is treated like a missing one; both leave quantity at 0, which the
                ' check after the area read turns into a count.
                If matQty Is Nothing OrElse matQty.Value = 0 Then
                    _quantity = 0
                Else
                    _quantity = matQty.Value
                End If
            Case "COUNT"
                _quantity = 1
            Case Else
                _quantity = 0
        End Select

        'SELTATOR:MAT:area
        matQty = matRowView.ModelRow.Helper.GetMeasureValue(fromAreaName)
        If matQty Is Nothing Then
            _area = 0
        Else
            _area = matQty.Value
        End If
        ' Any zero quantity turns the record into a single counted item. Example: type Area with
        ' net area 0 gives _quantity 0, then QtyType COUNT and quantity 1, and it now equals
        ' genuine COUNT rows in Equals.
        If _quantity = 0 Then
            _qtyType = "COUNT"
            _quantity = 1
        End If

        'SELTATOR:MAT:THICKNESS
        matQty = matRowView.ModelRow.Helper.GetMeasureValue(fromThickName)
        If matQty Is Nothing Then
            _thickness = 0
        Else
            _thickness = matQty.Value
        End If

        'SELTATOR:MAT:COMPOSITE
        stringValue = matRowView.ModelRow.Helper.GetString("SELTATOR:MAT:COMPOSITE")
        ' Only Nothing or exactly "No" mean not composite; an empty string, "no" or "Yes" all give
        ' True.
        If stringValue Is Nothing OrElse stringValue = "No" Then
            _composite = False
        Else
            _composite = True
        End If

        ' Every extra column gets an entry, empty when unreadable, keyed by column name;
        ' Dictionary.Add throws if two columns share a name.
        For Each column In additionalColumns
            If matRowView.ModelRow.Helper.TryGetString(column.ModelColumn, stringValue) Then
                _additionalData.Add(column.Name, stringValue)
            Else
                _additionalData.Add(column.Name, String.Empty)
            End If
        Next
    End Sub


    ''' <summary>
    ''' The first call seeds the Resolved collections with this record's own type, role and extra
    ''' values, so a record merged with nothing has them still Nothing. Example: type "T1", then Add
    ''' "T1" and Add "T2", gives TypeResolved ["T1", "T2"].
    ''' </summary>
    Friend Sub Add(other As MaterialSeltaDex)
        _quantity += other.Quantity
        _area += other.Area
        If _typeResolved Is Nothing Then
            _typeResolved = New List(Of String)
            _typeResolved.Add(Me.Type)

            _roleResolved = New List(Of String)
            _roleResolved.Add(Me.Role)

            _additionalDataResolved = New Dictionary(Of String, List(Of String))
            For Each pair In _additionalData
                Dim aList As New List(Of String)
                aList.Add(pair.Value)
                _additionalDataResolved.Add(pair.Key, aList)
            Next
        End If
        If Not _typeResolved.Contains(other.Type) Then
            _typeResolved.Add(other.Type)
        End If
        If Not _roleResolved.Contains(other.Role) Then
            _roleResolved.Add(other.Role)
        End If
        For Each pair In other.AdditionalData
            ' Looks up this record's list by the other record's key, so both must have been built
            ' with the same extra column names, or the lookup throws KeyNotFoundException.
            If Not _additionalDataResolved(pair.Key).Contains(pair.Value) Then
                _additionalDataResolved(pair.Key).Add(pair.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses only Class and IfcMaterial, which Equals also compares, so records that Equals calls
    ''' equal always get the same hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return [Class].GetHashCode Xor IfcMaterial.GetHashCode
    End Function

    ''' <summary>
    ''' Fields are compared one by one and the first difference returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj IsNot MaterialSeltaDex Then
            Return False
        End If
        Dim matSeltaDex As MaterialSeltaDex = CType(obj, MaterialSeltaDex)
        If Me.Class <> matSeltaDex.Class Then
            Return False
        End If
        If Me.Structural <> matSeltaDex.Structural Then
            Return False
        End If
        If Me.IfcMaterial <> matSeltaDex.IfcMaterial Then
            Return False
        End If
        If Me.FullName <> matSeltaDex.FullName Then
            Return False
        End If
        If Me.QtyType <> matSeltaDex.QtyType Then
            Return False
        End If
        If Me.Composite <> matSeltaDex.Composite Then
            Return False
        End If
        If Me.EPDNumber <> matSeltaDex.EPDNumber Then
            Return False
        End If
        If Me.Solidity <> matSeltaDex.Solidity Then
            Return False
        End If
        If Me._quantitySuccess <> matSeltaDex._quantitySuccess Then
            Return False
        End If
        ' Windows and doors are equal once the shared fields match, so thickness, type, role and
        ' extra columns are ignored for them and can differ inside a merged group.
        If Me.Class = "Window" OrElse Me.Class = "Door" Then
            Return True
        End If
        If Me.Thickness <> matSeltaDex.Thickness Then
            Return False
        End If
        If Me.Type <> matSeltaDex.Type Then
            Return False
        End If
        If Me.Role <> matSeltaDex.Role Then
            Return False
        End If
        ' Walks only this record's extra columns and indexes the other's dictionary with the same
        ' keys; a key the other lacks throws instead of returning False.
        For Each pair In Me.AdditionalData
            If matSeltaDex.AdditionalData(pair.Key) <> pair.Value Then
                Return False
            End If
        Next

        Return True
    End Function

    Friend ReadOnly Property [Class] As String
        Get
            Return _class
        End Get
    End Property

    Friend ReadOnly Property Structural As Boolean
        Get
            Return _structural
        End Get
    End Property

    Friend ReadOnly Property QuantitySuccess As String
        Get
            Return _quantitySuccess
        End Get
    End Property

    Friend ReadOnly Property IfcMaterial As String
        Get
            Return _ifcMaterial
        End Get
    End Property

    Friend ReadOnly Property FullName As String
        Get
            Return _fullName
        End Get
    End Property

    Friend ReadOnly Property Quantity As Double
        Get
            Return _quantity
        End Get
    End Property

    Friend ReadOnly Property Area As Double
        Get
            Return _area
        End Get
    End Property

    Friend ReadOnly Property QtyType As String
        Get
            Return _qtyType
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Add has been called at least once.
    ''' </summary>
    Friend ReadOnly Property AdditionalDataResolved As Dictionary(Of String, List(Of String))
        Get
            Return _additionalDataResolved
        End Get
    End Property

    Friend ReadOnly Property Composite As Boolean
        Get
            Return _composite
        End Get
    End Property

    Friend ReadOnly Property Thickness As Double
        Get
            Return _thickness
        End Get
    End Property

    Friend ReadOnly Property Type As String
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Add has been called at least once.
    ''' </summary>
    Friend ReadOnly Property RoleResolved As List(Of String)
        Get
            Return _roleResolved
        End Get
    End Property

    Friend ReadOnly Property Role As String
        Get
            ' "NOTDEFINED" reads as empty, and Add and Equals use this property, so a NOTDEFINED
            ' role and an empty role count as the same.
            If _role = "NOTDEFINED" Then
                Return String.Empty
            Else
                Return _role
            End If
        End Get
    End Property


    Friend ReadOnly Property AdditionalData As Dictionary(Of String, String)
        Get
            Return _additionalData
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Add has been called at least once.
    ''' </summary>
    Friend ReadOnly Property TypeResolved As List(Of String)
        Get
            Return _typeResolved
        End Get
    End Property

    Friend ReadOnly Property EPDNumber As String
        Get
            Return _EPDNumber
        End Get
    End Property

    Friend ReadOnly Property Solidity As Double
        Get
            Return _solidity
        End Get
    End Property

    Private _class As String
    Private _structural As Boolean
    Private _ifcMaterial As String
    Private _quantity As Double
    Private _area As Double
    Private _qtyType As String
    Private _composite As Boolean
    Private _thickness As Double
    Private _type As String
    Private _hasBrokenGeometry As Boolean
    Private _quantitySuccess As String
    Private _typeResolved As List(Of String)
    Private _role As String
    Private _roleResolved As List(Of String)
    Private _fullName As String
    Private _additionalData As Dictionary(Of String, String)
    Private _additionalDataResolved As Dictionary(Of String, List(Of String))
    Private _EPDNumber As String
    Private _solidity As Double
End Class
