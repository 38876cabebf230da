' Models a mine record (numeric ID, name, address parts, contacts, locations, an active location
' and a GUID) that reports property changes and can tell whether it differs from a saved snapshot.
' Its binary format drives both persistence and copying: Write emits a version number followed by
' the fields in a fixed order, and Read consumes them in the same order. Clone writes the mine to
' a memory stream and reads it back into a new instance. Reset stores such a clone as the
' snapshot, IsDirty compares against it with the case-insensitive Equals, and Revert copies the
' snapshot's properties back.
Option Explicit On
Option Strict On

Imports System.IO
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Core

    '''--------------------------------------------------------------------------------
    ''' Summary: Part of the Mine Object Model
    ''' <summary>  
    ''' Represents a Mine in the database
    ''' </summary>
    '''--------------------------------------------------------------------------------
    <System.ComponentModel.LicenseProvider(GetType(ComponentLicenseProvider))> _
    Partial Public Class Mine
        Implements Interfaces.IDirty
        Implements System.ComponentModel.INotifyPropertyChanged
        Implements IEquatable(Of Mine)
        Implements Interfaces.IStreamable
        Implements ICloneable
        Implements Interfaces.ICoreEntity
        Implements Interfaces.IUnique
        Implements Interfaces.IModifyUnique

        ''' <summary>
        ''' Stream format version written by Write and checked by Read. Version 2 added the active
        ''' location and version 3 added the GUID, so any new field must raise this number and be
        ''' read under a matching version test.
        ''' </summary>
        Private Const CURRENT_VERSION As Integer = 3

        Shared Sub New()
            ' Runs once per type before the first Mine is created; LicenseManager.Validate throws
            ' a LicenseException when no valid license is found, so no instance can be built
            ' without one.
            System.ComponentModel.LicenseManager.Validate(GetType(Mine))
        End Sub

#Region " Properties "

        Private m_GUID As String
        ''' <summary>
        ''' Set only by the parameterless constructor, which makes a new GUID, and by Read for
        ''' version 3 streams. A clone therefore carries the same GUID as its source.
        ''' </summary>
        Public Shadows ReadOnly Property GUID() As String Implements Interfaces.IUnique.GUID
            Get
                Return m_GUID
            End Get
        End Property

        Private m_Contacts As List(Of MineContact)
        Public Property Contacts() As List(Of MineContact)
            Get
                Return m_Contacts
            End Get
            Set(ByVal value As List(Of MineContact))
                ' Compares references, not contents, so assigning a different list with the same
                ' items still raises PropertyChanged.
                If m_Contacts Is value Then
                    Return
                End If
                m_Contacts = value
                OnPropertyChanged(PI_CONTACTS)
            End Set
        End Property
        Public Const PI_CONTACTS As String = "Contacts"

        Private m_Locations As List(Of MineLocation)
        Public Property Locations() As List(Of MineLocation)
            Get
                Return m_Locations
            End Get
            Set(ByVal value As List(Of MineLocation))
                If m_Locations Is value Then
                    Return
                End If
                m_Locations = value
                OnPropertyChanged(PI_LOCATIONS)
            End Set
        End Property
        Public Const PI_LOCATIONS As String = "Locations"


        Private m_ActiveLocation As MineLocation
        ''' <summary>
        ''' Active Mine Location
        ''' </summary>
        Public Property ActiveLocation() As MineLocation
            Get
                Return m_ActiveLocation
            End Get
            Set(ByVal value As MineLocation)
                ' Reference test: an equal but separate MineLocation is treated as a change.
                If m_ActiveLocation Is value Then
                    Return
                End If
                m_ActiveLocation = value
                OnPropertyChanged(PI_ACTIVELOCATION)
            End Set
        End Property
        Public Const PI_ACTIVELOCATION As String = "ActiveLocation"

        '''--------------------------------------------------------------------------------
        ''' Summary: Mine object model property, applicable to MineID
        ''' <summary>  
        ''' The mine´s numeric ID, unique identifier for the mine object model   
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Private m_MineID As Integer
        Public Property MineID() As Integer
            Get
                Return m_MineID
            End Get
            Set(ByVal value As Integer)
                If m_MineID = value Then
                    Return
                End If
                m_MineID = value
                OnPropertyChanged(PI_MINEID)
            End Set
        End Property
        Public Const PI_MINEID As String = "MineID"

        '''--------------------------------------------------------------------------------
        ''' Summary: Mine object model property, applicable to MineName
        ''' <summary>  
        ''' The mine´s name, unique identifier for the mine object model   
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Private m_Name As String
        Public Shadows Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                ' String.Compare here is case-sensitive, so a change of case alone raises
                ' PropertyChanged. Equals, however, ignores case, so such a change does not make
                ' IsDirty return True. Two Nothing values compare as equal and do not raise the
                ' event.
                If String.Compare(m_Name, value) = 0 Then
                    Return
                End If
                m_Name = value
                OnPropertyChanged(PI_NAME)
            End Set
        End Property
        Public Const PI_NAME As String = "Name"

        Private m_Address As String
        Public Property Address() As String
            Get
                Return m_Address
            End Get
            Set(ByVal Value As String)
                If String.Compare(m_Address, Value) = 0 Then
                    Return
                End If
                m_Address = Value
                OnPropertyChanged(PI_ADDRESS)
            End Set
        End Property
        Public Const PI_ADDRESS As String = "Address"

        Private m_City As String
        Public Property City() As String
            Get
                Return m_City
            End Get
            Set(ByVal Value As String)
                If String.Compare(m_City, Value) = 0 Then
                    Return
                End If
                m_City = Value
                OnPropertyChanged(PI_CITY)
            End Set
        End Property
        Public Const PI_CITY As String = "City"

        Private m_Province As String
        Public Property Province() As String
            Get
                Return m_Province
            End Get
            Set(ByVal Value As String)
                If String.Compare(m_Province, Value) = 0 Then
                    Return
                End If
                m_Province = Value
                OnPropertyChanged(PI_PROVINCE)
            End Set
        End Property
        Public Const PI_PROVINCE As String = "Province"

        Private m_Country As String
        Public Property Country() As String
            Get
                Return m_Country
            End Get
            Set(ByVal Value As String)
                If String.Compare(m_Country, Value) = 0 Then
                    Return
                End If
                m_Country = Value
                OnPropertyChanged(PI_COUNTRY)
            End Set
        End Property
        Public Const PI_COUNTRY As String = "Country"

        Private m_PostalCode As String
        Public Property PostalCode() As String
            Get
                Return m_PostalCode
            End Get
            Set(ByVal Value As String)
                If String.Compare(m_PostalCode, Value) = 0 Then
                    Return
                End If
                m_PostalCode = Value
                OnPropertyChanged(PI_POSTALCODE)
            End Set
        End Property
        Public Const PI_POSTALCODE As String = "PostalCode"

#End Region
#Region " Public Methods "

        '''--------------------------------------------------------------------------------
        ''' Summary: Mine object model method, applicable to ToString
        ''' <summary>  
        ''' Provides a string representation of the mine
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Public Overloads Overrides Function ToString() As String
            ' A Nothing Name formats as an empty string, so this never returns Nothing.
            Return String.Format("{0}", Name)
        End Function


#End Region


        ''' <summary>
        ''' The ICoreEntity identity is the mine's Name, so setting ID goes through the Name setter
        ''' and raises its PropertyChanged.
        ''' </summary>
        Public Property ID() As String Implements Interfaces.ICoreEntity.ID
            Get
                Return Name
            End Get
            Set(ByVal value As String)
                Name = value
            End Set
        End Property

        Public ReadOnly Property UniqueID() As Integer Implements Interfaces.IUnique.UniqueID
            Get
                ' The IUnique integer key is MineID, not a value derived from GUID.
                Return MineID
            End Get
        End Property

        Public Sub SetUniqueID(ByVal [value] As Integer) Implements Interfaces.IModifyUnique.SetUniqueID
            ' Goes through the MineID property, so PropertyChanged is raised only when the ID
            ' actually changes.
            MineID = value
        End Sub


#Region "Dirty Elements"

        '''--------------------------------------------------------------------------------
        ''' Summary: Mine object model method,
        ''' <summary>  
        ''' Returns true if the mine differs from the snapshot taken by Reset
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
            ' m_Snapshot is typed Mine, so this calls the IEquatable overload. Before the first
            ' Reset the snapshot is Nothing, and that overload returns False, so a never-reset
            ' mine always reports dirty. Because MineID, ActiveLocation and GUID are not compared,
            ' changing only those leaves the mine clean.
            Return Not Equals(m_Snapshot)
        End Function

        '''--------------------------------------------------------------------------------
        ''' Summary: 
        ''' <summary>  
        ''' Basically takes a snapshot of the current object 
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Public Sub Reset() Implements Interfaces.IDirty.Reset
            ' The snapshot is a full serialized copy, so later changes to the live lists or their
            ' items do not reach it.
            m_Snapshot = Me.Clone
        End Sub

        '''--------------------------------------------------------------------------------
        ''' Summary:
        ''' <summary>  
        ''' Reverts the object to the snapshot
        ''' </summary>
        '''--------------------------------------------------------------------------------
        Public Sub Revert() Implements Interfaces.IDirty.Revert
            ' Copies the snapshot's property values onto this instance through the shared
            ' Reflection helper.
            Reflection.CopyProperties(m_Snapshot, Me)
        End Sub

#End Region

        Private m_Snapshot As Mine


        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub


#Region "IEquatable(of Mine)"
        Public Overloads Function Equals(ByVal other As Mine) As Boolean Implements System.IEquatable(Of Mine).Equals
            If other Is Nothing Then Return False
            If Me Is other Then Return True

            ' Current culture, ignoring case: "Main St" and "MAIN ST" count as the same address.
            Dim comparison As System.StringComparison = StringComparison.CurrentCultureIgnoreCase

            ' The text comparison covers only these six strings plus PostalCode. MineID,
            ' ActiveLocation and GUID take no part in equality.
            If Not (String.Compare(Name, other.Name, comparison) = 0 AndAlso _
             String.Compare(Address, other.Address, comparison) = 0 AndAlso _
             String.Compare(City, other.City, comparison) = 0 AndAlso _
             String.Compare(Province, other.Province, comparison) = 0 AndAlso _
             String.Compare(Country, other.Country, comparison) = 0) Then Return False

            Dim coreequals As Boolean = (String.Compare(PostalCode, other.PostalCode, comparison) = 0)
            If Not coreequals Then Return False

            ' List contents are compared by the shared SequenceUtils helper only after every
            ' string field has matched.
            If Not SequenceUtils.AreEnumerablesEqual(Of MineContact)(Contacts, other.Contacts) Then Return False
            If Not SequenceUtils.AreEnumerablesEqual(Of MineLocation)(Locations, other.Locations) Then Return False

            Return True
        End Function
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False

            If TypeOf obj Is Mine Then
                Return Equals(CType(obj, Mine))
            End If
            Return False
        End Function
#End Region

        ''' <summary>
        ''' Built from the same values that Equals compares, using case-insensitive string hashes to
        ''' match its case-insensitive comparison.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim val As Integer = 0

            If Contacts IsNot Nothing Then val = val Xor Contacts.Count
            ' Shifting the location count keeps it apart from the contact count in the hash. With
            ' 2 contacts and 3 locations, val = 2 Xor (3 << 8) = 2 Xor 768 = 770.
            If Locations IsNot Nothing Then val = val Xor (Locations.Count << 8)

            Return val Xor _
                StringUtils.IgnoreCaseHash(Name) Xor _
                StringUtils.IgnoreCaseHash(Address) Xor _
                StringUtils.IgnoreCaseHash(City) Xor _
                StringUtils.IgnoreCaseHash(Province) Xor _
                StringUtils.IgnoreCaseHash(Country) Xor _
                StringUtils.IgnoreCaseHash(PostalCode)
        End Function

        Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
            ' Lets ICloneable callers receive the same serialized copy that the typed Clone
            ' returns.
            Return Clone()
        End Function

        Public Shadows Function Clone() As Mine
            Dim outputStream As System.IO.MemoryStream = Nothing
            outputStream = New System.IO.MemoryStream
            ' Serializes with the current release version, so the copy passes through exactly the
            ' same Write/Read path used for storage.
            Write(outputStream, iRing.Aegis.Base.Version.Current)
            ' The stream must be rewound before reading, or the constructor would start reading at
            ' the end of the written data.
            outputStream.Seek(0, SeekOrigin.Begin)
            ' The stream's version 3 GUID overwrites the new GUID made by the constructor, so the
            ' copy keeps the source's GUID.
            Return New Mine(outputStream, True)
        End Function

#Region "IStreamable Implementation"
        Public Sub New()
            ' Every new mine starts with a fresh GUID and empty, non-Nothing lists. The string
            ' fields stay Nothing until they are set.
            m_GUID = System.Guid.NewGuid().ToString()
            m_Contacts = New List(Of MineContact)
            m_Locations = New List(Of MineLocation)
        End Sub

        ''' <summary>
        ''' Reads the Mine from the stream as Read does. isClone is True for the copy made by Clone.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
            ' Runs the default setup first, so any field the stream's version does not contain
            ' keeps its default value.
            Me.New()
            Read(inputStream)
        End Sub

        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements Interfaces.IStreamable.Read
            Dim version As Integer

            ' Assigning through the properties with new lists raises PropertyChanged for both, and
            ' leaves the lists empty when the stream holds a count of 0.
            Locations = New List(Of MineLocation)
            Contacts = New List(Of MineContact)

            ''Defines the binary reader as a new binary reader object
            Dim bin As New System.IO.BinaryReader(inputStream)
            ''Finds the version number within the binary from the input stream
            version = bin.ReadInt32()
            ''Checks the version number against the class's version number.
            VersionHelpers.CheckVersion(CURRENT_VERSION, version, Me.GetType.Name)
            With bin
                If version >= 1 Then
                    '' Read in member variable declarations here.
                    m_MineID = .ReadInt32()
                    m_Name = .ReadString()
                    m_Address = .ReadString()
                    m_City = .ReadString()
                    m_Province = .ReadString()
                    m_Country = .ReadString()
                    m_PostalCode = .ReadString()

                    ' Written by Write as 0 for a Nothing or empty list, so a Nothing list reads
                    ' back as empty.
                    Dim count As Integer = bin.ReadInt32
                    If count > 0 Then
                        m_Contacts = New List(Of MineContact)
                        For n As Integer = 0 To count - 1
                            ' Each contact reads its own block straight from the same underlying
                            ' stream, continuing where this reader stopped.
                            Dim MineContact As MineContact = New MineContact(inputStream)
                            If MineContact IsNot Nothing Then
                                ' Giving each loaded item a snapshot equal to its loaded state
                                ' means it reports clean right after loading.
                                MineContact.Reset()
                                m_Contacts.Add(MineContact)
                            End If
                        Next
                    End If

                    count = bin.ReadInt32
                    If count > 0 Then
                        m_Locations = New List(Of MineLocation)
                        For n As Integer = 0 To count - 1
                            Dim MineLocation As MineLocation = New MineLocation(inputStream)
                            If MineLocation IsNot Nothing Then
                                MineLocation.Reset()
                                ' Adds through the property getter, which returns the list just
                                ' assigned to m_Locations.
                                Locations.Add(MineLocation)
                            End If
                        Next
                    End If
                End If
                If version >= 2 Then
                    ' Version 2 and later write a flag before the active location; when it is
                    ' False, no location data follows.
                    If .ReadBoolean Then
                        ' The active location is read as a separate object, not as a reference
                        ' into Locations, and unlike the list items it does not get a Reset.
                        m_ActiveLocation = New MineLocation(inputStream)
                    End If
                End If
                If version >= 3 Then
                    ' Streams older than version 3 have no GUID, so the instance keeps the GUID it
                    ' already had.
                    m_GUID = .ReadString()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Always writes CURRENT_VERSION, whatever release version is passed; saveAsReleaseVersion
        ''' is handed on only to the contacts and locations.
        ''' </summary>
        Public Sub Write(ByVal outputStream As System.IO.Stream, _
            ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Interfaces.IStreamable.Write
            Dim binWriter As System.IO.BinaryWriter

            binWriter = New System.IO.BinaryWriter(outputStream)
            ''Writes the version number of the class.
            binWriter.Write(CURRENT_VERSION)
            With binWriter
                .Write(m_MineID)
                ' Each string field must be non-Nothing at this point, because
                ' BinaryWriter.Write(String) throws ArgumentNullException on Nothing.
                .Write(m_Name)
                .Write(m_Address)
                .Write(m_City)
                .Write(m_Province)
                .Write(m_Country)
                .Write(m_PostalCode)

                ' A Nothing list and an empty list are both written as a count of 0, and Read
                ' turns either one back into an empty list.
                If m_Contacts Is Nothing OrElse m_Contacts.Count = 0 Then
                    binWriter.Write(0)
                Else
                    binWriter.Write(m_Contacts.Count)

                    For Each MineContact As MineContact In m_Contacts
                        ' Each item writes to the same stream right after its count, in list
                        ' order, matching Read's loop.
                        MineContact.Write(outputStream, saveAsReleaseVersion)
                    Next
                End If

                If m_Locations Is Nothing OrElse m_Locations.Count = 0 Then
                    binWriter.Write(0)
                Else
                    binWriter.Write(m_Locations.Count)

                    For Each MineLocation As MineLocation In m_Locations
                        MineLocation.Write(outputStream, saveAsReleaseVersion)
                    Next
                End If

                ' The presence flag comes first so Read knows whether an active location follows.
                ' This keeps the stream readable when there is none.
                .Write(m_ActiveLocation IsNot Nothing)
                If m_ActiveLocation IsNot Nothing Then m_ActiveLocation.Write(outputStream, saveAsReleaseVersion)
                ' The GUID is written last, matching the version 3 block that Read handles last.
                .Write(m_GUID)
            End With
        End Sub

#End Region


    End Class ' Mine

End Namespace
