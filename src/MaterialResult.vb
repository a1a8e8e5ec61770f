' Holds one material result: a class, a material name, an optional thickness, a parsed status, two
' optional numeric values, a details text, a full name and an EPD number. It can link itself back
' to rows of the model's SELTATOR:MAT table. The constructor turns the status text into a
' MaterialResultStatus once. The read-only properties then expose the stored values, and the two
' numeric ones are rounded each time they are read. Name builds a display label. GetRows scans the
' material table for rows that match this result's class and material, optionally narrowed by full
' name and EPD number.
Imports System.Math
Imports Datacubist.Simplebim.Developer
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.DataCube
Imports Datacubist.Simplebim.Developer.Core.DataCube.Query
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.Units


Friend Class MaterialResult
    Private _class As String
    Private _ifcMaterial As String
    Private _fullName As String
    Private _EPDNumber As String
    Private _thickness As Double?
    Private _status As MaterialResultStatus
    Private _absolute As Double?
    Private _byVolume As Double?
    Private _details As String

    ''' <summary>
    ''' status must not be Nothing, because ToUpper is called on it directly. Matching ignores case
    ''' and surrounding spaces, so " success " maps to Success, while any other text, including an
    ''' empty string, becomes Unknown.
    ''' </summary>
    Friend Sub New(ByVal [class] As String, ByVal ifcMaterial As String, ByVal thickness As Double?, ByVal status As String, ByVal absolute As Double?, ByVal byVolume As Double?, ByVal details As String, ByVal fullName As String, ByVal epdNumber As String)
        _class = [class]
        _ifcMaterial = ifcMaterial
        _thickness = thickness
        Select Case status.ToUpper().Trim()
            Case "SUCCESS"
                _status = MaterialResultStatus.Success
            Case "UNIDENTIFIED"
                _status = MaterialResultStatus.Unidentified
            Case "IGNORED"
                _status = MaterialResultStatus.Ignored
            Case Else
                _status = MaterialResultStatus.Unknown
        End Select
        _absolute = absolute
        _byVolume = byVolume
        _details = details
        _fullName = fullName
        _EPDNumber = epdNumber
    End Sub

    ''' <summary>
    ''' Parts are joined with " / ". Thickness is appended only when present, rounded by the
    ''' platform's unit utility for lengthUnit and followed by that unit's symbol. For example,
    ''' class "Wall" and material "Brick" give "Wall / Brick" without a thickness, and "Wall / Brick
    ''' / " plus the rounded value and symbol with one.
    ''' </summary>
    Friend Function Name(ByVal lengthUnit As LengthUnit) As String
        Dim result = $"{[Class]} / {IfcMaterial}"
        If HasThickness Then
            result &= $" / {Core.Application.UnitUtility.GetRoundedValue(Thickness, lengthUnit)}{lengthUnit.UnitSymbol}"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns every SELTATOR:MAT row whose class and material name equal this result's,
    ''' ignoring case. Several rows can match one result. The model must contain the
    ''' SELTATOR:MAT table.
    ''' </summary>
    Friend Function GetRows(ByVal model As Model, ByVal publishIfcQuantities As Boolean, ByVal useEPDNumberAndFullNameTest As Boolean) As RowCollection
        Dim materialClass As String = Nothing
        Dim materialName As String = Nothing

        Dim materialTable = model.Tables.Item("SELTATOR:MAT")
        Dim returnRows = New RowCollection()
        For Each row As Row In materialTable.Rows
            'get SELTATOR:MAT class from row and compare it with the class of result
            If row.Helper.TryGetString("SELTATOR:MAT:BELONGS_TO_CLASS", materialClass) AndAlso materialClass.Equals(Me.Class, StringComparison.OrdinalIgnoreCase) Then
                'get IfcMaterial name from row and compare it with the result IfcMaterial
                If row.Helper.TryGetString("SELTATOR:MAT:MATERIAL_NAME", materialName) AndAlso materialName.Equals(IfcMaterial, StringComparison.OrdinalIgnoreCase) Then
                    Dim fullNameMatched = False
                    Dim EPDNumberMatched = False
                    Dim rowFullName As String = String.Empty
                    Dim rowEPDNumber As String = String.Empty

                    ' With the test enabled, a row passes only when both the full-name check and
                    ' the EPD-number check succeed. Each check succeeds on a case-insensitive
                    ' equal value, or when both the result's value and the row's value are empty
                    ' or Nothing. With the test disabled, both flags are forced true, so class and
                    ' material alone decide.
                    If useEPDNumberAndFullNameTest Then
                        ' read seltaDex® data from prepared table
                        ' if failed try from additional properties table
                        Dim success = row.Helper.TryGetString("SELTATOR:MAT:FULL_NAME_SELTADEX", rowFullName)
                        If Not success Then
                            success = row.Helper.TryGetString("SELTATOR:MAT:ADD:FULL_NAME_SELTADEX", rowFullName)
                        End If
                        If success AndAlso rowFullName.Equals(_fullName, StringComparison.OrdinalIgnoreCase) Then
                            fullNameMatched = True
                        End If
                        ' Covers a result without a full name against a row without one, for
                        ' example _fullName Nothing and rowFullName empty, a pair the Equals test
                        ' above does not match.
                        If String.IsNullOrEmpty(_fullName) AndAlso String.IsNullOrEmpty(rowFullName) Then fullNameMatched = True

                        success = row.Helper.TryGetString("SELTATOR:MAT:EPDNUMBER", rowEPDNumber)
                        If Not success Then
                            success = row.Helper.TryGetString("SELTATOR:MAT:ADD:EPD_NUMBER", rowEPDNumber)
                        End If
                        If success AndAlso rowEPDNumber.Equals(_EPDNumber, StringComparison.OrdinalIgnoreCase) Then
                            EPDNumberMatched = True
                        End If
                        ' Same empty-on-both-sides rule as for the full name, applied to the EPD
                        ' number.
                        If String.IsNullOrEmpty(_EPDNumber) AndAlso String.IsNullOrEmpty(rowEPDNumber) Then EPDNumberMatched = True
                    Else
                        fullNameMatched = True
                        EPDNumberMatched = True
                    End If
                    If fullNameMatched Then
                        If EPDNumberMatched Then
                            returnRows.Add(row)
                        End If
                    End If
                End If
            End If
        Next
        Return returnRows
    End Function

    Friend ReadOnly Property [Class] As String
        Get
            Return _class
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

    Friend ReadOnly Property EPDNumber As String
        Get
            Return _EPDNumber
        End Get
    End Property

    Friend ReadOnly Property HasThickness As Boolean
        Get
            Return _thickness.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Reading this throws when no thickness is stored, so check HasThickness first.
    ''' </summary>
    Friend ReadOnly Property Thickness As Double
        Get
            Return _thickness.Value
        End Get
    End Property

    Friend ReadOnly Property Status As MaterialResultStatus
        Get
            Return _status
        End Get
    End Property

    Friend ReadOnly Property HasAbsolute As Boolean
        Get
            Return _absolute.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Rounded to a whole number with .NET's default midpoint-to-even rule, so 2.5 reads as 2 and
    ''' 3.5 as 4. An empty value throws, so check HasAbsolute first.
    ''' </summary>
    Friend ReadOnly Property Absolute As Double
        Get
            Return Math.Round(_absolute.Value, 0)
        End Get
    End Property

    Friend ReadOnly Property HasByVolume As Boolean
        Get
            Return _byVolume.HasValue
        End Get
    End Property

    ''' <summary>
    ''' Same rounding as Absolute. Check HasByVolume first.
    ''' </summary>
    Friend ReadOnly Property ByVolume As Double
        Get
            Return Math.Round(_byVolume.Value, 0)
        End Get
    End Property

    Friend ReadOnly Property Details As String
        Get
            Return _details
        End Get
    End Property
End Class
