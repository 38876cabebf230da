' Holds the settings used when loading charges into a ring: an explosive, several lengths and
' distances, and the decked and staggered flags. Each property setter raises PropertyChanged only
' when the stored value differs. The same state can be written to and read back from a versioned
' binary stream, and Clone copies an instance by round-tripping it through a memory stream.
' DataSaveClass is a separate plain property bag that the class converts to and from.
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports System.ComponentModel

Namespace RingGeneration
<LicenseProvider(GetType(j.gg))>Partial Public Class LoadingParameters
    Implements ICloneable
    Implements INotifyPropertyChanged

#Region "Member definitions"
    ''' <summary>
    ''' Each identifier equals the name passed to PropertyChanged by the matching setter, so
    ''' handlers can compare e.PropertyName against these constants.
    ''' </summary>
    Public Const EXPLOSIVE_PROPERTY_IDENTIFIER As String = "Explosive"
    Public Const CHARGE_RADIUS_PROPERTY_IDENTIFIER As String = "ChargeRadius"
    Public Const PLUG_DISTANCE_PROPERTY_IDENTIFIER As String = "PlugDistance"
    Public Const MIN_CHARGE_LENGTH_PROPERTY_IDENTIFIER As String = "MinChargeLength"
    Public Const LOADING_DELTA_PROPERTY_IDENTIFIER As String = "LoadingDelta"
    Public Const MIN_COLLAR_LENGTH_PROPERTY_IDENTIFIER As String = "MinCollarLength"
    Public Const MINIMUM_INERT_DECK_LENGTH_PROPERTY_IDENTIFIER As String = "MinimumInertDeckLength"
    Public Const MAXIMUM_CHARGE_LENGTH_PROPERTY_IDENTIFIER As String = "MaximumChargeLength"
    Public Const DECKED_PROPERTY_IDENTIFIER As String = "Decked"
    Public Const STAGGERED_PROPERTY_IDENTIFIER As String = "Staggered"

    Private _explosive As Common.Core.Explosive
    Private _chargeRadius As Double
    Private _plugDistance As Double
    Private _minChargeLength As Double
    Private _loadingDelta As Double
    Private _minCollarLength As Double
    Private _minimumInertDeckLength As Double
    Private _maximumChargeLength As Double
    Private _decked As Boolean
    Private _staggered As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Written as the first Int32 of every stream and compared against the stored version when
    ''' reading; format 3 adds a presence flag before the explosive.
    ''' </summary>
    Private fileversion As Integer = 3
#End Region

    ''' <summary>
    ''' Runs once, before the type is first used; LicenseManager.Validate throws if no valid license
    ''' is granted, so no instance can be created without it.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(LoadingParameters))
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are filled directly from the stream, so building an instance this way raises no
    ''' PropertyChanged events.
    ''' </summary>
    Public Sub New(ByVal inputStream As Stream)
        readFromStream(inputStream)
    End Sub

#Region "Properties"
    Public Property Explosive As Common.Core.Explosive
        Get
            Return _explosive
        End Get
        Set(ByVal value As Common.Core.Explosive)
            ' When no explosive is stored yet, any value is assigned and the event is raised, even
            ' when the new value is Nothing.
            If _explosive IsNot Nothing AndAlso _explosive.Equals(value) Then Return
            _explosive = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Explosive)))
        End Set
    End Property

    Public Property ChargeRadius As Double
        Get
            Return _chargeRadius
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            ' Plain inequality decides whether to notify: setting the same number again raises
            ' nothing, while NaN never equals itself, so assigning NaN raises the event every
            ' time.
            dataChanged = _chargeRadius <> value
            If Not dataChanged Then Return
            _chargeRadius = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ChargeRadius)))
        End Set
    End Property

    Public Property PlugDistance As Double
        Get
            Return _plugDistance
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _plugDistance <> value
            If Not dataChanged Then Return
            _plugDistance = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PlugDistance)))
        End Set
    End Property

    Public Property MinChargeLength As Double
        Get
            Return _minChargeLength
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _minChargeLength <> value
            If Not dataChanged Then Return
            _minChargeLength = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MinChargeLength)))
        End Set
    End Property

    Public Property LoadingDelta As Double
        Get
            Return _loadingDelta
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _loadingDelta <> value
            If Not dataChanged Then Return
            _loadingDelta = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LoadingDelta)))
        End Set
    End Property

    Public Property MinCollarLength As Double
        Get
            Return _minCollarLength
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _minCollarLength <> value
            If Not dataChanged Then Return
            _minCollarLength = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MinCollarLength)))
        End Set
    End Property

    Public Property MinimumInertDeckLength As Double
        Get
            Return _minimumInertDeckLength
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _minimumInertDeckLength <> value
            If Not dataChanged Then Return
            _minimumInertDeckLength = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MinimumInertDeckLength)))
        End Set
    End Property

    Public Property MaximumChargeLength As Double
        Get
            Return _maximumChargeLength
        End Get
        Set(ByVal value As Double)
            Dim dataChanged As Boolean
            dataChanged = _maximumChargeLength <> value
            If Not dataChanged Then Return
            _maximumChargeLength = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MaximumChargeLength)))
        End Set
    End Property

    Public Property Decked As Boolean
        Get
            Return _decked
        End Get
        Set(ByVal value As Boolean)
            Dim dataChanged As Boolean
            dataChanged = _decked <> value
            If Not dataChanged Then Return
            _decked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Decked)))
        End Set
    End Property

    Public Property Staggered As Boolean
        Get
            Return _staggered
        End Get
        Set(ByVal value As Boolean)
            Dim dataChanged As Boolean
            dataChanged = _staggered <> value
            If Not dataChanged Then Return
            _staggered = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Staggered)))
        End Set
    End Property

#End Region

#Region "Reading from stream"
    Private Sub readFromStream(ByVal inputStream As Stream)
        Dim tmpReader As New BinaryReader(inputStream)
        Dim storedFileversion As Integer = tmpReader.ReadInt32()

        ' Runs before any field is read, so its outcome governs the reads below.
        VersionHelpers.CheckVersion(fileversion, storedFileversion, Me.GetType().Name)

        ' Versions 1 and 2 always contain an explosive with no flag before it. Version 3 stores a
        ' Boolean first and the explosive only when that flag is True; otherwise _explosive keeps
        ' its current value.
        If storedFileversion < 3 OrElse tmpReader.ReadBoolean() Then
            _explosive = New Common.Core.Explosive(inputStream)
        End If

        ' The read order must match the write order in writeToStream exactly; swapping two reads
        ' would silently put each value into the other's field.
        _chargeRadius = tmpReader.ReadDouble()
        _plugDistance = tmpReader.ReadDouble()
        _minChargeLength = tmpReader.ReadDouble()
        _loadingDelta = tmpReader.ReadDouble()
        _minCollarLength = tmpReader.ReadDouble()

        ' Version 1 streams hold two extra doubles here, which are read only to advance past them.
        ' For example, a version 1 stream carries the version, the explosive, five doubles, two
        ' skipped doubles, two kept doubles, one skipped double and two Booleans.
        If storedFileversion = 1 Then
            tmpReader.ReadDouble()
        End If

        If storedFileversion = 1 Then
            tmpReader.ReadDouble()

            ' This value has been moved to the InertSection datastructure.
        End If

        _minimumInertDeckLength = tmpReader.ReadDouble()
        _maximumChargeLength = tmpReader.ReadDouble()

        If storedFileversion = 1 Then
            tmpReader.ReadDouble()
            ' This value has been moved to the Loadingpoint datastructure.
        End If

        ' The two flags come last in every version, so a stream truncated before them fails here
        ' with an end-of-stream exception.
        _decked = tmpReader.ReadBoolean()
        _staggered = tmpReader.ReadBoolean()
    End Sub
#End Region

    ''' <summary>
    ''' Always writes the current format-3 layout; saveAsReleaseVersion is passed on only to the
    ''' explosive's own writer.
    ''' </summary>
    Public Sub writeToStream(ByVal outputStream As Stream, saveAsReleaseVersion As Version)
        Dim tmpWriter As BinaryWriter

        tmpWriter = New BinaryWriter(outputStream)

        tmpWriter.Write(fileversion)
        ' The explosive writes straight to outputStream rather than through tmpWriter, so the
        ' version bytes are pushed out first to keep the layout in order.
        tmpWriter.Flush()

        ' This Boolean is the presence flag that readFromStream checks for format 3 and later.
        tmpWriter.Write(_explosive IsNot Nothing)
        If _explosive IsNot Nothing Then
            _explosive.Write(outputStream, saveAsReleaseVersion)
        End If

        ' Doubles are written as 8 bytes each and Booleans as 1 byte, in the same order
        ' readFromStream consumes them.
        tmpWriter.Write(_chargeRadius)
        tmpWriter.Write(_plugDistance)
        tmpWriter.Write(_minChargeLength)
        tmpWriter.Write(_loadingDelta)
        tmpWriter.Write(_minCollarLength)
        tmpWriter.Write(_minimumInertDeckLength)
        tmpWriter.Write(_maximumChargeLength)
        tmpWriter.Write(_decked)
        tmpWriter.Write(_staggered)

        ' The writer is left undisposed because disposing a BinaryWriter would close outputStream,
        ' which the caller still uses.
        tmpWriter.Flush()
    End Sub

    ''' <summary>
    ''' Copies the object by serializing it and reading it back, so the copy gets its own Explosive
    ''' read from the bytes, and event subscribers are not carried over.
    ''' </summary>
    Public Shadows Function Clone() As LoadingParameters
        Dim tmpMemStream As New MemoryStream()
        ' The 1000 is converted to a Version for the explosive's writer; the LoadingParameters
        ' layout itself does not depend on it.
        writeToStream(tmpMemStream, CType(1000, Version))
        ' Rewinding is required because the writes leave the position at the end, where the first
        ' ReadInt32 would hit end of stream.
        tmpMemStream.Seek(0, SeekOrigin.Begin)

        Dim returnData As New LoadingParameters(tmpMemStream)

        Return returnData
    End Function

    ''' <summary>
    ''' Satisfies ICloneable by forwarding to the strongly typed Clone, which the Shadows modifier
    ''' keeps separate from this untyped version.
    ''' </summary>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Rebuilds an instance from the plain save object; the conversion itself lives in
    ''' DataSaveClass.
    ''' </summary>
    Public Shared Function LoadfromSaveObject(ByVal data As DataSaveClass) As LoadingParameters
        Return DataSaveClass.LoadToLoadingParametersObject(data)
    End Function

    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    <LicenseProvider(GetType(j.gg))> _
    Partial Public Class DataSaveClass
        ''' <summary>
        ''' Several names differ from the outer properties: MinimumChargeLength maps to
        ''' MinChargeLength, Plugdistance to PlugDistance and MinimumCollarLength to
        ''' MinCollarLength, and both converters below must keep these pairs aligned.
        ''' </summary>
        Public Property ChargeRadius As Double
        Public Property Decked As Boolean
        Public Property Explosive As Serialization.ExplosiveDP
        Public Property LoadingDelta As Double
        Public Property MaximumChargeLength As Double
        Public Property MinimumChargeLength As Double
        Public Property MinimumInertDeckLength As Double
        Public Property Plugdistance As Double
        Public Property Staggered As Boolean
        Public Property MinimumCollarLength As Double

        ''' <summary>
        ''' Same license check as the outer class, done separately because this nested type can be
        ''' used on its own.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal source As LoadingParameters)
            ChargeRadius = source.ChargeRadius
            Decked = source.Decked
            ' The explosive is stored as an ExplosiveDP package instead of the core object; the
            ' other members copy straight across.
            Explosive = Serialization.ExplosiveDP.GetDataPackage(source.Explosive)
            LoadingDelta = source.LoadingDelta
            MaximumChargeLength = source.MaximumChargeLength
            MinimumChargeLength = source.MinChargeLength
            MinimumInertDeckLength = source.MinimumInertDeckLength
            Plugdistance = source.PlugDistance
            Staggered = source.Staggered
            MinimumCollarLength = source.MinCollarLength
        End Sub

        ''' <summary>
        ''' Assigns through the public setters, so each change raises PropertyChanged, but no
        ''' handler can be attached yet on the new instance.
        ''' </summary>
        Public Shared Function LoadToLoadingParametersObject(ByVal data As DataSaveClass) As LoadingParameters
            Dim returnData As New LoadingParameters()
            returnData.ChargeRadius = data.ChargeRadius
            returnData.Decked = data.Decked
            ' A missing package leaves Explosive as Nothing instead of being passed to
            ' LoadFromDataPackage.
            returnData.Explosive = If(data.Explosive Is Nothing, Nothing, Serialization.ExplosiveDP.LoadFromDataPackage(data.Explosive))
            returnData.LoadingDelta = data.LoadingDelta
            returnData.MinCollarLength = data.MinimumCollarLength
            returnData.MaximumChargeLength = data.MaximumChargeLength
            returnData.MinChargeLength = data.MinimumChargeLength
            returnData.MinimumInertDeckLength = data.MinimumInertDeckLength
            returnData.PlugDistance = data.Plugdistance
            returnData.Staggered = data.Staggered
            Return returnData
        End Function

    End Class
End Class
End Namespace
