''' <summary>
''' Sender's country code and identifier code as plain text fields.
''' </summary>
Public Class IdTrasmittente

    Public IdPaese As String, IdCodice As String

End Class
