Imports System.ComponentModel

Namespace Common.Math
    <LicenseProvider(GetType(LicFileLicenseProvider))>
    Public NotInheritable Class NumberFormats
        ''' <summary>
        ''' The license is checked once, on first use of the type. If validation throws, every later
        ''' use of NumberFormats fails with a type initialization error.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(NumberFormats))
        End Sub

        Private Sub New()
        End Sub

        Public Shared Function ValueToByteString(ByVal value As Long) As String
            Dim num As Integer
            Dim Si As String()
            Dim dblval As Double

            Si = New String() {" B", " KB", " MB", " GB", " TB", " PB"}
            If value < 1 Then
                num = 0
            Else
                ' The unit index is the whole number of 1024 powers in value. For example, 1536
                ' gives Log = 1.058, so the index is 1 and the unit is KB. Zero and negative
                ' values stay in bytes.
                num = Convert.ToInt32(System.Math.Floor(System.Math.Log(value, 1024)))
            End If
            ' Rounds to one decimal place, so 1536 becomes "1.5 KB". ToString uses the current
            ' culture's decimal separator.
            dblval = System.Math.Round(value / System.Math.Pow(1024, num), 1)
            Return dblval.ToString & Si(num)

        End Function

        ''' <summary>
        ''' Convert a decimal number to the approximate fraction representation.
        ''' </summary>
        ''' <param name="x">The target number. If greater than one, the whole number
        ''' portion is added into the numerator of the fraction.</param>
        ''' <param name="errorMargin">The allowed difference between x and the fraction.</param>
        Public Shared Function ConvertNumberToFraction(x As Double, Optional errorMargin As Double = 0.001) As String
            Dim retValue As String
            Dim whole As Long

            Dim u, l As Long 'Format of the numerator and denominator in the fraction..
            Dim um, lm As Integer
            Dim un, ln As Integer

            Dim um1, lm1 As Double
            Dim foundSoln As Boolean
            Dim belowTarget As Boolean

            ' Floor keeps x in [0, 1) for negatives too. For example, -0.25 gives whole = -1 and x
            ' = 0.75, which formats as -1/4.
            whole = CLng(System.Math.Floor(x))
            x -= whole

            If x < errorMargin Then
                u = whole
                l = 1
            ElseIf x >= 1 - errorMargin Then
                u = whole + 1
                l = 1
            Else
                ' This is a Stern-Brocot search. It starts between 0/1 and 1/1, and each mediant
                ' replaces the bound on its side of x.
                um = 0
                un = 1
                ln = 1
                lm = 1
                'Search for the closest fraction to x between the lower bound um/lm and the upper bound un/ln.
                While True
                    'Compare x with the mediant of the two bounds.
                    'If that difference is small enough, a solution was found: exit the search loop.

                    foundSoln = True

                    um1 = um + un
                    lm1 = lm + ln
                    If (lm1 * (x + errorMargin)) < um1 Then
                        un = CInt(um1)
                        ln = CInt(lm1)
                        GoTo continue_while
                    End If
                    belowTarget = um1 < (x - errorMargin) * lm1
                    If belowTarget Then
                        um = CInt(um1)
                        lm = CInt(lm1)
                        GoTo continue_while
                    End If
                    ' The mediant is within errorMargin of x. For x = 0.75 the mediants go 1/2,
                    ' then 2/3, then 3/4, which stops the search.
                    Exit While
continue_while:
                End While

                'Format an answer for this.
                u = CLng(whole * lm1 + um1)
                l = CLng(lm1)

            End If

            retValue = $"{u}/{l}"
            Return retValue

        End Function
    End Class
End Namespace
