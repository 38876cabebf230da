Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO


Namespace Common.Clone
''' <summary>
''' A simple deep-cloner <see cref="T"></see> objects.
''' </summary>
Public NotInheritable Class DeepClone

    ''' <summary>
    ''' Private constructor to avoid instantiation.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns a deep-cloned object of the source object.
    ''' </summary>
    ''' <typeparam name="T">Type of the object being cloned.</typeparam>
    ''' <param name="source">Source Object that need be cloned.</param>
    ''' <returns>Deep-cloned of the source object.</returns>
    ''' <remarks>Instead of using 'Clone' method of the object, it uses the most easiest way to do the deep-cloning; Binary-Serialization/Deserialization.</remarks>
    Public Shared Function Clone(Of T)(ByVal source As T) As T

        ' A null source is returned as Nothing without serializing anything.
        If Object.ReferenceEquals(source, Nothing) Then
            Return Nothing
        End If

        ' Every object reachable from source must be binary-serializable, or serialization fails,
        ' so the copy shares no references with the original.
        Dim formatter As IFormatter = New BinaryFormatter()
        formatter.SurrogateSelector = New SerialzationSurrogate()
        formatter.SurrogateSelector.ChainSelector(New SerialzationSurrogate())
        Dim stream As Stream = New MemoryStream()
        Using stream
            formatter.Serialize(stream, source)
            ' Rewind the stream so deserialization reads from the first written byte.
            stream.Seek(0, SeekOrigin.Begin)
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

End Class
End Namespace
