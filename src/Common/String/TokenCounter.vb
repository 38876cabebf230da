Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis

Namespace Common.String
    <LicenseProvider(GetType(j.gg))> _
    Public Class TokenCounter
        ''' <summary>
        ''' A dictionary that notes the amount of occurances of a particular string 
        ''' </summary>
        Public Property counter() As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        Shared Sub New()
            LicenseManager.Validate(GetType(TokenCounter))
        End Sub

        ''' <summary>
        ''' Adds new string to dictionary if it does not exist, otherwise increases counter to existing string
        ''' </summary>
        Public Sub Add(ByVal s As String)
            ' counter must be assigned and s must not be Nothing. Otherwise the dictionary call
            ' throws.
            If counter.ContainsKey(s) Then
                ' The first Add stores 1, so adding "a" three times gives 3.
                counter(s) += 1
            Else
                counter.Add(s, 1)
            End If
        End Sub

    End Class
End Namespace
