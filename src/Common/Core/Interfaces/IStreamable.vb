Imports System.IO

Imports iRing.Aegis.Base


Namespace Common.Core.Interfaces
    ''' <summary>
    ''' Write is given a target release version but Read gets none, so anything version-dependent
    ''' has to be recoverable from the stream itself.
    ''' </summary>
    Public Interface IStreamable
        ''' <summary>
        ''' Reads the BinaryReader and populates this instance.
        ''' </summary>
        ''' <param name="inputStream"></param>
        ''' <remarks></remarks>
        Sub Read(ByVal inputStream As Stream)

        ''' <summary>
        ''' Writes the BinaryWriter so that this instance can be reloaded using Read(inputStream)
        ''' </summary>
        ''' <param name="outputStream"></param>
        ''' <remarks></remarks>
        Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As Version)

    End Interface
End Namespace
