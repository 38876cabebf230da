' Converts durations between seconds and milliseconds through a factor table based on seconds, and
' gives each unit a display name from a shared dictionary built on first use.
Imports UnitNames = aa.Strings

Namespace Common.Math.Units

    Public Class Time

        '''<summary>
        '''时间的单位枚举类型
        '''</summary>
        Public Enum unit
            second = 0
            millisecond = 1
        End Enum

        Private Shared time_units As Dictionary(Of unit, String)

        '''<summary>
        '''初始化Time类的新实例
        '''</summary>
        Public Sub New()
        End Sub

        '''<summary>
        '''将其它单位的时间度量转换为秒单位的度量值
        '''</summary>
        Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
            Dim graph As Double
            If from_unit = to_unit Then
                graph = value
            Else
                ' Seconds per unit, by enum value. Any pair is handled, not only conversion to
                ' seconds: 1500 ms becomes 1500 * 0.001 = 1.5 s, and 2 s becomes 2 / 0.001 = 2000
                ' ms.
                Dim coefficients As Double() = New Double(1) {1.0, 0.001}
                Dim basevalue As Double = value * coefficients(CInt(from_unit))
                graph = basevalue / coefficients(CInt(to_unit))
            End If
            Return graph
        End Function

        '''<summary>
        '''获取指定时间单位类型的名称
        '''</summary>
        Public Shared Function getName([type] As unit) As String
            If time_units Is Nothing Then
                time_units = New Dictionary(Of unit, String)()
                With time_units
                    .Add(unit.second, UnitNames.String85)
                    .Add(unit.millisecond, UnitNames.str_ms)
                End With
            End If
            ' Throws KeyNotFoundException for a value outside the two entries.
            Return time_units([type])
        End Function
    End Class
End Namespace
