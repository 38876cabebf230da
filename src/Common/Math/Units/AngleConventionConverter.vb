' Wraps the angle conversions behind the UnitConverter interface with a fixed base unit and a
' changeable target unit. ConvertFromBase converts from base to target, and ConvertToBase runs the
' same conversion the other way. Names and target changes are checked against the enum, but the
' constructors are not.
Imports System.ComponentModel
Namespace Common.Math.Units
<LicenseProvider(GetType(iRingLicenseProvider))> _
Partial Public Class AngleConventionConverter
    Inherits UnitConverter

    Private m_base_type, m_target_type As AngleConvention.Unit

    ''' <summary>
    ''' The integers are cast to the enum without checking whether they are defined.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
        m_base_type = CType(baseUnitIndex, AngleConvention.Unit)
        m_target_type = CType(targetUnitIndex, AngleConvention.Unit)
    End Sub

    Public Sub New(ByVal baseUnitType As AngleConvention.Unit)
        ' With the same base and target, both conversions return their input unchanged.
        Me.New(baseUnitType, baseUnitType)
    End Sub

    ''' <summary>
    ''' Initiate a instance whose the base unit and target unit are both <see cref="AngleConvention.Unit.Degree"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.New(AngleConvention.Unit.Degree, AngleConvention.Unit.Degree)
    End Sub

    Public Overrides ReadOnly Property BaseIndex() As Integer
        Get
            Return m_base_type
        End Get
    End Property

    ''' <summary>
    ''' Returns the enum as its integer index.
    ''' </summary>
    Public Overrides Property TargetIndex() As Integer
        Get
            Return m_target_type
        End Get
        Set(ByVal value As Integer)
            ' An undefined index is silently ignored, so the previous target is kept.
            If Not System.Enum.IsDefined(GetType(AngleConvention.Unit), value) Then
                Return
            End If
            m_target_type = CType(value, AngleConvention.Unit)
        End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
        If Not System.Enum.IsDefined(GetType(AngleConvention.Unit), unitIndex) Then
            ' An undefined index yields an empty name instead of the dictionary exception.
            Return String.Empty
        End If
        Return AngleConvention.getName(CType(unitIndex, AngleConvention.Unit))
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
        ' With base Degree and target Grade, ConvertFromBase(45) returns 100.
        Return AngleConvention.Convert(value, m_base_type, m_target_type)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
        Return AngleConvention.Convert(value, m_target_type, m_base_type)
    End Function

    Public Overrides Function GetUnitType() As Type
        Return GetType(AngleConvention.Unit)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(AngleConventionConverter))
    End Sub

End Class
End Namespace
