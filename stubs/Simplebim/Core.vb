' Stand-in for the host's API (Datacubist.Simplebim.Developer.Core): module contracts, configuration,
' application services and units. Only what the add-on calls; the host itself is not rebuilt.
Imports Datacubist.Simplebim.Developer.Core.Units

Namespace Datacubist.Simplebim.Developer.Core

    Public Interface IDescribable
        ReadOnly Property Guid As Guid
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property Image As Bitmap
    End Interface

    Public Interface IUsable
        ReadOnly Property Enabled As Boolean
    End Interface

    Public Interface IWithModuleConfiguration
        ReadOnly Property Configuration As ModuleConfiguration
    End Interface

    ''' <summary>Keys with optional values, in the order they were added; keys ignore case.</summary>
    Public Class ModuleConfiguration
        Inherits Dictionary(Of String, String)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Overloads Sub Add(key As String)
            MyBase.Add(key, Nothing)
        End Sub
    End Class

    ''' <summary>Application services of the host: reports go to the console.</summary>
    Public NotInheritable Class Application

        Public Shared ReadOnly Property Progress As New ProgressReporter

        Public Shared Sub ReportDebug(message As String)
            Console.WriteLine("[debug] " & message)
        End Sub

        Public Shared Sub ReportError(message As String)
            Console.WriteLine("[error] " & message)
        End Sub

        Public Shared Function BitmapToIcon(image As Bitmap) As Icon
            Return Icon.FromHandle(image.GetHicon())
        End Function

        Public Class ProgressReporter
            Private _info As String

            Public Property Info As String
                Get
                    Return _info
                End Get
                Set(value As String)
                    If value <> _info Then Console.WriteLine("[progress] " & value)
                    _info = value
                End Set
            End Property

            Public Property CurrentPosition As Integer

            Public Sub Forward(steps As Integer)
                CurrentPosition += steps
            End Sub
        End Class

        ''' <summary>Converts between units of one kind by their scale, rounds and formats.</summary>
        Public NotInheritable Class UnitUtility
            Public Shared Function ConvertMeasureValue(value As Double, fromUnit As UnitBase, toUnit As UnitBase) As Double
                Return value * fromUnit.Scale / toUnit.Scale
            End Function

            ''' <summary>Millimetres show whole numbers, metres three decimals.</summary>
            Public Shared Function GetRoundedValue(value As Double, unit As UnitBase) As Double
                Return Math.Round(value, Math.Max(0, 3 + CInt(Math.Log10(UnitBase.PrefixFactor(unit.Prefix)))))
            End Function

            Public Shared Function MeasureValueString(value As Double, unit As UnitBase) As String
                Return $"{GetRoundedValue(value, unit)} {unit.UnitSymbol}"
            End Function
        End Class
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.Units

    Public Enum DimensionalUnitName
        [Default]
        Milli
        Centi
        Deci
        Kilo
    End Enum

    Public Enum UnitType
        Length = 1
        Area = 2
        Volume = 3
    End Enum

    ''' <summary>A metric unit: a prefix applied to the metre, square metre or cubic metre.</summary>
    Public MustInherit Class UnitBase
        Public ReadOnly Property UnitType As UnitType
        Public ReadOnly Property Prefix As DimensionalUnitName

        Protected Sub New(unitType As UnitType, prefix As DimensionalUnitName)
            Me.UnitType = unitType
            Me.Prefix = prefix
        End Sub

        Public Shared Function PrefixFactor(prefix As DimensionalUnitName) As Double
            Return {1, 0.001, 0.01, 0.1, 1000}(prefix)
        End Function

        Public ReadOnly Property Scale As Double
            Get
                Return Math.Pow(PrefixFactor(Prefix), UnitType)
            End Get
        End Property

        Public ReadOnly Property UnitSymbol As String
            Get
                Return {"m", "mm", "cm", "dm", "km"}(Prefix) & {"", "", "²", "³"}(UnitType)
            End Get
        End Property

        Public Shared Function Create(unitType As UnitType, prefix As DimensionalUnitName) As UnitBase
            Select Case unitType
                Case UnitType.Length : Return New LengthUnit(prefix)
                Case UnitType.Area : Return New AreaUnit(prefix)
                Case Else : Return New VolumeUnit(prefix)
            End Select
        End Function
    End Class

    Public Class LengthUnit
        Inherits UnitBase
        Public Sub New(prefix As DimensionalUnitName)
            MyBase.New(UnitType.Length, prefix)
        End Sub
    End Class

    Public Class AreaUnit
        Inherits UnitBase
        Public Sub New(prefix As DimensionalUnitName)
            MyBase.New(UnitType.Area, prefix)
        End Sub
    End Class

    Public Class VolumeUnit
        Inherits UnitBase
        Public Sub New(prefix As DimensionalUnitName)
            MyBase.New(UnitType.Volume, prefix)
        End Sub
    End Class

End Namespace
