' Describes a drill rig's body, mast, rotation and dump limits, rod and hole-size capacity and
' optional fixed pivots, and turns that description into the shapes ring generation works with: a
' mast outline, a pivoting region and a placement boundary. Each property setter raises
' PropertyChanged only when the stored value actually changes. Read and Write share one binary
' layout that must stay in step field by field. Clone writes the rig to a memory stream and reads
' a new instance back, and the dirty tracking is built on Clone and Equals. Call Reset after
' loading or saving so that IsDirty and Revert have a snapshot to compare against and restore
' from.
Imports System.ComponentModel
Imports iRing.Utilities.Serialization
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.RingGeneration

Namespace Common.Core
    Partial Public Class DrillRig
        Implements INotifyPropertyChanged, IDirty, IEquatable(Of DrillRig), IStreamable, ICloneable, ICoreEntity, IUnique, IModifyUnique

#Region "Private Fields" 'SqlIgnore

        ''' <summary>
        ''' Tolerance used by the hole diameter checks: a rig hole diameter matches a pattern
        ''' diameter when the two differ by at most this amount.
        ''' </summary>
        Private _rodOffset As Double    '                  'SqlNotNull

        ''' <summary>
        ''' The parameterless constructor fills this with a fresh value, and Read replaces it with
        ''' the stored one, so a clone keeps the original's identifier. It is exposed read-only
        ''' through GUID.
        ''' </summary>
        Private _guid As String    '                  'SqlUnique

        'SqlDBSchema(Version=4) disabled in version 3 (ID Changed to int to automatically increment)
        Private _drillrigid As Integer 'SqlNotNull

        'SqlDBSchema(Version=4)
        Private _name As String '                       'SqlUnique 'SqlNotNull
        'Removed as unique in v4

        'SqlDBSchema(Version=4)
        Private _manufacturer As String   '                        'SqlNotNull

        'SqlDBSchema(Version=4)
        Private _width As Double

        'SqlDBSchema(Version=4)
        Private _height As Double

        'SqlDBSchema(Version=5) 'Not yet exists in server: intersectionHoleMachine
        Private _length As Double

        ''' <summary>
        ''' PivotPointHeight splits the rig Height in RetrieveDrillRigBoundary. PivotPlaneDistance
        ''' is stored, compared and streamed along with the other fields.
        ''' </summary>
        Private _pivotPointHeight As Double
        Private _pivotPlaneDistance As Double

        'Mast with rock drill
        Private _mastLength As Double
        ''' <summary>
        ''' Together with MastLength, these fix the four corners built by ConstructMastOutline.
        ''' </summary>
        Private _mastWidth As Double
        Private _mastRockDrillLength As Double
        Private _mastPivotOffset As Double

        'Mast without rock drill
        Private _leftWallOffset As Double
        ''' <summary>
        ''' The wall offsets feed both the placement boundary and the pivot region, and the pivot
        ''' region may raise them to minimums given by the caller.
        ''' </summary>
        Private _rightWallOffset As Double

        'Angular convention for main rotation
        Private _rotationAngularConvention As Classes.AngularConverter

        ''' <summary>
        ''' Both constructors and Read create default converters, but a setter may still store
        ''' Nothing. Equals and Write both allow for that.
        ''' </summary>
        Private _dumpAngularConvention As Classes.AngularConverter

        'Angular limit for main rotation
        Private _ignoreRotationLimit As Boolean
        Private _leftRotationAngleLimit As Double
        Private _rightRotationAngleLimit As Double
        ''' <summary>
        ''' The rotation and dump limits are stored, compared, hashed and streamed. No method here
        ''' checks an angle against them.
        ''' </summary>
        Private _dumpForwardLimit As Double
        Private _dumpBackLimit As Double

        Private _maximumHoleLength As Double
        Private _rodLength As Double
        Private _rodCarouselCapacity As Integer
        ''' <summary>
        ''' Read keeps this list sorted ascending by HoleDiameter, and the hole checks scan it for
        ''' diameters within _rodOffset. Only its count enters GetHashCode.
        ''' </summary>
        Private _availableHoleDiameters As Generic.List(Of DrillRigHoleDiameter)    'EntityRef

        'SqlDBSchema(Version=2)
        Private _comments As String '          'SqlNotNull

        'SqlDBSchema(Version=4)
        Private _iredesTransformation As Integer       'SqlNotNull
#End Region    ' #Region "Private Fields"

#Region "Public Properties"
#Region "Properties Instance Addresses"
        ''' <summary>
        ''' Each constant equals its property's name and is the string passed to OnPropertyChanged.
        ''' A binding listening for a property therefore sees exactly the name that the setter
        ''' raises.
        ''' </summary>
        Public Const PI_DRILLRIGID As String = "DrillRigID"
        Public Const PI_NAME As String = "Name"
        Public Const PI_MANUFACTURER As String = "Manufacturer"
        Public Const PI_WIDTH As String = "Width"
        Public Const PI_HEIGHT As String = "Height"
        Public Const PI_LENGTH As String = "Length"
        Public Const PI_PIVOTPOINTHEIGHT As String = "PivotPointHeight"
        Public Const PI_PIVOTPLANEDISTANCE As String = "PivotPlaneDistance"
        Public Const PI_MASTLENGTH As String = "MastLength"
        Public Const PI_MASTWIDTH As String = "MastWidth"
        Public Const PI_MASTROCKDRILLLENGTH As String = "MastRockDrillLength"
        Public Const PI_MASTPIVOTOFFSET As String = "MastPivotOffset"
        Public Const PI_LEFTWALLOFFSET As String = "LeftWallOffset"
        Public Const PI_RIGHTWALLOFFSET As String = "RightWallOffset"
        Public Const PI_ROTATIONANGULARCONVENTION As String = "RotationAngularConvention"
        Public Const PI_DUMPANGULARCONVENTION As String = "DumpAngularConvention"
        Public Const PI_IGNOREROTATIONLIMIT As String = "IgnoreRotationLimit"
        Public Const PI_LEFTROTATIONANGLELIMIT As String = "LeftRotationAngleLimit"
        Public Const PI_RIGHTROTATIONANGLELIMIT As String = "RightRotationAngleLimit"
        Public Const PI_DUMPFORWARDLIMIT As String = "DumpForwardLimit"
        Public Const PI_DUMPBACKLIMIT As String = "DumpBackLimit"
        Public Const PI_MAXIMUMHOLELENGTH As String = "MaximumHoleLength"
        Public Const PI_RODLENGTH As String = "RodLength"
        Public Const PI_RODCAROUSELCAPACITY As String = "RodCarouselCapacity"
        Public Const PI_AVAILABLEHOLEDIAMETERS As String = "AvailableHoleDiameters"
        Public Const PI_COMMENTS As String = "Comments"
        Public Const PI_IREDESTRANSFORMATION As String = "IREDESTransformation"

#End Region

#Region "Database Properties" 'SqlIgnore

        'SqlDBSchema(Version=4) disabled in version 3 (ID Changed to int to automatically increment)
        Public Property DrillRigID As Integer
            Get
                Return _drillrigid
            End Get
            Set(ByVal value As Integer)
                ' The setter returns early on an unchanged value so PropertyChanged fires only for
                ' real changes. Every property below follows the same pattern.
                If _drillrigid = value Then Return

                _drillrigid = value
                OnPropertyChanged(PI_DRILLRIGID)
            End Set
        End Property

        'SqlDBSchema(Version=4)
        Public Property Name As String 'SqlParameterBoundary
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                ' String.Compare treats two Nothing values as equal, so setting Nothing over
                ' Nothing raises no event. The comparison is case-sensitive, so a change of letter
                ' case does raise one, even though Equals ignores case.
                If String.Compare(_name, value) = 0 Then Return

                _name = value
                OnPropertyChanged(PI_NAME)
            End Set
        End Property

        'SqlDBSchema(Version=4)
        Public Property Manufacturer As String 'SqlParameterBoundary
            Get
                Return _manufacturer
            End Get
            Set(ByVal value As String)
                If String.Compare(_manufacturer, value) = 0 Then Return

                _manufacturer = value
                OnPropertyChanged(PI_MANUFACTURER)
            End Set
        End Property

        'SqlDBSchema(Version=4)
        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(ByVal value As Double)
                ' Doubles are compared exactly, so any change, however small, raises the event.
                ' NaN never equals itself, so assigning NaN raises it every time.
                If _width = value Then Return

                _width = value
                OnPropertyChanged(PI_WIDTH)
            End Set
        End Property

        'SqlDBSchema(Version=4)
        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(ByVal value As Double)
                If _height = value Then Return

                _height = value
                OnPropertyChanged(PI_HEIGHT)
            End Set
        End Property

        'SqlDBSchema(Version=5) 'Not yet exists in server: intersectionHoleMachine
        Public Property Length As Double
            Get
                Return _length
            End Get
            Set(ByVal value As Double)
                If _length = value Then Return

                _length = value
                OnPropertyChanged(PI_LENGTH)
            End Set
        End Property

        Public Property PivotPointHeight As Double
            Get
                Return _pivotPointHeight
            End Get
            Set(ByVal value As Double)
                If _pivotPointHeight = value Then Return

                _pivotPointHeight = value
                OnPropertyChanged(PI_PIVOTPOINTHEIGHT)
            End Set
        End Property

        Public Property PivotPlaneDistance As Double
            Get
                Return _pivotPlaneDistance
            End Get
            Set(value As Double)
                If _pivotPlaneDistance = value Then Return

                _pivotPlaneDistance = value
                OnPropertyChanged(PI_PIVOTPLANEDISTANCE)
            End Set
        End Property

        'Mast with rock drill
        Public Property MastLength As Double
            Get
                Return _mastLength
            End Get
            Set(ByVal value As Double)
                If _mastLength = value Then Return

                _mastLength = value
                OnPropertyChanged(PI_MASTLENGTH)
            End Set
        End Property

        Public Property MastWidth As Double
            Get
                Return _mastWidth
            End Get
            Set(value As Double)
                If _mastWidth = value Then Return

                _mastWidth = value
                OnPropertyChanged(PI_MASTWIDTH)
            End Set
        End Property

        Public Property MastRockDrillLength As Double
            Get
                Return _mastRockDrillLength
            End Get
            Set(ByVal value As Double)
                If _mastRockDrillLength = value Then Return

                _mastRockDrillLength = value
                OnPropertyChanged(PI_MASTROCKDRILLLENGTH)
            End Set
        End Property

        Public Property MastPivotOffset As Double
            Get
                Return _mastPivotOffset
            End Get
            Set(value As Double)
                If _mastPivotOffset = value Then Return

                _mastPivotOffset = value
                OnPropertyChanged(PI_MASTPIVOTOFFSET)
            End Set
        End Property

        'Mast without rock drill
        Public Property LeftWallOffset As Double
            Get
                Return _leftWallOffset
            End Get
            Set(value As Double)
                If _leftWallOffset = value Then Return

                _leftWallOffset = value
                OnPropertyChanged(PI_LEFTWALLOFFSET)
            End Set
        End Property

        Public Property RightWallOffset As Double
            Get
                Return _rightWallOffset
            End Get
            Set(value As Double)
                If _rightWallOffset = value Then Return

                _rightWallOffset = value
                OnPropertyChanged(PI_RIGHTWALLOFFSET)
            End Set
        End Property

        Public Property RotationAngularConvention As Classes.AngularConverter
            Get
                Return _rotationAngularConvention
            End Get
            Set(ByVal value As Classes.AngularConverter)
                ' The converter is compared by reference. Assigning an equal but distinct instance
                ' still raises the event, while changing the current converter in place raises
                ' none.
                If _rotationAngularConvention Is value Then Return
                _rotationAngularConvention = value
                OnPropertyChanged(PI_ROTATIONANGULARCONVENTION)
            End Set
        End Property

        Public Property DumpAngularConvention As Classes.AngularConverter
            Get
                Return _dumpAngularConvention
            End Get
            Set(ByVal value As Classes.AngularConverter)
                If _dumpAngularConvention Is value Then Return
                _dumpAngularConvention = value
                OnPropertyChanged(PI_DUMPANGULARCONVENTION)
            End Set
        End Property

        Public Property IgnoreRotationLimit As Boolean
            Get
                Return _ignoreRotationLimit
            End Get
            Set(ByVal value As Boolean)
                If _ignoreRotationLimit = value Then Return

                _ignoreRotationLimit = value
                OnPropertyChanged(PI_IGNOREROTATIONLIMIT)
            End Set
        End Property

        Public Property LeftRotationAngleLimit As Double
            Get
                Return _leftRotationAngleLimit
            End Get
            Set(value As Double)
                If _leftRotationAngleLimit = value Then Return

                _leftRotationAngleLimit = value
                OnPropertyChanged(PI_LEFTROTATIONANGLELIMIT)
            End Set
        End Property

        Public Property RightRotationAngleLimit As Double
            Get
                Return _rightRotationAngleLimit
            End Get
            Set(value As Double)
                If _rightRotationAngleLimit = value Then Return

                _rightRotationAngleLimit = value
                OnPropertyChanged(PI_RIGHTROTATIONANGLELIMIT)
            End Set
        End Property


        Public Property DumpForwardLimit As Double
            Get
                Return _dumpForwardLimit
            End Get
            Set(value As Double)
                If _dumpForwardLimit = value Then Return

                _dumpForwardLimit = value
                OnPropertyChanged(PI_DUMPFORWARDLIMIT)
            End Set
        End Property

        Public Property DumpBackLimit As Double
            Get
                Return _dumpBackLimit
            End Get
            Set(value As Double)
                If _dumpBackLimit = value Then Return

                _dumpBackLimit = value
                OnPropertyChanged(PI_DUMPBACKLIMIT)
            End Set
        End Property

        Public Property MaximumHoleLength As Double
            Get
                Return _maximumHoleLength
            End Get
            Set(ByVal value As Double)
                If _maximumHoleLength = value Then Return

                _maximumHoleLength = value
                OnPropertyChanged(PI_MAXIMUMHOLELENGTH)
            End Set
        End Property

        Public Property RodLength As Double
            Get
                Return _rodLength
            End Get
            Set(ByVal value As Double)
                If _rodLength = value Then Return

                _rodLength = value
                OnPropertyChanged(PI_RODLENGTH)
            End Set
        End Property

        Public Property RodCarouselCapacity As Integer
            Get
                Return _rodCarouselCapacity
            End Get
            Set(ByVal value As Integer)
                If _rodCarouselCapacity = value Then Return

                _rodCarouselCapacity = value
                OnPropertyChanged(PI_RODCAROUSELCAPACITY)
            End Set
        End Property

        Public Property AvailableHoleDiameters As Generic.List(Of DrillRigHoleDiameter)
            Get
                Return _availableHoleDiameters
            End Get
            Set(value As Generic.List(Of DrillRigHoleDiameter))
                ' Adding to or removing from the current list in place raises no event; only
                ' assigning a different list instance does.
                If _availableHoleDiameters Is value Then Return

                _availableHoleDiameters = value
                OnPropertyChanged(PI_AVAILABLEHOLEDIAMETERS)
            End Set
        End Property

        'SqlDBSchema(Version=2)
        Public Property Comments As String 'SqlParameterBoundary
            Get
                Return _comments
            End Get
            Set(ByVal value As String)
                If (String.Compare(_comments, value) = 0) Then Return
                _comments = value
                OnPropertyChanged(PI_COMMENTS)
            End Set
        End Property

        'SqlDBSchema(Version=4)
        'Starting from version 4 of DB Schema this field should be refferenced with an id.
        Public Property IREDESTransformation As Integer
            Get
                Return _iredesTransformation
            End Get
            Set(ByVal value As Integer)
                If _iredesTransformation = value Then Return

                _iredesTransformation = value
                OnPropertyChanged(PI_IREDESTRANSFORMATION)
            End Set
        End Property

        ''' <summary>
        ''' Filled from stream version 5 onward. ConstructPivotRegion consults it only when fixed
        ''' pivots are not in use.
        ''' </summary>
        Private _pivotRegionType As DrillRigPivotType.TypeOfDrillPivotRegion 'SqlNotNull

        Public Const PI_PIVOTREGIONTYPE As String = "PivotRegionType"

        Public Property PivotRegionType As DrillRigPivotType.TypeOfDrillPivotRegion  'SqlParameterBoundary
            Get
                Return _pivotRegionType
            End Get
            Set(ByVal value As DrillRigPivotType.TypeOfDrillPivotRegion)
                If _pivotRegionType = value Then Return

                _pivotRegionType = value
                OnPropertyChanged(PI_PIVOTREGIONTYPE)
            End Set
        End Property

        ''' <summary>
        ''' Stays Nothing until it is assigned or read from a version 6 stream with at least one
        ''' entry.
        ''' </summary>
        Private _fixedPivots As Generic.List(Of Pivot) = Nothing

        Public Const PI_FIXEDPIVOTS As String = "FixedPivots"

        Public Property FixedPivots As Generic.List(Of Pivot)
            Get
                Return _fixedPivots
            End Get
            Set(value As Generic.List(Of Pivot))
                If _fixedPivots Is value Then Return

                _fixedPivots = value
                OnPropertyChanged(PI_FIXEDPIVOTS)
            End Set
        End Property

        ''' <summary>
        ''' Takes effect in ConstructPivotRegion only when FixedPivots also holds at least one
        ''' pivot.
        ''' </summary>
        Private _useFixedPivots As Boolean

        Public Const PI_USEFIXEDPIVOTS As String = "UseFixedPivots"

        Public Property UseFixedPivots As Boolean
            Get
                Return _useFixedPivots
            End Get
            Set(value As Boolean)
                If _useFixedPivots = value Then Return

                _useFixedPivots = value
                OnPropertyChanged(PI_USEFIXEDPIVOTS)
            End Set
        End Property

#End Region    ' "Database Properties"

#End Region    ' #Region "Public Properties"

#Region "Events"
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raises PropertyChanged with this instance as sender. Each setter calls it after storing
        ''' the new value, so handlers read the updated property.
        ''' </summary>
        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region    ' "Events"

#Region "Methods"
        Public Overrides Function ToString() As String
            ' Formats the name, then the database ID. For example, a rig named Rig A with ID 7
            ' gives "[Rig A,7]".
            Return String.Format("[{0},{1}]", Me.Name, Me.DrillRigID)
        End Function
#End Region    ' "Methods"

#Region "IUnique Implementation"

        ''' <summary>
        ''' ID maps to Name, so assigning ID goes through the Name setter and raises PropertyChanged
        ''' for Name, not for ID.
        ''' </summary>
        Public Property ID As String Implements ICoreEntity.ID
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property

#End Region    ' #Region "IUnique Implementation"

#Region "IModifyUnique Implementation"

        ''' <summary>
        ''' UniqueID is the database identifier. SetUniqueID writes it through the property, so a
        ''' change raises PropertyChanged for DrillRigID.
        ''' </summary>
        Public ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
            Get
                Return DrillRigID
            End Get
        End Property

        Public Sub SetUniqueID(ByVal value As Integer) Implements IModifyUnique.SetUniqueID
            DrillRigID = value
        End Sub

        ''' <summary>
        ''' There is no setter. The value changes only through construction or Read.
        ''' </summary>
        Public ReadOnly Property GUID As String Implements IUnique.GUID
            Get
                Return _guid
            End Get
        End Property

#End Region    ' #Region "IModifyUnique Implementation"

#Region "IDirty Implementation"
        ''' <summary>
        ''' Compares against the snapshot taken by Reset. Before any Reset the snapshot is Nothing,
        ''' Equals returns False and the rig counts as dirty. DrillRigID and GUID are not part of
        ''' Equals, so changing them alone does not make the rig dirty.
        ''' </summary>
        Public Function IsDirty() As Boolean Implements IDirty.IsDirty
            Return Me.Equals(_cloned) = False
        End Function

        ''' <summary>
        ''' The snapshot is a deep copy made by the stream round trip in Clone, so later edits to
        ''' this rig's lists or converters do not reach it.
        ''' </summary>
        Public Sub Reset() Implements IDirty.Reset
            _cloned = DirectCast(Me.Clone(), DrillRig)
        End Sub

        Public Sub Revert() Implements IDirty.Revert
            ' Copies the snapshot's properties back onto this rig. Reset must have run first so
            ' that a snapshot exists.
            Reflection.CopyProperties(_cloned, Me)
        End Sub
#End Region

#Region "Clonable Implementation"

        ''' <summary>
        ''' Explicit ICloneable entry point that returns the same typed copy as Clone.
        ''' </summary>
        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Public Function Clone() As DrillRig

            ' Serializes this rig in the current format into memory, rewinds, and reads a new rig
            ' from the bytes. The copy carries the same DrillRigID and GUID. Its lists and
            ' converters are rebuilt by Read rather than taken from this instance.
            Dim str As New IO.MemoryStream()
            Write(str, iRing.Aegis.Base.Version.AegisBaseVersion)
            ' Without rewinding, the reader would start at the end of the written data.
            str.Seek(0, IO.SeekOrigin.Begin)

            Dim result As New DrillRig(str, True)
            Return result
        End Function

#End Region

#Region "Comparable Implementation"

        ''' <summary>
        ''' A non-rig argument becomes Nothing through TryCast, and the typed overload answers
        ''' Nothing with False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False
            Return Me.Equals(TryCast(obj, DrillRig))
        End Function

        Public Overloads Function Equals(ByVal other As DrillRig) As Boolean Implements IEquatable(Of DrillRig).Equals
            If other Is Nothing Then Return False
            If Object.ReferenceEquals(other, Me) Then Return True

            ' The With block only shortens the enum member. All three string fields compare
            ' ignoring case under the current culture, so "Rig A" equals "rig a". DrillRigID and
            ' GUID are not compared at all.
            With StringComparison.CurrentCultureIgnoreCase
                'Basic
                If String.Compare(Name, other.Name, .CurrentCultureIgnoreCase) <> 0 _
                OrElse String.Compare(Manufacturer, other.Manufacturer, .CurrentCultureIgnoreCase) <> 0 _
                OrElse String.Compare(Comments, other.Comments, .CurrentCultureIgnoreCase) <> 0 _
                OrElse Me.Width <> other.Width _
                OrElse Me.Height <> other.Height _
                OrElse Me.Length <> other.Length _
                Then
                    Return False
                End If

                ' These doubles also compare exactly, so values that differ only by rounding make
                ' the rigs unequal.
                Dim isEqual As Boolean = Me.PivotPointHeight = other.PivotPointHeight _
                                AndAlso Me.PivotPlaneDistance = other.PivotPlaneDistance _
                                AndAlso Me.PivotRegionType = other.PivotRegionType _
                                AndAlso Me.MastLength = other.MastLength _
                                AndAlso Me.MastWidth = other.MastWidth _
                                AndAlso Me.MastRockDrillLength = other.MastRockDrillLength _
                                AndAlso Me.MastPivotOffset = other.MastPivotOffset _
                                AndAlso Me.LeftWallOffset = other.LeftWallOffset _
                                AndAlso Me.RightWallOffset = other.RightWallOffset _
                                AndAlso Me.IgnoreRotationLimit = other.IgnoreRotationLimit _
                                AndAlso Me.LeftRotationAngleLimit = other.LeftRotationAngleLimit _
                                AndAlso Me.RightRotationAngleLimit = other.RightRotationAngleLimit _
                                AndAlso Me.DumpForwardLimit = other.DumpForwardLimit _
                                AndAlso Me.DumpBackLimit = other.DumpBackLimit _
                                AndAlso Me.MaximumHoleLength = other.MaximumHoleLength _
                                AndAlso Me.RodLength = other.RodLength _
                                AndAlso Me.RodCarouselCapacity = other.RodCarouselCapacity _
                                AndAlso Me.IREDESTransformation = other.IREDESTransformation _
                                AndAlso Me.UseFixedPivots = other.UseFixedPivots

                If Not isEqual Then Return False

                Dim angularConverterEquals As Boolean
                ' Only this rig's converter decides here: when it is Nothing, the check passes
                ' whatever the other rig holds.
                If Me.RotationAngularConvention Is Nothing Then
                    angularConverterEquals = True
                Else
                    angularConverterEquals = Me.RotationAngularConvention.Equals(other.RotationAngularConvention)
                End If
                If Not angularConverterEquals Then Return False

                ' The dump converter follows the same rule, written as a single condition.
                If Me.DumpAngularConvention IsNot Nothing _
                AndAlso Not Me.DumpAngularConvention.Equals(other.DumpAngularConvention) Then Return False
                ' Hole diameters and fixed pivots are compared last as whole sequences, after the
                ' cheaper scalar checks have passed.
                If Not SequenceUtils.AreEnumerablesEqual(Me.AvailableHoleDiameters, other.AvailableHoleDiameters) Then Return False
                If Not SequenceUtils.AreEnumerablesEqual(Me.FixedPivots, other.FixedPivots) Then Return False
            End With

            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' XOR of hashes over a subset of the fields that Equals compares, so rigs that are
            ' equal hash equally. Strings go through StringUtils.IgnoreCaseHash, pairing with the
            ' case-insensitive comparison in Equals. PivotPlaneDistance, PivotRegionType and the
            ' fixed pivots are left out, which only makes more rigs share a hash.
            Dim result As Integer = StringUtils.IgnoreCaseHash(Me.Name) _
            Xor StringUtils.IgnoreCaseHash(Me.Manufacturer) _
            Xor Me.Width.GetHashCode() _
            Xor Me.Height.GetHashCode() _
            Xor Me.Length.GetHashCode() _
            Xor Me.PivotPointHeight.GetHashCode() _
            Xor Me.MastLength.GetHashCode() _
            Xor Me.MastWidth.GetHashCode() _
            Xor Me.MastRockDrillLength.GetHashCode() _
            Xor Me.MastPivotOffset.GetHashCode() _
            Xor Me.LeftWallOffset.GetHashCode() _
            Xor Me.RightWallOffset.GetHashCode() _
            Xor Me.IgnoreRotationLimit.GetHashCode() _
            Xor Me.LeftRotationAngleLimit.GetHashCode() _
            Xor Me.RightRotationAngleLimit.GetHashCode() _
            Xor Me.DumpForwardLimit.GetHashCode() _
            Xor Me.DumpBackLimit.GetHashCode() _
            Xor Me.MaximumHoleLength.GetHashCode() _
            Xor Me.RodLength.GetHashCode() _
            Xor Me.RodCarouselCapacity.GetHashCode() _
            Xor StringUtils.IgnoreCaseHash(Me.Comments) _
            Xor Me.IREDESTransformation.GetHashCode()

            ' The converters are left out: a rig without one equals a rig with any.
            If Me.AvailableHoleDiameters IsNot Nothing Then _
            result = result Xor Me.AvailableHoleDiameters.Count.GetHashCode()

            Return result
        End Function

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Starts with an empty hole diameter list, default converters and a fresh GUID.
        ''' FixedPivots stays Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            Me._availableHoleDiameters = New Generic.List(Of DrillRigHoleDiameter)
            Me._rotationAngularConvention = New Classes.AngularConverter()
            Me._dumpAngularConvention = New Classes.AngularConverter()
            Me._guid = System.Guid.NewGuid().ToString()
        End Sub

        ''' <summary>
        ''' Reads the drill rig from the stream as Read does. isClone is True for the copy made by Clone.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
            ' Runs the parameterless constructor first, so fields absent from an older stream keep
            ' those defaults. The fresh GUID survives only for streams older than version 3.
            Me.New()
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' Snapshot set by Reset and read by IsDirty and Revert. It is Nothing until Reset runs.
        ''' </summary>
        Private _cloned As DrillRig
#End Region    ' #Region "Constructors"

#Region "IO"
        ''' <summary>
        ''' Format version that Write emits first. Read accepts older numbers and reads each later
        ''' block only when the stream's version reaches it.
        ''' </summary>
        Private Const _VERSION As Integer = 6

        Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
            ' These are reset before reading so that a second Read on the same instance does not
            ' keep the previous lists or converters.
            Me._availableHoleDiameters = New Generic.List(Of DrillRigHoleDiameter)
            Me._rotationAngularConvention = New Classes.AngularConverter()
            Me._dumpAngularConvention = New Classes.AngularConverter()

            Dim reader = New IO.BinaryReader(inputStream)
            Dim version As Integer = reader.ReadInt32()
            ' The stream's version decides which blocks follow. Checking it is left to
            ' VersionHelpers.CheckVersion, which gets the type name for context.
            VersionHelpers.CheckVersion(Me._VERSION, version, Me.GetType().Name)

            With reader
                ' Everything in this block must be read in exactly the order Write emits it.
                ' Adding a field on one side only would shift every later value.
                If version >= 1 Then

                    'SqlDBSchema(Version=1)
                    Me._drillrigid = .ReadInt32()

                    'SqlDBSchema(Version=1)
                    Me._name = .ReadString()

                    'SqlDBSchema(Version=2)
                    Me._manufacturer = .ReadString()

                    'SqlDBSchema(Version=2)
                    Me._width = .ReadDouble()

                    'SqlDBSchema(Version=3)
                    Me._height = .ReadDouble()

                    'SqlDBSchema(Version=4)
                    Me._length = .ReadDouble()

                    'SqlDBSchema(Version=1)
                    Me._pivotPointHeight = .ReadDouble()

                    'SqlDBSchema(Version=2)
                    Me._mastLength = .ReadDouble()

                    'SqlDBSchema(Version=2)
                    Me._mastWidth = .ReadDouble()

                    'SqlDBSchema(Version=2)
                    Me._mastRockDrillLength = .ReadDouble()

                    'SqlDBSchema(Version=2)
                    Me._mastPivotOffset = .ReadDouble()

                    'SqlDBSchema(Version=5)
                    Me._leftWallOffset = .ReadDouble()
                    Me._rightWallOffset = .ReadDouble()

                    'SqlDBSchema(Version=6)
                    Me._ignoreRotationLimit = .ReadBoolean()
                    Me._leftRotationAngleLimit = .ReadDouble()
                    Me._rightRotationAngleLimit = .ReadDouble()
                    Me._dumpForwardLimit = .ReadDouble()
                    Me._dumpBackLimit = .ReadDouble()

                    Me._maximumHoleLength = .ReadDouble()

                    Me._rodLength = .ReadDouble()

                    'SqlDBSchema(Version=1)
                    Me._rodCarouselCapacity = .ReadInt32()

                    'SqlDBSchema(Version=1)
                    Me._comments = .ReadString()

                    ' A True flag means the converter's own serialized form follows directly in
                    ' the underlying stream. When the flag is False, the default converter created
                    ' above stays, so after Read the converter is never Nothing, even if it was
                    ' Nothing when written.
                    Dim angularConverterStoredInDb As Boolean = .ReadBoolean()
                    If angularConverterStoredInDb Then Me._rotationAngularConvention = New Classes.AngularConverter(inputStream)

                    Dim dumpAngularConverterStoredInDb As Boolean = .ReadBoolean()
                    If dumpAngularConverterStoredInDb Then Me._dumpAngularConvention = New Classes.AngularConverter(inputStream)

                    ' A count of 0 or less leaves the empty list created at the top. Otherwise
                    ' each entry is read by DrillRigHoleDiameter from the raw stream, and the list
                    ' is then sorted ascending, so 102, 76, 89 becomes 76, 89, 102.
                    Dim numberOfSupportedHoles As Integer = .ReadInt32()
                    If numberOfSupportedHoles > 0 Then
                        Me._availableHoleDiameters = New Generic.List(Of DrillRigHoleDiameter)
                        For holeDiameterNum As Integer = 0 To numberOfSupportedHoles - 1
                            Dim holeDiameter As DrillRigHoleDiameter = New DrillRigHoleDiameter(inputStream)
                            If Not holeDiameter Is Nothing Then
                                Me._availableHoleDiameters.Add(holeDiameter)
                            End If
                        Next

                        Me._availableHoleDiameters.Sort(Function(diameterA As DrillRigHoleDiameter, diameterB As DrillRigHoleDiameter) diameterA.HoleDiameter.CompareTo(diameterB.HoleDiameter))
                    End If
                End If

                ' From version 2 on, the transformation value follows the hole diameters.
                If version >= 2 Then
                    'SqlDBSchema(Version=4)
                    Me._iredesTransformation = .ReadInt32()
                End If

                ' From version 3 on, the stored GUID replaces the one generated by the
                ' constructor.
                If version >= 3 Then
                    Me._guid = .ReadString()
                End If

                If version >= 4 Then
                    Me._pivotPlaneDistance = .ReadDouble()
                End If

                ' The stored integer is cast to the enum without a range check, so an unknown
                ' value is kept as it is.
                If version >= 5 Then
                    Me._pivotRegionType = CType(.ReadInt32(), DrillRigPivotType.TypeOfDrillPivotRegion)
                End If

                If version >= 6 Then
                    Me._useFixedPivots = .ReadBoolean()
                    Dim lengths As Integer = .ReadInt32()
                    ' Each entry is a point followed by a hole count, the same pairs Write emits.
                    ' A count of 0 leaves _fixedPivots as Nothing.
                    Me._fixedPivots = Nothing
                    If lengths > 0 Then
                        Me._fixedPivots = New Generic.List(Of Pivot)
                        For index = 1 To lengths
                            ' Only the local point and the maximum hole count are stored per
                            ' pivot. A pivot read back is rebuilt from those two values, with
                            ' Nothing as its first constructor argument.
                            Dim point As ZaltaLor.Common.Math.Geometry.Point2 = reader.ReadPoint2()
                            Dim holeCount As Integer = reader.ReadInt32()
                            Me._fixedPivots.Add(New Pivot(Nothing, point, holeCount))
                        Next
                    End If
                End If
            End With
        End Sub


        ''' <summary>
        ''' Always writes the current format, version 6, with every field in the order Read expects.
        ''' saveAsReleaseVersion is passed on only to the nested converter and hole diameter
        ''' writers.
        ''' </summary>
        Public Sub Write(ByVal outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim stream = New IO.BinaryWriter(outputStream)
            Dim version As Integer = Me._VERSION
            ' The version goes first so that Read can choose its blocks before reading any field.
            stream.Write(version)

            With stream
                'SqlDBSchema(Version=1)
                .Write(Me._drillrigid)

                'SqlDBSchema(Version=1)
                .Write(Me._name)

                'SqlDBSchema(Version=2)
                .Write(Me._manufacturer)

                'SqlDBSchema(Version=2)
                .Write(Me._width)

                'SqlDBSchema(Version=3)
                .Write(Me._height)

                'SqlDBSchema(Version=4)
                .Write(Me._length)

                'SqlDBSchema(Version=1)
                .Write(Me._pivotPointHeight)

                'SqlDBSchema(Version=2)
                .Write(Me._mastLength)

                'SqlDBSchema(Version=2)
                .Write(Me._mastWidth)

                'SqlDBSchema(Version=2)
                .Write(Me._mastRockDrillLength)

                'SqlDBSchema(Version=2)
                .Write(Me._mastPivotOffset)

                'SqlDBSchema(Version=5)
                .Write(Me._leftWallOffset)
                .Write(Me._rightWallOffset)

                'SqlDBSchema(Version=6)
                .Write(Me._ignoreRotationLimit)
                .Write(Me._leftRotationAngleLimit)
                .Write(Me._rightRotationAngleLimit)
                .Write(Me._dumpForwardLimit)
                .Write(Me._dumpBackLimit)

                .Write(Me._maximumHoleLength)

                .Write(Me._rodLength)

                'SqlDBSchema(Version=1)
                .Write(Me._rodCarouselCapacity)

                'SqlDBSchema(Version=2)
                .Write(Me._comments)

                ' Each converter is preceded by a presence flag and writes itself straight to
                ' outputStream, between the BinaryWriter's values. This matches how Read hands the
                ' raw stream to the converter constructor.
                .Write(CBool(Me._rotationAngularConvention IsNot Nothing))
                If Me._rotationAngularConvention IsNot Nothing Then
                    Me._rotationAngularConvention.Write(outputStream, saveAsReleaseVersion)
                End If

                .Write(CBool(Me._dumpAngularConvention IsNot Nothing))
                If Me._dumpAngularConvention IsNot Nothing Then
                    Me._dumpAngularConvention.Write(outputStream, saveAsReleaseVersion)
                End If

                ' Nothing and an empty list both write a count of 0, and Read turns that back into
                ' an empty list.
                If Me._availableHoleDiameters Is Nothing OrElse Me._availableHoleDiameters.Count = 0 Then
                    .Write(CInt(0))
                Else
                    .Write(CInt(Me._availableHoleDiameters.Count))
                    For Each holeDiameter As DrillRigHoleDiameter In Me._availableHoleDiameters
                        holeDiameter.Write(outputStream, saveAsReleaseVersion)
                    Next
                End If

                'SqlDBSchema(Version=4)
                .Write(Me._iredesTransformation)

                ' The GUID, pivot plane distance, pivot region type and fixed pivots trail here in
                ' the order of Read's version 3 to 6 blocks.
                .Write(Me._guid)

                .Write(Me._pivotPlaneDistance)

                .Write(CInt(Me._pivotRegionType))

                .Write(Me._useFixedPivots)

                ' A Nothing list writes a count of 0 so the layout keeps its shape. An empty list
                ' also writes 0, through its Count.
                If Me._fixedPivots IsNot Nothing Then
                    .Write(Me._fixedPivots.Count)
                    For Each pivot In Me._fixedPivots
                        stream.Write(pivot.LocalPoint)
                        .Write(pivot.MaximumHoleCount)
                    Next
                Else
                    .Write(0)
                End If
            End With
        End Sub


#End Region


#Region "Methods"

        ''' <summary>
        ''' Answers True when each distinct hole radius in the pattern has a rig hole diameter
        ''' within _rodOffset of it. A Nothing pattern, or one without holes, counts as drillable.
        ''' </summary>
        Public Function IsSlotPatternDrillable(ByVal slot_pattern As SlotPattern) As Boolean
            If slot_pattern Is Nothing Then Return True

            'CONTEXT: Make list for the slots
            Dim lLocalDiameters As New Dictionary(Of Double, Double)

            'CONTEXT: Loop all slot in pattern
            'Gain the diameters and sequences
            For Each lHole As SlotPatternHole In slot_pattern.Holes

                'CONTEXT: If list does not contain a diameter then add
                If Not lLocalDiameters.ContainsKey(lHole.Radius) Then

                    lLocalDiameters.Add(lHole.Radius, lHole.Sequence)
                End If
            Next

            ' The match does not depend on the list's order, because any entry within tolerance
            ' counts.
            Dim compatibleHoles = Me.AvailableHoleDiameters

            'CONTEXT: Loop diameters (Which are they)
            'compare the diameters with the possible drill heads for this type of drill rig
            For Each lLocalDiameter In lLocalDiameters

                'CONTEXT: Do we have a DrillRigHole diameter that coresponds to the slot diameter
                Dim inCollection = From d In compatibleHoles Let dMillimeters As Double = lLocalDiameter.Key * 2000 Where System.Math.Abs(d.HoleDiameter - dMillimeters) <= _rodOffset Select d

                ' One unmatched radius is enough for False, and an empty AvailableHoleDiameters
                ' list fails at the first radius.
                If inCollection.Count = 0 Then Return False

            Next

            Return True 'All diameters in slot pattern was present
        End Function

        ''' <summary>
        ''' Uses the same matching as IsSlotPatternDrillable but collects every unmatched value
        ''' instead of stopping at the first. A Nothing pattern gives Nothing, not an empty list,
        ''' and a fully drillable pattern gives an empty list.
        ''' </summary>
        Public Function WhichSlotDiametersAreMissing(ByVal slot_pattern As SlotPattern) As Generic.List(Of Double)
            If slot_pattern Is Nothing Then Return Nothing

            'CONTEXT: Make list for the slots
            Dim lLocalDiameters As New Dictionary(Of Double, Double)
            'CONTEXT: Loop all slot in pattern
            'Gain the diameters and sequences
            For Each lHole As SlotPatternHole In slot_pattern.Holes
                'CONTEXT: If list does not contain a diameter then add
                If Not lLocalDiameters.ContainsKey(lHole.Radius) Then

                    lLocalDiameters.Add(lHole.Radius, lHole.Sequence)
                End If
            Next

            Dim lMissingDiameters As New Generic.List(Of Double)

            Dim compatibleHoles = Me.AvailableHoleDiameters

            'CONTEXT: Loop diameters (Which are they)
            'compare the diameters with the possible drill heads for this type of drill rig
            For Each lLocalDiameter In lLocalDiameters

                'CONTEXT: Do we have a DrillRigHole diameter that coresponds to the slot diameter
                Dim lDiameterInCollection = From d In compatibleHoles Let dMillimeters As Double = lLocalDiameter.Key * 2000 Where System.Math.Abs(d.HoleDiameter - dMillimeters) <= _rodOffset Select d
                ' Missing entries are reported in the scaled units, so a radius of 0.0625 is added
                ' as 125, not 0.0625.
                If lDiameterInCollection.Count = 0 Then

                    'We could not find a match for the lLocalDiameter in the list
                    'of compatible heads for this drill rig
                    lMissingDiameters.Add(lLocalDiameter.Key * 2000)

                End If
            Next

            Return lMissingDiameters
        End Function

        Public Function ConstructMastOutline() As Generic.List(Of System.Drawing.PointF)
            ' Points are in mast-local coordinates with the pivot at the origin, in the order
            ' top-left, bottom-left, bottom-right, top-right, and are converted to Single. With
            ' MastWidth 1, MastPivotOffset 0.2, MastLength 5 and MastRockDrillLength 2, x runs
            ' from -0.3 to 0.7 and y from -3 to 2.
            Dim points As New Generic.List(Of System.Drawing.PointF)

            ' Mast symmetric around its local y-axis with pivot point 0,0 
            ' in local coordinates with a possible offset

            'Add rock drills pivot point
            points.Add(New System.Drawing.PointF(CSng(-1 * MastWidth / 2 + MastPivotOffset),
                                                 CSng(MastRockDrillLength)))


            ' Add the four corners positive x is to the right
            points.Add(New System.Drawing.PointF(CSng(-1 * MastWidth / 2 + MastPivotOffset),
                                                 CSng(-1 * (MastLength - MastRockDrillLength))))

            ' Bottom right
            points.Add(New System.Drawing.PointF(CSng(MastWidth / 2 + MastPivotOffset),
                                                 CSng(-1 * (MastLength - MastRockDrillLength))))

            ' Top right
            points.Add(New System.Drawing.PointF(CSng(MastWidth / 2 + MastPivotOffset),
                                                 CSng(MastRockDrillLength)))

            Return points
        End Function

        ''' <summary>
        ''' Returns Nothing for a Nothing boundary. The function name acts as the result variable,
        ''' so the assignments below set up the returned region. The wall offsets are the larger of
        ''' the rig's own and the given minimums.
        ''' </summary>
        Public Function ConstructPivotRegion(drift_placement_boundary As DrillRigPlacementBoundary, Optional minimumLeftOffset As Double = Double.NegativeInfinity,
                                             Optional minimumRightOffset As Double = Double.NegativeInfinity) As ZaltaLor.RingGeneration.PivotingRegion2

            ' With the default minimums of negative infinity, Math.Max below returns the rig's own
            ' offset. A caller minimum of 0.5 over a LeftWallOffset of 0.3 gives 0.5.
            If drift_placement_boundary Is Nothing Then
                ConstructPivotRegion = Nothing
                Return Nothing
            End If

            'CONTEXT: Create the Pivot region
            ConstructPivotRegion = New ZaltaLor.RingGeneration.PivotingRegion2(drift_placement_boundary,
                                                                                           System.Math.Max(Me.LeftWallOffset, minimumLeftOffset),
                                                                                           System.Math.Max(Me.RightWallOffset, minimumRightOffset),
                                                                                           Me.ConstructMastOutline,
                                                                                           Me.Width,
                                                                                           Me.Height)

            ' Fixed pivots are used only when they are enabled and the list has at least one
            ' entry. Otherwise the rig's region type is used.
            If UseFixedPivots AndAlso Not FixedPivots Is Nothing AndAlso FixedPivots.Count > 0 Then

                ConstructPivotRegion.PivotRegionType = PivotingRegion2.TypeOfPivotRegion.FixedPivots
                ConstructPivotRegion.FixedPivots = Me.FixedPivots

            Else

                'Check type of sector
                Select Case Me.PivotRegionType
                    ' Both branches set ConstantElevation, so with fixed pivots off the region is
                    ' ConstantElevation whatever PivotRegionType holds.
                    Case DrillRigPivotType.TypeOfDrillPivotRegion.ConstantElevation
                        ConstructPivotRegion.PivotRegionType = PivotingRegion2.TypeOfPivotRegion.ConstantElevation
                    Case Else
                        ConstructPivotRegion.PivotRegionType = PivotingRegion2.TypeOfPivotRegion.ConstantElevation
                End Select

            End If

        End Function

        ''' <summary>
        ''' Gives back a placement area for the rig relative a known local origin and angle
        ''' </summary>
        ''' <param name="origin"></param>
        ''' <param name="azimuth"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetrieveDrillRigBoundary(ByVal origin As Point3,
                                                 ByVal azimuth As Double) As DrillRigPlacementBoundary
            ' Passes the wall offsets unchanged, without the minimums that ConstructPivotRegion
            ' can apply. It then passes Height minus PivotPointHeight, followed by
            ' PivotPointHeight itself, so Height 3 with PivotPointHeight 1.2 passes 1.8 and then
            ' 1.2.
            Dim tDrillRigPlacementBoundary As New DrillRigPlacementBoundary(origin,
                                                                                           azimuth,
                                                                                           Me.LeftWallOffset,
                                                                                           Me.RightWallOffset,
                                                                                           Me.Height - Me.PivotPointHeight,
                                                                                           Me.PivotPointHeight)

            Return tDrillRigPlacementBoundary
        End Function


#End Region

    End Class


End Namespace
