Imports System.ComponentModel

Namespace Common.Core
Public Class HoleDiameter
    Implements INotifyPropertyChanged
    Implements ICloneable
    Implements IEquatable(Of HoleDiameter)


    ''' <summary>
    ''' Must equal the name raised in PropertyChanged, so listeners filtering on this constant still
    ''' match.
    ''' </summary>
    Public Const HOLEDIAMETER_PROPERTY_IDENTIFIER As String = "HoleDiameter"

    Public Property HoleDiameter As Double
        Get
            Return _holeDiameter
        End Get
        Set(value As Double)
            ' Assigning the current value returns early, so PropertyChanged fires only on a real
            ' change.
            Dim valueChanged = _holeDiameter <> value

            If Not valueChanged Then Exit Property

            _holeDiameter = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HoleDiameter"))
        End Set
    End Property
    Private _holeDiameter As Double

#Region "Serialization"

    ' Used for exceptions that may occur during deserialization later on
    Private LoadedVersion As Integer

    ''' <summary>
    ''' Expects an Int32 version followed by the diameter as a Double. The field is set directly, so
    ''' loading raises no PropertyChanged.
    ''' </summary>
    Private Sub InternalRead(inputStream As System.IO.Stream)
        Dim reader As New IO.BinaryReader(inputStream)

        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(
 LoadedVersion, reader.ReadInt32(), Me.GetType().Name)

        ' Serialized values
        _holeDiameter = reader.ReadDouble()

    End Sub

#Region "INotifyPropertyChanged Event"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region


#End Region

    Public Function Clone() As HoleDiameter
        Dim newHoleDiameter As HoleDiameter = CType(Me.MemberwiseClone(), HoleDiameter)
        newHoleDiameter.PropertyChangedEvent = Nothing

        Return newHoleDiameter
    End Function

    ''' <summary>
    ''' Explict Interface Member
    ''' </summary>
    Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
        Return Me.Clone()
    End Function

#Region "IEquatable"


    Overloads Function Equals(ByVal other As HoleDiameter) As Boolean Implements System.IEquatable(Of HoleDiameter).Equals
        '
        '   If reference to the argument is null then return false.
        If other Is Nothing Then Return False

        ' Equality rests on the diameter alone; a NaN diameter never equals another, itself
        ' included.
        Return (HoleDiameter = other.HoleDiameter)

    End Function ' Equals()


    ''' <summary>
    '''  Overriding comparison of parameters
    '''  Note ~ More detail is involved in case of inheritance
    ''' </summary>
    Overloads Overrides Function Equals(ByVal obj As Object) As Boolean

        ' If the obejct is null then returns false
        If (obj Is Nothing) Then Return False

        ' If its not same type then returns false
        If Not TypeOf (obj) Is HoleDiameter Then Return False

        ' Compares on the basis of the defined criteria
        Return Me.Equals(CType(obj, HoleDiameter))

    End Function ' Equals()


    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same value Equals compares, so equal diameters always give equal hash codes.
        Return HoleDiameter.GetHashCode()
        ' GetHashCode() is used to uniqely identify an object instance. And that instance
        ' is used to store the object instance in collections like Hashtable 
        ' to store in the form of <HashCode, Object>
        ' Retrieval the object from the Hash Table becomes very fast. Because, it checks 
        ' the number of object having the same hash code 
    End Function

    ' ToString() is used to return the string description of the object instance
    Public Overrides Function ToString() As String
        ' Uses the current culture, so 0.5 may print as "0,5".
        Return HoleDiameter.ToString()
    End Function

#End Region








End Class
End Namespace
