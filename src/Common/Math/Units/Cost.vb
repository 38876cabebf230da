' Converts prices between the unit a cost is quoted against, guesses that unit from free text, and
' gives each unit a display name. Convert and ParseString keep no state; getName fills a shared
' name table on its first call and reads from it afterwards. The shared constructor checks the
' license before any shared member first runs, so every entry point depends on that check passing.
Imports System.ComponentModel
Imports System.Collections.Generic

Namespace Common.Math.Units
<LicenseProvider(GetType(SimpleLicenseProvider))> Public NotInheritable Class Cost
    Public Enum unit
        costPerKg
        costPerLbs
        costPerMetersDrilled
        costPerFeetDrilled
        costPerHole
        costPerRing
        costPerRingset
        costPerUnit
    End Enum

    ''' <summary>
    ''' Stays Nothing until the first getName call builds it, then is reused for every later lookup.
    ''' </summary>
    Private Shared unitNames As Dictionary(Of unit, String)

    Private Sub New()
    End Sub

    Shared Sub New()
        ' LicenseManager.Validate throws a LicenseException when no valid license is granted;
        ' thrown from a shared constructor, it reaches callers as a TypeInitializationException on
        ' first use of Cost.
        LicenseManager.Validate(GetType(Cost))
    End Sub

    ''' <summary>
    ''' Only four cross-unit pairs are converted; any other pair, such as costPerHole to
    ''' costPerRing, returns value unchanged, the same as converting a unit to itself.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
        If from_unit = to_unit Then
            Return value
        End If

        ' Cost per foot times feet per meter gives cost per meter, so 10 per foot becomes about
        ' 32.81 per meter.
        If from_unit = unit.costPerFeetDrilled AndAlso to_unit = unit.costPerMetersDrilled Then
            Return value * 3.2808399
        End If

        If from_unit = unit.costPerMetersDrilled AndAlso to_unit = unit.costPerFeetDrilled Then
            Return value * 0.3047999995367
        End If

        ' One pound is 0.45359237 kg, so 10 per kg becomes about 4.54 per lb.
        If from_unit = unit.costPerKg AndAlso to_unit = unit.costPerLbs Then
            Return value * 0.45359237
        End If

        If from_unit = unit.costPerLbs AndAlso to_unit = unit.costPerKg Then
            Return value * 2.20462262185
        End If

        Return value
    End Function

    ''' <summary>
    ''' Tests run in a fixed order and the first match wins, all ignoring case; text matching none
    ''' falls back to costPerHole, and a Nothing text throws on the first IndexOf.
    ''' </summary>
    Public Shared Function ParseString(ByVal text As String) As unit
        If text.IndexOf("unreadable-1", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse text.IndexOf("unreadable-2", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Return unit.costPerKg
        End If

        If text.IndexOf("unreadable-3", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse text.IndexOf("unreadable-4", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Return unit.costPerLbs
        End If

        ' The second test compares the whole string rather than searching inside it.
        If text.IndexOf("unreadable-5", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse String.Equals(text, "unreadable-6", StringComparison.InvariantCultureIgnoreCase) Then
            Return unit.costPerMetersDrilled
        End If

        If text.IndexOf("unreadable-7", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse text.IndexOf("unreadable-8", StringComparison.InvariantCultureIgnoreCase) > 0 Then
            Return unit.costPerUnit
        End If

        If text.IndexOf("per hole", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Return unit.costPerHole
        End If

        ' "per Ringset" also contains "per Ring", so it is excluded here and caught by the next
        ' test; "Cost per ringset" therefore yields costPerRingset.
        If text.IndexOf("per Ring", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso text.IndexOf("per Ringset", StringComparison.InvariantCultureIgnoreCase) < 0 Then
            Return unit.costPerRing
        End If

        If text.IndexOf("per Ringset", StringComparison.InvariantCultureIgnoreCase) >= 0 OrElse text.IndexOf("per Teufe", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Return unit.costPerRingset
        End If

        If text.IndexOf("per Unit", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Return unit.costPerUnit
        End If

        Return unit.costPerHole
    End Function

    Public Shared Function getName(ByVal type As unit) As String
        ' The first call adds all eight units, so any defined unit resolves; a value cast from an
        ' undefined integer makes the indexer throw KeyNotFoundException.
        If unitNames Is Nothing Then
            unitNames = New Dictionary(Of unit, String)()
            With unitNames
                .Add(unit.costPerKg, ResourceStrings.str_kg1)
                .Add(unit.costPerMetersDrilled, ResourceStrings.String38)
                .Add(unit.costPerFeetDrilled, ResourceStrings.str_ft1)
                .Add(unit.costPerLbs, ResourceStrings.str_lbs)
                .Add(unit.costPerRing, ResourceStrings.str_ring)
                .Add(unit.costPerHole, ResourceStrings.str_hole)
                .Add(unit.costPerRingset, ResourceStrings.str_ringset)
                .Add(unit.costPerUnit, ResourceStrings.str_unit)
            End With
        End If
        Return unitNames(type)
    End Function

End Class
End Namespace
