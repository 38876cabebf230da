' Stands in for the maker's iRing.Utilities.Serialization.Binary (outside code that cannot be had):
' the version check (handed on to the project's ExtendedBinaryReader.CheckVersion), the exception
' a writer throws for a release it cannot write, and the sequence comparison the stream classes use
' in their equality checks.
Namespace Global.iRing.Utilities.Serialization.Binary

    Public NotInheritable Class VersionHelpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws when version_read is not between 1 and current_version.
        ''' </summary>
        Public Shared Sub CheckVersion(current_version As Integer, version_read As Integer, object_name As String)
            Global.ZaltaLor.Common.Serialization.ExtendedBinaryReader.CheckVersion(current_version, version_read, object_name)
        End Sub
    End Class

    ''' <summary>
    ''' Thrown when an object is asked to write itself for a release it has no stream layout for.
    ''' </summary>
    Public Class VersionToWriteNotSupportedException
        Inherits NotSupportedException

        Public Sub New(source As Object)
            MyBase.New(String.Format("The requested version cannot be written: {0}", If(source Is Nothing, String.Empty, source.GetType().Name)))
        End Sub
    End Class

    ''' <summary>
    ''' Item-by-item comparison of two sequences; two Nothing sequences are equal.
    ''' </summary>
    Public NotInheritable Class SequenceUtils
        Private Sub New()
        End Sub

        Public Shared Function AreEnumerablesEqual(Of T)(first As IEnumerable(Of T), second As IEnumerable(Of T)) As Boolean
            If first Is Nothing OrElse second Is Nothing Then Return first Is second
            Return first.SequenceEqual(second)
        End Function

        Public Shared Function AreSequencesEqual(Of T)(first As IEnumerable(Of T), second As IEnumerable(Of T)) As Boolean
            Return AreEnumerablesEqual(first, second)
        End Function
    End Class

End Namespace
