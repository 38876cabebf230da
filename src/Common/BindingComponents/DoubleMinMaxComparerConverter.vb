Imports System.ComponentModel
Imports System.Globalization

Namespace Common.BindingComponents
    <LicenseProvider(GetType(DynamicLicenseProvider))>
    Public Class DoubleMinMaxComparerConverter
        Inherits TypeConverter

        Private property_order As String()

        Shared Sub New()
            LicenseManager.Validate(GetType(DoubleMinMaxComparerConverter))
        End Sub

        ''' <summary>
        ''' This sets up the converter's properties.
        ''' </summary>
        ''' <param name="context"></param>
        ''' <returns></returns>
        Public Overrides Function GetPropertiesSupported(context As ITypeDescriptorContext) As Boolean
            ' True lets the property grid expand the comparer into its minimum and maximum
            ' entries.
            Return True
        End Function

        ''' <summary>
        ''' This describes the converter's properties.
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="value"></param>
        ''' <param name="attributes"></param>
        ''' <returns></returns>
        Public Overrides Function GetProperties(context As ITypeDescriptorContext, value As Object, attributes() As Attribute) As PropertyDescriptorCollection
            ' Descriptors come from the comparer type, not from value, so every instance shows the
            ' same list.
            Dim property_descriptor As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(DoubleMinMaxComparer), attributes)

            Return property_descriptor.Sort(property_order)
        End Function

        ''' <summary>
        ''' Should the user wish to convert from a string,
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="sourceType"></param>
        ''' <returns></returns>
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Dim can_convert As Boolean = sourceType Is GetType(String)

            If can_convert Then
                Return True
            End If

            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        ''' <summary>
        ''' Converts the string to the Double Min Max Comparer. This also validates the parsed string to ensure
        ''' that it contains the min AND max values.
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="culture"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            If TypeOf value Is String Then
                ' Exactly one comma is expected, as in "1,5". The culture argument is not used:
                ' both parts parse with the invariant culture, the same one ConvertTo writes with,
                ' so neither number carries a comma of its own.
                Dim minmax As String() = CStr(value).Split(CChar(","))
                ' Empty text splits into one part and throws here as well.
                If minmax.Count <> 2 Then Throw New ArgumentException(My.Resources.you_did_not_provide_two_values)

                Dim min As Double
                If Not Double.TryParse(minmax(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, min) Then Throw New ArgumentException(My.Resources.min_not_double)

                Dim max As Double
                Dim is_not_max As Boolean = Not Double.TryParse(minmax(1), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, max)
                ' A bad maximum reports the same message as a wrong count, unlike a bad minimum.
                If is_not_max Then Throw New ArgumentException(My.Resources.you_did_not_provide_two_values)

                ' Reconcile any numbers.
                If min > max Then
                    ' Swap the values (if you feel humane, show a warning somewhere.)
                    Dim temp As Double = max
                    ' Reversed input is put in order rather than rejected: "10,2" gives 2 and 10.
                    ' Equal values are kept.
                    max = min
                    min = temp
                End If

                Return New DoubleMinMaxComparer With {.MinimumValue = min, .MaximumValue = max}
            End If

            ' Any other source type is left to the base converter.
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        ''' <summary>
        ''' Converts the Double Min Max Comparer object to a string.
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="culture"></param>
        ''' <param name="value"></param>
        ''' <param name="destinationType"></param>
        ''' <returns></returns>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            Dim can_convert As Boolean = value IsNot Nothing AndAlso destinationType Is GetType(String)

            If can_convert Then
                ' A non-Nothing value that is not a DoubleMinMaxComparer throws
                ' InvalidCastException here.
                Dim dmmc = CType(value, DoubleMinMaxComparer)
                ' Both values format with the invariant culture; ConvertFrom reads the result back
                ' only if it holds exactly one comma.
                Return String.Format(My.Resources.dmmc_to_string, dmmc.MinimumValue.ToString(CultureInfo.InvariantCulture), dmmc.MaximumValue.ToString(CultureInfo.InvariantCulture))
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
End Namespace
