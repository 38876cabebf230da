Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing


Namespace Common.Math.Geometry

  Public Structure VectorF

    ''' <summary>
    ''' Set only by Empty(); the constructor leaves it False, so a vector built as (0, 0) still
    ''' reports IsEmpty as False.
    ''' </summary>
    Private _isEmpty As Boolean

    Public Sub New(ByVal x As Single, ByVal y As Single)
      Me.X = x
      Me.Y = y
    End Sub

    Public Property X() As Single
    Public Property Y() As Single

    Public ReadOnly Property IsEmpty() As Boolean
      Get
        Return Me._isEmpty
      End Get
    End Property

    Public ReadOnly Property [Angle]() As Double
      Get
        ' Passing X as the first Atan2 argument and -Y as the second measures the angle from
        ' direction (0, -1), so (0, -1) gives 0, (1, 0) gives π/2, and results fall in (-π, π].
        Return System.Math.Atan2(CDbl(Me.X), CDbl(-Me.Y))
      End Get
    End Property

    Public Shared Operator +(ByVal P As PointF, ByVal V As VectorF) As PointF
      Return New PointF(P.X + V.X, P.Y + V.Y)
    End Operator

    Public Shared Operator -(ByVal P As PointF, ByVal V As VectorF) As PointF
      Return New PointF(P.X - V.X, P.Y - V.Y)
    End Operator

    Public Shared Operator *(ByVal s As Single, ByVal V As VectorF) As VectorF
      Return New VectorF(s * V.X, s * V.Y)
    End Operator

    Public Shared Operator *(ByVal s As Double, ByVal V As VectorF) As VectorF
      Return New VectorF(CSng(s * V.X), CSng(s * V.Y))
    End Operator

    ''' <summary>
    ''' Divides each component by Length; a zero-length vector gives 0/0, so both components of the
    ''' result are NaN.
    ''' </summary>
    Public Function [Norm]() As VectorF
      Dim l As Single = Me.Length()

      Return New VectorF(Me.X / l, Me.Y / l)
    End Function

    Public Function Length() As Single
      Return CSng(System.Math.Sqrt(System.Math.Pow(CDbl(Me.X), 2) + System.Math.Pow(CDbl(Me.Y), 2)))
    End Function

    ''' <summary>
    ''' Rotates by 90 degrees while keeping the length, e.g. (1, 0) becomes (0, 1).
    ''' </summary>
    Public Function Perp() As VectorF
      Return New VectorF(-Me.Y, Me.X)
    End Function

    Public Function dot(ByVal p As PointF) As Single
      Return Me.X * p.X + Me.Y * p.Y
    End Function

    Public Function dot(ByVal v As VectorF) As Single
      Return Me.X * v.X + Me.Y * v.Y
    End Function

    ''' <summary>
    ''' The z-part of the 2D cross product; its sign tells which side of this vector v lies on, e.g.
    ''' (1, 0) wedge (0, 1) = 1.
    ''' </summary>
    Public Function wedge(ByVal v As VectorF) As Single
      Return Me.X * v.Y - Me.Y * v.X
    End Function

    ''' <summary>
    ''' The vector runs from tail to tip, e.g. tail (1, 1) and tip (4, 5) give (3, 4) with length 5.
    ''' </summary>
    Public Shared Function FromDifferenceOf(ByVal tip As PointF, ByVal tail As PointF) As VectorF
      Return New VectorF(tip.X - tail.X, tip.Y - tail.Y)
    End Function

    ''' <summary>
    ''' The fields of _rval start at their defaults, so X and Y are 0 and only the flag differs from
    ''' New VectorF(0, 0).
    ''' </summary>
    Public Shared Function Empty() As VectorF
      Dim _rval As VectorF
      _rval._isEmpty = True
      Return _rval
    End Function

  End Structure

End Namespace
