' Converts powder-factor values between a base PowderFactor.Unit and a target unit, both set by
' the constructor from integer indices, the target later adjustable through TargetIndex. The two
' conversion methods call PowderFactor.Convert with base and target in opposite order, and getName
' looks names up through PowderFactor.getName.
Namespace Common.Math.Units
Partial Public Class PowderFactorConverter
    Inherits UnitConverter

    Private _baseUnit As PowderFactor.Unit
    Private _targetUnit As PowderFactor.Unit

    ''' <summary>
    ''' The indices are cast as given; checks against the enumeration happen only in the TargetIndex
    ''' setter and getName.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        _baseUnit = CType(baseUnitIndex, PowderFactor.Unit)
        _targetUnit = CType(targetUnitIndex, PowderFactor.Unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(PowderFactor.Unit), value)

            ' An undefined value returns early, so the target unit stays what it was.
            If Not isDefined Then
                Return
            End If

            Me._targetUnit = CType(value, PowderFactor.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim k As Boolean = Not System.Enum.IsDefined(GetType(PowderFactor.Unit), unitIndex)
        If k Then
            ' Unknown indices yield an empty name instead of an exception.
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = PowderFactor.getName(CType(unitIndex, PowderFactor.Unit))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return PowderFactor.Convert(value, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return PowderFactor.Convert(value, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
