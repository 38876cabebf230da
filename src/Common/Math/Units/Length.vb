' Converts lengths between millimeters, meters, inches and feet, and supplies a short and a full
' display name for each unit. Convert scales the value into millimeters and then out to the target
' unit, using a table indexed by the enum's numeric value. The two name lookups each build their
' own shared dictionary on the first call and reuse it afterwards.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public NotInheritable Class Length

        Public Enum Unit
            Millimeters = 0
            Meters = 1
            Inches = 2
            Feet = 3
        End Enum

        Private Shared length_units As Dictionary(Of Unit, String)
        Private Shared length_units_fullname As Dictionary(Of Unit, String)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Equal units return the input unchanged. Otherwise an enum value outside 0 to 3 raises an
        ''' index error.
        ''' </summary>
        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As Unit, ByVal to_unit As Unit) As Double
            Dim num As Double
            Dim flag As Boolean = from_unit = to_unit
            If flag Then
                num = value
            Else
                ' Millimeters per unit, in enum order. Example: 2 ft to inches is 2 * 304.8 =
                ' 609.6 mm, then 609.6 / 25.4 = 24.
                Dim coefficients As Double() = {1, 1000, 25.4, 304.8}
                Dim num2 As Double = value * coefficients(CInt(from_unit))
                num = num2 / coefficients(CInt(to_unit))
            End If
            Return num
        End Function

        Public Shared Function getName([type] As Unit) As String
            Dim str As String
            If length_units Is Nothing Then
                length_units = New Dictionary(Of Unit, String)()
                With length_units
                    .Add(Unit.Millimeters, UnitNames.str_mm)
                    .Add(Unit.Meters, UnitNames.String38)
                    .Add(Unit.Inches, UnitNames.str_in)
                    .Add(Unit.Feet, UnitNames.str_ft1)
                End With
            End If
            ' Throws KeyNotFoundException for any value not added above.
            str = length_units([type])
            Return str
        End Function

        Public Shared Function getFullName([type] As Unit) As String
            Dim value As String
            If length_units_fullname Is Nothing Then
                length_units_fullname = New Dictionary(Of Unit, String)()
                Dim dictionary As Dictionary(Of Unit, String) = length_units_fullname
                dictionary.Add(Unit.Millimeters, UnitNames.str_Millimeters)
                dictionary.Add(Unit.Meters, UnitNames.str_Meters)
                dictionary.Add(Unit.Inches, UnitNames.str_Inches)
                dictionary.Add(Unit.Feet, UnitNames.str_Feet)
            End If
            value = length_units_fullname([type])
            Return value
        End Function
    End Class
End Namespace
