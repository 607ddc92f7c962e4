' Copies a VAT identifier's country code and number between string fields and the IdPaese and
' IdCodice child elements of an XML node.
Imports ObraNor

Public Class IdFiscaleIVA
    Inherits FPAObject

    Public IdPaese As String, IdCodice As String

    Public Sub Read(node As System.Xml.XmlNode)
        IdPaese = XMLUtilities.GetChildValue(node, "IdPaese")
        IdCodice = XMLUtilities.GetChildValue(node, "IdCodice")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "IdPaese", IdPaese)
        XMLUtilities.SetChildValue(node, "IdCodice", IdCodice)
    End Sub

End Class
