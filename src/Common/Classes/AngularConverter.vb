' Converts angles between radians and text under a configurable convention that labels four axis
' directions and the four quadrants between them, each with a prefix, a degree value and a
' postfix. Format and GetAngularComponents reduce radians to [0, 2π), pick the axis or quadrant
' the angle falls on, and interpolate the quadrant's degrees through GetBisectors and
' CalculateBisectorX. Parse splits text into prefix, number and postfix, then either matches an
' axis exactly or searches the quadrants with IsInStartEndRangeWithScale and turns the number back
' into radians with CalculateQuadrantValue. A dump flag routes values through the dump
' conversions, and an azimuth flag bypasses the tables and uses plain degrees. Read, Write and
' Readv1 stream the table in a fixed, versioned field order, and Clone copies an instance by
' writing it to memory and reading it back.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Classes
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Math

Namespace Common.Classes
<LicenseProvider(GetType(AngularConverterLicenseProvider))> _
Partial Public Class AngularConverter
    Implements IAngleConverter
    Implements IEquatable(Of AngularConverter)
    Implements ICloneable
    Implements IStreamable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Numbers the quadrants as whichQuadrant reports them: quad2 spans [0, π/2) after North, quad3
    ''' [π/2, π), quad4 [π, 3π/2) and quad1 [3π/2, 2π), the same split that Format uses.
    ''' </summary>
    Public Enum QuadrantNumber
        quad1 = 1
        quad2 = 2
        quad3 = 3
        quad4 = 4
    End Enum

#Region " Fields "

    ''' <summary>
    ''' Raised by OnPropertyChanged. The names the setters pass equal the *_PROPERTY_IDENTIFIER
    ''' constants below, so listeners can compare against those constants instead of literals.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each constant pairs with the field after it and is the name its setter reports; m_Id is the
    ''' convention's label, and it is the first constructor argument and the first value streamed.
    ''' </summary>
    Public Const ID_PROPERTY_IDENTIFIER As String = "Id"
    Private m_Id As String

    Public Const NORTH_AXIS_POSTFIX_PROPERTY_IDENTIFIER As String = "NorthAxisPostfix"
    Private m_NorthAxisPostfix As String

    Public Const SOUTH_AXIS_POSTFIX_PROPERTY_IDENTIFIER As String = "SouthAxisPostfix"
    Private m_SouthAxisPostfix As String

    Public Const EAST_AXIS_POSTFIX_PROPERTY_IDENTIFIER As String = "EastAxisPostfix"
    Private m_EastAxisPostfix As String

    Public Const WEST_AXIS_POSTFIX_PROPERTY_IDENTIFIER As String = "WestAxisPostfix"
    Private m_WestAxisPostfix As String

    Public Const WEST_AXIS_PREFIX_PROPERTY_IDENTIFIER As String = "WestAxisPrefix"
    Private m_WestAxisPrefix As String

    Public Const EAST_AXIS_PREFIX_PROPERTY_IDENTIFIER As String = "EastAxisPrefix"
    Private m_EastAxisPrefix As String

    Public Const NORTH_AXIS_PREFIX_PROPERTY_IDENTIFIER As String = "NorthAxisPrefix"
    Private m_NorthAxisPrefix As String

    Public Const SOUTH_AXIS_PREFIX_PROPERTY_IDENTIFIER As String = "SouthAxisPrefix"
    Private m_SouthAxisPrefix As String


    Public Const WEST_AXIS_VALUE_PROPERTY_IDENTIFIER As String = "WestAxisValue"
    ''' <summary>
    ''' Axis values are the degrees shown for the exact axis radians 0, π/2, π and 3π/2; Format
    ''' prints them as they are, and Parse must match them exactly to return an axis.
    ''' </summary>
    Private m_WestAxisValue As Double

    Public Const EAST_AXIS_VALUE_PROPERTY_IDENTIFIER As String = "EastAxisValue"
    Private m_EastAxisValue As Double

    Public Const NORTH_AXIS_VALUE_PROPERTY_IDENTIFIER As String = "NorthAxisValue"
    Private m_NorthAxisValue As Double

    Public Const SOUTH_AXIS_VALUE_PROPERTY_IDENTIFIER As String = "SouthAxisValue"
    Private m_SouthAxisValue As Double

    Public Const QUADRANT1_VALUE_PROPERTY_IDENTIFIER As String = "Quadrant1Value"
    ''' <summary>
    ''' Quadrant values are the join vertex handed to GetBisectors; they affect the result only when
    ''' the two neighbouring axis values are more than 90 apart.
    ''' </summary>
    Private m_Quadrant1Value As Double

    Public Const QUADRANT2_VALUE_PROPERTY_IDENTIFIER As String = "Quadrant2Value"
    Private m_Quadrant2Value As Double

    Public Const QUADRANT3_VALUE_PROPERTY_IDENTIFIER As String = "Quadrant3Value"
    Private m_Quadrant3Value As Double

    Public Const QUADRANT4_VALUE_PROPERTY_IDENTIFIER As String = "Quadrant4Value"
    Private m_Quadrant4Value As Double


    Public Const QUADRANT4_PREFIX_PROPERTY_IDENTIFIER As String = "Quadrant4Prefix"
    ''' <summary>
    ''' Quadrant labels belong to the whole quadrant: Parse first requires the typed prefix and
    ''' postfix to occur among them, and then the range search requires both to equal those of the
    ''' candidate quadrant.
    ''' </summary>
    Private m_Quadrant4Prefix As String

    Public Const QUADRANT3_PREFIX_PROPERTY_IDENTIFIER As String = "Quadrant3Prefix"
    Private m_Quadrant3Prefix As String

    Public Const QUADRANT2_PREFIX_PROPERTY_IDENTIFIER As String = "Quadrant2Prefix"
    Private m_Quadrant2Prefix As String

    Public Const QUADRANT1_PREFIX_PROPERTY_IDENTIFIER As String = "Quadrant1Prefix"
    Private m_Quadrant1Prefix As String

    Public Const QUADRANT1_POSTFIX_PROPERTY_IDENTIFIER As String = "Quadrant1Postfix"
    Private m_Quadrant1Postfix As String

    Public Const QUADRANT2_POSTFIX_PROPERTY_IDENTIFIER As String = "Quadrant2Postfix"
    Private m_Quadrant2Postfix As String

    Public Const QUADRANT3_POSTFIX_PROPERTY_IDENTIFIER As String = "Quadrant3Postfix"
    Private m_Quadrant3Postfix As String

    Public Const QUADRANT4_POSTFIX_PROPERTY_IDENTIFIER As String = "Quadrant4Postfix"
    Private m_Quadrant4Postfix As String

    Public Const FILE_NAME_PROPERTY_IDENTIFIER As String = "FileName"
    ''' <summary>
    ''' Not assigned by the constructors, Read or Readv1, and not written by Write, yet Equals
    ''' compares it.
    ''' </summary>
    Private m_FileName As String

    ''' <summary>
    ''' Version stamp that Write puts first in the stream; Read hands the stored number to
    ''' CheckVersion and sends streams below 2 to Readv1.
    ''' </summary>
    Private m_Version As Integer = 2

#End Region


#Region "Contructors"

    ''' <summary>
    ''' Runs once before the type is first used, so every construction, the shared factory lists
    ''' included, follows LicenseManager.Validate, which throws LicenseException when the provider
    ''' refuses the type.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(AngularConverter))
    End Sub

    ''' <summary>
    ''' A default converter: empty prefixes and postfixes (Write needs them non-null) and zero values.
    ''' </summary>
    Public Sub New()
        ' The id is empty too. With every axis value 0, each quadrant span is 0 rather than 90, so
        ' Format shows 0 on the exact axes and NaN inside the quadrants.
        Me.New(String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty, String.Empty, 0, String.Empty)
    End Sub

    Public Sub New(ByVal inputStream As Stream)
        ' All state comes from the stream, which must be positioned at a version number written by
        ' Write; Clone builds its copy through this constructor.
        Me.Read(inputStream)
    End Sub

    ''' <summary>
    ''' Prefix, value (degrees) and postfix of each axis and quadrant, in increasing angle: North, quadrant 2,
    ''' West, quadrant 3, South, quadrant 4, East, quadrant 1.
    ''' </summary>
    Public Sub New(ByVal id As String,
                   ByVal northPrefix As String, ByVal northValue As Double, ByVal northPostfix As String,
                   ByVal quadrant2Prefix As String, ByVal quadrant2Value As Double, ByVal quadrant2Postfix As String,
                   ByVal westPrefix As String, ByVal westValue As Double, ByVal westPostfix As String,
                   ByVal quadrant3Prefix As String, ByVal quadrant3Value As Double, ByVal quadrant3Postfix As String,
                   ByVal southPrefix As String, ByVal southValue As Double, ByVal southPostfix As String,
                   ByVal quadrant4Prefix As String, ByVal quadrant4Value As Double, ByVal quadrant4Postfix As String,
                   ByVal eastPrefix As String, ByVal eastValue As Double, ByVal eastPostfix As String,
                   ByVal quadrant1Prefix As String, ByVal quadrant1Value As Double, ByVal quadrant1Postfix As String)
        ' Values are stored as given; Format interpolates a quadrant only when its bounding axis
        ' values end up exactly 90 apart after GetBisectors.
        m_Id = id
        m_NorthAxisPrefix = northPrefix : m_NorthAxisValue = northValue : m_NorthAxisPostfix = northPostfix
        m_Quadrant2Prefix = quadrant2Prefix : m_Quadrant2Value = quadrant2Value : m_Quadrant2Postfix = quadrant2Postfix
        m_WestAxisPrefix = westPrefix : m_WestAxisValue = westValue : m_WestAxisPostfix = westPostfix
        m_Quadrant3Prefix = quadrant3Prefix : m_Quadrant3Value = quadrant3Value : m_Quadrant3Postfix = quadrant3Postfix
        m_SouthAxisPrefix = southPrefix : m_SouthAxisValue = southValue : m_SouthAxisPostfix = southPostfix
        m_Quadrant4Prefix = quadrant4Prefix : m_Quadrant4Value = quadrant4Value : m_Quadrant4Postfix = quadrant4Postfix
        m_EastAxisPrefix = eastPrefix : m_EastAxisValue = eastValue : m_EastAxisPostfix = eastPostfix
        m_Quadrant1Prefix = quadrant1Prefix : m_Quadrant1Value = quadrant1Value : m_Quadrant1Postfix = quadrant1Postfix
    End Sub

#End Region


#Region " Properties "

    ''' <summary>
    ''' Public, so callers can raise the event for any name; the setters call it with their own
    ''' property name.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' This setter and the seven after it, through NorthAxisPrefix, raise PropertyChanged on every
    ''' assignment, even when the value is unchanged; from SouthAxisPrefix on, the setters raise it
    ''' only on a real change.
    ''' </summary>
    Public Property Id() As String
        Get
            Return m_Id
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals compares ordinally and case-sensitively and accepts Nothing
            ' on either side, so changing only the letter case counts as a change, although Parse
            ' ignores case.
            If Not String.Equals(Me.m_Id, value) Then
                Me.m_Id = value
            End If
            Me.OnPropertyChanged("Id")
        End Set
    End Property

    Public Property NorthAxisPostfix() As String
        Get
            Return m_NorthAxisPostfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_NorthAxisPostfix, value) Then
                Me.m_NorthAxisPostfix = value
            End If
            Me.OnPropertyChanged("NorthAxisPostfix")
        End Set
    End Property

    Public Property SouthAxisPostfix() As String
        Get
            Return m_SouthAxisPostfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_SouthAxisPostfix, value) Then
                Me.m_SouthAxisPostfix = value
            End If
            Me.OnPropertyChanged("SouthAxisPostfix")
        End Set
    End Property

    Public Property EastAxisPostfix() As String
        Get
            Return m_EastAxisPostfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_EastAxisPostfix, value) Then
                Me.m_EastAxisPostfix = value
            End If
            Me.OnPropertyChanged("EastAxisPostfix")
        End Set
    End Property

    Public Property WestAxisPostfix() As String
        Get
            Return m_WestAxisPostfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_WestAxisPostfix, value) Then
                Me.m_WestAxisPostfix = value
            End If
            Me.OnPropertyChanged("WestAxisPostfix")
        End Set
    End Property

    Public Property WestAxisPrefix() As String
        Get
            Return m_WestAxisPrefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_WestAxisPrefix, value) Then
                Me.m_WestAxisPrefix = value
            End If
            Me.OnPropertyChanged("WestAxisPrefix")
        End Set
    End Property

    Public Property EastAxisPrefix() As String
        Get
            Return m_EastAxisPrefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_EastAxisPrefix, value) Then
                Me.m_EastAxisPrefix = value
            End If
            Me.OnPropertyChanged("EastAxisPrefix")
        End Set
    End Property


    Public Property NorthAxisPrefix() As String
        Get
            Return m_NorthAxisPrefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_NorthAxisPrefix, value) Then
                Me.m_NorthAxisPrefix = value
            End If
            Me.OnPropertyChanged("NorthAxisPrefix")
        End Set
    End Property

    Public Property SouthAxisPrefix() As String
        Get
            Return m_SouthAxisPrefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_SouthAxisPrefix, value) Then
                Me.m_SouthAxisPrefix = value
                Me.OnPropertyChanged("SouthAxisPrefix")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Double &lt;&gt; is true whenever either side is NaN, so assigning NaN raises PropertyChanged
    ''' each time, even when the field already holds NaN.
    ''' </summary>
    Public Property WestAxisValue() As Double
        Get
            Return m_WestAxisValue
        End Get
        Set(ByVal value As Double)
            If Me.m_WestAxisValue <> value Then
                Me.m_WestAxisValue = value
                Me.OnPropertyChanged("WestAxisValue")
            End If
        End Set
    End Property

    Public Property EastAxisValue() As Double
        Get
            Return m_EastAxisValue
        End Get
        Set(ByVal value As Double)
            If Me.m_EastAxisValue <> value Then
                Me.m_EastAxisValue = value
                Me.OnPropertyChanged("EastAxisValue")
            End If
        End Set
    End Property

    Public Property NorthAxisValue() As Double
        Get
            Return m_NorthAxisValue
        End Get
        Set(ByVal value As Double)
            If Me.m_NorthAxisValue <> value Then
                Me.m_NorthAxisValue = value
                Me.OnPropertyChanged("NorthAxisValue")
            End If
        End Set
    End Property

    Public Property SouthAxisValue() As Double
        Get
            Return m_SouthAxisValue
        End Get
        Set(ByVal value As Double)
            If Me.m_SouthAxisValue <> value Then
                Me.m_SouthAxisValue = value
                Me.OnPropertyChanged("SouthAxisValue")
            End If
        End Set
    End Property

    Public Property Quadrant1Value() As Double
        Get
            Return m_Quadrant1Value
        End Get
        Set(ByVal value As Double)
            If Me.m_Quadrant1Value <> value Then
                Me.m_Quadrant1Value = value
                Me.OnPropertyChanged("Quadrant1Value")
            End If
        End Set
    End Property

    Public Property Quadrant2Value() As Double
        Get
            Return m_Quadrant2Value
        End Get
        Set(ByVal value As Double)
            If Me.m_Quadrant2Value <> value Then
                Me.m_Quadrant2Value = value
                Me.OnPropertyChanged("Quadrant2Value")
            End If
        End Set
    End Property

    Public Property Quadrant3Value() As Double
        Get
            Return m_Quadrant3Value
        End Get
        Set(ByVal value As Double)
            If Me.m_Quadrant3Value <> value Then
                Me.m_Quadrant3Value = value
                Me.OnPropertyChanged("Quadrant3Value")
            End If
        End Set
    End Property

    Public Property Quadrant4Value() As Double
        Get
            Return m_Quadrant4Value
        End Get
        Set(ByVal value As Double)
            If Me.m_Quadrant4Value <> value Then
                Me.m_Quadrant4Value = value
                Me.OnPropertyChanged("Quadrant4Value")
            End If
        End Set
    End Property

    Public Property Quadrant4Prefix() As String
        Get
            Return m_Quadrant4Prefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant4Prefix, value) Then
                Me.m_Quadrant4Prefix = value
                Me.OnPropertyChanged("Quadrant4Prefix")
            End If
        End Set
    End Property

    Public Property Quadrant3Prefix() As String
        Get
            Return m_Quadrant3Prefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant3Prefix, value) Then
                Me.m_Quadrant3Prefix = value
                Me.OnPropertyChanged("Quadrant3Prefix")
            End If
        End Set
    End Property

    Public Property Quadrant2Prefix() As String
        Get
            Return m_Quadrant2Prefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant2Prefix, value) Then
                Me.m_Quadrant2Prefix = value
                Me.OnPropertyChanged("Quadrant2Prefix")
            End If
        End Set
    End Property

    Public Property Quadrant1Prefix() As String
        Get
            Return m_Quadrant1Prefix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant1Prefix, value) Then
                Me.m_Quadrant1Prefix = value
                Me.OnPropertyChanged("Quadrant1Prefix")
            End If
        End Set
    End Property

    Public Property Quadrant1Postfix() As String
        Get
            Return m_Quadrant1Postfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant1Postfix, value) Then
                Me.m_Quadrant1Postfix = value
                Me.OnPropertyChanged("Quadrant1Postfix")
            End If
        End Set
    End Property

    Public Property Quadrant2Postfix() As String
        Get
            Return m_Quadrant2Postfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant2Postfix, value) Then
                Me.m_Quadrant2Postfix = value
                Me.OnPropertyChanged("Quadrant2Postfix")
            End If
        End Set
    End Property

    Public Property Quadrant3Postfix() As String
        Get
            Return m_Quadrant3Postfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant3Postfix, value) Then
                Me.m_Quadrant3Postfix = value
                Me.OnPropertyChanged("Quadrant3Postfix")
            End If
        End Set
    End Property

    Public Property Quadrant4Postfix() As String
        Get
            Return m_Quadrant4Postfix
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_Quadrant4Postfix, value) Then
                Me.m_Quadrant4Postfix = value
                Me.OnPropertyChanged("Quadrant4Postfix")
            End If
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me.m_FileName, value) Then
                Me.m_FileName = value
                Me.OnPropertyChanged("FileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, Format, FormatDecimal and Parse skip the axis and quadrant fields and treat
    ''' numbers as plain degrees; GetAzimuthConverter sets it. It is not streamed or compared by
    ''' Equals, so a Clone comes back with it False.
    ''' </summary>
    Protected Property IsInstanceAzimuthCalculator As Boolean

#End Region


#Region "Private functions"

    Private Function CalculateBisectorX(ByVal radValue1 As Double, ByVal radValue2 As Double) As Double
        Dim quadraValue As Double
        Dim maxAngle As Double
        Dim minAngle As Double
        Dim differenceMinMax As Double
        Dim result As Double

        maxAngle = System.Math.Max(radValue1, radValue2)
        minAngle = System.Math.Min(radValue1, radValue2)
        differenceMinMax = maxAngle - minAngle

        If differenceMinMax = 90 Then
            quadraValue = differenceMinMax / 2
        Else
            If minAngle = 0 Then
                If 360 - maxAngle = 90 Then
                    quadraValue = (360 - maxAngle) / 2
                    result = radValue1 + quadraValue
                    If result > 360 Then
                        result = radValue1 - quadraValue
                    End If
                    Return result
                End If
            End If
            result = (maxAngle - 90) / 2
            Return result
        End If

        result = radValue1 + quadraValue

        If result > maxAngle Then
            result = radValue1 - quadraValue
        End If

        Return result

    End Function

    ''' <summary>
    ''' Prepares the two axis values that bound a quadrant. Pairs at most 90 apart come back
    ''' unchanged and the join vertex is ignored. For wider pairs the quadrant is taken to wrap
    ''' round 0/360: if the start lies exactly 45 from the join and the end farther, the end becomes
    ''' the start mirrored across the join, and the reverse applies to the start. Example: start
    ''' 270, join 315, end 0 gives start1 45 and end1 315, so the end becomes 315 + 45 = 360 and the
    ''' pair is (270, 360).
    ''' </summary>
    Private Function GetBisectors(ByVal startAngle As Double, ByVal joinVertexAngle As Double, ByVal endAngle As Double) As Tuple(Of Double, Double)
        Dim start1 As Double
        Dim end1 As Double

        If System.Math.Abs(startAngle - endAngle) > 90 Then
            start1 = System.Math.Abs(startAngle - joinVertexAngle)
            end1 = System.Math.Abs(endAngle - joinVertexAngle)

            If start1 = 45 AndAlso end1 > 45 Then
                endAngle = joinVertexAngle + (joinVertexAngle - startAngle)
            ElseIf end1 = 45 AndAlso start1 > 45 Then
                startAngle = joinVertexAngle + (joinVertexAngle - endAngle)
            Else
                ' Nothing means the quadrant cannot be used: CalculateBisectorX then returns NaN,
                ' CalculateQuadrantValue returns 0 and IsInStartEndRangeWithScale returns False.
                Return Nothing
            End If
        End If

        Return New Tuple(Of Double, Double)(startAngle, endAngle)

    End Function

    ''' <summary>
    ''' Maps a fraction of a quarter turn (0 at the start axis, 1 at the end axis) to the degrees
    ''' shown, by linear interpolation between the prepared axis values. Example from Default
    ''' Rotation with TX BT, quadrant 2: start 90, end 0 and scale 0.5 give 90 - 0.5 × 90 = 45.
    ''' </summary>
    Private Function CalculateBisectorX(ByVal startAngle As Double, ByVal joinVertexAngle As Double, ByVal endAngle As Double, ByVal scale As Double) As Double
        Dim absScale As Double = 0.0
        Dim result As Double
        Dim bisectors As Tuple(Of Double, Double)

        bisectors = Me.GetBisectors(startAngle, joinVertexAngle, endAngle)

        If bisectors Is Nothing Then
            Return Double.NaN
        End If

        startAngle = bisectors.Item1
        endAngle = bisectors.Item2

        ' The span must be exactly 90 after preparation; any other span, such as two equal axis
        ' values, gives NaN, and Format writes that NaN between the quadrant's prefix and postfix.
        If System.Math.Abs(startAngle - endAngle) = 90 Then
            If endAngle < startAngle Then
                ' Handles descending conventions as well: the value always moves from startAngle
                ' toward endAngle as the scale grows.
                absScale = startAngle - scale * (startAngle - endAngle)
            Else
                absScale = startAngle + scale * (endAngle - startAngle)
            End If
        Else
            Return Double.NaN
        End If

        result = absScale
        Return result

    End Function

    ''' <summary>
    ''' Inverse of the four-argument CalculateBisectorX, used by Parse: turns degrees inside a
    ''' quadrant into radians measured from the quadrant's start axis. (max - scale) / (max - min)
    ''' is the distance from the top of the range, and it is flipped to 1 - result when values rise
    ''' from start to end. Example from Default Rotation Right Based, quadrant 4: start 180, end 90
    ''' and value 100 give 80 / 90 ≈ 0.889, kept because the start is larger; times π/2 that is ≈
    ''' 1.396.
    ''' </summary>
    Private Function CalculateQuadrantValue(ByVal startAngle As Double, ByVal joinVertexAngle As Double, ByVal endAngle As Double, ByVal scale As Double) As Double
        Dim result As Double
        Dim maxAngle As Double
        Dim minAngle As Double
        Dim bisectors As Tuple(Of Double, Double)

        bisectors = Me.GetBisectors(startAngle, joinVertexAngle, endAngle)

        If bisectors Is Nothing Then
            Return 0.0
        End If

        startAngle = bisectors.Item1
        endAngle = bisectors.Item2

        maxAngle = System.Math.Max(startAngle, endAngle)
        minAngle = System.Math.Min(startAngle, endAngle)

        ' No 90 span is required here; the fraction uses whatever span the prepared pair has, and
        ' equal axis values give 0 / 0, which is NaN.
        result = (maxAngle - scale) / (maxAngle - minAngle)

        If startAngle < endAngle Then
            result = 1 - result
        End If

        '90 is the length of every quadrant, in radians = Math.PI / 2
        Dim radValue As Double = result * System.Math.PI / 2.0

        Return radValue

    End Function

    ''' <summary>
    ''' Decides whether parsed text belongs to one quadrant: its prefix and postfix must equal the
    ''' quadrant's, ignoring case, and the number must lie between the prepared axis values, both
    ''' ends included.
    ''' </summary>
    Private Function IsInStartEndRangeWithScale(ByVal start As Double, ByVal joinVertex As Double, ByVal eend As Double, ByVal startPrefix As String, ByVal startPostfix As String, ByVal prefix As String, ByVal scale As Double, ByVal postfix As String) As Boolean
        Dim result As Boolean

        Dim bisectors As Tuple(Of Double, Double)

        If Not IsSameText(startPrefix, prefix) OrElse Not IsSameText(startPostfix, postfix) Then
            Return False
        End If

        bisectors = Me.GetBisectors(start, joinVertex, eend)

        If bisectors Is Nothing Then
            Return False
        End If

        start = bisectors.Item1
        eend = bisectors.Item2

        Dim minimun As Double = System.Math.Min(start, eend)
        Dim maximun As Double = System.Math.Max(start, eend)

        result = scale >= minimun AndAlso scale <= maximun

        Return result

    End Function

    ''' <summary>
    ''' Ordinal and case-insensitive. Two Nothing values compare equal, but Nothing sorts before
    ''' every string, so it never equals String.Empty.
    ''' </summary>
    Private Function IsSameText(ByVal value As String, ByVal compareTo As String) As Boolean
        Return String.Compare(value, compareTo, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' Axis test for Parse: the labels are compared as in IsSameText and the number must equal the
    ''' axis value exactly, so 90.0 matches 90 but 90.0000001 does not.
    ''' </summary>
    Private Function AreSame(ByVal value As String, ByVal value2 As String, ByVal rad As Double, ByVal rad2 As Double, ByVal str As String, ByVal str2 As String) As Boolean
        Return String.Compare(value, value2, StringComparison.OrdinalIgnoreCase) = 0 AndAlso rad = rad2 AndAlso String.Compare(str, str2, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' True when the prefix equals any quadrant prefix. Parse checks this and IsThisPostfix
    ''' separately as a quick reject, so a prefix from one quadrant and a postfix from another pass
    ''' here and are only sorted out by the quadrant search.
    ''' </summary>
    Private Function IsThisPrefix(ByVal prefix As String) As Boolean
        Return String.Compare(prefix, Me.Quadrant1Prefix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
            String.Compare(prefix, Me.Quadrant2Prefix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
             String.Compare(prefix, Me.Quadrant3Prefix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
             String.Compare(prefix, Me.Quadrant4Prefix, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Private Function IsThisPostfix(ByVal postfix As String) As Boolean
        Return String.Compare(postfix, Me.Quadrant1Postfix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
            String.Compare(postfix, Me.Quadrant2Postfix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
             String.Compare(postfix, Me.Quadrant3Postfix, StringComparison.OrdinalIgnoreCase) = 0 OrElse _
             String.Compare(postfix, Me.Quadrant4Postfix, StringComparison.OrdinalIgnoreCase) = 0
    End Function

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Format the specified radians.
    ''' </summary>
    ''' <param name="radians">The radians.</param>
    Public Function Format(ByVal radians As Double, _
                           Optional ByVal IsDumpConvention As Boolean = False, _
                           Optional ByVal roundingProvider As Rounding = Nothing, _
                           Optional ByVal ignore_rounding As Boolean = False) _
                    As String Implements IAngleConverter.Format

        ' Has three paths: NaN gives an empty string; an azimuth converter prints the degrees of
        ' the radians without reducing them; otherwise the radians are reduced and shown through
        ' the table. A roundingProvider takes precedence, and ignore_rounding matters only when no
        ' provider is given.
        Dim formattedString As String
        Dim components As AngularComponents
        Dim angle As Double
        Dim prefix As String
        Dim postfix As String
        Dim interim As Double

        '1. Check for Not A Number
        If Double.IsNaN(radians) Then
            formattedString = String.Empty
        ElseIf Me.IsInstanceAzimuthCalculator Then

            If roundingProvider IsNot Nothing Then
                formattedString = roundingProvider.RoundToString(radians * 180.0 / System.Math.PI)
            Else
                interim = radians * 180.0 / System.Math.PI

                If ignore_rounding Then
                    formattedString = interim.ToString()
                Else
                    ' The pattern keeps at least one decimal and at most ten, using the current
                    ' culture's separator: 45 prints as 45.0 and 12.3456 as 12.3456.
                    formattedString = interim.ToString("0.0#########")
                End If
            End If
        Else
            If IsDumpConvention Then
                ' Done before the reduction below, so the table lookup always sees rotation
                ' radians.
                radians = Me.ConvertDumpRadiansToRotationRadians(radians)
            End If

            components = Me.GetAngularComponents(radians)

            prefix = String.Empty
            postfix = String.Empty
            angle = 0.0
            ' Mod on Double keeps the sign of the dividend, so negative input stays negative and
            ' the next line shifts it up: -π/4 gives -π/4, then 7π/4, which lands in quadrant 1.
            radians = radians Mod (2 * System.Math.PI)
            If radians < 0 Then radians += 2 * System.Math.PI

            '2. Check if number is on the boundaries => no postfix,no half-scale
            If radians >= 0 AndAlso radians < System.Math.PI / 2 Then

                ' The axis branches need exact equality, so only radians that land exactly on 0,
                ' π/2, π or 3π/2 print an axis value; anything else, however close, goes through
                ' its quadrant's interpolation.
                If radians = 0.0 Then
                    angle = Me.m_NorthAxisValue
                    prefix = Me.NorthAxisPrefix
                    postfix = Me.NorthAxisPostfix
                Else
                    ' The scale is the fraction of the quarter turn elapsed. π/4 gives 0.5, and
                    ' with Default Rotation Sign Based (North 0, West 90, quadrant prefix R) the
                    ' angle is 0 + 0.5 × 90 = 45, printed R45.0.
                    angle = CalculateBisectorX(Me.m_NorthAxisValue, Me.m_Quadrant2Value, Me.m_WestAxisValue, radians / (System.Math.PI / 2))
                    prefix = Me.Quadrant2Prefix
                    postfix = Me.Quadrant2Postfix
                End If
            ElseIf radians >= System.Math.PI / 2 AndAlso radians < System.Math.PI Then
                If radians = System.Math.PI / 2 Then
                    angle = Me.m_WestAxisValue
                    prefix = Me.m_WestAxisPrefix
                    postfix = Me.m_WestAxisPostfix
                Else
                    ' Same interpolation, measured from π/2 toward the South axis.
                    angle = CalculateBisectorX(Me.m_WestAxisValue, Me.m_Quadrant3Value, Me.m_SouthAxisValue, (radians - System.Math.PI / 2) / (System.Math.PI / 2))
                    prefix = Me.Quadrant3Prefix
                    postfix = Me.Quadrant3Postfix
                End If
            ElseIf radians >= System.Math.PI AndAlso radians < 3 * System.Math.PI / 2 Then
                If radians = System.Math.PI Then
                    angle = Me.m_SouthAxisValue
                    prefix = Me.m_SouthAxisPrefix
                    postfix = Me.m_SouthAxisPostfix
                Else
                    angle = CalculateBisectorX(Me.m_SouthAxisValue, Me.m_Quadrant4Value, Me.m_EastAxisValue, (radians - System.Math.PI) / (System.Math.PI / 2))
                    prefix = Me.Quadrant4Prefix
                    postfix = Me.Quadrant4Postfix
                End If
            ElseIf radians = 3 * System.Math.PI / 2 Then
                ' 3π/2 is reached only by equality, because the branch above stops short of it.
                angle = Me.m_EastAxisValue
                prefix = Me.m_EastAxisPrefix
                postfix = Me.m_EastAxisPostfix
            Else
                ' The rest is (3π/2, 2π), quadrant 1 from East back to North. With the Custom
                ' Azimuth rotation table (East 0, North 90), 7π/4 has scale 0.5 and gives 45.
                angle = CalculateBisectorX(Me.m_EastAxisValue, Me.m_Quadrant1Value, Me.m_NorthAxisValue, (radians - 3 * System.Math.PI / 2) / (System.Math.PI / 2))
                prefix = Me.Quadrant1Prefix
                postfix = Me.Quadrant1Postfix
            End If

            ' Prefix and postfix surround the number directly, with no separator.
            If roundingProvider IsNot Nothing Then
                formattedString = prefix & roundingProvider.RoundToString(angle) & postfix
            Else
                If ignore_rounding Then
                    formattedString = prefix & angle.ToString() & postfix
                Else
                    formattedString = prefix & angle.ToString("0.0#########") & postfix
                End If
            End If
        End If
        Return formattedString

    End Function

    ''' <summary>
    ''' Format the specified radians with the given number of decimals.
    ''' </summary>
    ''' <param name="radians"></param>
    ''' <returns></returns>
    Public Function FormatDecimal(ByVal radians As Double, _
                                  ByVal IsDumpConvention As Boolean, _
                                  ByVal number_of_significant_digits As Integer, _
                                  ByVal show_trailing_zeros As Boolean) As String Implements IAngleConverter.FormatDecimal

        'number_of_significant_digits = 2, show_trailing_zeros = True => .00
        'number_of_significant_digits = 5, show_trailing_zeros = True => .00000

        Dim mask_parameter As String
        ' Like Format, but the decimals come from the mask built below, and the labels and angle
        ' come from GetAngularComponents instead of being worked out inline.
        Dim formatted_number As String
        Dim isDump As Boolean

        '1. Check for Not A Number
        If Double.IsNaN(radians) Then
            formatted_number = String.Empty
        Else
            ' Example: 3 digits with show_trailing_zeros give the mask 0.000, so 45 prints as
            ' 45.000; without trailing zeros the mask is 0.###, so 45 prints as 45. A negative
            ' count makes the String constructor throw ArgumentOutOfRangeException.
            mask_parameter = String.Format("0.{0}", _
                                           New String(If(show_trailing_zeros, "0"c, "#"c), number_of_significant_digits))

            If Me.IsInstanceAzimuthCalculator Then ' we pass the decimal nr in degrees.
                ' No reduction is done here, so -π/2 prints as -90 under the mask.
                formatted_number = (radians * 180.0 / System.Math.PI).ToString(mask_parameter)
            Else
                isDump = IsDumpConvention

                If isDump Then 'the user has set a DUMP convention
                    ' Same dump-to-rotation step as in Format, applied before the table lookup.
                    radians = Me.ConvertDumpRadiansToRotationRadians(radians)
                End If

                Dim components As AngularComponents = Me.GetAngularComponents(radians)

                formatted_number = components.Prefix & components.Angle.ToString(mask_parameter) & components.Postfix
            End If
        End If

        Return formatted_number

    End Function

    ''' <summary>
    ''' Get quadrant prefix, angle and postfix.
    ''' </summary>
    ''' <param name="radians">The radians.</param>
    ''' <returns>Angular components.</returns>
    Private Function GetAngularComponents(ByVal radians As Double) As AngularComponents

        ' Holds the same lookup as the table path of Format: it reduces the radians to [0, 2π) and
        ' returns the axis labels and value on an exact axis, or else the quadrant's labels with
        ' the degrees from CalculateBisectorX, which may be NaN. Format repeats this logic inline,
        ' so any change has to be made in both places.
        Dim components As AngularComponents
        Dim angle As Double
        Dim prefix As String
        Dim postfix As String

        prefix = String.Empty
        postfix = String.Empty
        angle = 0.0
        ' Negative remainders are shifted by 2π, as in Format, so -π/4 becomes 7π/4.
        radians = radians Mod (2 * System.Math.PI)
        If radians < 0 Then radians += 2 * System.Math.PI

        ' Each quarter is half-open, [start, next axis); the left end counts as the axis only when
        ' the radians are exactly equal to it.
        If radians >= 0 AndAlso radians < System.Math.PI / 2 Then
            If radians = 0.0 Then
                angle = Me.m_NorthAxisValue
                prefix = Me.NorthAxisPrefix
                postfix = Me.NorthAxisPostfix
            Else
                angle = CalculateBisectorX(Me.m_NorthAxisValue, Me.m_Quadrant2Value, Me.m_WestAxisValue, radians / (System.Math.PI / 2))
                prefix = Me.Quadrant2Prefix
                postfix = Me.Quadrant2Postfix
            End If
        ElseIf radians >= System.Math.PI / 2 AndAlso radians < System.Math.PI Then
            If radians = System.Math.PI / 2 Then
                angle = Me.m_WestAxisValue
                prefix = Me.m_WestAxisPrefix
                postfix = Me.m_WestAxisPostfix
            Else
                angle = CalculateBisectorX(Me.m_WestAxisValue, Me.m_Quadrant3Value, Me.m_SouthAxisValue, (radians - System.Math.PI / 2) / (System.Math.PI / 2))
                prefix = Me.Quadrant3Prefix
                postfix = Me.Quadrant3Postfix
            End If
        ElseIf radians >= System.Math.PI AndAlso radians < 3 * System.Math.PI / 2 Then
            If radians = System.Math.PI Then
                angle = Me.m_SouthAxisValue
                prefix = Me.m_SouthAxisPrefix
                postfix = Me.m_SouthAxisPostfix
            Else
                angle = CalculateBisectorX(Me.m_SouthAxisValue, Me.m_Quadrant4Value, Me.m_EastAxisValue, (radians - System.Math.PI) / (System.Math.PI / 2))
                prefix = Me.Quadrant4Prefix
                postfix = Me.Quadrant4Postfix
            End If
        ElseIf radians = 3 * System.Math.PI / 2 Then
            angle = Me.m_EastAxisValue
            prefix = Me.m_EastAxisPrefix
            postfix = Me.m_EastAxisPostfix
        Else
            ' Also the destination of any value that fails every range test above.
            angle = CalculateBisectorX(Me.m_EastAxisValue, Me.m_Quadrant1Value, Me.m_NorthAxisValue, (radians - 3 * System.Math.PI / 2) / (System.Math.PI / 2))
            prefix = Me.Quadrant1Prefix
            postfix = Me.Quadrant1Postfix
        End If

        components = New AngularComponents() With {
            .Angle = angle,
            .Prefix = prefix,
            .Postfix = postfix
        }

        Return components

    End Function

    ''' <summary>
    ''' Parse function.
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="IsDumpConvention">The is dump convention.</param>
    ''' <returns>Angle in radians.</returns>
    Public Function Parse(ByVal value As String, Optional ByVal IsDumpConvention As Boolean = False) As Double Implements IAngleConverter.Parse

        ' Reverses the table path of Format. The text is split into the prefix before the first
        ' digit, the number, and the postfix from the first character that is neither a digit nor
        ' the decimal separator. An exact axis match returns that axis's radians; otherwise the
        ' first matching quadrant, tried in the order 1, 2, 3, 4, returns its base radians plus
        ' CalculateQuadrantValue. Example with Default Rotation Sign Based: R45 splits into prefix
        ' R and number 45, quadrant 2 (0 to 90) holds it, and the result is 0 + π/4.
        Dim chars() As Char
        Dim first_char_idx As Integer
        Dim numeric_value As Double
        Dim last_char_idx As Integer
        Dim i As Integer
        Dim idx_counter As Integer
        Dim prefix As String
        Dim postfix As String
        Dim postfix_idx As Integer
        Dim is_postfix_found As Boolean
        Dim empty_value As Boolean

        ' Null and empty both give NaN, matching the empty string that Format produces for NaN.
        empty_value = String.IsNullOrEmpty(value)

        If empty_value Then
            Return Double.NaN
        End If

        If Me.IsInstanceAzimuthCalculator Then
            'we pass the decimal nr in degrees
            Dim dblValue As Double

            ' Double.TryParse uses the current culture, and the degrees are not reduced, so 450
            ' becomes 5π/2.
            If Double.TryParse(value, dblValue) Then
                Return dblValue * System.Math.PI / 180.0
            End If
            Return Double.NaN
        End If

        If IsDumpConvention Then
            ' Dump text uses the same labels as the rotation table; ConvertCustomDumpToRadians
            ' parses it and then converts the result.
            Return Me.ConvertCustomDumpToRadians(value)
        End If

        chars = value.ToCharArray()
        first_char_idx = 0
        numeric_value = 0
        last_char_idx = chars.Length - 1
        i = 0

        'step 1 find the first DIGIT
        While i <= last_char_idx
            ' Integer.TryParse sees each Char as a one-character string, so only the digits 0 to 9
            ' pass; a leading minus sign or decimal separator therefore becomes part of the
            ' prefix.
            If Integer.TryParse(chars(i), idx_counter) Then
                first_char_idx = i
                Exit While
            End If
            i += 1
        End While

        prefix = String.Empty

        ' When the text has no digit the index stays 0, so the prefix is empty and the scan below
        ' starts at the first character.
        If first_char_idx > 0 Then
            prefix = value.Substring(0, first_char_idx)
        End If

        postfix = String.Empty
        ' These defaults mean there is no postfix and the number runs to the end of the text.
        postfix_idx = chars.Length
        is_postfix_found = False

        'step 2 find the next non numeric char
        For i = first_char_idx To chars.Length - 1
            'sign could be the decimal separator
            If Not Integer.TryParse(chars(i), idx_counter) AndAlso CStr(chars(i)) <> iRing.Utilities.Helpers.CultureHelper.GetNumberDecimalSeparator() Then
                ' The first character that is neither a digit nor the separator ends the number.
                ' In T45.5L with "." as separator the number text is 45.5 and the postfix is L; a
                ' second separator, as in 1.2.3, stays inside the number text.
                postfix_idx = i
                numeric_value = ZaltaLor.Common.String.Convert.ExtractNumber(value.Substring(first_char_idx, postfix_idx - first_char_idx), numeric_value)
                postfix = value.Substring(postfix_idx, chars.Length - postfix_idx)
                is_postfix_found = True
                Exit For
            End If
        Next

        ' No postfix was found, so the number text runs from the first digit to the end.
        If Not is_postfix_found Then
            numeric_value = ZaltaLor.Common.String.Convert.ExtractNumber(value.Substring(first_char_idx, postfix_idx - first_char_idx), numeric_value)
        End If

        ' Axes are tried in the order North, West, South, East, and the first match wins, so when
        ' two axes share labels and value the earlier one is returned.
        If AreSame(prefix, Me.m_NorthAxisPrefix, numeric_value, Me.m_NorthAxisValue, postfix, Me.m_NorthAxisPostfix) Then
            'ANGLE N
            Return 0.0

        ElseIf AreSame(prefix, Me.m_WestAxisPrefix, numeric_value, Me.m_WestAxisValue, postfix, Me.m_WestAxisPostfix) Then
            'ANGLE W
            Return System.Math.PI / 2

        ElseIf AreSame(prefix, Me.m_SouthAxisPrefix, numeric_value, Me.m_SouthAxisValue, postfix, Me.m_SouthAxisPostfix) Then
            'ANGLE S
            Return System.Math.PI

        ElseIf AreSame(prefix, Me.m_EastAxisPrefix, numeric_value, Me.m_EastAxisValue, postfix, Me.m_EastAxisPostfix) Then
            'ANGLE E
            Return 3 * System.Math.PI / 2

        End If

        ' Labels that no quadrant uses cannot match in the search below, so NaN is returned at
        ' once.
        If Not IsThisPrefix(prefix) OrElse Not IsThisPostfix(postfix) Then
            Return Double.NaN
        End If

        'check quadrants
        Dim quad1 As Tuple(Of Double, Double, Double, String, String, Double) = _
            New Tuple(Of Double, Double, Double, String, String, Double) _
            (Me.m_EastAxisValue, _
             Me.m_Quadrant1Value, _
             Me.m_NorthAxisValue, _
             Me.m_Quadrant1Prefix, _
             Me.m_Quadrant1Postfix, _
             3 * System.Math.PI / 2)

        ' Each tuple holds the start axis value, the quadrant's join value, the end axis value,
        ' the quadrant's prefix and postfix, and the radians of the start axis, pairing each
        ' quadrant with the same axes Format uses.
        Dim quad2 As Tuple(Of Double, Double, Double, String, String, Double) = _
            New Tuple(Of Double, Double, Double, String, String, Double) _
            (Me.m_NorthAxisValue, _
             Me.m_Quadrant2Value, _
             Me.m_WestAxisValue, _
             Me.m_Quadrant2Prefix, _
             Me.m_Quadrant2Postfix, _
             0.0)

        Dim quad3 As Tuple(Of Double, Double, Double, String, String, Double) = _
            New Tuple(Of Double, Double, Double, String, String, Double) _
            (Me.m_WestAxisValue, _
             Me.m_Quadrant3Value, _
             Me.m_SouthAxisValue, _
             Me.m_Quadrant3Prefix, _
             Me.m_Quadrant3Postfix, _
             System.Math.PI / 2)

        Dim quad4 As Tuple(Of Double, Double, Double, String, String, Double) = _
            New Tuple(Of Double, Double, Double, String, String, Double) _
            (Me.m_SouthAxisValue, _
             Me.m_Quadrant4Value, _
             Me.m_EastAxisValue, _
             Me.m_Quadrant4Prefix, _
             Me.m_Quadrant4Postfix, _
             System.Math.PI)

        ' The search order is quadrant 1, 2, 3, 4. Ranges include their ends, so when a number
        ' fits two quadrants with the same labels, the earlier one in this list decides.
        Dim quadrants As New List(Of Tuple(Of Double, Double, Double, String, String, Double))( _
            New Tuple(Of Double, Double, Double, String, String, Double)() {quad1, quad2, quad3, quad4})

        For Each q As Tuple(Of Double, Double, Double, String, String, Double) In quadrants

            ' Item4 and Item5 are the quadrant's own labels, compared with the parsed prefix and
            ' postfix; Item1 to Item3 are the values GetBisectors prepares.
            If IsInStartEndRangeWithScale(q.Item1, q.Item2, q.Item3, q.Item4, q.Item5, prefix, numeric_value, postfix) Then
                ' Example with Default Rotation Right Based: the text 100 has empty labels, misses
                ' every axis, lies outside quadrant 1 (0 to 90), fails the R-prefixed quadrants 2
                ' and 3, and fits quadrant 4 (180 to 90). The result is π + 0.889 × π/2 ≈ 4.538
                ' radians, which Format turns back into 100.
                Return q.Item6 + Me.CalculateQuadrantValue(q.Item1, q.Item2, q.Item3, numeric_value)
            End If

        Next

        ' Reached when the labels belong to some quadrant but no quadrant carrying those labels
        ' holds the number.
        Return Double.NaN

    End Function

#End Region

#Region " read / write "

    ''' <summary>
    ''' Reads the attributes of this object from the provided stream.
    ''' </summary>
    ''' <param name="inputStream">The stream which provides the information.</param>
    Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read
        ' The reader is never closed, so inputStream stays open for the caller. Version 2 fields
        ' come in the order Write stores them: Id, then North, quadrant 1, East, quadrant 4,
        ' South, quadrant 3, West and quadrant 2, each as prefix, value and postfix; Read and
        ' Write must change together.
        Dim reader As BinaryReader
        Dim version As Integer

        reader = New BinaryReader(inputStream)
        version = reader.ReadInt32()

        ' Checked before any field is read, against the version this class writes.
        VersionHelpers.CheckVersion(Me.m_Version, version, Me.GetType().Name)

        ' The version number has already been consumed at this point, so Readv1 starts at the Id.
        If (version < 2) Then
            Me.Readv1(reader)
            Exit Sub
        End If

        Me.m_Id = reader.ReadString()

        Me.m_NorthAxisPrefix = reader.ReadString()
        Me.m_NorthAxisValue = reader.ReadDouble()
        Me.m_NorthAxisPostfix = reader.ReadString()
        Me.m_Quadrant1Prefix = reader.ReadString()
        Me.m_Quadrant1Value = reader.ReadDouble()
        Me.m_Quadrant1Postfix = reader.ReadString()
        Me.m_EastAxisPrefix = reader.ReadString()
        Me.m_EastAxisValue = reader.ReadDouble()
        Me.m_EastAxisPostfix = reader.ReadString()
        Me.m_Quadrant4Prefix = reader.ReadString()
        Me.m_Quadrant4Value = reader.ReadDouble()
        Me.m_Quadrant4Postfix = reader.ReadString()
        Me.m_SouthAxisPrefix = reader.ReadString()
        Me.m_SouthAxisValue = reader.ReadDouble()
        Me.m_SouthAxisPostfix = reader.ReadString()
        Me.m_Quadrant3Prefix = reader.ReadString()
        Me.m_Quadrant3Value = reader.ReadDouble()
        Me.m_Quadrant3Postfix = reader.ReadString()
        Me.m_WestAxisPrefix = reader.ReadString()
        Me.m_WestAxisValue = reader.ReadDouble()
        Me.m_WestAxisPostfix = reader.ReadString()
        Me.m_Quadrant2Prefix = reader.ReadString()
        Me.m_Quadrant2Value = reader.ReadDouble()
        Me.m_Quadrant2Postfix = reader.ReadString()

    End Sub

    ''' <summary>
    ''' Writes the attributes of this object to the provided stream.
    ''' </summary>
    ''' <param name="outputStream">The stream which receives the information.</param>
    ''' <param name="saveAsReleaseVersion"></param>
    Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim writer As BinaryWriter

        writer = New BinaryWriter(outputStream)

        ' The version goes first, so Read can choose the layout before reading any field.
        writer.Write(Me.m_Version)

        ' BinaryWriter stores each string with a length prefix and each Double as 8 bytes;
        ' FileName and IsInstanceAzimuthCalculator are not part of the stream.
        writer.Write(Me.m_Id)
        writer.Write(Me.m_NorthAxisPrefix)
        writer.Write(Me.m_NorthAxisValue)
        writer.Write(Me.m_NorthAxisPostfix)
        writer.Write(Me.m_Quadrant1Prefix)
        writer.Write(Me.m_Quadrant1Value)
        writer.Write(Me.m_Quadrant1Postfix)
        writer.Write(Me.m_EastAxisPrefix)
        writer.Write(Me.m_EastAxisValue)
        writer.Write(Me.m_EastAxisPostfix)
        writer.Write(Me.m_Quadrant4Prefix)
        writer.Write(Me.m_Quadrant4Value)
        writer.Write(Me.m_Quadrant4Postfix)
        writer.Write(Me.m_SouthAxisPrefix)
        writer.Write(Me.m_SouthAxisValue)
        writer.Write(Me.m_SouthAxisPostfix)
        writer.Write(Me.m_Quadrant3Prefix)
        writer.Write(Me.m_Quadrant3Value)
        writer.Write(Me.m_Quadrant3Postfix)
        writer.Write(Me.m_WestAxisPrefix)
        writer.Write(Me.m_WestAxisValue)
        writer.Write(Me.m_WestAxisPostfix)
        writer.Write(Me.m_Quadrant2Prefix)
        writer.Write(Me.m_Quadrant2Value)
        writer.Write(Me.m_Quadrant2Postfix)

        ' Flush pushes any buffered bytes into outputStream. The writer is not disposed, so the
        ' stream stays open, and Clone relies on that when it seeks back to the start.
        writer.Flush()

    End Sub

    ''' <summary>
    ''' Reads the attributes of this object from the provided stream (version 1).
    ''' </summary>
    ''' <param name="reader">The reader which provides the information.</param>
    Public Sub Readv1(ByVal reader As BinaryReader)

        ' The version 1 order follows the field declarations: Id, the axis postfixes (N, S, E, W),
        ' the axis prefixes (W, E, N, S), the axis values (W, E, N, S), the quadrant values 1 to
        ' 4, the quadrant prefixes 4 down to 1, and the quadrant postfixes 1 to 4. Write does not
        ' produce this layout, so it must stay as it is to read version 1 streams.
        Me.m_Id = reader.ReadString()
        Me.m_NorthAxisPostfix = reader.ReadString()
        Me.m_SouthAxisPostfix = reader.ReadString()
        Me.m_EastAxisPostfix = reader.ReadString()
        Me.m_WestAxisPostfix = reader.ReadString()
        Me.m_WestAxisPrefix = reader.ReadString()
        Me.m_EastAxisPrefix = reader.ReadString()
        Me.m_NorthAxisPrefix = reader.ReadString()
        Me.m_SouthAxisPrefix = reader.ReadString()
        Me.m_WestAxisValue = reader.ReadDouble()
        Me.m_EastAxisValue = reader.ReadDouble()
        Me.m_NorthAxisValue = reader.ReadDouble()
        Me.m_SouthAxisValue = reader.ReadDouble()
        Me.m_Quadrant1Value = reader.ReadDouble()
        Me.m_Quadrant2Value = reader.ReadDouble()
        Me.m_Quadrant3Value = reader.ReadDouble()
        Me.m_Quadrant4Value = reader.ReadDouble()

        Me.m_Quadrant4Prefix = reader.ReadString()
        Me.m_Quadrant3Prefix = reader.ReadString()
        Me.m_Quadrant2Prefix = reader.ReadString()
        Me.m_Quadrant1Prefix = reader.ReadString()

        Me.m_Quadrant1Postfix = reader.ReadString()
        Me.m_Quadrant2Postfix = reader.ReadString()
        Me.m_Quadrant3Postfix = reader.ReadString()
        Me.m_Quadrant4Postfix = reader.ReadString()

    End Sub

#End Region

#Region " Associated angles "

    ''' <summary>
    ''' Builds new instances on every call, so edits to returned items do not reach later calls.
    ''' Arguments follow the constructor order: id, then prefix, value and postfix for North,
    ''' quadrant 2, West, quadrant 3, South, quadrant 4, East and quadrant 1.
    ''' </summary>
    Public Shared Function GetDefaultRotationConventions() As List(Of AngularConverter)

        Dim lstConventions As New List(Of AngularConverter)

        With lstConventions
            ' Runs from T90 at North through T45L to 0 on West, then up to R90 at South; at π/4
            ' Format gives 90 - 0.5 × 90 = 45, shown as T45.0L.
            .Add(New AngularConverter("Default Rotation with TX BT",
                "T", 90, String.Empty, "T", 45, "L", String.Empty, 0, "L", "R", 45, "L", "R", 90, String.Empty, "R", 45, "B", String.Empty, 0, "B", "T", 45, "B"))

            .Add(New AngularConverter("Default Rotation Sign Based",
                String.Empty, 0, String.Empty, "R", 45, String.Empty, "R", 90, String.Empty, "R", 135, String.Empty, String.Empty, 180, String.Empty, "T", 135, String.Empty, "T", 90, String.Empty, "T", 45, String.Empty))

            .Add(New AngularConverter("Default Rotation with left/right",
                String.Empty, 90, String.Empty, String.Empty, 45, String.Empty, String.Empty, 0, String.Empty, "R", 45, String.Empty, "R", 90, String.Empty, "R", 135, String.Empty, String.Empty, 180, String.Empty, String.Empty, 135, String.Empty))

            .Add(New AngularConverter("Default Rotation Right Based",
                String.Empty, 0, String.Empty, "R", 45, String.Empty, "R", 90, String.Empty, "R", 135, String.Empty, String.Empty, 180, String.Empty, String.Empty, 135, String.Empty, String.Empty, 90, String.Empty, String.Empty, 45, String.Empty))

            ' From East 0 through 315 to North 270 the span exceeds 90, so GetBisectors mirrors
            ' East to 360. The pair becomes 360 to 270, and 7π/4 prints as 315.0.
            .Add(New AngularConverter("Custom Axis",
                String.Empty, 270, String.Empty, String.Empty, 225, String.Empty, String.Empty, 180, String.Empty, String.Empty, 135, String.Empty, String.Empty, 90, String.Empty, String.Empty, 45, String.Empty, String.Empty, 0, String.Empty, String.Empty, 315, String.Empty))

            ' Quadrant 4 runs from South 270 through 315 to East 0, which GetBisectors turns into
            ' 270 to 360, so 5π/4 prints as 315.0.
            .Add(New AngularConverter("Custom Azimuth",
                String.Empty, 90, String.Empty, String.Empty, 135, String.Empty, String.Empty, 180, String.Empty, String.Empty, 225, String.Empty, String.Empty, 270, String.Empty, String.Empty, 315, String.Empty, String.Empty, 0, String.Empty, String.Empty, 45, String.Empty))
        End With

        Return lstConventions

    End Function

    ''' <summary>
    ''' Used with IsDumpConvention: Format maps dump radians to rotation radians before the lookup,
    ''' so these tables are indexed by the converted value.
    ''' </summary>
    Public Shared Function GetDefaultDumpConventions() As List(Of AngularConverter)

        Dim lstConventions As New List(Of AngularConverter)

        With lstConventions
            ' Each neighbouring pair of axis values here is 90 apart, so the quadrant values do
            ' not affect Format or Parse; quadrants 3 and 4 carry the postfix D.
            .Add(New AngularConverter("Mathematical Sign Based Angular Convention",
                String.Empty, 90, String.Empty, String.Empty, 135, String.Empty, String.Empty, 180, String.Empty, String.Empty, 45, "D", String.Empty, 90, "D", String.Empty, 135, "D", String.Empty, 0, String.Empty, String.Empty, 45, String.Empty))

            .Add(New AngularConverter("Cartesian Axis (dev up)",
                String.Empty, 0, String.Empty, "R", 45, String.Empty, "R", 90, String.Empty, String.Empty, 45, "D", String.Empty, 0, "D", "R", 45, "D", String.Empty, 90, String.Empty, String.Empty, 45, String.Empty))

            .Add(New AngularConverter("Sign Based 1",
                "R", 90, String.Empty, "R", 45, String.Empty, "R", 0, String.Empty, String.Empty, 45, "D", "R", 90, "D", "R", 45, "D", String.Empty, 0, String.Empty, String.Empty, 45, String.Empty))

            .Add(New AngularConverter("Sign Based 2",
                String.Empty, 90, String.Empty, String.Empty, 45, String.Empty, String.Empty, 0, String.Empty, String.Empty, 135, "D", String.Empty, 90, "D", String.Empty, 45, "D", String.Empty, 180, String.Empty, String.Empty, 135, String.Empty))

            .Add(New AngularConverter("Sign Based 3",
                String.Empty, 90, String.Empty, String.Empty, 45, String.Empty, String.Empty, 0, String.Empty, "R", 45, "D", String.Empty, 90, "D", String.Empty, 45, "D", "R", 0, String.Empty, "R", 45, String.Empty))
        End With

        Return lstConventions

    End Function

    ''' <summary>
    ''' Returns the azimuth convention.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetAzimuthConverter() As AngularConverter
        ' The table is stored and streamed like any other, but because IsInstanceAzimuthCalculator
        ' is set, Format, FormatDecimal and Parse bypass it and convert plainly between radians
        ' and degrees: Parse of 90 gives π/2.
        Dim azimuthConverter As AngularConverter

        azimuthConverter = New AngularConverter("Custom Azimuth",
            String.Empty, 0, String.Empty, String.Empty, 315, String.Empty, String.Empty, 270, String.Empty, String.Empty, 225, String.Empty, String.Empty, 180, String.Empty, String.Empty, 135, String.Empty, String.Empty, 90, String.Empty, String.Empty, 45, String.Empty)

        ' Set after construction and not streamed, so a Clone of this converter loses it.
        azimuthConverter.IsInstanceAzimuthCalculator = True

        Return azimuthConverter

    End Function

#End Region

#Region " IEquatable(Of AngularConverter) Members "

    ''' <summary>
    ''' Determines whether the specified <paramref name="other"/> <see cref="AngularConverter"/> is equal to the current <see cref="AngularConverter"/>.
    ''' </summary>
    ''' <param name="other">The <see cref="AngularConverter"/> to compare with the current <see cref="AngularConverter"/>.</param>
    ''' <returns>
    ''' <c>true</c> if the specified <see cref="AngularConverter"/> is equal to the current <see cref="AngularConverter"/>; otherwise, <c>false</c>.
    ''' </returns>
    Public Overloads Function Equals(ByVal other As AngularConverter) As Boolean Implements IEquatable(Of AngularConverter).Equals

        ' Nothing is never equal to an instance.
        If other Is Nothing Then
            Return False
        End If

        If Me Is other Then
            Return True
        End If

        ' String.Compare with no options is culture-sensitive and case-sensitive, stricter than
        ' Parse's ordinal, case-insensitive matching; two Nothing strings compare as 0.
        ' IsInstanceAzimuthCalculator is not part of the comparison.
        If String.Compare(Me.Id, other.Id) = 0 AndAlso _
            String.Compare(Me.NorthAxisPostfix, other.NorthAxisPostfix) = 0 AndAlso _
            String.Compare(Me.SouthAxisPostfix, other.SouthAxisPostfix) = 0 AndAlso _
            String.Compare(Me.EastAxisPostfix, other.EastAxisPostfix) = 0 AndAlso _
            String.Compare(Me.WestAxisPostfix, other.WestAxisPostfix) = 0 AndAlso _
            String.Compare(Me.WestAxisPrefix, other.WestAxisPrefix) = 0 AndAlso _
            String.Compare(Me.EastAxisPrefix, other.EastAxisPrefix) = 0 AndAlso _
            String.Compare(Me.NorthAxisPrefix, other.NorthAxisPrefix) = 0 AndAlso _
            String.Compare(Me.SouthAxisPrefix, other.SouthAxisPrefix) = 0 AndAlso _
            Me.WestAxisValue = other.WestAxisValue AndAlso _
            Me.EastAxisValue = other.EastAxisValue AndAlso _
            Me.NorthAxisValue = other.NorthAxisValue AndAlso _
            Me.SouthAxisValue = other.SouthAxisValue AndAlso _
             Me.Quadrant1Value = other.Quadrant1Value AndAlso _
             Me.Quadrant2Value = other.Quadrant2Value AndAlso _
             Me.Quadrant3Value = other.Quadrant3Value AndAlso _
             Me.Quadrant4Value = other.Quadrant4Value AndAlso _
             String.Compare(Me.Quadrant4Prefix, other.Quadrant4Prefix) = 0 AndAlso _
             String.Compare(Me.Quadrant3Prefix, other.Quadrant3Prefix) = 0 AndAlso _
             String.Compare(Me.Quadrant2Prefix, other.Quadrant2Prefix) = 0 AndAlso _
             String.Compare(Me.Quadrant1Prefix, other.Quadrant1Prefix) = 0 AndAlso _
             String.Compare(Me.Quadrant1Postfix, other.Quadrant1Postfix) = 0 AndAlso _
             String.Compare(Me.Quadrant2Postfix, other.Quadrant2Postfix) = 0 AndAlso _
             String.Compare(Me.Quadrant3Postfix, other.Quadrant3Postfix) = 0 AndAlso _
             String.Compare(Me.Quadrant4Postfix, other.Quadrant4Postfix) = 0 AndAlso _
             String.Compare(Me.FileName, other.FileName) = 0 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Determines whether the specified <see cref="T:System.Object"/> is equal to the current <see cref="T:System.Object"/>.
    ''' </summary>
    ''' <param name="obj">The <see cref="T:System.Object"/> to compare with the current <see cref="T:System.Object"/>.</param>
    ''' <returns>
    ''' <see langword="true"/> if the specified <see cref="T:System.Object"/> is equal to the current <see cref="T:System.Object"/>; otherwise, <see langword="false"/>.
    ''' </returns>
    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim nullCheck As Boolean = obj Is Nothing

        If nullCheck Then
            Return False
        End If

        ' TypeOf also accepts subclasses, which are then compared on these members alone.
        If TypeOf (obj) Is AngularConverter Then
            Return Me.Equals(DirectCast(obj, AngularConverter))
        End If

        Return False

    End Function

    ''' <summary>
    ''' Serves as a hash function for a particular type.
    ''' </summary>
    ''' <returns>
    ''' A hash code for the current <see cref="T:System.Object"/>.
    ''' </returns>
    Public Overloads Overrides Function GetHashCode() As Integer
        ' XOR combines the hashes of the same members Equals compares. XOR ignores order, so
        ' swapping two values of the same type, such as the East and West axis values, leaves the
        ' hash unchanged.
        Return Me.Id.GetHashCode() Xor
            Me.NorthAxisPostfix.GetHashCode() Xor
            Me.SouthAxisPostfix.GetHashCode() Xor
            Me.EastAxisPostfix.GetHashCode() Xor
            Me.WestAxisPostfix.GetHashCode() Xor
            Me.WestAxisPrefix.GetHashCode() Xor
            Me.EastAxisPrefix.GetHashCode() Xor
            Me.NorthAxisPrefix.GetHashCode() Xor
            Me.SouthAxisPrefix.GetHashCode() Xor
            Me.WestAxisValue.GetHashCode() Xor
            Me.EastAxisValue.GetHashCode() Xor
            Me.NorthAxisValue.GetHashCode() Xor
            Me.SouthAxisValue.GetHashCode() Xor
             Me.Quadrant1Value.GetHashCode() Xor
             Me.Quadrant2Value.GetHashCode() Xor
             Me.Quadrant3Value.GetHashCode() Xor
             Me.Quadrant4Value.GetHashCode() Xor
             Me.Quadrant4Prefix.GetHashCode() Xor
             Me.Quadrant3Prefix.GetHashCode() Xor
             Me.Quadrant2Prefix.GetHashCode() Xor
             Me.Quadrant1Prefix.GetHashCode() Xor
             Me.Quadrant1Postfix.GetHashCode() Xor
             Me.Quadrant2Postfix.GetHashCode() Xor
             Me.Quadrant3Postfix.GetHashCode() Xor
             Me.Quadrant4Postfix.GetHashCode() Xor
             Me.FileName.GetHashCode()
    End Function

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Creates a new object that is a copy of the current instance.
    ''' </summary>
    ''' <returns>
    ''' A new object that is a copy of this instance.
    ''' </returns>
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        ' ICloneable.Clone returns Object; this forwards to the typed Clone.
        Return Me.Clone()
    End Function 'CloneImplementation

    ''' <summary>
    ''' Creates a new object that is a copy of the current instance.
    ''' </summary>
    ''' <returns>
    ''' A new object that is a copy of this instance.
    ''' </returns>
    Public Function Clone() As AngularConverter
        Dim memStream As MemoryStream = Nothing
        memStream = New MemoryStream()
        ' Copies through the version 2 stream format rather than field by field, so the copy has
        ' exactly what Write and Read carry; FileName and IsInstanceAzimuthCalculator come back
        ' unset.
        Me.Write(memStream, iRing.Aegis.Base.Version.Version1000)
        ' Rewinds so that Read, called from the stream constructor, starts at the version number.
        memStream.Seek(0, SeekOrigin.Begin)

        ' The new instance goes through Read and CheckVersion like any loaded stream; memStream is
        ' not disposed here.
        Return New AngularConverter(memStream)

    End Function

#End Region

#Region "IAngleParser"

    ''' <summary>
    ''' Find the quadrant where the radian is.
    ''' </summary>
    ''' <param name="radian">The radian value of the angle.</param>
    ''' <returns>The quadrant (Quadrant1, Quadrant2, Quadrant3, Quadrant4).</returns>
    Public Function whichQuadrant(ByVal radian As Double) As QuadrantNumber

        ' Expects radians already in [0, 2π), since no reduction is done; 2π, negative values and
        ' NaN all fall through to quad1. Each boundary belongs to the quadrant it opens, so π/2 is
        ' quad3.
        Dim quadNumber As QuadrantNumber

        If radian >= 0 AndAlso radian < System.Math.PI / 2 Then
            quadNumber = QuadrantNumber.quad2
            Return quadNumber
        ElseIf radian >= System.Math.PI / 2 AndAlso radian < System.Math.PI Then
            quadNumber = QuadrantNumber.quad3
            Return quadNumber
        ElseIf radian >= System.Math.PI AndAlso radian < 3 * System.Math.PI / 2 Then
            quadNumber = QuadrantNumber.quad4
            Return quadNumber
        ElseIf radian >= 3 * System.Math.PI / 2 AndAlso radian < 2 * System.Math.PI Then
            quadNumber = QuadrantNumber.quad1
            Return quadNumber
        End If

        quadNumber = QuadrantNumber.quad1
        Return quadNumber
    End Function

    ''' <summary>
    ''' Converts a dump radian to a rotation radian.
    ''' </summary>
    ''' <param name="radian"></param>
    ''' <returns></returns>
    Public Function ConvertDumpRadiansToRotationRadians(ByVal radian As Double) As Double

        ' Maps dump radians to rotation radians by reflecting about 0: negative values become
        ' their magnitude, and positive ones become 2π minus themselves. Examples: -π/4 gives π/4,
        ' and π/4 gives 7π/4.
        Dim dumpRad As Double
        Dim isZeroRad As Boolean

        dumpRad = 0.0
        ' Values within 0.001 of zero snap to 0; without the snap, 0.0005 would map to 2π - 0.0005
        ' and format in quadrant 1. NaN also returns 0.0, since every test fails, but Format and
        ' FormatDecimal rule NaN out before calling.
        isZeroRad = System.Math.Abs(radian) < 0.001

        If isZeroRad Then
            Return 0.0
        End If

        If radian < 0 Then
            dumpRad = -1 * radian
        ElseIf radian > 0 Then
            dumpRad = 2 * System.Math.PI - radian
        End If

        Return dumpRad

    End Function

    ''' <summary>
    ''' Parses dump text with the rotation table and converts the rotation radians to dump radians.
    ''' It passes False because Parse with True calls back here.
    ''' </summary>
    Public Function ConvertCustomDumpToRadians(ByVal dump As String) As Double

        Dim radian As Double

        radian = Parse(dump, False)

        Return Me.ConvertRotationRadianToDumpRadian(radian)

    End Function

    ''' <summary>
    ''' Convert a rotation custom radian to a dump radian.
    ''' </summary>
    ''' <param name="radian"></param>
    ''' <returns></returns>
    Public Function ConvertRotationRadianToDumpRadian(ByVal radian As Double) As Double

        ' Folds rotation radians into dump radians by quarter: [0, π/2] gives -r, (π/2, π] gives π
        ' - r, (π, 3π/2] gives r - 3π/2, and everything else gives 2π - r. Examples: π/4 gives
        ' -π/4, 3π/4 gives π/4, 5π/4 gives -π/4 and 7π/4 gives π/4; input in [0, 2π] lands in
        ' [-π/2, π/2].
        Dim result As Double

        result = 0.0

        If radian >= 0.0 AndAlso radian <= System.Math.PI / 2 Then
            result = -1 * radian
        ElseIf radian > System.Math.PI / 2 AndAlso radian <= System.Math.PI Then
            result = System.Math.PI - radian
        ElseIf radian > System.Math.PI AndAlso radian <= 3 * System.Math.PI / 2 Then
            result = -1 * (3 * System.Math.PI / 2 - radian)
        Else
            ' This branch also catches negative values and values above 2π, so -0.1 gives 2π +
            ' 0.1, and NaN stays NaN, which is how a failed dump Parse still returns NaN.
            result = 2 * System.Math.PI - radian
        End If

        Return result

    End Function

#End Region

End Class
End Namespace
