' Wraps Velocity.Convert in the UnitConverter interface, holding a base unit and a target unit as
' Velocity.Unit values. ConvertFromBase converts from base to target and ConvertToBase converts
' back. Unit names come from Velocity.getName, and an index outside the enum yields an empty
' string.
Namespace Common.Math.Units
Partial Public Class VelocityConverter
    Inherits UnitConverter

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        sourceUnit = CType(baseUnitIndex, Velocity.Unit)
        targetUnit = CType(targetUnitIndex, Velocity.Unit)
    End Sub

    Public Sub New()
        ' The parameterless default converts meters per second to feet per second, while the
        ' one-argument constructor uses the same unit for both.
        Me.New(Velocity.Unit.MetersPerSecond, Velocity.Unit.FeetPerSecond)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return sourceUnit
        End Get
    End Property

    Private targetUnit As Velocity.Unit

    Public Overrides Property TargetIndex() As Integer
        Get
            Return targetUnit
        End Get
        Set(ByVal value As Integer)
            ' A value outside Velocity.Unit is ignored, so the target keeps its previous unit.
            Dim enumDefined As Boolean = [Enum].IsDefined(GetType(Velocity.Unit), value)
            If (Not enumDefined) Then
                Return
            End If
            targetUnit = CType(value, Velocity.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim enumNotDefined As Boolean = Not [Enum].IsDefined(GetType(Velocity.Unit), unitIndex)
        If enumNotDefined Then
            Return String.Empty
        End If

        Return Velocity.getName(CType(unitIndex, Units.Velocity.Unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return Velocity.Convert(value, sourceUnit, targetUnit)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return Velocity.Convert(value, targetUnit, sourceUnit)
    End Function

    Private sourceUnit As Velocity.Unit
End Class
End Namespace
