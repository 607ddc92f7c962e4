Public Class DatiSAL

    ''' <summary>
    ''' The only field, kept as text, with no Read or Write.
    ''' </summary>
    Public RiferimentoFase As String

End Class
