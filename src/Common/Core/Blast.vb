' Models one blast as a list of charges, with timing, sequencing and fragmentation results, and
' raises PropertyChanged when its settable values change. Duration and the involved rings are
' computed on first read and cached; ChangesMade clears both caches. Mass, energy and count
' figures are worked out again from the charges on every read. ReadFromStream and WriteToStream
' keep a versioned binary layout that must stay in step field by field. computeTransform looks for
' a rotation that packs the charge polylines into the smallest bounding box, and stores that
' matrix, its inverse and transformed copies of the charges.
Imports iRing.Aegis.Base
Imports System.ComponentModel
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Distributions
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
''' <summary>
''' Editing the Charges list does not raise PropertyChanged or clear the cached rings and duration;
''' callers must call ChangesMade after they add, remove or move charges.
''' </summary>
Public Class Blast : Implements INotifyPropertyChanged, ICoreEntity
	Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Every setter in the class calls this with a literal name that equals the matching
	''' *_PROPERTY_IDENTIFIER constant, so listeners can compare against those constants.
	''' </summary>
	Protected Overridable Sub OnPropertyChanged(propertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
	End Sub

	Private _id As String
	Public Const ID_PROPERTY_IDENTIFIER As String = "Id"
    Public Property ID As String Implements ICoreEntity.ID
        Get
            Return Me._id
        End Get
        Set(value As String)
            ' String.Equals handles Nothing on either side, so going from Nothing to a value
            ' raises the event and setting Nothing twice does not.
            If Not String.Equals(Me._id, value) Then
                Me._id = value
                Me.OnPropertyChanged("Id")
            End If
        End Set
    End Property

    Private _timingParameters As RingGeneration.TimingParameters
    Public Const TIMING_PARAMETERS_PROPERTY_IDENTIFIER As String = "TimingParameters"
    Public Property TimingParameters As RingGeneration.TimingParameters
        Get
            Return Me._timingParameters
        End Get
        Set(value As RingGeneration.TimingParameters)
            ' The test compares references, so assigning another instance with the same settings
            ' still counts as a change and raises the event.
            Dim flag As Boolean = Me._timingParameters Is value
            If Not flag Then
                Me._timingParameters = value
                Me.OnPropertyChanged("TimingParameters")
            End If
        End Set
    End Property

    Private _sequencingParameters As RingGeneration.SequencingParameters
    Public Const SEQUENCING_PARAMETERS_PROPERTY_IDENTIFIER As String = "SequencingParameters"
    Public Property SequencingParameters As RingGeneration.SequencingParameters
        Get
            Return Me._sequencingParameters
        End Get
        Set(value As RingGeneration.SequencingParameters)
            Dim flag As Boolean = Me._sequencingParameters Is value
            If Not flag Then
                Me._sequencingParameters = value
                Me.OnPropertyChanged("SequencingParameters")
            End If
        End Set
    End Property

    Private _automaticTiming As Boolean
    Public Const AUTOMATIC_TIMING_PROPERTY_IDENTIFIER As String = "AutomaticTiming"
    Public Property AutomaticTiming As Boolean
        Get
            Return Me._automaticTiming
        End Get
        Set(value As Boolean)
            If _automaticTiming <> value Then
				_automaticTiming = value
                Me.OnPropertyChanged("AutomaticTiming")
            End If
        End Set
    End Property

    Public Const CHARGES_PROPERTY_IDENTIFIER As String = "Charges"
    ''' <summary>
    ''' Protected and read-only from outside: callers change the list's contents, not the list
    ''' itself, which the constructor always creates as empty.
    ''' </summary>
    Protected _charges As List(Of Charge)
    Public ReadOnly Property Charges As System.Collections.Generic.List(Of Charge)
        Get
            Return Me._charges
        End Get
    End Property

    Private _ringsInvolved As System.Collections.Generic.List(Of Ring)
    Public ReadOnly Property Rings As System.Collections.Generic.List(Of Ring)
        Get
            ' A null field means the cache is stale; ChangesMade sets it back to Nothing so the
            ' next read rebuilds it from the current charges.
            If Me._ringsInvolved Is Nothing Then
                Me._ringsInvolved = Me.GetRingsInvolved()
            End If
            Return Me._ringsInvolved
        End Get
    End Property

    ''' <summary>
    ''' Marks both lazy caches stale: Nothing for the rings and NaN for the duration, which makes
    ''' the next Rings or Duration read recompute. It raises no notification.
    ''' </summary>
    Public Overridable Sub ChangesMade()
		Me._ringsInvolved = Nothing
		Me._duration = Double.NaN
	End Sub

    ''' <summary>
    ''' The rings whose holes hold the blast's charges, each once, in charge order.
    ''' </summary>
    Protected Overridable Function GetRingsInvolved() As List(Of Ring)
        ' Charges with no hole, or whose hole has no ring, are skipped. Distinct relies on Ring's
        ' own equality to drop repeats.
        Return Me._charges.Where(Function(c) c.Hole IsNot Nothing AndAlso c.Hole.Ring IsNot Nothing).Select(Function(c) c.Hole.Ring).Distinct().ToList()
    End Function

    Protected _boundingBox As Tuple(Of Point3, Point3)

	Private _duration As Double
	Public ReadOnly Property Duration As Double
		Get
			' NaN means not yet computed. The constructor and ChangesMade both set it, so a value
			' stays cached until the next ChangesMade.
			If Double.IsNaN(Me._duration) Then
				Me.ComputeDuration()
			End If
            Return Me._duration
        End Get
    End Property

    ''' <summary>
    ''' Time from the earliest charge start to the latest charge end; 0 for a blast with no charges.
    ''' </summary>
    Protected Overridable Sub ComputeDuration()
        If Me.IsEmpty Then
            Me._duration = 0
        Else
            ' For example, charges spanning 0–25 and 10–40 give 40 − 0 = 40. The latest end and
            ' the earliest start can come from different charges.
            Me._duration = Me._charges.Max(Function(c) c.endTime()) - Me._charges.Min(Function(c) c.startTime())
        End If
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Checks for a null list as well as an empty one, so ComputeDuration and
            ' computeTransform can rely on it before they touch the charges.
            Return Me._charges Is Nothing OrElse Me._charges.Count = 0
        End Get
    End Property
    Public Const MASS_OF_EXPLOSIVES_PROPERTY_IDENTIFIER As String = "MassOfExplosives"
    ''' <summary>
    ''' Not cached: the extension runs over the current charges on every read, and no event is
    ''' raised when the charges change.
    ''' </summary>
    Public ReadOnly Property MassOfExplosives As Double
        Get
            Return Me._charges.CalculateMassOfExplosives(
			)
        End Get
    End Property

    Public Const MASS_OF_EXPLOSIVES_RELATIVE_TO_ANFO_PROPERTY_IDENTIFIER As String = "MassOfExplosivesRelativeToAnfo"
    Public ReadOnly Property MassOfExplosivesRelativeToAnfo As Double
        Get
            Return Me._charges.CalculateMassOfExplosivesRelativeToAnfo(
			)
        End Get
    End Property

    Public Const BULK_INTERNAL_ENERGY_OF_EXPLOSIVES_PROPERTY_IDENTIFIER As String = "BulkInternalEnergyOfExplosives"
    Public ReadOnly Property BulkInternalEnergyOfExplosives As Double
        Get
            Return Me._charges.CalculateBulkInternalEnergyOfExplosives(
			)
        End Get
    End Property

    Public Const PRIMER_COUNT_PROPERTY_IDENTIFIER As String = "PrimerCount"
    ''' <summary>
    ''' Counts are returned as Double, which keeps them in the same numeric type as the other
    ''' derived figures.
    ''' </summary>
    Public ReadOnly Property PrimerCount As Double
        Get
            Return Me._charges.GetPrimerCount(
			)
        End Get
    End Property

    Public Const DETONATOR_COUNT_PROPERTY_IDENTIFIER As String = "DetonatorCount"
    Public ReadOnly Property DetonatorCount As Double
        Get
            Return Me._charges.GetDetonatorCount(
			)
        End Get
    End Property

    Public Const RING_COUNT_PROPERTY_IDENTIFIER As String = "RingCount"
    ''' <summary>
    ''' Reads through the cached Rings list, so the count stays stale until ChangesMade is called
    ''' after the charges are edited.
    ''' </summary>
    Public ReadOnly Property RingCount As Double
        Get
            Return Me.Rings.Count
        End Get
    End Property

    Public Const CHARGE_COUNT_PROPERTY_IDENTIFIER As String = "ChargeCount"
    Public ReadOnly Property ChargeCount As Double
        Get
            Return Me.Charges.Count
        End Get
    End Property

    Public Overridable Property Color As System.Drawing.Color

    Public Const POTENTIAL_ERRORS_IN_VOLUME_PROPERTY_IDENTIFIER As String = "PotentialVolumeErrors"
	Private _potentialVolumeErrors As Boolean
	Public Property PotentialVolumeErrors As Boolean
		Get
			Return Me._potentialVolumeErrors
        End Get
		Set(value As Boolean)
			Dim pinicsInntcompCheckSame As Boolean = Me._potentialVolumeErrors = value
			If pinicsInntcompCheckSame Then
				Return
			End If
			Me._potentialVolumeErrors = value
			Me.OnPropertyChanged("PotentialVolumeErrors")
        End Set
    End Property

    Public Const ORE_DISTRIBUTION_PROPERTY_IDENTIFIER As String = "OreDistribution"
	Private _oreDistribution As FragmentationDistribution
	Public Property OreDistribution As FragmentationDistribution
        Get
            Return Me._oreDistribution
        End Get
		Set(value As FragmentationDistribution)
			Dim pinicsInntcompCheckSame As Boolean = Me._oreDistribution Is value
			If pinicsInntcompCheckSame Then
				Return
			End If
			Me._oreDistribution = value
			Me.OnPropertyChanged("OreDistribution")
        End Set
    End Property

    Public Const ORE_VOLUME_BROKEN_PROPERTY_IDENTIFIER As String = "OreVolumeBroken"
	Private _oreVolumeBroken As Double
	Public Property OreVolumeBroken As Double
		Get
			Return Me._oreVolumeBroken
		End Get
		Set(value As Double)
			' A change here also alters the two derived volume properties, so their names are
			' raised as well for bound views. Because NaN <> NaN is true, assigning NaN always
			' raises.
			If Me._oreVolumeBroken <> value Then
				Me._oreVolumeBroken = value
				Me.OnPropertyChanged("OreVolumeBroken")
				Me.OnPropertyChanged("PercentDilutionByVolume")
				Me.OnPropertyChanged("TotalVolumeBroken")
			End If
		End Set
	End Property

    Public Const HOST_ROCK_DISTRIBUTION_PROPERTY_IDENTIFIER As String = "HostRockDistribution"
	Private _hostRockDistribution As FragmentationDistribution
	Public Property HostRockDistribution As FragmentationDistribution
		Get
			Return Me._hostRockDistribution
		End Get
		Set(value As FragmentationDistribution)
			Dim flag As Boolean = Me._hostRockDistribution Is value
			If Not flag Then
				Me._hostRockDistribution = value
				Me.OnPropertyChanged("HostRockDistribution")
            End If
        End Set
    End Property

    Public Const HOST_ROCK_VOLUME_BROKEN_PROPERTY_IDENTIFIER As String = "HostRockVolumeBroken"
    Private _hostRockVolumeBroken As Double
    Public Property HostRockVolumeBroken As Double
        Get
            Return Me._hostRockVolumeBroken
        End Get
        Set(value As Double)
			' Same pattern as OreVolumeBroken: dilution and total volume depend on this value, so
			' they are notified too.
			Dim pinicsInntcompCheckSamed As Boolean = Me._hostRockVolumeBroken = value
            If Not pinicsInntcompCheckSamed Then
				Me._hostRockVolumeBroken = value
                Me.OnPropertyChanged("HostRockVolumeBroken")
                Me.OnPropertyChanged("PercentDilutionByVolume")
                Me.OnPropertyChanged("TotalVolumeBroken")
            End If
        End Set
    End Property

    Public Const PERCENT_DILUTION_BY_VOLUME_PROPERTY_IDENTIFIER As String = "PercentDilutionByVolume"
    Public ReadOnly Property PercentDilutionByVolume As Double
        Get
            ' Host rock as a share of the total broken volume. For example, ore 80 and host 20
            ' give 100 × 20 / 100 = 20. When both are 0, the Double division gives NaN instead of
            ' throwing.
            Return 100.0 * (Me._hostRockVolumeBroken / (Me._oreVolumeBroken + Me._hostRockVolumeBroken))
        End Get
    End Property

    Public Const TOTAL_DISTRIBUTION_PROPERTY_IDENTIFIER As String = "TotalDistribution"
	Private _totalDistribution As FragmentationDistribution
	Public Property TotalDistribution As FragmentationDistribution
		Get
			Return Me._totalDistribution
		End Get
		Set(value As FragmentationDistribution)
			Dim flag As Boolean = Me._totalDistribution Is value
			If Not flag Then
				Me._totalDistribution = value
				Me.OnPropertyChanged("TotalDistribution")
			End If
		End Set
	End Property

    Public Const TOTAL_VOLUME_BROKEN_PROPERTY_IDENTIFIER As String = "TotalVolumeBroken"
    Public ReadOnly Property TotalVolumeBroken As Double
        Get
            ' Sums the backing fields directly, so its value always matches the two volume
            ' properties, which notify it when they change.
            Return Me._oreVolumeBroken + Me._hostRockVolumeBroken
        End Get
    End Property

    Private _transformedChargePolylines As IEnumerable(Of Polyline)
    ''' <summary>
    ''' Set only by computeTransform, to the polylines under the best rotation found; it is Nothing
    ''' until that method has run.
    ''' </summary>
    Public ReadOnly Property TransformedChargePolylines As IEnumerable(Of Polyline)
        Get
            Return Me._transformedChargePolylines
        End Get
    End Property

	Private _transformedCharges As System.Collections.Generic.List(Of Charge)
    ''' <summary>
    ''' Filled by computeTransform with cloned charges, so rotating them never changes the original
    ''' charges.
    ''' </summary>
    Public ReadOnly Property TransformedCharges As List(Of Charge)
        Get
		Return Me._transformedCharges
 End Get
    End Property

    Private _transform As Double(,)
    ''' <summary>
    ''' The matrix for the chosen rotation plane; InverseTransform maps transformed coordinates back
    ''' to the original frame.
    ''' </summary>
    Public ReadOnly Property Transform As Double(,)
        Get
            Return Me._transform
        End Get
    End Property

    Private _inverseTransform As Double(,)
    Public ReadOnly Property InverseTransform As Double(,)
        Get
            Return Me._inverseTransform
        End Get
    End Property

    ''' <summary>
    ''' WriteToStream always writes this number and the layout of the newest branch in
    ''' ReadFromStream. Raising it means adding a matching read branch.
    ''' </summary>
    Private Const CURRENT_VERSION As Integer = 9
    ''' <summary>
    ''' returns the version of the read blast
    ''' </summary>
    ''' <remarks></remarks>
    Protected Function ReadFromStream(ByVal inputStream As System.IO.Stream) As Integer
        Dim br As System.IO.BinaryReader
        Dim version As Integer
        br = New System.IO.BinaryReader(inputStream)
        ' The version comes first in the stream, and every later field is read conditionally on
        ' it, so older files load with defaults for fields they lack.
        version = br.ReadInt32
        ' Reading goes on after this call with the version it was given, and the branches below
        ' handle each older layout.
        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(Blast.CURRENT_VERSION, version, Me.GetType.Name)
        Me._id = br.ReadString()
        ' From version 2 on, each optional nested object is preceded by a Boolean presence flag,
        ' matching the IsNot Nothing writes in WriteToStream.
        If version >= 2 Then
            If br.ReadBoolean Then
                Me._timingParameters = New RingGeneration.TimingParameters(inputStream)
            End If
            Me._automaticTiming = br.ReadBoolean
        End If
        If version >= 3 Then
            If br.ReadBoolean Then
                Me._sequencingParameters = New RingGeneration.SequencingParameters(inputStream)
            End If
        End If
        If version >= 4 Then
            ' Versions 7 and later store each distribution with a type tag that readDistribution
            ' decodes; versions 4 to 6 use the older layout in the Else branch.
            If version > 6 Then
                Me._oreVolumeBroken = br.ReadDouble
                Me._oreDistribution = Me.readDistribution(inputStream)
                Me._hostRockVolumeBroken = br.ReadDouble
                Me._hostRockDistribution = Me.readDistribution(inputStream)
                ' Only version 7 stores an extra Double between the host rock and total
                ' distributions. It is read and discarded to keep the stream aligned.
                If version <= 7 Then
                    br.ReadDouble()
                End If
                Me._totalDistribution = Me.readDistribution(inputStream)
            Else
                ' In the version 4–6 layout a leading Int32 and a Double before the total
                ' distribution are read and discarded; each distribution there can only be an
                ' ArbitraryDistribution behind a presence flag.
                br.ReadInt32()
                Me._oreVolumeBroken = br.ReadDouble
                If br.ReadBoolean Then
                    Me._oreDistribution = New ArbitraryDistribution(inputStream)
                End If
                Me._hostRockVolumeBroken = br.ReadDouble
                If br.ReadBoolean Then
                    Me._hostRockDistribution = New ArbitraryDistribution(inputStream)
                End If
                br.ReadDouble()
                If br.ReadBoolean Then
                    Me._totalDistribution = New ArbitraryDistribution(inputStream)
                End If
            End If
        End If
        If version >= 9 Then
            ' Goes through the property setter rather than the field, so loading a version 9 blast
            ' raises PotentialVolumeErrors if the flag is True.
            Me.PotentialVolumeErrors = br.ReadBoolean
        End If
        Return version
    End Function

    Private Function readDistribution(ByVal inputStream As IO.Stream) As FragmentationDistribution
        Dim result As FragmentationDistribution = Nothing
        ' Tags 1 to 4 match the ones written by _writeDistribution. Tag 0, or any other value,
        ' leaves the result as Nothing and reads nothing further.
        Select Case New IO.BinaryReader(inputStream).ReadInt32
            Case 1
                result = New ArbitraryDistribution(inputStream)
            Case 2
                result = New Weibull(inputStream)
            Case 3
                result = New DoubleWeibull(inputStream)
            Case 4
                result = New WipFragCurve(inputStream)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Always writes the CURRENT_VERSION layout; saveAsReleaseVersion is only passed on to the
    ''' nested writers.
    ''' </summary>
    Public Sub WriteToStream(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim bw As System.IO.BinaryWriter
        bw = New System.IO.BinaryWriter(outputStream)
        bw.Write(Blast.CURRENT_VERSION)
        bw.Write(Me._id)
        bw.Write(Me._timingParameters IsNot Nothing)
        ' Flushing before a nested object writes straight to the stream keeps this writer's
        ' pending bytes ahead of the nested data.
        bw.Flush()
        If Me._timingParameters IsNot Nothing Then
            Me._timingParameters.writeToStream(outputStream, saveAsReleaseVersion)
        End If
        bw.Write(Me._automaticTiming)
        bw.Write(Me._sequencingParameters IsNot Nothing)
        bw.Flush()
        If Me._sequencingParameters IsNot Nothing Then
            Me._sequencingParameters.writeToStream(outputStream, saveAsReleaseVersion)
        End If
        ' From here the order must match the version 7+ read path: ore volume, ore distribution,
        ' host volume, host distribution, total distribution, then the errors flag. There is no
        ' discarded Double, since that applies only to version 7.
        bw.Write(Me._oreVolumeBroken)
        Me._writeDistribution(Me._oreDistribution, outputStream, saveAsReleaseVersion)
        bw.Write(Me._hostRockVolumeBroken)
        Me._writeDistribution(Me._hostRockDistribution, outputStream, saveAsReleaseVersion)
        Me._writeDistribution(Me._totalDistribution, outputStream, saveAsReleaseVersion)
        ' This is read back only when the stored version is 9 or higher, which always holds for
        ' files written by this method.
        bw.Write(Me.PotentialVolumeErrors)
        bw.Flush()
    End Sub

    Private Sub _writeDistribution(ByVal fd As FragmentationDistribution, ByVal outputStream As IO.Stream, ByVal saveAsRelease As iRing.Aegis.Base.Version)
        Dim bw As New IO.BinaryWriter(outputStream)
        ' A missing distribution is written as tag 0, which readDistribution turns back into
        ' Nothing.
        If fd Is Nothing Then
            bw.Write(0)
        ElseIf TypeOf fd Is ArbitraryDistribution Then
            bw.Write(1)
            fd.writeToStream(outputStream, saveAsRelease)
        ElseIf TypeOf fd Is Weibull Then
            bw.Write(2)
            fd.writeToStream(outputStream, saveAsRelease)
        ElseIf TypeOf fd Is DoubleWeibull Then
            bw.Write(3)
            fd.writeToStream(outputStream, saveAsRelease)
        ElseIf TypeOf fd Is WipFragCurve Then
            bw.Write(4)
            fd.writeToStream(outputStream, saveAsRelease)
        Else
            ' Any other distribution type is written as tag 0 with no data, so it reloads as
            ' Nothing.
            bw.Write(0)
        End If
    End Sub

#Region "Rotate To Horizontal Plane Functions"
    Public Sub computeTransform()
        Dim charPolyList As System.Collections.Generic.IEnumerable(Of Polyline)
        Dim boundingPoints As System.Tuple(Of Point3, Point3)
        Dim boxMidpoint As Point3
        Dim smallestArea As Double
        Dim deg As Double
        Dim plane As CoordinatePlane3
        Dim matrix As Double(,)
        Dim transformedPolys As System.Collections.Generic.IEnumerable(Of Polyline)
        Dim boxArea As Double
        Dim pdoubBestAngle As Double
        Dim useInVolumeCharge As Charge
        Select Case True
            Case Me.IsEmpty
                ' Computing a transform needs at least one charge polyline; the empty case throws
                ' instead of leaving the transform fields unset.
                Throw New EmptyBlastException()

            Case Else
                'Rotate polyline about its bounding box midpoint until the boxArea is minimized'
                charPolyList = Me._charges.Select(Function(c) c.chargePolyline.Clone())
                ' The box midpoint becomes the fixed point of every trial plane, so each rotation
                ' pivots about the same centre.
                boundingPoints = charPolyList.GetBoundingBoxPoints()
                boxMidpoint = Point3.midpoint(boundingPoints.Item1, boundingPoints.Item2)
                smallestArea = Double.PositiveInfinity
                pdoubBestAngle = 0.00
                deg = 0.00
                Do
                    ' Each trial plane has a normal tilted by deg in one angular coordinate only.
                    ' Its XZ transform is the rotation being tested.
                    plane = New CoordinatePlane3(New Plane3(boxMidpoint, Vector3.CreateNormalVector(deg, 0.00)))
                    matrix = plane.getXZTransform()
                    transformedPolys = charPolyList.GetTransformedPolylines(matrix)
                    boundingPoints = transformedPolys.GetBoundingBoxPoints()
                    ' Only the x and y extent after transforming is scored, so the result is the
                    ' angle whose footprint in that frame is smallest.
                    boxArea = System.Math.Abs((boundingPoints.Item2.x - boundingPoints.Item1.x)) * System.Math.Abs((boundingPoints.Item2.y - boundingPoints.Item1.y))
                    ' The strict comparison keeps the earliest angle when areas tie. The first
                    ' pass always wins, because smallestArea starts at positive infinity.
                    If boxArea < smallestArea Then
                        smallestArea = boxArea
                        pdoubBestAngle = deg
                        Me._transformedChargePolylines = transformedPolys
                        Me._transform = matrix
                        Me._inverseTransform = plane.getInverseXZTransform()
                    End If
                    ' Steps of π/40 (4.5 degrees) from 0 up to about π/2, roughly 21 trial angles,
                    ' one quarter turn.
                    deg += System.Math.PI / 40.00
                Loop Until deg > (System.Math.PI / 2)
        End Select
        'Transform the charges to match the polylines'
        Me._transformedCharges = New List(Of Charge)()
        ' Runs after the search, using whichever matrix won. This rebuilds _transformedCharges
        ' from scratch on each call.
        For Each c As Charge In Me._charges
            ' Cloning with the same hole keeps the copy tied to the original hole and ring while
            ' its polyline is replaced.
            useInVolumeCharge = c.Clone(c.Hole)
            ' Transforms the original polyline rather than the clones used in the search, giving
            ' the same geometry as TransformedChargePolylines.
            useInVolumeCharge.chargePolyline = c.chargePolyline.GetTransformedPolyline(Me._transform)
            Me._transformedCharges.Add(useInVolumeCharge)
        Next c
    End Sub

#End Region

    Public Sub New()
        Me._charges = New List(Of Charge)
        ' NaN marks the duration as not yet computed, so the first Duration read runs
        ' ComputeDuration.
        Me._duration = Double.NaN
    End Sub

    Public Sub New(ByVal inputStream As System.IO.Stream)
        Me.New()
        ' Charges is left as the empty list created by New(); only the blast-level fields and
        ' distributions come from the stream, and the returned version is discarded.
        Me.ReadFromStream(inputStream)
    End Sub

End Class
End Namespace
