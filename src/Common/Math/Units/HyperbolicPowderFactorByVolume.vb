' Converts hyperbolic powder factor values between kilograms per cubic metre and pounds per cubic
' foot, and supplies display names for both units. The shared constructor takes the pound factor
' once from Density, so this type's numbers follow Density's factor table.
Imports System.Collections.Generic

Namespace Common.Math.Units

''' <summary>
''' HPF (Hyperbolic Powder Factor):  Units of Hyperbolic Energy / volume
''' </summary>
''' <remarks>http://en.wikipedia.org/wiki/Powder_factor</remarks>
Public NotInheritable Class HyperbolicPowderFactorByVolume

    Public Enum unit
        KgPerCubicMeter
        LbsPerCubicFoot 'lbs/ft3
    End Enum

    Private Shared mLbsPerCubicFootFactor As Double

    Private Shared mNames As Dictionary(Of unit, String)

    Shared Sub New()
        ' 1 lb/ft3 becomes 0.01601846 g/cc, and then 0.01601846 / 0.001 = 16.01846 kg/m3.
        mLbsPerCubicFootFactor = Density.Convert(1, Density.unit.LbsPerCubicFoot, Density.unit.KgPerCubicMeter)
    End Sub

    Private Sub New()
        'Block creation of an instance
    End Sub

    Public Shared Function Convert( _
        ByVal value As Double, _
        ByVal from_unit As unit, _
        ByVal to_unit As unit _
    ) As Double

        Dim convert_sameunit As Boolean = from_unit = to_unit
        If convert_sameunit Then
            Return value
        End If

        ' The array is indexed by enum ordinal, so its order must match the unit enum. For
        ' example, 2 lbs/ft3 gives 2 * 16.01846 / 1 = 32.03692 kg/m3.
        Dim factors As Double() = {1, mLbsPerCubicFootFactor}

        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)
    End Function

    Public Shared Function getName( _
        ByVal type As unit _
    ) As String

        ' The names are built on the first request, and an undefined unit makes the later lookup
        ' throw KeyNotFoundException.
        Dim mustInitialize As Boolean = mNames Is Nothing

        If mustInitialize Then
            mNames = New Dictionary(Of unit, String)
            With mNames
                .Add(unit.KgPerCubicMeter, My.Resources.str_kg2)
                .Add(unit.LbsPerCubicFoot, My.Resources.str_lbs_ft)
            End With
        End If

        'Lookup the requested name
        Return mNames(type)
    End Function
End Class
End Namespace
