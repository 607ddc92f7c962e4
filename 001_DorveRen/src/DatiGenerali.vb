''' <summary>
''' Aggregates general invoice data: one document block, lists for repeatable references, single
''' SAL, DDT and transport blocks. No logic.
''' </summary>
Public Class DatiGenerali

    Public DatiGeneraliDocumento As DatiGeneraliDocumento
    Public DatiOrdineAcquisto As List(Of DatiOrdineAcquisto), DatiContratto As List(Of DatiContratto), DatiConvenzione As List(Of DatiConvenzione)
    Public DatiRicezione As List(Of DatiRicezione), DatiFattureCollegate As List(Of DatiFattureCollegate)
    Public DatiSAL As DatiSAL, DatiDDT As DatiDDT, DatiTrasporto As DatiTrasporto
    Public NormaDiRiferimento As String, FatturaPrincipale As FatturaPrincipale

End Class
