Imports System.ComponentModel

Namespace Common.BindingComponents
    <LicenseProvider(GetType(DynamicLicenseProvider))>
    <TypeConverter(GetType(DoubleMinMaxComparerConverter))>
    Public Class DoubleMinMaxComparer

        Shared Sub New()
            LicenseManager.Validate(GetType(DoubleMinMaxComparer))
        End Sub

        ''' <summary>
        ''' Gets or sets the minimum extent.
        ''' </summary>
        ''' <returns></returns>
        <Description("The minimum value allowed."), DisplayName("Minimum Value"), Browsable(True)>
        Public Property MinimumValue As Double

        ''' <summary>
        ''' Gets or sets the maximum extent.
        ''' </summary>
        ''' <returns></returns>
        <Description("The maximum value allowed."), DisplayName("Maximum Value"), Browsable(True)>
        Public Property MaximumValue As Double

        ''' <summary>
        ''' Compares the input value to those of this class's value and returns the valid one (if the input value > max, then max is returned, if input value < min, then return minimum, else, return the user's value).
        ''' This ensures that the user's value is always within the scope of this class's values.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Public Function Compare(value As Double) As Double
            ' Minimum is tested first. With 0 and 10: -3 gives 0, 15 gives 10, 4 stays 4. NaN
            ' fails both tests and comes back unchanged. Nothing here keeps Minimum below Maximum.
            Dim bool As Boolean = value < MinimumValue
            Dim one = If(bool, MinimumValue,
                      If(value > MaximumValue, MaximumValue, value))
            Return one
        End Function
    End Class
End Namespace
