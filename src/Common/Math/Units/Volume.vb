' Converts volumes among cubic meters, cubic feet and cubic centimeters through a table of factors
' in cubic meters, and supplies each unit's display name from a shared dictionary filled on the
' first request.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public NotInheritable Class Volume

        '''<summary>
        '''体积的单位枚举定义
        ''' </summary>
        Public Enum Unit
            CubicMeters = 0
            CubicFeet = 1
            CubicCentimeters = 2
        End Enum

        Private Shared volume_units As Dictionary(Of Unit, String)

        '''<summary>
        '''初始化Volume类的新实例
        ''' </summary>
        Private Sub New()
        End Sub

        '''<summary>
        '''对指定的体积度量值进行单位转换
        ''' </summary>
        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As Unit, ByVal to_unit As Unit) As Double
            Dim num As Double
            Dim flag As Boolean = from_unit = to_unit
            ' Identical units bypass the factors and return the value as given.
            If Not flag Then
                ' Cubic meters per unit, in enum order. Example: 1 ft³ to cm³ is 0.028316847 /
                ' 0.000001 = 28316.847. An enum value above 2 raises an index error here.
                Dim coeffs As Double() = {1, 0.028316847, 0.000001}
                Dim num2 As Double = value * coeffs(CInt(from_unit))
                num = num2 / coeffs(CInt(to_unit))
            Else
                num = value
            End If
            Return num
        End Function

        Public Shared Function getName([type] As Unit) As String
            Dim str As String
            If volume_units Is Nothing Then
                volume_units = New Dictionary(Of Unit, String)()
                With volume_units
                    .Add(Unit.CubicMeters, UnitNames.String75)
                    .Add(Unit.CubicFeet, UnitNames.str_ft3)
                    .Add(Unit.CubicCentimeters, UnitNames.str_cc2)
                End With
            End If
            ' Throws KeyNotFoundException for any value not added above.
            str = volume_units([type])
            Return str
        End Function
    End Class
End Namespace
