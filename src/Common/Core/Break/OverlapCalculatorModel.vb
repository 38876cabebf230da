Imports System.ComponentModel
Imports ZaltaLor.Common.Math.NumericalMethods


Namespace Common.Core.Break


    ''' <summary>
    ''' This class handles the calculations of the spacing
    ''' and burden overlap. If you only determine one and
    ''' then choose the opposite one, then you will not
    ''' get the correct value for both overlaps.
    ''' </summary>
    <LicenseProvider(GetType(LicenseCustomProvider))>
    Public Class OverlapCalculatorModel

        ''' <summary>
        ''' Runs once, before first use. A failed licence check makes every later use of the type
        ''' throw TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(OverlapCalculatorModel))
        End Sub

        Private _staggered As Boolean
        Private _breakRadius As Double
        ''' <summary>
        ''' Center-to-center distance between holes in a row.
        ''' </summary>
        Private _patternSpacing As Double

        Private _patternBurden As Double

        Private _spacingOverlap As Double
        Private _burdenOverlap As Double

        ''' <summary>
        ''' Both overlaps for break circles of the given radius on the given pattern: along the row at the spacing,
        ''' and to the nearest hole of the next row.
        ''' </summary>
        Public Sub New(staggered As Boolean, breakRadius As Double, spacing As Double, burden As Double)
            Me._staggered = staggered
            Me._breakRadius = breakRadius
            Me._patternSpacing = spacing
            Me._patternBurden = burden
            Me._spacingOverlap = CalculateSpacingOverlapRatio(breakRadius, spacing)
            Me._burdenOverlap = CalculateBurdenOverlapRatio(breakRadius, If(staggered, spacing / 2, 0), burden)
        End Sub


        Public ReadOnly Property Staggered() As Boolean
            Get
                Return Me._staggered
            End Get
        End Property
        Public ReadOnly Property BreakRadius() As Double
            Get
                Return Me._breakRadius
            End Get
        End Property
        ''' <summary>
        ''' Center-to-center distance between holes in a row.
        ''' </summary>
        Public ReadOnly Property PatternSpacing() As Double
            Get
                Return Me._patternSpacing
            End Get
        End Property
        Public ReadOnly Property PatternBurden() As Double
            Get
                Return Me._patternBurden
            End Get
        End Property
        ''' <summary>
        ''' Distance to the nearest hole of the next row. For a staggered
        ''' pattern this is the diagonal distance, otherwise the burden.
        ''' </summary>
        Private Property EffectiveBurden() As Double
            Get
                ' Recomputed on every read from the current burden and spacing, so it reflects any
                ' later change to either.
                Return CalculateBurden(Me._patternBurden, Me._patternSpacing, Me.Staggered)
            End Get
            Set(value As Double)
                If Not Me.Staggered Then
                    Me._patternBurden = value
                Else
                    ' Inverse of CalculateBurden for staggered patterns. A value shorter than half
                    ' the spacing gives a negative under the root, so the burden becomes NaN.
                    Me._patternBurden = System.Math.Sqrt(System.Math.Pow(value, 2) - System.Math.Pow(Me._patternSpacing / 2, 2))
                End If
            End Set
        End Property
        Public ReadOnly Property SpacingOverlap() As Double
            Get
                Return Me._spacingOverlap
            End Get
        End Property
        Public ReadOnly Property BurdenOverlap() As Double
            Get
                Return Me._burdenOverlap
            End Get
        End Property


        ''' <summary>
        ''' If you determine either the burden or the spacing
        ''' then you should immediately determine the other.
        ''' </summary>
        Private Shared Function CalculateSpacingOverlapRatio(breakRadius As Double, spacing As Double) As Double
            ' Two circles, each of the break radius, with centres one spacing apart.
            Return Math.Geometry.CircleOverlap.CalculateOverlapRatio(breakRadius, breakRadius, spacing)
        End Function

        Private Shared Function CalculateBurdenOverlapRatio(breakRadius As Double, spacing As Double, burden As Double) As Double
            Dim xc1 As Double
            ' Diagonal centre distance to the neighbouring hole. Spacing 4 and burden 3 give 5.
            xc1 = System.Math.Sqrt(System.Math.Pow(spacing, 2) + System.Math.Pow(burden, 2))
            Return Math.Geometry.CircleOverlap.CalculateOverlapRatio(breakRadius, breakRadius, xc1)
        End Function

        Private Shared Function GetMaxBreakArea(breakRadius As Double, spacingOverlap As Double) As Double
            Return Math.Geometry.CircleOverlap.CalculateDistanceFromTargetOverlap(spacingOverlap, breakRadius)
        End Function

        ''' <summary>
        ''' Determines the distance to the nearest hole of the next row
        ''' from the pattern burden and spacing.
        ''' </summary>
        ''' <param name="patternBurden"></param>
        ''' <param name="patternSpacing"></param>
        ''' <param name="staggered">If true, half the spacing is added to the burden diagonally.</param>
        ''' <returns>The front burden.</returns>
        Private Shared Function CalculateBurden(patternBurden As Double, patternSpacing As Double, staggered As Boolean) As Double
            Dim frontBurdenX As Double
            If Not staggered Then
                frontBurdenX = patternBurden
            Else
                Dim xr1X As Double
                xr1X = patternSpacing / 2
                ' Burden 3 and spacing 4 give Sqrt(9 + 4) ≈ 3.606.
                frontBurdenX = System.Math.Sqrt(System.Math.Pow(patternBurden, 2) + System.Math.Pow(xr1X, 2))
            End If
            Return frontBurdenX
        End Function

    End Class

End Namespace
