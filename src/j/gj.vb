Imports System.IO

Namespace Global.j

    ''' <summary>
    ''' Licence terms: which hardware groups the request code must match (gmc..gmk) against gmq and
    ''' how many may differ (gms), the licence servers (gly for gk, glz for the WCF channel), and
    ''' the messages and reactions for a failed (gnu, gof) or refused (gnw, goh) server check, with
    ''' gnk closing the program.
    ''' </summary>
    Friend Class gj

        Friend gmc As Boolean
        Friend gmd As Boolean
        Friend gme As Boolean
        Friend gmf As Boolean
        Friend gmg As Boolean
        Friend gmk As Boolean
        Friend gmq As String
        Friend gms As Integer
        Friend gly As String
        Friend glz As String
        Friend gnk As Boolean
        Friend gnu As Boolean
        Friend gof As String
        Friend gnw As Boolean
        Friend goh As String

        ''' <summary>
        ''' Checks a decrypted server reply.
        ''' </summary>
        Friend Function goo(ByVal reply As Byte()) As Boolean
            Return goq(reply)
        End Function

        ''' <summary>
        ''' A reply holds an Int32 header length, the header and the body; the header is the
        ''' server's RSA signature of the body's hash, checked against the server key gbx(5148).
        ''' Any failure is False.
        ''' </summary>
        Friend Shared Function goq(ByVal reply As Byte()) As Boolean
            Try
                Using reader As New BinaryReader(New MemoryStream(reply))
                    Dim header As Byte() = reader.ReadBytes(reader.ReadInt32())
                    Dim body As Byte() = reader.ReadBytes(reply.Length - 4 - header.Length)
                    Return gg.gih(gg.gig(q.fz.gbx(5148), 2048), q.fz.gbu(body), header)
                End Using
            Catch
                Return False
            End Try
        End Function

    End Class

End Namespace
