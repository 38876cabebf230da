' Converts cylindrical scaled distances between a metric and an imperial unit with a factor table.
' It also wraps SqrtWeight as a UnitConverter that feeds its base and target units to
' SqrtWeight.Convert in opposite orders for the two directions. Labels come from dictionaries
' filled on the first getName call, and each class validates its license once in its shared
' constructor.
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class CylindricalScaledDistance

    Private Sub New()
    End Sub

    Public Enum unit
      mPerSqrtkg
      ftPerSqrtlb
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      ' Row is the source unit and column is the target, so the diagonal of 1 makes a same-unit
      ' conversion return the value unchanged.
      Dim unit_values(,) As Double = {
          {1, 2.21194},
          {0.452091, 1}
      }

      ' E.g. 3 mPerSqrtkg to ftPerSqrtlb gives 3 × 2.21194 = 6.63582. An enum value outside 0–1
      ' throws IndexOutOfRangeException.
      Return value * unit_values(from_unit, to_unit)
    End Function

    Private Shared nameList As Dictionary(Of unit, String)

    Shared Sub New()
      LicenseManager.Validate(GetType(CylindricalScaledDistance))
    End Sub

    Public Shared Function getName(ByVal type As unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of unit, String)
        With nameList
          .Add(unit.mPerSqrtkg, str_kg5)
          .Add(unit.ftPerSqrtlb, str_ft_lb1)
        End With
      End If
      ' An undefined enum value throws KeyNotFoundException.
      Return nameList(type)
    End Function

  End Class

  <LicenseProvider(GetType(GlobResLicenser))>
  Public Class SqrtWeightConverter
    Inherits UnitConverter

    Dim m_baseUnit As SqrtWeight.unit
    Dim m_targetUnit As SqrtWeight.unit

    Public Overrides ReadOnly Property BaseIndex() As Integer
      Get
        Return m_baseUnit
      End Get
    End Property

    Public Overrides Property TargetIndex() As Integer
      Get
        Return m_targetUnit
      End Get
      Set(ByVal value As Integer)
        ' Undefined indexes are ignored, leaving the previous target in place.
        If [Enum].IsDefined(GetType(SqrtWeight.unit), value) Then
          m_targetUnit = value
        Else
          Return
        End If
      End Set
    End Property

    ''' <summary>
    ''' Base and target start equal, so both conversions return their input until TargetIndex
    ''' changes.
    ''' </summary>
    Public Sub New(ByVal baseUnitIndex As Integer)
      MyClass.New(baseUnitIndex, baseUnitIndex)
    End Sub

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
      Dim result As String = ""
      If [Enum].IsDefined(GetType(SqrtWeight.unit), unitIndex) Then
        result = SqrtWeight.getName(CType(unitIndex, SqrtWeight.unit))
      Else
        result = String.Empty
      End If
      Return result
    End Function

    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
      Return SqrtWeight.Convert(value, m_baseUnit, m_targetUnit)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
      Return SqrtWeight.Convert(value, m_targetUnit, m_baseUnit)
    End Function

    Shared Sub New()
      LicenseManager.Validate(GetType(SqrtWeightConverter))
    End Sub

    ''' <summary>
    ''' Indexes are cast without the IsDefined check that TargetIndex applies.
    ''' </summary>
    Public Sub New(ByVal sourceUnitIndex As Integer, ByVal targetUnitIndex As Integer)
      m_baseUnit = CType(sourceUnitIndex, SqrtWeight.unit)
      m_targetUnit = CType(targetUnitIndex, SqrtWeight.unit)
    End Sub

  End Class

End Namespace
