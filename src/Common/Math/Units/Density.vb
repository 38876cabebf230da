Imports System.Collections.Generic

Namespace Common.Math.Units

''' <summary>
''' Density
''' </summary>
''' <remarks>http://en.wikipedia.org/wiki/Density</remarks>
Public NotInheritable Class Density

    ''' <summary>
    ''' Member order is the index into the factors array in Convert; add or reorder members only
    ''' together with it.
    ''' </summary>
    Public Enum unit
        SG          'Relative density (specific gravity)
        GramsPerCC  'g/cc   - grams per cubic centimeter
        KgPerCubicMeter
        LbsPerCubicFoot 'lbs/ft3
        TonnesPerCubicMeter 't/ m^-3
        TonsPerCubicFoot    't/ft3
    End Enum

    Private Shared mNames As Dictionary(Of Density.unit, String)

    Private Sub New()
        'Block creation of an instance
    End Sub

    ''' <summary>
    ''' Convert between units.
    ''' </summary>
    ''' <param name="from_unit">Convert from this unit</param>
    ''' <param name="to_unit">Convert to this unit</param>
    Public Shared Function Convert( _
        ByVal value As Double, _
        ByVal from_unit As unit, _
        ByVal to_unit As unit _
    ) As Double
        ' Same unit returns the input exactly, with no rounding.
        If from_unit = to_unit Then Return value

        'Factors to grams per cubic centimeter
        Dim factors As Double() = {1, 1, 0.001, 0.01601846, 1, 32.03692289}

        ' Value in g/cc, e.g. 62.4 lbs/ft3 * 0.01601846 = 0.9996, then / 0.001 = 999.6 kg/m3.
        ' Tons/ft3 is 2000 times the lbs/ft3 factor.
        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)

    End Function

    ''' <summary>
    ''' Get the name of a unit.
    ''' </summary>
    ''' <param name="type">Return the name of this unit.</param>
    ''' <returns>Name of a unit.</returns>
    Public Shared Function getName( _
        ByVal type As unit _
    ) As String
        'Is there a Lookup table instance?
        If mNames Is Nothing Then
            ' Built once on first call; every enum member needs an entry or the lookup throws
            ' KeyNotFoundException.
            mNames = New Dictionary(Of unit, String)
            With mNames
                .Add(unit.SG, My.Resources.str_SG)
                .Add(unit.GramsPerCC, My.Resources.str_cc)
                .Add(unit.KgPerCubicMeter, My.Resources.str_kg2)
                .Add(unit.LbsPerCubicFoot, My.Resources.str_lbs_ft)
                .Add(unit.TonnesPerCubicMeter, My.Resources.String43)
                .Add(unit.TonsPerCubicFoot, My.Resources.str_tons_ft)
            End With
        End If
        'Lookup the requested name
        Return mNames(type)
    End Function
End Class
End Namespace
