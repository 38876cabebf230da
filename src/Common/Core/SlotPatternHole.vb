' Models a hole in a slot pattern by position, a set of radii, a loaded flag, a sequence number
' and an ID, raising PropertyChanged only when a setter actually changes the stored value. Clone
' builds a new instance through the full constructor, and Equals compares every field.
' GetDrilledLength scales a drilled hole's length by the number of radii. A nested comparer orders
' holes by their distance from the origin. A separate property-only class mirrors the same fields,
' holding the radii as a list.
Imports iRing.Utilities
Imports System.ComponentModel
Namespace Common.Core
Partial Public Class SlotPatternHole
    Implements INotifyPropertyChanged, System.ICloneable
#Region " DATA MEMBERS "

    ''' <summary>
    ''' These constants are the names passed to PropertyChanged, and each matches its property's
    ''' name so that listeners bound by name receive the right notification.
    ''' </summary>
    Public Const X_PROPERTY_IDENTIFIER As String = "X"
    Private _X As Double


    Public Const Y_PROPERTY_IDENTIFIER As String = "Y"
    Private _Y As Double

    Public Const RADII_PROPERTY_IDENTIFIER As String = "Radii"
    ''' <summary>
    ''' Radius reads the last element, so it needs at least one entry.
    ''' </summary>
    Private _Radii() As Double

    Public Const LOADED_PROPERTY_IDENTIFIER As String = "Loaded"
    Private _Loaded As Boolean

    Public Const SEQUENCE_PROPERTY_IDENTIFIER As String = "Sequence"
    Private _Sequence As Integer

    Public Const ID_PROPERTY_IDENTIFIER As String = "ID"
    Private _ID As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " CONSTRUCTORS "
    ''' <summary>
    ''' The radii array reference is stored as given, not copied, so later changes the caller makes
    ''' to its elements show through this hole.
    ''' </summary>
    Public Sub New(ByVal id As String, _
                   ByVal x As Double, _
                   ByVal y As Double, _
                   ByVal radii() As Double, _
                   ByVal loaded As Boolean, _
                   ByVal sequence As Integer)
        _ID = id
        _X = x
        _Y = y
        _Radii = radii
        _Loaded = loaded
        _Sequence = sequence
    End Sub

    ''' <summary>
    ''' Defaults the ID to an empty string.
    ''' </summary>
    Public Sub New(ByVal x As Double, _
                   ByVal y As Double, _
                   ByVal radii() As Double, _
                   ByVal loaded As Boolean, _
                   ByVal sequence As Integer)
        MyClass.New("", x, y, radii, loaded, sequence)
    End Sub

    Public Sub New(ByVal x As Double, _
                   ByVal y As Double, _
                   ByVal radii() As Double, _
                   ByVal loaded As Boolean)
        ' Defaults the sequence to -1.
        Me.New(x, y, radii, loaded, -1)
    End Sub

#End Region

#Region " PROPERTIES "

    Public Property X() As Double
        Get
            Return Me._X
        End Get
        Set(ByVal Value As Double)
            If _X <> Value Then
                _X = Value
                OnPropertyChanged(X_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public Property Y() As Double
        Get
            Return Me._Y
        End Get
        Set(ByVal Value As Double)
            If _Y <> Value Then
                _Y = Value
                OnPropertyChanged(Y_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property


    Public ReadOnly Property Radius() As Double
        Get
            Return Me._Radii.Last
        End Get
    End Property

    Public Property Radii() As Double()
        Get
            Return Me._Radii
        End Get
        Set(ByVal Value() As Double)
            ' This is a reference check. Assigning a different array with equal values still
            ' raises the event, while changing elements in place raises nothing.
            If Me._Radii IsNot Value Then
                _Radii = Value
                OnPropertyChanged(RADII_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public Property Loaded() As Boolean
        Get
            Return Me._Loaded
        End Get
        Set(ByVal Value As Boolean)
            If _Loaded <> Value Then
                _Loaded = Value
                OnPropertyChanged(LOADED_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property


    Public Property Sequence() As Integer
        Get
            Return Me._Sequence
        End Get
        Set(ByVal Value As Integer)
            If _Sequence <> Value Then
                _Sequence = Value
                OnPropertyChanged(SEQUENCE_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

    Public ReadOnly Property Point() As PointF
        Get
            ' Converting to PointF narrows both coordinates to single precision.
            Return New PointF(CSng(_X), CSng(_Y))
        End Get
    End Property

    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            ' The comparison ignores case, so changing "a1" to "A1" neither stores the new casing
            ' nor raises the event.
            If String.Compare(_ID, value, True) <> 0 Then
                _ID = value
                OnPropertyChanged(ID_PROPERTY_IDENTIFIER)
            End If
        End Set
    End Property

#End Region

#Region " FUNCTIONS: HELPER "

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The copy shares the same radii array as the original.
    ''' </summary>
    Public Function Clone() As SlotPatternHole
        Return New SlotPatternHole(_ID, Me._X, _
                                   Me._Y, Me._Radii, _
                                   Me._Loaded, Me._Sequence)
    End Function

    ''' <summary>
    ''' The ICloneable entry point forwards to the typed Clone.
    ''' </summary>
    Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Overloads Function Equals(ByVal other As SlotPatternHole) As Boolean
        If other Is Nothing Then Return False
        If Me Is other Then Return True
        If Me.ID <> other.ID Then Return False
        If Me.X <> other.X Then Return False
        If Me.Y <> other.Y Then Return False
        ' Radii are compared element by element, so separate arrays holding the same values count
        ' as equal.
        If Not Me.Radii.SequenceEqual(other.Radii) Then Return False
        If Me.Loaded <> other.Loaded Then Return False
        If Me.Sequence <> other.Sequence Then Return False
        Return True
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Me Is obj Then Return True
        ' Requires the exact same runtime type, so an instance of a derived class never equals a
        ' base instance.
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False
        Return Equals(DirectCast(obj, SlotPatternHole))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode()
    End Function

    ''' <summary>
    ''' Returns NaN when there is no hole, and the hole's own length when the radii are missing or
    ''' number one or fewer. Otherwise it multiplies by the count: for example, 3 radii and a length
    ''' of 2.5 give 7.5.
    ''' </summary>
    Public Function GetDrilledLength(drilledHole As Hole) As Double
        If drilledHole Is Nothing Then Return Double.NaN
        If Me._Radii Is Nothing OrElse Me._Radii.Count <= 1 Then
            Return drilledHole.length
        End If
        Return Me._Radii.Count * drilledHole.length
    End Function
#End Region
    ''' <summary>
    ''' Orders holes by their Euclidean distance from the origin. Nothing sorts before any hole. For
    ''' example, (1,1) at about 1.41 comes before (3,4) at 5. Holes at (5,0) and (0,5) compare as
    ''' equal.
    ''' </summary>
    Public Class SortSlotPatternHoles
        Implements IComparer(Of SlotPatternHole)

        Public Function Compare(ByVal x As SlotPatternHole, ByVal y As SlotPatternHole) As Integer Implements IComparer(Of SlotPatternHole).Compare
            If x Is Nothing Then Return If(y Is Nothing, 0, -1)
            If y Is Nothing Then Return 1
            If x Is y Then Return 0
            Dim xValue As Double = System.Math.Sqrt((x.X ^ 2 + x.Y ^ 2))
            Dim yValue As Double = System.Math.Sqrt((y.X ^ 2 + y.Y ^ 2))
            If xValue > yValue Then Return 1
            If xValue < yValue Then Return -1
            Return 0
        End Function
    End Class
End Class

''' <summary>
''' Holds the same fields as SlotPatternHole as auto-properties, with no change notification, and
''' keeps the radii as a list rather than an array.
''' </summary>
Public Class SlotPatternHoleSaveClass
    Public Property ID() As String
    Public Property X() As Double
    Public Property Y() As Double
    Public Property Radii() As List(Of Double)
    Public Property Loaded() As Boolean
    Public Property Sequence() As Integer

End Class

End Namespace
