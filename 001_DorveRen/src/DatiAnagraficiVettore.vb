''' <summary>
''' Carrier registry data as bare fields, with the same shape as DatiAnagrafici but no Read or
''' Write.
''' </summary>
Public Class DatiAnagraficiVettore

    Public IdFiscaleIVA As IdFiscaleIVA, CodiceFiscale As String, Anagrafica As Anagrafica
    Public AlboProfessionale As String, ProvinciaAlbo As String, NumeroIscrizioneAlbo As String, DataIscrizioneAlbo As String
    Public RegimeFiscale As String

End Class
