' Converts a weight-per-length value by scaling weight and length separately and dividing the two
' factors. It keeps its units as four enum fields instead of one index, so BaseIndex and
' TargetIndex report -1 and getName returns an empty string.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Public Class WeightPerLengthConverter
        Inherits UnitConverter

        Private valueUnit As Weight.unit
        Private lengthUnit As Length.Unit
        Private targetValueUnit As Weight.unit
        Private targetLengthUnit As Length.Unit

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            ' Each factor comes from converting 1 unit; a weight factor of 2 and a length factor
            ' of 4 turn 10 into 10 * 2 / 4 = 5. A length factor of 0 gives Infinity or NaN under
            ' Double division, not an exception.
            Return value * (Weight.Convert(1, valueUnit, targetValueUnit) / Length.Convert(1, lengthUnit, targetLengthUnit))
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' Same ratio with each pair of units swapped, so it reverses ConvertFromBase.
            Return value * (Weight.Convert(1, targetValueUnit, valueUnit) / Length.Convert(1, targetLengthUnit, lengthUnit))
        End Function

        ''' <summary>
        ''' The setter discards its value, so TargetIndex always returns -1.
        ''' </summary>
        Public Overrides Property TargetIndex() As Integer
            Get
                Return -1
            End Get
            Set(ByVal Value As Integer)
            End Set
        End Property

        Public Overloads Overrides Function getName(ByVal unitIndex As Integer) As String
            Return String.Empty
        End Function

        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return -1
            End Get
        End Property

        Shared Sub New()
            LicenseManager.Validate(GetType(WeightPerLengthConverter))
        End Sub

    End Class
End Namespace
