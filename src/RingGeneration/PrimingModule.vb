' Computes where primers go along each explosive charge of a hole and records them as PrimingPoint
' entries on the charge. It also defines a clamped, serializable fractional spacing used by one
' placement mode. primeHoles passes each hole's charges to PrimeCharges. PrimeCharges clones the
' PrimingParameters under a shared mutex, then for each charge clears its points, works out the
' usable span from end-of-charge and void distances, and places points by the chosen start mode.
' An in-blast charge that cannot be primed raises ViolatePrimingException, which stops the
' remaining charges. PrimerFractionalSpacing persists itself either as a versioned binary record
' or through its DataSaveClass property bag.
Imports iRing.Utilities
Imports iRing.Aegis.Base
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core
Imports System.Threading
Imports Serilog

Imports Newtonsoft.Json

Namespace RingGeneration


    ''' <summary>
    ''' Defines a fractional distance between sub-charges, expresses a fraction of a charge.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PrimerFractionalSpacing
        Implements IComparable(Of PrimerFractionalSpacing), IEquatable(Of PrimerFractionalSpacing)

#Region "Fields/Properties"

        ''' <summary>
        ''' The setter keeps the value within 0 to 1, so 1.3 stores 1.0 and -0.2 stores 0.0.
        ''' Ordering, equality and hashing use only this value.
        ''' </summary>
        Public Property FractionalSpacing As Double
            Get
                Return m_fractionalSpacing
            End Get
            Set(value As Double)
                If value > 1.0 Then
                    m_fractionalSpacing = 1.0
                ElseIf value < 0.0 Then
                    m_fractionalSpacing = 0.0
                Else
                    m_fractionalSpacing = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Negative input is stored as 0, so such an entry applies to any charge of non-negative
        ''' length in fractional priming.
        ''' </summary>
        Public Property MinimumChargeLength As Double
            Get
                Return m_minimumChargeLength
            End Get
            Set(value As Double)
                If value >= 0.0 Then
                    m_minimumChargeLength = value
                Else
                    m_minimumChargeLength = 0.0
                End If
            End Set
        End Property

#End Region

#Region "Serialization"

        ''' <summary>
        ''' Write puts this format number first, and Read checks it through
        ''' VersionHelpers.CheckVersion before reading the fields.
        ''' </summary>
        Private Const WRITTEN_DATA_FORMAT As Integer = 1
        ''' <summary>
        ''' Read assigns these backing fields directly, so values read from a stream skip the
        ''' clamping the property setters apply.
        ''' </summary>
        Private m_fractionalSpacing As Double
        Private m_minimumChargeLength As Double

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Assigns through the property setter, so the argument is clamped to 0..1;
        ''' MinimumChargeLength stays 0.
        ''' </summary>
        Public Sub New(fractionalSpacing As Double)
            Me.FractionalSpacing = fractionalSpacing
        End Sub

        Public Sub New(inputStream As Stream)
            Read(inputStream)
        End Sub


        ''' <summary>
        ''' Reads an Int32 format number, then two Doubles in the order Write emits them: spacing,
        ''' then minimum charge length. The reader is not disposed, so the stream stays open and
        ''' positioned just after the record.
        ''' </summary>
        Public Sub Read(inputStream As Stream)

            Dim br As BinaryReader
            Dim dataFormat As Integer

            br = New BinaryReader(inputStream)
            dataFormat = br.ReadInt32
            VersionHelpers.CheckVersion(WRITTEN_DATA_FORMAT, dataFormat, Me.GetType.Name)

            With br
                ' Format 1 and any later format read the same two fields; CheckVersion decides
                ' which formats get this far.
                If dataFormat >= 1 Then
                    m_fractionalSpacing = .ReadDouble
                    m_minimumChargeLength = .ReadDouble
                End If
            End With

        End Sub

        ''' <summary>
        ''' Emits the layout Read expects: the current format number, then spacing and minimum
        ''' charge length as Doubles.
        ''' </summary>
        Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version)

            Dim bw As BinaryWriter
            bw = New BinaryWriter(outputStream)
            bw.Write(WRITTEN_DATA_FORMAT)

            With bw
                .Write(m_fractionalSpacing)
                .Write(m_minimumChargeLength)
            End With

        End Sub

#End Region

#Region "Comparisons"

        ''' <summary>
        ''' Orders by FractionalSpacing alone, so instances that differ only in MinimumChargeLength
        ''' compare as 0. other must not be Nothing.
        ''' </summary>
        Public Function CompareTo(other As ZaltaLor.RingGeneration.PrimerFractionalSpacing) As Integer Implements System.IComparable(Of ZaltaLor.RingGeneration.PrimerFractionalSpacing).CompareTo
            Return Me.FractionalSpacing.CompareTo(other.FractionalSpacing)
        End Function

        ''' <summary>
        ''' Compares FractionalSpacing only, matching CompareTo and GetHashCode, so collections
        ''' treat spacings that differ only in minimum charge length as duplicates.
        ''' </summary>
        Public Overloads Function Equals(other As ZaltaLor.RingGeneration.PrimerFractionalSpacing) As Boolean Implements System.IEquatable(Of ZaltaLor.RingGeneration.PrimerFractionalSpacing).Equals

            If other Is Nothing Then Return False
            If Me Is other Then Return True
            Return Me.FractionalSpacing = other.FractionalSpacing

        End Function

        Public Overrides Function Equals(obj As Object) As Boolean

            ' Two objects are equal if they belong to the same type and contain the same data values

            If obj Is Nothing Then Return False
            If TypeOf obj Is PrimerFractionalSpacing = False Then Return False
            ' Delegates to the typed overload so both Equals paths share one rule.
            Return Equals(DirectCast(obj, PrimerFractionalSpacing))

        End Function

        Public Overrides Function GetHashCode() As Integer

            ' Hashes the same single value Equals compares, so equal instances always share a hash
            ' code.
            Return Me.FractionalSpacing.GetHashCode

        End Function


#End Region

#Region "Data representation for save files."

        ''' <summary>
        ''' Rebuilds an instance from its save-file representation through the bag's loader.
        ''' </summary>
        Public Shared Function LoadfromSaveObject(
       data As PrimerFractionalSpacing.DataSaveClass) As PrimerFractionalSpacing


            Return PrimerFractionalSpacing.DataSaveClass.LoadToDetonatorDelayObject(data)
        End Function
        ''' <summary>
        ''' Returns a snapshot of both values taken at call time.
        ''' </summary>
        Public Function GetDataSaveObject() As PrimerFractionalSpacing.DataSaveClass

            Return New PrimerFractionalSpacing.DataSaveClass(Me)
        End Function

        Partial Public Class DataSaveClass

            ''' <summary>
            ''' Lets the bag be created empty and filled by setting its properties.
            ''' </summary>
            Public Sub New()

            End Sub

            Public Sub New(source As PrimerFractionalSpacing)
                FractionalSpacing = source.FractionalSpacing
                MinimumChargeLength = source.MinimumChargeLength
            End Sub

            ''' <summary>
            ''' These are plain auto-properties with no clamping, so out-of-range values are held as
            ''' given until they are loaded back.
            ''' </summary>
            Public Property FractionalSpacing As Double
            Public Property MinimumChargeLength As Double

            ''' <summary>
            ''' Assigns through the PrimerFractionalSpacing setters, so a saved spacing of 1.5 loads
            ''' as 1.0 and a negative minimum length loads as 0.
            ''' </summary>
            Public Shared Function LoadToDetonatorDelayObject(
                           data As PrimerFractionalSpacing.DataSaveClass) As PrimerFractionalSpacing

                Dim _object As PrimerFractionalSpacing

                _object = New PrimerFractionalSpacing With {
                .FractionalSpacing = data.FractionalSpacing,
                .MinimumChargeLength = data.MinimumChargeLength
        }
                Return _object

            End Function

        End Class

#End Region

    End Class

    ''' <summary>
    ''' Module for generating primer positions in charges and holes
    ''' </summary>
    Public Class PrimingModule

        ''' <summary>
        ''' Being Shared, this mutex covers all PrimingModule instances and serializes calls to
        ''' parameters.Clone when callers share one parameter object.
        ''' </summary>
        Private Shared mut As New Mutex()
        ''' <summary>
        ''' Captures Serilog's global logger at construction; replacing Log.Logger later does not
        ''' affect this instance.
        ''' </summary>
        Private ReadOnly logger As ILogger = Log.Logger

        ''' <summary>
        ''' Primes the holes one after another. An exception from PrimeCharges ends the loop and
        ''' leaves later holes untouched.
        ''' </summary>
        Public Sub primeHoles(holes As IEnumerable(Of Hole), parameters As PrimingParameters)
            Dim id = Thread.CurrentThread.ManagedThreadId
            For Each hole In holes
                logger.Debug("{ThreadId} Primer dialog - priming hole {HoleId} in ring {RingId}", id, hole.Id, hole.Ring.ID)
                PrimeCharges(hole.Charges, parameters)
            Next
        End Sub

        ''' <summary>
        ''' Replaces each charge's priming points with newly computed ones. Only the Clone call runs
        ''' under the mutex, and all later reads use the clone. Throws ViolatePrimingException for
        ''' an in-blast charge that is too short to prime or ends with no points.
        ''' </summary>
        Public Sub PrimeCharges(charges As IEnumerable(Of Charge), parameters As PrimingParameters)
            ' Nothing parameters return before any charge is touched, so existing points stay as
            ' they were.
            If IsNothing(parameters) = True Then Exit Sub
            mut.WaitOne()
            Dim targetParameters = parameters.Clone()
            mut.ReleaseMutex()
            ' A clone missing its primer or detonator also leaves every charge unchanged.
            If IsNothing(targetParameters) = True Then Exit Sub
            If IsNothing(targetParameters.Primer) = True Then Exit Sub
            If IsNothing(targetParameters.Detonator) = True Then Exit Sub

            Dim id = Thread.CurrentThread.ManagedThreadId
            Dim listQ As List(Of Charge) = charges.ToList()

            For Each charge In listQ
                ' The index is found by searching a copy of the list and is used only in the log
                ' message.
                logger.Debug("{ThreadId} PrimeCharges - charge {ind}", id, listQ.ToList().IndexOf(charge))

                ' Points are rebuilt from scratch, so a charge skipped below for being too short
                ' ends up with none.
                charge.primingPoints.Clear()

                'First check how much of the charge you can use for priming.
                Dim availableChargeForPriming = charge.length - targetParameters.DistanceToEndOfCharge

                ' Example: a 0.3 m charge with a 0.5 m distance to end gives -0.2. NaN, for
                ' instance from a NaN length, is handled the same way.
                If availableChargeForPriming < 0.0 OrElse Double.IsNaN(availableChargeForPriming) Then
                    logger.Debug("{ThreadId} PrimeCharges - charge is not long enough to generate priming points", id)
                    If charge.isInBlast Then
                        logger.Debug("{ThreadId} PrimeCharges - charge is in blast zone", id)
                        Throw New ViolatePrimingException
                    End If
                    ' Charges outside the blast are skipped silently.
                    Continue For
                End If

                'For voids, last charge in the hole
                'charge that extend 0.8m beyond bench height by mistake.
                If charge.Hole.Charges.IndexOf(charge) = charge.Hole.Charges.Count - 1 Then 'Last charge in the tie up
                    ' The value getProjectionComponent returns for the charge collar serves as the
                    ' void length above this last charge.
                    Dim voidLength As Double = charge.Hole.getProjectionComponent(charge.collar)
                    ' Example: length 10, distance to end 0.5, void 0.2 and minimum distance to
                    ' void 1.0 give 0.7 < 1.0. The span then becomes 10 + 0.2 - 1.0 = 9.2 instead
                    ' of 9.5.
                    If voidLength + targetParameters.DistanceToEndOfCharge < targetParameters.MinimumDistanceToVoid Then 'Come from live to void.
                        'Therefore only priming is allowed upto minimumDistanceToVoid
                        availableChargeForPriming = charge.length + voidLength - targetParameters.MinimumDistanceToVoid
                    End If
                End If

                Dim usedMinimumDistanceToEndOfCharge = targetParameters.DistanceToEndOfCharge
                ' For the first charge of a breakthrough hole, the offset is the larger of the two
                ' distances, e.g. max(1.0, 0.5) = 1.0. Toe priming starts at this offset, and the
                ' primer count is measured from it.
                If charge.Hole.Breakthrough AndAlso charge.Hole.Charges.IndexOf(charge) = 0 Then
                    'Consider MinDistToVoid for BT-Holes.
                    usedMinimumDistanceToEndOfCharge = Math.Max(targetParameters.MinimumDistanceToVoid, targetParameters.DistanceToEndOfCharge)
                End If

                Dim adaptedChargeLength As Double = charge.length - usedMinimumDistanceToEndOfCharge
                ' Example: a 10 m charge with a 0.5 m offset and 3 m spacing gives floor((9.5 -
                ' 0.5) / 3) + 1 = 4 primers, and never fewer than 1.
                Dim numberOfPrimersToAdd As Integer = Math.Max(1, CInt(Math.Floor((availableChargeForPriming - usedMinimumDistanceToEndOfCharge) / targetParameters.MaxPrimerSpacing)) + 1)

                'General: Always add at least ONE Priming point.


                Dim i As Integer
                ' Toe, Collar and Center use the count above or their own counts. Even recomputes
                ' the count, and FractionalDistance ignores both count and span. A StartPosition
                ' matching none of these branches adds no points.
                If targetParameters.StartPosition = PrimingParameters.PrimerPlacementStart.Toe Then
                    'priming start with toe

                    For i = 0 To numberOfPrimersToAdd - 1

                        ' With the 10 m example, points go at 0.5, 3.5, 6.5 and 9.5.
                        charge.primingPoints.Add(New PrimingPoint(
                                                 usedMinimumDistanceToEndOfCharge + i * targetParameters.MaxPrimerSpacing, charge,
                                                 targetParameters.Primer, targetParameters.Detonator, targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                    Next
                ElseIf targetParameters.StartPosition = PrimingParameters.PrimerPlacementStart.Collar Then
                    'priming start with collar

                    For i = 0 To numberOfPrimersToAdd - 1

                        ' The same count is stepped down from the top of the span. With span 9.5,
                        ' offset 0.5 and spacing 4, n = 3 gives 9.5, 5.5 and 1.5, so the lowest
                        ' point need not sit at the offset.
                        charge.primingPoints.Add(New PrimingPoint(
                                                 availableChargeForPriming - (i * targetParameters.MaxPrimerSpacing), charge,
                                                 targetParameters.Primer, targetParameters.Detonator,
                                                 targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                    Next
                ElseIf targetParameters.StartPosition = PrimingParameters.PrimerPlacementStart.Center Then
                    'priming start with length center
                    Dim lengthCenter = charge.length / 2.0

                    ' This count includes the center point itself. Example: 10 m, offset 0.5,
                    ' spacing 3 gives ceil(4.5 / 3) = 2, so points go at 5 and 8.
                    Dim numberOfPrimersAfterCenter =
                        Math.Max(1, CInt(Math.Ceiling((availableChargeForPriming - lengthCenter) / targetParameters.MaxPrimerSpacing)))
                    ' This count also includes the center, which is why the loop below starts at
                    ' 1. The same example gives 2, so one point goes at 2. Points are appended
                    ' center first, then upward, then downward, so the list is not in position
                    ' order.
                    Dim numberOfPrimersBeforeCenter =
                        CInt(Math.Ceiling((lengthCenter - usedMinimumDistanceToEndOfCharge) / targetParameters.MaxPrimerSpacing))

                    'Primers after the length center.
                    For i = 0 To numberOfPrimersAfterCenter - 1

                        charge.primingPoints.Add(New PrimingPoint(
                                                 lengthCenter + (i * targetParameters.MaxPrimerSpacing), charge, targetParameters.Primer, targetParameters.Detonator,
                                                 targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                    Next
                    'Primers before the length center.
                    For i = 1 To numberOfPrimersBeforeCenter - 1

                        charge.primingPoints.Add(New PrimingPoint(lengthCenter - (i * targetParameters.MaxPrimerSpacing), charge, targetParameters.Primer, targetParameters.Detonator,
                                                                  targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                    Next

                ElseIf targetParameters.StartPosition = PrimingParameters.PrimerPlacementStart.Even Then
                    'Equally spaced priming positions.

                    numberOfPrimersToAdd = Math.Max(1, CInt(Math.Ceiling(charge.length / targetParameters.MaxPrimerSpacing)) - 1)

                    ' A single point goes at mid-length and ignores both offsets; a 5 m charge
                    ' with 3 m spacing gives ceil(1.67) - 1 = 1.
                    If numberOfPrimersToAdd = 1 Then
                        charge.primingPoints.Add(New PrimingPoint(charge.length / 2, charge, targetParameters.Primer, targetParameters.Detonator,
                                                 targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                    Else

                        ' Example: 10 m with 3 m spacing gives ceil(3.33) - 1 = 3 points. Dividing
                        ' equally gives 10 / 4 = 2.5. The lower limit becomes max(0.5, 2.5) = 2.5,
                        ' and the upper limit becomes min(9.5, 7.5) = 7.5.
                        Dim unrestrictedDistance = charge.length / (numberOfPrimersToAdd + 1)
                        usedMinimumDistanceToEndOfCharge = Math.Max(usedMinimumDistanceToEndOfCharge, unrestrictedDistance)
                        availableChargeForPriming = Math.Min(availableChargeForPriming, charge.length - unrestrictedDistance)

                        If numberOfPrimersToAdd > 1 Then
                            ' The step spreads the points evenly between the two limits: (7.5 -
                            ' 2.5) / 2 = 2.5 gives 2.5, 5.0 and 7.5. When the offsets exceed the
                            ' equal division, the step shrinks so that both limits still hold.
                            unrestrictedDistance = (availableChargeForPriming - usedMinimumDistanceToEndOfCharge) / (numberOfPrimersToAdd - 1)
                        End If

                        For i = 0 To numberOfPrimersToAdd - 1

                            charge.primingPoints.Add(New PrimingPoint(
                                                     usedMinimumDistanceToEndOfCharge + i * unrestrictedDistance, charge,
                                                     targetParameters.Primer, targetParameters.Detonator,
                                                     targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                        Next
                        If numberOfPrimersToAdd = 0 Then
                            charge.primingPoints.Add(New PrimingPoint(0.5 * charge.length, charge, targetParameters.Primer, targetParameters.Detonator,
                                                     targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                        End If
                    End If
                ElseIf targetParameters.StartPosition = PrimingParameters.PrimerPlacementStart.FractionalDistance Then
                    ' priming based with a fractional distance from the toe of the charge.
                    logger.Debug("{ThreadId} PrimeCharges - priming from collar by fractional distance from charge end", id)
                    ' Each entry adds at most one point. Entries whose MinimumChargeLength exceeds
                    ' the charge length are passed over, so this mode can leave a charge with no
                    ' points.
                    For Each fractionalDistance In targetParameters.FractionalDistances

                        logger.Debug("{Thread} FractionalDistance - examine spacing of {fracSpc}", id, fractionalDistance.FractionalSpacing)
                        If charge.length >= fractionalDistance.MinimumChargeLength Then
                            ' The position is length × (1 − fraction), so a 10 m charge with
                            ' fraction 0.25 gives 7.5. The check below drops results outside
                            ' 0..length, which unclamped fractions read from a stream can produce.
                            Dim lengthFromCollar As Double = charge.length - fractionalDistance.FractionalSpacing * charge.length

                            ' skip any points which are within the charge - ie beyond the -ve buffer into the explosive
                            If lengthFromCollar > charge.length OrElse lengthFromCollar < 0 Then
                                Continue For
                            End If

                            logger.Debug("{Thread} FractionalDistance - create primer from collar at {dblPos}m", id, lengthFromCollar)
                            charge.primingPoints.Add(New PrimingPoint(lengthFromCollar, charge, targetParameters.Primer, targetParameters.Detonator,
                                                                      targetParameters.NumberOfPrimers, targetParameters.NumberOfDetonators))
                        End If
                    Next
                End If

                ' This guard runs after every mode. The throw stops the loop with earlier charges
                ' already re-primed, while later charges keep their old points because Clear has
                ' not yet run on them.
                If charge.isInBlast AndAlso charge.primingPoints.Count = 0 Then
                    logger.Debug("{ThreadId} PrimeCharges - charge is in blast zone but no priming points generated", id)
                    Throw New ViolatePrimingException
                End If
            Next

        End Sub

    End Class

End Namespace
