' Address of a permanent establishment (street, house number, postal code, town, province and
' country) copied between string fields and same-named child elements of an XML node, with Read
' and Write in one order.
Imports ObraNor

Public Class StabileOrganizzazione
    Inherits FPAObject

    Public Indirizzo As String, NumeroCivico As String, CAP As String, Comune As String, Provincia As String, Nazione As String

    ''' <summary>
    ''' CAP and NumeroCivico are text, so a postal code with leading zeros such as "00100" survives
    ''' the round trip unchanged.
    ''' </summary>
    Public Sub Read(node As System.Xml.XmlNode)
        Indirizzo = XMLUtilities.GetChildValue(node, "Indirizzo")
        NumeroCivico = XMLUtilities.GetChildValue(node, "NumeroCivico")
        CAP = XMLUtilities.GetChildValue(node, "CAP")
        Comune = XMLUtilities.GetChildValue(node, "Comune")
        Provincia = XMLUtilities.GetChildValue(node, "Provincia")
        Nazione = XMLUtilities.GetChildValue(node, "Nazione")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "Indirizzo", Indirizzo)
        XMLUtilities.SetChildValue(node, "NumeroCivico", NumeroCivico)
        XMLUtilities.SetChildValue(node, "CAP", CAP)
        XMLUtilities.SetChildValue(node, "Comune", Comune)
        XMLUtilities.SetChildValue(node, "Provincia", Provincia)
        XMLUtilities.SetChildValue(node, "Nazione", Nazione)
    End Sub

End Class
