' Stores a named string value and validates candidate variable names; the PI_ constants hold the
' literal property names, and IsVariableValid can be called before building an instance.
Imports iRing.Utilities.Strings

Public Class CustomVariable
    Inherits Object

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(name As String, value As String)
        Me.Name = name
        Me.Value = value
    End Sub

#End Region '/ Constructors

#Region " Constants "

    Public Const PI_NAME As String = "Name"
    Public Property Name As String

    Public Const PI_VALUE As String = "Value"
    Public Property Value As String

#End Region


#Region " Public Shared Functions "

    ''' <summary>
    ''' Null or empty names are rejected first, so the alphanumeric check only sees non-empty text.
    ''' </summary>
    Public Shared Function IsVariableValid(variableName As String) As Boolean
        If String.IsNullOrEmpty(variableName) Then Return False
        'a variable name should be alphanumeric, e.g. START, HICHNG1, etc.
        If Not variableName.IsAlphanumeric("_", ".") Then Return False
        Return True
    End Function

#End Region '/ Public Shared Functions

End Class
