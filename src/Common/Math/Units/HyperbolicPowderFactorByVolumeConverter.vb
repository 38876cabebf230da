' Exposes HyperbolicPowderFactorByVolume through the UnitConverter interface, with a base unit
' fixed at construction and a target unit that callers may change. ConvertFromBase goes from base
' to target and ConvertToBase goes back. Applying one after the other returns the starting value,
' apart from rounding.
Namespace Common.Math.Units
Partial Public Class HyperbolicPowderFactorByVolumeConverter
    Inherits UnitConverter

    Private mBaseIndex, mTargetIndex As HyperbolicPowderFactorByVolume.unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        mBaseIndex = CType(baseUnitIndex, HyperbolicPowderFactorByVolume.unit)
        mTargetIndex = CType(targetUnitIndex, HyperbolicPowderFactorByVolume.unit)
    End Sub

    Public Sub New()
        ' With this default pair, ConvertFromBase(32.03692) gives 32.03692 / 16.01846 = 2 lbs/ft3.
        Me.New(HyperbolicPowderFactorByVolume.unit.KgPerCubicMeter, HyperbolicPowderFactorByVolume.unit.LbsPerCubicFoot)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        ' Equal base and target make Convert return its input early.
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
            ' Values outside the enum, such as 2 or -1, are ignored and the current target stays.
            If Not System.Enum.IsDefined(GetType(HyperbolicPowderFactorByVolume.unit), value) Then Return
            mTargetIndex = DirectCast(value, HyperbolicPowderFactorByVolume.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        ' Returns an empty string rather than letting the name lookup throw on a missing key.
        If Not System.Enum.IsDefined(GetType(HyperbolicPowderFactorByVolume.unit), unitIndex) Then
            Return String.Empty
        End If

        Return HyperbolicPowderFactorByVolume.getName(DirectCast(unitIndex, HyperbolicPowderFactorByVolume.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return HyperbolicPowderFactorByVolume.Convert(value, mBaseIndex, mTargetIndex)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return HyperbolicPowderFactorByVolume.Convert(value, mTargetIndex, mBaseIndex)
    End Function

End Class
End Namespace
