''' <summary>
''' Discount or surcharge: type, percentage and amount, all stored as text.
''' </summary>
Public Class ScontoMaggiorazione

    Public Tipo As String, Percentuale As String, Importo As String

End Class
