Public Class DatiRiepilogo

    ''' <summary>
    ''' AliquotaIVA, ImponibileImporto and Imposta are strings. Nothing here computes or checks
    ''' them.
    ''' </summary>
    Public AliquotaIVA As String, Natura As String, SpeseAccessorie As String, Arrotondamento As String, ImponibileImporto As String
    Public Imposta As String, EsigibilitaIVA As String, RiferimentoNormativo As String

End Class
