' Converts lengths between a base Length.Unit fixed at construction and a target unit that
' TargetIndex may change, delegating both directions to Length.Convert with the unit pair swapped.
' getName gives an empty string for undefined indices, and GetUnitType reports Length.Unit as the
' enumeration these indices belong to.
Namespace Common.Math.Units
Partial Public Class LengthConverter
    Inherits UnitConverter

    Private _baseUnit As Length.Unit
    Private _targetUnit As Length.Unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        _baseUnit = CType(baseUnitIndex, Length.Unit)
        _targetUnit = CType(targetUnitIndex, Length.Unit)
    End Sub

    ''' <summary>
    ''' The parameterless form converts from metres to feet; the enum values widen to the Integer
    ''' parameters and are cast back.
    ''' </summary>
    Public Sub New()
        Me.New(Length.Unit.Meters, Length.Unit.Feet)
    End Sub

    ''' <summary>
    ''' Base and target start equal until TargetIndex is set.
    ''' </summary>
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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Length.Unit), value)

            ' Out-of-range values are dropped silently, keeping the earlier target.
            If Not isDefined Then
                Return
            End If

            Me._targetUnit = CType(value, Length.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim l As Boolean = Not System.Enum.IsDefined(GetType(Length.Unit), unitIndex)
        If l Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = Length.getName(CType(unitIndex, Length.Unit))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return Length.Convert(value, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return Length.Convert(value, _targetUnit, _baseUnit)
    End Function

    Public Overrides Function GetUnitType() As System.Type
        Return GetType(Length.Unit)
    End Function
End Class
End Namespace
