''' <summary>
''' Pension fund contribution data held as unparsed strings, with no XML read or write.
''' </summary>
Public Class DatiCassaPrevidenziale

    Public TipoCassa As String, AlCassa As String, ImportoContributoCassa As String, ImponibileCassa As String, AliquotaIVA As String
    Public Ritenuta As String, Natura As String, RiferimentoAmministrazione As String

End Class
