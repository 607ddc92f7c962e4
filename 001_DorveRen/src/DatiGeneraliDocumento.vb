''' <summary>
''' Document type, currency, date, number and totals as text, plus nested withholding, stamp, fund
''' and discount blocks.
''' </summary>
Public Class DatiGeneraliDocumento

    Public TipoDocumento As String, Divisa As String, Data As String, Numero As String
    Public DatiRitenuta As DatiRitenuta, DatiBollo As DatiBollo, DatiCassaPrevidenziale As DatiCassaPrevidenziale, ScontoMaggiorazione As ScontoMaggiorazione
    Public ImportoTotaleDocumento As String, Arrotondamento As String, Causale As String, Art73 As String

End Class
