Imports ObraNor

''' <summary>
''' All four values, amount and rate included, are kept as text. Read and Write move them without
''' parsing, so no rounding or culture formatting applies here.
''' </summary>
Public Class DatiRitenuta
    Inherits FPAObject

    Public TipoRitenuta As String
    Public ImportoRitenuta As String
    Public AliquotaRitenuta As String
    Public CausalePagamento As String

    Public Sub Read(node As System.Xml.XmlNode)
        TipoRitenuta = XMLUtilities.GetChildValue(node, "TipoRitenuta")
        ImportoRitenuta = XMLUtilities.GetChildValue(node, "ImportoRitenuta")
        AliquotaRitenuta = XMLUtilities.GetChildValue(node, "AliquotaRitenuta")
        CausalePagamento = XMLUtilities.GetChildValue(node, "CausalePagamento")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "TipoRitenuta", TipoRitenuta)
        XMLUtilities.SetChildValue(node, "ImportoRitenuta", ImportoRitenuta)
        XMLUtilities.SetChildValue(node, "AliquotaRitenuta", AliquotaRitenuta)
        XMLUtilities.SetChildValue(node, "CausalePagamento", CausalePagamento)
    End Sub

End Class
