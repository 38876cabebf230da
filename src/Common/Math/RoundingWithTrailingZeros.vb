Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports ZaltaLor.Common.TypeConversion
Imports ZaltaLor.Extensions

Namespace Common.Math

  <System.ComponentModel.TypeConverter(GetType(GenericTypeConverter(Of RoundingWithTrailingZeros)))> _
  Public Class RoundingWithTrailingZeros
    Inherits Rounding

#Region " Private Members "
    Private _ShowTrailingZeros As Boolean

    Public Const PI_SHOW_TRAILING_ZEROS As String = "ShowTrailingZeros"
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
        If value = Me._ShowTrailingZeros Then
          Return
        End If
        Me._ShowTrailingZeros = value
        Me.OnPropertyChanged(PI_SHOW_TRAILING_ZEROS)
      End Set
    End Property
#End Region

    Public Overrides Function RoundToString(ByVal value As Double) As String
      Return value.FormatDecimal(Digits, ShowTrailingZeros)
    End Function

  End Class

End Namespace
