Public Class DatiVeicoli

    ''' <summary>
    ''' Data and TotalePercorso are kept as text. There is no Read or Write here.
    ''' </summary>
    Public Data As String, TotalePercorso As String

End Class
