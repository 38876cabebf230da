Imports System.ComponentModel
Namespace Common.Math.Units
''' <summary>
''' A double value with unit
''' </summary>
''' <remarks></remarks>
<LicenseProvider(GetType(iRingLicenseProvider))> _
Public Class DoubleWithUnit

    ''' <summary>
    ''' Supplies both the conversions and the unit names. While it is not set, every value
    ''' conversion throws.
    ''' </summary>
    Private m_connverter As UnitConverter

    ''' <summary>
    ''' The value of double value with unit
    ''' </summary>
    ''' <remarks></remarks>
    Private m_base_value, m_display_value As Double

    ''' <summary>
    ''' Values are converted with converter; the display unit starts as its target unit.
    ''' </summary>
    Public Sub New(ByVal converter As UnitConverter)
        m_connverter = converter
        Display_unit_index = converter.TargetIndex
    End Sub

#Region "Properties"
    ''' <summary>
    ''' The string representing the value of the property <see cref="DoubleWithUnit.DisplayValue" /> in 
    ''' the <see cref="System.Windows.Forms.PropertyGrid"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PI_DISPLAY_VALUE As String = "DisplayValue"

    ''' <summary>
    ''' Index into the converter's units; it starts at 0.
    ''' </summary>
    Private Display_unit_index As Integer

    ''' <summary>
    ''' The value of current unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BaseValue() As Double
        Get
            Return m_base_value
        End Get
        Set(ByVal value As Double)
            ' The base value is stored before the conversion, so it keeps the new value even if
            ' the conversion throws.
            m_base_value = value
            m_display_value = CalcDisplayValue(m_base_value)
        End Set
    End Property

    ''' <summary>
    ''' The value represents current unit specified as <see cref="DisplayUnitIndex" />
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DisplayValue() As Double
        Get
            Return m_display_value
        End Get
        Set(ByVal value As Double)
            ' Same order as BaseValue: the display value is stored first, then the base value is
            ' recomputed from it, so the two stay in step.
            m_display_value = value
            m_base_value = CalcBaseValue(m_display_value)
        End Set
    End Property

    ''' <summary>
    ''' The index of display unit to which the display unit string represents
    ''' </summary>
    ''' <value>The index of display unit in <see cref="m_connverter" /></value>
    ''' <returns>The index of display unit in <see cref="m_connverter" /></returns>
    ''' <remarks></remarks>
    Public Property DisplayUnitIndex() As Integer
        Get
            Return Display_unit_index
        End Get
        Set(ByVal value As Integer)
            ' The same index skips recomputation. A new index keeps the base value fixed and
            ' changes only the displayed number.
            If Display_unit_index = value Then
                Return
            End If
            Display_unit_index = value
            m_display_value = CalcDisplayValue(m_base_value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the abbreviations of current unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayUnitString() As String
        Get
            ' Returns an empty string when no converter is set, instead of throwing like the value
            ' properties.
            Return If(m_connverter IsNot Nothing, _
                      m_connverter.getName(DisplayUnitIndex), _
                      String.Empty)
        End Get
    End Property

    Private Function CalcDisplayValue(ByVal value As Double) As Double
        Dim result As Double
        If m_connverter Is Nothing Then
            Throw New Exception(My.Resources.warn_no_available_unit_converter)
        End If
        Dim converter As UnitConverter = GetAvailableConverter()
        result = converter.ConvertFromBase(m_base_value)
        Return result
    End Function

    Private Function CalcBaseValue(ByVal value As Double) As Double
        Dim result As Double
        If m_connverter Is Nothing Then
            Throw New Exception(My.Resources.warn_no_available_unit_converter)
        End If
        Dim converter As UnitConverter = GetAvailableConverter()
        result = converter.ConvertToBase(value)
        Return result
    End Function

    ''' <summary>
    ''' Returns a converter whose target is the current display unit. Throws when none is set.
    ''' </summary>
    Private Function GetAvailableConverter() As UnitConverter
        Dim result As UnitConverter
        If m_connverter Is Nothing Then
            Throw New Exception(My.Resources.warn_no_available_unit_converter)
        End If
        Dim converter As UnitConverter = m_connverter.Clone()
        converter.TargetIndex = Display_unit_index
        result = converter
        Return result
    End Function

#End Region


    Shared Sub New()
        LicenseManager.Validate(GetType(DoubleWithUnit))
    End Sub

End Class
End Namespace
