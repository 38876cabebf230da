' Presents WeightEnergy unit conversions as a UnitConverter, storing a base unit fixed at
' construction and a target unit that TargetIndex may change. Both conversion methods call
' WeightEnergy.Convert and differ only in which stored unit is the source.
Namespace Common.Math.Units
Partial Public Class WeightEnergyConverter
    Inherits UnitConverter

    Private mBaseIndex, mTargetIndex As WeightEnergy.unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        mBaseIndex = CType(baseUnitIndex, WeightEnergy.unit)
        mTargetIndex = CType(targetUnitIndex, WeightEnergy.unit)
    End Sub

    ''' <summary>
    ''' With no separate target given, both directions return the value unchanged until a new target
    ''' is set.
    ''' </summary>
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
            ' An index not defined in WeightEnergy.unit leaves the current target as it is.
            If Not System.Enum.IsDefined(GetType(WeightEnergy.unit), value) Then Return
            mTargetIndex = DirectCast(value, WeightEnergy.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        ' Out-of-range indexes give an empty string rather than being passed to
        ' WeightEnergy.getName.
        If Not System.Enum.IsDefined(GetType(WeightEnergy.unit), unitIndex) Then
            Return String.Empty
        End If

        Return WeightEnergy.getName(DirectCast(unitIndex, WeightEnergy.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return WeightEnergy.Convert(value, mBaseIndex, mTargetIndex)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return WeightEnergy.Convert(value, mTargetIndex, mBaseIndex)
    End Function

End Class
End Namespace
