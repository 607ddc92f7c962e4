Public Class DettaglioLinee

    ''' <summary>
    ''' Quantita, PrezzoUnitario and PrezzoTotale are strings. Nothing here recomputes PrezzoTotale
    ''' from the other two.
    ''' </summary>
    Public NumeroLinea As String, TipoCessionePrestazione As String, CodiceArticolo As CodiceArticolo, Descrizione As String, Quantita As String
    Public UnitaMisura As String, DataInizioPeriodo As String, DataFinePeriodo As String, PrezzoUnitario As String
    Public ScontoMaggiorazione As ScontoMaggiorazione, PrezzoTotale As String, AliquotaIVA As String, Ritenuta As String

    Public Natura As String, RiferimentoAmministrazione As String, AltriDatiGestionali As AltriDatiGestionali

End Class
