' Holds one primer record: its text fields, numbers and colour, with each setter raising
' PropertyChanged only when the stored value actually changes. Write and Read turn the record into
' and out of a versioned binary layout, and Clone makes a copy by writing to a MemoryStream and
' reading it back. Dirty tracking depends on that copy: Reset stores a cloned snapshot, IsDirty
' compares the live object to it with the value-based Equals, and Revert copies the snapshot's
' properties back. Equality, hashing and ordering follow different rules, so a maintainer changing
' one should check the others.
Option Explicit On
Option Infer Off
Option Strict On

Imports iRing.Aegis.Base.CSV
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports System.ComponentModel
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Extensions
Imports ZaltaLor.Common.Interfaces

Namespace Common.Core

<LicenseProvider(GetType(ComponentLicenseProvider))>
Partial Public Class Primer
    Implements INotifyPropertyChanged
    Implements IDirty
    Implements ICloneable
    Implements IEquatable(Of Primer)
    Implements IStreamable
    Implements ICoreEntity
    Implements IUnique
    Implements IModifyUnique
    Implements IDentifiable
    Implements IComparable

#Region "Ctors"

    ''' <summary>
    ''' The shared constructor runs once, before the type is first used. If LicenseManager.Validate
    ''' throws, the caller sees a TypeInitializationException, and every later use of Primer in that
    ''' AppDomain fails too.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(Primer))
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set to a new Guid string by the parameterless constructor, then overwritten by Read for
    ''' streams of version 2 or later. Nothing else assigns it, so GUID exposes it read-only.
    ''' </summary>
    Private mGUID As String

#Region "PrimerID"

    Private mPrimerID As Integer
    Public Const PI_PRIMERID As String = "PrimerID"
    Public Property PrimerID() As Integer
        Get
            Return mPrimerID
        End Get
        Set(ByVal value As Integer)
            ' Every setter in this class follows the same pattern: return early when the value is
            ' unchanged, so listeners are told only about real changes.
            If mPrimerID = value Then Return
            mPrimerID = value
            OnPropertyChanged(PI_PRIMERID)
        End Set
    End Property

#End Region

#Region "Name"

    Private mName As String
    Public Const PI_NAME As String = "Name"
    ''' <summary>
    ''' The value is stored in mName, but the change is announced under PI_NAME ("Name"), not "ID".
    ''' Listeners must watch for "Name".
    ''' </summary>
    Public Property ID() As String Implements ZaltaLor.Common.Interfaces.IDentifiable.ID
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' String.Compare here is case-sensitive, so changing "abc" to "ABC" raises
            ' PropertyChanged even though Equals treats the two as equal. Nothing compared with
            ' Nothing counts as unchanged.
            If String.Compare(mName, value) = 0 Then Return
            mName = value
            OnPropertyChanged(PI_NAME)
        End Set
    End Property

#End Region

#Region "PrimerType"

    Private mPrimerType As String
    Public Const PI_PRIMERTYPE As String = "PrimerType"
    Public Property PrimerType() As String
        Get
            Return mPrimerType
        End Get
        Set(ByVal value As String)
            If String.Compare(mPrimerType, value) = 0 Then Return
            mPrimerType = value
            OnPropertyChanged(PI_PRIMERTYPE)
        End Set
    End Property

#End Region

#Region "Manufacturer Name"

    ''' <summary>
    ''' Can be filled by two different paths in Read: the Supplier block when the leading flag is
    ''' True, and the version-4 string, which is read later and overwrites it.
    ''' </summary>
    Private mManuafacturerName As String
    Public Const PI_MANUFACTURER_NAME As String = "ManufacturerName"
    Public Property ManufacturerName() As String
        Get
            Return mManuafacturerName
        End Get
        Set(ByVal value As String)
            If String.Compare(mManuafacturerName, value) = 0 Then Return
            mManuafacturerName = value
            OnPropertyChanged(PI_MANUFACTURER_NAME)
        End Set
    End Property

#End Region

#Region "Mining Method"

    Private mMiningMethod As String
    Public Const PI_MININGMETHOD As String = "MiningMethod"
    Public Property MiningMethod() As String
        Get
            Return mMiningMethod
        End Get
        Set(ByVal value As String)
            If String.Compare(mMiningMethod, value) = 0 Then Return
            mMiningMethod = value
            OnPropertyChanged(PI_MININGMETHOD)
        End Set
    End Property

#End Region

#Region "Datasource"

    Private mDatasource As String
    Public Const PI_DATASOURCE As String = "Datasource"
    Public Property Datasource() As String
        Get
            Return mDatasource
        End Get
        Set(ByVal value As String)
            If String.Compare(mDatasource, value) = 0 Then Return
            mDatasource = value
            OnPropertyChanged(PI_DATASOURCE)
        End Set
    End Property

#End Region

#Region "Comments"

    Private mComments As String
    Public Const PI_COMMENTS As String = "Comments"
    Public Property Comments() As String
        Get
            Return mComments
        End Get
        Set(ByVal value As String)
            If String.Compare(mComments, value) = 0 Then Return
            mComments = value
            OnPropertyChanged(PI_COMMENTS)
        End Set
    End Property

#End Region

#Region "DetonatorGroundVibration"

    Private mDiameter As Double
    Public Const PI_DIAMETER As String = "Diameter"
    Public Property Diameter() As Double
        Get
            Return mDiameter
        End Get
        Set(ByVal value As Double)
            ' Doubles are compared exactly here, unlike the tolerance used in Equals. NaN never
            ' equals itself, so assigning NaN raises PropertyChanged every time.
            If mDiameter = value Then Return
            mDiameter = value
            OnPropertyChanged(PI_DIAMETER)
        End Set
    End Property

#End Region

#Region "DetonatorSpeed"

    Private mLength As Double
    Public Const PI_LENGTH As String = "Length"
    Public Property Length() As Double
        Get
            Return mLength
        End Get
        Set(ByVal value As Double)
            If mLength = value Then Return
            mLength = value
            OnPropertyChanged(PI_LENGTH)
        End Set
    End Property

#End Region

#Region "PrimacordTunnels"

    Private mPrimacordTunnels As Integer
    Public Const PI_PRIMACORDTUNNELS As String = "PrimacordTunnels"
    Public Property PrimacordTunnels() As Integer
        Get
            Return mPrimacordTunnels
        End Get
        Set(ByVal value As Integer)
            If mPrimacordTunnels = value Then Return
            mPrimacordTunnels = value
            OnPropertyChanged(PI_PRIMACORDTUNNELS)
        End Set
    End Property

#End Region

#Region "Capwells"

    Private mCapwells As Integer
    Public Const PI_CAPWELLS As String = "Capwells"
    Public Property Capwells() As Integer
        Get
            Return mCapwells
        End Get
        Set(ByVal value As Integer)
            If mCapwells = value Then Return
            mCapwells = value
            OnPropertyChanged(PI_CAPWELLS)
        End Set
    End Property

#End Region

#Region "FumeClass"

    Private mFumeClass As String
    Public Const PI_FUMECLASS As String = "FumeClass"
    Public Property FumeClass() As String
        Get
            Return mFumeClass
        End Get
        Set(ByVal value As String)
            If (String.Compare(mFumeClass, value) = 0) Then Return
            mFumeClass = value
            OnPropertyChanged(PI_FUMECLASS)
        End Set
    End Property

#End Region

#Region "DetonatorSensitivity"

    Private mDetonatorSensitivity As Double
    Public Const PI_DETONATORSENSITIVITY As String = "DetonatorSensitivity"
    Public Property DetonatorSensitivity() As Double
        Get
            Return mDetonatorSensitivity
        End Get
        Set(ByVal value As Double)
            If mDetonatorSensitivity = value Then Return
            mDetonatorSensitivity = value
            OnPropertyChanged(PI_DETONATORSENSITIVITY)
        End Set
    End Property

#End Region

#Region "PrimacordSensitivity"

    Private mPrimacordSensitivity As Double
    Public Const PI_PRIMACORDSENSITIVITY As String = "PrimacordSensitivity"
    Public Property PrimacordSensitivity() As Double
        Get
            Return mPrimacordSensitivity
        End Get
        Set(ByVal Value As Double)
            If mPrimacordSensitivity = Value Then Return
            mPrimacordSensitivity = Value
            OnPropertyChanged(PI_PRIMACORDSENSITIVITY)
        End Set
    End Property

#End Region

#Region "Density"

    Private mDensity As Double
    Public Const PI_DENSITY As String = "Density"
    Public Property Density() As Double
        Get
            Return mDensity
        End Get
        Set(ByVal value As Double)
            If mDensity = value Then Return
            mDensity = value
            OnPropertyChanged(PI_DENSITY)
        End Set
    End Property

#End Region

#Region "Detonation Velocity"

    Private mDetonationVelocity As Double
    Public Const PI_DETONATIONVELOCITY As String = "DetonationVelocity"
    Public Property DetonationVelocity() As Double
        Get
            Return mDetonationVelocity
        End Get
        Set(value As Double)
            If mDetonationVelocity = value Then Return
            mDetonationVelocity = value
            OnPropertyChanged(PI_DETONATIONVELOCITY)
        End Set
    End Property

#End Region

#Region "DetonationPressure"

    Private mDetonationPressure As Double
    Public Const PI_DETONATIONPRESSURE As String = "DetonationPressure"
    Public Property DetonationPressure() As Double
        Get
            Return mDetonationPressure
        End Get
        Set(value As Double)
            If mDetonationPressure = value Then Return
            mDetonationPressure = value
            OnPropertyChanged(PI_DETONATIONPRESSURE)
        End Set
    End Property

#End Region

#Region "UnitWeight"

    Private mUnitWeight As Double
    Public Const PI_UNITWEIGHT As String = "UnitWeight"
    Public Property UnitWeight() As Double
        Get
            Return mUnitWeight
        End Get
        Set(value As Double)
            If mUnitWeight = value Then Return
            mUnitWeight = value
            OnPropertyChanged(PI_UNITWEIGHT)
        End Set
    End Property

#End Region

#Region "Color"
    Public Const COLOR_PROPERTY_IDENTIFIER As String = "Color"
    Private mColor As System.Drawing.Color
    Public Property Color() As System.Drawing.Color
        Get
            Return mColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The Color = operator also compares name and state, not just ARGB. Swapping Color.Red
            ' for Color.FromArgb(255, 255, 0, 0) therefore raises PropertyChanged, yet Equals,
            ' which uses ToArgb, still calls the two objects equal.
            If mColor = value Then Return
            mColor = value
            OnPropertyChanged(COLOR_PROPERTY_IDENTIFIER)
        End Set
    End Property
#End Region

#End Region

#Region "Methods"

#Region "IUnique Implementation"

    ''' <summary>
    ''' UniqueID simply mirrors PrimerID. SetUniqueID goes through the PrimerID setter, so it raises
    ''' PropertyChanged for "PrimerID".
    ''' </summary>
    Public ReadOnly Property UniqueID() As Integer Implements IUnique.UniqueID
        Get
            Return PrimerID
        End Get
    End Property

    Public Sub SetUniqueID(ByVal value As Integer) Implements IModifyUnique.SetUniqueID
        PrimerID = value
    End Sub

    Public ReadOnly Property GUID() As String Implements IUnique.GUID
        Get
            Return mGUID
        End Get
    End Property

#End Region

    Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
        Return Me.Clone()
    End Function
    ''' <summary>
    ''' Clone serialises into a MemoryStream and rewinds it to position 0, so the constructor reads
    ''' from the version integer onwards. Because the GUID is written and read back, the clone keeps
    ''' this object's GUID rather than the fresh one its constructor first assigns. The Name is
    ''' upper-cased on the way back in.
    ''' </summary>
    Public Function Clone() As Primer
        Dim ms As System.IO.MemoryStream
        ms = New System.IO.MemoryStream
        Write(ms, CType(1000, iRing.Aegis.Base.Version))
        ms.Seek(0, System.IO.SeekOrigin.Begin)
        Clone = New Primer(ms, True)
    End Function

#Region "IDirty Implementation"

    Private mStartObject As Primer
    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        ' Before any Reset, mStartObject is Nothing, Equals returns False, and so IsDirty is True.
        ' The snapshot holds "" where this object holds Nothing, and String.Compare orders Nothing
        ' before "". So a new object whose text fields are Nothing still reports dirty right after
        ' Reset. Changes to PrimerID or the GUID alone never make it dirty, because Equals ignores
        ' both.
        Return Not Me.Equals(mStartObject)
    End Function
    ''' <summary>
    ''' Takes a snapshot through Clone, so a text that is Nothing is held as "" in the snapshot.
    ''' </summary>
    Public Sub Reset() Implements Interfaces.IDirty.Reset
        mStartObject = Me.Clone
    End Sub
    Public Sub Revert() Implements Interfaces.IDirty.Revert
        ' Relies on an earlier Reset, since that is the only place mStartObject is assigned.
        Reflection.CopyProperties(mStartObject, Me)
    End Sub

#End Region

#Region "INotifyPropertyChanged Implementation"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

    ''' <summary>
    ''' Two primers are equal when their text fields match, ignoring case under the current culture,
    ''' and their doubles agree within 0.00001 via EffectivelyEquals. Their integers must match
    ''' exactly and their colours must have the same ARGB. PrimerID and GUID are not compared:
    ''' records "abc" with ID 3 and "ABC" with ID 7 are equal if everything else matches. The
    ''' Do…Loop While False body runs exactly once.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Primer) As Boolean Implements System.IEquatable(Of Primer).Equals
        If other Is Nothing Then Return False
        If CType(Me, Object) Is CType(other, Object) Then Return True

        Const METHOD_COMPARISON As StringComparison = StringComparison.CurrentCultureIgnoreCase
        Dim equal As Boolean
        Do
            equal = _
            String.Compare(ID, other.ID, METHOD_COMPARISON) = 0 AndAlso _
            String.Compare(PrimerType, other.PrimerType, METHOD_COMPARISON) = 0 AndAlso _
            String.Compare(MiningMethod, other.MiningMethod, METHOD_COMPARISON) = 0 AndAlso _
            String.Compare(Datasource, other.Datasource, METHOD_COMPARISON) = 0 AndAlso _
            String.Compare(Comments, other.Comments, METHOD_COMPARISON) = 0

            equal = equal AndAlso _
                String.Compare(FumeClass, other.FumeClass, METHOD_COMPARISON) = 0 AndAlso _
                String.Compare(ManufacturerName, other.ManufacturerName, METHOD_COMPARISON) = 0 AndAlso _
                Diameter.EffectivelyEquals(other.Diameter, 0.00001)

            equal = equal AndAlso _
                Length.EffectivelyEquals(other.Length, 0.00001) AndAlso _
                DetonatorSensitivity.EffectivelyEquals(other.DetonatorSensitivity, 0.00001) AndAlso _
                PrimacordSensitivity.EffectivelyEquals(other.PrimacordSensitivity, 0.00001) AndAlso _
                Density.EffectivelyEquals(other.Density, 0.00001) AndAlso _
                DetonationVelocity.EffectivelyEquals(other.DetonationVelocity, 0.00001) AndAlso _
                DetonationPressure.EffectivelyEquals(other.DetonationPressure, 0.00001)

            equal = equal AndAlso _
                UnitWeight.EffectivelyEquals(other.UnitWeight, 0.00001) AndAlso _
                Capwells = other.Capwells AndAlso _
                PrimacordTunnels = other.PrimacordTunnels AndAlso _
                Color.ToArgb = other.Color.ToArgb
        Loop While False

        If equal Then Return equal
        Return False

    End Function

    ''' <summary>
    ''' Any object that is not a Primer becomes Nothing through TryCast, and the typed overload then
    ''' returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Return Me.Equals(TryCast(obj, Primer))
    End Function

    ''' <summary>
    ''' The hash combines only the text fields, the two integers and the ARGB value. The doubles are
    ''' left out because tolerance-based equality could give equal objects different double hashes.
    ''' Since every input can be changed, the hash changes when the object does, so do not edit a
    ''' Primer while it is a key in a hashed collection.
    ''' </summary>
    Public Overloads Overrides Function GetHashCode() As Integer

        Dim result As Integer

        result = _
            StringUtils.IgnoreCaseHash(ID) Xor _
            StringUtils.IgnoreCaseHash(PrimerType) Xor _
            StringUtils.IgnoreCaseHash(MiningMethod) Xor _
            StringUtils.IgnoreCaseHash(Datasource) Xor _
            StringUtils.IgnoreCaseHash(Comments) Xor _
            PrimacordTunnels.GetHashCode Xor _
            Capwells.GetHashCode Xor _
            StringUtils.IgnoreCaseHash(FumeClass) Xor _
            StringUtils.IgnoreCaseHash(ManufacturerName) Xor _
            Color.ToArgb.GetHashCode

        Return result

    End Function

#End Region

#Region "IStreamable Implementation"

    Public Sub New()
        mGUID = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the Primer from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        ' Calls the parameterless constructor first, so a stream older than version 2, which
        ' carries no GUID, still leaves the object with a new one.
        Me.New()
        Read(inputStream)
    End Sub

    ''' <summary>
    ''' The fields must be read in exactly the order Write emits them. The version comes first and
    ''' is checked against CURRENT_VERSION before anything else is read. Newer fields are read only
    ''' when the stored version includes them, so a version-3 stream leaves MiningMethod as Nothing.
    ''' The BinaryReader is not disposed, because disposing it would close the caller's stream.
    ''' </summary>
    Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
        Dim version As Integer
        Dim br As System.IO.BinaryReader
        br = New System.IO.BinaryReader(inputStream)
        version = br.ReadInt32
        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(CURRENT_VERSION, version, Me.GetType.Name)
        With br

            If version >= 1 Then
                ' When this flag is True, a serialised Supplier follows in the stream and its
                ' upper-cased Name becomes the manufacturer. Write always emits False, so only
                ' streams from elsewhere take this path.
                If br.ReadBoolean Then
                    mManuafacturerName = New Supplier(inputStream).Name.ToUpper
                End If
                ' Name is upper-cased on every read, so a record saved as "abc" comes back as
                ' "ABC".
                mName = .ReadString.ToUpper
                mPrimerID = .ReadInt32
                mPrimerType = .ReadString
                mDatasource = .ReadString
                mComments = .ReadString
                mDiameter = .ReadDouble
                mLength = .ReadDouble
                mPrimacordTunnels = .ReadInt32
                mCapwells = .ReadInt32
                mFumeClass = .ReadString
                mDetonatorSensitivity = .ReadDouble
                mPrimacordSensitivity = .ReadDouble
                mDensity = .ReadDouble
                mDetonationVelocity = .ReadDouble
                mDetonationPressure = .ReadDouble
                mUnitWeight = .ReadDouble
                ' The value is read and discarded so that the stream position stays aligned with
                ' the double that Write emits in this slot.
                Dim deprecatedValue As Double = .ReadDouble
            End If
            If version >= 2 Then
                mGUID = .ReadString
            End If
            If version >= 3 Then
                ' ReadColor is the counterpart of the Color overload used in Write, and the two
                ' must stay paired.
                mColor = .ReadColor
            End If

            ' From version 4 onwards the manufacturer is stored as a plain string, which replaces
            ' any value taken from the Supplier block above.
            If version >= 4 Then
                mManuafacturerName = .ReadString
            End If

            If version >= 5 Then
                mMiningMethod = .ReadString
            End If

        End With
    End Sub

    ''' <summary>
    ''' Always writes CURRENT_VERSION and its full field layout. A string field that is Nothing is
    ''' written as an empty string, so it reads back as "".
    ''' </summary>
    Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        ' The write order below is the contract that Read relies on, and any new field must be
        ' appended in both methods in the same position. The BinaryWriter is not disposed, so the
        ' caller's stream stays open for further use, as Clone needs.
        Dim bw As System.IO.BinaryWriter

        bw = New System.IO.BinaryWriter(outputStream)
        With bw
            .Write(CURRENT_VERSION)
            With bw
                ' Writing False tells Read that no Supplier block follows.
                .Write(CBool(False))
                .Write(If(mName, String.Empty))
                .Write(mPrimerID)
                .Write(If(mPrimerType, String.Empty))
                .Write(If(Datasource, String.Empty))
                .Write(If(Comments, String.Empty))
                .Write(Diameter)
                .Write(Length)
                .Write(PrimacordTunnels)
                .Write(Capwells)
                .Write(If(FumeClass, String.Empty))
                .Write(DetonatorSensitivity)
                .Write(PrimacordSensitivity)
                .Write(Density)
                .Write(DetonationVelocity)
                .Write(DetonationPressure)
                .Write(UnitWeight)
                ' Fills the double slot that Read consumes and discards, so the GUID and later
                ' fields land where Read expects them.
                .Write(CType(0, Double))
                .Write(If(mGUID, String.Empty))
                .Write(Color)

                ' With CURRENT_VERSION at 5, both of these conditions hold, so the manufacturer
                ' and mining-method strings are always written.
                If CURRENT_VERSION > 3 Then
                    .Write(If(ManufacturerName, String.Empty))
                End If

                If CURRENT_VERSION > 4 Then
                    .Write(If(MiningMethod, String.Empty))
                End If
            End With
        End With

    End Sub

    ''' <summary>
    ''' Raising this value means adding a matching If version &gt;= n branch at the end of Read and
    ''' a matching write at the end of Write, in the same order.
    ''' </summary>
    Private Const CURRENT_VERSION As Integer = 5

#End Region

#Region "IComparable Implementation"

    ''' <summary>
    ''' Anything that is not a Primer, including Nothing, sorts before this object, because the
    ''' method returns 1. Ordering uses String.CompareTo, which is case-sensitive, so "abc" and
    ''' "ABC" compare non-zero even though Equals calls them equal. ID must not be Nothing here,
    ''' since CompareTo is called on it directly.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim other As Primer

        Do

            other = TryCast(obj, Primer)
            If other Is Nothing Then
                CompareTo = 1
                Exit Do
            End If

            CompareTo = ID.CompareTo(other.ID)

        Loop While False

    End Function

#End Region

    ''' <summary>
    ''' Fills the PRIMER_FORMAT resource with ID as argument 0 and PrimerID as argument 1.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(My.Resources.PRIMER_FORMAT, ID, PrimerID)
    End Function



End Class
End Namespace
