' Represents a drill hole or core as an identifier, a radius, a breakthrough flag, comments, a
' polyline and lazily created details, with the collar and toe taken from the polyline's first and
' last points. Clone writes the object to a memory stream with Write and reads a new instance back
' through the stream constructor, which calls Read, so Write and Read must keep the same field
' order. Shared helpers compare two holes by identifier, by the distance between their collars or
' toes, by length, and field by field.
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.Extensions

Namespace Common.Core

    ''' <summary>
    ''' Holds data for core drilling results, boreholes, etc..
    ''' For core drilling results, the collar is the surface collar, the toe is the bottom of the hole,
    ''' and the radius refers to the core radius
    ''' </summary>
    Partial Public Class HoleLine
        Implements ICloneable
        Implements IStreamable

        ' Make sure to update serialization methods when adding new members
        Private msRadius As Double
        Private moPolyline As Polyline
        Private msBreakthrough As Boolean
        Private mId As String
        Private mComments As String
        ''' <summary>
        ''' Stays Nothing until the Details property is read or a version 2 stream carrying details
        ''' is read; Write emits the details block only when this is set.
        ''' </summary>
        Private mDetails As Details
        Private moConePlane As CoordinatePlane3
        ''' <summary>
        ''' Written first by Write and passed with the stream's own number to CheckVersion in Read;
        ''' a version 1 stream ends after the polyline, and version 2 adds the details block.
        ''' </summary>
        Private Const CurrentVersion As Integer = 2

        ''' <summary>
        ''' Sets only the scalar fields and leaves the polyline unset, while Collar, Toe and Length
        ''' all read from the polyline.
        ''' </summary>
        Public Sub New(id As String, ByVal radius As Double, ByVal breakthrough As Boolean, comments As String)
            mId = id
            msRadius = radius
            msBreakthrough = breakthrough
            mComments = comments
        End Sub

        ''' <summary>
        ''' A straight line from collar to toe.
        ''' </summary>
        Public Sub New(id As String, ByVal collar As Point3, ByVal toe As Point3, ByVal radius As Double, ByVal breakthrough As Boolean, comments As String)
            ' Builds a two-point polyline, so the collar is point 0 and the toe is point 1.
            Me.New(id, New List(Of Point3) From {collar, toe}, radius, breakthrough, comments)
        End Sub

        Public Sub New(id As String, ByVal polyline As Polyline, ByVal radius As Double, ByVal breakthrough As Boolean, comments As String)
            Me.New(id, radius, breakthrough, comments)
            moPolyline = polyline
        End Sub

        Public Sub New(inputStream As Stream)
            ' Every field comes from the stream through Read; Clone uses this to build its copy.
            Read(inputStream)
        End Sub
        Public Sub New(id As String, ByVal points As List(Of Point3), ByVal radius As Double, ByVal breakthrough As Boolean, comments As String)
            Me.New(id, radius, breakthrough, comments)
            moPolyline = New Polyline(points)
        End Sub
        ''' <summary>
        ''' Top of the core
        ''' </summary>
        Public Property Collar() As Point3
            Get
                Return moPolyline.Points.First()
            End Get
            Set(ByVal Value As Point3)
                ' Replaces point 0, the same point the getter returns.
                moPolyline.SetPointAtIndex(0, Value)
            End Set
        End Property
        ''' <summary>
        ''' Bottom of the core
        ''' </summary>
        Public Property Toe() As Point3
            Get
                Return moPolyline.Points.Last()
            End Get
            Set(ByVal Value As Point3)
                ' Count - 1 addresses the last point, which is index 1 for a two-point hole.
                moPolyline.SetPointAtIndex(moPolyline.Points.Count - 1, Value)
            End Set
        End Property
        Public Property Radius() As Double
            Get
                Return msRadius
            End Get
            Set(ByVal Value As Double)
                msRadius = Value
            End Set
        End Property
        Public Property Breakthrough() As Boolean
            Get
                Return msBreakthrough
            End Get
            Set(ByVal Value As Boolean)
                msBreakthrough = Value
            End Set
        End Property
        Public Property Id As String
            Get
                Return mId
            End Get
            Set(ByVal value As String)
                mId = value
            End Set
        End Property
        Public Property Comments As String
            Get
                Return mComments
            End Get
            Set(ByVal value As String)
                mComments = value
            End Set
        End Property
        ''' <summary>
        ''' Core polyline
        ''' </summary>
        Public ReadOnly Property Polyline() As Polyline
            Get
                Return moPolyline
            End Get
        End Property
        Public ReadOnly Property Length() As Double
            Get
                Return moPolyline.Length
            End Get
        End Property
        ''' <summary>
        ''' AdditionalDetils
        ''' </summary>
        Public ReadOnly Property Details As Details
            Get
                ' After the first access mDetails is no longer Nothing, so later calls to Write
                ' serialize the details even if they were never filled in.
                If mDetails Is Nothing Then mDetails = New Details()
                Return mDetails
            End Get
        End Property
        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Public Function Clone() As HoleLine
            ' Clone rebuilds the object from its own binary form, so the copy holds only what
            ' Write stores.
            Dim memoryStream As New MemoryStream()
            Write(memoryStream, CType(1000, Version))
            ' Rewinds the stream so that Read starts at the version number that Write has just put
            ' there.
            memoryStream.Seek(0, SeekOrigin.Begin)
            Dim rv As HoleLine
            Try
                ' An Id or Comments that was Nothing or empty comes back as String.Empty, because
                ' Write stores only a false flag for it.
                rv = New HoleLine(memoryStream)
            Catch ex As LoadingException(Of HoleLine)
                Throw ex
            End Try
            Return rv
        End Function
        Public Shared Function CompareHoleIDs(hole1 As HoleLine, hole2 As HoleLine) As Boolean
            If hole1 Is Nothing OrElse hole2 Is Nothing Then Return False
            ' Uses VB string equality, under which Nothing and an empty string count as equal. A
            ' Nothing argument gives False.
            Return hole1.Id = hole2.Id
        End Function
        ''' <summary>
        ''' Returns the Absolute distance between the collars of the two holes.
        ''' </summary>
        Public Shared Function DifferenceBetweenHoleCollars(hole1 As HoleLine, hole2 As HoleLine) As Double
            ' A Nothing hole gives NaN rather than a distance, in this function and in the two
            ' below.
            If hole1 Is Nothing OrElse hole2 Is Nothing Then Return Double.NaN
            Return Point3.distanceBetween(hole1.Collar, hole2.Collar)
        End Function
        Public Shared Function DifferenceBetweenHoleToes(hole1 As HoleLine, hole2 As HoleLine) As Double
            If hole1 Is Nothing OrElse hole2 Is Nothing Then Return Double.NaN
            Return Point3.distanceBetween(hole1.Toe, hole2.Toe)
        End Function
        Public Shared Function DifferenceBetweenHoleLengths(hole1 As HoleLine, hole2 As HoleLine) As Double
            If hole1 Is Nothing OrElse hole2 Is Nothing Then Return Double.NaN
            ' Lengths of 120.5 and 118 give 2.5, whichever hole comes first.
            Return System.Math.Abs(hole1.Length - hole2.Length)
        End Function

        ''' <summary>
        ''' Compares Id, Comments, Radius, Breakthrough and Polyline in turn and returns False at
        ''' the first difference, or when either argument is Nothing or not a HoleLine.
        ''' </summary>
        Public Shared Overloads Function Equals(obj1 As Object, obj2 As Object) As Boolean
            If obj1 Is Nothing OrElse obj2 Is Nothing Then Return False
            Dim typedObj1 = TryCast(obj1, HoleLine)
            If typedObj1 Is Nothing Then Return False
            Dim typedObj2 = TryCast(obj2, HoleLine)
            If typedObj2 Is Nothing Then Return False

            If (typedObj1.Id Is Nothing) <> (typedObj2.Id Is Nothing) Then
                Return False
            ElseIf typedObj1.Id?.Equals(typedObj2.Id) = False Then
                Return False
            End If
            ' Nothing and an empty string count as the same comment. With Nothing and "", the
            ' first test fails because both are null or empty, and the second test maps both to
            ' String.Empty.
            If (typedObj1.Comments Is Nothing) <> (typedObj2.Comments Is Nothing) AndAlso
                Not (String.IsNullOrEmpty(typedObj1.Comments) AndAlso String.IsNullOrEmpty(typedObj2.Comments)) Then
                Return False
            ElseIf String.Equals(If(typedObj1.Comments, String.Empty), If(typedObj2.Comments, String.Empty)) = False Then
                Return False
            End If
            ' The radii are compared with EffectivelyEquals and a tolerance of 0.00001 instead of
            ' exact equality.
            If DoubleExtensions.EffectivelyEquals(typedObj1.Radius, typedObj2.Radius, 0.00001) = False Then
                Return False
            End If
            If typedObj1.Breakthrough <> typedObj2.Breakthrough Then
                Return False
            End If
            ' Two missing polylines count as equal. A polyline on only one side, or two polylines
            ' that differ under Polyline.Equals, makes the holes unequal.
            If (typedObj1.Polyline Is Nothing) <> (typedObj2.Polyline Is Nothing) OrElse
                (typedObj1.Polyline IsNot Nothing AndAlso
                typedObj1.Polyline.Equals(typedObj2.Polyline) = False) Then
                Return False
            End If
            Return True
        End Function
        Public Overloads Overrides Function Equals(other As Object) As Boolean
            Dim otherCast = TryCast(other, HoleLine)
            If otherCast Is Nothing Then Return False
            ' Passes to the shared comparison, which does the field-by-field checks.
            Return Equals(Me, other)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return HashCodes.CreateHashCode()
        End Function

        Public Sub Read(inputStream As Stream) Implements IStreamable.Read
            Dim reader = New BinaryReader(inputStream)
            ' The version number is always the first Int32, before any field.
            Dim streamVersion = reader.ReadInt32()
            VersionHelpers.CheckVersion(CurrentVersion, streamVersion, Me.GetType().Name)

            With reader
                If streamVersion >= 1 Then
                    ' Each optional string sits behind a Boolean flag, and a false flag gives
                    ' String.Empty.
                    mId = If(.ReadBoolean(), .ReadString(), String.Empty)
                    msRadius = .ReadDouble()
                    msBreakthrough = .ReadBoolean()
                    mComments = If(.ReadBoolean(), .ReadString(), String.Empty)
                    ' When the flag is false, nothing is read, and moPolyline keeps whatever value
                    ' it already had.
                    If .ReadBoolean() Then moPolyline = PolylineBinarySerialization.Read(inputStream)
                End If
                ' A version 2 stream has a flag for the details block, and its contents follow
                ' only when the flag is true.
                If streamVersion >= 2 Then
                    If .ReadBoolean() Then
                        mDetails = New Details()
                        mDetails.Read(inputStream)
                    End If
                End If
            End With
        End Sub

        Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements IStreamable.Write
            With New BinaryWriter(outputStream)
                ' The layout is version, Id flag and text, radius, breakthrough, Comments flag and
                ' text, polyline flag and data, and details flag and data. Read expects exactly
                ' this order.
                .Write(CurrentVersion)
                ' An empty or Nothing Id writes only a false flag, so Read restores it as
                ' String.Empty.
                .Write(Not String.IsNullOrEmpty(Id))
                If Not String.IsNullOrEmpty(Id) Then .Write(Id)
                .Write(Radius)
                .Write(Breakthrough)
                .Write(Not String.IsNullOrEmpty(Comments))
                If Not String.IsNullOrEmpty(Comments) Then .Write(Comments)
                .Write(Polyline IsNot Nothing)
                ' The polyline goes through PolylineBinarySerialization with the same release
                ' version that was passed in here.
                If Polyline IsNot Nothing Then PolylineBinarySerialization.Write(Polyline, outputStream, saveAsReleaseVersion)
                .Write(mDetails IsNot Nothing)
                ' The details field is checked directly rather than through the Details property,
                ' so writing never creates an empty Details.
                If mDetails IsNot Nothing Then mDetails.Write(outputStream, saveAsReleaseVersion)
            End With
        End Sub
    End Class
End Namespace
