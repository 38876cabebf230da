' Keeps a named set of holes with an optional boundary path and two images, and computes the
' holes' circular areas and their share of the boundary's area. Events from the hole collection
' and from its own setters are passed on as PropertyChanged, HoleCollectionChanged or
' HolePropertyChanged, and always also as the catch-all Changed event. Write and Read share one
' binary layout: a version number, the name, the description, a boundary flag with the path, the
' two images, then a hole block. Clone copies a pattern by sending it through that layout, and
' getRows groups holes into rows by how close their Y values are.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports Serilog
Imports ZaltaLor.Common.BlastObjects
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Names
Imports ZaltaLor.Common.Serialization
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Core
  ''' <summary>
  ''' Represents a slot pattern.
  ''' </summary>
  Partial Public Class SlotPattern
    Implements ICloneable, IGalleryObject

    ''' <summary>
    ''' Version 2 is the current format: holes are stored with their IDs.
    ''' </summary>
    Public Sub New()
      ' Passes an empty collection, so Holes is never Nothing and the collection's events are
      ' hooked up. The name, description and boundary start as Nothing.
      Me.New(Nothing, Nothing, New ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole), Nothing)
    End Sub

    Public Sub New(inputStream As Stream)
      ' Runs the default constructor first so _version is 2 before Read compares the stream's
      ' version against it; Read then replaces the fields.
      Me.New()
      Read(inputStream)
    End Sub
    Public Sub New(name As String, description As String, holes As ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole), boundary As PathF)
      ' _version is both the number Write puts first in the stream and the expected number Read
      ' checks against.
      _version = 2
      _name = name
      _description = description
      _holes = holes
      _boundary = boundary
      ' The caller may pass Nothing for holes, so handlers are attached only when a collection
      ' exists.
      If _holes IsNot Nothing Then
        AddHandler _holes.PropertyChanged, AddressOf slotPatternBoundariesHolesPropertyChanged
        AddHandler _holes.CollectionChanged, AddressOf slotPatternHolesCollectionChanged
        AddHandler _holes.ElementPropertyChanged, AddressOf slotPatternHolesElementPropertyChanged
      End If

    End Sub

    Public Const DEFAULT_PREFIX = "Slot Pattern"

    ''' <summary>
    ''' Each of these strings equals the name of the property it stands for.
    ''' </summary>
    Public Const PERCENTAGE_DRILLED_PROPERTY_IDENTIFIER = "PercentageDrilled"
    Public Const PERCENTAGE_LOADED_PROPERTY_IDENTIFIER = "PercentageLoaded"

    Public Const PERCENTAGE_UNLOADED_PROPERTY_IDENTIFIER = "PercentageUnloaded"

    Public Const DRILLED_AREA_PROPERTY_IDENTIFIER = "DrilledArea"
    Public Const LOADED_AREA_PROPERTY_IDENTIFIER = "LoadedArea"
    Public Const UNLOADED_AREA_PROPERTY_IDENTIFIER = "UnloadedArea"

    Public Const BOUNDED_AREA_PROPERTY_IDENTIFIER = "BoundedArea"

    Public Const HOLE_COUNT_PROPERTY_IDENTIFIER = "HoleCount"

    Public Const HOLES_PROPERTY_IDENTIFIER = "Holes"

    Private _version As Integer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Percentage of drilled area.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property PercentageDrilled As Double
      Get
        ' A pattern without a boundary gives NaN here because BoundedArea is NaN; a boundary of
        ' area zero gives infinity, or NaN when no hole has area. Example: drilled 2.0 over
        ' bounded 8.0 gives 25.0.
        Return 100.0 * DrilledArea / BoundedArea
      End Get
    End Property

    ''' <summary>
    ''' Percentage of loaded area.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property PercentageLoaded As Double
      Get
        Return 100.0 * LoadedArea / BoundedArea
      End Get
    End Property
    ''' <summary>
    ''' Percentage of unloaded area.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property PercentageUnloaded As Double
      Get
        Return 100.0 * UnloadedArea / BoundedArea
      End Get
    End Property


    ''' <summary>
    ''' Drilled Area
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DrilledArea As Double
      Get
        ' Each hole counts as a circle of its Radius, for example radius 0.1 adds about 0.0314.
        ' Every hole falls in exactly one of LoadedArea or UnloadedArea, so those two add up to
        ' this value.
        Dim area = 0.0
        For Each aHole In Holes
          area += (System.Math.PI * aHole.Radius ^ 2)
        Next

        Return area
      End Get
    End Property
    ''' <summary>
    ''' Get cummulative area of all loaded holes.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property LoadedArea As Double
      Get
        Dim area = 0.0
        For Each aHole In _holes
          ' Only holes with Loaded set count here; UnloadedArea sums the rest with the same
          ' formula.
          If aHole.Loaded Then
            area += (System.Math.PI * aHole.Radius ^ 2)
          End If
        Next

        Return area
      End Get
    End Property
    ''' <summary>
    ''' Get cummulative area of all unloaded holes.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property UnloadedArea As Double
      Get
        Dim area = 0.0
        For Each aHole In _holes
          If Not aHole.Loaded Then
            area += (System.Math.PI * aHole.Radius ^ 2)
          End If
        Next

        Return area
      End Get
    End Property

    Public ReadOnly Property BoundedArea As Double
      Get
        If _boundary Is Nothing Then
          ' NaN rather than zero, so the percentages come out as NaN instead of dividing by zero.
          Return Double.NaN
        Else
          Return _boundary.Area
        End If
      End Get
    End Property

    Public ReadOnly Property HoleCount As Integer
      Get
        ' Throws if the collection is Nothing, which can happen only through the four-argument
        ' constructor.
        Return _holes.Count
      End Get

    End Property

    Public ReadOnly Property Preview As Image
      Get
        ' Returns the same image as LargePreview.
        Return _largePreview
      End Get
    End Property

    ''' <summary>
    ''' Private, so the gallery thumbnail can be reached only through IGalleryObject; it shares its
    ''' field with Thumbnail.
    ''' </summary>
    Private ReadOnly Property GalleryObjectThumbNail As Image Implements IGalleryObject.ThumbNail
      Get
        Return _thumbNail
      End Get
    End Property

    Private _holes As ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole)

    ''' <summary>
    ''' Return the collection of holes.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Holes As ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole)
      Get
        Return _holes
      End Get
    End Property

    ''' <summary>
    ''' Return the name of the file.
    ''' </summary>
    ''' <returns></returns>
    Public Property FileName As String

    Public Const ID_PROPERTY_IDENTIFIER = "Id"

    ''' <summary>
    ''' Get/set the unique ID of the slot pattern.
    ''' </summary>
    ''' <returns></returns>
    Public Property ID As String Implements IGalleryObject.ID
      Get
        ' ID and the pattern's name are the same field: the constructor's name argument sets it,
        ' and Read and Write handle it as the name.
        Return _name
      End Get
      Set(value As String)
        ' The shared String.Equals treats two Nothing values as equal, so setting Nothing over
        ' Nothing raises no event. The event comes after the assignment, so handlers see the new
        ' value.
        Dim changed = (Not String.Equals(_name, value))
        _name = value
        If changed Then
          slotPatternBoundariesHolesPropertyChanged(Me, New PropertyChangedEventArgs(ID_PROPERTY_IDENTIFIER))
        End If
      End Set
    End Property
    Private _name As String
    Public Const DESCRIPTION_PROPERTY_IDENTIFIER = "Description"

    Public Property Description As String Implements IGalleryObject.Description
      Get
        Return _description
      End Get
      Set(value As String)
        Dim changed = (Not String.Equals(_description, value))
        _description = value
        If changed Then

          slotPatternBoundariesHolesPropertyChanged(Me, New PropertyChangedEventArgs(DESCRIPTION_PROPERTY_IDENTIFIER))
        End If
      End Set
    End Property

    Private _description As String

    Public Const BOUNDARY_PROPERTY_IDENTIFIER = "Boundary"

    ''' <summary>
    ''' Bounded area of the slot pattern.
    ''' </summary>
    ''' <returns></returns>
    Public Property Boundary As PathF
      Get
        Return _boundary
      End Get
      Set(value As PathF)
        ' Compares by reference: changed is True when the same object is assigned again, which
        ' returns early. A distinct but equal path still raises the event.
        Dim changed = (_boundary Is value)
        If changed Then Return
        _boundary = value
        slotPatternBoundariesHolesPropertyChanged(Me, New PropertyChangedEventArgs(BOUNDARY_PROPERTY_IDENTIFIER))

      End Set
    End Property

    Private _boundary As PathF

    Public Const THUMBNAIL_PROPERTY_IDENTIFIER = "Thumbnail"

    Public Property Thumbnail As Image
      Get
        Return _thumbNail
      End Get
      Set(value As Image)
        ' Same reference test as Boundary: assigning the same image again raises no event.
        Dim changed = _thumbNail Is value
        If changed Then Return
        _thumbNail = value
        slotPatternBoundariesHolesPropertyChanged(Me, New PropertyChangedEventArgs(THUMBNAIL_PROPERTY_IDENTIFIER))
      End Set
    End Property

    Private _thumbNail As Image

    Public Const LARGE_PREVIEW_PROPERTY_IDENTIFIER = "LargePreview"
    Public Property [LargePreview] As Image
      Get
        Return _largePreview
      End Get
      Set(value As Image)
        Dim changed = _largePreview Is value
        If changed Then Return
        _largePreview = value
        slotPatternBoundariesHolesPropertyChanged(Me, New PropertyChangedEventArgs(LARGE_PREVIEW_PROPERTY_IDENTIFIER))

      End Set
    End Property

    ''' <summary>
    ''' Groups holes greedily in collection order. The first hole starts row "1". Each later hole
    ''' joins the first row that Is_Close accepts, and otherwise starts the next numbered row.
    ''' Example with radius 0.1, so a tolerance of 0.2: Y values 0, 0.15 and 0.5 give row 1 for 0
    ''' and 0.15, and row 2 for 0.5. Throws on an empty collection because of the index 0.
    ''' </summary>
    Public Function getRows() As List(Of SlotRow)
      Dim RowList As New List(Of SlotRow)
      Dim rowNumber = 1
      Dim aRow As New SlotRow(rowNumber.ToString())
      rowNumber += 1
      aRow.Holes.Add(_holes(0))
      RowList.Add(aRow)

      For Each srh In _holes.Skip(1)
        Dim added = False
        ' Reuses aRow as the loop variable; a row's Y stays pinned to its first hole, so a row
        ' never drifts as holes are added.
        For Each aRow In RowList
          If aRow.Is_Close(srh) Then
            aRow.Holes.Add(srh)
            added = True
            Exit For
          End If
        Next
        If Not added Then
          aRow = New SlotRow(rowNumber.ToString())
          rowNumber += 1
          aRow.Holes.Add(srh)
          RowList.Add(aRow)
        End If
      Next

      Return RowList

    End Function

    Private _largePreview As Image

    ''' <summary>
    ''' Handles HoleCollectionChanged events of the holes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub slotPatternHolesCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
      ' The specific event is raised before Changed, and the sender is the collection, not this
      ' pattern.
      RaiseEvent HoleCollectionChanged(sender, e)
      RaiseEvent Changed(sender, e)
    End Sub

    Public Event HoleCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)


    Public Event HolePropertyChanged(sender As Object, e As ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole).ElementPropertyChangedEventArgs)


    ''' <summary>
    ''' Handles PropertyChanged events of the holes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub slotPatternBoundariesHolesPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
      ' Used both for the collection's own PropertyChanged and by this class's setters, which pass
      ' Me as the sender.
      RaiseEvent PropertyChanged(sender, e)
      RaiseEvent Changed(sender, e)
    End Sub
    ''' <summary>
    ''' Typed with plain EventArgs so all three forwarders can raise it with their own argument
    ''' types.
    ''' </summary>
    Public Event Changed(sender As Object, e As EventArgs)


    Private Sub slotPatternHolesElementPropertyChanged(sender As Object, e As ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole).ElementPropertyChangedEventArgs)
      RaiseEvent HolePropertyChanged(sender, e)
      RaiseEvent Changed(sender, e)
    End Sub
    ''' <summary>
    ''' Clone.
    ''' </summary>
    ''' <returns></returns>
    Public Function Clone() As SlotPattern
      ' Makes a copy by writing to memory and reading back through the stream constructor.
      ' FileName is not part of the binary layout, so it is copied by hand.
      Dim memoryStream = New MemoryStream()
      Write(memoryStream, iRing.Aegis.Base.Version.Version1000)
      memoryStream.Seek(0L, SeekOrigin.Begin)
      Dim slotPattern As New SlotPattern(memoryStream)
      slotPattern.FileName = FileName
      Return slotPattern
    End Function

    ''' <summary>
    ''' Special clone.
    ''' </summary>
    ''' <returns></returns>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
      ' ICloneable needs an Object result, so this hands off to the typed Clone.
      Return Clone()
    End Function

    ''' <summary>
    ''' Read data members from the input stream.
    ''' </summary>
    ''' <param name="inputStream">Stream to read the data from.</param>
    Public Sub Read(inputStream As Stream) Implements IGalleryObject.Read
      Dim reader As BinaryReader
      Dim version As Integer
      Dim sequence As Boolean

      reader = New BinaryReader(inputStream)
      ' The version comes first and is checked before any other field is read.
      version = reader.ReadInt32()
      VersionHelpers.CheckVersion(_version, version, Me.GetType().Name)
      _name = reader.ReadString()
      _description = reader.ReadString()
      ' The flag Write stores tells whether a path follows; without one, _boundary keeps its
      ' current value, which is Nothing on a fresh instance.
      If reader.ReadBoolean() Then
        _boundary = New PathF(inputStream)
      End If
      ' The images are read in the order Write stores them: thumbnail, then large preview.
      _thumbNail = reader.ReadImage()
      _largePreview = reader.ReadImage()
      ' Version 1 streams hold holes without IDs. Those holes are sorted, then each group is
      ' numbered by its own naming convention, loaded holes by one and unloaded holes by the
      ' other, in sorted order.
      sequence = version = 1
      If sequence Then
        _holes = New ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole)(ReadHolesFromStreamv1(inputStream))
        _holes.Sort(New SlotPatternHole.SortSlotPatternHoles())
        Dim unloadedSequentialNamingConvention = New SequentialNamingConvention("", "", False, 1, 1, False, SequentialNamingConvention.RingNamingOriginPosition.Collar, 0)
        Dim loadedSequentialNamingConvention = New SequentialNamingConvention("", "", True, 1, 1, False, SequentialNamingConvention.RingNamingOriginPosition.Collar, 0)

        For Each aHole In _holes
          If aHole.Loaded Then
            aHole.ID = loadedSequentialNamingConvention.GetNextName()
          Else
            aHole.ID = unloadedSequentialNamingConvention.GetNextName()
          End If
        Next
      End If

      ' A version 1 stream ends after its single hole block; later versions carry the hole block
      ' with IDs.
      If version < 2 Then
        Return
      End If

      _holes = New ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole)(ReadHolesFromStream(inputStream))

    End Sub

    ''' <summary>
    ''' Write data members to the output stream.
    ''' </summary>
    ''' <param name="outputStream">Stream to write the data to.</param>
    ''' <param name="saveAsReleaseVersion">Version of the data members to be written.</param>
    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements IGalleryObject.Write
      Dim writer As BinaryWriter
      Dim flag As Boolean

      writer = New BinaryWriter(outputStream)
      ' The field order here must match Read exactly.
      writer.Write(_version)
      writer.Write(_name)
      writer.Write(_description)
      writer.Write(If(_boundary IsNot Nothing, True, False))
      ' Flushes before the boundary writes straight to the underlying stream, so the bytes
      ' buffered so far land first.
      writer.Flush()
      flag = _boundary IsNot Nothing
      If flag Then
        ' saveAsReleaseVersion goes only to the boundary and the holes; the leading version number
        ' is always _version.
        Boundary.writeToStream(outputStream, saveAsReleaseVersion)
      End If
      ' Written through an Image overload of the writer, which ReadImage in Read pairs with.
      writer.Write(Thumbnail)
      writer.Write(LargePreview)
      writer.Flush()
      WriteHolesToStream(Holes, outputStream, saveAsReleaseVersion)
    End Sub

    ''' <summary>
    ''' Each hole is written as its ID (Nothing becomes an empty string), X and Y as doubles, the
    ''' number of radii as a byte, each radius, Loaded, and Sequence as an Int32.
    ''' </summary>
    Public Shared Sub WriteHolesToStream(ByVal holes As IEnumerable(Of SlotPatternHole), outputStream As Stream, saveAsReleaseVersion As Version)
      Dim writer = New BinaryWriter(outputStream)

      If holes IsNot Nothing Then
        ' Count here is the LINQ count over the enumerable, written as an Int32 prefix.
        writer.Write(holes.Count)

        For Each slotHole In holes
          writer.Write(If(slotHole.ID Is Nothing, "", slotHole.ID))
          writer.Write(slotHole.X)
          writer.Write(slotHole.Y)
          ' CByte throws OverflowException if a hole has more than 255 radii.
          writer.Write(CByte(slotHole.Radii.Count))
          For Each radius In slotHole.Radii
            writer.Write(radius)
          Next
          writer.Write(slotHole.Loaded)
          writer.Write(slotHole.Sequence)
        Next
      Else
        ' A missing collection is written as a count of zero, so a reader gets an empty list back.
        writer.Write(0)
      End If

      writer.Flush()
    End Sub

    Public Shared Function ReadHolesFromStream(ByVal inputStream As Stream) As List(Of SlotPatternHole)
      Dim holes = New List(Of SlotPatternHole)
      Dim reader = New BinaryReader(inputStream)
      ' A count of zero or less skips the loop and returns an empty list.
      Dim count = reader.ReadInt32()

      For i = 1 To count
        Dim holeId = reader.ReadString()
        Dim x = reader.ReadDouble()
        Dim y = reader.ReadDouble()
        Dim count2 = reader.ReadByte()
        ' A radius count of 0 gives an upper bound of -1, which is an empty array.
        Dim radii(count2 - 1) As Double

        For i2 = 0 To count2 - 1
          radii(i2) = reader.ReadDouble()
        Next

        Dim loaded = reader.ReadBoolean()
        Dim seuqence = reader.ReadInt32()
        Dim slotPatternHole = New SlotPatternHole(holeId, x, y, radii, loaded, seuqence)


        holes.Add(slotPatternHole)
      Next

      Return holes
    End Function

    ''' <summary>
    ''' The version 1 layout, the same as WriteHolesToStream without the ID; unlike that method,
    ''' holes must not be Nothing.
    ''' </summary>
    Public Shared Sub WriteHolesToStreamv1(ByVal holes As IEnumerable(Of SlotPatternHole), outputStream As Stream)
      Dim writer = New BinaryWriter(outputStream)
      writer.Write(holes.Count)

      For Each slotHole In holes
        writer.Write(slotHole.X)
        writer.Write(slotHole.Y)
        writer.Write(CByte(slotHole.Radii.Count))
        For Each radius In slotHole.Radii
          writer.Write(radius)
        Next
        writer.Write(slotHole.Loaded)
        writer.Write(slotHole.Sequence)
      Next

      writer.Flush()
    End Sub

    ''' <summary>
    ''' Reads the layout of WriteHolesToStreamv1 and builds holes with the constructor that takes no
    ''' ID.
    ''' </summary>
    Public Shared Function ReadHolesFromStreamv1(ByVal inputStream As Stream) As List(Of SlotPatternHole)
      Dim holes = New List(Of SlotPatternHole)
      Dim reader = New BinaryReader(inputStream)
      Dim count = reader.ReadInt32()

      For i = 1 To count

        Dim x = reader.ReadDouble()
        Dim y = reader.ReadDouble()
        Dim count2 = reader.ReadByte()
        Dim radii(count2 - 1) As Double

        For i2 = 0 To count2 - 1
          radii(i2) = reader.ReadDouble()
        Next

        Dim loaded = reader.ReadBoolean()
        Dim seuqence = reader.ReadInt32()
        Dim slotPatternHole = New SlotPatternHole(x, y, radii, loaded, seuqence)


        holes.Add(slotPatternHole)
      Next

      Return holes
    End Function

    ''' <summary>
    ''' Builds a 5 by 5 grid from -1 to 1 in steps of 0.5 with radius 0.1, plus a 2 by 2 inner grid
    ''' at ±0.25 with radius 0.15: 29 holes in all. Steps of 0.5 and 0.25 are exact in binary, so
    ''' the loop bounds hit exactly. No boundary is set, so BoundedArea is NaN.
    ''' </summary>
    Public Shared Function Example() As SlotPattern
      Dim example1 As SlotPattern
      Dim aHole As SlotPatternHole
      example1 = New SlotPattern()
      example1.ID = "1"
      Dim x = -1.0
      Do
        Dim y = -1.0
        Do
          ' The fourth argument is False only at the origin, where x and y are both 0.
          aHole = New SlotPatternHole(x, y, {0.1}, x <> 0 Or y <> 0)
          example1.Holes.Add(aHole)
          y = y + 0.5
        Loop While y <= 1
        x = x + 0.5
      Loop While x <= 1

      Dim innerX = -0.25
      Do
        Dim innerY = -0.25
        Do
          example1.Holes.Add(New SlotPatternHole(innerX, innerY, {0.15}, False))
          innerY += 0.5
        Loop While innerY <= 0.25
        innerX += 0.5
      Loop While innerX <= 0.25

      Return example1
    End Function

    ''' <summary>
    ''' Compares the name, description, boundary and holes; FileName and the images are left out.
    ''' </summary>
    Public Overloads Function Equals(other As SlotPattern) As Boolean
      Dim flag As Boolean
      If other Is Nothing Then
        flag = False
      Else
        If Me Is other Then
          flag = True
        Else
          ' When this pattern has a boundary but the other has none, the case falls through to the
          ' boundary Equals test below.
          If _boundary Is Nothing AndAlso other._boundary IsNot Nothing Then
            flag = False
          Else
            If (_holes Is Nothing) <> (other._holes Is Nothing) Then
              flag = False
            Else
              If _name <> other._name Then
                flag = False
              Else
                If _description <> other._description Then
                  flag = False
                Else
                  If _boundary IsNot Nothing AndAlso Not _boundary.Equals(other._boundary) Then
                    flag = False
                  Else
                    ' SequenceEqual compares holes in order, so the same holes in a different
                    ' order are unequal.
                    flag = Not (_holes IsNot Nothing AndAlso Not _holes.SequenceEqual(other._holes))
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
      Return flag
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
      If Me Is obj Then
        Return True
      End If
      ' Requires the exact same runtime type, so an instance of a derived type never equals a base
      ' one.
      If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then
        Return False
      End If
      Return Equals(DirectCast(obj, SlotPattern))
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' No field is passed in, so the hash cannot vary with the pattern's contents.
      Dim values(-1) As Object
      Return HashCodes.CreateHashCode(values)
    End Function

    Partial Public Class SlotRow


      Public Property ID As String
      Public Property Holes As List(Of SlotPatternHole)

      Public Sub New(id As String)
        Me.ID = id
        Holes = New List(Of SlotPatternHole)
      End Sub

      Public ReadOnly Property Y As Double
        Get
          ' An empty row has no Y; otherwise the row's Y is its first hole's Y.
          If Not Holes.Count > 0 Then
            Return Double.NaN
          Else
            Return Holes(0).Y
          End If

        End Get
      End Property
      ''' <summary>
      ''' Is_Close returns False for a Nothing hole, a Nothing list or an empty row.
      ''' </summary>
      Public Function Is_Close(slot_hole As SlotPatternHole) As Boolean

        If slot_hole Is Nothing Then
          Return False
        End If

        If Holes Is Nothing Then
          Return False
        End If

        If Holes.Count = 0 Then
          Return False
        End If

        Dim delta_Y = System.Math.Abs(Y - slot_hole.Y)
        ' The tolerance is twice the candidate's last radius, not the row's. Example: last radius
        ' 0.1 accepts a Y difference below 0.2. A hole with no radii throws here.
        Return (delta_Y < (slot_hole.Radii(slot_hole.Radii.Count - 1) * 2))

      End Function

    End Class
    Public Class SlotPatternException
      Inherits Exception

      ''' <summary>
      ''' No constructor sets Slot; callers assign it after creating the exception.
      ''' </summary>
      Public Property Slot As SlotPattern

      Public Sub New()
      End Sub

      Public Sub New(message As String)
        MyBase.New(message)
      End Sub

      Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
      End Sub

      ''' <summary>
      ''' The serialization constructor that Exception subclasses provide for deserialization.
      ''' </summary>
      Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
      End Sub

    End Class

  End Class
End Namespace
