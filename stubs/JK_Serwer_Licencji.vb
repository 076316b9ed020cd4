' Stand-in for the author's licence server, which is not to be had here: it refuses every program.
Friend Module JK_Serwer_Licencji
    Public Function JK_Sprawdz_Licencje(program As String, moduly As String) As Boolean
        Return False
    End Function
End Module
