' Converts rates of a fixed quantity per unit volume between a base and a target Volume.Unit, with
' the quantity, labelled by _unitName, left as is. Each direction divides by the Volume.Convert
' factor for one unit, since a per-volume rate shrinks as the volume unit grows.
Namespace Common.Math.Units
Public Class FixedUnitPerVolumeConverter
    Inherits UnitConverter

    Private _baseUnit As Volume.Unit
    Private _targetUnit As Volume.Unit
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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Volume.Unit), value)

            If Not isDefined Then
                Return
            End If

            _targetUnit = CType(value, Volume.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim m As Boolean = Not System.Enum.IsDefined(GetType(Volume.Unit), unitIndex)
        If m Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        ' With _unitName as the numerator, this builds names of the form quantity/volume unit; an
        ' undefined index has already returned an empty string.
        errorMsg = String.Format("{0}/{1}", _unitName, Volume.getName(CType(unitIndex, Volume.Unit)))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return value / Volume.Convert(1, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return value / Volume.Convert(1, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
