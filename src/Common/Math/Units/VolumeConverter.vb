' Wraps Volume.Convert in the UnitConverter interface, holding a base unit and a target unit as
' Volume.Unit values. ConvertFromBase converts from base to target and ConvertToBase converts
' back. Unit names come from Volume.getName, and an undefined index yields an empty string.
Imports System.Text

Namespace Common.Math.Units
Partial Public Class VolumeConverter
    Inherits UnitConverter

    ''' <summary>
    ''' UnitConverter.ReadUnitConverterFromStream uses this constructor through Activator, passing
    ''' the base index and then the target index; neither index is range-checked here.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        sourceUnit = CType(baseUnitIndex, Volume.Unit)
        targetUnit = CType(targetUnitIndex, Volume.Unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return sourceUnit
        End Get
    End Property

    Private targetUnit As Volume.Unit

    Public Overrides Property TargetIndex() As Integer
        Get
            Return targetUnit
        End Get
        Set(ByVal value As Integer)
            ' A value outside Volume.Unit is ignored, so the current target is kept.
            Dim enumDefined As Boolean = [Enum].IsDefined(GetType(Volume.Unit), value)
            If (Not enumDefined) Then
                Return
            End If
            targetUnit = CType(value, Volume.Unit)
        End Set
    End Property


    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Dim enumNotDefined As Boolean = Not [Enum].IsDefined(GetType(Volume.Unit), unitIndex)
        If enumNotDefined Then
            Return String.Empty
        End If

        Return Volume.getName(CType(unitIndex, Units.Volume.Unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        Return Volume.Convert(value, sourceUnit, targetUnit)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return Volume.Convert(value, targetUnit, sourceUnit)
    End Function

    Private sourceUnit As Volume.Unit
End Class
End Namespace
