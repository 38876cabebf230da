' Stands in for the maker's iRing.Utilities.Serialization.Binary (outside code that cannot be had):
' the exception a writer throws for a release it cannot write.
Namespace Global.iRing.Utilities.Serialization.Binary

    ''' <summary>
    ''' Thrown when an object is asked to write itself for a release it has no stream layout for.
    ''' </summary>
    Public Class VersionToWriteNotSupportedException
        Inherits NotSupportedException

        Public Sub New(source As Object)
            MyBase.New(String.Format("The requested version cannot be written: {0}", If(source Is Nothing, String.Empty, source.GetType().Name)))
        End Sub
    End Class

End Namespace
