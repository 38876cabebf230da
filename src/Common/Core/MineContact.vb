' Holds one contact's name, title, phone, mobile, fax and email, linked to a Mine by reference,
' and raises PropertyChanged whenever a setter actually changes a value. Change tracking works by
' snapshot: Reset stores a clone, IsDirty compares the current values with it through Equals, and
' Revert copies the snapshot back. Cloning goes through the binary format, so Write and Read must
' keep the same field order. Equality, hashing and dirtiness look only at the six text fields,
' never at the numeric ID, the GUID or the Mine.
Imports uCore = ZaltaLor.Common.Core
Imports iBase = iRing.Utilities
Imports iSerial = iRing.Utilities.Serialization
Imports iReading = iRing.Utilities.Serialization.Binary.Reading
Imports iWriting = iRing.Utilities.Serialization.Binary.Writing
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Core
    ''' <summary>
    ''' Represents MineContact
    ''' </summary>
    Partial Public Class MineContact
        Implements uCore.Interfaces.IDirty, System.ComponentModel.INotifyPropertyChanged, System.IEquatable(Of MineContact), uCore.Interfaces.IStreamable, System.ICloneable, uCore.Interfaces.ICoreEntity, uCore.Interfaces.IUnique, uCore.Interfaces.IModifyUnique
#Region "Constants"
        ''' <summary>
        ''' Format number written first by Write; version 1 streams carry the ID and the six
        ''' strings, and version 2 adds the GUID after them.
        ''' </summary>
        Private Const VERSION As Integer = 2
#End Region

#Region "Members"
        ''' <summary>
        ''' Contains global unique id
        ''' </summary>
        Private _guid As String

        ''' <summary>
        ''' Not written by Write or restored by Read, so a Clone, and therefore the Reset snapshot,
        ''' has no Mine.
        ''' </summary>
        Private _Mine As Mine
        ''' <summary>
        ''' Gets or sets the Mine
        ''' </summary>
        Public Property MineID() As Mine
            Get
                Return _Mine
            End Get
            Set(ByVal Value As Mine)
                ' Compares references, so assigning a different Mine object with identical
                ' contents still raises the change event.
                If _Mine IsNot Value Then
                    _Mine = Value
                    OnPropertyChanged("MineID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each constant matches the text its property passes to OnPropertyChanged, so listeners
        ''' can compare the event's property name against it.
        ''' </summary>
        Public Const PI_MINEID As String = "MineID"
        Private _MineContactID As Integer
        Public Const PI_MINECONTACTID As String = "MineContactID"
        Private _Name As String
        Public Const PI_NAME As String = "Name"
        Private _Title As String
        Public Const PI_TITLE As String = "Title"
        Private _Phone As String
        Public Const PI_PHONE As String = "Phone"
        Private _Mobile As String
        Public Const PI_MOBILE As String = "Mobile"
        Private _Fax As String
        Public Const PI_FAX As String = "Fax"
        Private _Email As String
        Public Const PI_EMAIL As String = "Email"

        ''' <summary>
        ''' Represent starting version of this object
        ''' </summary>
        Private _startingState As MineContact


#End Region

#Region "Public properties"


        ''' <summary>
        ''' Gets or sets the MineContactID
        ''' </summary>
        Public Property MineContactID() As Integer
            Get
                Return _MineContactID
            End Get
            Set(ByVal Value As Integer)
                If _MineContactID <> Value Then
                    _MineContactID = Value
                    OnPropertyChanged("MineContactID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Name
        ''' </summary>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                ' String.Compare here is case-sensitive while Equals ignores case, so changing
                ' "smith" to "Smith" raises PropertyChanged yet IsDirty still reports no change.
                ' Nothing and an empty string compare as different, so swapping one for the other
                ' also raises the event. The other string setters follow the same pattern.
                If Not String.Compare(_Name, Value) = 0 Then
                    _Name = Value
                    OnPropertyChanged("Name")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Title
        ''' </summary>
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal Value As String)
                If Not String.Compare(_Title, Value) = 0 Then
                    _Title = Value
                    OnPropertyChanged("Title")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Phone
        ''' </summary>
        Public Property Phone() As String
            Get
                Return _Phone
            End Get
            Set(ByVal Value As String)
                If Not String.Compare(_Phone, Value) = 0 Then
                    _Phone = Value
                    OnPropertyChanged("Phone")
                End If
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the Mobile
        ''' </summary>
        Public Property Mobile() As String
            Get
                Return _Mobile
            End Get
            Set(ByVal Value As String)
                If Not String.Compare(_Mobile, Value) = 0 Then
                    _Mobile = Value
                    OnPropertyChanged("Mobile")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Fax
        ''' </summary>
        Public Property Fax() As String
            Get
                Return _Fax
            End Get
            Set(ByVal Value As String)
                If Not String.Compare(_Fax, Value) = 0 Then
                    _Fax = Value
                    OnPropertyChanged("Fax")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Email
        ''' </summary>
        Public Property Email() As String
            Get
                Return _Email
            End Get
            Set(ByVal Value As String)
                If Not String.Compare(_Email, Value) = 0 Then
                    _Email = Value
                    OnPropertyChanged("Email")
                End If
            End Set
        End Property
#End Region

#Region "IDirty implementation"
        ''' <summary>
        ''' Check if this instance of model is dirty (different from last version of this object
        ''' </summary>
        ''' <returns>True if this instance is dirty, false otherwise</returns>
        Public Function IsDirty() As Boolean Implements uCore.Interfaces.IDirty.IsDirty
            ' Until Reset has run, _startingState is Nothing, Equals returns False and the object
            ' counts as dirty. Changes to MineContactID, MineID or the GUID never make it dirty
            ' because Equals ignores them.
            Return Not Me.Equals(_startingState)
        End Function

        ''' <summary>
        ''' Reset the dirty state of this object
        ''' </summary>
        Public Sub Reset() Implements uCore.Interfaces.IDirty.Reset
            ' The snapshot is taken through Clone, so Reset has the same preconditions as Write,
            ' including string fields that are not Nothing.
            _startingState = Me.Clone
        End Sub

        ''' <summary>
        ''' Revert all changes to this object (returns it to it's starting state
        ''' </summary>
        Public Sub Revert() Implements uCore.Interfaces.IDirty.Revert
            ' Depends on a snapshot taken earlier by Reset; values flow from that snapshot into
            ' this instance.
            Reflection.CopyProperties(_startingState, Me)
        End Sub
#End Region

#Region "IUnique implementation"
        ''' <summary>
        ''' Gets unique identifier
        ''' </summary>
        Public Property ID As String Implements uCore.Interfaces.ICoreEntity.ID
            Get
                ' ID is an alias for Name, so setting ID raises PropertyChanged with "Name" and
                ' can change equality and dirtiness.
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property
#End Region

#Region "IModifyUnique implementation"
        ''' <summary>
        ''' Gets UniqueID
        ''' </summary>
        Public ReadOnly Property UniqueID() As Integer Implements uCore.Interfaces.IUnique.UniqueID
            Get
                ' Alias for MineContactID; SetUniqueID goes through the same property setter, so a
                ' real change raises PropertyChanged for "MineContactID".
                Return MineContactID
            End Get
        End Property

        ''' <summary>
        ''' Sets UniqueID
        ''' </summary>
        Public Sub SetUniqueID(ByVal value As Integer) Implements uCore.Interfaces.IModifyUnique.SetUniqueID
            MineContactID = value
        End Sub

        ''' <summary>
        ''' Global unique identifier
        ''' </summary>
        Public ReadOnly Property GUID() As String Implements uCore.Interfaces.IUnique.GUID
            Get
                ' Created by the parameterless constructor and replaced by Read when the stream is
                ' version 2 or later.
                Return _guid
            End Get
        End Property
#End Region

#Region "INotifyPropertyChanged implementation"
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Called only from setters that detected a change; Read assigns backing fields directly,
        ''' so loading from a stream raises no events.
        ''' </summary>
        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
#End Region 'Implement INotifyPropertyChanged

#Region "IEquatable implementation, Equals override"
        ''' <summary>
        ''' IEquatable(Of MineContact) implementation
        ''' </summary>
        Public Overloads Function Equals(ByVal other As MineContact) As Boolean Implements IEquatable(Of MineContact).Equals
            Dim returnValue As Boolean

            If (Not other Is Nothing) Then
                ' The same instance is equal to itself without comparing any fields.
                If Me Is other Then
                    returnValue = True
                Else

                    Dim compareType As StringComparison = StringComparison.CurrentCultureIgnoreCase
                    Return (String.Compare(Me.Name, other.Name, compareType) = 0 AndAlso
                            String.Compare(Me.Title, other.Title, compareType) = 0 AndAlso
                            String.Compare(Me.Phone, other.Phone, compareType) = 0 AndAlso
                            String.Compare(Me.Mobile, other.Mobile, compareType) = 0 AndAlso
                            String.Compare(Me.Fax, other.Fax, compareType) = 0 AndAlso
                            String.Compare(Me.Email, other.Email, compareType) = 0)
                End If
            Else
                returnValue = False
            End If

            Return returnValue
        End Function
        ''' <summary>
        ''' Override of Object.Equals; calls Equals(other as MineContact).
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As [Object]) As Boolean
            If (obj Is Nothing) Then
                Return False
            End If

            ' Any object that is not a MineContact yields False.
            Dim temp As MineContact = TryCast(obj, MineContact)
            If Not temp Is Nothing Then
                Return Equals(temp)
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' Override of Object.GetHashCode; combines the hash codes of the contact's values.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            ' XOR of case-insensitive per-field hashes, so values equal under Equals hash alike.
            ' XOR ignores order: swapping the Phone and Fax values gives the same hash, and two
            ' fields holding identical text cancel each other out.
            Return StringUtils.IgnoreCaseHash(Name) Xor StringUtils.IgnoreCaseHash(Title) Xor StringUtils.IgnoreCaseHash(Phone) Xor _
                StringUtils.IgnoreCaseHash(Mobile) Xor StringUtils.IgnoreCaseHash(Fax) Xor StringUtils.IgnoreCaseHash(Email)
        End Function

#End Region

#Region "ICloneable implementation"
        Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
            ' Returns the same copy as the typed Clone.
            Return Clone()
        End Function

        Public Overloads Function Clone() As MineContact
            Dim retVal As MineContact = Nothing

            ' Round-trips through memory: Write serializes this object, the stream is rewound, and
            ' the reading constructor fills a new instance. The copy gets this object's ID, text
            ' fields and GUID, but no Mine and no Reset snapshot, so the copy itself reports
            ' dirty.
            Dim stream As New System.IO.MemoryStream()
            Dim releaseVersion As iRing.Aegis.Base.Version = CType(1000, iRing.Aegis.Base.Version)
            Write(stream, releaseVersion)
            ' Without rewinding, reading would start past the written data and hit the end of the
            ' stream.
            stream.Seek(0, IO.SeekOrigin.Begin)
            retVal = New MineContact(stream, True)

            Return retVal
        End Function
#End Region

#Region "IStreamable implementation"
        Public Sub New()
            ' Each new instance gets a fresh GUID. The stream constructor calls this first, so
            ' version 1 data, which holds no GUID, still leaves one in place.
            _guid = System.Guid.NewGuid().ToString()
        End Sub

        ''' <summary>
        ''' Reads the MineContact from the stream as Read does. isClone is True for the copy made by Clone.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
            Me.New()
            ' Reads from the stream's current position, so the caller must place it at the version
            ' number.
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' Reads object from stream
        ''' </summary>
        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements uCore.Interfaces.IStreamable.Read
            ' The reader is not disposed, so the caller's stream stays open and ends positioned
            ' after the last field read.
            Dim reader As New System.IO.BinaryReader(inputStream)
            Dim streamVersion As Integer = reader.ReadInt32()
            ' The stored version is checked against VERSION before any field is read.
            VersionHelpers.CheckVersion(MineContact.VERSION, streamVersion, Me.GetType().Name)
            With reader
                If streamVersion >= 1 Then
                    ' Field order must match Write exactly; the strings use the length-prefixed
                    ' form that BinaryWriter produces.
                    _MineContactID = .ReadInt32()
                    _Name = .ReadString()
                    _Title = .ReadString()
                    _Phone = .ReadString()
                    _Mobile = .ReadString()
                    _Fax = .ReadString()
                    _Email = .ReadString()

                End If

                If streamVersion >= 2 Then
                    ' Version 1 streams stop before this field and keep the GUID made by the
                    ' constructor.
                    _guid = .ReadString()
                End If
            End With
        End Sub

        ''' <summary>
        ''' Writes object to stream
        ''' </summary>
        Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements uCore.Interfaces.IStreamable.Write
            ' The writer is not disposed, so the caller's stream stays open for further use, such
            ' as the rewind in Clone.
            Dim writer As New System.IO.BinaryWriter(outputStream)
            ' Always stamps the current VERSION, so an object loaded from version 1 data is saved
            ' as version 2 with its constructor-made GUID.
            writer.Write(MineContact.VERSION)
            With writer
                ' BinaryWriter.Write(String) rejects Nothing, so every string field and the GUID
                ' must hold a value before Write, Clone or Reset runs. An empty string is
                ' accepted.
                .Write(_MineContactID)
                .Write(_Name)
                .Write(_Title)
                .Write(_Phone)
                .Write(_Mobile)
                .Write(_Fax)
                .Write(_Email)

                ' Written last, matching the version 2 branch at the end of Read.
                .Write(_guid)
            End With
        End Sub
#End Region

    End Class
End Namespace
