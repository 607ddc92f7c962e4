''' <summary>
''' Holds a transmitter's phone and email as text, with no XML methods.
''' </summary>
Public Class ContattiTrasmittente

    Public Telefono As String, Email As String

End Class
