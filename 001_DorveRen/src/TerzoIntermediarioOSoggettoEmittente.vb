''' <summary>
''' Third-party issuer, holding only a DatiAnagrafici block along with its mapping.
''' </summary>
Public Class TerzoIntermediarioOSoggettoEmittente

    Public DatiAnagrafici As DatiAnagrafici

End Class
