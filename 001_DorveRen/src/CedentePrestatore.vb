' Groups five sub-objects (DatiAnagrafici, Sede, StabileOrganizzazione, IscrizioneREA, Contatti)
' and the RiferimentoAmministrazione string, and copies them to and from an XML node. Each
' sub-object reads or writes itself on a child element of the same name, so this class only
' decides which elements exist and in what order.
Imports System.Xml

Public Class CedentePrestatore
    Public DatiAnagrafici As DatiAnagrafici
    Public Sede As Sede
    Public StabileOrganizzazione As StabileOrganizzazione
    Public IscrizioneREA As IscrizioneREA
    Public Contatti As Contatti
    Public RiferimentoAmministrazione As String

    Public Sub Read(ByVal node As XmlNode)
        Dim child As XmlNode

        ' Each sub-object is created before its element is looked up, so after Read none of the
        ' five is Nothing. A missing element just leaves that object unread.
        DatiAnagrafici = New DatiAnagrafici
        child = ObraNor.XMLUtilities.GetChild(node, "DatiAnagrafici")
        If Not child Is Nothing Then
            DatiAnagrafici.Read(child)
        End If

        Sede = New Sede
        child = ObraNor.XMLUtilities.GetChild(node, "Sede")
        If Not child Is Nothing Then
            Sede.Read(child)
        End If

        StabileOrganizzazione = New StabileOrganizzazione
        child = ObraNor.XMLUtilities.GetChild(node, "StabileOrganizzazione")
        If Not child Is Nothing Then
            StabileOrganizzazione.Read(child)
        End If

        IscrizioneREA = New IscrizioneREA
        child = ObraNor.XMLUtilities.GetChild(node, "IscrizioneREA")
        If Not child Is Nothing Then
            IscrizioneREA.Read(child)
        End If

        Contatti = New Contatti
        child = ObraNor.XMLUtilities.GetChild(node, "Contatti")
        If Not child Is Nothing Then
            Contatti.Read(child)
        End If

        ' This is read as a plain child value after the sub-objects, and Write also sets it last.
        RiferimentoAmministrazione = ObraNor.XMLUtilities.GetChildValue(node, "RiferimentoAmministrazione")

    End Sub

    Public Sub Write(ByVal node As XmlNode)
        Dim child As XmlNode

        ' All five child elements are appended even when the matching field is Nothing, which
        ' leaves an empty element. The output therefore keeps this fixed order every time.
        child = node.OwnerDocument.CreateElement("DatiAnagrafici")
        node.AppendChild(child)
        If Not DatiAnagrafici Is Nothing Then
            DatiAnagrafici.Write(child)
        End If

        child = node.OwnerDocument.CreateElement("Sede")
        node.AppendChild(child)
        If Not Sede Is Nothing Then
            Sede.Write(child)
        End If

        child = node.OwnerDocument.CreateElement("StabileOrganizzazione")
        node.AppendChild(child)
        If Not StabileOrganizzazione Is Nothing Then
            StabileOrganizzazione.Write(child)
        End If

        child = node.OwnerDocument.CreateElement("IscrizioneREA")
        node.AppendChild(child)
        If Not IscrizioneREA Is Nothing Then
            IscrizioneREA.Write(child)
        End If


        child = node.OwnerDocument.CreateElement("Contatti")
        node.AppendChild(child)
        If Not Contatti Is Nothing Then
            Contatti.Write(child)
        End If

        ObraNor.XMLUtilities.SetChildValue(node, "RiferimentoAmministrazione", RiferimentoAmministrazione)

    End Sub
End Class
