' Converts temperatures between Celsius and Fahrenheit with the linear formulas, and maps each
' unit to a display name held in a shared dictionary built on first use.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public NotInheritable Class Temperature

        '''<summary>
        '''温度单位枚举定义
        '''</summary>
        Public Enum unit
            Celsius = 0
            Farenheit = 1
        End Enum

        Private Shared temperature_units As Dictionary(Of unit, String)

        '''<summary>
        '''初始化Temperature类的新实例
        '''</summary>
        Private Sub New()
        End Sub

        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
            Dim num As Double
            If from_unit = to_unit Then
                num = value
            ElseIf from_unit = unit.Celsius AndAlso to_unit = unit.Farenheit Then
                ' Example: 100 °C gives 1.8 * 100 + 32 = 212 °F.
                num = (1.8 * value) + 32
            ElseIf from_unit = unit.Farenheit AndAlso to_unit = unit.Celsius Then
                ' The factor is 5/9, so 212 °F gives (212 - 32) * 5/9 = 100 °C.
                num = 0.5555555555555556 * (value - 32)
            Else
                ' Reached only for integers cast to the enum that are neither defined value,
                ' because every defined pair is handled above.
                Throw New ArgumentException("Unsupported temperature conversion.")
            End If
            Return num
        End Function

        Public Shared Function getName([type] As unit) As String
            Dim str As String
            If temperature_units Is Nothing Then
                temperature_units = New Dictionary(Of unit, String)()
                With temperature_units
                    .Add(unit.Celsius, UnitNames.String68)
                    .Add(unit.Farenheit, UnitNames.String69)
                End With
            End If
            str = temperature_units([type])
            Return str
        End Function
    End Class
End Namespace
