' Extends the payment data with a split-payment marker, a rounding amount and three display flags,
' all stored in the same XML node as the base fields. Read and Write repeat the base steps instead
' of calling MyBase and then handle the extra children, so any change to DatiPagamento's mapping
' must be mirrored here. The base methods are not Overridable, so code holding this object through
' a DatiPagamento variable runs the base Read and Write and skips the extra fields.
Imports ObraNor

Public Class DatiPagamentoExt
    Inherits DatiPagamento

    Private _splitPayment As String = "N"
    Private _arrotondamento As Double
    Private _showReferenceDate As Boolean = True
    Private _showNumDays As Boolean = True
    Private _showPaymentDate As Boolean = True


    Public Property Dati As DatiPagamento
        Get
            ' Returns this same object typed as its base, not a copy. The setter copies the two
            ' base fields, so the DettaglioPagamento instance ends up shared with the source.
            Return Me
        End Get
        Set(value As DatiPagamento)
            CondizioniPagamento = value.CondizioniPagamento
            DettaglioPagamento = value.DettaglioPagamento
        End Set
    End Property

    Public Property SplitPayment As String
        Get
            Return _splitPayment
        End Get
        Set(value As String)
            _splitPayment = value
        End Set
    End Property

    Public Property Arrotondamento As Double
        Get
            Return _arrotondamento
        End Get
        Set(value As Double)
            _arrotondamento = value
        End Set
    End Property

    Public Property ShowReferenceDate As Boolean
        Get
            Return _showReferenceDate
        End Get
        Set(value As Boolean)
            _showReferenceDate = value
        End Set
    End Property

    Public Property ShowNumDays As Boolean
        Get
            Return _showNumDays
        End Get
        Set(value As Boolean)
            _showNumDays = value
        End Set
    End Property

    Public Property ShowPaymentDate As Boolean
        Get
            Return _showPaymentDate
        End Get
        Set(value As Boolean)
            _showPaymentDate = value
        End Set
    End Property


    ' compatibilità
    Public Property NumDays As Boolean
        Get
            Return _showNumDays
        End Get
        Set(value As Boolean)
            _showNumDays = value
        End Set
    End Property

    Public Overloads Sub Read(node As System.Xml.XmlNode)
        Dim s As String
        CondizioniPagamento = XMLUtilities.GetChildValue(node, "CondizioniPagamento")
        DettaglioPagamento = New DettaglioPagamento()
        Dim n As System.Xml.XmlNode = XMLUtilities.GetChild(node, "DettaglioPagamento")
        If Not n Is Nothing Then
            DettaglioPagamento.Read(n)
        End If
        ' Overwrites the "N" default with whatever GetChildValue returns, including when the
        ' element is absent.
        SplitPayment = XMLUtilities.GetChildValue(node, "SplitPayment")
        s = XMLUtilities.GetChildValue(node, "Arrotondamento")
        Dim a As Integer
        Dim arr As Double
        ' If parsing fails, arr stays 0, so non-numeric text sets the rounding to 0. Parsing
        ' follows the current culture, so whether "0,5" reads as 0.5 depends on it.
        Double.TryParse(s, arr)
        Arrotondamento = arr
        s = XMLUtilities.GetChildValue(node, "ShowReferenceDate")
        ' Only integer text changes a flag: "0" gives False, and "1" or "-1" gives True. Any
        ' non-integer text keeps the current value, which is True by default.
        If Integer.TryParse(s, a) Then
            _showReferenceDate = (a <> 0)
        End If
        s = XMLUtilities.GetChildValue(node, "ShowNumDays")
        If Integer.TryParse(s, a) Then
            _showNumDays = (a <> 0)
        End If
        s = XMLUtilities.GetChildValue(node, "ShowPaymentDate")
        If Integer.TryParse(s, a) Then
            _showPaymentDate = (a <> 0)
        End If
    End Sub

    Public Overloads Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "CondizioniPagamento", CondizioniPagamento)
        If Not DettaglioPagamento Is Nothing Then
            Dim n As System.Xml.XmlNode = node.OwnerDocument.CreateElement("DettaglioPagamento")
            node.AppendChild(n)
            DettaglioPagamento.Write(n)
        End If
        XMLUtilities.SetChildValue(node, "Arrotondamento", Arrotondamento)
        XMLUtilities.SetChildValue(node, "SplitPayment", SplitPayment)
        XMLUtilities.SetChildValue(node, "ShowReferenceDate", ShowReferenceDate)
        XMLUtilities.SetChildValue(node, "ShowNumDays", ShowNumDays)
        XMLUtilities.SetChildValue(node, "ShowPaymentDate", ShowPaymentDate)
    End Sub

End Class
