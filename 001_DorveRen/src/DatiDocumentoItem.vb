' Shared base for document references: seven string fields, each copied to and from a same-named
' child element of an XML node. DatiContratto and DatiOrdineAcquisto inherit these fields and
' methods and copy all seven in their constructors. Adding a field here therefore means extending
' Read, Write and both copy constructors.
Imports ObraNor

Public Class DatiDocumentoItem
    Inherits FPAObject

    Public RiferimentoNumeroLinea As String, IdDocumento As String, Data As String, NumItem As String
    Public CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String

    ''' <summary>
    ''' Values stay raw text, and Data and NumItem are neither parsed nor validated here.
    ''' </summary>
    Public Sub Read(node As System.Xml.XmlNode)
        RiferimentoNumeroLinea = XMLUtilities.GetChildValue(node, "RiferimentoNumeroLinea")
        IdDocumento = XMLUtilities.GetChildValue(node, "IdDocumento")
        Data = XMLUtilities.GetChildValue(node, "Data")
        NumItem = XMLUtilities.GetChildValue(node, "NumItem")
        CodiceCommessaConvenzione = XMLUtilities.GetChildValue(node, "CodiceCommessaConvenzione")
        CodiceCUP = XMLUtilities.GetChildValue(node, "CodiceCUP")
        CodiceCIG = XMLUtilities.GetChildValue(node, "CodiceCIG")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "RiferimentoNumeroLinea", RiferimentoNumeroLinea)
        XMLUtilities.SetChildValue(node, "IdDocumento", IdDocumento)
        XMLUtilities.SetChildValue(node, "Data", Data)
        XMLUtilities.SetChildValue(node, "NumItem", NumItem)
        XMLUtilities.SetChildValue(node, "CodiceCommessaConvenzione", CodiceCommessaConvenzione)
        XMLUtilities.SetChildValue(node, "CodiceCUP", CodiceCUP)
        XMLUtilities.SetChildValue(node, "CodiceCIG", CodiceCIG)
    End Sub

End Class
