' Converts pressure values among eight units by way of pascals, and maps each unit to a display
' name. Convert multiplies by the source unit's pascal factor and divides by the target's. getName
' fills a shared dictionary on its first call.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public NotInheritable Class Pressure

        '''<summary>
        '''压力及动载的单位枚举定义
        '''</summary>
        Public Enum unit
            Pascal = 0
            bar = 1
            psi = 2
            kiloPascal = 3
            kiloBar = 4
            gigaPascal = 5
            Atmosphere = 6
            megaPascal = 7
        End Enum

        Private Shared pressure_units As Dictionary(Of unit, String)

        Private Sub New()
        End Sub

        '''<summary>
        '''对指定的压力度量值进行单位转换
        '''</summary>
        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
            Dim num As Double
            If Not (from_unit = to_unit) Then
                ' Pascals per unit, indexed by the enum's numeric value rather than by listed name
                ' order, so kiloBar (4) is 100000000 and megaPascal (7) is 1000000. Example: 1 atm
                ' to kPa gives 101325 / 1000 = 101.325.
                Dim d As Double() = New Double(7) {1, 100000, 6894.757, 1000, 100000000.0, 1000000000.0, 101325, 1000000.0}
                Dim num2 As Double = value * d(CInt(from_unit))
                num = num2 / d(CInt(to_unit))
            Else
                num = value
            End If
            Return num
        End Function

        '''<summary>
        '''获取指定的压力单位类型的名称
        '''</summary>
        Public Shared Function getName([type] As unit) As String
            Dim str As String
            ' Insertion order does not affect lookup. An unlisted value makes the indexer below
            ' throw KeyNotFoundException.
            If pressure_units Is Nothing Then
                pressure_units = New Dictionary(Of unit, String)()
                With pressure_units
                    .Add(unit.Pascal, UnitNames.str_Pa)
                    .Add(unit.bar, UnitNames.str_bar)
                    .Add(unit.psi, UnitNames.str_psi)
                    .Add(unit.kiloPascal, UnitNames.str_kPa)
                    .Add(unit.gigaPascal, UnitNames.str_GPa)
                    .Add(unit.kiloBar, UnitNames.str_kBar)
                    .Add(unit.Atmosphere, UnitNames.str_atm)
                    .Add(unit.megaPascal, UnitNames.str_MPa)
                End With
            End If
            str = pressure_units([type])
            Return str
        End Function
    End Class
End Namespace
