' Converts BlockModelField between its integer index and the matching entry of the owning
' BlockModelDisplayParameters' value descriptions, taking that instance from the descriptor
' context. GetStandardValues offers the indexes 0 to n-1 and ConvertTo turns each into its
' description, so a property grid can list names while the property stores indexes. Without a
' context or descriptions, the methods return placeholder strings or defer to the base converter.
Imports System.ComponentModel
Namespace Common.Core
Public Class BlockModelDisplayValueIndexTypeConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        Else
            Return MyBase.CanConvertTo(context, destinationType)
        End If
    End Function
    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
        ' A context is required because the descriptions come from context.Instance.
        Dim canConvert As Boolean = TypeOf value Is String And context IsNot Nothing
        If canConvert Then
            Dim parameters As BlockModelDisplayParameters = TryCast(context.Instance, BlockModelDisplayParameters)
            If parameters IsNot Nothing AndAlso parameters.getValueDescriptions() IsNot Nothing Then
                ' Array.IndexOf returns -1 when the text is not a description, e.g. with
                ' descriptions {"Grade","Density"}, "Density" gives 1 and "Rock" gives -1.
                Return Array.IndexOf(parameters.getValueDescriptions(), CStr(value))
            End If
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
        If destinationType Is GetType(String) Then
            ' A string value is passed through unchanged.
            If TypeOf (value) Is String Then
                Return value
            ElseIf context Is Nothing Then
                Return "(null)"
            Else
                Dim parameters As BlockModelDisplayParameters = TryCast(context.Instance, BlockModelDisplayParameters)

                Dim canRetrieveDescription As Boolean = parameters IsNot Nothing AndAlso parameters.getValueDescriptions() IsNot Nothing

                If canRetrieveDescription Then
                    ' DirectCast requires value to be a boxed Integer; any other type throws here.
                    Dim index As Integer = DirectCast(value, Integer)
                    ' With two descriptions, index 1 yields the second one, while index 2 or -1
                    ' yields the placeholder; this also covers the -1 that ConvertFrom returns for
                    ' unknown text.
                    If parameters.getValueDescriptions() IsNot Nothing AndAlso index >= 0 AndAlso index < CType(parameters.getValueDescriptions(), IEnumerable(Of String)).Count Then
                        Return parameters.getValueDescriptions()(index)
                    Else
                        Return "(invalid index)"
                    End If
                Else
                    Return "(none retrieveable)"
                End If
            End If
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        If context IsNot Nothing Then
            Dim parameters As BlockModelDisplayParameters = TryCast(context.Instance, BlockModelDisplayParameters)
            If parameters IsNot Nothing Then
                If parameters.getValueDescriptions Is Nothing Then
                    Return MyBase.GetStandardValues(context)
                Else
                    ' Offers one standard value per description, the indexes 0 to n-1, which
                    ' ConvertTo then shows as names.
                    Dim arr = Enumerable.Range(0, CType(parameters.getValueDescriptions(), IEnumerable(Of String)).Count).ToArray()
                    Return New StandardValuesCollection(arr)
                End If
            End If
        End If
        Return MyBase.GetStandardValues(context)
    End Function

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        ' Reports support unconditionally, even when GetStandardValues falls back to the base
        ' result.
        Return True
    End Function

End Class
End Namespace
