' Four PropertyGrid type converters turn stored numbers into display text and, for two of them,
' parse edited text back into numbers. AxisTypeConverter and AngleTypeConverter only produce text:
' their ConvertTo hands Integer or Double values to their own ConvertFrom, which builds the label.
' ScaleTypeConverter and AngleDegreeTypeConverter run both ways, parsing user text in ConvertFrom
' and formatting values in ConvertTo. They share no state; each converter works on its own, apart
' from the per-instance suffix in AngleDegreeTypeConverter.
Imports System.ComponentModel
Imports ZaltaLor.BaseDef
Imports aa.Strings

Namespace Converter
''' <summary>
''' Maps an integer axis code to a label for display; it does not parse text back into a code.
''' </summary>
Public Class AxisTypeConverter
    Inherits TypeConverter
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Dim result As Object
        '判断传入的值可不可以转换成 float 类型  
        If TypeOf (value) Is Integer Then
            Dim axis As Single
            axis = value

            Dim isAut As Boolean
            ' Code 0 selects str_Automatic, codes 1 to 3 select fixed labels, and any other
            ' integer falls to str_Center; for example, 2 gives "Coarse" and 7 or -1 gives
            ' str_Center.
            isAut = (axis = 0)

            If (isAut) Then
                result = str_Automatic
            ElseIf (axis = 1) Then
                result = "Accurate"
            ElseIf (axis = 2) Then
                result = "Coarse"
            ElseIf (axis = 3) Then
                result = "Degree"
            Else
                result = str_Center
            End If

        Else
            result = MyBase.ConvertFrom(context, culture, value)

        End If

        Return result
    End Function

    ' A PropertyGrid asks for a value's text through ConvertTo, so the mapping above serves it.
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Only Integer values go through the code mapping; other values or target types go to the
        ' base converter.
        If (destinationType Is GetType(System.String)) AndAlso TypeOf (value) Is Integer Then
            Return ConvertFrom(context, culture, value)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
''' <summary>
''' Reads a scale typed as a plain number or as a "1:n" ratio, with str_Automatic standing for 0 and
''' Single.NaN marking text it cannot read.
''' </summary>
Public Class ScaleTypeConverter
    Inherits TypeConverter
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If (sourceType Is GetType(String)) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If (destinationType Is GetType(String)) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If (TypeOf (value) Is String) Then
            Dim str As String = CType(value, String)
            str = str.Trim()

            ' Blank input gives NaN; the automatic word is matched without regard to case and
            ' gives 0.
            If (str.Length = 0) Then
                Return Single.NaN
            ElseIf String.Equals(str, str_Automatic, StringComparison.OrdinalIgnoreCase) Then
                Return 0 'Auto
            Else
                Dim delimeter As Char = ":"c
                ' Each colon-separated part must pass IsNumeric and be non-negative, or the whole
                ' input gives NaN; for example, "1:-2" fails on its second part.
                Dim s As String() = str.Split(delimeter)
                Dim b As Single() = New Single(s.Length - 1) {}
                Dim c As ComponentModel.TypeConverter = TypeDescriptor.GetConverter(GetType(Single))

                For i As Integer = 0 To b.Length - 1
                    Dim sDst As String = s(i)
                    If Not (IsNumeric(sDst)) Then
                        Return Single.NaN
                    End If
                    b(i) = CSng(c.ConvertFromString(context, culture, s(i)))

                    If b(i) < 0.0F Then
                        Return Single.NaN
                    End If
                Next

                ' A two-part ratio is accepted only when its first part is 1, so "1:2.5" gives 2.5
                ' while "2:3" and "1:2:3" fall through to NaN; a single part such as "2.5" gives
                ' 2.5.
                If b.Length = 2 AndAlso b(0) = 1.0F Then
                    Return b(1)
                End If
                If (b.Length = 1 AndAlso IsNumeric(b(0))) Then
                    Return b(0)
                End If
            End If
            Return Single.NaN
        Else

            Return MyBase.ConvertFrom(context, culture, value)

        End If

    End Function

    'Overrides the ConvertTo method of TypeConverter.
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If (destinationType Is GetType(System.String)) Then
            Dim v As Single = CSng(value)
            ' Zero is shown as str_Automatic, matching what ConvertFrom returns for that word;
            ' other values get two decimals, so 2.5 shows as "2.50".
            Return If(v = 0, str_Automatic, String.Format("{0:F2}", v))
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
''' <summary>
''' Edits an angle as a number followed by a degree suffix, which is stripped on input and appended
''' on output.
''' </summary>
Public Class AngleDegreeTypeConverter
    Inherits TypeConverter
    Private suffix As String = "°"
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If (sourceType Is GetType(String)) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If (destinationType Is GetType(String)) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf (value) Is String Then
            Dim strValue As String = CType(value, String)
            Dim floatValue As Single

            strValue = strValue.Trim
            ' Empty text gives 0 rather than an error.
            If strValue.Length = 0 Then
                Return 0
            Else
                ' Only one trailing suffix is removed, so "45°" becomes "45" and then 45.
                If strValue.EndsWith(suffix) Then
                    strValue = strValue.Remove(strValue.Length - suffix.Length, suffix.Length)
                End If
            End If

            Dim converter = TypeDescriptor.GetConverter(GetType(Single))
            ' Text that is not numeric after the suffix is removed, such as "abc°", gives 0.
            If Not IsNumeric(strValue) Then
                Return 0
            End If
            floatValue = converter.ConvertFromString(context, culture, strValue)

            Return floatValue

        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If (destinationType Is GetType(String)) Then
            ' A missing value shows as empty text rather than "0°".
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim v As Single
            v = CSng(value)
            ' The Single is written with its default formatting followed by the suffix, so 45
            ' shows as "45°".
            Return String.Format("{0}{1}", v, suffix)
        End If
        Return (MyBase.ConvertTo(context, culture, value, destinationType))
    End Function
End Class
''' <summary>
''' Shows a Double angle as text rounded to two decimals with a degree sign; it does not parse text.
''' </summary>
Public Class AngleTypeConverter

    Inherits TypeConverter
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

        Dim result As Object
        '判断传入的值可不可以转换成 float 类型  
        If TypeOf (value) Is Double Then
            Dim angle As Single
            angle = CSng(value)
            ' The value is narrowed to Single before rounding to two places, so 30.126 becomes
            ' "30.13°".
            Dim d As Double = Math.Round(angle, 2, MidpointRounding.AwayFromZero)
            result = CStr(d) + "°"
        Else
            result = MyBase.ConvertFrom(context, culture, value)

        End If

        Return result
    End Function

    ' A PropertyGrid asks for a value's text through ConvertTo, so the mapping above serves it.
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        ' Only Double values get the degree text; other values or target types go to the base
        ' converter.
        If (destinationType Is GetType(System.String)) AndAlso TypeOf (value) Is Double Then
            Return ConvertFrom(context, culture, value)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
End Namespace
