' Wraps Time.Convert in the UnitConverter interface, holding a base unit and a target unit as
' Time.unit values. ConvertFromBase converts from base to target and ConvertToBase converts back.
' This converter also reports its enum type through GetUnitType, where the base class returns
' Nothing.
Namespace Common.Math.Units

Partial Public Class TimeConverter
    Inherits UnitConverter

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        sourceUnit = CType(baseUnitIndex, Time.unit)
        targetUnit = CType(targetUnitIndex, Time.unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    ''' <summary>
    ''' The default is millisecond to millisecond, so both conversions return their input unchanged
    ''' until TargetIndex is set to another unit.
    ''' </summary>
    Public Sub New()
        Me.New(Time.unit.millisecond, Time.unit.millisecond)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return sourceUnit
        End Get
    End Property

    Private targetUnit As Time.unit

    Public Overrides Property TargetIndex() As Integer
        Get
            Return targetUnit
        End Get
        Set(ByVal value As Integer)
            ' An index that is not a Time.unit member is ignored, and the current target is kept.
            If (Not [Enum].IsDefined(GetType(Time.unit), value)) Then
                Return
            End If
            targetUnit = CType(value, Time.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim enumNotDefined As Boolean = Not [Enum].IsDefined(GetType(Time.unit), unitIndex)

        If enumNotDefined Then
            Return String.Empty
        End If

        Return Time.getName(CType(unitIndex, Time.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Dim convert = Time.Convert(value, sourceUnit, targetUnit)
        Return convert
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Dim convert = Time.Convert(value, targetUnit, sourceUnit)
        Return convert
    End Function

    Private sourceUnit As Time.unit

    ''' <summary>
    ''' Callers can pass this to UnitConverter.GetUnitConverterIndex only if they map it themselves,
    ''' because the table there holds converter types and not enum types.
    ''' </summary>
    Public Overrides Function GetUnitType() As Type
        Return GetType(Time.unit)
    End Function
End Class

End Namespace
