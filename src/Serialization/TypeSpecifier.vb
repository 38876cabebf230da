' Holds the assembly and type-name pair that the serialization binder reads and writes. Its
' comparer lets dictionaries keyed by these pairs match them while ignoring case.
Imports System.Collections.Generic
Imports ZaltaLor.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Serialization

#Region " TypeSpecifier class "

    ''' <summary>
    ''' Class used for type name specifiation when serializing/deserializing with JSON.NET
    ''' </summary>
    Public Class TypeSpecifier

        Public Property Assembly As String
        Public Property Name As String

        Public Sub New(assembly As String, name As String)
            Me.Assembly = assembly
            Me.Name = name
        End Sub

    End Class

#End Region

#Region " TypeSpecifierEquality comparer class "

    ''' <summary>
    ''' Implementation of IEqualityComparer used to compare two TypeSpecifier objects.
    ''' </summary>
    Public Class TypeSpecifierEqualityComparer
        Implements IEqualityComparer(Of TypeSpecifier)

        ''' <summary>
        ''' Both parts must match under OrdinalIgnoreCase, and a Nothing part equals only another
        ''' Nothing part.
        ''' </summary>
        Public Overloads Function Equals(x As TypeSpecifier, y As TypeSpecifier) As Boolean Implements IEqualityComparer(Of TypeSpecifier).Equals

            Return String.Equals(x.Assembly, y.Assembly, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(x.Name, y.Name, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Lowercases each part so that case variants of one pair hash alike, which keeps hashing
        ''' consistent with Equals. A Nothing part becomes empty text in the key string.
        ''' </summary>
        Public Overloads Function GetHashCode(obj As TypeSpecifier) As Integer Implements IEqualityComparer(Of TypeSpecifier).GetHashCode
            Return $"{obj.Assembly?.ToLower()}-{obj.Name?.ToLower()}".GetHashCode
        End Function

    End Class

#End Region

End Namespace
