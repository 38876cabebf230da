' Adapts the shared Density conversions to the UnitConverter contract. It holds a base unit and a
' target unit as Density.unit values and passes them to Density.Convert in one order or the other.
' The base stays fixed after construction, while the target can change later through TargetIndex.
Namespace Common.Math.Units
Partial Public Class DensityConverter
    Inherits UnitConverter

    Private mBaseIndex, mTargetIndex As Density.unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        mBaseIndex = CType(baseUnitIndex, Density.unit)
        mTargetIndex = CType(targetUnitIndex, Density.unit)
    End Sub

    Public Sub New()
        ' GramsPerCC and SG both have factor 1 in Density.Convert, so this default pair returns
        ' values numerically unchanged; 2.5 stays 2.5.
        Me.New(Density.unit.GramsPerCC, Density.unit.SG)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return mBaseIndex
        End Get
    End Property

    Public Overrides Property TargetIndex() As Integer
        Get
            Return mTargetIndex
        End Get
        Set(ByVal value As Integer)
            ' An undefined index such as 9 is ignored, and the previous target is kept.
            If Not System.Enum.IsDefined(GetType(Density.unit), value) Then Return
            mTargetIndex = DirectCast(value, Density.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        If Not System.Enum.IsDefined(GetType(Density.unit), unitIndex) Then
            Return String.Empty
        End If

        Return Density.getName(DirectCast(unitIndex, Density.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return Density.Convert(value, mBaseIndex, mTargetIndex)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return Density.Convert(value, mTargetIndex, mBaseIndex)
    End Function

End Class

End Namespace
