' Models one drift round: a named placement plane, a cross-section shape extruded along the plane
' normal by a length, and a collection of holes. Location and Direction are views onto the single
' CoordinatePlane3 field, so setting either builds a new plane. Setters skip unchanged values and
' raise PropertyChanged, and changes inside the shape or the hole collection are forwarded as
' events on this object. Write emits a version and then the fields in a fixed order, Read consumes
' that order, and Clone round-trips through a memory stream. isHoleValid tests a hole against its
' neighbours and the shape outline.
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.String

Namespace Drifting

    Partial Public Class DriftRound
        Implements IStreamable
        Implements ICloneable
        Implements ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Every setter and forwarding handler below goes through here, so the strings passed are
        ''' exactly what listeners receive, including composite names such as "Information.Holes".
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal property_string As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(property_string))
        End Sub
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Const PI_NAME As String = "Name"
        Private ControlName As String
        Public Property Name() As String
            Get
                Return ControlName
            End Get
            Set(ByVal value As String)
                Dim Changed As Boolean
                ' Returns early when the value equals the stored name, so assigning the same
                ' string raises no event.
                Changed = Equals(ControlName, value)
                If Changed Then Return

                ControlName = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Const PI_COORDINATE_SYSTEM As String = "Plane"
        Private ControlCoordinateSystem As CoordinatePlane3
        ''' <summary>
        ''' The setter raises two notifications, "Plane" through the constant and
        ''' "CoordinateSystem"; Direction and Location raise none of their own and rely on these,
        ''' since their setters assign a new plane.
        ''' </summary>
        Public Property CoordinateSystem As CoordinatePlane3
            Get
                Return ControlCoordinateSystem
            End Get
            Set(ByVal value As CoordinatePlane3)
                Dim Changed As Boolean
                Changed = Equals(ControlCoordinateSystem, value)
                If Changed Then Return

                ControlCoordinateSystem = value
                OnPropertyChanged(PI_COORDINATE_SYSTEM)
                OnPropertyChanged("CoordinateSystem")
            End Set
        End Property

        ''' <summary>
        ''' Without a plane this reads as Vector3.Zero; setting it builds a plane at the current
        ''' Location, which is Point3.Origin when no plane exists yet.
        ''' </summary>
        Public Property Direction As Vector3
            Get
                If CoordinateSystem Is Nothing Then
                    Dim dir = Vector3.Zero
                    Return dir
                End If
                Return CoordinateSystem.normal
            End Get
            Set(ByVal value As Vector3)
                CoordinateSystem = New CoordinatePlane3(Me.Location, value)
            End Set
        End Property

        Public Property Location As Point3
            Get
                If CoordinateSystem Is Nothing Then
                    Dim loc = Point3.Origin
                    Return loc
                End If
                Return CoordinateSystem.origin
            End Get
            Set(ByVal value As Point3)
                ' Keeps the current normal, or uses Vector3.West when there is no plane yet.
                CoordinateSystem = New CoordinatePlane3(value, If(CoordinateSystem Is Nothing, Vector3.West, CoordinateSystem.normal))
            End Set
        End Property

        Public Const PI_DRIFT_SHAPE As String = "DriftShape"
        Private ControlDriftShape As DriftShape
        Public Property DriftShape() As DriftShape
            Get
                Return ControlDriftShape
            End Get
            Set(ByVal value As DriftShape)
                Dim Changed As Boolean
                Changed = Equals(ControlDriftShape, value)
                If Changed Then Return

                ControlDriftShape = value
                ' The handler is attached so that edits inside the shape are forwarded; the setter
                ' itself announces "LengthRange" and "CoordinateSystem" rather than "DriftShape".
                If ControlDriftShape IsNot Nothing Then
                    AddHandler ControlDriftShape.PropertyChanged, AddressOf DriftShape_PropertyChanged
                End If

                OnPropertyChanged("LengthRange")
                OnPropertyChanged("CoordinateSystem")
            End Set
        End Property

        Public Const PI_LENGTH As String = "Length"
        Private ControlLength As Single
        Public Property Length() As Single
            Get
                Return ControlLength
            End Get
            Set(ByVal value As Single)
                Dim Changed As Boolean
                ' Differences below 0.0001 are ignored: with 2.0 stored, assigning 2.00005 gives
                ' 0.00005 and returns without storing or notifying, while 2.001 is stored.
                Changed = Math.Abs(ControlLength - value) < 0.0001
                If Changed Then Return

                ControlLength = value
                OnPropertyChanged(PI_LENGTH)
                OnPropertyChanged("CoordinateSystem")
            End Set
        End Property

        Public Const PI_MESH_OUTLINE As String = "MeshOutline"
        ''' <summary>
        ''' Rebuilt on every read by extruding the shape polyline by Length from a plane at the
        ''' origin with reversed normal; needs DriftShape and CoordinateSystem set, otherwise member
        ''' access on Nothing throws.
        ''' </summary>
        Public ReadOnly Property MeshOutline As Mesh
            Get
                Return Mesh.ExtrudePolylineF(DriftShape.ToPolyline(), Me.Length, New CoordinatePlane3(CoordinateSystem.origin, -1 * CoordinateSystem.normal), CoordinateSystem.normal, 1.2F)
            End Get
        End Property

        Public Const PI_LOCAL_BOUNDING_BOX As String = "LocalBoundingBox"
        Public ReadOnly Property LocalBoundingBox As AxisAlignedBoundingBox3
            Get
                ' Each access rebuilds the whole mesh through MeshOutline before converting its
                ' two box corners into the round's local coordinate system.
                Dim bb = Me.MeshOutline.BoundingBox
                Return New AxisAlignedBoundingBox3(Rendering.WorldCoordinates.To_LocalCoordinateSystem(Me.CoordinateSystem, bb.Item2), Rendering.WorldCoordinates.To_LocalCoordinateSystem(Me.CoordinateSystem, bb.Item1))
            End Get
        End Property

        Public Const PI_HOLES As String = "Holes"
        Private ControlHoles As DriftHoleCollection
        Public ReadOnly Property Holes() As DriftHoleCollection
            Get
                ' Created lazily on first access with this round as owner; the handlers are wired
                ' only here, so they attach once per collection.
                If ControlHoles Is Nothing Then
                    ControlHoles = New DriftHoleCollection(Me)

                    AddHandler ControlHoles.PropertyChanged, AddressOf Holes_PropertyChanged
                    AddHandler ControlHoles.ElementPropertyChanged, AddressOf Holes_ElementPropertyChanged
                End If
                Return ControlHoles
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the hole passes both checks, otherwise an Err message for the check
        ''' that failed last.
        ''' </summary>
        Public Function isHoleValid(ByVal currentHole As DriftHole) As Message

            Dim result As Message = Nothing

            'Check if holes intersect
            Dim valid = False
            ' Two holes overlap when their collar distance is below the sum of radii: diameters
            ' 0.1 and 0.1 give 0.1, so collars 0.08 apart fail and the loop stops at that hole.
            For Each hole In Me.Holes
                ' Reference comparison skips the hole itself when it is already in the collection.
                If hole Is currentHole Then Continue For

                'Check if distance between holes is less than combined radii
                If hole.Collar.distanceTo(currentHole.Collar) < currentHole.Diameter / 2 + hole.Diameter / 2 Then
                    valid = False
                    result = New Message("Hole intersects another hole.", Message.MessageType.Err)
                    Exit For
                End If
            Next

            'Check if inside of drift
            Dim driftBase = New PolygonF(Me.DriftShape.ToPolyline.Points)
            Dim polyPoints = New List(Of PointF)

            ' The hole circle becomes a 73-point polygon, one point every 5 degrees from 0 to 360
            ' inclusive, so first and last coincide; only collar x and y are used, so the test is
            ' in the shape's 2D plane.
            For i = 0 To 360 Step 5
                polyPoints.Add(New PointF(currentHole.Diameter / 2 * Math.Cos(i * Math.PI / 180) + currentHole.Collar.x, currentHole.Diameter / 2 * Math.Sin(i * Math.PI / 180) + currentHole.Collar.y))
            Next
            Dim tower = New PolygonF(polyPoints)

            ' This check runs even after an overlap was found, so when both fail the boundary
            ' message replaces the overlap message.
            If Not driftBase.Contains(tower) Then
                valid = False
                result = New Message("Hole is outside of drift boundary.", Message.MessageType.Err)
            End If

            Return result
        End Function

        Public Const PI_DRIFT As String = "Drift"
        Private ControlDrift As Drift
        Public Property Drift() As Drift
            Get
                Return ControlDrift
            End Get
            Set(ByVal value As Drift)
                Dim Changed As Boolean
                ' Compared by reference and no event is raised; Write does not store Drift, so a
                ' clone or freshly read round has it as Nothing.
                Changed = ControlDrift Is value
                If Changed Then Return

                ControlDrift = value
            End Set
        End Property

        Private Const Version As Int32 = 2
        Public Sub Read(ByVal inputStream As IO.Stream) Implements Common.Core.Interfaces.IStreamable.Read
            Dim reader As ExtendedBinaryReader
            Dim streamVersion As Int32
            reader = New ExtendedBinaryReader(inputStream)
            streamVersion = reader.ReadInt32()

            ExtendedBinaryReader.CheckVersion(Version, streamVersion, [GetType]().Name)

            ' A stream version below 1 carries nothing after the version, so the round keeps its
            ' defaults.
            If streamVersion < 1 Then Return

            Me.Name = reader.ReadString
            ' The order must mirror Write: name, location, direction, length, count, holes, then shape.
            Me.Location = reader.ReadPoint3()
            ' Location is assigned first because the Direction setter builds its plane at the
            ' current Location, which keeps the location just read.
            Me.Direction = reader.ReadVector3()
            Me.Length = reader.ReadSingle

            ' Version 1 always wrote 0 holes here.
            Dim elementCount As Int32 = reader.ReadInt32()
            ' Each hole reads itself from the underlying stream where reader stopped; holes are
            ' appended, so reading into a round that already has holes adds to them.
            For i As Integer = 0 To elementCount - 1
                Dim hole As New DriftHole()
                hole.Read(inputStream)
                Me.Holes.Add(hole)
            Next
            ' Built last from the same stream; every setter used during Read raises its change
            ' events.
            Me.DriftShape = New DriftShape(inputStream)

        End Sub

        Public Sub Write(ByVal outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Common.Core.Interfaces.IStreamable.Write
            Dim writer As ExtendedBinaryWriter

            writer = New ExtendedBinaryWriter(outputStream)
            writer.Write(Version)

            With writer
                ' A Nothing name is stored as an empty string, so after a round trip Name is ""
                ' rather than Nothing.
                .Write(If(Me.Name Is Nothing, String.Empty, Me.Name))
                .Write(Me.Location)
                .Write(Me.Direction)
                .Write(Me.Length)

                .Write(Me.Holes.Count)
                For Each hole As DriftHole In Me.Holes
                    ' Holes and shape write straight to outputStream between the writer's own
                    ' writes; saveAsReleaseVersion is only passed on to them, while this class
                    ' always writes Version.
                    hole.Write(outputStream, saveAsReleaseVersion)
                Next
                ' DriftShape must be set.
                Me.DriftShape.Write(outputStream, saveAsReleaseVersion)
            End With

        End Sub

        Public Function Clone() As DriftRound
            Dim stream As IO.MemoryStream

            ' Deep copy by round trip: written with Version.Current, rewound so the constructor's
            ' Read starts at the version, then read into a new instance; event subscribers and
            ' Drift are not carried over.
            stream = New IO.MemoryStream()
            Me.Write(stream, iRing.Aegis.Base.Version.Current)
            stream.Seek(0, IO.SeekOrigin.Begin)

            Return New DriftRound(stream)
        End Function

        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Me.Clone()
        End Function

        ''' <summary>
        ''' Any shape property change is reported as "CoordinateSystem" and "LengthRange", whichever
        ''' property actually changed.
        ''' </summary>
        Private Sub DriftShape_PropertyChanged(ByVal Sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
            Me.OnPropertyChanged("CoordinateSystem")
            Me.OnPropertyChanged("LengthRange")
        End Sub

        ''' <summary>
        ''' Collection-level changes here and element edits below both raise "Information.Holes" and
        ''' "Holes".
        ''' </summary>
        Private Sub Holes_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Me.OnPropertyChanged("Information.Holes")
            Me.OnPropertyChanged("Holes")
        End Sub

        Private Sub Holes_ElementPropertyChanged(ByVal sender As Object, ByVal e As ObservableCollectionWithElementPropertyChanged(Of DriftHole).ElementPropertyChangedEventArgs)
            Me.OnPropertyChanged("Information.Holes")
            Me.OnPropertyChanged("Holes")
        End Sub

        ''' <summary>
        ''' Leaves every field at its default: no plane, no shape, Length 0, so MeshOutline needs a
        ''' shape and plane assigned first.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(inputStream As IO.Stream)
            Read(inputStream)
        End Sub

    End Class

End Namespace
