' Holds one set of ring-generation settings, such as the slot pattern, explosive, plug distance,
' charge, collar and inert-deck lengths, and contact and offset options, and starts them at the
' defaults set on their fields. Each setter stores its value and raises PropertyChanged only when
' the value really changes, so bound views refresh once per actual edit. A shared constructor
' checks the type's license before any instance can be built. Clone copies an instance by calling
' writeToStream into a MemoryStream, rewinding it and handing it to the stream constructor, so the
' write must finish before the read begins.
Imports System.ComponentModel
Imports System.IO
Imports ZaltaLor.Common.Core
Imports iRing.Aegis.Base


Namespace RingGeneration

    <LicenseProvider(GetType(LicenseProviderBase))>
    Partial Public Class SlotParameters
        Implements INotifyPropertyChanged, ICloneable

#Region "Constants"
        ''' <summary>
        ''' These strings are the property names carried in PropertyChangedEventArgs, and
        ''' subscribers match on them, so changing one changes what listeners receive. Some setters
        ''' pass an equal literal string instead of the constant, so both places must stay in step.
        ''' </summary>
        Public Const SLOT_PATTERN_PROPERTY_IDENTIFIER = "SlotPattern"
        Public Const EXPLOSIVE_PROPERTY_IDENTIFIER = "Explosive"
        Public Const PLUG_DISTANCE_PROPERTY_IDENTIFIER = "PlugDistance"
        Public Const MIN_CHARGE_LENGTH_PROPERTY_IDENTIFIER = "MinChargeLength"
        Public Const MIN_COLLAR_LENGTH_PROPERTY_IDENTIFIER = "MinCollarLength"
        Public Const ADD_INERT_DECKS_PROPERTY_IDENTIFIER = "AddInertDecks"
        Public Const MAXIMUM_CHARGE_LENGTH_PROPERTY_IDENTIFIER = "MaximumChargeLength"
        Public Const MINIMUM_INERT_DECK_LENGTH_PROPERTY_IDENTIFIER = "MinimumInertDeckLength"
        Public Const IGNORE_CONTACTS_PROPERTY_IDENTIFIER = "IgnoreContacts"
        Public Const MAXIMUM_LENGTH_PROPERTY_IDENTIFIER = "MaximumLength"
        Public Const USE_MAXIMUM_LENGTH_PROPERTY_IDENTIFIER = "UseMaximumLength"
        Public Const EXTEND_TO_BREAKTHROUGH_PROPERTY_IDENTIFIER = "ExtendToBreakthrough"
        Public Const OFFSET_TO_CONTACT_PROPERTY_IDENTIFIER = "OffsetToContact"
        ''' <summary>
        ''' Sent by the UseTrueOffset setter as the changed property's name.
        ''' </summary>
        Public Const PI_USE_TRUE_OFFSET = "UseTrueOffset"
#End Region

        ''' <summary>
        ''' Format version, set to 4 by the parameterless constructor and used by the stream methods
        ''' below.
        ''' </summary>
        Private m_VersionNumber As Integer

#Region "Constructors"
        ''' <summary>
        ''' Runs once per type, before first use. If the LicenseProviderBase provider refuses,
        ''' LicenseManager.Validate throws, and any later use of the type then fails with a
        ''' TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(SlotParameters))
        End Sub

        ''' <summary>
        ''' Only the version is set here; every other setting keeps its field initializer, for
        ''' example PlugDistance 0.75, MaximumChargeLength 2 and AddInertDecks True.
        ''' </summary>
        Public Sub New()
            m_VersionNumber = 4
        End Sub

        ''' <summary>
        ''' Chains to New() first, so the version and all defaults are in place before
        ''' readFromStream runs. Any field that the read does not assign keeps its default.
        ''' </summary>
        Public Sub New(inputStream As Stream)
            Me.New()
            readFromStream(inputStream)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Stays Nothing until assigned.
        ''' </summary>
        Private mSlotPattern As SlotPattern
        Public Property SlotPattern As SlotPattern
            Get
                Return mSlotPattern
            End Get
            Set(value As SlotPattern)
                ' This is a reference comparison. Assigning the same instance again raises
                ' nothing, but a different instance with equal contents still raises the event.
                If mSlotPattern Is value Then Return
                mSlotPattern = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(SLOT_PATTERN_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Private mExplosive As Explosive
        Public Property Explosive As Explosive
            Get
                Return mExplosive
            End Get
            Set(value As Explosive)
                ' Uses the same reference-equality rule as SlotPattern.
                If mExplosive Is value Then Return
                mExplosive = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(EXPLOSIVE_PROPERTY_IDENTIFIER))
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0.75.
        ''' </summary>
        Private mPlugDistance As Double = 0.75
        Public Property PlugDistance As Double
            Get
                Return mPlugDistance
            End Get
            Set(value As Double)
                ' Double equality decides whether anything changes. Assigning the current value is
                ' silent, but NaN never equals itself, so assigning NaN raises the event every
                ' time.
                If mPlugDistance = value Then Return
                mPlugDistance = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PlugDistance"))
            End Set
        End Property

        Private mMinChargeLength As Double = 0.0
        Public Property MinChargeLength As Double
            Get
                Return mMinChargeLength
            End Get
            Set(value As Double)
                If mMinChargeLength = value Then Return
                mMinChargeLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MinChargeLength"))
            End Set
        End Property

        Private mMinCollarLength As Double = 0.0
        Public Property MinCollarLength As Double
            Get
                Return mMinCollarLength
            End Get
            Set(value As Double)
                If mMinCollarLength = value Then Return
                mMinCollarLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MinCollarLength"))
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True, like IgnoreContacts, UseMaximumLength and UseTrueOffset.
        ''' </summary>
        Private mAddInertDecks As Boolean = True
        Public Property AddInertDecks As Boolean
            Get
                Return mAddInertDecks
            End Get
            Set(value As Boolean)
                If mAddInertDecks = value Then Return
                mAddInertDecks = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AddInertDecks"))
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 2, the same as MinimumInertDeckLength.
        ''' </summary>
        Private mMaximumChargeLength As Double = 2
        Public Property MaximumChargeLength As Double
            Get
                Return mMaximumChargeLength
            End Get
            Set(value As Double)
                If mMaximumChargeLength = value Then Return
                mMaximumChargeLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaximumChargeLength"))
            End Set
        End Property

        Private mMinimumInertDeckLength As Double = 2
        Public Property MinimumInertDeckLength As Double
            Get
                Return mMinimumInertDeckLength
            End Get
            Set(value As Double)
                If mMinimumInertDeckLength = value Then Return
                mMinimumInertDeckLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MinimumInertDeckLength"))
            End Set
        End Property

        Private mIgnoreContacts As Boolean = True
        Public Property IgnoreContacts As Boolean
            Get
                Return mIgnoreContacts
            End Get
            Set(value As Boolean)
                If mIgnoreContacts = value Then Return
                mIgnoreContacts = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(IGNORE_CONTACTS_PROPERTY_IDENTIFIER))
            End Set
        End Property

        ''' <summary>
        ''' Starts as True, while MaximumLength starts at 0.0.
        ''' </summary>
        Private mUseMaximumLength As Boolean = True
        Public Property UseMaximumLength As Boolean
            Get
                Return mUseMaximumLength
            End Get
            Set(value As Boolean)
                If mUseMaximumLength = value Then Return
                mUseMaximumLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(USE_MAXIMUM_LENGTH_PROPERTY_IDENTIFIER))
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 0.0 even though UseMaximumLength starts True.
        ''' </summary>
        Private mMaximumLength As Double = 0.0
        Public Property MaximumLength As Double
            Get
                Return mMaximumLength
            End Get
            Set(value As Double)
                If mMaximumLength = value Then Return
                mMaximumLength = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(MAXIMUM_LENGTH_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Private mExtendToBreakthrough As Boolean = False
        Public Property ExtendToBreakthrough As Boolean
            Get
                Return mExtendToBreakthrough
            End Get
            Set(value As Boolean)
                If mExtendToBreakthrough = value Then Return
                mExtendToBreakthrough = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(EXTEND_TO_BREAKTHROUGH_PROPERTY_IDENTIFIER))
            End Set
        End Property

        Private mOffsetToContact As Double = 0.0
        Public Property OffsetToContact As Double
            Get
                Return mOffsetToContact
            End Get
            Set(value As Double)
                If mOffsetToContact = value Then Return
                mOffsetToContact = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(OFFSET_TO_CONTACT_PROPERTY_IDENTIFIER))
            End Set
        End Property


        ''' <summary>
        ''' Defaults to True, and its setter names the change with PI_USE_TRUE_OFFSET.
        ''' </summary>
        Private mUseTrueOffset As Boolean = True

        Public Property UseTrueOffset As Boolean
            Get
                Return mUseTrueOffset
            End Get
            Set(value As Boolean)
                If mUseTrueOffset = value Then Return
                mUseTrueOffset = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PI_USE_TRUE_OFFSET))
            End Set
        End Property

#End Region


#Region "Serialization"

        ''' <summary>
        ''' Called only from the stream constructor, after the defaults are already set.
        ''' </summary>
        Private Sub readFromStream(inputStream As Stream)
            Dim myReader As BinaryReader

            Dim myVersion As Integer
            Dim slotPatternNotNull As Boolean
            Dim slotExplosiveNotNull As Boolean

            If Not True Then
                myReader = New BinaryReader(inputStream)

                myVersion = myReader.ReadInt32
                iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(m_VersionNumber, myVersion, Me.GetType.Name)
                slotPatternNotNull = myReader.ReadBoolean
                If slotPatternNotNull Then mSlotPattern = New SlotPattern(inputStream)
                slotExplosiveNotNull = myReader.ReadBoolean
                If slotExplosiveNotNull Then mExplosive = New Explosive(inputStream)
                mPlugDistance = myReader.ReadDouble

                mMinChargeLength = myReader.ReadDouble
                mMinCollarLength = myReader.ReadDouble
                mAddInertDecks = myReader.ReadBoolean()
                mMaximumChargeLength = myReader.ReadDouble()
                mMinimumInertDeckLength = myReader.ReadDouble()
                mIgnoreContacts = myReader.ReadBoolean()
                mUseMaximumLength = myReader.ReadBoolean()
                mMaximumLength = myReader.ReadDouble()
                If myVersion >= 2 Then
                    mExtendToBreakthrough = myReader.ReadBoolean()
                End If
                If myVersion < 3 Then Exit Sub
                mOffsetToContact = myReader.ReadDouble()
                If myVersion < 4 Then Exit Sub
                mUseTrueOffset = myReader.ReadBoolean()
            End If

        End Sub

        ''' <summary>
        ''' Public, and also used by Clone with a MemoryStream as the target.
        ''' </summary>
        Public Sub writeToStream(outputStream As Stream, saveAsReleaseVersion As Version)

            Dim myWriter As BinaryWriter


            If Not True Then
                myWriter = New BinaryWriter(outputStream)
                myWriter.Write(m_VersionNumber)

                'write slotPattern
                myWriter.Write(mSlotPattern IsNot Nothing)
                myWriter.Flush()
                If mSlotPattern IsNot Nothing Then mSlotPattern.Write(outputStream, saveAsReleaseVersion)

                myWriter.Write(mExplosive IsNot Nothing)
                myWriter.Flush()
                If mExplosive IsNot Nothing Then mExplosive.Write(outputStream, saveAsReleaseVersion)
                myWriter.Write(mPlugDistance)
                myWriter.Write(mMinChargeLength)
                myWriter.Write(mMinCollarLength)
                myWriter.Write(mAddInertDecks)
                myWriter.Write(mMaximumChargeLength)
                myWriter.Write(mMinimumInertDeckLength)
                myWriter.Write(mIgnoreContacts)
                myWriter.Write(mUseMaximumLength)
                myWriter.Write(mMaximumLength)
                myWriter.Write(mExtendToBreakthrough)
                myWriter.Write(mOffsetToContact)
                myWriter.Write(mUseTrueOffset)

            End If
        End Sub

#End Region


#Region "INotifyPropertyChanged Members"

        ''' <summary>
        ''' Each setter raises this after it updates its backing field, so a handler that reads the
        ''' property gets the new value.
        ''' </summary>
        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "ICloneable Members"

        ''' <summary>
        ''' The copy is a new object built by the stream constructor, so it starts with its own
        ''' PropertyChanged event and none of the source's handlers.
        ''' </summary>
        Public Function Clone() As SlotParameters
            Dim myMemoryStream As MemoryStream

            Clone = Nothing
            myMemoryStream = New MemoryStream

            writeToStream(myMemoryStream, CType(1000, Version))
            ' Rewinds to position 0 so the stream constructor reads from the start of what was
            ' just written. Without this the reader would start at the end of the stream.
            myMemoryStream.Seek(0, SeekOrigin.Begin)
            Clone = New SlotParameters(myMemoryStream)

            Return Clone
        End Function

        ''' <summary>
        ''' The ICloneable form returns Object and hands off to the typed Clone, so both entry
        ''' points give the same kind of copy.
        ''' </summary>
        Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
            Return Me.Clone()
        End Function

#End Region

    End Class

End Namespace
