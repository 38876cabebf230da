' Two TypeConverters that let a property grid expand a value into its sub-properties. They differ
' only in where those properties are read from.
Imports System.ComponentModel

Namespace Common.TypeConversion
    Public Class GenericTypeConverter2(Of T) : Inherits TypeConverter
        Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
            ' Reads the actual instance and applies the attribute filter, so properties added by a
            ' runtime subclass appear.
            Return TypeDescriptor.GetProperties(value, attributes)
        End Function
    End Class
    Public Class GenericTypeConverter(Of T) : Inherits TypeConverter
        Public Overrides Function GetPropertiesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetProperties(ByVal context As ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As Attribute) As PropertyDescriptorCollection
            ' Uses the declared type T with no attribute filter, so a subclass's extra properties
            ' and the caller's attributes are ignored.
            Return TypeDescriptor.GetProperties(GetType(T))
        End Function
    End Class
End Namespace
