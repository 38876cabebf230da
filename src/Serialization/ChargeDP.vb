' Converts between a Charge and a flat package of its collar and toe points, explosive, radius,
' priming points and sequence numbers. GetDataPackage passes each sub-object to its own package
' type. LoadFromDataPackage goes the other way: it rebuilds the collar-to-toe polyline, constructs
' the charge from it, and then attaches the loaded priming points to that charge.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace Serialization

    <LicenseProvider(GetType(enc))>
    Public Class ChargeDP

        Shared Sub New()
            ' LicenseManager.Validate throws when no valid license is granted for the type, and
            ' the shared constructor runs before the type is first used, so both conversion
            ' directions fail in that case.
            LicenseManager.Validate(GetType(ChargeDP))
        End Sub

        Public Property CollarPoint As Point3DP
        Public Property ToePoint As Point3DP
        Public Property Explosive As ExplosiveDP
        Public Property Radius As Double
        Public Property PrimingPoints As List(Of PrimingPointDP)
        Public Property BlastId As Integer
        Public Property Sequence As Integer
        Public Property RelativeSequence As Integer


        Public Shared Function GetDataPackage(c As Charge) As ChargeDP
            Dim answer As ChargeDP

            answer = New ChargeDP

            Dim primingPointDPs As List(Of PrimingPointDP)
            primingPointDPs = New List(Of PrimingPointDP)
            For Each primingPoint In c.primingPoints
                primingPointDPs.Add(PrimingPointDP.GetDataPackage(primingPoint))
            Next

            With answer
                .Explosive = ExplosiveDP.GetDataPackage(c.Explosive)
                ' A missing collar or toe stays Nothing in the package instead of being converted.
                .CollarPoint = If(c.collar Is Nothing, Nothing, Point3DP.GetDataPackage(c.collar))
                .ToePoint = If(c.toe Is Nothing, Nothing, Point3DP.GetDataPackage(c.toe))
                .PrimingPoints = primingPointDPs
                .Radius = c.Radius
                .BlastId = c.BlastId
                .Sequence = c.Sequence
                .RelativeSequence = c.RelativeSequence
            End With

            Return answer
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As ChargeDP) As Charge
            If dataPackage Is Nothing Then Return Nothing
            Dim explosive As Explosive = ExplosiveDP.LoadFromDataPackage(dataPackage.Explosive)

            Dim dpCollarPoint = Point3DP.LoadFromDataPackage(dataPackage.CollarPoint)
            Dim dpToePoint = Point3DP.LoadFromDataPackage(dataPackage.ToePoint)

            Dim line As Polyline
            Dim tempCharge As Charge
            ' The polyline is built only when both ends load, with the collar first and the toe
            ' second. If either end is missing, the charge is constructed with no line.
            line = If(dpCollarPoint IsNot Nothing AndAlso dpToePoint IsNot Nothing,
                      New Polyline(New List(Of Point3)({dpCollarPoint, dpToePoint})),
                      Nothing)
            ' The charge must exist before its priming points are loaded, because each loaded
            ' priming point is given this instance as its owner.
            tempCharge = New Charge(line, explosive, dataPackage.Radius)
            With tempCharge
                .BlastId = dataPackage.BlastId
                .Sequence = dataPackage.Sequence
                .RelativeSequence = dataPackage.RelativeSequence
            End With


            Dim primingPoints As New List(Of PrimingPoint)
            For Each primingPointDp In dataPackage.PrimingPoints
                Dim tempPrimingPoint = PrimingPointDP.LoadFromDataPackage(primingPointDp)

                ' Entries that load as Nothing are dropped. For example, a package with three
                ' priming points, one of which loads as Nothing, gives a charge with two.
                If tempPrimingPoint Is Nothing Then Continue For

                tempPrimingPoint.Charge = tempCharge
                primingPoints.Add(tempPrimingPoint)
            Next

            ' The loaded points are appended in one batch, after every one of them already refers
            ' to the charge.
            tempCharge.primingPoints.AddRange(primingPoints)

            Return tempCharge
        End Function

        ''' <summary>
        ''' Names the type accepted by this package, which here is only this class.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()
            Return New String() {
                NameOf(ChargeDP)
                }
        End Function

    End Class
End Namespace
