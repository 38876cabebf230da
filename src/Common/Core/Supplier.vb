' Holds one supplier's name, address fields, numeric ID, GUID and contact list, and raises
' PropertyChanged when a setter sees a new value. Write saves it in a versioned binary layout: a
' version header, the fields, a contact count, each contact, then the GUID. Read and the stream
' constructor consume that same order. Clone round-trips the object through a MemoryStream with
' Write and then Read, and the dirty tracking builds on it: Reset stores a clone, IsDirty compares
' against it with the value-based Equals, and Revert copies the stored values back. Equality
' ignores case in the text fields and leaves out SupplierID and GUID.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Core
<LicenseProvider(GetType(j.gg))>
Partial Public Class Supplier
    Implements IDirty
    Implements INotifyPropertyChanged
    Implements IEquatable(Of Supplier)
    Implements IStreamable
    Implements ICloneable
    Implements ICoreEntity
    Implements IUnique
    Implements IModifyUnique
    ''' <summary>
    ''' Set to a new GUID in New(), then replaced by the stored value when a stream of version 2 or
    ''' later is read, so a clone keeps the source's GUID.
    ''' </summary>
    Private _GUID As String
    ''' <summary>
    ''' New() and Read both start it as an empty list, so it is Nothing only if a caller assigns
    ''' Nothing through Contacts; Write treats Nothing like an empty list.
    ''' </summary>
    Private _Contacts As List(Of SupplierContact)
    Public Const PI_CONTACTS As String = "Contacts"
    Private _SupplierID As Integer
    Public Const PI_SUPPLIERID As String = "SupplierID"
    Private _Name As String
    Public Const PI_NAME As String = "Name"
    Private _Address As String
    Public Const PI_ADDRESS As String = "Address"
    Private _City As String
    Public Const PI_CITY As String = "City"
    Private _Province As String
    Public Const PI_PROVINCE As String = "Province"
    Private _Country As String
    Public Const PI_COUNTRY As String = "Country"
    Private _PostalCode As String
    Public Const PI_POSTALCODE As String = "PostalCode"
#Region "IDirty"
    ''' <summary>
    ''' Snapshot taken by Reset. It stays Nothing until Reset runs, and while it is Nothing IsDirty
    ''' returns True because Equals with Nothing gives False.
    ''' </summary>
    Private _Resetable As Supplier
#End Region
    ''' <summary>
    ''' Written as the header of every stream; Read uses the stored header to decide which fields
    ''' are present.
    ''' </summary>
    Private Const CURRENT_VERSION As Integer = 2

    Shared Sub New()
        ' LicenseManager.Validate throws a LicenseException when no valid license is granted, and
        ' a shared constructor runs before the type is first used, so no Supplier can be created
        ' without it.
        LicenseManager.Validate(GetType(Supplier))
    End Sub

    Public Property Contacts As List(Of SupplierContact)
        Get
            Return _Contacts
        End Get
        Set(ByVal value As List(Of SupplierContact))
            ' Only a different list instance counts as a change; adding or removing items in the
            ' current list raises no event.
            If _Contacts Is value Then Return
            _Contacts = value
            OnPropertyChanged(PI_CONTACTS)
        End Set
    End Property
    Public Property SupplierID As Integer
        Get
            Return _SupplierID
        End Get
        Set(ByVal value As Integer)
            Dim bLastValue As Boolean = (_SupplierID = value)
            If bLastValue Then Return
            _SupplierID = value
            OnPropertyChanged(PI_SUPPLIERID)
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' String.Compare here is case-sensitive, so changing "acme" to "ACME" raises
            ' PropertyChanged even though Equals treats the two as the same; Nothing compared with
            ' Nothing gives 0 and is skipped.
            Dim bLastValueSame As Boolean = (String.Compare(_Name, value) = 0)
            If bLastValueSame Then Return
            _Name = value
            OnPropertyChanged(PI_NAME)
        End Set
    End Property
    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            Dim bLastValueSame As Boolean = (String.Compare(_Address, value) = 0)
            If bLastValueSame Then Return
            _Address = value
            OnPropertyChanged(PI_ADDRESS)
        End Set
    End Property
    Public Property City() As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            Dim bLastValueSame As Boolean = (String.Compare(_City, value) = 0)
            If bLastValueSame Then Return
            _City = value
            OnPropertyChanged(PI_CITY)
        End Set
    End Property
    Public Property Province() As String
        Get
            Return _Province
        End Get
        Set(ByVal value As String)
            Dim bLastValueSame As Boolean = (String.Compare(_Province, value) = 0)
            If bLastValueSame Then Return
            _Province = value
            OnPropertyChanged(PI_PROVINCE)
        End Set
    End Property
    Public Property Country() As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            Dim bLastValueSame As Boolean = (String.Compare(_Country, value) = 0)
            If bLastValueSame Then Return
            _Country = value
            OnPropertyChanged(PI_COUNTRY)
        End Set
    End Property
    Public Property PostalCode() As String
        Get
            Return _PostalCode
        End Get
        Set(ByVal value As String)
            Dim bLastValueSame As Boolean = (String.Compare(_PostalCode, value) = 0)
            If bLastValueSame Then Return
            _PostalCode = value
            OnPropertyChanged(PI_POSTALCODE)
        End Set
    End Property
    Public Overrides Function [ToString]() As String
        ' The localized text is a format pattern whose placeholder receives Name.
        Return String.Format(Localizer.LocalText.Supplier2, Name)
    End Function

#Region "INameID"
    Public Property ID As String Implements ICoreEntity.ID
        Get
            ' The entity ID is the supplier name, so setting ID goes through the Name setter and
            ' raises its change event.
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
#End Region
#Region "IUnique"
    Public ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
        Get
            Return SupplierID
        End Get
    End Property
#End Region
#Region "IModifyUnique"
    Public Sub SetUniqueID(ByVal value As Integer) Implements IModifyUnique.SetUniqueID
        ' Goes through the SupplierID property, so PropertyChanged fires only when the value
        ' differs.
        SupplierID = value
    End Sub
#End Region
#Region "IDirty"
    Public Function IsDirty() As Boolean Implements IDirty.IsDirty
        ' This resolves to the Supplier overload, which compares names, address fields and
        ' contacts but not SupplierID or GUID, so changing only the ID leaves the object clean.
        Return Not Equals(_Resetable)
    End Function
    Public Sub Reset() Implements IDirty.Reset
        ' Every string field must be non-Nothing here, because Clone calls Write and
        ' BinaryWriter.Write(String) throws ArgumentNullException on Nothing.
        _Resetable = Clone()
    End Sub
    Public Sub Revert() Implements IDirty.Revert
        Reflection.CopyProperties(_Resetable, Me)
    End Sub
#End Region
#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
#Region "Equals"
    Public ReadOnly Property GUID() As String Implements IUnique.GUID
        Get
            Return _GUID
        End Get
    End Property
    Public Overloads Function Equals(ByVal other As Supplier) As Boolean Implements IEquatable(Of Supplier).Equals
        If other Is Nothing Then Return False
        If Me Is other Then Return True
        ' Example: Name "Acme Ltd" and "ACME LTD" compare equal under this setting.
        Dim comparison As StringComparison = StringComparison.CurrentCultureIgnoreCase
        Dim bSame As Boolean = String.Compare(Name, other.Name, comparison) = 0 AndAlso
            String.Compare(Address, other.Address, comparison) = 0 AndAlso
            String.Compare(City, other.City, comparison) = 0 AndAlso
            String.Compare(Province, other.Province, comparison) = 0 AndAlso
            String.Compare(Country, other.Country, comparison) = 0 AndAlso
            String.Compare(PostalCode, other.PostalCode, comparison) = 0
        If Not bSame Then Return False
        ' Reached only after all six text fields have matched.
        If Not SequenceUtils.AreEnumerablesEqual(Of SupplierContact)(Contacts, other.Contacts) Then Return False
        Return True
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If Not TypeOf obj Is Supplier Then Return False
        ' Objects that are not a Supplier have already returned False, so the cast here cannot
        ' throw.
        Return Equals(CType(obj, Supplier))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Contacts are left out: Equals compares them item by item, while the list's own hash is by reference.
        Return StringUtils.IgnoreCaseHash(Name) Xor StringUtils.IgnoreCaseHash(Address) Xor StringUtils.IgnoreCaseHash(City) Xor
            StringUtils.IgnoreCaseHash(Province) Xor StringUtils.IgnoreCaseHash(Country) Xor StringUtils.IgnoreCaseHash(PostalCode)
    End Function
#End Region
#Region "ICloneable"
    ''' <summary>
    ''' Creates a deep copy of a Supplier. 
    ''' </summary>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
    Public Shadows Function Clone() As Supplier
        Dim memory As MemoryStream
        Dim newSupplier As Supplier
        memory = New MemoryStream()
        ' The version argument is passed on only to each contact's Write; the supplier's own
        ' header is always CURRENT_VERSION.
        Write(memory, iRing.Aegis.Base.Version.Latest)
        ' Rewinding is required because Write leaves the position at the end, where Read would
        ' find no data.
        memory.Seek(0, SeekOrigin.Begin)
        ' Reading restores the source's GUID too, since the stream just written has version 2.
        newSupplier = New Supplier(memory, True)
        Return newSupplier
    End Function
#End Region
#Region "IStreamable"
    Public Sub New()
        ' Read replaces this GUID when the stream carries one; for version-1 data this fresh GUID
        ' stays.
        _GUID = System.Guid.NewGuid().ToString()
        _Contacts = New List(Of SupplierContact)
    End Sub

    ''' <summary>
    ''' Reads the Supplier from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
        ' Cleared first so a stream with zero contacts leaves an empty list rather than any
        ' previous contents.
        _Contacts = New List(Of SupplierContact)
        ' The reader is not disposed, because disposing a BinaryReader closes the underlying
        ' stream, which the caller owns and each SupplierContact keeps reading from.
        Dim reader As IO.BinaryReader = New IO.BinaryReader(inputStream)
        Dim versionNumber As Integer = reader.ReadInt32()
        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(CURRENT_VERSION, versionNumber, Me.GetType.Name)
        '¤ binary reader
        With reader
            If versionNumber >= 1 Then
                ' Fields are assigned directly rather than through the properties, so reading
                ' raises no PropertyChanged events.
                _SupplierID = .ReadInt32()
                _Name = .ReadString()
                _Address = .ReadString()
                _City = .ReadString()
                _Province = .ReadString()
                _Country = .ReadString()
                _PostalCode = .ReadString()
                ' A count of zero or less leaves the empty list created at the start of Read.
                Dim numContacts As Integer = reader.ReadInt32
                If numContacts > 0 Then
                    _Contacts = New List(Of SupplierContact)
                    For iCtr As Integer = 0 To numContacts - 1
                        ' Each contact reads its own data from the same stream, so the contacts
                        ' must follow one another in exactly the order Write put them.
                        Dim item As SupplierContact = New SupplierContact(inputStream)
                        If item IsNot Nothing Then
                            item.Reset()
                            _Contacts.Add(item)
                        End If
                    Next
                End If
            End If
            If versionNumber >= 2 Then
                ' Last field in the layout; Write always emits it after the contacts.
                _GUID = .ReadString
            End If
        End With
    End Sub
    Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        ' Not disposed for the same reason as in Read, so the caller's stream stays open after
        ' Write returns.
        Dim writer As IO.BinaryWriter = New IO.BinaryWriter(outputStream)
        writer.Write(CURRENT_VERSION)
        '¤ write binary formatter
        With writer
            .Write(_SupplierID)
            .Write(_Name)
            .Write(_Address)
            .Write(_City)
            .Write(_Province)
            .Write(_Country)
            .Write(_PostalCode)
            ' Nothing and an empty list both write a count of 0, which Read turns back into an
            ' empty list.
            If (_Contacts Is Nothing OrElse _Contacts.Count = 0) Then
                writer.Write(0)
            Else
                writer.Write(_Contacts.Count)
                For Each item As SupplierContact In _Contacts
                    item.Write(outputStream, saveAsReleaseVersion)
                Next
            End If
            ' Example: with two contacts the stream holds the header 2, the ID, six strings, the
            ' count 2, both contacts, then this GUID.
            writer.Write(_GUID)
        End With
    End Sub
#End Region
End Class
End Namespace
