' Holds the settings for generating a drilling ring: hole spacing and size, angle and length
' limits, rotation, interval options and several on/off flags. Each setter raises PropertyChanged
' only when the stored value actually changes, so listeners can react. Angles and rotation are
' stored in radians and have degree views that convert on every access. The hole radius is stored,
' while the diameter is computed through a unit converter. The same fields travel three ways: a
' versioned binary layout written by writeToStream and read back by the stream constructor, a
' Clone that round-trips that layout in memory, and DataSaveClass, a flat copy that rebuilds an
' instance through the public setters.
Option Infer Off
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Extensions
Imports iRing.Utilities

Namespace RingGeneration


<LicenseProvider(GetType(ModuleLicenseProvider))>
Partial Public Class DrillingParameters
    Implements INotifyPropertyChanged, ICloneable, IEquatable(Of DrillingParameters)
    ''' <summary>
    ''' Tolerance in radians below which a new MinAngle, MaxAngle or Rotation counts as unchanged;
    ''' every other numeric setter compares exactly.
    ''' </summary>
    Const EPSILON As Double = 1.0E-06
#Region " NotifyPropertyChanged"
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters call this only after the stored value changes, passing the same literal as the
    ''' matching identifier constant; a setter whose value feeds a derived property raises both
    ''' names.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Layout version this instance writes, fixed at 11 by the constructor to match the highest
    ''' version gate in readFromStream, which also hands it with the stream's version to
    ''' VersionHelpers.CheckVersion.
    ''' </summary>
    Private VERSION As Integer

    ''' <summary>
    ''' Runs once before the type is first used, so license validation happens before any instance
    ''' can be created or loaded.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(DrillingParameters))
    End Sub

    ''' <summary>
    ''' The radius is kept in metres and the diameter shown in millimetres.
    ''' </summary>
    Public Sub New()
        VERSION = 11
        ' Every constructor must reach this line because HoleDiameter dereferences the converter;
        ' the stream constructor chains to this one partly for that reason.
        uiUnitsConverter = New LengthConverter(Length.Unit.Meters, Length.Unit.Millimeters)
    End Sub

    ''' <summary>
    ''' Rebuilds an instance from bytes produced by writeToStream; the stream must be positioned at
    ''' the version integer, and fields added after the stored version keep their defaults.
    ''' </summary>
    Public Sub New(inputStream As IO.Stream)
        Me.New()
        readFromStream(inputStream)
    End Sub

    Public Const SPACING_PROPERTY_IDENTIFIER As String = "Spacing"
    Dim _Spacing As Double
    Public Property Spacing As Double
        Get
            Return _Spacing
        End Get
        Set(value As Double)
            If _Spacing <> value Then
                _Spacing = value
                OnPropertyChanged("Spacing")
            End If
        End Set
    End Property

    ' Properties related to the drill...
    Public Const HOLE_RADIUS_PROPERTY_IDENTIFIER As String = "HoleRadius"
    Private _HoleRadius As Double
    ''' <summary>
    ''' Stored in metres, the converter's base unit; a change also raises HoleDiameter because the
    ''' diameter is computed from this field.
    ''' </summary>
    Public Property HoleRadius As Double
        Get
            Return _HoleRadius
        End Get
        Set(value As Double)
            If _HoleRadius <> value Then
                _HoleRadius = value
                OnPropertyChanged("HoleRadius")
                OnPropertyChanged("HoleDiameter")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Converts between metres as base and millimetres for display, so HoleDiameter works in
    ''' millimetres while _HoleRadius stays in metres.
    ''' </summary>
    Private uiUnitsConverter As LengthConverter
    Public Const HOLE_DIAMETER_PROPERTY_IDENTIFIER As String = "HoleDiameter"
    Public Property HoleDiameter As Double
        Get
            ' Computed on every read with no field of its own: a radius of 0.05 doubles to 0.1 m,
            ' which converts to 100 mm.
            Return uiUnitsConverter.ConvertFromBase(_HoleRadius * 2)
        End Get
        Set(value As Double)
            ' Compares against the current diameter in display units with a 1.0E-05 tolerance, so
            ' writing back the value already shown neither rewrites the radius nor raises events.
            If Not value.EffectivelyEquals(uiUnitsConverter.ConvertFromBase(_HoleRadius * 2), 1.0E-05) Then
                ' Halves first, then converts: 100 mm gives 50, which becomes 0.05 m. The field is
                ' written directly, so both notifications are raised here rather than through the
                ' HoleRadius setter.
                _HoleRadius = uiUnitsConverter.ConvertToBase(value / 2)
                OnPropertyChanged("HoleRadius")
                OnPropertyChanged("HoleDiameter")
            End If
        End Set
    End Property

    Dim _MinAngle As Double
    Public Const MIN_ANGLE_PROPERTY_IDENTIFIER As String = "MinAngle"
    Public Property MinAngle As Double
        Get
            Return _MinAngle
        End Get
        Set(value As Double)
            ' Changes smaller than EPSILON are dropped, so floating-point drift from a trip
            ' through MinAngleDegrees neither alters the value nor fires events.
            If Not (Math.Abs(_MinAngle - value) < EPSILON) Then
                _MinAngle = value
                OnPropertyChanged("MinAngle")
                OnPropertyChanged("MinAngleDegrees")
            End If
        End Set
    End Property

    Public Const MIN_ANGLE_DEGREES_PROPERTY_IDENTIFIER As String = "MinAngleDegrees"
    ''' <summary>
    ''' Derived view in degrees: π/4 radians reads as 45, and writing 45 stores π/4 through
    ''' MinAngle, so the tolerance check and both notifications still apply.
    ''' </summary>
    Public Property MinAngleDegrees As Double
        Get
            Return MinAngle / Math.PI * 180
        End Get
        Set(value As Double)
            MinAngle = value / 180 * Math.PI
        End Set
    End Property

    Dim _MaxAngle As Double
    Public Const MAX_ANGLE_PROPERTY_IDENTIFIER As String = "MaxAngle"
    ''' <summary>
    ''' Same radian storage and tolerance rule as MinAngle; neither setter checks the two limits
    ''' against each other, so callers keep them in order.
    ''' </summary>
    Public Property MaxAngle As Double
        Get
            Return _MaxAngle
        End Get
        Set(value As Double)
            If Not (Math.Abs(_MaxAngle - value) < EPSILON) Then
                _MaxAngle = value
                OnPropertyChanged("MaxAngle")
                OnPropertyChanged("MaxAngleDegrees")
            End If
        End Set
    End Property

    Public Const MAX_ANGLE_DEGREES_PROPERTY_IDENTIFIER As String = "MaxAngleDegrees"
    ''' <summary>
    ''' Degree view of MaxAngle; writing 30 stores about 0.5236 radians.
    ''' </summary>
    Public Property MaxAngleDegrees As Double
        Get
            Return MaxAngle / Math.PI * 180
        End Get
        Set(value As Double)
            MaxAngle = value / 180 * Math.PI
        End Set
    End Property

    Dim _MinCollarSpacing As Double
    Public Const MIN_COLLAR_SPACING_PROPERTY_IDENTIFIER As String = "MinCollarSpacing"
    Public Property MinCollarSpacing As Double
        Get
            Return _MinCollarSpacing
        End Get
        Set(value As Double)
            If _MinCollarSpacing <> value Then
                _MinCollarSpacing = value
                OnPropertyChanged("MinCollarSpacing")
            End If
        End Set
    End Property

    Dim _MinHoleLength As Double
    Public Const MIN_HOLE_LENGTH_PROPERTY_IDENTIFIER As String = "MinHoleLength"
    Public Property MinHoleLength As Double
        Get
            Return _MinHoleLength
        End Get
        Set(value As Double)
            If _MinHoleLength <> value Then
                _MinHoleLength = value
                OnPropertyChanged("MinHoleLength")
            End If
        End Set
    End Property

    Dim _ParallelHoles As Boolean
    Public Const PARALLEL_HOLES_PROPERTY_IDENTIFIER As String = "ParallelHoles"
    Public Property ParallelHoles As Boolean
        Get
            Return _ParallelHoles
        End Get
        Set(value As Boolean)
            If _ParallelHoles <> value Then
                _ParallelHoles = value
                OnPropertyChanged("ParallelHoles")
            End If
        End Set
    End Property

    Dim _DicingParameter As Integer
    Public Const DICING_PARAMETER_PROPERTY_IDENTIFIER As String = "DicingParameter"
    Public Property DicingParameter As Integer
        Get
            Return _DicingParameter
        End Get
        Set(value As Integer)
            If _DicingParameter <> value Then
                _DicingParameter = value
                OnPropertyChanged("DicingParameter")
            End If
        End Set
    End Property

    Dim _IgnoreContacts As Boolean
    Public Const IGNORE_CONTACTS_PROPERTY_IDENTIFIER As String = "IgnoreContacts"
    Public Property IgnoreContacts As Boolean
        Get
            Return _IgnoreContacts
        End Get
        Set(value As Boolean)
            If _IgnoreContacts <> value Then
                _IgnoreContacts = value
                OnPropertyChanged("IgnoreContacts")
            End If
        End Set
    End Property

    Dim _Rotation As Double

    Public Const ROTATION_PROPERTY_IDENTIFIER As String = "Rotation"
    ''' <summary>
    ''' Radians, with the same EPSILON rule as the angle limits; FlipOrientation negates it.
    ''' </summary>
    Public Property Rotation As Double
        Get
            Return _Rotation
        End Get
        Set(value As Double)
            If Not (Math.Abs(_Rotation - value) < EPSILON) Then
                _Rotation = value
                OnPropertyChanged("Rotation")
                OnPropertyChanged("RotationDegrees")
            End If
        End Set
    End Property

    Dim _RotationDegrees As Double
    Public Const ROTATION_DEGREES_PROPERTY_IDENTIFIER As String = "RotationDegrees"
    ''' <summary>
    ''' Reads and writes through Rotation, so the radian value is the one that is stored: writing 90
    ''' stores π/2 and raises both notifications.
    ''' </summary>
    Public Property RotationDegrees As Double
        Get
            Return Rotation / Math.PI * 180
        End Get
        Set(value As Double)
            Rotation = value / 180 * Math.PI
        End Set
    End Property

    Dim _ExtendToBreakthrough As Boolean
    Public Const EXTEND_TO_BREAKTHROUGH_PROPERTY_IDENTIFIER As String = "ExtendToBreakthrough"
    Public Property ExtendToBreakthrough As Boolean
        Get
            Return _ExtendToBreakthrough
        End Get
        Set(value As Boolean)
            If _ExtendToBreakthrough <> value Then
                _ExtendToBreakthrough = value
                OnPropertyChanged("ExtendToBreakthrough")
            End If
        End Set
    End Property

    Dim _MaxHoleLength As Double
    Public Const MAX_HOLE_LENGTH_PROPERTY_IDENTIFIER As String = "MaxHoleLength"
    Public Property MaxHoleLength As Double
        Get
            Return _MaxHoleLength
        End Get
        Set(value As Double)
            If _MaxHoleLength <> value Then
                _MaxHoleLength = value
                OnPropertyChanged("MaxHoleLength")
            End If
        End Set
    End Property

    Dim _OffsetToContact As Double
    Public Const OFFSET_TO_CONTACT_PROPERTY_IDENTIFIER As String = "OffsetToContact"
    Public Property OffsetToContact As Double
        Get
            Return _OffsetToContact
        End Get
        Set(value As Double)
            If _OffsetToContact <> value Then
                _OffsetToContact = value
                OnPropertyChanged("OffsetToContact")
            End If
        End Set
    End Property

    Dim _IntervalWidth As Double
    Public Const INTERVAL_WIDTH_PROPERTY_IDENTIFIER As String = "IntervalWidth"
    Public Property IntervalWidth As Double
        Get
            Return _IntervalWidth
        End Get
        Set(value As Double)
            If _IntervalWidth <> value Then
                _IntervalWidth = value
                OnPropertyChanged("IntervalWidth")
            End If
        End Set
    End Property

    Dim _IntervalOffset As Double
    Public Const INTERVAL_OFFSET_PROPERTY_IDENTIFIER As String = "IntervalOffset"
    Public Property IntervalOffset As Double
        Get
            Return _IntervalOffset
        End Get
        Set(value As Double)
            If _IntervalOffset <> value Then
                _IntervalOffset = value
                OnPropertyChanged("IntervalOffset")
            End If
        End Set
    End Property

    Dim _UseInterval As Boolean
    Public Const USE_INTERVAL_PROPERTY_IDENTIFIER As String = "UseInterval"
    Public Property UseInterval As Boolean
        Get
            Return _UseInterval
        End Get
        Set(value As Boolean)
            If _UseInterval <> value Then
                _UseInterval = value
                OnPropertyChanged("UseInterval")
            End If
        End Set
    End Property

    Dim _UseOffsetLine As Boolean
    Public Const USE_OFFSET_LINE_PROPERTY_IDENTIFIER As String = "UseOffsetLine"

    Public Property UseOffsetLine As Boolean
        Get
            Return _UseOffsetLine
        End Get
        Set(value As Boolean)
            If _UseOffsetLine <> value Then
                _UseOffsetLine = value
                OnPropertyChanged("UseOffsetLine")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This identifier and the two that follow use a PI_ prefix, but each still holds the exact
    ''' name passed to OnPropertyChanged.
    ''' </summary>
    Public Const PI_USE_TRUE_OFFSET As String = "UseTrueOffset"
    Dim _UseTrueOffset As Boolean
    Public Property UseTrueOffset As Boolean
        Get
            Return _UseTrueOffset
        End Get
        Set(value As Boolean)
            If _UseTrueOffset <> value Then
                _UseTrueOffset = value
                OnPropertyChanged("UseTrueOffset")
            End If
        End Set
    End Property

    Dim _UseTrueBurdens As Boolean
    Public Const PI_USE_TRUE_BURDENS As String = "UseTrueBurdens"
    Public Property UseTrueBurdens As Boolean
        Get
            Return _UseTrueBurdens
        End Get
        Set(value As Boolean)
            If value <> _UseTrueBurdens Then
                _UseTrueBurdens = value
                OnPropertyChanged("UseTrueBurdens")
            End If
        End Set
    End Property

    Dim _IsDrillRegionAlignedReferencePoint As Boolean
    Public Const PI_IS_DRILL_REGION_ALIGNED_REFERENCE_POINT As String = "IsDrillRegionAlignedReferencePoint"
    Public Property IsDrillRegionAlignedReferencePoint As Boolean
        Get
            Return _IsDrillRegionAlignedReferencePoint
        End Get
        Set(value As Boolean)
            If _IsDrillRegionAlignedReferencePoint <> value Then
                _IsDrillRegionAlignedReferencePoint = value
                OnPropertyChanged("IsDrillRegionAlignedReferencePoint")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Mirrors the orientation: rotation changes sign, and the angle range is negated and swapped
    ''' so a low-to-high range stays low to high; -10° to 30° becomes -30° to 10°.
    ''' </summary>
    Public Sub FlipOrientation()
        Rotation = Rotation * -1
        ' Keeps the old minimum because the next line overwrites _MinAngle before MaxAngle needs
        ' it.
        Dim minVal As Double = _MinAngle
        MinAngle = -1 * _MaxAngle
        MaxAngle = -1 * minVal
    End Sub

    ''' <summary>
    ''' Reads fields in exactly the order writeToStream writes them. Each If v &gt;= n block covers
    ''' fields added in layout version n, so an older stream stops before them and those fields keep
    ''' their defaults.
    ''' </summary>
    Private Sub readFromStream(inputStream As IO.Stream)
        ' Left undisposed so the caller's stream is not closed when reading ends.
        Dim reader As New IO.BinaryReader(inputStream)
        ' The stored version decides which of the blocks below are read.
        Dim v As Integer = reader.ReadInt32()
        VersionHelpers.CheckVersion(VERSION, v, Me.GetType().Name)
        _Spacing = reader.ReadDouble()
        ' HoleRadius, MinAngle, MaxAngle and IsDrillRegionAlignedReferencePoint go through their
        ' setters while the rest are written as fields. No handler can be attached yet during
        ' construction, but the angle tolerance still applies: a stored angle within 1.0E-06 of
        ' zero is not applied.
        HoleRadius = reader.ReadDouble()
        MinAngle = reader.ReadDouble()
        MaxAngle = reader.ReadDouble()
        _MinCollarSpacing = reader.ReadDouble()
        _MinHoleLength = reader.ReadDouble()
        _ParallelHoles = reader.ReadBoolean()
        _DicingParameter = reader.ReadInt32()
        If v >= 2 Then
            _IgnoreContacts = reader.ReadBoolean()
            ' Three doubles that writeToStream fills with 0.0, read only to keep the position
            ' aligned with the next field.
            reader.ReadDouble()
            reader.ReadDouble()
            reader.ReadDouble()
        End If
        If v >= 3 Then
            _Rotation = reader.ReadDouble()
        End If
        If v >= 4 Then
            _MaxHoleLength = reader.ReadDouble()
            _ExtendToBreakthrough = reader.ReadBoolean()
        End If
        If v >= 5 Then
            _OffsetToContact = reader.ReadDouble()
        End If
        If v >= 6 Then
            ' Read and discarded for the same reason; the writer supplies False and two zeros in
            ' these slots.
            Dim ignoreFilter As Boolean = reader.ReadBoolean()
            Dim ignoredValue1 As Double = reader.ReadDouble()
            Dim ignoredValue2 As Double = reader.ReadDouble()
        End If
        If v >= 7 Then
            _UseInterval = reader.ReadBoolean()
            _IntervalOffset = reader.ReadDouble()
            _IntervalWidth = reader.ReadDouble()
            _UseOffsetLine = reader.ReadBoolean()

        End If
        If v >= 8 Then
            _UseTrueOffset = reader.ReadBoolean()
        End If
        If v >= 9 Then
            _UseTrueBurdens = reader.ReadBoolean()
        End If
        If v >= 10 Then
            ' One more discarded slot, written as 0.0.
            reader.ReadDouble()
        End If
        If v >= 11 Then
            IsDrillRegionAlignedReferencePoint = reader.ReadBoolean()
        End If
    End Sub

    ''' <summary>
    ''' Always writes the full current layout, starting with VERSION so a reader can choose which
    ''' blocks to read, with placeholder values where readFromStream skips. Changing any type or
    ''' position here breaks reading of data already written unless readFromStream changes in step.
    ''' </summary>
    Public Sub writeToStream(ByVal outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
        ' Left undisposed so outputStream stays open; Clone depends on that to rewind and read the
        ' same stream.
        Dim writer As New BinaryWriter(outputStream)
        writer.Write(VERSION)
        writer.Write(_Spacing)
        writer.Write(_HoleRadius)
        writer.Write(_MinAngle)
        writer.Write(_MaxAngle)
        writer.Write(_MinCollarSpacing)
        writer.Write(_MinHoleLength)
        writer.Write(_ParallelHoles)
        writer.Write(_DicingParameter)
        writer.Write(_IgnoreContacts)
        writer.Write(0.0)
        writer.Write(0.0)
        writer.Write(0.0)
        writer.Write(_Rotation)
        writer.Write(_MaxHoleLength)
        writer.Write(_ExtendToBreakthrough)
        writer.Write(_OffsetToContact)
        writer.Write(False)
        writer.Write(0.0)
        writer.Write(0.0)
        writer.Write(_UseInterval)
        writer.Write(_IntervalOffset)
        writer.Write(_IntervalWidth)
        writer.Write(_UseOffsetLine)
        writer.Write(_UseTrueOffset)
        writer.Write(_UseTrueBurdens)
        writer.Write(0.0)
        writer.Write(IsDrillRegionAlignedReferencePoint)
    End Sub

    ''' <summary>
    ''' Deep-copies by writing into memory and reading back, so every field in the binary layout is
    ''' copied and the copy starts with no event subscribers.
    ''' </summary>
    Public Function Clone() As DrillingParameters
        Dim stream As New IO.MemoryStream
        writeToStream(stream, iRing.Aegis.Base.Version.NULL)
        ' Rewinds because writing left the position at the end, where the first ReadInt32 would
        ' hit the end of the stream.
        stream.Seek(0, SeekOrigin.Begin)
        Return New DrillingParameters(stream)
    End Function

    ''' <summary>
    ''' Satisfies ICloneable under another name because Clone already returns the typed copy.
    ''' </summary>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Requires the exact runtime type, so an instance of a derived class never equals one
        ' here, even with identical fields.
        If obj Is Nothing OrElse Not obj.GetType Is GetType(DrillingParameters) Then
            Return False
        Else
            Return Equals1(CType(obj, DrillingParameters))
        End If
    End Function

    ''' <summary>
    ''' Null-tolerant form: two Nothing values are equal, a single Nothing is not, and otherwise the
    ''' instance overload decides.
    ''' </summary>
    Public Overloads Shared Function Equals(o1 As DrillingParameters, o2 As DrillingParameters) As Boolean
        If o1 Is Nothing AndAlso o2 Is Nothing Then
            Return True
        ElseIf o1 Is Nothing OrElse o2 Is Nothing Then
            Return False
        Else
            Return o1.Equals(o2)
        End If
    End Function

    ''' <summary>
    ''' Compares the stored fields with exact equality, not the EPSILON tolerance the setters use,
    ''' so angles differing by less than 1.0E-06 still make two objects unequal; the converter and
    ''' VERSION take no part.
    ''' </summary>
    Public Function Equals1(other As DrillingParameters) As Boolean Implements IEquatable(Of DrillingParameters).Equals
        ' Cheapest checks first: any mismatch in spacing, radius or angle limits returns at once.
        If _Spacing <> other._Spacing OrElse _HoleRadius <> other._HoleRadius OrElse _MinAngle <> other._MinAngle OrElse
           _MaxAngle <> other._MaxAngle Then
            Return False
        End If
        If _MinCollarSpacing = other._MinCollarSpacing AndAlso
           _MinHoleLength = other._MinHoleLength AndAlso
           _ParallelHoles = other._ParallelHoles AndAlso
           _DicingParameter = other._DicingParameter AndAlso
           _IgnoreContacts = other._IgnoreContacts AndAlso
           _Rotation = other._Rotation AndAlso
           _MaxHoleLength = other._MaxHoleLength Then
            If _ExtendToBreakthrough <> other._ExtendToBreakthrough OrElse _UseTrueOffset <> other._UseTrueOffset OrElse _UseTrueBurdens <> other._UseTrueBurdens OrElse
               _UseOffsetLine <> other._UseOffsetLine OrElse _ExtendToBreakthrough <> other._ExtendToBreakthrough OrElse _IgnoreContacts <> other.IgnoreContacts OrElse
               _IntervalOffset <> other._IntervalOffset OrElse _UseInterval <> other._UseInterval OrElse _OffsetToContact <> other._OffsetToContact OrElse
               _IntervalWidth <> other._IntervalWidth Then
                Return False
            End If
            Return _IsDrillRegionAlignedReferencePoint = other._IsDrillRegionAlignedReferencePoint
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode()
    End Function

#Region "Data Save Class"

    ''' <summary>
    ''' The snapshot holds the diameter in display units rather than the stored radius.
    ''' </summary>
    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    Public Shared Function LoadFromSaveObject(data As DataSaveClass) As DrillingParameters
        Return DataSaveClass.LoadToDrillingParametersObject(data)
    End Function

    <LicenseProvider(GetType(ModuleLicenseProvider))>
    Partial Public Class DataSaveClass
        ''' <summary>
        ''' Flat property bag with no version number and no notifications; HoleDiameter is in
        ''' millimetres, and the angles and rotation are in radians, as in the outer properties it
        ''' copies.
        ''' </summary>
        Public Property Spacing As Double
        Public Property HoleDiameter As Double
        Public Property MinAngle As Double
        Public Property MaxAngle As Double
        Public Property MinCollarSpacing As Double
        Public Property MinHoleLength As Double
        Public Property ParallelHoles As Boolean
        Public Property DicingParameter As Integer
        Public Property IgnoreContacts As Boolean
        Public Property Rotation As Double
        Public Property ExtendToBreakthrough As Boolean
        Public Property MaxHoleLength As Double
        Public Property OffsetToContact As Double
        Public Property IntervalWidth As Double
        Public Property IntervalOffset As Double
        Public Property UseInterval As Boolean
        Public Property UseOffsetLine As Boolean
        Public Property UseTrueOffset As Boolean
        Public Property UseTrueBurdens As Boolean
        Public Property IsDrillRegionAlignedReferencePoint As Boolean

        Shared Sub New()
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub

        ''' <summary>
        ''' Leaves every property at its default, so loading an untouched instance gives zeros and
        ''' False throughout.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies through the public getters, so HoleDiameter receives the converted diameter: a
        ''' 0.05 m radius arrives as 100.
        ''' </summary>
        Public Sub New(source As DrillingParameters)
            Spacing = source.Spacing
            HoleDiameter = source.HoleDiameter
            MinAngle = source.MinAngle
            MaxAngle = source.MaxAngle
            MinCollarSpacing = source.MinCollarSpacing
            MinHoleLength = source.MinHoleLength
            ParallelHoles = source.ParallelHoles
            DicingParameter = source.DicingParameter
            IgnoreContacts = source.IgnoreContacts
            Rotation = source.Rotation
            ExtendToBreakthrough = source.ExtendToBreakthrough
            MaxHoleLength = source.MaxHoleLength
            OffsetToContact = source.OffsetToContact
            IntervalWidth = source.IntervalWidth
            IntervalOffset = source.IntervalOffset
            UseInterval = source.UseInterval
            UseOffsetLine = source.UseOffsetLine
            UseTrueOffset = source.UseTrueOffset
            UseTrueBurdens = source.UseTrueBurdens
            IsDrillRegionAlignedReferencePoint = source.IsDrillRegionAlignedReferencePoint
        End Sub

        ''' <summary>
        ''' Builds a fresh instance through the public setters, so HoleDiameter is converted back to
        ''' a radius (100 becomes 0.05 m) and the angle tolerance applies. A value equal to the
        ''' default, such as a diameter of 0, leaves the field untouched.
        ''' </summary>
        Public Shared Function LoadToDrillingParametersObject(data As DataSaveClass) As DrillingParameters
            Dim returnValue As DrillingParameters
            Dim v As New DrillingParameters
            v.Spacing = data.Spacing
            v.HoleDiameter = data.HoleDiameter
            v.MinAngle = data.MinAngle
            v.MaxAngle = data.MaxAngle
            v.MinCollarSpacing = data.MinCollarSpacing
            v.MinHoleLength = data.MinHoleLength
            v.ParallelHoles = data.ParallelHoles
            v.DicingParameter = data.DicingParameter
            v.IgnoreContacts = data.IgnoreContacts
            v.Rotation = data.Rotation
            v.ExtendToBreakthrough = data.ExtendToBreakthrough
            v.MaxHoleLength = data.MaxHoleLength
            v.OffsetToContact = data.OffsetToContact
            v.IntervalWidth = data.IntervalWidth
            v.IntervalOffset = data.IntervalOffset
            v.UseInterval = data.UseInterval
            v.UseOffsetLine = data.UseOffsetLine
            v.UseTrueOffset = data.UseTrueOffset
            v.UseTrueBurdens = data.UseTrueBurdens
            v.IsDrillRegionAlignedReferencePoint = data.IsDrillRegionAlignedReferencePoint
            returnValue = v
            ' Assigning to the function name sets the value the function returns.
            LoadToDrillingParametersObject = returnValue
        End Function

    End Class
#End Region

End Class

End Namespace
