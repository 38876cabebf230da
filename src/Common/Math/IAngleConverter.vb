' Converts angles between numbers and text, each way optionally under the dump convention; Format
' can take a rounding provider or skip rounding, while FormatDecimal sets significant digits and
' trailing zeros explicitly.
Imports ZaltaLor.Common.Math.Geometry


Namespace Common.Math
    Public Interface IAngleConverter

        Function Format(ByVal value As Double, Optional ByVal IsDumpConvention As Boolean = False, Optional ByVal roundingProvider As Rounding = Nothing, Optional ByVal IgnoreRounding As Boolean = False) As String
        Function Parse(ByVal value As String, Optional ByVal IsDumpConvention As Boolean = False) As Double
        Function FormatDecimal(ByVal value As Double, ByVal IsDumpConvention As Boolean, ByVal number_of_significant_digits As Integer, ByVal show_trailing_zeros As Boolean) As String

    End Interface
End Namespace
