Imports System.Reflection
Imports System.Security.Cryptography

Namespace Global.q

    ''' <summary>
    ''' The engine's helper table: the hidden strings, the symmetric algorithm, the hash that keys
    ''' and request codes are cut from, and the path of an assembly.
    ''' </summary>
    Friend Module fz

        ''' <summary>
        ''' Hidden string by key. Nothing is decoded here, so every key gives String.Empty.
        ''' </summary>
        Friend Function gbx(ByVal key As Integer) As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' The algorithm every licence record, reply and state block is encrypted with; callers set
        ''' the mode.
        ''' </summary>
        Friend Function gbt() As SymmetricAlgorithm
            Return Aes.Create()
        End Function

        ''' <summary>
        ''' 16-byte hash; the request-code builders read bytes 0 to 15 of it.
        ''' </summary>
        Friend Function gbu(ByVal data As Byte()) As Byte()
            Using hash As MD5 = MD5.Create()
                Return hash.ComputeHash(data)
            End Using
        End Function

        ''' <summary>
        ''' File path of the assembly, empty when it was loaded from memory.
        ''' </summary>
        Friend Function gcb(ByVal source As Assembly) As String
            Return source.Location
        End Function

    End Module

End Namespace

Namespace Global.q

    ''' <summary>
    ''' Hidden strings of the dongle and licence-information code.
    ''' </summary>
    Friend Module fu

        ''' <summary>
        ''' Hidden string by key. Nothing is decoded here, so every key gives String.Empty.
        ''' </summary>
        Friend Function hby(ByVal key As Integer) As String
            Return String.Empty
        End Function

    End Module

End Namespace
