''' <summary>
''' An invoice is made of InvoiceInfo header values and a list of InvoiceRow lines. Rows hands out
''' that list object itself, so callers that change the list change the invoice.
''' </summary>
Public Class Invoice

    Private _info As InvoiceInfo
    Private _rows As List(Of InvoiceRow)

    Public ReadOnly Property Rows As List(Of InvoiceRow)
        Get
            Return _rows
        End Get
    End Property

End Class

Public Class InvoiceInfo
    Public idStr As String
    Public fatTipo As String
    Public dateDoc As DateTime
    Public scontoTot As Double
    Public totTrasp As Double
    Public totVarie As Double
    Public totArt15 As Double
    Public totale As Double

    Public fpaCU As String

End Class

Public Class InvoiceRow
    Public ReadOnly Index() As Integer

    Public Sub New(ByVal row As DataRow)
    End Sub

End Class
