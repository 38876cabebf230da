' Converts energy values between a base unit of Energy.unit fixed at construction and a target
' unit that TargetIndex can change later. ConvertFromBase and ConvertToBase both delegate to
' Energy.Convert with the unit pair swapped, so each undoes the other, and getName maps an index
' to a name through Energy.getName.
Namespace Common.Math.Units
Partial Public Class EnergyConverter
    Inherits UnitConverter

    Private _baseUnit As Energy.unit
    Private _targetUnit As Energy.unit

    ''' <summary>
    ''' Casts both indices straight to Energy.unit; neither is checked against the enumeration here.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        _baseUnit = CType(baseUnitIndex, Energy.unit)
        _targetUnit = CType(targetUnitIndex, Energy.unit)
    End Sub

    ''' <summary>
    ''' Base and target start as the same unit until TargetIndex is assigned.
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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Energy.unit), value)

            ' An undefined index leaves the current target unchanged, with no exception.
            If Not isDefined Then
                Return
            End If

            _targetUnit = CType(value, Energy.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim m As Boolean = Not System.Enum.IsDefined(GetType(Energy.unit), unitIndex)
        If m Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = Energy.getName(CType(unitIndex, Energy.unit))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return Energy.Convert(value, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return Energy.Convert(value, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
