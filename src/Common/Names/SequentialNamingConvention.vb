' Builds a run of item names from a prefix, a counter shown as a number or as spreadsheet-style
' letters, and a suffix, and steps the counter by a fixed amount on each call. Each setting is a
' property that raises PropertyChanged only when its value changes. Settings are saved in a
' versioned binary layout, so Read and Write must keep the same field order. Clone reuses that
' layout by writing to a memory stream and reading it back. The counter in _CurrentIndex is shared
' by Reset and GetNextName, and neither it nor the item count is saved.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Names
<LicenseProvider(GetType(DevLicenseProvider))> _
Partial Public Class SequentialNamingConvention
    Implements INotifyPropertyChanged
    Implements IStreamable
    Implements ICloneable

#Region " Fields "
    ''' <summary>
    ''' Cursor for the next name. GetNextName reads it and then moves it by Increment, and the Reset
    ''' overloads rewind it. Write does not save it, so an instance built from a stream starts it at
    ''' zero.
    ''' </summary>
    Protected _CurrentIndex As Int32
    ''' <summary>
    ''' Only the eight-argument constructor sets this. GetNextName honours UseReverseOrder only
    ''' while it is positive, so instances from the other constructors always count upward.
    ''' </summary>
    Private _ItemCount As Int32
    Private _Prefix As String
    ''' <summary>
    ''' The PI_ constants hold the same property names that are raised in PropertyChanged, so
    ''' listeners can compare against them.
    ''' </summary>
    Public Const PI_PREFIX As String = "Prefix"
    Private _Suffix As String
    Public Const PI_SUFFIX As String = "Suffix"
    Private _IsNumeric As Boolean
    Public Const PI_ISNUMERIC As String = "IsNumeric"
    Private _StartIndex As Int32
    Public Const PI_STARTINDEX As String = "StartIndex"
    Private _Increment As Int32
    Public Const PI_INCREMENT As String = "Increment"
    Private _UseReverseOrder As Boolean
    Public Const PI_USE_REVERSE_ORDER As String = "UseReverseOrder"
    Private _ShowLeadingZeroes As Boolean
    Public Const PI_SHOW_LEADING_ZEROES As String = "ShowLeadingZeroes"
    Private _DigitsToPadTo As Int32
    Public Const PI_DIGITS_TO_PAD_TO As String = "DigitsToPadTo"
    Private _RingNameOriginPosition As RingNamingOriginPosition
    Public Const PI_RING_NAME_ORIGIN_POSITION As String = "RingNameOriginPosition"
    ''' <summary>
    ''' Raised together with PI_RING_NAME_ORIGIN_POSITION because both properties share one field.
    ''' </summary>
    Public Const PI_RING_NAME_ORIGIN_POSITION_INDEX As String = "RingNameOriginPositionIndex"
    Private Const CURRENT_VERSION As Int32 = 4
    Private Const ALPHABET As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
#End Region

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Runs once before the type is first used. LicenseManager.Validate throws a LicenseException
    ''' when no license is granted, and then no instance can be created.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(SequentialNamingConvention))
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal inputStream As Stream)
        Read(inputStream)
    End Sub

    ''' <summary>
    ''' itemCount is the number of items to name; counting runs downward only when it is positive.
    ''' </summary>
    Public Sub New(ByVal prefix As String, ByVal suffix As String, ByVal isNumeric As Boolean, ByVal startIndex As Int32, ByVal increment As Int32,
                   ByVal useReverseOrder As Boolean, ByVal ringNameOriginPosition As RingNamingOriginPosition, ByVal itemCount As Int32)
        ' ShowLeadingZeroes and DigitsToPadTo are not set here and stay False and 0. The cursor
        ' starts at startIndex, so the first GetNextName uses that index.
        _Prefix = prefix
        _Suffix = suffix
        _IsNumeric = isNumeric
        _StartIndex = startIndex
        _Increment = increment
        _UseReverseOrder = useReverseOrder
        _RingNameOriginPosition = ringNameOriginPosition
        _ItemCount = itemCount
        _CurrentIndex = startIndex
    End Sub

#Region " Properties "
    Public Enum RingNamingOriginPosition
        Collar = 0
        Toe = 1
    End Enum
    Public Property Prefix() As String
        Get
            Return _Prefix
        End Get
        Set(ByVal value As String)
            ' String.Compare treats two Nothing values as equal but Nothing and an empty string as
            ' different, so switching between those two still raises the event.
            If Not (0 = String.Compare(_Prefix, value)) Then
                _Prefix = value
                OnPropertyChanged("Prefix")
            End If
        End Set
    End Property

    Public Property Suffix() As String
        Get
            Return _Suffix
        End Get
        Set(ByVal value As String)
            If (0 <> String.Compare(_Suffix, value)) Then
                _Suffix = value
                OnPropertyChanged("Suffix")
            End If
        End Set
    End Property

    Public Property IsNumeric() As Boolean
        Get
            Return _IsNumeric
        End Get
        Set(ByVal value As Boolean)
            If (_IsNumeric <> value) Then
                _IsNumeric = value
                OnPropertyChanged("IsNumeric")
            End If
        End Set
    End Property

    Public Property StartIndex() As Int32
        Get
            Return _StartIndex
        End Get
        Set(ByVal value As Int32)
            If (_StartIndex <> value) Then
                _StartIndex = value
                OnPropertyChanged("StartIndex")
            End If
        End Set
    End Property

    Public Property Increment() As Int32
        Get
            Return _Increment
        End Get
        Set(ByVal value As Int32)
            If (_Increment <> value) Then
                _Increment = value
                OnPropertyChanged("Increment")
            End If
        End Set
    End Property

    Public Property UseReverseOrder() As Boolean
        Get
            Return _UseReverseOrder
        End Get
        Set(ByVal value As Boolean)
            If (_UseReverseOrder <> value) Then
                _UseReverseOrder = value
                OnPropertyChanged("UseReverseOrder")
            End If
        End Set
    End Property

    Public Property ShowLeadingZeroes() As Boolean
        Get
            Return _ShowLeadingZeroes
        End Get
        Set(ByVal value As Boolean)
            If (_ShowLeadingZeroes <> value) Then
                _ShowLeadingZeroes = value
                OnPropertyChanged("ShowLeadingZeroes")
            End If
        End Set
    End Property

    Public Property DigitsToPadTo() As Int32
        Get
            Return _DigitsToPadTo
        End Get
        Set(ByVal value As Int32)
            If (_DigitsToPadTo <> value) Then
                ' The stored value is never below 2: setting 0 or 1 stores 2, and setting 5 stores
                ' 5. The change test compares the requested value, so setting 1 while 2 is stored
                ' stores 2 again and raises the event again.
                _DigitsToPadTo = System.Math.Max(value, 2)
                OnPropertyChanged("DigitsToPadTo")
            End If
        End Set
    End Property

    Public Property RingNameOriginPosition() As RingNamingOriginPosition
        Get
            Return _RingNameOriginPosition
        End Get
        Set(ByVal value As RingNamingOriginPosition)
            If value <> _RingNameOriginPosition Then
                _RingNameOriginPosition = value
                OnPropertyChanged(PI_RING_NAME_ORIGIN_POSITION)
                OnPropertyChanged(PI_RING_NAME_ORIGIN_POSITION_INDEX)
            End If
        End Set
    End Property

    Public Property RingNameOriginPositionIndex() As Int32
        Get
            ' Integer view of the enum field, where Collar is 0 and Toe is 1.
            Return CType(_RingNameOriginPosition, Int32)
        End Get
        Set(ByVal value As Int32)
            If value <> _RingNameOriginPosition Then
                ' The integer goes into the enum field without a range check, so values other than
                ' 0 and 1 are kept as given.
                _RingNameOriginPosition = value
                OnPropertyChanged(PI_RING_NAME_ORIGIN_POSITION)
                OnPropertyChanged(PI_RING_NAME_ORIGIN_POSITION_INDEX)
            End If
        End Set
    End Property
#End Region

#Region " Methods "
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As SequentialNamingConvention
        Dim ms As MemoryStream = Nothing
        Dim result As SequentialNamingConvention = Nothing

        ms = New MemoryStream
        ' Copies by writing and reading back, so only what Write saves reaches the copy, and its
        ' cursor and item count start at zero. The seek is needed because Write leaves the
        ' position at the end of the stream.
        Write(ms, CType(1000, iRing.Aegis.Base.Version))
        ms.Seek(0, SeekOrigin.Begin)
        result = New SequentialNamingConvention(ms)

        Return result
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Me Is obj Then
            Return True
        ElseIf obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        Else
            Dim other As SequentialNamingConvention = CType(obj, SequentialNamingConvention)

            ' Only the settings tested here and below count. StartIndex, ShowLeadingZeroes,
            ' DigitsToPadTo, the cursor and the item count are ignored.
            If Me.IsNumeric <> other.IsNumeric Then
                Return False
            ElseIf Increment <> other.Increment Then
                Return False
            ElseIf Prefix <> other.Prefix Then
                Return False
            ElseIf Suffix <> other.Suffix Then
                Return False
            End If

            If Me.UseReverseOrder <> other.UseReverseOrder Then Return False
            If Me.RingNameOriginPosition <> other.RingNameOriginPosition Then Return False

            Return True
        End If
    End Function

    Public Overrides Function GetHashCode() As Int32
        Return HashCodes.CreateHashCode()
    End Function

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read
        Dim binaryReader As BinaryReader = Nothing
        Dim intVersion As Int32
        Dim currentReader As BinaryReader = Nothing

        ' The reader is never closed, so the caller's stream stays open and is left just after
        ' this record.
        binaryReader = New BinaryReader(inputStream)
        intVersion = binaryReader.ReadInt32()
        VersionHelpers.CheckVersion(4, intVersion, Me.GetType.Name)

        currentReader = binaryReader

        ' Each block reads the fields added in that layout version, and the blocks build on each
        ' other. Fields missing from an older record keep the values they had before Read; a
        ' version 2 record, for example, leaves ShowLeadingZeroes and DigitsToPadTo as they were.
        If intVersion >= 1 Then
            _Prefix = currentReader.ReadString
            _Suffix = currentReader.ReadString
            _IsNumeric = currentReader.ReadBoolean
            _StartIndex = currentReader.ReadInt32
            _Increment = currentReader.ReadInt32
        End If

        If intVersion >= 2 Then
            _UseReverseOrder = currentReader.ReadBoolean
        End If

        If intVersion >= 3 Then
            _ShowLeadingZeroes = currentReader.ReadBoolean
            ' This goes through the property, so a stored value below 2 becomes 2 and
            ' PropertyChanged is raised.
            Me.DigitsToPadTo = currentReader.ReadInt32
        End If

        If intVersion >= 4 Then
            ' The integer is converted to the enum through the property, which raises both
            ' ring-origin notifications when the value differs.
            Me.RingNameOriginPosition = currentReader.ReadInt32
        End If

        currentReader = Nothing
    End Sub

    Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim binaryWriter As BinaryWriter = Nothing
        Dim currentWriter As BinaryWriter

        binaryWriter = New BinaryWriter(outputStream)
        ' Always writes layout version 4 and then every field in the order Read expects.
        binaryWriter.Write(4)
        currentWriter = binaryWriter

        ' BinaryWriter rejects a Nothing string, so a missing prefix or suffix is written as empty
        ' and reads back as empty, not Nothing.
        currentWriter.Write(If(_Prefix, String.Empty))
        currentWriter.Write(If(_Suffix, String.Empty))
        currentWriter.Write(_IsNumeric)
        currentWriter.Write(_StartIndex)
        currentWriter.Write(_Increment)
        currentWriter.Write(_UseReverseOrder)
        currentWriter.Write(_ShowLeadingZeroes)
        currentWriter.Write(_DigitsToPadTo)
        currentWriter.Write(CInt(_RingNameOriginPosition))

        ' The writer is flushed but not closed, so the stream stays open for the caller, as Clone
        ' needs.
        currentWriter.Flush()
        currentWriter = Nothing
    End Sub

    Public Sub Reset()
        _CurrentIndex = _StartIndex
    End Sub

    Public Sub Reset(ByVal default_index As Int32)
        ' Moves the cursor to any index without changing StartIndex.
        _CurrentIndex = default_index
    End Sub

    Public Function GetNextName() As String
        Dim result As String
        Dim reverse_order As Boolean
        Dim sIndexFmtString As String
        Dim sIndex As String

        ' With leading zeroes on, the format is "D" plus the pad width, so DigitsToPadTo 3 and
        ' index 7 give "007". Otherwise the empty format gives plain "7". A width still at 0 gives
        ' "D0", which pads nothing.
        sIndexFmtString = If(ShowLeadingZeroes, String.Format("D{0}", DigitsToPadTo), String.Empty)
        sIndex = _CurrentIndex.ToString(sIndexFmtString)

        If Not _IsNumeric Then
            ' Letter names ignore padding and always use the forward alphabet. An index of 0 or
            ' less gives an empty index part.
            sIndex = GetAlphaName(_CurrentIndex, False)
        End If

        If _ItemCount > 0 Then
            reverse_order = _UseReverseOrder
        Else
            reverse_order = False
        End If

        ' The name uses the index from before the step. With prefix "R", start 5, increment 1,
        ' reverse order and item count 5, the calls give "R5", "R4", and so on. A forward run from
        ' 1 gives "R1", "R2".
        If reverse_order Then
            _CurrentIndex -= Increment
        Else
            _CurrentIndex += _Increment
        End If

        result = String.Format("{0}{1}{2}", _Prefix, sIndex, _Suffix)

        Return result
    End Function

    ''' <summary>
    ''' Turns a one-based index into a spreadsheet-column style name: 1 is "A", 26 is "Z", 27 is
    ''' "AA", 28 is "AB" and 53 is "BA". Indexes of 0 or less give an empty string. When
    ''' reverse_order is set, the alphabet runs from Z to A, so 1 gives "Z".
    ''' </summary>
    Public Shared Function GetAlphaName(ByVal index As Int32, Optional ByVal reverse_order As Boolean = False) As String
        Dim result As String
        Dim temp_index As Int32
        Dim temp_str_array() As Char

        temp_index = index - 1

        ' GetNamePart returns the letters least significant first; index 28 comes back as "BA",
        ' which is why the result is reversed.
        result = GetNamePart(temp_index, reverse_order)
        temp_str_array = result.ToCharArray

        ' We need to flip this around
        Array.Reverse(temp_str_array)
        result = New String(temp_str_array)

        Return result
    End Function

    ''' <summary>
    ''' The position is zero-based. The code emits the letter at position Mod 26, then recurses on
    ''' the next higher part. A negative part, which comes from any position below 26, ends the
    ''' recursion with an empty string.
    ''' </summary>
    Private Shared Function GetNamePart(ByVal position As Int32, Optional ByVal reverse_order As Boolean = False) As String
        Dim result As String
        Dim actual_list As String
        Dim index, more_digits As Int32

        If position >= 0 Then
            actual_list = If(reverse_order, StrReverse("ABCDEFGHIJKLMNOPQRSTUVWXYZ"), "ABCDEFGHIJKLMNOPQRSTUVWXYZ")
            index = position Mod actual_list.Length
            ' Taking off one whole alphabet before dividing means no letter acts as a zero digit.
            ' Position 26 gives "A" plus part 0, which is "A", so "AA" comes after "Z". Position
            ' 52 gives "A" plus part 1, which is "B", so the result is "AB", reversed to "BA".
            more_digits = Convert.ToInt32(System.Math.Floor((position - actual_list.Length) / actual_list.Length))
            result = actual_list.Chars(index) & GetNamePart(more_digits, reverse_order)
        Else
            result = String.Empty
        End If

        Return result
    End Function
#End Region

End Class
End Namespace
