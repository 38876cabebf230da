' Converts angle values between degrees, radians and grade, and looks up a display name for each
' unit. Grade is handled as a slope percentage through tangent and arctangent, not by a linear
' factor; degrees and radians share a linear path that uses degrees as the common base. Names are
' loaded from resources into a shared dictionary on first request. The shared constructor
' validates the license before any member is used.
Imports System.ComponentModel
Namespace Common.Math.Units
''' <summary>
''' Convention used to quantify angles
''' </summary>
''' <remarks></remarks>
<LicenseProvider(GetType(iRingLicenseProvider))> _
Public NotInheritable Class AngleConvention

    ''' <summary>
    ''' Filled lazily by getName and then reused by every later call.
    ''' </summary>
    Private Shared abbr As Dictionary(Of AngleConvention.Unit, String)

    ''' <summary>
    ''' Private so that only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Enum Unit
        Degree
        Radian
        Grade
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As AngleConvention.Unit, ByVal to_unit As AngleConvention.Unit) As Double
        Dim f As Boolean
        If from_unit = to_unit Then
            Return value
        End If
        ' A grade value becomes an angle: atan(value / 100) in radians, then degrees. For example,
        ' 100 grade gives atan(1) = π/4, which is 45 degrees; the linear step below then finishes
        ' the conversion.
        If from_unit = Unit.Grade Then
            value = Convert(System.Math.Atan(value / 100), Unit.Radian, Unit.Degree)
            from_unit = Unit.Degree
        Else
            ' Conversion into grade ends here as tan(angle) × 100, so 45 degrees returns 100.
            ' Grade never reaches the two-entry factor table below.
            f = to_unit = Unit.Grade
            If f Then
                Dim _value As Double = Convert(value, from_unit, Unit.Degree)
                Dim slope As Double = System.Math.Tan(Convert(_value, Unit.Degree, Unit.Radian))
                Return System.Math.Tan(Convert(_value, Unit.Degree, Unit.Radian)) * 100
            End If
        End If
        ' Index 0 is degrees and index 1 is radians, in degrees per unit. For example, 1 radian
        ' times 180/π is about 57.296 degrees, divided by 1.
        Dim factors() As Double = {1, 180 / System.Math.PI}
        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)
    End Function

    ''' <summary>
    ''' Return the full name of the specified unit
    ''' </summary>
    ''' <param name="type">Unit</param>
    ''' <returns>full name</returns>
    ''' <remarks></remarks>
    Public Shared Function getName(ByVal type As AngleConvention.Unit) As String
        If abbr Is Nothing Then
            abbr = New Dictionary(Of AngleConvention.Unit, String)
            With abbr
                .Add(AngleConvention.Unit.Degree, My.Resources.str_degree) 'Degree
                .Add(AngleConvention.Unit.Radian, My.Resources.str_rad) 'Radian
                .Add(AngleConvention.Unit.Grade, My.Resources.str_grade) 'Grade
            End With
        End If
        ' An enum value with no entry makes the dictionary indexer throw KeyNotFoundException.
        Return abbr(type)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(AngleConvention))
    End Sub

End Class
End Namespace
