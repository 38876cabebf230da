' Clamps semicolon-delimited lists of doubles into a min/max range and checks that such lists hold
' only finite numbers. DoubleDelimitedMinMaxComparer holds the range and clamps either a string or
' a List(Of Double). Its TypeConverter turns a designer string "min,max" into a comparer, swapping
' reversed bounds, and turns a comparer back into that string, using invariant culture both ways.
' The paste handler builds the text a paste would produce and accepts it only if every piece is a
' finite double. The validating handler applies the same test to the committed value, returning
' True to cancel. Each class validates its license in its shared constructor, once, before first
' use.
Imports System.ComponentModel
Imports ZaltaLor.Common

Namespace Common.BindingComponents

<TypeConverter(GetType(DoubleDelimitedMinMaxComparerConverter)), LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class DoubleDelimitedMinMaxComparer

    Private Const DELIMITER As Char = ";"c
    <DisplayName("Minimum Value"), Browsable(True), Description("The minimum value allowed.")> Public Property MinimumValue As Double
    <Description("The maximum value allowed."), Browsable(True), DisplayName("Maximum Value")> Public Property MaximumValue As Double

    Shared Sub New()
        LicenseManager.Validate(GetType(DoubleDelimitedMinMaxComparer))
    End Sub

    ''' <summary>
    ''' Splits on the semicolon, drops pieces that fail to parse or parse as infinity or NaN, clamps
    ''' the rest and rejoins them. With range 0 to 10, "-5;abc;3;12" gives "0;3;10". A null or empty
    ''' input gives an empty string.
    ''' </summary>
    Public Function Compare(delimited_list As String) As String
        Dim result As String
        If Not String.IsNullOrEmpty(delimited_list) Then
            '   remove non-numeric characters
            Dim m_values() As String = delimited_list.Split(DELIMITER)
            Dim m_output As New List(Of Double)
            For Each value As String In m_values
                Dim m_val As Double = Double.NaN
                ' This overload parses with the current culture, so a comma decimal separator does
                ' not clash with the semicolon delimiter.
                If Double.TryParse(value, m_val) Then
                    If Double.IsInfinity(m_val) OrElse Double.IsNaN(m_val) Then
                        '    Ignore
                        Continue For
                    End If
                    ' The lower bound is tested first, so if MinimumValue was set above
                    ' MaximumValue, a value below the minimum becomes the minimum.
                    If m_val < Me.MinimumValue Then
                        m_output.Add(Me.MinimumValue)
                    ElseIf m_val > Me.MaximumValue Then
                        m_output.Add(Me.MaximumValue)
                    Else
                        m_output.Add(m_val)
                    End If
                End If
            Next
            ' The kept doubles are formatted by their default ToString, which uses the current
            ' culture. If every piece was dropped, the result is an empty string.
            result = String.Join(DELIMITER, m_output)
            Return result
        Else
            Return String.Empty
        End If
    End Function
    '''<summary>
    '''  Removes any infinite or NAN values
    '''</summary>
    Public Function Compare(delimited_list As List(Of Double)) As List(Of Double)
        ' A null or empty list gives Nothing, not an empty list. A list whose values are all
        ' infinite or NaN gives an empty list.
        If delimited_list Is Nothing OrElse delimited_list.Count = 0 Then
            Return Nothing
        Else
            ' Besides dropping non-finite values, each value is clamped. With range 0 to 10, {-1,
            ' NaN, 4, 20} gives {0, 4, 10}.
            Dim m_new_value As New List(Of Double)
            For Each val As Double In delimited_list
                If Double.IsInfinity(val) OrElse Double.IsNaN(val) Then
                    Continue For
                End If
                If val < Me.MinimumValue Then
                    m_new_value.Add(Me.MinimumValue)
                ElseIf val > Me.MaximumValue Then
                    m_new_value.Add(Me.MaximumValue)
                Else
                    m_new_value.Add(val)
                End If
            Next
            Return m_new_value
        End If
    End Function

End Class

<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class DoubleDelimitedMinMaxComparerConverter
    Inherits TypeConverter

#Region "Methods excluded from converting in SubProperties"
    Dim m_excluded_props() As String
#End Region

    Shared Sub New()
        LicenseManager.Validate(GetType(DoubleDelimitedMinMaxComparerConverter))
    End Sub

    Public Overrides Function GetPropertiesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetProperties(context As ITypeDescriptorContext, value As Object, attributes() As Attribute) As PropertyDescriptorCollection
        ' Exposes the comparer type's properties to a property grid as expandable sub-properties.
        ' They are read from the type, not from the value passed in.
        Return TypeDescriptor.GetProperties(GetType(DoubleDelimitedMinMaxComparer), attributes).Sort(m_excluded_props)
    End Function

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
        If (TypeOf value Is String) Then
            '   For the designer
            Dim m_values() As String = CStr(value).Split(","c)
            If m_values.Count <> 2 Then
                Throw New ArgumentException("Invalid format. Must be in double,double.")
            End If
            Dim m_min As Double, m_max As Double
            ' Invariant culture makes '.' the decimal separator, matching the format ConvertTo
            ' writes, so the designer string round-trips.
            If Not Double.TryParse(m_values(0), System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, m_min) Then
                Throw New ArgumentException("Malformed minimum value.")
            End If
            If Not Double.TryParse(m_values(1), System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, m_max) Then
                Throw New ArgumentException("Malformed maximum value.")
            End If
            ' Reversed bounds are swapped rather than rejected: "10,0" produces minimum 0 and
            ' maximum 10.
            If m_min > m_max Then
                Dim m_temp As Double = m_max
                m_max = m_min
                m_min = m_temp
            End If
            Return New DoubleDelimitedMinMaxComparer With {.MinimumValue = m_min, .MaximumValue = m_max}
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
        If value IsNot Nothing AndAlso destinationType Is GetType(String) Then
            Dim m_comparer As DoubleDelimitedMinMaxComparer = CType(value, DoubleDelimitedMinMaxComparer)
            ' Writes "min,max" in invariant culture, the exact form ConvertFrom parses back.
            Return String.Format("{0},{1}", m_comparer.MinimumValue.ToString(System.Globalization.CultureInfo.InvariantCulture), m_comparer.MaximumValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class


<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class DoubleDelimitedPasteEventHandler
    Implements IPasteEvent

#Region "Constants"
    Private Const DELIMITER As Char = ";"c
#End Region

    Shared Sub New()
        LicenseManager.Validate(GetType(DoubleDelimitedPasteEventHandler))
    End Sub

    ''' <summary>
    ''' Returns True only when the text after the paste splits into pieces that all parse as finite
    ''' doubles. With current "1;2", selection at 2 of length 1 and pasted "5", the text becomes
    ''' "1;5" and is accepted. Pasting "x" instead gives "1;x" and is rejected.
    ''' </summary>
    Public Function HandlePasteEvent(currentText As String, pastedText As String, selectionStart As Integer, selectionLength As Integer) As Boolean Implements IPasteEvent.HandlePasteEvent
        Dim m_new_text As String = HandleInputString(currentText, pastedText, selectionStart, selectionLength)
        If String.IsNullOrEmpty(m_new_text) Then
            Return False
        Else
            Dim m_grid_values() As String
            m_grid_values = m_new_text.Split(DELIMITER)
            If m_grid_values.Count = 0 Then
                Return False
            End If
            Dim m_true_value As Integer = 0
            For Each value As String In m_grid_values
                Dim m_val As Double = Double.NaN
                If Double.TryParse(value, m_val) Then
                    If Double.IsInfinity(m_val) OrElse Double.IsNaN(m_val) Then
                        Return False
                    Else
                        m_true_value += 1
                    End If
                End If
            Next
            ' Unparsed pieces are skipped rather than counted, so any of them makes the counts
            ' differ. This includes the empty piece left by a doubled or trailing semicolon.
            ' Infinity or NaN fails earlier.
            Return m_grid_values.Count = m_true_value
        End If
    End Function

    '''<summary>Removes the current selected text and returns the new string</summary>
    Private Function HandleInputString(current_text As String, pasted_text As String, selection_start As Integer, selection_length As Integer) As String
        Dim m_temp As String
        '   Change the text on the screen
        If selection_length > 0 Then
            ' The selection must lie within current_text, or Remove throws
            ' ArgumentOutOfRangeException.
            m_temp = current_text.Remove(selection_start, selection_length)
        Else
            m_temp = current_text
        End If
        ' Removal starts at selection_start, so inserting there puts the pasted text where the
        ' selection was.
        Dim m_new_text As String = m_temp.Insert(selection_start, pasted_text)
        '   Dont update the actual user value until Validating
        Return m_new_text
    End Function

End Class

<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class DoubleDelimitedValidatingEventHandler
    Implements IDoubleValidatingEvent

#Region "Constants"
    Private Const DELIMITER As Char = ";"c
#End Region

    Shared Sub New()
        LicenseManager.Validate(GetType(DoubleDelimitedValidatingEventHandler))
    End Sub

    ''' <summary>
    ''' Returns True to cancel validation. Null or empty input cancels, and so does any piece that
    ''' is empty, does not parse, or is infinite or NaN. "1;2.5" passes, "1;;2" cancels.
    ''' </summary>
    Public Function CancelValidatingEvent(user_value As String) As Boolean Implements IDoubleValidatingEvent.CancelValidatingEvent
        '   Make sure all values are actually doubles.
        If Not String.IsNullOrEmpty(user_value) Then
            Dim m_values() As String = user_value.Split(DELIMITER)
            If m_values.Count = 0 Then
                Return True
            End If
            Dim m_true_value As Integer = 0
            For Each value As String In m_values
                Dim m_val As Double = Double.NaN
                If Double.TryParse(value, m_val) Then
                    If Double.IsInfinity(m_val) OrElse Double.IsNaN(m_val) Then
                        Return True
                    Else
                        m_true_value += 1
                    End If
                End If
            Next
            ' Cancels unless every split piece was counted as a finite double, the same rule the
            ' paste handler uses.
            Return Not m_values.Count = m_true_value
        Else
            Return True
        End If
    End Function

End Class

End Namespace
