''' <summary>
''' Agreement reference fields as bare strings, without DatiDocumentoItem's XML methods.
''' </summary>
Public Class DatiConvenzione

    Public RiferimentoNumeroLinea As String, IdDocumento As String, Data As String, NumItem As String
    Public CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String

End Class
