Namespace Common.BindingComponents
    ''' <summary>
    ''' A UnitNumericDelimitedTextbox (a list of values) with a label after it that names the unit shown.
    ''' </summary>
    Public Class UnitNumericDisplayDelimitedTextbox
        Inherits UnitNumericDisplayBox(Of UnitNumericDelimitedTextbox)
    End Class
End Namespace
