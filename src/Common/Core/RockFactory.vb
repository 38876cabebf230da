Imports System.Runtime.CompilerServices
Imports ZaltaLor.Extensions

Namespace Common.Core
<System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class RockFactory

#Region "Constructors"

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Shared Sub New()
        ' Runs once before the first use of RockFactory; if the licence check throws, the type
        ' fails to initialise and every later call to it fails.
        System.ComponentModel.LicenseManager.Validate(GetType(RockFactory))
    End Sub

#End Region '"Constructors"

#Region "Methods"

    ''' <summary>
    ''' This method constructs a Rock object by cloning a given Rock object.
    ''' </summary>
    ''' 
    ''' <param name="rock">The rock to clone.</param>
    ''' <param name="useCustomSTS">Represent if the value is true then the custom STS value will be used to set up the new Rock object.</param>
    ''' <param name="customSTS">The custom STS value.</param>
    ''' <returns>The constructed Rock object.</returns>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function ConstructRock(ByVal rock As Rock, ByVal useCustomSTS As Boolean, ByVal customSTS As Double) As Rock
        If Not rock Is Nothing Then
            Dim clonedRock As Rock
            clonedRock = rock.Clone()

            ' Here customSTS is ignored and never checked, so any value may be passed.
            If useCustomSTS = False Then
                Rock.UpdateCalculations(clonedRock)
                Return clonedRock
            Else
                ' The strength must be set before UpdateCalculations so the derived values are
                ' based on it.
                clonedRock.StaticTensileStrength = customSTS
                Rock.UpdateCalculations(clonedRock)
            End If

            Return clonedRock

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This method constructs a Rock object by cloning a given Rock object + set the custom STS
    ''' </summary>
    ''' 
    ''' <param name="rock">The rock to clone.</param>
    ''' <param name="customSTS">The custom STS value.</param>
    ''' <returns>The constructed Rock object.</returns>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function ConstructRock(ByVal rock As Rock, ByVal customSTS As Double) As Rock
        Dim invalidCustomSTS As Boolean
        ' The strength is checked before the rock, so a rejected strength gives Nothing even when
        ' a rock is given.
        invalidCustomSTS = customSTS.isNanOrLessThanOrEqualToZero

        If invalidCustomSTS Then
            Return Nothing
        Else
            If Not rock Is Nothing Then
                Dim clonedRock As Rock
                clonedRock = rock.Clone()

                clonedRock.StaticTensileStrength = customSTS
                Rock.UpdateCalculations(clonedRock)
                Return clonedRock
            Else
                Return Nothing
            End If
        End If
    End Function

#End Region '"Methods"

End Class
End Namespace
