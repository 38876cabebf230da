' Converts pressures between a base Pressure.unit and a target unit, routing ConvertFromBase and
' ConvertToBase through Pressure.Convert with the unit pair in opposite order. The base unit is
' set once by a constructor, while the target can be changed through TargetIndex, which ignores
' undefined indices.
Namespace Common.Math.Units
Partial Public Class PressureConverter
    Inherits UnitConverter

    Private _baseUnit As Pressure.unit
    Private _targetUnit As Pressure.unit

    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        _baseUnit = CType(baseUnitIndex, Pressure.unit)
        _targetUnit = CType(targetUnitIndex, Pressure.unit)
    End Sub

    Public Sub New()
        ' Defaults to converting from gigapascals to kilobars.
        Me.New(Pressure.unit.gigaPascal, Pressure.unit.kiloBar)
    End Sub

    ''' <summary>
    ''' Passing one index makes base and target equal until TargetIndex is assigned.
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

            Dim isDefined As Boolean = System.Enum.IsDefined(GetType(Pressure.unit), value)

            If Not isDefined Then
                Return
            End If

            _targetUnit = CType(value, Pressure.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim errorMsg As String

        Dim m As Boolean = Not System.Enum.IsDefined(GetType(Pressure.unit), unitIndex)
        ' An undefined index gives an empty string rather than an exception, so Pressure.getName
        ' only sees defined units.
        If m Then
            errorMsg = String.Empty
            Return errorMsg
        End If

        errorMsg = Pressure.getName(CType(unitIndex, Pressure.unit))

        Return errorMsg
    End Function

    Public Overrides Function ConvertFromBase(value As Double) As Double
        Return Pressure.Convert(value, _baseUnit, _targetUnit)
    End Function

    Public Overrides Function ConvertToBase(value As Double) As Double
        Return Pressure.Convert(value, _targetUnit, _baseUnit)
    End Function
End Class
End Namespace
