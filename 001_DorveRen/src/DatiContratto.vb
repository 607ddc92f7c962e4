''' <summary>
''' Contract reference as a DatiDocumentoItem. The copy constructor takes all seven inherited fields
''' from any item, so an entry read generically can be retyped.
''' </summary>
Public Class DatiContratto
    Inherits DatiDocumentoItem

    Public Sub New()
        ' do nothing
    End Sub

    Public Sub New(item As DatiDocumentoItem)
        CodiceCIG = item.CodiceCIG
        CodiceCommessaConvenzione = item.CodiceCommessaConvenzione
        CodiceCUP = item.CodiceCUP
        Data = item.Data
        IdDocumento = item.IdDocumento
        NumItem = item.NumItem
        RiferimentoNumeroLinea = item.RiferimentoNumeroLinea
    End Sub

End Class
