' Holds one mine location record: a numeric key, six descriptive strings, a division, a GUID and a
' link to a Mine. Each setter raises PropertyChanged when its value changes. Write and Read share
' a versioned binary layout, and Clone reuses that pair as a round trip through a MemoryStream.
' Dirty tracking rests on a snapshot that Reset takes through Clone, and IsDirty compares the live
' object against it, so Reset must run before IsDirty can report False. Equals and GetHashCode
' work on the same case-insensitive text fields.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary


Namespace Common.Core
<LicenseProvider(GetType(ProductLicenseProvider))> _
Partial Public Class MineLocation
    Implements Interfaces.IStreamable
    Implements Interfaces.IUnique
    Implements Interfaces.IModifyUnique
    Implements INotifyPropertyChanged
    Implements IEquatable(Of MineLocation)
    Implements Interfaces.IDirty
    Implements ICloneable
    Implements Interfaces.ICoreEntity

    Shared Sub New()
        ' Runs once before the type is first used, so every construction path passes the license
        ' check; LicenseManager.Validate throws a LicenseException when the provider denies a
        ' license.
        LicenseManager.Validate(GetType(MineLocation))
    End Sub

#Region "Properties"
    ''' <summary>MineLocationのユニークキー</summary>
    ''' <value>UniqueConstraint</value>
    Public Property MineLocationID As Integer
        Get
            Return Me.MineLocationID_
        End Get
        Set(value As Integer)
            ' An unchanged ID returns before the event, so assigning the same value twice raises
            ' PropertyChanged only once.
            If Me.MineLocationID_ = value Then
                Exit Property
            Else
                Me.MineLocationID_ = value
            End If
            Me.OnPropertyChanged(PI_MINELOCATIONID)
        End Set
    End Property
    Private MineLocationID_ As Integer
    Public Const PI_MINELOCATIONID As String = "MineLocationID"
    ''' <summary>坑道名称</summary>
    ''' <value>String</value>
    Public Property Name As String
        Set(value As String)
            ' String.Compare here is case-sensitive and orders Nothing before any string, so
            ' changing "a" to "A" or Nothing to "" raises PropertyChanged, while Nothing to
            ' Nothing does not. Equals ignores case, so a case-only edit notifies but does not by
            ' itself make IsDirty True.
            If String.Compare(Me.Name_, value) <> 0 Then
                Me.Name_ = value
                Me.OnPropertyChanged(PI_NAME)
            End If
        End Set
        Get
            Return Me.Name_
        End Get
    End Property
    Private Name_ As String
    Public Const PI_NAME As String = "Name"
    ''' <summary>中段</summary>
    ''' <value>String</value>
    Public Property MineLevel As String
        Get
            Return Me.MineLevel_
        End Get
        Set(value As String)
            ' Same change test as Name: case-sensitive, with Nothing ordered before any string.
            If String.Compare(Me.MineLevel_, value) <> 0 Then
                Me.MineLevel_ = value
                Me.OnPropertyChanged(PI_MINELEVEL)
            End If
        End Set
    End Property
    Private MineLevel_ As String
    Public Const PI_MINELEVEL As String = "MineLevel"
    ''' <summary>鉱体</summary>
    ''' <value>String</value>
    Public Property OreBody As String
        Get
            Return Me.OreBody_
        End Get
        Set(value As String)
            If String.Compare(Me.OreBody_, value) <> 0 Then
                Me.OreBody_ = value
                Me.OnPropertyChanged(PI_OREBODY)
            End If
        End Set
    End Property
    Private OreBody_ As String
    Public Const PI_OREBODY As String = "OreBody"
    ''' <summary>切羽</summary>
    ''' <value>String</value>
    Public Property Workplace As String
        Get
            Return Me.Workplace_
        End Get
        Set(value As String)
            If String.Compare(Me.Workplace_, value) <> 0 Then
                Me.Workplace_ = value
                Me.OnPropertyChanged(PI_WORKPLACE)
            End If
        End Set
    End Property
    Private Workplace_ As String
    Public Const PI_WORKPLACE As String = "Workplace"
    ''' <summary>採掘現場</summary>
    ''' <value>String</value>
    Public Property Stope As String
        Get
            Return Me.Stope_
        End Get
        Set(value As String)
            If String.Compare(Me.Stope_, value) <> 0 Then
                Me.Stope_ = value
                Me.OnPropertyChanged(PI_STOPE)
            End If
        End Set
    End Property
    Private Stope_ As String
    Public Const PI_STOPE As String = "Stope"
    ''' <summary>備考</summary>
    ''' <value>String</value>
    Public Property Comment As String
        Get
            Return Me.Comment_
        End Get
        Set(value As String)
            If String.Compare(Me.Comment_, value) <> 0 Then
                Me.Comment_ = value
                Me.OnPropertyChanged(PI_COMMENT)
            End If
        End Set
    End Property
    Private Comment_ As String
    Public Const PI_COMMENT As String = "Comment"
    ''' <summary>所属部課</summary>
    ''' <value>String</value>
    Public Property Division As String
        Get
            Return Me.Division_
        End Get
        Set(value As String)
            If String.Compare(Me.Division_, value) <> 0 Then
                Me.Division_ = value
                Me.OnPropertyChanged(PI_DIVISION)
            End If
        End Set
    End Property
    Private Division_ As String
    Public Const PI_DIVISION As String = "Division"
    ''' <summary>GUID</summary>
    ''' <value>String</value>
    Public ReadOnly Property GUID() As String Implements Interfaces.IUnique.GUID
        Get
            Return Me.GUID_
        End Get
    End Property
    ''' <summary>
    ''' The parameterless constructor fills this with a new GUID string, and only Read replaces it,
    ''' from a version-3 stream; the property has no setter.
    ''' </summary>
    Private GUID_ As String
#End Region

#Region "Functions"

#Region "IDirty Members"
    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        ' Before Reset, cleaned_ is Nothing, so Equals returns False and OrElse stops there,
        ' giving True without touching cleaned_.Division. After Reset, changing Division from
        ' "Ops" to "OPS" still gives False because this check also ignores case.
        Return Me.Equals(cleaned_) = False OrElse _
               String.Compare(Me.Division, cleaned_.Division, StringComparison.CurrentCultureIgnoreCase) <> 0
    End Function

    Public Sub Reset() Implements Interfaces.IDirty.Reset
        ' The snapshot comes from the stream round trip, so it keeps the same ID and GUID but its
        ' MineID is Nothing, because Write skips that link.
        cleaned_ = Me.Clone()
    End Sub

    Public Sub Revert() Implements Interfaces.IDirty.Revert
        ' The source is the snapshot from the last Reset; calling Revert before any Reset passes
        ' Nothing.
        Reflection.CopyProperties(cleaned_, Me)
    End Sub


#End Region
#Region "ICoreEntry Members"
    Public Property ID As String Implements Interfaces.ICoreEntity.ID
        Get
            ' ID is an alias for Name, so setting it raises PropertyChanged with PI_NAME, not a
            ' separate property name.
            Return Me.Name
        End Get
        Set(value As String)
            Me.Name = value
        End Set
    End Property
#End Region

#Region "IUnique Members"
    Public ReadOnly Property UniqueID As Integer Implements Interfaces.IUnique.UniqueID
        Get
            Return Me.MineLocationID
        End Get
    End Property

    Public Sub SetUniqueID(ByVal value As Integer) Implements Interfaces.IModifyUnique.SetUniqueID
        ' Goes through the property setter, so a changed key raises PropertyChanged just like a
        ' direct assignment.
        Me.MineLocationID = value
    End Sub
#End Region

#End Region

#Region "FieldsAndLinks"
    ''' <summary>鉱山</summary>
    ''' <value>Mine</value>
    Public Property MineID As Mine
        Get
            Return Me.MineID_
        End Get
        Set(value As Mine)
            ' Compares by reference, so assigning a different Mine instance that holds the same
            ' data still counts as a change.
            If Me.MineID_ Is value Then
                Exit Property
            Else
                Me.MineID_ = value
            End If
            Me.OnPropertyChanged(PI_MINEID)
        End Set
    End Property
    Private MineID_ As Mine
    Public Const PI_MINEID As String = "MineID"

#End Region

#Region "Private"
    ''' <summary>
    ''' Snapshot for IsDirty and Revert; it stays Nothing until Reset runs and is never serialized.
    ''' </summary>
    Private cleaned_ As MineLocation

    ''' <summary>
    ''' Format number written at the head of every stream, which Read uses to decide which fields
    ''' follow; raising it means adding a matching ver &gt;= branch in Read.
    ''' </summary>
    Private Const version_ As Integer = 3 ' Column追加

#End Region

#Region "Event"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements _
            System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' Handlers run synchronously inside the setter, after the field already holds the new
        ' value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "IEquatable Members"
    Public Overloads Function Equals(ByVal other As MineLocation) As Boolean Implements IEquatable(Of MineLocation).Equals
        If ReferenceEquals(Nothing, other) Then Return False
        If ReferenceEquals(Me, other) Then Return True

        Dim cmp = StringComparison.CurrentCultureIgnoreCase
        ' This compares only the six text fields, ignoring case under the current culture.
        ' MineLocationID, Division, GUID and MineID are left out; IsDirty checks Division
        ' separately, so changing only the others keeps IsDirty False.
        Return (String.Compare(Me.Name, other.Name, cmp) = 0 AndAlso _
                String.Compare(Me.MineLevel, other.MineLevel, cmp) = 0 AndAlso _
                String.Compare(Me.OreBody, other.OreBody, cmp) = 0 AndAlso _
                String.Compare(Me.Workplace, other.Workplace, cmp) = 0 AndAlso _
                String.Compare(Me.Stope, other.Stope, cmp) = 0 AndAlso _
                String.Compare(Me.Comment, other.Comment, cmp) = 0)
    End Function

    Public Overrides Function Equals(ByVal obj As [Object]) As Boolean
        If obj Is Nothing Then Return False
        ' An object that is not a MineLocation yields Nothing from TryCast and so compares unequal
        ' instead of throwing.
        Dim other As MineLocation = TryCast(obj, MineLocation)
        If other Is Nothing Then Return False
        Return Me.Equals(other)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same six fields that Equals compares and leaves out ID, Division, GUID and
        ' MineID. Because of XOR, two fields with the same hash cancel each other: Name "A" and
        ' Stope "A" together add nothing to the result.
        Return StringUtils.IgnoreCaseHash(Me.Name) Xor _
               StringUtils.IgnoreCaseHash(Me.MineLevel) Xor _
               StringUtils.IgnoreCaseHash(Me.OreBody) Xor _
               StringUtils.IgnoreCaseHash(Me.Workplace) Xor _
               StringUtils.IgnoreCaseHash(Me.Stope) Xor _
               StringUtils.IgnoreCaseHash(Me.Comment)
    End Function

#End Region

#Region "Cloneable"

    Public Function CloneImplementation() As Object
        ' Returns the typed Clone boxed as Object; ICloneable.Clone is routed through here.
        Return Me.Clone()
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.CloneImplementation()
    End Function

    Public Overloads Function Clone() As MineLocation
        Dim ms As MemoryStream = Nothing
        ms = New MemoryStream
        ' 現在のバージョンから過去のバージョンへの変換
        Write(ms, iRing.Aegis.Base.Version.LatestVersion)

        ' 過去バージョンから現在のバージョンへの変換
        ms.Seek(0, SeekOrigin.Begin)
        ' The Seek is needed because writing leaves the position at the end of the stream. The new
        ' instance reads back the layout just written under the current version_.
        Return New MineLocation(ms, True)
    End Function
#End Region

#Region "IStreamable Members"
    ''' <summary>ストリームに書き込む</summary>
    ''' <param name="outputStream">書き込むストリーム</param>
    ''' <remarks>派生クラスは必要なプロパティを書きこむコードを実装する</remarks>
    Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As Version) Implements Interfaces.IStreamable.Write
        Dim w As BinaryWriter = Nothing
        ' The writer is not disposed, since disposing a BinaryWriter closes its stream; this keeps
        ' outputStream open for the caller, which Clone relies on when it seeks afterwards.
        w = New BinaryWriter(outputStream)
        ' Layout: Int32 version, Int32 ID, then eight length-prefixed strings in the order Read
        ' expects; reordering either side misreads every stored record.
        w.Write(version_)   ' Version
        With w
            ' A string field that is Nothing is written as "", so it reads back as "". MineID and
            ' cleaned_ are not written.
            .Write(Me.MineLocationID_)
            .Write(If(Me.Name_, String.Empty))
            .Write(If(Me.MineLevel_, String.Empty))
            .Write(If(Me.OreBody_, String.Empty))
            .Write(If(Me.Workplace_, String.Empty))
            .Write(If(Me.Stope_, String.Empty))
            .Write(If(Me.Comment_, String.Empty))
            .Write(If(Me.Division_, String.Empty))
            ' GUID_ needs no empty-string fallback because both constructors set it before any
            ' Write can run.
            .Write(Me.GUID_)
        End With
    End Sub

    Public Sub New()
        ' Each new instance gets a fresh GUID. The stream constructor also starts here, so an
        ' instance read from a version 1 or 2 stream keeps this generated value.
        GUID_ = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the MineLocation from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        Me.New()
        Read(inputStream)
    End Sub

    ''' <summary>ストリームから読み込む</summary>
    ''' <param name="inputStream">読み込むストリーム</param>
    ''' <remarks>派生クラスは必要なプロパティを読みこむコードを実装する</remarks>
    Public Sub Read(ByVal inputStream As Stream) Implements Interfaces.IStreamable.Read
        Dim r As BinaryReader = Nothing
        Dim ver As Integer
        r = New BinaryReader(inputStream)
        ' Reads the same Int32 header that Write puts first. CheckVersion receives the supported
        ' version, the found version and the type name before any field is read.
        ver = r.ReadInt32()
        VersionHelpers.CheckVersion(version_, ver, Me.GetType().Name)
        'READ
        With r
            ' Fields are assigned directly, so Read raises no PropertyChanged and leaves cleaned_
            ' as it was. A version-2 stream fills everything except GUID; a version-1 stream also
            ' leaves Division_ at its prior value.
            If ver >= 1 Then
                Me.MineLocationID_ = .ReadInt32()
                Me.Name_ = .ReadString()
                Me.MineLevel_ = .ReadString
                Me.OreBody_ = .ReadString
                Me.Workplace_ = .ReadString
                Me.Stope_ = .ReadString
                Me.Comment_ = .ReadString
            End If
            If ver >= 2 Then
                Me.Division_ = .ReadString
            End If
            If ver >= 3 Then
                Me.GUID_ = .ReadString
            End If
        End With
    End Sub

#End Region

    Public Overrides Function ToString() As String
        ' Returns Nothing when Name was never set or read.
        Return Me.Name
    End Function

End Class
End Namespace
