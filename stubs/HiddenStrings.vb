' Stand-in for ur(key), the integer-keyed hidden-string function the explosive collection calls
' for its folder message. No table is decoded here: every key gives String.Empty.
Friend Module HiddenStrings
    Friend Function ur(ByVal key As Integer) As String
        Return String.Empty
    End Function
End Module
