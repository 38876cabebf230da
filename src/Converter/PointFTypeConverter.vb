' Converts System.Drawing.PointF to and from text, designer constructor descriptors and property
' dictionaries, so a PointF can be edited as text or opened into X and Y sub-properties.
' ConvertFrom splits text on the culture's list separator and parses each part with the Single
' converter. ConvertTo writes the same layout back, joined by the separator plus a space.
' GetProperties and CreateInstance work as a pair: the first exposes X and Y, and the second
' builds a new PointF from the edited values. The shared constructor runs a license check before
' any member is used.
Imports System.Globalization
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing
Imports System.Reflection


Namespace Converter
<LicenseProvider(GetType(j.gg))>
Public Class PointFTypeConverter
    Inherits TypeConverter
    ''' <summary>
    ''' Determines if we can convert from a string to our type
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="sourceType">the type of the source type</param>
    ''' <returns></returns>
    Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        ' Only String is added here; every other source type is left to the base converter.
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    ''' <summary>
    ''' Determines if we can convert to the given type
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="destinationType">Gets the type to assist in the conversion from the converted object.</param>
    ''' <returns></returns>
    Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        Return destinationType Is GetType(InstanceDescriptor) OrElse MyBase.CanConvertTo(context, destinationType)
    End Function
    ''' <summary>
    ''' Performs the conversion from a string to our object
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim stringValue As String = TryCast(value, String)
        If stringValue Is Nothing Then
            ' Input that is not a string goes to the base converter unchanged.
            Return MyBase.ConvertFrom(context, culture, value)
        End If
        stringValue = stringValue.Trim()
        If stringValue.Length = 0 Then
            ' Blank or whitespace-only text gives Nothing, not a PointF.
            Return Nothing
        Else
            ' Parse the string and create the PointF
            If culture Is Nothing Then culture = CultureInfo.CurrentCulture
            ' Only the first character of ListSeparator is used. Under a culture whose separator
            ' is ";" and decimal mark is ",", the text "1,5;2,5" splits into "1,5" and "2,5".
            Dim sep = culture.TextInfo.ListSeparator(0)
            Dim values = stringValue.Split(sep)
            Dim result = New Single(values.Length - 1) {}
            Dim converter = TypeDescriptor.GetConverter(GetType(Single))

            Dim i As Integer
            For i = 0 To result.Length - 1
                result(i) = CSng(converter.ConvertFromString(context, culture, values(i)))
            Next

            ' The count is checked only after every part has been parsed. Text with a non-numeric
            ' part fails inside the Single converter first, while "1,2,3" parses three values and
            ' then fails here.
            If result.Length <> 2 Then Throw New ArgumentException("Text was in an invalid format")

            Return New PointF(result(0), result(1))
        End If
    End Function

    Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        If destinationType Is Nothing Then
            Throw New ArgumentNullException("destinationType")
        End If

        If TypeOf value Is PointF Then
            If destinationType Is GetType(String) Then
                ' TXT format: 100, 200
                Dim pointValue = CType(value, PointF)
                If culture Is Nothing Then culture = CultureInfo.CurrentCulture
                Dim sep = culture.TextInfo.ListSeparator & " "
                Dim converter = TypeDescriptor.GetConverter(GetType(Single))

                Dim strings = New String(1) {}
                Dim i As Integer = 0
                ' Interlocked.Increment raises i to 1 and returns 1, then i - 1 is 0, so Min picks
                ' index 0. The next line gives Min(2, 1) = 1, so X and Y fill both slots in order.
                strings(System.Math.Min(System.Threading.Interlocked.Increment(i), i - 1)) = converter.ConvertToString(context, culture, pointValue.X)
                strings(System.Math.Min(System.Threading.Interlocked.Increment(i), i - 1)) = converter.ConvertToString(context, culture, pointValue.Y)

                Return String.Join(sep, strings)
            End If
            If destinationType Is GetType(InstanceDescriptor) Then
                Dim pointValue = CType(value, PointF)
                ' The (Single, Single) constructor lets designer serialization rebuild the value
                ' as New PointF(x, y). If it is not found, control falls through to the base
                ' converter.
                Dim ctor As ConstructorInfo = GetType(PointF).GetConstructor({GetType(Single), GetType(Single)})
                If ctor IsNot Nothing Then
                    Return New InstanceDescriptor(ctor, New Object() {pointValue.X, pointValue.Y})
                End If
            End If
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ''' <summary>
    ''' Create our type from the provided values
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="propertyValues">feasible property descriptors</param>
    ''' <returns></returns>
    Public Overloads Overrides Function CreateInstance(context As ITypeDescriptorContext, propertyValues As IDictionary) As Object
        If propertyValues Is Nothing Then
            Throw New ArgumentNullException("propertyValues")
        End If

        Dim x = propertyValues(NameOf(PointF.X))
        Dim y = propertyValues(NameOf(PointF.Y))

        ' Values must already be boxed Single; a Double or Integer from the dictionary is
        ' rejected, not converted.
        If x Is Nothing OrElse y Is Nothing OrElse Not TypeOf x Is Single OrElse Not TypeOf y Is Single Then
            Throw New ArgumentException("Missing Property")
        End If

        Return New PointF(CSng(x), CSng(y))
    End Function

    Public Overloads Overrides Function GetCreateInstanceSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overloads Overrides Function GetProperties(context As ITypeDescriptorContext, value As Object, attributes As Attribute()) As PropertyDescriptorCollection
        ' Sorting by this name list keeps X before Y in the property grid, whatever order
        ' reflection returns.
        Return TypeDescriptor.GetProperties(GetType(PointF), attributes).Sort(New String() {NameOf(PointF.X), NameOf(PointF.Y)})
    End Function


    Public Overloads Overrides Function GetPropertiesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Shared Sub New()
        ' An exception from Validate stops the type from initialising, so no member of the
        ' converter can run.
        LicenseManager.Validate(GetType(PointFTypeConverter))
    End Sub
End Class
End Namespace
