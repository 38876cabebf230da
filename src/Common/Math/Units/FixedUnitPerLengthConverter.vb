' Converts rates of a fixed quantity per unit length between a base and a target Length.Unit,
' while the quantity itself, labelled by _unitName, stays unchanged. Both conversions divide by
' the factor Length.Convert gives for one unit, because a per-length rate scales inversely with
' the length unit.
Namespace Common.Math.Units
Public Class FixedUnitPerLengthConverter
    Inherits UnitConverter

    Private _baseUnit As Length.Unit
    Private _targetUnit As Length.Unit
    Private _unitName As String

    Public Overrides ReadOnly Property BaseIndex As Integer
        Get
            Return _baseUnit
        End Get
    End Property

    Public Overrides Property TargetIndex As Integer
        Get
            Return _targetUnit
        End Get
        Set(ByVal value As Integer)

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Length.Unit), value)

            If Not isDefined Then
                Return
            End If

            _targetUnit = CType(value, Length.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim l As Boolean = Not System.Enum.IsDefined(GetType(Length.Unit), unitIndex)
        If l Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = String.Format("{0}/{1}", _unitName, Length.getName(CType(unitIndex, Length.Unit)))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        ' If one base unit equals 2 target units, Length.Convert returns 2 and a rate of 10 per
        ' base unit becomes 10 / 2 = 5 per target unit.
        Return value / Length.Convert(1, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return value / Length.Convert(1, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
