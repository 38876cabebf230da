' Holds one supplier contact: name, title, phone, mobile, fax and email, plus an integer ID, a
' GUID and a Supplier reference. Each setter raises PropertyChanged only when it receives a
' different value. Change tracking works by snapshot: Reset stores a Clone in mvarOriginal,
' IsDirty compares the current primitive values against that snapshot, and Revert copies its
' properties back. Clone writes the object to a memory stream and reads it back through the stream
' constructor, so Read and Write must keep the same field order. Equality and hashing use only the
' six text fields, ignoring case.
Imports iRing.Utilities.Serialization
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports System.ComponentModel

Namespace Common.Core
Partial Public Class SupplierContact : Implements Interfaces.IDirty, INotifyPropertyChanged, IEquatable(Of SupplierContact), Interfaces.IStreamable, ICloneable, Interfaces.ICoreEntity, Interfaces.IUnique, Interfaces.IModifyUnique

#Region " Property Variables "
    ''' <summary>
    ''' Set to a fresh value in New and replaced by the stored value when Read sees version 2 or
    ''' later; there is no public setter.
    ''' </summary>
    Private mvarGUID As String
    ''' <summary>
    ''' Write and Read never stream this reference, so the object Clone produces has it as Nothing.
    ''' </summary>
    Private mvarSupplier As Supplier
    Public Const PI_SUPPLIERID As String = "SupplierID"
    ''' <summary>
    ''' Backing field for SupplierContactID, which also serves as UniqueID.
    ''' </summary>
    Private mvarSupplierConsigneeID As Integer
    Public Const PI_SUPPLIERCONTACTID As String = "SupplierContactID"
    Private mvarName As String
    Public Const PI_NAME As String = "Name"
    Private mvarTitle As String
    Public Const PI_TITLE As String = "Title"
    Private mvarPhone As String
    Public Const PI_PHONE As String = "Phone"
    Private mvarMobile As String
    Public Const PI_MOBILE As String = "Mobile"
    Private mvarFax As String
    Public Const PI_FAX As String = "Fax"
    Private mvarEmail As String
    Public Const PI_EMAIL As String = "Email"
    ''' <summary>
    ''' Snapshot taken by Reset; IsDirty compares against it and Revert copies from it.
    ''' </summary>
    Private mvarOriginal As SupplierContact
#End Region

    ''' <summary>
    ''' Written first by Write. Read loads the GUID only when the stored version is 2 or more.
    ''' </summary>
    Private Const _ClassVersion As Integer = 2

    Public Property SupplierID() As Supplier
        Get
            Return mvarSupplier
        End Get
        Set(ByVal Value As Supplier)
            Dim IsChanged As Boolean
            ' The check compares references, so assigning the same Supplier instance returns
            ' early, while a different but equal instance still raises the event.
            IsChanged = (mvarSupplier Is Value)
            If IsChanged Then Return

            mvarSupplier = Value

            OnPropertyChanged(PI_SUPPLIERID)
        End Set
    End Property

    Public Property SupplierContactID() As Integer
        Get
            Return mvarSupplierConsigneeID
        End Get
        Set(ByVal Value As Integer)
            Dim IsChanged As Boolean
            IsChanged = (mvarSupplierConsigneeID = Value)
            If IsChanged Then Return

            mvarSupplierConsigneeID = Value

            OnPropertyChanged(PI_SUPPLIERCONTACTID)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mvarName
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            ' String.Compare without options is case-sensitive, so changing "smith" to "Smith"
            ' stores the value and raises the event. Nothing to Nothing compares as 0 and returns
            ' early, but Nothing to "" counts as a change.
            IsChanged = String.Compare(mvarName, Value) = 0
            If IsChanged Then Return

            mvarName = Value

            OnPropertyChanged(PI_NAME)
        End Set
    End Property

    Public Property Title() As String
        Get
            Return mvarTitle
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            IsChanged = String.Compare(mvarTitle, Value) = 0
            ' This is the same no-op check as the other setters, written as an If block instead of
            ' an early Return.
            If Not IsChanged Then
                mvarTitle = Value
                OnPropertyChanged(PI_TITLE)
            End If
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return mvarPhone
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            IsChanged = String.Compare(mvarPhone, Value) = 0
            If IsChanged Then Return

            mvarPhone = Value

            OnPropertyChanged(PI_PHONE)
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return mvarMobile
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            IsChanged = String.Compare(mvarMobile, Value) = 0
            If IsChanged Then Return

            mvarMobile = Value

            OnPropertyChanged(PI_MOBILE)
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return mvarFax
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            IsChanged = String.Compare(mvarFax, Value) = 0
            If IsChanged Then Return

            mvarFax = Value

            OnPropertyChanged(PI_FAX)
        End Set
    End Property

    Public Property Email() As String
        Get
            Return mvarEmail
        End Get
        Set(ByVal Value As String)
            Dim IsChanged As Boolean
            IsChanged = String.Compare(mvarEmail, Value) = 0
            If Not IsChanged Then
                mvarEmail = Value

                OnPropertyChanged(PI_EMAIL)
            End If
        End Set
    End Property

    Public Property ID() As String Implements Interfaces.ICoreEntity.ID
        Get
            ' ID is Name. Setting ID goes through the Name setter, so it raises PropertyChanged
            ' with "Name".
            Return Name
        End Get
        Set(ByVal Value As String)
            Name = Value
        End Set
    End Property

    Public ReadOnly Property UniqueID() As Integer Implements Interfaces.IUnique.UniqueID
        Get
            ' UniqueID and SetUniqueID both go through SupplierContactID, so SetUniqueID with a
            ' new value raises PropertyChanged for that property.
            Return SupplierContactID
        End Get
    End Property

    Public Sub SetUniqueID(ByVal value As Integer) Implements Interfaces.IModifyUnique.SetUniqueID
        SupplierContactID = value
    End Sub

    Public ReadOnly Property GUID() As String Implements Interfaces.IUnique.GUID
        Get
            Return mvarGUID
        End Get
    End Property

    ' Returns True if anything in this object instance has changed from it's original state 
    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        ' Dirty means ReflectiveEqualsPrimitives finds some difference from the snapshot taken by
        ' the last Reset.
        Return Not Reflection.ReflectiveEqualsPrimitives(Me, mvarOriginal)
    End Function

    ' Resets the original state to reflect this object's current value
    Public Sub Reset() Implements Interfaces.IDirty.Reset
        ' Clone makes a full serialization round trip, so the snapshot holds exactly the streamed
        ' fields, including the GUID.
        mvarOriginal = Clone()
    End Sub

    ' Reverts this instance back to it's last saved state
    Public Sub Revert() Implements Interfaces.IDirty.Revert
        Reflection.CopyProperties(mvarOriginal, Me)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' The event is raised synchronously with Me as sender. RaiseEvent does nothing when no
        ' handler is attached.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Public Overloads Function Equals(ByVal other As SupplierContact) As Boolean Implements IEquatable(Of SupplierContact).Equals
        If other Is Nothing Then Return False
        If CObj(Me) Is CObj(other) Then Return True

        ' Only the six text fields are compared, ignoring case in the current culture. Contacts
        ' "Ann" and "ann" with different IDs, GUIDs or Suppliers are equal. Nothing equals Nothing
        ' but not "".
        Return String.Compare(Name, other.Name, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso _
               String.Compare(Title, other.Title, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso _
               String.Compare(Phone, other.Phone, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso _
               String.Compare(Mobile, other.Mobile, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso _
               String.Compare(Fax, other.Fax, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso _
               String.Compare(Email, other.Email, StringComparison.CurrentCultureIgnoreCase) = 0
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If Not TypeOf obj Is SupplierContact Then Return False
        ' The type test comes first so the CType cannot fail. The call then goes to the typed
        ' overload above.
        Return Equals(CType(obj, SupplierContact))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Like Equals, the hash uses only the six text fields, ignoring case.
        Return StringUtils.IgnoreCaseHash(Name) Xor _
            StringUtils.IgnoreCaseHash(Title) Xor _
            StringUtils.IgnoreCaseHash(Phone) Xor _
            StringUtils.IgnoreCaseHash(Mobile) Xor _
            StringUtils.IgnoreCaseHash(Fax) Xor _
            StringUtils.IgnoreCaseHash(Email)
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As SupplierContact
        Dim buff As New IO.MemoryStream
        Me.Write(buff, CType(1000, iRing.Aegis.Base.Version))
        ' Writing leaves the stream position at its end, so it must be moved back to the start
        ' before the constructor reads.
        buff.Seek(0, IO.SeekOrigin.Begin)

        ' The constructor first assigns a new GUID, then reads. Write always stamps version 2, so
        ' the stored GUID is read back and the clone shares the source's GUID.
        Dim rVal As New SupplierContact(buff, True)

        Return rVal
    End Function

    Public Sub New()
        mvarGUID = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the SupplierContact from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        ' Calling Me.New first gives the object a GUID even when the stream holds version 1 data
        ' without one.
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As IO.Stream) Implements Interfaces.IStreamable.Read
        Dim binReader As New IO.BinaryReader(inputStream)
        Dim fileVersion As Integer = binReader.ReadInt32
        ' The stored version is checked before any field is read. How a mismatch is handled is up
        ' to VersionHelpers.
        VersionHelpers.CheckVersion(_ClassVersion, fileVersion, Me.GetType.Name)
        With binReader
            If fileVersion >= 1 Then
                ' Values go straight into the backing fields, so Read raises no PropertyChanged.
                ' The order must match Write exactly: an Int32 ID, then six length-prefixed
                ' strings.
                mvarSupplierConsigneeID = .ReadInt32
                mvarName = .ReadString
                mvarTitle = .ReadString
                mvarPhone = .ReadString
                mvarMobile = .ReadString
                mvarFax = .ReadString
                mvarEmail = .ReadString
            End If
            If fileVersion >= 2 Then
                mvarGUID = .ReadString
            End If
        End With
    End Sub

    Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Interfaces.IStreamable.Write
        Dim binWriter As New IO.BinaryWriter(outputStream)
        ' The version Int32 comes first, then the fields in the order Read expects. The GUID is
        ' last, so the version 1 layout is a prefix of this one.
        binWriter.Write(_ClassVersion)
        With binWriter
            .Write(mvarSupplierConsigneeID)
            .Write(mvarName)
            .Write(mvarTitle)
            .Write(mvarPhone)
            .Write(mvarMobile)
            .Write(mvarFax)
            .Write(mvarEmail)
            .Write(mvarGUID)
        End With
    End Sub

End Class
End Namespace
