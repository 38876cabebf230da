Imports System.Drawing.Drawing2D
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Serialization
Imports System.ComponentModel

<LicenseProvider(GetType(j.gg))>
Public Class PrimingPointFactory
    ''' <summary>
    ''' Uses the provided datapackage to create a primingpoint. Checks for the validity of the data package.
    ''' </summary>
    ''' <param name="dataPackage">The datapackage to be used.</param>
    ''' <returns>A primingpoint or nothing, if the datapackage was invalid.</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadFromDataPackage(ByVal dataPackage As PrimingPointDP) As PrimingPoint
        ' A null package gives Nothing instead of an exception, as the summary promises.
        If dataPackage Is Nothing Then Return Nothing
        Return PrimingPointDP.LoadFromDataPackage(dataPackage)
    End Function

    ''' <summary>
    ''' Copies by a round trip through the data package, so only state that GetDataPackage captures
    ''' reaches the copy.
    ''' </summary>
    Public Shared Function JSONClone(ByVal pp As PrimingPoint) As PrimingPoint
        ' Null in gives null out, without calling GetDataPackage.
        If pp Is Nothing Then Return Nothing
        Return LoadFromDataPackage(pp.GetDataPackage)
    End Function

    ''' <summary>
    ''' Factory function to create priming points with parameters.
    ''' </summary>
    ''' <param name="primingPoint">Priming point</param>
    ''' <param name="primeTime">Time to raudus prime [s]</param>
    ''' <param name="charge">Charge type</param>
    ''' <param name="primer">Primer type</param>
    ''' <param name="detonator">Detonator type</param>
    ''' <param name="numberOfPrimers">Number of primers</param>
    ''' <param name="numberOfDetonators">Number of detonators</param>
    ''' <returns>Priming point</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateWithDelay(primingPoint As Double, primeTime As Double, charge As Charge, primer As Primer,
                                           detonator As Detonator, numberOfPrimers As Integer,
                                           numberOfDetonators As Integer) As PrimingPoint
        Dim result As PrimingPoint
        result = New PrimingPoint(primingPoint, charge, primer, detonator, numberOfPrimers, numberOfDetonators)
        ' The constructor called here takes no prime time, so it is assigned after construction.
        result.PrimeTime = primeTime
        Return result
    End Function


    ''' <summary>
    ''' Create a simple priming point with no delay, one primer and one detonator.
    ''' </summary>
    ''' <param name="primingPoint">Depth of priming point ([m] or [s])</param>
    ''' <param name="charge">Type of charge used for priming</param>
    ''' <param name="primer">Type of primer used for priming</param>
    ''' <param name="detonator">Type of detonator used for priming</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSimplePrimingPoint(primingPoint As Double, charge As Charge, primer As Primer, detonator As Detonator) As PrimingPoint
        ' The primer and detonator counts are fixed at one each. Prime time is left as the
        ' constructor sets it.
        Dim result = New PrimingPoint(primingPoint, charge, primer, detonator, 1, 1)
        Return result
    End Function

    Shared Sub New()
        ' Runs once, before the first use of the class. A failed license check makes every later
        ' use of the type fail.
        LicenseManager.Validate(GetType(PrimingPointFactory))
    End Sub
End Class
