' Maps one payment instalment to XML through twenty-one string fields, from beneficiary and method
' through due dates, amount, receipt signer, bank codes, early-payment discount, penalty and
' payment code. Read pulls each field from a same-named child element. Write emits them in the
' same order through SetOptionalChildValue rather than the SetChildValue used by sibling classes,
' so empty fields are handled however that helper handles them. DatiPagamento and DatiPagamentoExt
' create and drive this object.
Imports ObraNor

Public Class DettaglioPagamento

    ''' <summary>
    ''' Every field is raw text with no parsing, so dates, day counts, amounts and percentages pass
    ''' through exactly as read and are never validated here.
    ''' </summary>
    Public Beneficiario As String
    Public ModalitaPagamento As String
    Public DataRiferimentoTerminiPagamento As String
    ''' <summary>
    ''' A day count held as text: "30" stays "30", and nothing checks it against
    ''' DataRiferimentoTerminiPagamento or DataScadenzaPagamento.
    ''' </summary>
    Public GiorniTerminiPagamento As String
    Public DataScadenzaPagamento As String
    Public ImportoPagamento As String
    Public CodUfficioPostale As String
    Public CognomeQuietanzante As String
    Public NomeQuietanzante As String
    Public CFQuietanzante As String
    Public TitoloQuietanzante As String
    Public IstitutoFinanziario As String
    ''' <summary>
    ''' IBAN, ABI, CAB and BIC are stored independently, and nothing here checks that they agree or
    ''' are well formed.
    ''' </summary>
    Public IBAN As String
    Public ABI As String
    Public CAB As String
    Public BIC As String
    Public ScontoPagamentoAnticipato As String
    Public DataLimitePagamentoAnticipato As String
    Public PenalitaPagamentiRitardati As String
    Public DataDecorrenzaPenale As String
    Public CodicePagamento As String

    ''' <summary>
    ''' The string literals are the XML layout itself. Renaming a field leaves the file layout
    ''' unchanged, but editing a literal here without the matching one in Write breaks the round
    ''' trip.
    ''' </summary>
    Public Sub Read(node As System.Xml.XmlNode)
        Beneficiario = XMLUtilities.GetChildValue(node, "Beneficiario")
        ModalitaPagamento = XMLUtilities.GetChildValue(node, "ModalitaPagamento")
        DataRiferimentoTerminiPagamento = XMLUtilities.GetChildValue(node, "DataRiferimentoTerminiPagamento")
        GiorniTerminiPagamento = XMLUtilities.GetChildValue(node, "GiorniTerminiPagamento")
        DataScadenzaPagamento = XMLUtilities.GetChildValue(node, "DataScadenzaPagamento")
        ImportoPagamento = XMLUtilities.GetChildValue(node, "ImportoPagamento")
        CodUfficioPostale = XMLUtilities.GetChildValue(node, "CodUfficioPostale")
        CognomeQuietanzante = XMLUtilities.GetChildValue(node, "CognomeQuietanzante")
        NomeQuietanzante = XMLUtilities.GetChildValue(node, "NomeQuietanzante")
        CFQuietanzante = XMLUtilities.GetChildValue(node, "CFQuietanzante")
        TitoloQuietanzante = XMLUtilities.GetChildValue(node, "TitoloQuietanzante")
        IstitutoFinanziario = XMLUtilities.GetChildValue(node, "IstitutoFinanziario")
        IBAN = XMLUtilities.GetChildValue(node, "IBAN")
        ABI = XMLUtilities.GetChildValue(node, "ABI")
        CAB = XMLUtilities.GetChildValue(node, "CAB")
        BIC = XMLUtilities.GetChildValue(node, "BIC")
        ScontoPagamentoAnticipato = XMLUtilities.GetChildValue(node, "ScontoPagamentoAnticipato")
        DataLimitePagamentoAnticipato = XMLUtilities.GetChildValue(node, "DataLimitePagamentoAnticipato")
        PenalitaPagamentiRitardati = XMLUtilities.GetChildValue(node, "PenalitaPagamentiRitardati")
        DataDecorrenzaPenale = XMLUtilities.GetChildValue(node, "DataDecorrenzaPenale")
        CodicePagamento = XMLUtilities.GetChildValue(node, "CodicePagamento")
    End Sub

    ''' <summary>
    ''' Uses the same twenty-one names in the same order as Read, so each value written here is
    ''' found again by Read under the identical element name.
    ''' </summary>
    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetOptionalChildValue(node, "Beneficiario", Beneficiario)
        XMLUtilities.SetOptionalChildValue(node, "ModalitaPagamento", ModalitaPagamento)
        XMLUtilities.SetOptionalChildValue(node, "DataRiferimentoTerminiPagamento", DataRiferimentoTerminiPagamento)
        XMLUtilities.SetOptionalChildValue(node, "GiorniTerminiPagamento", GiorniTerminiPagamento)
        XMLUtilities.SetOptionalChildValue(node, "DataScadenzaPagamento", DataScadenzaPagamento)
        XMLUtilities.SetOptionalChildValue(node, "ImportoPagamento", ImportoPagamento)
        XMLUtilities.SetOptionalChildValue(node, "CodUfficioPostale", CodUfficioPostale)
        XMLUtilities.SetOptionalChildValue(node, "CognomeQuietanzante", CognomeQuietanzante)
        XMLUtilities.SetOptionalChildValue(node, "NomeQuietanzante", NomeQuietanzante)
        XMLUtilities.SetOptionalChildValue(node, "CFQuietanzante", CFQuietanzante)
        XMLUtilities.SetOptionalChildValue(node, "TitoloQuietanzante", TitoloQuietanzante)
        XMLUtilities.SetOptionalChildValue(node, "IstitutoFinanziario", IstitutoFinanziario)
        XMLUtilities.SetOptionalChildValue(node, "IBAN", IBAN)
        XMLUtilities.SetOptionalChildValue(node, "ABI", ABI)
        XMLUtilities.SetOptionalChildValue(node, "CAB", CAB)
        XMLUtilities.SetOptionalChildValue(node, "BIC", BIC)
        XMLUtilities.SetOptionalChildValue(node, "ScontoPagamentoAnticipato", ScontoPagamentoAnticipato)
        XMLUtilities.SetOptionalChildValue(node, "DataLimitePagamentoAnticipato", DataLimitePagamentoAnticipato)
        XMLUtilities.SetOptionalChildValue(node, "PenalitaPagamentiRitardati", PenalitaPagamentiRitardati)
        XMLUtilities.SetOptionalChildValue(node, "DataDecorrenzaPenale", DataDecorrenzaPenale)
        XMLUtilities.SetOptionalChildValue(node, "CodicePagamento", CodicePagamento)
    End Sub

End Class
