Namespace Common.EqualityComparers
    Public Class ObjectReferenceComparer
        Implements IEqualityComparer(Of Object)

        ''' <summary>
        ''' Shadows Object.Equals, so calls through this class compare by reference only.
        ''' </summary>
        Public Shared Shadows Function Equals(ByVal x As Object, ByVal y As Object) As Boolean
            Return x Is y
        End Function

        ''' <summary>
        ''' Two distinct objects with equal contents are never matched.
        ''' </summary>
        Public Overloads Function ComparerEquals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function

        ''' <summary>
        ''' The identity hash, so a hashed set of objects spreads them without calling their own
        ''' GetHashCode.
        ''' </summary>
        Public Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class
End Namespace
