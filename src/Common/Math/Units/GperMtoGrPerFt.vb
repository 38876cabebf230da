Namespace Common.Math.Units
''' <summary>
''' Converts grams per meter to grains per foot with fixed factors. It is not in the serializable
''' type list, so Clone returns Nothing for it.
''' </summary>
Public Class GperMtoGrPerFt
    Inherits UnitConverter

    Public Overrides Property TargetIndex() As Integer
        Get
            Return -1 'no unit
        End Get
        Set(ByVal value As Integer)
            'no chanch (cannot set target unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        Return String.Empty
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        'multiply with weight over length in imperial (grams/m tp grains/feet )
        'convert meters to feet
        Dim lenghtConversion As Double = Length.Convert(1, Length.Unit.Meters, Length.Unit.Feet)
        Dim grainsConversion As Double = Weight.Convert(1, Weight.unit.grams, Weight.unit.grains)
        Dim convert As Double
        ' Divides grains per gram by feet per meter. With 1 m = 3.28084 ft and 1 g = 15.4324 gr, 1
        ' g/m is about 4.70 gr/ft.
        convert = value * (grainsConversion / lenghtConversion)

        Return convert
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        'grains/feet to grams/meters 
        'convert feet to meters
        Dim lenghtConversion As Double = Length.Convert(1, Length.Unit.Feet, Length.Unit.Meters)
        Dim grainsConversion As Double = Weight.Convert(1, Weight.unit.grains, Weight.unit.grams)
        Dim convert As Double
        ' Grams per grain over meters per foot, the inverse of the ConvertFromBase factor.
        convert = value * (grainsConversion / lenghtConversion)

        Return convert
    End Function

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return -1	   'no unit
        End Get
    End Property
End Class
End Namespace
