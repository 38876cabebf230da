' Wraps Temperature.Convert in the UnitConverter interface, holding a base unit and a target unit
' as Temperature.unit values. ConvertFromBase converts from base to target and ConvertToBase
' converts back, so for a fixed pair the two calls reverse each other. After construction, only
' the target can change, through TargetIndex.
Namespace Common.Math.Units
Partial Public Class TemperatureConverter
    Inherits UnitConverter

    ''' <summary>
    ''' UnitConverter.ReadUnitConverterFromStream calls this two-integer signature through
    ''' Activator, passing the base index first and then the target index. The indices are cast
    ''' without the enum check that the TargetIndex setter applies.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        sourceUnit = CType(baseUnitIndex, Temperature.unit)
        targetUnit = CType(targetUnitIndex, Temperature.unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return sourceUnit
        End Get
    End Property

    Private targetUnit As Temperature.unit

    Public Overrides Property TargetIndex() As Integer
        Get
            Return targetUnit
        End Get
        Set(ByVal value As Integer)
            ' An index outside the enum is ignored, and the previous target stays in effect.
            If (Not [Enum].IsDefined(GetType(Temperature.unit), value)) Then
                Return
            End If
            targetUnit = CType(value, Temperature.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim enumNotDefined As Boolean = Not [Enum].IsDefined(GetType(Temperature.unit), unitIndex)
        If enumNotDefined Then
            Return String.Empty
        End If
        Return Temperature.getName(CType(unitIndex, Units.Temperature.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return Temperature.Convert(value, sourceUnit, targetUnit)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return Temperature.Convert(value, targetUnit, sourceUnit)
    End Function

    Private sourceUnit As Temperature.unit
End Class
End Namespace
