Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ZaltaLor.Common.TypeConversion
Imports ZaltaLor.Extensions

Namespace Common.Math

  ''' <summary>
  ''' Rounding itself is inherited unchanged; this subclass only adds a flag that is passed to
  ''' string formatting.
  ''' </summary>
  <System.ComponentModel.TypeConverter(GetType(GenericTypeConverter(Of RoundingWithTrailingZeros)))> _
  Public Class RoundingWithTrailingZeros
    Inherits Rounding

#Region " Private Members "
    Private _ShowTrailingZeros As Boolean

    Public Const PI_SHOW_TRAILING_ZEROS As String = "ShowTrailingZeros"

    ''' <summary>
    ''' The base constructor raises its RoundTo event before the flag is stored, and setting the
    ''' field directly here raises no event.
    ''' </summary>
    Public Sub New(ByVal roundingOption As RoundingOptions, ByVal roundTo As Double, ByVal showTrailingZeros As Boolean)
      MyBase.New(roundingOption, roundTo)
      Me._ShowTrailingZeros = showTrailingZeros
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Gets or sets a value to show trailing zeros when formatting to strings
    ''' </summary>
    Public Property ShowTrailingZeros() As Boolean
      Get
        Return Me._ShowTrailingZeros
      End Get
      Set(ByVal value As Boolean)
        ' Returns early on an equal value so PropertyChanged fires only on real changes.
        If value = Me._ShowTrailingZeros Then
          Return
        End If
        Me._ShowTrailingZeros = value
        Me.OnPropertyChanged(PI_SHOW_TRAILING_ZEROS)
      End Set
    End Property
#End Region

    ''' <summary>
    ''' Because the base two-argument RoundToString calls this overload, that path also uses
    ''' FormatDecimal with Digits and the flag. The three-argument overload does not come through
    ''' here.
    ''' </summary>
    Public Overrides Function RoundToString(ByVal value As Double) As String
      Return Me.Round(value).FormatDecimal(Digits, ShowTrailingZeros)
    End Function

  End Class

End Namespace
