' Converts impulse (force × time) values among six units, with newton-seconds as the base. It also
' returns resource-based unit names. A value is scaled into newton-seconds and then out of them,
' so adding a unit means adding an enum member and a factor at the same position. The shared
' constructor validates the license.
Imports System.ComponentModel
Namespace Common.Math.Units
<LicenseProvider(GetType(iRingLicenseProvider))> _
Public NotInheritable Class ForceSecond

    Private Shared abbr As Dictionary(Of ForceSecond.unit, String)

    Private Sub New()
    End Sub

    Public Enum unit
        NewtonSecond
        PoundForceSecond
        PoundalSecond
        kiloNewtonSecond
        MegaNewtonSecond
        GigaNewtonsecond
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As ForceSecond.unit, ByVal to_unit As ForceSecond.unit) As Double
        If from_unit = to_unit Then
            Return value
        End If
        ' Entries are newton-seconds per unit, in enum order. For example, 2 kN·s to MN·s gives 2
        ' × 1000 / 1000000 = 0.002.
        Dim factors() As Double = {1, 4.448222, 0.138255, 1000, 1000000, 1000000000}
        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)
    End Function

    ''' <summary>
    ''' Return the full name of the specified unit
    ''' </summary>
    ''' <param name="type">Unit</param>
    ''' <returns>full name</returns>
    Public Shared Function getName(ByVal type As ForceSecond.unit) As String
        ' Entries are keyed by enum value, so their insertion order does not matter.
        If abbr Is Nothing Then
            abbr = New Dictionary(Of ForceSecond.unit, String)
            With abbr
                .Add(ForceSecond.unit.NewtonSecond, My.Resources.String93) '牛·秒
                .Add(ForceSecond.unit.PoundForceSecond, My.Resources.str_lbf)
                .Add(ForceSecond.unit.PoundalSecond, My.Resources.str_pdl)
                .Add(ForceSecond.unit.MegaNewtonSecond, My.Resources.str_MN)
                .Add(ForceSecond.unit.kiloNewtonSecond, My.Resources.str_kN)
                .Add(ForceSecond.unit.GigaNewtonsecond, My.Resources.str_GN)
            End With
        End If
        Return abbr(type)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(ForceSecond))
    End Sub

End Class
End Namespace
