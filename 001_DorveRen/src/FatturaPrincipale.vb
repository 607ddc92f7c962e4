''' <summary>
''' Main invoice number and date as text, with no XML handling.
''' </summary>
Public Class FatturaPrincipale

    Public NumeroFatturaPrincipale As String, DataFatturaPrincipale As String

End Class
