' Presents SpecificVolume conversions as a UnitConverter holding a base unit and a target unit.
' There are three constructors: one takes explicit indices, one takes no arguments and uses fixed
' indices, and one sets both units the same. Conversions call SpecificVolume.Convert in either
' direction, and TargetIndex and getName both check indices against the enum.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Partial Public Class SpecificVolumeConverter
        Inherits UnitConverter

        Private baseUnit As SpecificVolume.unit
        Private targetUnit As SpecificVolume.unit

        ''' <summary>
        ''' Both indices are cast unchecked; an undefined base index stays in place because
        ''' BaseIndex has no setter.
        ''' </summary>
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            baseUnit = CType(baseUnitIndex, SpecificVolume.unit)
            targetUnit = CType(targetUnitIndex, SpecificVolume.unit)
        End Sub

        Public Sub New()
            ' Base index 1 and target index 0 differ, so a default instance converts between two
            ' different units from the start.
            Me.New(1, 0)
        End Sub

        Public Sub New(ByVal baseUnitIndex As Integer)
            ' Target equals base, making the converter relate one unit to itself until TargetIndex
            ' changes.
            Me.New(baseUnitIndex, baseUnitIndex)
        End Sub

        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return CInt(baseUnit)
            End Get
        End Property

        Public Overrides Property TargetIndex() As Integer
            Get
                Return CInt(targetUnit)
            End Get
            Set(ByVal value As Integer)
                ' Ignores integers the enum does not define, so the target keeps its last valid
                ' value.
                If [Enum].IsDefined(GetType(SpecificVolume.unit), value) Then
                    targetUnit = CType(value, SpecificVolume.unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            ' Undefined indices give an empty string instead of a name lookup.
            If Not [Enum].IsDefined(GetType(SpecificVolume.unit), unitIndex) Then
                Return String.Empty
            End If
            Return SpecificVolume.getName(CType(unitIndex, SpecificVolume.unit))
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return SpecificVolume.Convert(value, baseUnit, targetUnit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' The swapped arguments undo ConvertFromBase, returning a target-unit value in the
            ' base unit.
            Return SpecificVolume.Convert(value, targetUnit, baseUnit)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(SpecificVolumeConverter))
        End Sub

    End Class
End Namespace
