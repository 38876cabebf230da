Imports System.IO
Imports System.Security.Cryptography

Namespace Global.j

    ''' <summary>
    ''' The licence record as the engine stores it in the registry, files and streams: a counter
    ''' (the higher one wins when several copies are found), the three machine codes joined by
    ''' gbx(2436), and the Base64 hardware text. glo writes it encrypted with the engine's key and
    ''' IV as Base64, glj reads it back.
    ''' </summary>
    Friend Class gi

        Friend glc As Long
        Friend glg As String
        Friend glh As String

        Friend Sub glj(ByVal content As String, ByVal key As Byte(), ByVal iv As Byte())
            Dim algorithm As SymmetricAlgorithm = q.fz.gbt()
            algorithm.Mode = CipherMode.CBC
            Dim cipher As Byte() = Convert.FromBase64String(content)
            Dim plain As Byte() = algorithm.CreateDecryptor(key, iv).TransformFinalBlock(cipher, 0, cipher.Length)
            Using reader As New BinaryReader(New MemoryStream(plain))
                glc = reader.ReadInt64()
                glg = reader.ReadString()
                glh = reader.ReadString()
            End Using
        End Sub

        Friend Function glo(ByVal key As Byte(), ByVal iv As Byte()) As String
            Dim buffer As New MemoryStream()
            Using writer As New BinaryWriter(buffer)
                writer.Write(glc)
                writer.Write(If(glg, ""))
                writer.Write(If(glh, ""))
            End Using
            Dim algorithm As SymmetricAlgorithm = q.fz.gbt()
            algorithm.Mode = CipherMode.CBC
            Dim plain As Byte() = buffer.ToArray()
            Return Convert.ToBase64String(algorithm.CreateEncryptor(key, iv).TransformFinalBlock(plain, 0, plain.Length))
        End Function

    End Class

End Namespace
