''' <summary>
''' Plain holder whose nested objects start as Nothing. It has no Read or Write.
''' </summary>
Public Class DatiTrasmissione

    Public IdTrasmittente As IdTrasmittente
    Public ProgressivoInvio As String
    Public FormatoTrasmissione As String
    Public CodiceDestinatario As String
    Public ContattiTrasmittente As ContattiTrasmittente

End Class
