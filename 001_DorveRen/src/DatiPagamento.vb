' Maps payment conditions and one payment detail to XML. Read fills CondizioniPagamento and passes
' the DettaglioPagamento child to a new detail object, and Write reverses this.
Imports ObraNor

Public Class DatiPagamento

    Public CondizioniPagamento As String = "", DettaglioPagamento As DettaglioPagamento = New DettaglioPagamento()

    Public Sub Read(node As System.Xml.XmlNode)
        CondizioniPagamento = XMLUtilities.GetChildValue(node, "CondizioniPagamento")
        ' Replacing the detail drops any values from an earlier Read. With no element the detail
        ' stays empty rather than Nothing, so Write still emits it.
        DettaglioPagamento = New DettaglioPagamento()
        Dim n As System.Xml.XmlNode = XMLUtilities.GetChild(node, "DettaglioPagamento")
        If Not n Is Nothing Then
            DettaglioPagamento.Read(n)
        End If
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "CondizioniPagamento", CondizioniPagamento)
        If Not DettaglioPagamento Is Nothing Then
            Dim n As System.Xml.XmlNode = node.OwnerDocument.CreateElement("DettaglioPagamento")
            node.AppendChild(n)
            DettaglioPagamento.Write(n)
        End If
    End Sub

End Class
