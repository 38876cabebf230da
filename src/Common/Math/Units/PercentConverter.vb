' Adapts Percent conversions to the UnitConverter contract, with a base unit set at construction
' and a target unit that TargetIndex can change. Both conversion directions go through
' Percent.Convert with the two units swapped. Names come from Percent.getName once an index passes
' the enum check.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Partial Public Class PercentConverter
        Inherits UnitConverter

        Private baseUnit As Percent.Unit
        Private targetUnit As Percent.Unit

        ''' <summary>
        ''' Indices are cast without an IsDefined check; the TargetIndex setter is the only place
        ''' that checks one.
        ''' </summary>
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            baseUnit = CType(baseUnitIndex, Percent.Unit)
            targetUnit = CType(targetUnitIndex, Percent.Unit)
        End Sub

        Public Sub New(ByVal baseUnitType As Percent.Unit)
            ' The enum arguments widen to Integer and select the two-index constructor, so base
            ' and target start as the same unit.
            Me.New(baseUnitType, baseUnitType)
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
                ' Values the enum does not define are ignored, keeping the previous target.
                If [Enum].IsDefined(GetType(Percent.Unit), value) Then
                    targetUnit = CType(value, Percent.Unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            ' Returns an empty string for an undefined index instead of passing an invalid unit
            ' on.
            If Not [Enum].IsDefined(GetType(Percent.Unit), unitIndex) Then
                Return String.Empty
            End If
            Return Percent.getName(CType(unitIndex, Percent.Unit))
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return Percent.Convert(value, baseUnit, targetUnit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' Source and destination are swapped relative to ConvertFromBase, taking a target-unit
            ' value back to the base unit.
            Return Percent.Convert(value, targetUnit, baseUnit)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(PercentConverter))
        End Sub

    End Class
End Namespace
