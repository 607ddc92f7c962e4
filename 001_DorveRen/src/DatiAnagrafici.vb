' Maps registry data (VAT identifier, tax code, name block, professional register details and tax
' regime) to and from an XML node. Read builds new IdFiscaleIVA and Anagrafica objects, and each
' one reads its own child element. Write creates those two child elements and hands them over,
' writing the plain strings around them in Read's order.
Imports ObraNor

Public Class DatiAnagrafici

    Public IdFiscaleIVA As IdFiscaleIVA, CodiceFiscale As String, Anagrafica As Anagrafica
    Public AlboProfessionale As String, ProvinciaAlbo As String, NumeroIscrizioneAlbo As String, DataIscrizioneAlbo As String
    Public RegimeFiscale As String

    Public Sub Read(node As System.Xml.XmlNode)
        ' Both nested objects are created even when their element is absent, so after Read neither
        ' is Nothing.
        IdFiscaleIVA = New IdFiscaleIVA
        Dim n As System.Xml.XmlNode = XMLUtilities.GetChild(node, "IdFiscaleIVA")
        If Not n Is Nothing Then IdFiscaleIVA.Read(n)
        CodiceFiscale = XMLUtilities.GetChildValue(node, "CodiceFiscale")
        Anagrafica = New Anagrafica
        n = XMLUtilities.GetChild(node, "Anagrafica")
        If Not n Is Nothing Then Anagrafica.Read(n)
        AlboProfessionale = XMLUtilities.GetChildValue(node, "AlboProfessionale")
        ProvinciaAlbo = XMLUtilities.GetChildValue(node, "ProvinciaAlbo")
        NumeroIscrizioneAlbo = XMLUtilities.GetChildValue(node, "NumeroIscrizioneAlbo")
        DataIscrizioneAlbo = XMLUtilities.GetChildValue(node, "DataIscrizioneAlbo")
        RegimeFiscale = XMLUtilities.GetChildValue(node, "RegimeFiscale")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        ' IdFiscaleIVA.Write runs with no Nothing check, so IdFiscaleIVA must be set, by Read or
        ' by the caller, before Write.
        Dim n As System.Xml.XmlNode = node.OwnerDocument.CreateElement("IdFiscaleIVA")
        node.AppendChild(n)
        IdFiscaleIVA.Write(n)
        XMLUtilities.SetChildValue(node, "CodiceFiscale", CodiceFiscale)
        ' The Anagrafica element is appended even when Anagrafica is Nothing, which leaves it
        ' empty.
        n = node.OwnerDocument.CreateElement("Anagrafica")
        node.AppendChild(n)
        If Not Anagrafica Is Nothing Then Anagrafica.Write(n)
        XMLUtilities.SetChildValue(node, "AlboProfessionale", AlboProfessionale)
        XMLUtilities.SetChildValue(node, "ProvinciaAlbo", ProvinciaAlbo)
        XMLUtilities.SetChildValue(node, "NumeroIscrizioneAlbo", NumeroIscrizioneAlbo)
        XMLUtilities.SetChildValue(node, "DataIscrizioneAlbo", DataIscrizioneAlbo)
        XMLUtilities.SetChildValue(node, "RegimeFiscale", RegimeFiscale)
    End Sub

End Class
