''' <summary>
''' Delivery address fields as text, without Read or Write methods.
''' </summary>
Public Class IndirizzoResa

    Public Indirizzo As String, NumeroCivico As String, CAP As String, Comune As String, Provincia As String, Nazione As String

End Class
