' Models a legend that splits the number line into ranges with an ordered list of break values,
' with one LegendEntry per range holding its caption and drawing style. Entries do not copy their
' bounds. Each keeps an offset into the parent's breaks and reads its bounds live, so add and
' remove must keep one more entry than breaks and rebuild the entries whenever offsets shift. Read
' and Write store the whole legend in one fixed binary order, and Clone makes its copy through
' that round trip. The metadata and style setters raise PropertyChanged only on a real change.
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.BlastObjects
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Core
    <System.ComponentModel.LicenseProvider(GetType(j.gg))> Partial Public Class Legend
        Implements IStreamable, ICloneable
        Implements INotifyPropertyChanged
        Implements IGalleryObject

#Region " Properties "

        Public Const DEFAULT_PREFIX As String = "Legend"

        ''' <summary>
        ''' The entry at list position p covers breaks(p-1) to breaks(p), with -infinity and
        ''' +infinity at the open ends; Write and Read rely on the entry count being exactly
        ''' breaks.Count + 1.
        ''' </summary>
        Private breaks As List(Of Double)

        Public Const DESCRIPTION_PROPERTY_IDENTIFIER As String = "Description"
        Private _description As String
        Public Property Description As String Implements IGalleryObject.Description
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                Dim change As Boolean = (Not String.Equals(_description, value))

                If Not change Then
                    Return
                End If

                _description = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DESCRIPTION_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Public Const THUMBNAIL_PROPERTY_IDENTIFIER As String = "Thumbnail"
        Private _thumbnail As Image
        Public Property Thumbnail As Image Implements IGalleryObject.ThumbNail
            Get
                Return _thumbnail
            End Get
            Set(ByVal value As Image)
                ' Reference identity, so assigning a different Image object with the same pixels
                ' still notifies.
                Dim change As Boolean = (_thumbnail Is value)

                If change Then
                    Return
                End If

                _thumbnail = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(THUMBNAIL_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Public Const LARGE_PREVIEW_PROPERTY_IDENTIFIER As String = "LargePreview"
        Private _preview As Image
        ''' <summary>
        ''' Shares _preview with LargePreview; that setter raises only "LargePreview", so listeners
        ''' bound to Preview get no notice.
        ''' </summary>
        Public ReadOnly Property Preview As Image
            Get
                Return _preview
            End Get
        End Property

        Public Property LargePreview As Image
            Get
                Return _preview
            End Get

            Set(ByVal value As Image)
                Dim change As Boolean = (_preview Is value)

                If change Then
                    Return
                End If

                _preview = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(LARGE_PREVIEW_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Public Const ID_PROPERTY_IDENTIFIER As String = "Id"
        Private _id As String
        Public Property ID As String Implements IGalleryObject.ID
            Get
                Return _id
            End Get
            Set(ByVal value As String)

                Dim change As Boolean = (Not String.Equals(_id, value))

                If change = False Then
                    Return
                End If
                _id = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(ID_PROPERTY_IDENTIFIER))
            End Set
        End Property


        ''' <summary>
        ''' Die Legenden-Einträge
        ''' </summary>
        Private _entries As BindingList(Of LegendEntry)
        ''' <summary>
        ''' remove empties and refills this list with new LegendEntry objects, so references held to
        ''' earlier entries are no longer in it afterwards.
        ''' </summary>
        Public ReadOnly Property Entries As BindingList(Of LegendEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' Read checks the stored version against this value, while Write emits the literal 1 on
        ''' its own, so the two must change together.
        ''' </summary>
        Private Const current_version As Integer = 1

#End Region

        Shared Sub New()
            ' Runs once before the type is first used; LicenseManager.Validate throws
            ' LicenseException when the provider refuses, so no Legend can be made without a
            ' license.
            LicenseManager.Validate(GetType(Legend))
        End Sub


        ''' <summary>
        ''' Fügt dem Legendenrand einen Rand hinzu, die letzte Grenze bleibt dabei erhalten.
        ''' </summary>
        ''' <remarks>Als untere Grenze wird die letzte Obere hergenommen. Als obere Grenze: Der untere + 1</remarks>
        Public Sub add()
            ' Example: breaks [5] becomes [5, 6]; with no breaks the first break is 1.
            If breaks.Count > 0 Then
                breaks.Add(breaks.Last + 1)

            Else
                breaks.Add(1)
            End If

            ' The new entry copies the style of the current last entry, with an empty caption.
            Dim last_entry As LegendEntry = _entries.Last

            ' Offset breaks.Count - 1 makes the new entry run from the new break to +infinity, and
            ' the former last entry now ends at that break.
            _entries.Add(New LegendEntry(Me, breaks.Count - 1, "", last_entry.LineColor, last_entry.FillColor, last_entry.LineWidth, last_entry.DashStyle))


        End Sub


        ''' <summary>
        ''' Removes entries by merging each one's range into its neighbours, then renumbers the
        ''' rest; Nothing or an empty list does nothing.
        ''' </summary>
        Public Sub remove(ByVal entries As List(Of LegendEntry))
            If entries Is Nothing Then
                Return
            End If
            If entries.Count = 0 Then
                Return
            End If

            For Each entry In entries

                ' The position is looked up again on each pass, because earlier removals shift
                ' later positions.
                Dim idx As Integer = _entries.IndexOf(entry)
                ' The first case keeps a sole entry. Removing position 0 drops breaks(0), so the
                ' next entry extends down to -infinity. A middle entry's range is split at its
                ' midpoint; e.g. breaks [10,20,30] minus position 2 (20–30) gives [10,25].
                ' Removing the last position drops the final break, so the previous entry extends
                ' to +infinity. Entries not in the list are skipped.
                If idx = 0 AndAlso breaks.Count = 0 Then
                    'only entry, it stays
                    Continue For
                ElseIf idx = 0 Then
                    'first
                    breaks.RemoveAt(0)
                ElseIf idx > 0 AndAlso idx < breaks.Count Then
                    'middle
                    breaks(idx - 1) = (breaks(idx - 1) + breaks(idx)) / 2
                    breaks.RemoveAt(idx)
                ElseIf idx = breaks.Count Then
                    'last
                    breaks.RemoveAt(idx - 1)
                ElseIf idx = -1 Then
                    ' This entry is skipped and the loop goes on with the next one.
                    Continue For
                End If
                ' Runs only after the matching break was dropped, which keeps entries at one more
                ' than breaks.
                _entries.RemoveAt(idx)
            Next


            ' Offsets are fixed at construction, so every surviving entry is recreated with its
            ' new position; captions and style are copied.
            Dim new_description As New System.Collections.Generic.List(Of LegendEntry)

            ' Starts at -1 so the first entry again has the -infinity lower bound.
            Dim i_new As Integer = -1
            For Each i_entry As LegendEntry In _entries
                new_description.Add(New LegendEntry(Me, i_new, i_entry.Description, i_entry.LineColor, i_entry.FillColor, i_entry.LineWidth, i_entry.DashStyle))
                i_new += 1
            Next

            ' Clear and the following Adds raise the BindingList's ListChanged events for bound
            ' views.
            _entries.Clear()

            For Each entry In new_description
                _entries.Add(entry)
            Next
        End Sub


        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            ' Routes the untyped ICloneable call to the typed Clone.
            Return Clone()
        End Function

        Public Shadows Function Clone() As Legend

            ' The copy is made by serializing into memory and reading back, so the clone gets its
            ' own breaks list and entry objects bound to the clone.
            Dim stream As New System.IO.MemoryStream()

            Write(stream, CType(1000, iRing.Aegis.Base.Version))

            ' Write leaves the position at the end, and Read must start at the version number.
            stream.Seek(0, IO.SeekOrigin.Begin)

            Return New Legend(stream)

        End Function


        ''' <summary>
        ''' Both lists start empty; Read or the caller fills them.
        ''' </summary>
        Public Sub New()
            breaks = New List(Of Double)
            _entries = New BindingList(Of LegendEntry)
        End Sub

        ''' <summary>
        ''' Reads the Legend from the stream as Read does.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream)
            ' Runs the parameterless constructor first; Read then replaces both lists anyway.
            Me.New()
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' Reads the layout Write produces: version, ID, description, preview, thumbnail, break
        ''' count, breaks, then one record per entry.
        ''' </summary>
        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read

            'Einlesen in Datenstream
            Dim reader As New IO.BinaryReader(inputStream)


            ' Read the version of stream specification
            ' used for saving this item
            Dim savedVersion As Integer = reader.ReadInt32()
            ' Only the version-1 layout follows, so the fields below assume it.
            VersionHelpers.CheckVersion(current_version, savedVersion, Me.GetType().Name)

            Me._id = reader.ReadString()
            Me._description = reader.ReadString()
            Me._preview = reader.ReadImage
            Me._thumbnail = reader.ReadImage()

            ' Only the break count is stored; the loop further down reads count + 1 entry records
            ' (0 To count inclusive).
            Dim count = reader.ReadInt32()
            breaks = New List(Of Double)
            _entries = New BindingList(Of LegendEntry)

            For i As Integer = 1 To count
                breaks.Add(reader.ReadDouble)
            Next

            'Eintraege

            For i As Integer = 0 To count
                ' VB evaluates the arguments left to right, so the reads happen in Write's order:
                ' caption, line color, fill color, width, dash style; i - 1 gives the first entry
                ' offset -1.
                Me._entries.Add(New LegendEntry(Me, i - 1, reader.ReadString(), reader.ReadColor(), reader.ReadColor(), reader.ReadSingle(), CType(reader.ReadInt32(), DashStyle)))

            Next


        End Sub

        ''' <summary>
        ''' The BinaryWriter is not disposed, which leaves the stream open and positioned at the
        ''' end; Clone depends on that to seek back.
        ''' </summary>
        Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            'Schreiben in DatenStream
            Dim writer As IO.BinaryWriter

            writer = New IO.BinaryWriter(outputStream)
            ' Write the version of stream specification
            writer.Write(1)


            ' Nothing is stored as an empty string, so a read-back ID or description is "" rather
            ' than Nothing.
            writer.Write(If(Me._id, String.Empty))
            writer.Write(If(Me._description, String.Empty))
            writer.Write(Me._preview)
            writer.Write(Me._thumbnail)
            'Eintrage

            writer.Write(Me.breaks.Count)

            For Each bb As Double In breaks
                writer.Write(bb)
            Next

            ' No entry count is written; Read infers it from the break count, so a list not
            ' holding exactly breaks.Count + 1 entries misaligns every later read.
            For Each entry In _entries
                writer.Write(If(entry.Description, String.Empty))
                writer.Write(entry.LineColor)
                writer.Write(entry.FillColor)
                writer.Write(entry.LineWidth)
                writer.Write(CInt(entry.DashStyle))

            Next

        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " SubClasses "

        ''' <summary>
        ''' One range of the parent legend; its bounds are always read from the parent's breaks, and
        ''' only caption and style are stored here.
        ''' </summary>
        <System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class LegendEntry
            Implements INotifyPropertyChanged

            Private parent As Legend
            ''' <summary>
            ''' -1 for the first entry; otherwise the offset of this entry's lower break in
            ''' parent.breaks.
            ''' </summary>
            Private index As Integer


            Public Const DESCRIPTION_PROPERTY_IDENTIFIER As String = "Description"


            Private _description As String
            Public Property Description As String
                Get
                    Return _description
                End Get
                Set(ByVal value As String)
                    Dim change As Boolean = (Not String.Equals(_description, value))

                    If Not change Then
                        Return
                    End If

                    _description = value

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DESCRIPTION_PROPERTY_IDENTIFIER))
                End Set
            End Property

            Public Property LowerBound As Double

                Get
                    ' Example: breaks [10,20]; offset -1 gives -infinity, offset 0 gives 10,
                    ' offset 1 gives 20.
                    Dim change As Boolean = (index < 0)
                    If change Then
                        Return Double.NegativeInfinity
                    Else
                        Return parent.breaks(index)
                    End If
                End Get
                Set(ByVal value As Double)
                    ' Raised before any check, so listeners re-read the bound even when the value
                    ' is rejected; an accepted value notifies twice.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LowerBound)))

                    If index < 0 Then
                        Return
                    End If

                    If parent.breaks(index) = value Then
                        Return
                    End If

                    ' Non-positive values are rejected, which keeps every break set here above
                    ' zero.
                    If value <= 0 Then
                        Return
                    End If

                    'test against next
                    If parent.breaks.Count > index + 1 Then
                        ' Must stay strictly below the next break, keeping the list increasing.
                        If value >= parent.breaks(index + 1) Then
                            Return
                        End If
                    End If

                    If index > 0 Then
                        ' And strictly above the previous break.
                        If parent.breaks(index - 1) >= value Then
                            Return
                        End If
                    End If

                    ' Example: breaks [10,20,30], offset 1, value 25 passes both checks (10 < 25 <
                    ' 30) and becomes [10,25,30].
                    parent.breaks(index) = value

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LowerBound)))
                    ' Position index holds the entry with offset index - 1, whose upper bound is
                    ' this same break; this entry's listeners get that notice with the neighbour
                    ' as sender.
                    Dim obj As LegendEntry = parent._entries(index)

                    RaiseEvent PropertyChanged(obj, New PropertyChangedEventArgs(NameOf(UpperBound)))
                End Set
            End Property

            Public Property UpperBound As Double
                Get
                    ' With no breaks the first entry gives -1 >= -1 and so reports +infinity, as
                    ' does every last entry.
                    Dim change As Boolean = index >= parent.breaks.Count - 1
                    If change Then
                        Return Double.PositiveInfinity
                    Else
                        Return parent.breaks(index + 1)
                    End If

                End Get

                Set(ByVal value As Double)
                    Dim because_infinity As Boolean
                    ' As in LowerBound, listeners are told before validation, so rejected values
                    ' also cause a re-read.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UpperBound)))
                    because_infinity = index >= parent.breaks.Count - 1

                    If because_infinity Then
                        Return
                    End If

                    'test against next
                    If parent.breaks(index + 1) = value Then
                        Return
                    End If

                    ' Same rule as LowerBound: breaks set here must be positive.
                    If value <= 0 Then
                        Return
                    End If
                    ' Must exceed this entry's own lower break; the first entry (offset -1) has
                    ' none to test.
                    If index >= 0 Then
                        If value <= parent.breaks(index) Then
                            Return
                        End If
                    End If

                    ' Must stay below the following break, when one exists.
                    If parent.breaks.Count > index + 2 Then
                        If parent.breaks(index + 2) <= value Then
                            Return
                        End If
                    End If

                    ' Example: breaks [10,20,30], offset 0, value 15: 10 < 15 < 30, so breaks
                    ' become [10,15,30].
                    parent.breaks(index + 1) = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UpperBound)))
                    ' Position index + 2 holds the entry with offset index + 1, whose lower bound
                    ' is the break just moved.
                    Dim obj As LegendEntry = parent._entries(index + 2)

                    RaiseEvent PropertyChanged(obj, New PropertyChangedEventArgs(NameOf(LowerBound)))
                End Set
            End Property

            Public Const LINE_COLOR_PROPERTY_IDENTIFIER As String = "LineColor"
            Private _linecolor As Color
            Public Property LineColor() As Color
                Get
                    Return _linecolor
                End Get
                Set(ByVal value As Color)
                    ' Color equality also compares the name, so a named color and the same ARGB
                    ' value count as a change.
                    Dim change As Boolean = _linecolor = value
                    If change Then
                        Return
                    End If
                    _linecolor = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(LINE_COLOR_PROPERTY_IDENTIFIER))

                End Set
            End Property

            Public Const FILL_COLOR_PROPERTY_IDENTIFIER As String = "FillColor"
            Private _fillcolor As Color
            Public Property FillColor() As Color
                Get
                    Return _fillcolor
                End Get
                Set(ByVal value As Color)
                    Dim change As Boolean = _fillcolor = value
                    If change Then
                        Return
                    End If
                    _fillcolor = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(FILL_COLOR_PROPERTY_IDENTIFIER))

                End Set
            End Property

            Public Const LINE_WIDTH_PROPERTY_IDENTIFIER As String = "LineWidth"
            Private _linewidth As Single
            Public Property LineWidth() As Single
                Get
                    Return _linewidth
                End Get
                Set(ByVal value As Single)
                    Dim change As Boolean = _linewidth = value
                    If change Then
                        Return
                    End If

                    _linewidth = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(LINE_WIDTH_PROPERTY_IDENTIFIER))
                End Set
            End Property

            Public Const DASH_STYLE_PROPERTY_IDENTIFIER As String = "DashStyle"
            Private _dashstyle As DashStyle
            Public Property DashStyle() As DashStyle
                Get
                    Return _dashstyle
                End Get
                Set(ByVal value As DashStyle)

                    Dim change As Boolean = _dashstyle = value
                    If change Then
                        Return
                    End If
                    _dashstyle = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DASH_STYLE_PROPERTY_IDENTIFIER))


                End Set
            End Property

            Shared Sub New()
                LicenseManager.Validate(GetType(LegendEntry))
            End Sub

            ''' <summary>
            ''' Sets fields without raising events; the offset cannot be changed later, which is why
            ''' remove rebuilds entries.
            ''' </summary>
            Public Sub New(ByVal parent As Legend, ByVal index As Integer, ByVal description As String, ByVal linecolor As Color, ByVal fillcolor As Color, ByVal linewidth As Single, ByVal dashstyle As DashStyle)
                Me.parent = parent
                Me.index = index
                Me._description = description
                Me._linecolor = linecolor
                Me._fillcolor = fillcolor
                Me._linewidth = linewidth
                Me._dashstyle = dashstyle
            End Sub

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        End Class

#End Region

    End Class

End Namespace
