Namespace Common.BindingComponents
    ''' <summary>
    ''' A UnitNumericDelimitedTextbox (a list of values) with a label after it that names the unit shown.
    ''' </summary>
    Public Class UnitNumericDisplayDelimitedTextbox
        Inherits UnitNumericDisplayBox(Of UnitNumericDelimitedTextbox)

        Public Property ValueList As List(Of Double)
            Get
                Return NumericTextBox.ValueList
            End Get
            Set(value As List(Of Double))
                NumericTextBox.ValueList = value
            End Set
        End Property
    End Class
End Namespace
