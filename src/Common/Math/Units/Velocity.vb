' Converts speeds among meters, feet, millimeters and inches per second by way of meters per
' second, and maps each unit to a display name. The name dictionary is shared and built once, on
' the first getName call.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public NotInheritable Class Velocity

        '''<summary>
        '''速度的各种单位枚举定义
        '''</summary>
        Public Enum Unit
            MetersPerSecond = 0
            FeetPerSecond = 1
            MillimetersPerSecond = 2
            InchesPerSecond = 3
        End Enum

        Private Shared velocity_units As Dictionary(Of Unit, String)

        '''<summary>
        '''初始化Velocity类的新实例
        '''</summary>
        Private Sub New()
        End Sub

        '''<summary>
        ''' 对指定的速度度量值进行单位转换
        '''</summary>
        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As Unit, ByVal to_unit As Unit) As Double
            Dim num As Double
            ' When the units are the same, the table is skipped, so no floating-point rounding is
            ' introduced.
            Dim flag As Boolean = from_unit = to_unit
            If flag Then
                num = value
            Else
                ' Meters per second for one of each unit, in enum order. Example: 10 ft/s is 10 *
                ' 0.3048 = 3.048 m/s, and dividing that by 0.001 gives 3048 mm/s.
                Dim coefficients As Double() = {1, 0.3048, 0.001, 0.0254}
                Dim num2 As Double = value * coefficients(CInt(from_unit))
                num = num2 / coefficients(CInt(to_unit))
            End If
            Return num
        End Function

        '''<summary>
        ''' 获取指定的速度单位类型的名称
        '''</summary>
        Public Shared Function getName([type] As Unit) As String
            If velocity_units Is Nothing Then
                velocity_units = New Dictionary(Of Unit, String)()
                With velocity_units
                    .Add(Unit.MetersPerSecond, UnitNames.String71)
                    .Add(Unit.FeetPerSecond, UnitNames.str_ft2)
                    .Add(Unit.MillimetersPerSecond, UnitNames.str_mm1)
                    .Add(Unit.InchesPerSecond, UnitNames.str_in1)
                End With
            End If
            ' A value absent from the dictionary throws KeyNotFoundException.
            Return velocity_units([type])
        End Function
    End Class
End Namespace
