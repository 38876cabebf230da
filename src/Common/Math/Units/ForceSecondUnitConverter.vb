' Exposes ForceSecond conversions through UnitConverter, with a fixed base unit and a settable
' target unit. ConvertFromBase and ConvertToBase call ForceSecond.Convert with the units swapped.
' There is no parameterless constructor, so a base index is always required.
Imports System.ComponentModel
Namespace Common.Math.Units
<LicenseProvider(GetType(iRingLicenseProvider))> _
Partial Public Class ForceSecondUnitConverter
    Inherits UnitConverter

    ''' <summary>
    ''' The casts do not check the indexes, unlike the TargetIndex setter.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        m_base_type = CType(baseUnitIndex, ForceSecond.unit)
        m_target_type = CType(targetUnitIndex, ForceSecond.unit)
    End Sub

    Public Sub New(ByVal baseUnitIndex As Integer)
        ' Base and target are the same, so conversion is the identity until TargetIndex changes.
        Me.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Private m_base_type, m_target_type As ForceSecond.unit

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return m_base_type
        End Get
    End Property

    Public Overrides Property TargetIndex() As Integer
        Get
            Return m_target_type
        End Get
        Set(ByVal value As Integer)
            ' Undefined indexes are ignored, and the current target remains.
            If Not System.Enum.IsDefined(GetType(ForceSecond.unit), value) Then
                Return
            End If
            m_target_type = CType(value, ForceSecond.unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        If Not System.Enum.IsDefined(GetType(ForceSecond.unit), unitIndex) Then
            ' Returns an empty string for an undefined index instead of throwing.
            Return String.Empty
        End If
        Return ForceSecond.getName(CType(unitIndex, ForceSecond.unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        ' With base NewtonSecond and target PoundForceSecond, an input of 4.448222 returns 1.
        Return ForceSecond.Convert(value, m_base_type, m_target_type)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return ForceSecond.Convert(value, m_target_type, m_base_type)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(ForceSecondUnitConverter))
    End Sub

End Class
End Namespace
