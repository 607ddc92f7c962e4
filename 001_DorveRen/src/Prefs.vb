' Stores user preferences as one XML file under the application-data folder: window positions, one
' FirmPrefs per firm key, and the current firm key. Load parses the file into a Hashtable of
' firms, and Save rebuilds the whole file from memory. FirmPrefs holds one firm's emitter and
' trasmitter, its bollo, ritenuta, contratto, ordine acquisto and pagamento sections, the
' destination code, the sequence number and the output folder. Callers reach a firm through the
' default indexer and choose one through CurrentFirmKey.
Imports System.IO

Public Class Prefs
    Inherits ObraNor.PrefsBase

    ''' <summary>
    ''' Maps each firm key to its FirmPrefs. The Hashtable's default comparer matches keys
    ''' case-sensitively.
    ''' </summary>
    Private _firmPrefs As New Hashtable
    Private _currentFirmKey As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Does nothing when the file is absent, so the current values stay. Any failure while opening
    ''' or parsing is swallowed, and firms already read before the failure remain in memory.
    ''' </summary>
    Public Sub Load()
        Dim stream As System.IO.FileStream = Nothing
        Dim path As String = GetPath()

        If ObraNor.Path.IsFile(path) Then
            Try
                stream = New System.IO.FileStream(GetPath, System.IO.FileMode.Open)
                Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument
                ' Clearing the resolver stops XmlDocument from fetching the external DTDs or
                ' entities that the file refers to.
                doc.XmlResolver = Nothing
                doc.Load(stream)
                Load(doc.DocumentElement)
            Catch ex As Exception
            Finally
                If Not stream Is Nothing Then
                    stream.Close()
                    stream.Dispose()
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' FileMode.Create replaces any existing prefs.xml, so only what is in memory is kept. A firm
    ''' that exists only in the old file is lost.
    ''' </summary>
    Public Sub Save()

        Dim stream As New System.IO.FileStream(GetPath, System.IO.FileMode.Create)
        Dim doc As New System.Xml.XmlDocument
        Dim main As System.Xml.XmlNode

        main = doc.CreateElement("prefs")
        doc.AppendChild(main)

        Save(main)

        doc.Save(stream)

        stream.Close()
        stream.Dispose()

    End Sub

    ''' <summary>
    ''' Returns the prefs.xml path in a fixed subfolder of application data. It creates that folder
    ''' first if it is missing, so Load and Save both create the folder as a side effect.
    ''' </summary>
    Private Function GetPath() As String
        Dim path As String

        path = ObraNor.Path.GetSpecialPath(Environment.SpecialFolder.ApplicationData)
        path &= "/Melvitix/DorveRen/"
        If Not ObraNor.Path.IsDirectory(path) Then
            ObraNor.Path.CreatePath(path)
        End If
        path &= "prefs.xml"
        Return path

    End Function

    Private Sub Load(ByVal mainNode As System.Xml.XmlNode)
        Dim child As System.Xml.XmlNode
        Dim firmPnode As System.Xml.XmlNode
        Dim firmKnode As System.Xml.XmlNode
        Dim fpref As FirmPrefs

        child = mainNode.SelectSingleNode("windowpositions")
        If Not child Is Nothing Then
            LoadWindowPositions(child)
        End If

        ' Each firmprefs element holds a key child and a value child. A repeated key overwrites
        ' the earlier entry, and keys that are absent from the file keep their current FirmPrefs.
        ' An element without a key child throws, and the public Load catches that, so later firms
        ' are not read.
        For Each firmPnode In mainNode.SelectNodes("firmprefs")
            firmKnode = ObraNor.XMLUtilities.GetChild(firmPnode, "key")
            child = ObraNor.XMLUtilities.GetChild(firmPnode, "value")
            fpref = New FirmPrefs
            fpref.Load(child)
            _firmPrefs(firmKnode.InnerText) = fpref
        Next

        _currentFirmKey = ObraNor.XMLUtilities.GetChildValue(mainNode, "currentfirm")

    End Sub

    ''' <summary>
    ''' Writes in the order Load reads: windowpositions, then one firmprefs per key, then
    ''' currentfirm. Firms come out in Hashtable enumeration order, which is not insertion order.
    ''' </summary>
    Private Sub Save(ByVal mainNode As System.Xml.XmlNode)
        Dim child As System.Xml.XmlNode
        Dim fpref As FirmPrefs
        Dim firmPnode As System.Xml.XmlNode
        Dim firmKnode As System.Xml.XmlNode
        Dim key As String

        child = mainNode.OwnerDocument.CreateElement("windowpositions")
        mainNode.AppendChild(child)
        SaveWindowPositions(child)

        For Each key In _firmPrefs.Keys
            fpref = _firmPrefs(key)

            firmPnode = mainNode.OwnerDocument.CreateElement("firmprefs")
            mainNode.AppendChild(firmPnode)
            ObraNor.XMLUtilities.SetChildValue(firmPnode, "key", key)
            firmKnode = mainNode.OwnerDocument.CreateElement("value")
            firmPnode.AppendChild(firmKnode)
            fpref.Save(firmKnode)
        Next
        ObraNor.XMLUtilities.SetChildValue(mainNode, "currentfirm", _currentFirmKey)

    End Sub

    ''' <summary>
    ''' This default indexer lets prefs(key) read or store a firm. A Nothing or unknown key reads as
    ''' Nothing, and an assignment with a Nothing key is ignored. Assigning to an existing key
    ''' replaces its FirmPrefs.
    ''' </summary>
    Default Public Property Firm(ByVal key As String) As FirmPrefs
        Get
            If Not key Is Nothing AndAlso _firmPrefs.ContainsKey(key) Then
                Return _firmPrefs(key)
            End If
            Return Nothing
        End Get
        Set(ByVal Value As FirmPrefs)
            If Not key Is Nothing Then
                _firmPrefs(key) = Value
            End If

        End Set
    End Property

    ''' <summary>
    ''' The key is stored as given and is not checked against the firm table, so a lookup through
    ''' the indexer can return Nothing.
    ''' </summary>
    Public Property CurrentFirmKey() As String
        Get
            Return _currentFirmKey
        End Get
        Set(ByVal Value As String)
            _currentFirmKey = Value
        End Set
    End Property

End Class

''' <summary>
''' Holds the preferences for one firm. The constructor calls SetDefault, so a new instance has an
''' emitter with empty fiscal and address fields, a trasmitter that is the emitter object itself,
''' sequence 00001 and the desktop as output folder.
''' </summary>
Public Class FirmPrefs

    Private _emitter As CedentePrestatore
    Private _trasmitter As CedentePrestatore
    ''' <summary>
    ''' SetDefault and Load make _trasmitter the same object as _emitter whenever this is True. The
    ''' property setters do not keep the two in step.
    ''' </summary>
    Private _trasmitterIsSame As Boolean
    Private _bollo As DatiBollo
    Private _ritenuta As DatiRitenuta
    Private _ordineAcquisto As DatiOrdineAcquisto
    Private _contratto As DatiContratto

    Private _codiceDestinatario As String
    Private _progressivoUnivoco As String
    Private _pagamento As DatiPagamentoExt
    Private _outputPath As String

    Public Sub New()
        SetDefault()
    End Sub

    Public Property Emitter() As CedentePrestatore
        Get
            Return _emitter
        End Get
        Set(ByVal Value As CedentePrestatore)
            _emitter = Value
        End Set
    End Property

    Public Property TrasmitterIsSame() As Boolean
        Get
            Return _trasmitterIsSame
        End Get
        Set(ByVal Value As Boolean)
            _trasmitterIsSame = Value
        End Set
    End Property

    Public Property Trasmitter() As CedentePrestatore
        Get
            Return _trasmitter
        End Get
        Set(ByVal Value As CedentePrestatore)
            _trasmitter = Value
        End Set
    End Property

    Public Property Bollo() As DatiBollo
        Get
            Return _bollo
        End Get
        Set(ByVal Value As DatiBollo)
            _bollo = Value
        End Set
    End Property

    Public Property Ritenuta() As DatiRitenuta
        Get
            Return _ritenuta
        End Get
        Set(ByVal Value As DatiRitenuta)
            _ritenuta = Value
        End Set
    End Property

    Public Property OrdineAcquisto() As DatiOrdineAcquisto
        Get
            Return _ordineAcquisto
        End Get
        Set(ByVal Value As DatiOrdineAcquisto)
            _ordineAcquisto = Value
        End Set
    End Property

    Public Property Contratto() As DatiContratto
        Get
            Return _contratto
        End Get
        Set(ByVal Value As DatiContratto)
            _contratto = Value
        End Set
    End Property

    Public Property CodiceDestinatario() As String
        Get
            Return _codiceDestinatario
        End Get
        Set(ByVal Value As String)
            _codiceDestinatario = Value
        End Set
    End Property

    Public Property ProgressivoUnivoco() As String
        Get
            Return _progressivoUnivoco
        End Get
        Set(ByVal Value As String)
            _progressivoUnivoco = Value
        End Set
    End Property

    Public Property Pagamento() As DatiPagamentoExt
        Get
            Return _pagamento
        End Get
        Set(ByVal Value As DatiPagamentoExt)
            _pagamento = Value
        End Set
    End Property

    Public Property OutputPath() As String
        Get
            Return _outputPath
        End Get
        Set(ByVal Value As String)
            _outputPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses the sequence, adds one, and formats the result to width 5 with FEBuilder.RPadNumber,
    ''' so "00041" becomes 42 before formatting. A value that does not parse, such as an empty
    ''' string, is left unchanged. The value 2147483647 overflows on the increment.
    ''' </summary>
    Public Sub IncreaseProgressivo()
        Dim num As Integer

        If Integer.TryParse(_progressivoUnivoco, num) Then
            num += 1
            _progressivoUnivoco = FEBuilder.RPadNumber(num, 5)
        End If
    End Sub

    ''' <summary>
    ''' Bollo and ritenuta are not assigned here, so a new instance has them as Nothing and Save
    ''' leaves them out. On an existing instance this method leaves them as they were, while
    ''' contratto, ordine acquisto and pagamento are cleared.
    ''' </summary>
    Public Sub SetDefault()
        _progressivoUnivoco = "00001"

        _emitter = New CedentePrestatore
        _emitter.DatiAnagrafici = New DatiAnagrafici
        _emitter.DatiAnagrafici.CodiceFiscale = ""
        _emitter.DatiAnagrafici.IdFiscaleIVA = New IdFiscaleIVA
        _emitter.DatiAnagrafici.IdFiscaleIVA.IdCodice = ""
        _emitter.DatiAnagrafici.IdFiscaleIVA.IdPaese = "IT"

        _emitter.Sede = New Sede
        _emitter.Sede.Indirizzo = ""
        _emitter.Sede.NumeroCivico = ""
        _emitter.Sede.Comune = ""
        _emitter.Sede.Provincia = " "
        _emitter.Sede.Nazione = "IT"
        _emitter.Sede.CAP = ""

        _trasmitterIsSame = True
        ' Shares the emitter object rather than copying it, which matches _trasmitterIsSame =
        ' True.
        _trasmitter = _emitter

        _codiceDestinatario = ""

        _contratto = Nothing

        _ordineAcquisto = Nothing

        _pagamento = Nothing

        _outputPath = ObraNor.Path.GetSpecialPath(Environment.SpecialFolder.Desktop)

    End Sub

    ''' <summary>
    ''' Unlike SetDefault, Load creates every section object. After Load, bollo, ritenuta,
    ''' contratto, ordine acquisto and pagamento are never Nothing, so the next Save writes all of
    ''' them even when the file had none.
    ''' </summary>
    Public Sub Load(ByVal mainNode As System.Xml.XmlNode)
        Dim child As System.Xml.XmlNode
        Dim trasmittersame As String

        _emitter = New CedentePrestatore
        child = ObraNor.XMLUtilities.GetChild(mainNode, "emitter")
        If Not child Is Nothing Then
            _emitter.Read(child)
        End If

        trasmittersame = ObraNor.XMLUtilities.GetChildValue(mainNode, "trasmitterIsSame")
        _outputPath = ObraNor.XMLUtilities.GetChildValue(mainNode, "outputPath")
        ' The implicit conversion from String to Boolean reads back what Save writes with CInt:
        ' "-1" becomes True and "0" becomes False.
        _trasmitterIsSame = trasmittersame

        ' When the flag is False, the trasmitter is read from its own element. When it is True,
        ' any trasmitter element in the file is ignored and the emitter object is reused.
        If Not _trasmitterIsSame Then
            _trasmitter = New CedentePrestatore
            child = ObraNor.XMLUtilities.GetChild(mainNode, "trasmitter")
            If Not child Is Nothing Then
                _trasmitter.Read(child)
            End If
        Else
            _trasmitter = _emitter
        End If


        _bollo = New DatiBollo
        child = ObraNor.XMLUtilities.GetChild(mainNode, "bollo")
        If Not child Is Nothing Then
            _bollo.Read(child)
        End If

        _ritenuta = New DatiRitenuta
        child = ObraNor.XMLUtilities.GetChild(mainNode, "ritenuta")
        If Not child Is Nothing Then
            _ritenuta.Read(child)
        End If

        _contratto = New DatiContratto
        child = ObraNor.XMLUtilities.GetChild(mainNode, "contratto")
        If Not child Is Nothing Then
            _contratto.Read(child)
        End If

        _ordineAcquisto = New DatiOrdineAcquisto
        child = ObraNor.XMLUtilities.GetChild(mainNode, "ordineacquisto")
        If Not child Is Nothing Then
            _ordineAcquisto.Read(child)
        End If

        ' The element name CodiceDestinario has to match the one Save uses, or the value is lost
        ' on reload.
        _codiceDestinatario = ObraNor.XMLUtilities.GetChildValue(mainNode, "CodiceDestinario")
        _progressivoUnivoco = ObraNor.XMLUtilities.GetChildValue(mainNode, "ProgressivoUnivoco")

        _pagamento = New DatiPagamentoExt
        child = ObraNor.XMLUtilities.GetChild(mainNode, "pagamento")
        If Not child Is Nothing Then
            _pagamento.Read(child)
        End If
    End Sub

    ''' <summary>
    ''' Each section is written only when it is not Nothing. The trasmitter is written even when it
    ''' is the emitter object, and Load then ignores that copy.
    ''' </summary>
    Public Sub Save(ByVal mainNode As System.Xml.XmlNode)
        Dim child As System.Xml.XmlNode

        If Not _emitter Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("emitter")
            mainNode.AppendChild(child)
            _emitter.Write(child)
        End If

        ObraNor.XMLUtilities.SetChildValue(mainNode, "trasmitterIsSame", CInt(_trasmitterIsSame).ToString)
        ObraNor.XMLUtilities.SetChildValue(mainNode, "outputPath", _outputPath)

        If Not _trasmitter Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("trasmitter")
            mainNode.AppendChild(child)
            _trasmitter.Write(child)
        End If

        If Not _bollo Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("bollo")
            mainNode.AppendChild(child)
            _bollo.Write(child)
        End If

        If Not _ritenuta Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("ritenuta")
            mainNode.AppendChild(child)
            _ritenuta.Write(child)
        End If

        If Not _contratto Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("contratto")
            mainNode.AppendChild(child)
            _contratto.Write(child)
        End If

        If Not _ordineAcquisto Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("ordineacquisto")
            mainNode.AppendChild(child)
            _ordineAcquisto.Write(child)
        End If

        ObraNor.XMLUtilities.SetChildValue(mainNode, "CodiceDestinario", _codiceDestinatario)
        ObraNor.XMLUtilities.SetChildValue(mainNode, "ProgressivoUnivoco", _progressivoUnivoco)

        If Not _pagamento Is Nothing Then
            child = mainNode.OwnerDocument.CreateElement("pagamento")
            mainNode.AppendChild(child)
            _pagamento.Write(child)
        End If

    End Sub

End Class
