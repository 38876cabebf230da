' Defines an exception that carries a message and exposes a Line and a Plane3 through read-only
' properties, each backed by a private field.
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration
    Public Class DrillingException
        Inherits Exception
        Private _line As Line
        Private _plane As Plane3

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public ReadOnly Property Line() As Line
            Get
                Return _line
            End Get
        End Property

        Public ReadOnly Property Plane() As Plane3
            Get
                Return _plane
            End Get
        End Property
    End Class
End Namespace
