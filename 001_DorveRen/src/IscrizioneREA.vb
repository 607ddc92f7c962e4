' Business register entry (office, number, share capital, sole-shareholder and liquidation status)
' moved between string fields and same-named child elements of an XML node. Read and Write use the
' same five names in one order.
Imports ObraNor

Public Class IscrizioneREA
    Inherits FPAObject

    ''' <summary>
    ''' CapitaleSociale is kept as text, so an amount passes through without number formatting or
    ''' culture conversion.
    ''' </summary>
    Public Ufficio As String, NumeroREA As String, CapitaleSociale As String, SocioUnico As String, StatoLiquidazione As String

    Public Sub Read(node As System.Xml.XmlNode)
        Ufficio = XMLUtilities.GetChildValue(node, "Ufficio")
        NumeroREA = XMLUtilities.GetChildValue(node, "NumeroREA")
        CapitaleSociale = XMLUtilities.GetChildValue(node, "CapitaleSociale")
        SocioUnico = XMLUtilities.GetChildValue(node, "SocioUnico")
        StatoLiquidazione = XMLUtilities.GetChildValue(node, "StatoLiquidazione")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "Ufficio", Ufficio)
        XMLUtilities.SetChildValue(node, "NumeroREA", NumeroREA)
        XMLUtilities.SetChildValue(node, "CapitaleSociale", CapitaleSociale)
        XMLUtilities.SetChildValue(node, "SocioUnico", SocioUnico)
        XMLUtilities.SetChildValue(node, "StatoLiquidazione", StatoLiquidazione)
    End Sub

End Class
