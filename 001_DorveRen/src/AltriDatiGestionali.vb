''' <summary>
''' Holds a data type plus text, number and date references, all as strings.
''' </summary>
Public Class AltriDatiGestionali
    Public TipoDato As String
    Public RiferimentoTesto As String
    Public RiferimentoNumero As String
    Public RiferimentoData As String

End Class
