' Holds one sampled fragmentation curve, which is a set of sieve points plus fitted parameters,
' and answers cumulative and histogram queries by linear interpolation between those points. It is
' built either from a CSV header and line or from a binary stream. On the CSV path,
' BuildMetaDataList fills a string key/value store and ProcessMetaData then parses that store into
' the typed properties. On the stream path, Read consumes fields in exactly the order Write emits
' them, and Clone round-trips through that pair. Every evaluation sorts PercentPassing by sieve
' diameter, finds the two points that bracket the requested size, and interpolates between them.
Option Explicit On
Option Strict On

Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports Serilog


Namespace Common.Distributions

    ''' <summary>
    ''' Supplies the base functionality for a fragmentation curve to exhibit a cumulative percent- 
    ''' passing data curve at the time of sampling.  May be serialized to a file or other stream.
    ''' </summary>
    Partial Public Class WipFragCurve
        Inherits FragmentationDistribution
        Implements IEquatable(Of WipFragCurve), ZaltaLor.Common.Core.Interfaces.IStreamable, ICloneable

        ' MetaData key/value store
        Private _metaData As Dictionary(Of String, String)

        ''' <summary>
        ''' Stored in the stream as UTC text to whole seconds and converted back to local time on
        ''' read, so any fractional seconds are lost in a round trip.
        ''' </summary>
        Public Property RecordedDate As DateTime
        Public Property CharacteristicSize As Double
        Public Property UniformityIndex As Double
        ''' <summary>
        ''' May be Nothing, and Write accepts that. Evaluation sorts this list in place by sieve
        ''' diameter, so its order can change after any cumulative or histogram query.
        ''' </summary>
        Public Property PercentPassing As List(Of SievePercentPassingContainer)
        Public Property b As Double
        Public Property Xmax As Double

        Public Property DataFile As WipFragDataCurves

        ''' <summary>
        ''' Written as the leading Int32 of every stream. Read passes it to
        ''' VersionHelpers.CheckVersion together with the version found in the stream.
        ''' </summary>
        Private Const _currentVersion As Integer = 2

#Region "Constructors"

        ''' <summary>
        ''' The store is created before Read so that a stream with no metadata entries still leaves
        ''' an empty dictionary rather than Nothing.
        ''' </summary>
        Public Sub New(inputStream As Stream)
            MyBase.New(inputStream)
            _metaData = New Dictionary(Of String, String)
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' One CSV data line: its comma-separated values are stored under the header keys and parsed into the typed properties.
        ''' </summary>
        Public Sub New(keys As String(), vals As String)
            ' The order matters: ProcessMetaData reads only from the store that BuildMetaDataList
            ' has just filled.
            _metaData = New Dictionary(Of String, String)
            BuildMetaDataList(keys, vals)
            ProcessMetaData()
        End Sub

#End Region

#Region "private methods"

        ''' <summary>
        ''' Parses XML string data stored in the metadata into typed data
        ''' </summary>
        Private Sub ProcessMetaData()
            ' Each value is parsed with the invariant culture. A missing key or unparsable text
            ' leaves the property untouched, so on a new instance it stays 0. Keys compare
            ' case-sensitively, so "xmax" would not match "Xmax".
            Dim defaultDouble As Double = 0

            RecordedDate = CreateDaTeFromDataList()

            'Fetch Characteristic Size X50
            defaultDouble = 0
            If _metaData.ContainsKey("x50") Then
                If Double.TryParse(_metaData("x50"), NumberStyles.Float, CultureInfo.InvariantCulture, defaultDouble) Then
                    CharacteristicSize = defaultDouble
                End If
            End If


            'Fetch log-normal Uniformity Index 'n' 
            defaultDouble = 0
            If _metaData.ContainsKey("n") Then
                If Double.TryParse(_metaData("n"), NumberStyles.Float, CultureInfo.InvariantCulture, defaultDouble) Then
                    UniformityIndex = defaultDouble
                End If
            End If

            'Fetch PercentPassing 
            PercentPassing = ProcessPercentPassing()

            'Fetch RRB  b value
            defaultDouble = 0
            If _metaData.ContainsKey("b") Then
                If Double.TryParse(_metaData("b"), NumberStyles.Float, CultureInfo.InvariantCulture, defaultDouble) Then
                    Me.b = defaultDouble
                End If
            End If

            'Fetch RRB  Xmax value
            defaultDouble = 0
            If _metaData.ContainsKey("Xmax") Then
                If Double.TryParse(_metaData("Xmax"), NumberStyles.Float, CultureInfo.InvariantCulture, defaultDouble) Then
                    Xmax = defaultDouble
                End If
            End If
        End Sub


        ''' <summary>
        ''' Fetch percent-passing data from metadata
        ''' </summary>
        Private Function ProcessPercentPassing() As List(Of SievePercentPassingContainer)

            Dim returnObj As List(Of SievePercentPassingContainer)
            Dim sieveValuesArray As Integer()
            Dim defaultDouble As Double
            Dim metaDatakey As String
            Dim metaDataValue As String
            Dim flag As Boolean

            returnObj = New List(Of SievePercentPassingContainer)
            ' Each entry names one metadata key, for example 50 gives "c50inP". The parsed value
            ' and this integer both go into the container, so the result holds at most 13 points,
            ' in this array order.
            sieveValuesArray = New Integer() {1, 5, 10, 20, 25, 30, 50, 70, 75, 80, 90, 95, 99}

            For Each sieveValue As Integer In sieveValuesArray
                metaDatakey = String.Format("c{0}inP", sieveValue)

                metaDataValue = If(_metaData.ContainsKey(metaDatakey), _metaData(metaDatakey), String.Empty)

                ' A missing key maps to an empty string, which TryParse rejects, so that sieve is
                ' skipped. Values parse with a point decimal, as the comma separates the CSV fields.
                flag = Double.TryParse(metaDataValue, NumberStyles.Float, CultureInfo.InvariantCulture, defaultDouble)

                If flag Then
                    returnObj.Add(New SievePercentPassingContainer(defaultDouble, sieveValue))
                End If
            Next

            Return returnObj

        End Function


        ''' <summary>
        ''' Return a DateTime object built from the year, month, day, hour, minute and second metadata values;
        ''' the current time when any of them is missing or invalid
        ''' </summary>
        Private Function CreateDaTeFromDataList() As DateTime

            Dim returnObj As DateTime
            Dim metaDataFieldNames As String()
            Dim flag As Boolean
            Dim defaultInt As Integer
            Dim dateParts As List(Of Integer)


            dateParts = New List(Of Integer)

            metaDataFieldNames = New String() {"year", "month", "day", "HH", "Mi", "SS"}

            For Each metaDataName As String In metaDataFieldNames
                defaultInt = 0

                ' Unlike the Double parsing in ProcessMetaData, Integer.TryParse here uses the
                ' current culture. The first missing or unparsable part returns Now at once,
                ' without reading the remaining parts.
                flag = _metaData.ContainsKey(metaDataName) AndAlso Integer.TryParse(_metaData(metaDataName), defaultInt)

                If flag Then
                    dateParts.Add(defaultInt)
                Else
                    returnObj = Now
                    Return returnObj
                End If
            Next

            ' Parts that parse but do not form a valid date, such as month 13 or hour 24, make the
            ' DateTime constructor throw ArgumentOutOfRangeException rather than fall back to Now.
            Return New DateTime(dateParts(0), dateParts(1), dateParts(2), dateParts(3), dateParts(4), dateParts(5))

        End Function


        ''' <summary>
        ''' Splits the supplied comma-separated values and stores them in the MetaData value store under the supplied keys
        ''' </summary>
        ''' <param name="keys"></param>
        ''' <param name="vals"></param>
        Private Sub BuildMetaDataList(keys As String(), vals As String)

            Dim values As String()

            ' The line is split on every comma with no quoting, so a field that contains a comma
            ' shifts every later field by one position.
            values = vals.Split(","c)

            _metaData.Clear()

            ' Values pair with keys by position. Extra values are ignored, fewer values than keys
            ' throws IndexOutOfRangeException, and a duplicate key makes Dictionary.Add throw
            ' ArgumentException.
            For i = 0 To keys.Length - 1
                _metaData.Add(keys(i), values(i))
            Next

        End Sub

#End Region

#Region "ICloneable implementation"

        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Makes a copy by serializing to memory and reading the bytes back. Everything Write
        ''' saves, including the metadata and DataFile, is therefore copied, and RecordedDate is
        ''' truncated to whole seconds.
        ''' </summary>
        Public Overloads Function Clone() As WipFragCurve

            Dim ms As MemoryStream

            ms = New MemoryStream()
            Write(ms, iRing.Aegis.Base.Version.v10_0_0_0)
            ' The stream must be rewound because Write leaves the position at the end, while Read
            ' begins with the version Int32.
            ms.Seek(0, SeekOrigin.Begin)
            Return New WipFragCurve(ms)
        End Function

#End Region

#Region "IEquatable implementation"

        Public Overloads Function Equals(ByVal other As WipFragCurve) As Boolean Implements IEquatable(Of WipFragCurve).Equals
            If other Is Nothing Then
                Return False
            End If

            Dim referenceCheck As Boolean = ReferenceEquals(Me, other)
            If referenceCheck Then
                Return True
            End If

            ' Equality covers the date, x50, b, Xmax and the sieve points. UniformityIndex, the
            ' metadata store and DataFile play no part.
            Dim valuesEqual As Boolean = RecordedDate.Equals(other.RecordedDate) AndAlso CharacteristicSize = other.CharacteristicSize AndAlso b = other.b AndAlso Xmax = other.Xmax

            ' The sieve points are compared in their current order, which a prior evaluation may
            ' have changed by sorting. Any difference in the list returns False whatever the
            ' scalar comparison gave.
            If Not SequenceUtils.AreEnumerablesEqual(Of SievePercentPassingContainer)(PercentPassing, other.PercentPassing) Then
                Return False
            End If

            Return valuesEqual
        End Function

#End Region

#Region "object overrides"

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Nothing and objects of any other type are unequal. Otherwise the typed overload
            ' decides.
            Return If(obj Is Nothing, False, If(TypeOf obj Is WipFragCurve, MyClass.Equals(CType(obj, WipFragCurve)), False))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Combines with XOR the same scalar fields that Equals compares, so curves that are
            ' equal get equal hashes.
            Dim rVal As Integer = RecordedDate.GetHashCode() Xor CharacteristicSize.GetHashCode() Xor b.GetHashCode() Xor Xmax.GetHashCode()
            ' Equals compares the sieve points one by one, so only their count enters the hash.
            If PercentPassing IsNot Nothing Then rVal = rVal Xor PercentPassing.Count
            Return rVal
        End Function


#End Region

#Region "IStreamable implementation"

        Public Overloads Sub Read(ByVal inputStream As IO.Stream) Implements Core.Interfaces.IStreamable.Read

            Dim reader As BinaryReader
            Dim version As Integer
            Dim dataReader As BinaryReader
            Dim dateStr As String
            Dim dValue As DateTime
            Dim dateValue As Date
            Dim fe As FormatException
            Dim ex As Exception
            Dim pntCount As Integer
            Dim tmpPnt As SievePercentPassingContainer
            Dim dictCount As Integer
            Dim key, value As String

            reader = New BinaryReader(inputStream)
            ' The version comes first and decides which blocks below are present: block 1 for
            ' version 1 and up, the DataFile block for version 2 and up.
            version = reader.ReadInt32()

            VersionHelpers.CheckVersion(_currentVersion, version, Me.GetType.Name)

            dataReader = reader

            'version 1
            If version >= 1 Then
                dateStr = reader.ReadString()

                Try
                    ' Write stored this text as UTC. ParseExact returns an unspecified kind, which
                    ' ToLocalTime treats as UTC, so the original local time is restored.
                    dateValue = Date.ParseExact(dateStr, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    dValue = CType(dateValue, DateTime).ToLocalTime()
                    RecordedDate = dValue
                Catch fe
                    ' Only a malformed date string falls back to the current time. Any other
                    ' exception is rethrown to the caller.
                    RecordedDate = DateTime.Now
                Catch ex
                    Throw
                End Try

                ' The four doubles must be read in the order Write emits them: x50, n, b, Xmax.
                CharacteristicSize = dataReader.ReadDouble()
                UniformityIndex = dataReader.ReadDouble()
                b = dataReader.ReadDouble()
                Xmax = dataReader.ReadDouble()

                '-----------------------------------------------------------------
                ' Interstitial update not described as a version level
                '-----------------------------------------------------------------
                pntCount = reader.ReadInt32

                ' A count of zero leaves PercentPassing as it was, so a curve saved without points
                ' reads back with whatever list this instance already held.
                If pntCount > 0 Then
                    PercentPassing = New List(Of SievePercentPassingContainer)
                    For i As Integer = 0 To (pntCount - 1)
                        ' Each container reads its own record directly from the underlying stream,
                        ' continuing from the reader's current position.
                        tmpPnt = New SievePercentPassingContainer(inputStream)
                        If tmpPnt IsNot Nothing Then
                            PercentPassing.Add(tmpPnt)
                        End If
                    Next
                End If

                dictCount = reader.ReadInt32


                If (dictCount > 0) Then

                    ' A fresh dictionary replaces the existing one. Entries are added with Add, so
                    ' a stream containing a repeated key throws.
                    _metaData = New Dictionary(Of String, String)

                    For i As Integer = 0 To (dictCount - 1)
                        key = dataReader.ReadString()
                        value = dataReader.ReadString()

                        _metaData.Add(key, value)

                    Next
                End If

            End If

            'version 2
            If version >= 2 Then
                ' Version 2 appends a Boolean flag, followed by a DataFile record only when the
                ' flag is set. A version 1 stream leaves DataFile unset.
                If dataReader.ReadBoolean() Then DataFile = New WipFragDataCurves(inputStream)
            End If

            dataReader = Nothing

        End Sub

        Public Overloads Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As Version) Implements Core.Interfaces.IStreamable.Write

            Dim writer As BinaryWriter
            Dim tmpstr As String

            writer = New BinaryWriter(outputStream)
            ' The version 2 layout is always written, whatever saveAsReleaseVersion is. That
            ' argument is only passed on to the nested point and DataFile writers.
            writer.Write(_currentVersion)

            'version 1
            tmpstr = RecordedDate.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            writer.Write(tmpstr)
            writer.Write(CharacteristicSize)
            writer.Write(UniformityIndex)
            writer.Write(b)
            writer.Write(Xmax)

            ' Nothing and an empty list both write a count of 0, which Read then skips.
            If PercentPassing Is Nothing OrElse PercentPassing.Count = 0 Then
                writer.Write(0)
            Else
                writer.Write(PercentPassing.Count)
                For Each percentPassingValue In PercentPassing
                    percentPassingValue.Write(outputStream, saveAsReleaseVersion)
                Next
            End If

            If _metaData Is Nothing OrElse _metaData.Count = 0 Then
                writer.Write(0)
            Else
                writer.Write(_metaData.Count)
                For Each kvp As KeyValuePair(Of String, String) In _metaData
                    writer.Write(kvp.Key)
                    writer.Write(kvp.Value)
                Next
            End If

            'version 2
            writer.Write(DataFile IsNot Nothing)
            ' The Boolean flag written just before this tells Read whether a DataFile record
            ' follows.
            If DataFile IsNot Nothing Then DataFile.Write(outputStream, saveAsReleaseVersion)

            ' The writer is not closed, so outputStream stays open for the caller, and Clone
            ' relies on that to rewind and read it.
            writer = Nothing

        End Sub

#End Region

#Region "time travel"

        ''' <summary>
        ''' Finds the two points that bracket size. A tuple of (Nothing, first) means size is at or
        ''' below the smallest diameter, (last, Nothing) means it is above the largest, and Nothing
        ''' alone means the list is empty.
        ''' </summary>
        Private Overloads Function evaluateCumulative(ByVal size As Double, percentPassingList As List(Of SievePercentPassingContainer)) As Tuple(Of SievePercentPassingContainer, SievePercentPassingContainer)

            Dim index As Integer

            If percentPassingList Is Nothing OrElse percentPassingList.Count = 0 Then
                Return Nothing
            End If

            ' The caller's list is sorted in place, so PercentPassing itself is reordered by
            ' diameter.
            percentPassingList.Sort(Function(p1, p2) p1.SieveDiameter.CompareTo(p2.SieveDiameter))

            If size <= percentPassingList(0).SieveDiameter Then
                Return New Tuple(Of SievePercentPassingContainer, SievePercentPassingContainer)(Nothing, percentPassingList(0))
            ElseIf size > percentPassingList(percentPassingList.Count - 1).SieveDiameter Then
                Return New Tuple(Of SievePercentPassingContainer, SievePercentPassingContainer)(percentPassingList(percentPassingList.Count - 1), Nothing)
            End If

            ' Scans downward for the largest diameter not exceeding size. With diameters 10, 20
            ' and 30 and a size of 25, index 1 matches and returns (20, 30). A size of exactly 30
            ' also returns (20, 30), because the upper bound test uses a strict greater-than.
            index = percentPassingList.Count - 2

            Do While index >= 0
                Dim ppc = percentPassingList(index)
                If ppc.SieveDiameter <= size Then
                    Return New Tuple(Of SievePercentPassingContainer, SievePercentPassingContainer)(percentPassingList(index), percentPassingList(index + 1))
                End If

                index -= 1
            Loop

            Return Nothing
        End Function

#End Region

#Region "FragmentationDistribution overrides"

        ''' <summary>
        ''' Converts the interpolated percent to a fraction, so a point above the largest sieve
        ''' gives 100 / 100 = 1.
        ''' </summary>
        Public Overrides Function evaluateCumulative(ByVal x As Double) As Double
            Return (evaluatePercentPassing(x) / 100)
        End Function


        Private Function evaluatePercentPassing(ByVal x As Double) As Double

            Dim isInvalidSize As Boolean
            Dim breakers As Tuple(Of SievePercentPassingContainer, SievePercentPassingContainer)
            Dim size1, percent1, size2, percent2 As Double

            ' A size of exactly zero returns 0 before the range check, so only negative sizes
            ' reach the exception.
            isInvalidSize = (x = 0)

            If isInvalidSize Then Return 0

            If x <= 0 Then
                Throw New ArgumentOutOfRangeException("Size must be greater than 0")
            End If

            breakers = evaluateCumulative(x, PercentPassing)

            ' An empty or missing point list yields 0 for every positive size.
            If breakers Is Nothing Then
                Return 0
            End If

            ' Below the smallest sieve, the curve is interpolated from the origin. For a smallest
            ' point of 10 at 40%, x = 5 gives 0 + 40 × (5 / 10) = 20.
            If breakers.Item1 Is Nothing Then
                ' if first value is nothing, x is at or below the smallest sieve, therefore interpolate from 0% at size 0
                size1 = 0
                percent1 = 0
                size2 = breakers.Item2.SieveDiameter
                percent2 = breakers.Item2.PercentPassing
            Else

                If breakers.Item2 Is Nothing Then
                    ' if second value is nothing, x is greater than the largest sieve, therefore CumPass is 100%
                    Return 100
                Else
                    size1 = breakers.Item1.SieveDiameter
                    size2 = breakers.Item2.SieveDiameter
                    percent1 = breakers.Item1.PercentPassing
                    percent2 = breakers.Item2.PercentPassing
                End If
            End If

            ' Between two points the value is linear. For points 20 at 50% and 30 at 80%, x = 25
            ' gives 50 + 30 × 0.5 = 65.
            Return EvaluatePercentPassingForRange(x, size1, size2, percent1, percent2)
        End Function


        ''' <summary>
        ''' Divides percent passing by the size. At x = 0, evaluatePercentPassing returns 0, so the
        ''' result is 0 / 0, which for Double is NaN.
        ''' </summary>
        Public Overrides Function evaluateHistogram(ByVal x As Double) As Double
            Dim retVal = evaluatePercentPassing(x)

            Return retVal / x
        End Function

        Public Overrides Sub writeToStream(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As Version)
            Write(outputStream, saveAsReleaseVersion)
        End Sub

        ''' <summary>
        ''' Straight-line interpolation between the two bracketing points. If both diameters are
        ''' equal, the division by zero yields NaN or infinity instead of throwing.
        ''' </summary>
        Private Function EvaluatePercentPassingForRange(ByVal diam As Double, ByVal minSieveDiam As Double, ByVal maxSieveDiam As Double, ByVal minPercPass As Double, ByVal maxPercPass As Double) As Double

            ' y = mx + b
            ' m = (y2-y1)/(x2-x1)
            ' y = (x-x1)*m + y1

            Return minPercPass + (maxPercPass - minPercPass) * ((diam - minSieveDiam) / (maxSieveDiam - minSieveDiam))
        End Function

#End Region

    End Class

End Namespace
