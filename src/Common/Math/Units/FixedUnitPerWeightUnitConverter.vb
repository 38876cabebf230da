' Converts rates of a fixed quantity per unit weight between a base and a target Weight.unit,
' keeping the quantity, labelled by _unitName, unchanged. TargetIndex accepts only defined
' Weight.unit values, and both conversion methods divide by the Weight.Convert factor for one
' unit.
Namespace Common.Math.Units
Public Class FixedUnitPerWeightUnitConverter
    Inherits UnitConverter

    Private _baseUnit As Weight.unit
    Private _targetUnit As Weight.unit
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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Weight.unit), value)

            If Not isDefined Then
                Return
            End If

            _targetUnit = CType(value, Weight.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim k As Boolean = Not System.Enum.IsDefined(GetType(Weight.unit), unitIndex)
        If k Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = String.Format("{0}/{1}", _unitName, Weight.getName(CType(unitIndex, Weight.unit)))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return value / Weight.Convert(1, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        ' The reverse direction uses the factor from target to base, so if one target unit equals
        ' 0.5 base units, 4 per target unit becomes 4 / 0.5 = 8 per base unit.
        Return value / Weight.Convert(1, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
