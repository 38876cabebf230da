' Holds the settings for laying out rings along a reference line: the line itself, burden values,
' start and end offsets, dump and azimuth angles stored in radians with degree views, a drill rig
' and ring limit options. Most setters raise PropertyChanged only when the value actually changes.
' The offset setters adjust the other offset when the two together would exceed the line length.
' The object is persisted two ways: a versioned binary stream, read by the stream constructor and
' written by writeToStream, which Clone also uses; and a DataSaveClass snapshot that also carries
' the reference line and rebuilds an object through the public setters.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Serialization

Namespace RingGeneration
Partial Public Class StopeLayoutParameters
    Implements INotifyPropertyChanged, ICloneable

#Region " Members "
    ''' <summary>
    ''' Each *_PROPERTY_IDENTIFIER constant is the name its matching setter passes to
    ''' OnPropertyChanged, so listeners can compare against these instead of literal strings.
    ''' </summary>
    Public Const REFERENCE_LINE_PROPERTY_IDENTIFIER As String = "ReferenceLine"
    Private m_referenceLine As PiecewiseLinearPath3
    Public Const BURDEN_PROPERTY_IDENTIFIER As String = "Burden"
    ''' <summary>
    ''' The constructor sets this to an empty list; version 7 streams fill it from a count-prefixed
    ''' block at the end of the data.
    ''' </summary>
    Private m_burden As List(Of Double)
    Public Const START_OFFSET_PROPERTY_IDENTIFIER As String = "StartOffset"
    Private m_startOffset As Double
    Public Const END_OFFSET_PROPERTY_IDENTIFIER As String = "EndOffset"
    Private m_endOffset As Double
    Public Const START_DUMP_PROPERTY_IDENTIFIER As String = "StartDump"
    Private m_startDump As Double
    ''' <summary>
    ''' Shared by the dump and azimuth setters: a new angle within 1e-7 radians of the stored one
    ''' counts as unchanged and raises no event.
    ''' </summary>
    Private Const DOUBLE_EQUAL_TOLERANCE As Double = 0.0000001
    Public Const END_DUMP_PROPERTY_IDENTIFIER As String = "EndDump"
    Private m_EndDump As Double
    Public Const START_DUMP_DEGREES_PROPERTY_IDENTIFIER As String = "StartDumpDegrees"
    Public Const END_DUMP_DEGREES_PROPERTY_IDENTIFIER As String = "EndDumpDegrees"
    Public Const START_AZIMUTH_PROPERTY_IDENTIFIER As String = "StartAzimuth"
    Private m_startAzimuth As Double
    Public Const START_AZIMUTH_DEGREES_PROPERTY_IDENTIFIER As String = "StartAzimuthDegrees"
    Public Const END_AZIMUTH_PROPERTY_IDENTIFIER As String = "EndAzimuth"
    Private m_EndAzimuth As Double
    Public Const END_AZIMUTH_DEGREES_PROPERTY_IDENTIFIER As String = "EndAzimuthDegrees"
    Public Const DICE_PROPERTY_IDENTIFIER As String = "Dice"
    Private m_dice As Boolean
    Public Const FLIP_LOOK_DIRECTION_PROPERTY_IDENTIFIER As String = "FlipLookDirection"
    Private m_flipLookDirection As Boolean
    Public Const DRILLRIG_PROPERTY_IDENTIFIER As String = "DrillRig"
    Private m_drillRig As DrillRig
    Public Const USE_RING_LIMIT_PROPERTY_IDENTIFIER As String = "UseRingLimit"
    Private m_UseRingLimit As Boolean
    Public Const RING_LIMIT_PROPERTY_IDENTIFIER As String = "RingLimit"
    Private m_RingLimit As Integer
    Public Const PLACE_RINGS_PERPENDICULAR_PROPERTY_IDENTIFIER As String = "PlaceRingsPerpendicular"
    Private m_PlaceRingsPerpendicular As Boolean
    Public Const STOP_DRILLING_OUTSIDE_STOPE_LIMIT_PROPERTY_IDENTIFIER As String = "StopDrillingIfOutsideStopeLimit"
    Private m_StopDrillingOutsideStopeLimit As Boolean

#End Region

#Region " Public properties "

    Public Property ReferenceLine() As PiecewiseLinearPath3
        Get
            Return m_referenceLine
        End Get
        Set(ByVal rl As PiecewiseLinearPath3)
            ' Reference equality: assigning the same instance, or Nothing while no line is set,
            ' exits before any work, so loaders can assign Nothing without reaching getSegmentAt.
            If Me.m_referenceLine Is rl Then Exit Property
            Me.m_referenceLine = rl
            ' Multiplication binds tighter than Mod, so the first segment's azimuth is reduced
            ' modulo 2π, keeping its sign and lying in (-2π, 2π). Going through the property
            ' raises StartAzimuth and EndAzimuth events before the ReferenceLine event.
            Me.StartAzimuth = Me.m_referenceLine.getSegmentAt(0).Direction.azimuth Mod System.Math.PI * 2
            ' getSegmentAt takes a fraction of the length, so 1 gives the last segment.
            Me.EndAzimuth = Me.m_referenceLine.getSegmentAt(1).Direction.azimuth Mod System.Math.PI * 2
            ' If the current offsets no longer fit the new line, both are reset to zero rather
            ' than clamped. Example: length 10, start 6, end 7 gives -3, so StartOffset becomes 0
            ' (10-0-7 = 3 fits, end untouched) and then EndOffset becomes 0. The outer Not >= test
            ' also admits NaN, but the inner < 0 test is false for NaN, so NaN leaves the offsets
            ' alone.
            If Not Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset >= 0 Then
                Dim _setStartOffset As Boolean = Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset < 0
                If _setStartOffset Then
                    Me.StartOffset = 0
                    Me.EndOffset = 0
                End If
            End If
            OnPropertyChanged(REFERENCE_LINE_PROPERTY_IDENTIFIER)
        End Set
    End Property ' ReferenceLine

    ''' <summary>
    ''' Set the reference line without using the setter. Is used to enable the setter on a loaded reference line.
    ''' </summary>
    Public Sub SetReferenceLineFromLoad(ByVal rl As PiecewiseLinearPath3)
        Dim _abort As Boolean = Me.m_referenceLine Is rl
        If _abort Then Exit Sub
        Me.m_referenceLine = rl
        ' Same reset rule as the ReferenceLine setter, but the azimuths are left as loaded and no
        ' ReferenceLine event is raised; the offset setters called here still raise their own
        ' events.
        If Not Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset >= 0 Then
            Dim _setStartOffset As Boolean = Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset < 0
            If _setStartOffset Then
                Me.StartOffset = 0
                Me.EndOffset = 0
            End If
        End If

    End Sub

    Public Property Burden() As List(Of Double)
        Get
            Return m_burden
        End Get
        Set(ByVal b As List(Of Double))
            ' Compares contents through SequenceUtils rather than references, then stores the
            ' caller's list itself, so later edits to that list bypass this setter and raise no
            ' event.
            If SequenceUtils.AreSequencesEqual(b, Me.m_burden) Then Exit Property
            Me.m_burden = b
            Me.OnPropertyChanged(BURDEN_PROPERTY_IDENTIFIER)
        End Set
    End Property ' Burden

    Public Property StartOffset() As Double
        Get
            Return Me.m_startOffset
        End Get
        Set(ByVal so As Double)
            ' Exact comparison, unlike the tolerance used by the angle setters.
            Dim _valueChanged As Boolean = Me.m_startOffset <> so
            If _valueChanged Then
                Me.m_startOffset = so
                If Not Me.m_referenceLine Is Nothing Then
                    ' Clamped just below the line length so at least 1e-6 of the line remains past
                    ' the start. Example: length 10, end 3, new start 8 gives 10-8-3 = -1, so
                    ' EndOffset is set to 2 and its event fires before this StartOffset event. A
                    ' start of 20 becomes 9.999999 and the end about 0.000001. Negative values are
                    ' not clamped.
                    Me.m_startOffset = System.Math.Min(Me.m_startOffset, Me.m_referenceLine.Length - 0.000001)
                    Dim _setEndOffset As Boolean = Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset < 0
                    If _setEndOffset Then
                        Me.EndOffset = Me.m_referenceLine.Length - Me.m_startOffset
                    End If
                End If

                Me.OnPropertyChanged(START_OFFSET_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property ' StartOffset

    Public Property EndOffset() As Double
        Get
            Return Me.m_endOffset
        End Get
        Set(ByVal eo As Double)
            ' Exact comparison; with no reference line the value is stored unclamped.
            If Me.m_endOffset = eo Then Exit Property
            Me.m_endOffset = eo
            If Not Me.m_referenceLine Is Nothing Then
                ' Mirror of StartOffset: the end offset is clamped below the line length, and if
                ' the sum overflows, StartOffset is pulled back to the remainder through its own
                ' setter.
                Me.m_endOffset = System.Math.Min(Me.m_endOffset, Me.m_referenceLine.Length - 0.000001)
                If Me.m_referenceLine.Length - Me.m_startOffset - Me.m_endOffset < 0 Then
                    Me.StartOffset = Me.m_referenceLine.Length - Me.m_endOffset
                End If
            End If

            Me.OnPropertyChanged(END_OFFSET_PROPERTY_IDENTIFIER)
        End Set
    End Property ' EndOffset

    Public Property StartDump() As Double
        Get
            Return Me.m_startDump
        End Get
        Set(ByVal d As Double)
            ' A difference under DOUBLE_EQUAL_TOLERANCE counts as no change, so tiny float drift
            ' from degree conversions raises no event.
            Dim _equal As Boolean = System.Math.Abs(Me.m_startDump - d) < DOUBLE_EQUAL_TOLERANCE
            If _equal Then Exit Property
            Me.m_startDump = d
            Me.OnPropertyChanged(START_DUMP_PROPERTY_IDENTIFIER)
        End Set
    End Property ' StartDump

    Public Property StartDumpDegrees() As Double
        Get
            ' No field backs the degree view; it converts StartDump on each read, and its setter
            ' goes through StartDump, so the same tolerance and event apply.
            Return Me.StartDump / System.Math.PI * 180
        End Get
        Set(ByVal dd As Double)
            Me.StartDump = dd / 180 * System.Math.PI
        End Set
    End Property ' StartDumpDegrees

    Public Property EndDump() As Double
        Get
            Return Me.m_EndDump
        End Get
        Set(ByVal ed As Double)
            Dim _equal As Boolean = System.Math.Abs(Me.m_EndDump - ed) < DOUBLE_EQUAL_TOLERANCE
            If _equal Then Exit Property

            Me.m_EndDump = ed
            ' This converts back to degrees and reassigns, which calls this setter again with
            ' edd/180*π. That value lands within the tolerance of m_EndDump, so the nested call
            ' exits at its equality check instead of recursing.
            Me.EndDumpDegrees = Me.m_EndDump / System.Math.PI * 180
            Me.OnPropertyChanged(END_DUMP_PROPERTY_IDENTIFIER)
        End Set
    End Property ' EndDump

    Public Property EndDumpDegrees() As Double
        Get
            Return Me.EndDump / System.Math.PI * 180
        End Get
        Set(ByVal edd As Double)
            Me.EndDump = edd / 180 * System.Math.PI
        End Set
    End Property ' EndDumpDegrees

    Public Property StartAzimuth() As Double
        Get
            Return Me.m_startAzimuth
        End Get
        Set(ByVal sa As Double)
            Dim _equal As Boolean = System.Math.Abs(Me.m_startAzimuth - sa) < DOUBLE_EQUAL_TOLERANCE

            If _equal Then Exit Property

            Me.m_startAzimuth = sa
            Me.OnPropertyChanged(START_AZIMUTH_PROPERTY_IDENTIFIER)
        End Set

    End Property ' StartAzimuth

    ''' <summary>
    ''' Example: setting 90 stores π/2 through StartAzimuth, so that setter's tolerance check and
    ''' event apply; reading converts back to 90.
    ''' </summary>
    Public Property StartAzimuthDegrees() As Double
        Get
            Return Me.StartAzimuth / System.Math.PI * 180
        End Get
        Set(ByVal sad As Double)
            Me.StartAzimuth = sad / 180 * System.Math.PI
        End Set
    End Property ' StartAzimuthDegrees

    Public Property EndAzimuth() As Double
        Get
            Return Me.m_EndAzimuth
        End Get
        Set(ByVal ea As Double)
            Dim _equal As Boolean = System.Math.Abs(Me.m_EndAzimuth - ea) < DOUBLE_EQUAL_TOLERANCE
            If _equal Then Exit Property

            Me.m_EndAzimuth = ea
            Me.OnPropertyChanged(END_AZIMUTH_PROPERTY_IDENTIFIER)
        End Set

    End Property ' EndAzimuth

    Public Property EndAzimuthDegrees() As Double
        Get
            Return Me.EndAzimuth / System.Math.PI * 180
        End Get
        Set(ByVal ead As Double)
            Me.EndAzimuth = ead / 180 * System.Math.PI
        End Set
    End Property ' EndAzimuthDegrees
    Public Property Dice() As Boolean
        Get
            Return Me.m_dice
        End Get
        Set(ByVal d As Boolean)
            If Me.m_dice = d Then Exit Property
            Me.m_dice = d
            Me.OnPropertyChanged(DICE_PROPERTY_IDENTIFIER)

        End Set
    End Property

    Public Property FlipLookDirection() As Boolean
        Get
            Return Me.m_flipLookDirection
        End Get
        Set(value As Boolean)
            If Me.m_flipLookDirection <> value Then
                Me.m_flipLookDirection = value
                Me.OnPropertyChanged(FLIP_LOOK_DIRECTION_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public Property DrillRig() As DrillRig
        Get
            Return Me.m_drillRig
        End Get
        Set(ByVal value As DrillRig)
            ' While no rig is set, any assignment, including Nothing, stores the value and raises
            ' DrillRig; once a rig is set, only a different instance does.
            If Me.m_drillRig IsNot Nothing Then
                If Me.m_drillRig Is value Then Exit Property
                Me.m_drillRig = value
                Me.OnPropertyChanged(DRILLRIG_PROPERTY_IDENTIFIER)
                Exit Property
            End If
            Me.m_drillRig = value
            Me.OnPropertyChanged(DRILLRIG_PROPERTY_IDENTIFIER)

        End Set
    End Property

    Public Property UseRingLimit() As Boolean
        Get
            Return Me.m_UseRingLimit
        End Get
        Set(ByVal value As Boolean)
            If Me.m_UseRingLimit <> value Then
                Me.m_UseRingLimit = value
                Me.OnPropertyChanged(USE_RING_LIMIT_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public Property RingLimit() As Integer
        Get
            Return Me.m_RingLimit
        End Get
        Set(ByVal value As Integer)
            If Me.m_RingLimit <> value Then
                Me.m_RingLimit = value
                Me.OnPropertyChanged(RING_LIMIT_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public Property PlaceRingsPerpendicular() As Boolean
        Get
            Return Me.m_PlaceRingsPerpendicular
        End Get

        Set(ByVal value As Boolean)
            If Me.m_PlaceRingsPerpendicular <> value Then
                Me.m_PlaceRingsPerpendicular = value
                Me.OnPropertyChanged(PLACE_RINGS_PERPENDICULAR_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property ' PlaceRingsPerpendicular

    Public Property StopDrillingIfOutsideStopeLimit() As Boolean
        Get
            Return Me.m_StopDrillingOutsideStopeLimit
        End Get
        Set(rl As Boolean)
            If Me.m_StopDrillingOutsideStopeLimit = rl Then Exit Property
            Me.m_StopDrillingOutsideStopeLimit = rl
            Me.OnPropertyChanged(STOP_DRILLING_OUTSIDE_STOPE_LIMIT_PROPERTY_IDENTIFIER)
        End Set
    End Property

#End Region

#Region " Don't stand on the toes of hidden devils "

#Region " IWriteable / IReadable implementation "

    ''' <summary>
    ''' The layout version this class writes; the constructor sets 7, and initializeFromStream
    ''' passes it to VersionHelpers.CheckVersion with the version read from the stream.
    ''' </summary>
    Private m_serializationVersion As Integer

    Public Sub New()
        m_serializationVersion = 7
        m_burden = New List(Of Double)
    End Sub

    Public Sub New(ByVal inputStream As Stream)
        ' Must run first so m_burden exists before initializeFromStream clears and fills it.
        Me.New()
        initializeFromStream(inputStream)
    End Sub

    Private Sub initializeFromStream(ByVal inputStream As Stream)
        Dim _binaryReader As BinaryReader
        Dim _serializationVersion As Integer
        Dim i As Double
        _binaryReader = New BinaryReader(inputStream)

        ' Each block below is read only when the stored version is at least the one that
        ' introduced it. The read order must match writeToStream exactly because the stream has no
        ' field tags.
        _serializationVersion = _binaryReader.ReadInt32
        VersionHelpers.CheckVersion(m_serializationVersion, _serializationVersion, Me.GetType.Name)
        If _serializationVersion < 1 Then
        Else
            Me.m_burden.Clear()
            ' Before version 7 this double slot held the single burden value. From version 7 it is
            ' the reserved 0.0 that writeToStream writes there, and it is read and discarded.
            i = _binaryReader.ReadDouble()
            If _serializationVersion < 7 Then
                Me.m_burden.Add(i)
            End If
            ' Offsets go straight into the fields, skipping the clamping setters, since a freshly
            ' constructed object has no reference line. Dumps and azimuths go through their
            ' setters and raise PropertyChanged, except for values within tolerance of their
            ' initial zero.
            Me.m_startOffset = _binaryReader.ReadDouble
            Me.m_endOffset = _binaryReader.ReadDouble
            Me.StartDump = _binaryReader.ReadDouble
            Me.EndDump = _binaryReader.ReadDouble
            Me.StartAzimuth = _binaryReader.ReadDouble
            Me.EndAzimuth = _binaryReader.ReadDouble
            Me.m_dice = _binaryReader.ReadBoolean
        End If
        If _serializationVersion < 2 Then
        Else
            Me.m_flipLookDirection = _binaryReader.ReadBoolean
        End If
        If _serializationVersion < 3 Then
            ' Nothing yet
        Else
            ' A leading Boolean says whether a rig follows; the DrillRig constructor reads its
            ' data from the same stream at the current position.
            If _binaryReader.ReadBoolean Then Me.m_drillRig = New DrillRig(inputStream)
        End If
        If _serializationVersion < 4 Then
        Else
            ' Ring limit start
            Me.m_UseRingLimit = _binaryReader.ReadBoolean
            Me.m_RingLimit = _binaryReader.ReadInt32
        End If
        If _serializationVersion < 5 Then
        Else
            Me.m_PlaceRingsPerpendicular = _binaryReader.ReadBoolean
        End If
        If _serializationVersion < 6 Then
            ' nothing
        Else
            Me.m_StopDrillingOutsideStopeLimit = _binaryReader.ReadBoolean
        End If
        If _serializationVersion < 7 Then Exit Sub

        ' Version 7 ends with an Int32 count followed by that many doubles. A count of zero leaves
        ' the list cleared above empty; a positive count replaces it with a new list.
        Dim burdenCount As Integer = _binaryReader.ReadInt32()

        Dim hasBurden = burdenCount > 0

        If hasBurden Then
            Me.m_burden = New List(Of Double)
            For i = 0 To burdenCount - 1
                Me.m_burden.Add(_binaryReader.ReadDouble)
            Next
        End If
    End Sub

    Public Sub writeToStream(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim d As Double
        Dim _binaryWriter As BinaryWriter

        _binaryWriter = New BinaryWriter(outputStream)
        ' Always writes the current version layout. saveAsReleaseVersion is only passed on to the
        ' drill rig. The 0.0 written next fills the slot that readers of versions before 7 take as
        ' the single burden value.
        _binaryWriter.Write(m_serializationVersion)
        ' OBS!!! reserved
        _binaryWriter.Write(0.0)
        _binaryWriter.Write(Me.m_startOffset)
        _binaryWriter.Write(Me.m_endOffset)
        _binaryWriter.Write(Me.m_startDump)
        _binaryWriter.Write(Me.m_EndDump)
        _binaryWriter.Write(Me.m_startAzimuth)
        _binaryWriter.Write(Me.m_EndAzimuth)
        _binaryWriter.Write(Me.m_dice)
        _binaryWriter.Write(Me.m_flipLookDirection)
        ' A flag, then the rig's own bytes, matching the read in initializeFromStream.
        _binaryWriter.Write(Me.m_drillRig IsNot Nothing)
        If Me.m_drillRig IsNot Nothing Then
            Me.m_drillRig.Write(outputStream, saveAsReleaseVersion)
        End If
        _binaryWriter.Write(Me.m_UseRingLimit)
        _binaryWriter.Write(Me.m_RingLimit)
        _binaryWriter.Write(Me.m_PlaceRingsPerpendicular)
        _binaryWriter.Write(Me.m_StopDrillingOutsideStopeLimit)
        ' Nothing and an empty list both write a count of 0, so both load back as an empty list.
        If Me.m_burden Is Nothing OrElse Me.m_burden.Count = 0 Then
            _binaryWriter.Write(0)
        Else
            _binaryWriter.Write(Me.m_burden.Count)
            For Each d In Me.m_burden
                _binaryWriter.Write(d)
            Next
        End If
    End Sub

#End Region

#Region " INotifyPropertyChanged implementation "

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Public, so callers can raise a change for any name; each setter above passes its identifier
    ''' constant.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region " ICloneable implementation "

    Public Function Clone() As StopeLayoutParameters

        Dim _memoryStream As MemoryStream
        Dim _clone As StopeLayoutParameters
        _memoryStream = New MemoryStream()
        ' Round-trips through the binary format, so the clone holds only what writeToStream
        ' writes. The reference line is not part of that format, so the clone has none. The drill
        ' rig and burden list are new objects read back from the stream. The cast value is only
        ' passed on to DrillRig.Write.
        Me.writeToStream(_memoryStream, CType(1000, iRing.Aegis.Base.Version))

        ' Rewind so the constructor reads from the first byte written.
        _memoryStream.Seek(0, SeekOrigin.Begin)
        _clone = New StopeLayoutParameters(_memoryStream)
        Return _clone

    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

#End Region

#Region " SaveClass "
    Partial Public Class DataSaveClass

        ''' <summary>
        ''' A plain property bag of the settings; unlike the binary format, it also carries the
        ''' reference line, as that line's own save object.
        ''' </summary>
        Public Property ReferenceLine As PiecewiseLinearPath3.DataSaveClass
        Public Property DrillRig As DrillRigDP
        Public Property Burden As List(Of Double)
        Public Property StartOffset As Double
        Public Property EndOffset As Double
        Public Property StartDump As Double
        Public Property EndDump As Double
        Public Property StartAzimuth As Double
        Public Property EndAzimuth As Double
        Public Property Dice As Boolean
        Public Property FlipLookDirection As Boolean

        Public Property UseRingLimit As Boolean
        Public Property RingLimit As Integer
        Public Property PlaceRingsPerpendicular As Boolean
        Public Property StopDrillingIfOutsideStopeLimit As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal source As StopeLayoutParameters)
            ' Nested objects are converted to their own save forms, and Burden is copied into a
            ' new list, so later changes to the source do not alter this snapshot. A Nothing
            ' Burden becomes an empty list.
            ReferenceLine = If(source.ReferenceLine Is Nothing, Nothing, source.ReferenceLine.GetDataSaveObject())
            DrillRig = If(source.DrillRig Is Nothing, Nothing, DrillRigDP.GetDataPackage(source.DrillRig))
            Burden = If(source.Burden Is Nothing, New List(Of Double), New List(Of Double)(source.Burden))
            StartOffset = source.StartOffset
            EndOffset = source.EndOffset
            StartDump = source.StartDump
            EndDump = source.EndDump
            StartAzimuth = source.StartAzimuth
            EndAzimuth = source.EndAzimuth
            Dice = source.Dice
            FlipLookDirection = source.FlipLookDirection
            UseRingLimit = source.UseRingLimit
            RingLimit = source.RingLimit
            PlaceRingsPerpendicular = source.PlaceRingsPerpendicular
            StopDrillingIfOutsideStopeLimit = source.StopDrillingIfOutsideStopeLimit
        End Sub

#Region "Loaders"

        Public Shared Function LoadToStopeLayoutParametersObject(ByVal data As DataSaveClass) As StopeLayoutParameters
            Dim _stopeLayoutParameters As New StopeLayoutParameters
            ' Order matters: the reference line is set first so the offset setters below clamp
            ' against its length. Its setter derives azimuths from the line, and StartAzimuth and
            ' EndAzimuth then overwrite them with the saved values. A Nothing line matches the new
            ' object's Nothing, so the setter exits before reaching getSegmentAt.
            _stopeLayoutParameters.ReferenceLine = If(data.ReferenceLine Is Nothing, Nothing, PiecewiseLinearPath3.LoadFromSaveObject(data.ReferenceLine))
            _stopeLayoutParameters.DrillRig = If(data.DrillRig Is Nothing, Nothing, DrillRigDP.LoadFromDataPackage(data.DrillRig))
            _stopeLayoutParameters.Burden = New List(Of Double)(data.Burden)
            ' The offsets go through the clamping setters in this order. Example: length 10, saved
            ' start 8 and end 5: start 8 fits with end 0, then end 5 gives 10-8-5 = -3, so
            ' StartOffset is pulled back to 5.
            _stopeLayoutParameters.StartOffset = data.StartOffset
            _stopeLayoutParameters.EndOffset = data.EndOffset
            _stopeLayoutParameters.StartDump = data.StartDump
            _stopeLayoutParameters.EndDump = data.EndDump
            _stopeLayoutParameters.StartAzimuth = data.StartAzimuth
            _stopeLayoutParameters.EndAzimuth = data.EndAzimuth

            _stopeLayoutParameters.Dice = data.Dice
            _stopeLayoutParameters.FlipLookDirection = data.FlipLookDirection

            _stopeLayoutParameters.UseRingLimit = data.UseRingLimit
            _stopeLayoutParameters.RingLimit = data.RingLimit
            _stopeLayoutParameters.PlaceRingsPerpendicular = data.PlaceRingsPerpendicular
            _stopeLayoutParameters.StopDrillingIfOutsideStopeLimit = data.StopDrillingIfOutsideStopeLimit

            Return _stopeLayoutParameters
        End Function

#End Region


    End Class
#End Region

    ''' <summary>
    ''' Produces the snapshot that LoadFromSaveObject turns back into an object.
    ''' </summary>
    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    ''' <summary>
    ''' Creates a new StopeLayoutParameters from a DataSaveClass object
    ''' </summary>
    Public Shared Function LoadFromSaveObject(data As DataSaveClass) As StopeLayoutParameters
        ' Delegates to DataSaveClass, so the setter order used there applies to every load.
        Return DataSaveClass.LoadToStopeLayoutParametersObject(data)
    End Function

#End Region

End Class
End Namespace
