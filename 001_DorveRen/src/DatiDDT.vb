''' <summary>
''' Transport document number, date and referenced line, kept as plain text.
''' </summary>
Public Class DatiDDT

    Public NumeroDDT As String, DataDDT As String, RiferimentoNumeroLinea As String

End Class
