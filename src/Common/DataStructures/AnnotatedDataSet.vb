' Holds a named, described collection of annotated numeric values and works out descriptive
' statistics from the current values each time one is read, storing none of them. Each place that
' builds the collection (the main constructor, TrySetValue, Read) hooks its CollectionChanged
' event so that any add or remove raises PropertyChanged for DataValues. Binary streaming carries
' most of the class: Clone writes to a memory stream and reads a new instance back, Reset keeps
' such a clone as a snapshot, IsDirty compares against it with Equals, and Revert streams the
' snapshot back into this instance. A nested save class mirrors the name, description and
' per-value save objects for another persistence path.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.DataStructures
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary

Namespace Common.DataStructures
<System.ComponentModel.LicenseProvider(GetType(j.gg))>
Partial Public Class AnnotatedDataSet
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AnnotatedDataSet)
    Implements IStreamable
    Implements IDirty
    Implements ICloneable

    Private _name As String = String.Empty

    ''' <summary>
    ''' Property names passed to PropertyChanged; listeners can compare against these rather than
    ''' literal strings.
    ''' </summary>
    Public Const PI_NAME As String = "Name"

    Private _description As String = String.Empty

    Public Const PI_DESCRIPTION As String = "Description"

    Public Const PI_REPRESENTATIVE_VALUE As String = "RepresentativeValue"

    Private Const D_EQUALITY_TOLERANCE As Double = 0.0001

    Private _data As ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue)

    Public Const PI_DATAVALUES As String = NameOf(DataValues)


    ''' <summary>
    ''' Runs once before the type is first used; LicenseManager.Validate throws if the provider
    ''' named in the attribute grants no valid license, so no instance can be built without one.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(AnnotatedDataSet))
    End Sub

    Public Sub New()
        Me.New(String.Empty, String.Empty, New List(Of AnnotatedDataValue))
    End Sub

    ''' <summary>
    ''' Builds an empty set first so the handlers are wired, then Read replaces name, description
    ''' and values from the stream.
    ''' </summary>
    Public Sub New(inputStream As System.IO.Stream)
        Me.New()
        Read(inputStream)
    End Sub

    ''' <summary>
    ''' A class to hold a set of explanatory data values and an optional name and description
    ''' </summary>
    ''' <param name="points">Collection of coordinate values</param>
    Public Sub New(points As List(Of Double))
        ' Starts from an empty set and adds each value with an empty description, so each Add
        ' raises a DataValues change notification.
        MyClass.New()
        For Each p In points
            DataValues.Add(New AnnotatedDataValue(p, ""))
        Next
    End Sub

    Public Sub New(name As String, description As String, data As List(Of AnnotatedDataValue))
        Me._name = name
        Me._description = description
        _data = New ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue)(data)
        ' Without this handler, adds and removes on the collection would not reach PropertyChanged
        ' listeners as a DataValues change.
        AddHandler _data.CollectionChanged, AddressOf OnDataPropertyChanged
    End Sub


#Region "Properties"

    ''' <summary>
    ''' The name of the Data Set
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Raises the event only on a real change, so assigning the same name again is silent.
            If Not value = _name Then
                _name = value
                OnPropertyChanged(PI_NAME)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A description of the Data Set
    ''' </summary>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            If Not value = _description Then
                _description = value
                OnPropertyChanged(PI_DESCRIPTION)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A measure of the central tendency in the data
    ''' By default this is the Mean value, but for specialized
    ''' classes of data, could be something different.
    ''' </summary>
    Public ReadOnly Property RepresentativeValue As Double
        Get
            Return Mean
        End Get
    End Property

    ''' <summary>
    ''' The collection of data values contained within the Data Set
    ''' </summary>
    Public ReadOnly Property DataValues As ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue)
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' The arithmetic mean of the data values
    ''' </summary>
    Public ReadOnly Property Mean As Double
        Get
            Dim sum As Double
            For Each adv As AnnotatedDataValue In _data
                sum += adv.Value
            Next

            ' An empty set gives 0/0, which is NaN for Double. Example: 2, 4, 6 sums to 12, and 12
            ' / 3 = 4.
            Return sum / _data.Count
        End Get
    End Property

    ''' <summary>
    ''' The sample standard deviation of the data values. Uses Bessel's correction (165224)
    ''' </summary>
    Public ReadOnly Property SD As Double
        Get
            If _data.Count = 0 Then
                Return Double.NaN
            Else
                Dim sumDiffsMean As Double
                Dim meanValue As Double = Mean
                For Each adv As AnnotatedDataValue In _data
                    sumDiffsMean += System.Math.Pow(adv.Value - meanValue, 2)
                Next

                ' Divides by n - 1 rather than n. Example: 2, 4, 6 has mean 4, squared differences
                ' 4 + 0 + 4 = 8, 8 / 2 = 4, square root 2. With a single value, 1 / 0 is infinity
                ' and the zero sum makes the result NaN.
                Return System.Math.Sqrt(1 / (_data.Count - 1) * sumDiffsMean)
            End If

        End Get
    End Property

    Public ReadOnly Property Variance As Double
        Get
            ' Squares the sample SD, so 2, 4, 6 gives 4.
            Return System.Math.Pow(SD, 2)
        End Get
    End Property

    ''' <summary>
    ''' The sample Fisher-Pearson coefficient of skewness of the data values,
    ''' calculated by dividing the third moment about the mean by the
    ''' sample standard deviation cubed (165224)
    ''' </summary>
    Public ReadOnly Property Skewness As Double
        Get

            Dim sum3rdPower As Double = 0
            For Each adv As AnnotatedDataValue In _data
                sum3rdPower += System.Math.Pow(adv.Value - Mean, 3)
            Next

            ' Cubed deviations summed over n - 1 times SD cubed; for 2, 4, 6 the cubes are -8, 0,
            ' 8, so the result is 0 (symmetric data).
            Return sum3rdPower / ((_data.Count - 1) * System.Math.Pow(SD, 3))

        End Get
    End Property

    ''' <summary>
    ''' The sample excess kurtosis (165224)
    ''' </summary>
    Public ReadOnly Property Kurtosis As Double
        Get

            Dim sum4thPower As Double = 0
            For Each adv As AnnotatedDataValue In _data
                sum4thPower += System.Math.Pow(adv.Value - Mean, 4)
            Next

            ' Subtracting 3 gives excess kurtosis. For 2, 4, 6: fourth powers sum to 32, divided
            ' by 2 * 16 = 1, minus 3 gives -2.
            Return sum4thPower / ((_data.Count - 1) * System.Math.Pow(SD, 4)) - 3

        End Get
    End Property

    Public ReadOnly Property CoefficientOfVariablity As Double
        Get
            ' For 2, 4, 6 this is 2 / 4 = 0.5; a zero mean yields infinity or NaN.
            Return SD / Mean
        End Get
    End Property

    Public ReadOnly Property Min As Double
        Get

            If _data.Count < 1 Then
                Return Double.NaN
            End If

            ' Works on a plain copy of the values, so the collection itself is not touched.
            Return ListDataValues.Min

        End Get
    End Property

    Public ReadOnly Property Max As Double
        Get

            If _data.Count < 1 Then
                Return Double.NaN
            End If


            Return ListDataValues.Max

        End Get
    End Property

    Public ReadOnly Property Range As Double
        Get
            ' Both ends return NaN on an empty set, so Range is NaN there too.
            Return Max - Min
        End Get
    End Property


    Public ReadOnly Property MeanStandardError As Double
        Get
            ' For 2, 4, 6 this is 2 / sqrt(3), about 1.155.
            Return SD / System.Math.Sqrt(DataValues.Count)
        End Get
    End Property


    Public ReadOnly Property Median As Double
        Get
            If _data.Count = 0 Then Return Double.NaN

            Dim listValues As List(Of Double) = ListDataValues()
            ' Sorts the copy returned by ListDataValues, leaving the order of DataValues
            ' unchanged.
            listValues.Sort()
            Dim countValues As Integer = listValues.Count

            If countValues Mod 2 = 1 Then 'Ungerade Zahl
                Return listValues((countValues - 1) \ 2)
            Else 'gerade
                ' Even count takes the two middle items: 4, 1, 3, 2 sorts to 1, 2, 3, 4, indices 2
                ' and 1 give (3 + 2) / 2 = 2.5. An odd count such as 3, 1, 2 takes index 1, giving
                ' 2.
                Return (listValues(countValues \ 2) + listValues((countValues \ 2) - 1)) / 2
            End If

        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only sets holding zero or one value can be reset to a single value. Returns False when there
    ''' are several values or the lone value already equals the new one; otherwise it swaps in a new
    ''' one-item collection with an empty description. Example: {5} with 7 becomes {7}, {5} with 5
    ''' returns False.
    ''' </summary>
    Public Function TrySetValue(value As Double) As Boolean
        If _data.Count > 1 Then
            Return False
        End If
        If _data.Count > 0 AndAlso _data(0).Value = value Then
            Return False
        End If
        Me._data = New ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue)(New AnnotatedDataValue() {New AnnotatedDataValue(value, String.Empty)})
        ' The new collection gets its own handler, and the event is raised by hand because
        ' replacing the collection fires no CollectionChanged.
        AddHandler DataValues.CollectionChanged, AddressOf OnDataPropertyChanged
        OnPropertyChanged(NameOf(DataValues))
        Return True
    End Function

    Public Sub AddDataValue(value As Double, description As String)
        _data.Add(New AnnotatedDataValue(value, description))
    End Sub


    Public Sub AddDataValue(value As Double)
        _data.Add(New AnnotatedDataValue(value, String.Empty))
    End Sub

    ''' <summary>
    ''' Returns a new list each call, so callers may sort or change it freely.
    ''' </summary>
    Public Function ListDataValues() As List(Of Double)
        Dim tmpDP As New List(Of Double)

        For Each adv As AnnotatedDataValue In Me.DataValues
            tmpDP.Add(adv.Value)
        Next

        Return tmpDP
    End Function

#End Region

#Region "Property Change Notifiers"


    'INotifyPropertyChanged interface event
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Parameterless so it can stand in as the CollectionChanged handler through VB's relaxed
    ''' delegate conversion.
    ''' </summary>
    Private Sub OnDataPropertyChanged()
        OnPropertyChanged(PI_DATAVALUES)
    End Sub

#End Region

#Region "Equality Comparers"

    Public Overloads Function Equals(other As AnnotatedDataSet) As Boolean Implements IEquatable(Of AnnotatedDataSet).Equals

        Select Case True
            Case other Is Nothing
                Return False

            Case Me Is other
                Return True

            Case Else
                ' Name and Description match ignoring case under the current culture; values are
                ' then compared item by item in order.
                If String.Compare(Name, other.Name, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
                    String.Compare(Description, other.Description, StringComparison.CurrentCultureIgnoreCase) = 0 Then

                    'Equality Comparer for AnnotatedDataSet.DataValues is implemented in the class representing a data value
                    If SequenceUtils.AreEnumerablesEqual(Me.DataValues, other.DataValues) Then
                        Return True
                    Else
                        Return False
                    End If
                Else

                    Return False

                End If
        End Select

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        Select Case True
            ' Anything that is not an AnnotatedDataSet (or derived from it) is unequal; the rest
            ' goes to the typed overload.
            Case obj Is Nothing,
                 Not TypeOf obj Is AnnotatedDataSet
                Return False

            Case Else
                Return Equals(DirectCast(obj, AnnotatedDataSet))

        End Select

    End Function

    Public Overrides Function GetHashCode() As Integer
        Return iRing.Utilities.HashCodes.CreateHashCode()
    End Function

#End Region

#Region "IStreamable implementation"

    Private Const CURRENT_VERSION As Integer = 1

    Public Sub Read(inputStream As IO.Stream) Implements IStreamable.Read

        Dim br As System.IO.BinaryReader
        Dim _v As Integer


        br = New System.IO.BinaryReader(inputStream)
        ' Stream layout is version Int32, name, description, count Int32, then each value in its
        ' own format; CheckVersion tests the version read against CURRENT_VERSION.
        _v = br.ReadInt32()

        VersionHelpers.CheckVersion(CURRENT_VERSION, _v, Me.GetType.Name)

        'Read in coordinates into new collection
        _data = New ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue)
        ' A fresh collection replaces the old one, so the handler has to be attached again here.
        AddHandler DataValues.CollectionChanged, AddressOf OnDataPropertyChanged

        With br

            If _v >= 1 Then
                _name = .ReadString
                _description = .ReadString


                Dim i, iCount As Integer

                iCount = .ReadInt32

                If iCount > 0 Then

                    For i = 0 To iCount - 1

                        Dim adv As New AnnotatedDataValue(inputStream)

                        If adv IsNot Nothing Then
                            ' Each value read back is reset, so it starts from a clean state
                            ' rather than reporting itself dirty.
                            adv.Reset()
                            _data.Add(adv)
                        End If

                    Next

                Else
                    ' add no entries
                End If
            End If
        End With

    End Sub

    Public Sub Write(outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write

        Dim _writer As System.IO.BinaryWriter
        _writer = New System.IO.BinaryWriter(outputStream)

        _writer.Write(CURRENT_VERSION)

        With _writer
            .Write(_name)
            .Write(_description)

            ' A missing or empty collection is written as count 0, which Read handles by adding no
            ' entries.
            If _data Is Nothing OrElse _data.Count = 0 Then
                .Write(0)
            Else

                .Write(_data.Count)

                For Each _pv As AnnotatedDataValue In _data
                    ' Each value writes itself straight to the underlying stream, right after the
                    ' count written through the BinaryWriter, in the order Read expects.
                    _pv.Write(outputStream, saveAsReleaseVersion)
                Next

            End If
        End With

    End Sub

#End Region

#Region "IDirty Implementation"

    Private _dirtyRefObject As AnnotatedDataSet

    Public Function IsDirty() As Boolean Implements IDirty.IsDirty
        ' Before Reset is ever called the snapshot is Nothing, Equals(Nothing) is False, and the
        ' set reports dirty.
        Return Not Me.Equals(_dirtyRefObject)
    End Function

    Public Sub Reset() Implements IDirty.Reset
        ' The snapshot is a full clone, so later edits to this instance do not change it.
        _dirtyRefObject = Me.Clone
    End Sub

    Public Sub Revert() Implements IDirty.Revert

        'create a temporary memory stream
        Dim s As System.IO.MemoryStream
        s = New System.IO.MemoryStream

        ' Round-trips the snapshot through a memory stream; Read then replaces this instance's
        ' name, description and values, and the snapshot stays so IsDirty is False afterwards.
        _dirtyRefObject.Write(s, 1000)

        s.Seek(0, System.IO.SeekOrigin.Begin)

        Read(s)

    End Sub

#End Region

#Region "ICloneable Implementation"

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

    Public Function Clone() As AnnotatedDataSet

        Dim s As System.IO.MemoryStream
        s = New System.IO.MemoryStream

        ' Clone is a serialize and deserialize round trip, so it carries whatever Write and Read
        ' carry and nothing else.
        Write(s, 1000)
        s.Seek(0, System.IO.SeekOrigin.Begin)

        Dim dataSet As New AnnotatedDataSet(s)
        Return dataSet

    End Function

#End Region

#Region "Data Save Object"

    Public Function GetDataSaveObject() As DataSaveClass

        Dim tmp As DataSaveClass
        ' Each value becomes its own save object, and Name and Description are copied across.
        tmp = New DataSaveClass(Me.DataValues)
        With tmp
            .Name = _name
            .Description = _description
        End With

        Return tmp

    End Function

    Public Shared Function LoadFromSaveObject(transferObject As DataSaveClass) As AnnotatedDataSet

        ' A missing save object gives Nothing rather than an empty set.
        If transferObject Is Nothing Then
            Return Nothing
        End If

        Dim dataSet As AnnotatedDataSet
        dataSet = New AnnotatedDataSet

        With dataSet
            .Name = transferObject.Name
            .Description = transferObject.Description
        End With

        If transferObject.AnnotatedDataValues IsNot Nothing Then
            For Each advt As AnnotatedDataValue.DataSaveClass In transferObject.AnnotatedDataValues
                ' Adding to _data fires the DataValues notification for each value restored.
                dataSet._data.Add(AnnotatedDataValue.LoadFromSaveObject(advt))
            Next
        End If

        Return dataSet

    End Function

    <System.ComponentModel.LicenseProvider(GetType(j.gg))>
    Public Class DataSaveClass

        ''' <summary>
        ''' Validates the license the same way as the outer class before the save type is first
        ''' used.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub

        Public Sub New(dataValues As ObservableCollectionWithElementPropertyChanged(Of AnnotatedDataValue))

            AnnotatedDataValues = New List(Of AnnotatedDataValue.DataSaveClass)

            For Each adv As AnnotatedDataValue In dataValues
                AnnotatedDataValues.Add(adv.GetDataSaveObject)
            Next

        End Sub

        Public Property Name As String

        Public Property Description As String

        Public Property AnnotatedDataValues As List(Of AnnotatedDataValue.DataSaveClass)
    End Class

#End Region

End Class
End Namespace
