''' <summary>
''' Invoice body data; Allegati starts as an empty array rather than Nothing.
''' </summary>
Public Class FatturaElettronicaBody

    Public DatiGenerali As DatiGenerali, DatiBeniServizi As DatiBeniServizi, DatiVeicoli As DatiVeicoli
    Public DatiPagamento As DatiPagamento
    Public Allegati As Allegati() = New Allegati() {}

End Class
