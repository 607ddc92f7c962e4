''' <summary>
''' Pairs a DatiAnagrafici with a Sede and has no XML reading or writing.
''' </summary>
Public Class CessionarioCommittente
    Public DatiAnagrafici As DatiAnagrafici
    Public Sede As Sede

End Class
