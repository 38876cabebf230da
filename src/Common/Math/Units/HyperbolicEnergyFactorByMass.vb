Imports System.Collections.Generic

Namespace Common.Math.Units

''' <summary>
''' Energy per mass (J/kg): Units of Hyperbolic Energy Factor which is a Hyperbolic Energy / mass
''' </summary>
''' <remarks>http://en.wikipedia.org/wiki/Specific_energy</remarks>
Public NotInheritable Class HyperbolicEnergyFactorByMass

    ''' <summary>
    ''' Member order indexes the factors array in Convert.
    ''' </summary>
    Public Enum unit
        MJPerTonne  'Megajoules
        kcalPerTon
    End Enum

    Private Shared mKcalPerTonFactor As Double

    Private Shared mNames As Dictionary(Of unit, String)

    Shared Sub New()
        ' MJ/tonne in one kcal/ton, taken from WeightEnergy so both classes use the same factor.
        mKcalPerTonFactor = WeightEnergy.Convert(1, WeightEnergy.unit.kcalPerTon, WeightEnergy.unit.MJPerTonne)
    End Sub

    Private Sub New()
        'Block creation of an instance
    End Sub

    Public Shared Function Convert( _
        ByVal value As Double, _
        ByVal from_unit As unit, _
        ByVal to_unit As unit _
    ) As Double

        If from_unit = to_unit Then Return value

        'MJ per tonne = 1
        Dim factors As Double() = {1, mKcalPerTonFactor}

        ' Multiplying gives MJ/tonne; dividing by the target factor gives the target unit.
        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)

    End Function

    Public Shared Function getName( _
        ByVal type As unit _
    ) As String

        'Is there a Lookup table instance?
        If mNames Is Nothing Then
            ' Built once on first call; each enum member needs an entry or the lookup throws.
            mNames = New Dictionary(Of unit, String)
            With mNames
                .Add(unit.MJPerTonne, My.Resources.str_MJ_tonne)
                .Add(unit.kcalPerTon, My.Resources.str_kcal_ton)
            End With
        End If

        'Lookup the requested name
        Return mNames(type)
    End Function
End Class
End Namespace
