Imports System.ComponentModel

Namespace Common.BindingComponents
    ''' <summary>
    ''' Represents a polished LabelX that is to ALWAYS display an whole number.
    ''' </summary>
    <LicenseProvider(GetType(DynamicLicenseProvider))>
    Public Class IntegerDotNetLabel

        ''' <summary>
        ''' Used as the default value of the <see cref="IntegerValue" /> property.
        ''' </summary>
        Private Const DEFAULT_VALUE As Integer = 770 '<------//////// Completely arbitrary...

        ''' <summary>
        ''' Both bounds start at 0 and each setter demands strict order against the other, so the
        ''' first change must widen the range: set MaximumValue above 0 before MinimumValue, or
        ''' MinimumValue below 0 first.
        ''' </summary>
        Private mMinimumValue As Integer
        Private mMaximumValue As Integer

        Shared Sub New()
            ' Runs once, before the type is first used; a failed check surfaces as
            ' TypeInitializationException on every later use.
            LicenseManager.Validate(GetType(IntegerDotNetLabel))
        End Sub

        ''' <summary>
        ''' Gets or sets the integer represented by this panel.
        ''' </summary>
        ''' <returns></returns>
        Public Property IntegerValue As Integer
            Get
                Dim value_out As Integer
                ' Text that is not a whole number, such as empty text or "12.5", reads back as 0.
                Return If(Integer.TryParse(MyBase.Text, value_out), value_out, 0)
            End Get
            Set(value As Integer)
                MyBase.Text = value.ToString
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maximum value be represented by this panel as a whole number.
        ''' </summary>
        ''' <returns></returns>
        Public Property MaximumValue As Integer
            Get
                Return mMaximumValue
            End Get
            Set(value As Integer)
                If value <= mMinimumValue Then Throw New ArgumentException(My.Resources.maximum_must_be_greater)
                mMaximumValue = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or set the minimum value be represented by this panel as a whole number.
        ''' </summary>
        ''' <returns></returns>
        Public Property MinimumValue As Integer
            Get
                Return mMinimumValue
            End Get
            Set(value As Integer)
                If value >= mMaximumValue Then Throw New ArgumentException(My.Resources.minimum_must_be_lower)
                mMinimumValue = value
            End Set
        End Property
    End Class
End Namespace
