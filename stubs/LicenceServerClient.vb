' Stands in for the licence-server client of the licence engine (j.gk). There is no licence server,
' so every request goes unanswered, which the engine takes as CheckFail.
Namespace Global.j

    Friend Class gk

        Public Sub New(ByVal server As String)
        End Sub

        ''' <summary>
        ''' Sends a request to the server and returns its reply: always none.
        ''' </summary>
        Public Function goz(ByVal request As Byte()) As Byte()
            Return Nothing
        End Function

    End Class

End Namespace
