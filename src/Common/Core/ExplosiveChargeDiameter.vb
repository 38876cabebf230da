' Holds the measured and packaging figures for one explosive charge diameter, with the detonation
' velocity held in an annotated data set that can carry several values. Property setters change a
' field and raise PropertyChanged only when the value really changes, and the data set's own
' change events are forwarded as changes of this object. Dirty tracking compares the object with a
' snapshot taken by Reset, which is a Clone. Clone runs Write and then Read through a memory
' stream, so those two must keep exactly the same field order. A separate flat DataSaveClass
' carries the same values for the save-object path.
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary
Imports System.IO
Imports iRing.Utilities
Imports ZaltaLor.Common.DataStructures

Namespace Common.Core
Partial Public Class ExplosiveChargeDiameter
    Implements Interfaces.IDirty
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements IEquatable(Of ExplosiveChargeDiameter)
    Implements Interfaces.IStreamable
    Implements ICloneable
    Implements Interfaces.IUnique
    Implements Interfaces.IModifyUnique

    ''' <summary>
    ''' Set to a new value by each constructor. It is then overwritten by Read for stream version 3
    ''' or later and by LoadFromSaveObject, so clones and reloaded objects keep the identity of
    ''' their source.
    ''' </summary>
    Private _GUID As String
    Private _explosiveChargeDiameterID As Integer
    Public Const PI_EXPLOSIVECHARGEDIAMETERID As String = "ExplosiveChargeDiameterID"
    Private _chargeDiameter As Double
    Public Const PI_CHARGEDIAMETER As String = "ChargeDiameter"
    Private _detonationVelocity As Double
    Public Const PI_DETONATIONVELOCITY As String = "DetonationVelocity"
    ''' <summary>
    ''' The single source of the DetonationVelocity property. The getter and setter below delegate
    ''' to it rather than to a plain field.
    ''' </summary>
    Private _velocitiesDataset As AnnotatedDataSet
    Public Const PI_DETONATIONVELOCITY_DATASET As String = "DetonationVelocityDataSet"
    Private _reactionExtent As Double
    Public Const PI_REACTIONEXTENT As String = "ReactionExtent"
    Private _detonationPressure As Double
    Public Const PI_DETONATIONPRESSURE As String = "DetonationPressure"
    Private _packageCaseWeight As Double
    Public Const PI_PACKAGECASEWEIGHT As String = "PackageCaseWeight"
    Private _packageUnitsPerCase As Double
    Public Const PI_PACKAGEUNITSPERCASE As String = "PackageUnitsPerCase"
    Private _packageUnitLength As Double
    Public Const PI_PACKAGEUNITLENGTH As String = "PackageUnitLength"
    Private _packageUnitWeight As Double
    Public Const PI_PACKAGEUNITWEIGHT As String = "PackageUnitWeight"
    Private _packageType As String
    Public Const PI_PACKAGETYPE As String = "PackageType"
    Private _bulkContainerWeight As Double
    Public Const PI_BULKCONTAINERWEIGHT As String = "BulkContainerWeight"
    Private _dataSource As String
    Public Const PI_DATASOURCE As String = "DataSource"

    Private _original As ExplosiveChargeDiameter
    ''' <summary>
    ''' Layout version written first by Write. Read adds fields step by step for each lower version
    ''' it meets, so a new field needs a new version number and a matching block in Read.
    ''' </summary>
    Private Const CLASS_VERSION As Integer = 4

    Public Property ExplosiveChargeDiameterID As Integer
        Get
            Return _explosiveChargeDiameterID
        End Get
        Set(value As Integer)
            ' Skipping equal values keeps PropertyChanged from firing on no-op assignments, and
            ' the other numeric setters follow the same pattern.
            If _explosiveChargeDiameterID = value Then Return
            _explosiveChargeDiameterID = value
            OnPropertyChanged(PI_EXPLOSIVECHARGEDIAMETERID)
        End Set
    End Property

    Public Property ChargeDiameter As Double
        Get
            Return _chargeDiameter
        End Get
        Set(value As Double)
            ' A Double field holding NaN never compares equal, so assigning NaN again raises the
            ' event every time.
            If _chargeDiameter = value Then Return
            _chargeDiameter = value
            OnPropertyChanged(PI_CHARGEDIAMETER)
        End Set
    End Property

    Public Property DetonationVelocity As Double
        Get
            ' With no data set the velocity reads as NaN, not zero.
            Return If(_velocitiesDataset IsNot Nothing, _velocitiesDataset.RepresentativeValue, Double.NaN)
        End Get
        Set(value As Double)
            ' Without a data set there is nothing to hold the value, so the assignment is silently
            ' dropped.
            If _velocitiesDataset Is Nothing Then Return
            ' The event is raised only when the data set accepts the value and reports success.
            If _velocitiesDataset.TrySetValue(value)
                OnPropertyChanged(PI_DETONATIONVELOCITY)
            End If
        End Set
    End Property


    Public Property DetonationVelocityDataSet As AnnotatedDataSet
        Get
            Return _velocitiesDataset
        End Get
        Set(value As AnnotatedDataSet)
            ' Reference identity, not value equality, decides whether this is a change. Assigning
            ' an equal but distinct data set therefore still swaps the handlers and raises both
            ' events.
            Dim Equal As Boolean = (_velocitiesDataset Is value)
            If Not Equal
                If _velocitiesDataset IsNot Nothing
                    ' Unhooking the old set stops its later changes from being reported as changes
                    ' of this object.
                    RemoveHandler _velocitiesDataset.PropertyChanged, AddressOf HandleDetonationVelocityPropertyChanged
                End If
                _velocitiesDataset = value
                If _velocitiesDataset IsNot Nothing
                    AddHandler _velocitiesDataset.PropertyChanged, AddressOf HandleDetonationVelocityPropertyChanged
                End If
                OnPropertyChanged(PI_DETONATIONVELOCITY_DATASET)
                ' The derived velocity reads from the new set, so it is announced as changed too.
                OnPropertyChanged(PI_DETONATIONVELOCITY)
            End If
        End Set
    End Property


    Private Sub HandleDetonationVelocityPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Any change inside the data set is reported under the data set's property name only.
        OnPropertyChanged(PI_DETONATIONVELOCITY_DATASET)
    End Sub


    Public Property ReactionExtent As Double
        Get
            Return _reactionExtent
        End Get
        Set(value As Double)
            If _reactionExtent = value Then Return
            _reactionExtent = value
            OnPropertyChanged(PI_REACTIONEXTENT)
        End Set
    End Property

    Public Property DetonationPressure As Double
        Get
            Return _detonationPressure
        End Get
        Set(value As Double)
            If _detonationPressure = value Then Return
            _detonationPressure = value
            OnPropertyChanged(PI_DETONATIONPRESSURE)
        End Set
    End Property

    Public Property PackageCaseWeight As Double
        Get
            Return _packageCaseWeight
        End Get
        Set(value As Double)
            If _packageCaseWeight = value Then Return
            _packageCaseWeight = value
            OnPropertyChanged(PI_PACKAGECASEWEIGHT)
        End Set
    End Property

    Public Property PackageUnitsPerCase As Double
        Get
            Return _packageUnitsPerCase
        End Get
        Set(value As Double)
            If _packageUnitsPerCase = value Then Return
            _packageUnitsPerCase = value
            OnPropertyChanged(PI_PACKAGEUNITSPERCASE)
        End Set
    End Property

    Public Property PackageUnitLength As Double
        Get
            Return _packageUnitLength
        End Get
        Set(value As Double)
            If _packageUnitLength = value Then Return
            _packageUnitLength = value
            OnPropertyChanged(PI_PACKAGEUNITLENGTH)
        End Set
    End Property

    Public Property PackageUnitWeight As Double
        Get
            Return _packageUnitWeight
        End Get
        Set(value As Double)
            If _packageUnitWeight = value Then Return
            _packageUnitWeight = value
            OnPropertyChanged(PI_PACKAGEUNITWEIGHT)
        End Set
    End Property

    Public Property PackageType As String
        Get
            Return _packageType
        End Get
        Set(value As String)
            ' String.Compare treats two Nothing values as equal, so assigning Nothing over Nothing
            ' raises no event.
            If String.Compare(_packageType, value) = 0 Then Return
            _packageType = value
            OnPropertyChanged(PI_PACKAGETYPE)
        End Set
    End Property

    Public Property BulkContainerWeight As Double
        Get
            Return _bulkContainerWeight
        End Get
        Set(value As Double)
            If _bulkContainerWeight = value Then Return
            _bulkContainerWeight = value
            OnPropertyChanged(PI_BULKCONTAINERWEIGHT)
        End Set
    End Property

    Public Property DataSource As String
        Get
            Return _dataSource
        End Get
        Set(value As String)
            If String.Compare(_dataSource, value) = 0 Then Return
            _dataSource = value
            OnPropertyChanged(PI_DATASOURCE)
        End Set
    End Property

    Public ReadOnly Property UniqueID As Integer Implements Interfaces.IUnique.UniqueID
        Get
            ' Same number as ExplosiveChargeDiameterID, so the two cannot differ.
            Return ExplosiveChargeDiameterID
        End Get
    End Property

    Public Sub SetUniqueID(value As Integer) Implements Interfaces.IModifyUnique.SetUniqueID
        ' Goes through the property setter, so a change raises PropertyChanged for the ID.
        ExplosiveChargeDiameterID = value
    End Sub

    Public ReadOnly Property GUID As String Implements Interfaces.IUnique.GUID
        Get
            Return _GUID
        End Get
    End Property

    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        ' Until Reset has been called, _original is Nothing and Equals returns False, so a fresh
        ' object reports itself dirty.
        Return Not Equals(_original)
    End Function

    Public Sub Reset() Implements Interfaces.IDirty.Reset
        ' The snapshot is a full stream copy, so later edits to this object do not reach it.
        _original = Clone()
    End Sub

    Public Sub Revert() Implements Interfaces.IDirty.Revert
        ' Restores the property values of the snapshot taken by the last Reset.
        Reflection.CopyProperties(_original, Me)
    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Overloads Function Equals(other As ExplosiveChargeDiameter) As Boolean Implements IEquatable(Of ExplosiveChargeDiameter).Equals
        ' Each field except GUID takes part, so two objects with different identities but the same
        ' values are equal.
        If other Is Nothing Then Return False
        ' Same instance is trivially equal; skips the field-by-field comparison.
        If Object.ReferenceEquals(Me, other) Then Return True
        Dim result As Boolean

        ' DetonationVelocity uses Double.Equals, not =, because Double.Equals treats NaN as equal
        ' to NaN. Two objects with no data set both read NaN and still compare equal. With = they
        ' would not.
        result = (ExplosiveChargeDiameterID = other.ExplosiveChargeDiameterID) AndAlso (ChargeDiameter = other.ChargeDiameter) AndAlso (DetonationVelocity.Equals(other.DetonationVelocity)) AndAlso (ReactionExtent = other.ReactionExtent) AndAlso (DetonationPressure = other.DetonationPressure) AndAlso (PackageCaseWeight = other.PackageCaseWeight) AndAlso
            ((PackageUnitsPerCase = other.PackageUnitsPerCase) AndAlso (PackageUnitLength = other.PackageUnitLength) AndAlso (PackageUnitWeight = other.PackageUnitWeight)) AndAlso
            (String.Compare(PackageType, other.PackageType) = 0) AndAlso (BulkContainerWeight = other.BulkContainerWeight) AndAlso
            (String.Compare(DataSource, other.DataSource) = 0)
        If Not result Then Return False
        Return True
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' A null or any other type is never equal. Otherwise it falls through to the typed
        ' overload.
        If TypeOf obj IsNot ExplosiveChargeDiameter Then Return False
        Return Equals(DirectCast(obj, ExplosiveChargeDiameter))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode()
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As ExplosiveChargeDiameter
        Dim s As New MemoryStream

        ' Write followed by Read is the copy mechanism, so every field that Write emits is
        ' duplicated, GUID included.
        Write(s, 1000)
        ' Rewinds so the constructor reads from the first byte written.
        s.Seek(0, SeekOrigin.Begin)
        Return New ExplosiveChargeDiameter(s, True)
    End Function

    Public Sub New()
        ' Each new object gets its own GUID string; a later Read may replace it.
        _GUID = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the ExplosiveChargeDiameter from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        ' Calling Me.New first gives a GUID that Read then replaces when the stream carries one.
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(inputStream As Stream) Implements Interfaces.IStreamable.Read
        Dim r As New BinaryReader(inputStream)
        ' The version number is always the first Int32 in the record.
        Dim fileVersion As Integer = r.ReadInt32

        VersionHelpers.CheckVersion(CLASS_VERSION, fileVersion, Me.GetType.Name)
        With r
            If fileVersion >= 1 Then
                Dim legacyExplosive As Explosive
                ' The flag says whether a nested Explosive record follows. Constructing it reads
                ' those bytes so the fields after it line up. Write always writes False here.
                If r.ReadBoolean Then legacyExplosive = New Explosive(inputStream)

                _explosiveChargeDiameterID = .ReadInt32
                _chargeDiameter = .ReadDouble
                ' Older layouts store one velocity. It becomes a one-value data set, set through
                ' the property so the change handler is attached.
                DetonationVelocityDataSet = New AnnotatedDataSet(New List(Of Double) From {.ReadDouble})
                _reactionExtent = .ReadDouble
                _detonationPressure = .ReadDouble
                _packageCaseWeight = .ReadDouble
                _packageUnitsPerCase = .ReadDouble
                _packageUnitLength = .ReadDouble
                _packageUnitWeight = .ReadDouble
                _packageType = .ReadString
                _bulkContainerWeight = .ReadDouble
                _dataSource = .ReadString
            End If

            If fileVersion >= 2 Then
                Dim temp As Double
                ' A Double present from version 2 is read and discarded only to advance the
                ' stream. Write puts zero in this slot.
                temp = .ReadDouble
            End If
            If fileVersion >= 3 Then
                ' From version 3 the stored GUID replaces the one made by the constructor.
                _GUID = .ReadString
            End If
            If fileVersion >= 4 Then
                ' Present only from version 4: a flag, then the data set itself. When the flag is
                ' set, this data set replaces the one built from the single velocity above.
                ' When it is not set, the object has no data set.
                If r.ReadBoolean Then DetonationVelocityDataSet = New AnnotatedDataSet(inputStream) Else DetonationVelocityDataSet = Nothing
            End If
        End With
    End Sub

    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements Interfaces.IStreamable.Write
        Dim w As BinaryWriter

        w = New BinaryWriter(outputStream)
        ' Always writes the current layout, whatever version the object was read from. The order
        ' below must match Read step for step.
        w.Write(CLASS_VERSION)
        With w
            .Write(False)
            .Write(ExplosiveChargeDiameterID)
            .Write(ChargeDiameter)
            ' This slot is the single velocity that Read turns into a one-value data set. For
            ' version 4 streams that data set is replaced by the one written at the end.
            .Write(_detonationVelocity)
            .Write(ReactionExtent)
            .Write(DetonationPressure)
            .Write(PackageCaseWeight)
            .Write(PackageUnitsPerCase)
            .Write(PackageUnitLength)
            .Write(PackageUnitWeight)
            .Write(PackageType)
            .Write(BulkContainerWeight)
            .Write(DataSource)
            ' Fills the version 2 slot that Read skips.
            .Write(CDbl(0))
            .Write(GUID)

            ' The presence flag lets Read tell an absent data set from a present one, and Read
            ' sets the property to Nothing when the flag is False.
            .Write(DetonationVelocityDataSet IsNot Nothing)
            If DetonationVelocityDataSet IsNot Nothing Then
                DetonationVelocityDataSet.Write(outputStream, saveAsReleaseVersion)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds the flat transfer copy. The velocity travels only inside the converted data set, not
    ''' as a separate number.
    ''' </summary>
    Public Function GetDataSaveObject() As DataSaveClass
        Dim _
            transfer As New DataSaveClass(DetonationVelocityDataSet)

        With transfer
            .ExplosiveChargeDiameterID = ExplosiveChargeDiameterID
            .ChargeDiameter = ChargeDiameter
            .ReactionExtent = ReactionExtent
            .DetonationPressure = DetonationPressure
            .PackageCaseWeight = PackageCaseWeight
            .PackageUnitsPerCase = PackageUnitsPerCase
            .PackageUnitLength = PackageUnitLength
            .PackageUnitWeight = PackageUnitWeight
            .PackageType = PackageType
            .BulkContainerWeight = BulkContainerWeight
            .DataSource = DataSource
            .GUID = GUID
        End With
        GetDataSaveObject = transfer
    End Function

    Public Shared Function LoadFromSaveObject(transferObject As DataSaveClass) As ExplosiveChargeDiameter
        Dim _
            retVal As ExplosiveChargeDiameter
        Dim _
            result As ExplosiveChargeDiameter

        If transferObject IsNot Nothing
            ' The data set is rebuilt from its own transfer form before the object is populated.
            Dim v As AnnotatedDataSet = AnnotatedDataSet.LoadFromSaveObject(transferObject.DetonationVelocityDataSetTransfer)


            ' A new object gets a fresh GUID here, which is replaced below by the saved one.
            result = New ExplosiveChargeDiameter

            With result
                .ExplosiveChargeDiameterID = transferObject.ExplosiveChargeDiameterID
                .ChargeDiameter = transferObject.ChargeDiameter
                .ReactionExtent = transferObject.ReactionExtent
                .DetonationPressure = transferObject.DetonationPressure
                .PackageCaseWeight = transferObject.PackageCaseWeight
                .PackageUnitsPerCase = transferObject.PackageUnitsPerCase
                .PackageUnitLength = transferObject.PackageUnitLength
                .PackageUnitWeight = transferObject.PackageUnitWeight

                .PackageType = transferObject.PackageType
                .BulkContainerWeight = transferObject.BulkContainerWeight
                .DataSource = transferObject.DataSource
                ' GUID is read-only, so the private field is set directly to keep the saved
                ' identity.
                ._GUID = transferObject.GUID
                ' Assigned through the property so the change handler is attached to the loaded
                ' data set.
                .DetonationVelocityDataSet = v
            End With

            retVal = result
        Else
            ' A missing transfer object gives Nothing rather than an empty instance.
            retVal = Nothing
        End If

        LoadFromSaveObject = retVal
    End Function

    Partial Public Class DataSaveClass

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Holds the save form of the velocity data set; Nothing stays Nothing.
        ''' </summary>
        Public Sub New(detonationVelocityDataSet As AnnotatedDataSet)
            ' A missing data set leaves the transfer property at Nothing, and LoadFromSaveObject
            ' hands that to AnnotatedDataSet.LoadFromSaveObject.
            If detonationVelocityDataSet IsNot Nothing Then DetonationVelocityDataSetTransfer = detonationVelocityDataSet.GetDataSaveObject()
        End Sub

        Public Property ExplosiveChargeDiameterID As Integer
        Public Property ChargeDiameter As Double
        Public Property ReactionExtent As Double
        Public Property DetonationPressure As Double
        Public Property PackageCaseWeight As Double
        Public Property PackageUnitsPerCase As Double
        Public Property PackageUnitLength As Double
        Public Property PackageUnitWeight As Double
        Public Property PackageType As String
        Public Property BulkContainerWeight As Double
        Public Property DataSource As String
        Public Property GUID As String
        ''' <summary>
        ''' Replaces the plain velocity value of the stream layout; it is the data set's own
        ''' transfer form.
        ''' </summary>
        Public Property DetonationVelocityDataSetTransfer As AnnotatedDataSet.DataSaveClass

    End Class

End Class
End Namespace
