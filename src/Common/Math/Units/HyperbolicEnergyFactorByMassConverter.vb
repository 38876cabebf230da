' Wraps the HyperbolicEnergyFactorByMass conversions as a UnitConverter with a fixed base unit and
' a changeable target unit. Conversions go through HyperbolicEnergyFactorByMass.Convert. That
' class's shared constructor takes its kcal-per-ton factor from WeightEnergy, so the first
' conversion here also triggers that setup.
Namespace Common.Math.Units
Partial Public Class HyperbolicEnergyFactorByMassConverter
    Inherits UnitConverter

    Private mBaseIndex, mTargetIndex As HyperbolicEnergyFactorByMass.unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        mBaseIndex = CType(baseUnitIndex, HyperbolicEnergyFactorByMass.unit)
        mTargetIndex = CType(targetUnitIndex, HyperbolicEnergyFactorByMass.unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        ' Base and target start equal, so both conversion directions return the value unchanged
        ' until TargetIndex is set.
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
            If Not System.Enum.IsDefined(GetType(HyperbolicEnergyFactorByMass.unit), value) Then Return
            mTargetIndex = DirectCast(value, HyperbolicEnergyFactorByMass.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        ' Undefined indexes yield an empty string instead of reaching the dictionary lookup, which
        ' would throw for a missing key.
        If Not System.Enum.IsDefined(GetType(HyperbolicEnergyFactorByMass.unit), unitIndex) Then
            Return String.Empty
        End If

        Return HyperbolicEnergyFactorByMass.getName(DirectCast(unitIndex, HyperbolicEnergyFactorByMass.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return HyperbolicEnergyFactorByMass.Convert(value, mBaseIndex, mTargetIndex)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return HyperbolicEnergyFactorByMass.Convert(value, mTargetIndex, mBaseIndex)
    End Function

End Class
End Namespace
