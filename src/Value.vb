' Wraps one Simplebim data-model cell so callers can read it as a number or as text, test two
' values for equality, and sort them. The single cell reference is set once by the constructor and
' may be Nothing, which stands for an empty value. Each method checks for that empty case first.
' Numeric readers accept measure, double and integer cell values and fall back to a sentinel for
' anything else. Hashing and equality look at the cell's value. Ordering compares numbers only.
Imports Datacubist.Simplebim.Developer.Core.Application
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.Columns

Public Class Value
    Implements IComparable(Of Value)

    ''' <summary>
    ''' Nothing here means "empty". Every method tests for it before touching the cell's Value or
    ''' Column.
    ''' </summary>
    Private _cell As Cell

    Public Sub New(ByVal cell As Cell)
        _cell = cell
    End Sub

    Public Function IsEmpty() As Boolean
        Return _cell Is Nothing
    End Function

    ''' <summary>
    ''' Text returned by both string getters when the cell is missing or holds no measure, double or
    ''' integer value.
    ''' </summary>
    Friend Const STR_NoValue As String = "<No Value>"

#Region "Gets"
    ''' <summary>
    ''' Integer values are widened to Double. Empty cells and non-numeric values such as strings or
    ''' booleans return Double.MinValue, so a caller cannot tell a stored Double.MinValue from "no
    ''' number".
    ''' </summary>
    Public Function GetDoubleValue() As Double
        If _cell Is Nothing Then
            Return Double.MinValue
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Return (DirectCast(_cell.Value, MeasureValue)).Value
        ElseIf TypeOf _cell.Value Is DoubleValue Then
            Return (DirectCast(_cell.Value, DoubleValue)).Value
        ElseIf TypeOf _cell.Value Is IntegerValue Then
            Return (DirectCast(_cell.Value, IntegerValue)).Value
        Else
            Return Double.MinValue
        End If
    End Function

    ''' <summary>
    ''' Formats the raw number with its default ToString, which follows the current culture and adds
    ''' no unit. For example, a measure of 2.5 yields "2.5" with an invariant-style culture.
    ''' </summary>
    Public Function GetValueAsString() As String
        If _cell Is Nothing Then
            Return STR_NoValue
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Return (DirectCast(_cell.Value, MeasureValue)).Value.ToString
        ElseIf TypeOf _cell.Value Is DoubleValue Then
            Return (DirectCast(_cell.Value, DoubleValue)).Value.ToString
        ElseIf TypeOf _cell.Value Is IntegerValue Then
            Return (DirectCast(_cell.Value, IntegerValue)).Value.ToString
        Else
            Return STR_NoValue
        End If
    End Function

    ''' <summary>
    ''' Differs from GetValueAsString only for measure values, which are formatted with the column's
    ''' unit through UnitUtility. The precondition is that a MeasureValue cell sits in a
    ''' MeasureValueColumn, because the column cast is unconditional.
    ''' </summary>
    Public Function GetValueAsUIString() As String
        If _cell Is Nothing Then
            Return STR_NoValue
        End If
        If TypeOf _cell.Value Is MeasureValue Then
            Return UnitUtility.MeasureValueString((DirectCast(_cell.Value, MeasureValue).Value), DirectCast(_cell.Column, MeasureValueColumn).Unit)
        ElseIf TypeOf _cell.Value Is DoubleValue Then
            Return (DirectCast(_cell.Value, DoubleValue)).Value.ToString
        ElseIf TypeOf _cell.Value Is IntegerValue Then
            Return (DirectCast(_cell.Value, IntegerValue)).Value.ToString
        Else
            Return STR_NoValue
        End If
    End Function
#End Region

#Region "Equals"
    ''' <summary>
    ''' Hashes the underlying primitive rather than the wrapper object. Empty values and unlisted
    ''' value types all hash to 0, which only causes collisions, not mismatches.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If _cell Is Nothing Then
            Return 0
        End If
        If TypeOf _cell.Value Is StringValue Then
            Return DirectCast(_cell.Value, StringValue).Value.GetHashCode
        ElseIf TypeOf _cell.Value Is DoubleValue Then
            Return DirectCast(_cell.Value, DoubleValue).Value.GetHashCode
        ElseIf TypeOf _cell.Value Is MeasureValue Then
            Return DirectCast(_cell.Value, MeasureValue).Value.GetHashCode
        ElseIf TypeOf _cell.Value Is IntegerValue Then
            Return DirectCast(_cell.Value, IntegerValue).Value.GetHashCode
        ElseIf TypeOf _cell.Value Is BooleanValue Then
            Return DirectCast(_cell.Value, BooleanValue).Value.GetHashCode
        ElseIf TypeOf _cell.Value Is LogicalValue Then
            Return DirectCast(_cell.Value, LogicalValue).Value.GetHashCode
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Two empty Values are equal, and an empty Value never equals a filled one. Otherwise the
    ''' result is whatever the cell values' own Equals returns.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is Value) Then
            Return False
        End If

        Dim cmp As Value = DirectCast(obj, Value)

        If _cell Is Nothing AndAlso cmp._cell Is Nothing Then
            Return True
        End If
        If _cell Is Nothing Then
            Return False
        End If
        If cmp._cell Is Nothing Then
            Return False
        End If
        If Not (_cell.Value.Equals(cmp._cell.Value)) Then
            Return False
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Nothing and empty Values sort before filled ones. For example, comparing against Nothing
    ''' returns 1. Only cells in Number columns are ordered, so 2.5 against 4.0 gives -1. Every
    ''' other column type returns 0 and sorts as equal.
    ''' </summary>
    Public Function CompareTo(other As Value) As Integer Implements IComparable(Of Value).CompareTo
        If other Is Nothing Then
            Return 1
        End If
        If _cell Is Nothing AndAlso other._cell Is Nothing Then
            Return 0
        End If
        If _cell Is Nothing Then
            Return -1
        End If
        If other._cell Is Nothing Then
            Return 1
        End If
        ' Only this cell's column type is checked, yet both values are cast to DoubleValue, so the
        ' other cell must also hold a DoubleValue.
        If _cell.Column.ColumnType = ColumnType.Number Then
            Return DirectCast(_cell.Value, DoubleValue).Value.CompareTo(DirectCast(other._cell.Value, DoubleValue).Value)
        End If

        Return 0
    End Function

End Class
