Imports System.Xml

Public Class ExportTests

    <Fact>
    Public Sub EsportaWritesTheInvoiceXmlAndAdvancesTheProgressive()
        ' The form is disposed at the end of each test. The chosen output folder starts with no
        ' files, which the file counts below rely on.
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim folder As String = ChooseOutputFolder(form)
            Assert.Contains(folder, form.lblFullPath.Text)
            form.Activate()
            ' Selecting the tab that hosts the VAT mapping control and letting pending messages
            ' run should leave focus on that control's combo box with at least two items.
            form.TabControl1.SelectedTab = DirectCast(form.MapVATControl1.Parent, TabPage)
            Application.DoEvents()
            Assert.True(Descendants(Of ComboBox)(form.MapVATControl1).Single(Function(c) c.Items.Count >= 2).Focused)
            FillInvoiceTabs(form)
            ' Messages is cleared so that the failure text in the next assertion holds only what
            ' this export reported.
            Messages.Clear()
            form.btnExport.PerformClick()
            Dim files As String() = Directory.GetFiles(folder)
            Assert.True(files.Length = 1, String.Join(" | ", Messages))
            ' The file name joins the transmitter code with the five-digit progressive, which is
            ' 00001 for this first export.
            Assert.Equal("IT01234567897_00001.xml", System.IO.Path.GetFileName(files(0)))
            Dim doc As New XmlDocument()
            doc.Load(files(0))
            Dim text As String = doc.OuterXml
            For Each expected In {"Viti inox", "Consulenza esente", "Rossi Forniture Srl", "<Numero>1/A</Numero>", "ALFA Impianti Srl",
                                  "<CodiceDestinatario>ABC123</CodiceDestinatario>", "<Natura>N2</Natura>", "Art. 8 DPR 633/72",
                                  "IT60X0542811101000000123456", "Banca di Prova", "<AliquotaIVA>22.00</AliquotaIVA>", "161.00"}
                Assert.Contains(expected, text)
            Next
            Assert.Equal("00001", doc.SelectSingleNode("//ProgressivoInvio").InnerText)
            ' The null-conditional operator lets a missing node fail the comparison instead of
            ' throwing.
            Assert.Equal("SC", doc.SelectSingleNode("//DettaglioLinee[Descrizione='Consulenza esente']/TipoCessionePrestazione")?.InnerText) ' a 10% discount
            Assert.Equal("PZ", doc.SelectSingleNode("//DettaglioLinee[Descrizione='Viti inox']/UnitaMisura").InnerText)
            ' The descriptive row carries no unit of measure at all.
            Assert.Null(doc.SelectSingleNode("//DettaglioLinee[Descrizione='Riga descrittiva']/UnitaMisura"))

            ' A second export writes the next progressive instead of overwriting the first file.
            form.btnExport.PerformClick()
            Dim second As String = System.IO.Path.Combine(folder, "IT01234567897_00002.xml")
            Assert.True(File.Exists(second))
            doc.Load(second)
            Assert.Equal("00002", doc.SelectSingleNode("//ProgressivoInvio").InnerText)

            ' The next file exists and another program holds it.
            Dim third As String = System.IO.Path.Combine(folder, "IT01234567897_00003.xml")
            ' Opening with FileShare.None keeps the file locked until End Using, so the export
            ' must report that the file is in use.
            Using held As New FileStream(third, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Messages.Clear()
                form.btnExport.PerformClick()
            End Using
            Assert.Contains(Messages, Function(m) m.Contains("sembra essere in uso"))

            ' Signing takes the certificate that the setting names.
            DorveRen.My.MySettings.Default("CertificatePath") = RepoFile("tests/data/cert_key.p12")
            form.chkDigitalSigning.Checked = True
            form.btnExport.PerformClick()
            Assert.True(File.Exists(third & ".p7m"), String.Join(" | ", Messages))
        End Using
    End Sub

    <Fact>
    Public Sub EsportaRefusesWhileATabHoldsABlockingField()
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim folder As String = ChooseOutputFolder(form)
            FillInvoiceTabs(form)
            ' Clearing the IBAN and leaving the field runs its validation before the export. The
            ' export then refuses with a prompt and writes nothing.
            form.PagamentoControl1.txtIBAN.Text = ""
            Leave(form.PagamentoControl1.txtIBAN)
            Messages.Clear()
            form.btnExport.PerformClick()
            Assert.True(Directory.GetFiles(folder).Length = 0, String.Join(" | ", Messages))
            Assert.Contains(Messages, Function(m) m.Contains("Sistemare impostazioni"))

            form.PagamentoControl1.txtIBAN.Text = "IT60X0542811101000000123456"
            Leave(form.PagamentoControl1.txtIBAN)
            ' With the IBAN restored, this VAT number still blocks the export, since the folder
            ' stays empty.
            form.AnagraficaControl1.txtPartitaIVA.Text = "01234567890"
            Leave(form.AnagraficaControl1.txtPartitaIVA)
            form.btnExport.PerformClick()
            Assert.Empty(Directory.GetFiles(folder))
        End Using
    End Sub

    <Fact>
    Public Sub EachTabReachesTheXmlAndTheFirmSettingsAreKept()
        Dim folder As String
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            folder = ChooseOutputFolder(form)
            FillInvoiceTabs(form)
            ' Each tab gets a distinct value, so the XML can be searched for each one.
            form.CodiceDestinatarioControl1.Dati = "XYZ789"
            Pick(form.PagamentoControl1.cmbSplitPayment, Items(form.PagamentoControl1.cmbSplitPayment).First(Function(i) i.Contains("Differita")))
            Dim r As RitenutaControl = form.RitenutaControl1
            Pick(r.cmbTipoRitenuta, "RT02")
            Pick(r.cmbCausalePagamento, "A")
            r.txtRitenutaAliquota.Text = "20.00"
            r.txtImportoRitenuta.Text = "10.00"
            ' Leave runs each control's leave handling after the typing, as the other tabs do
            ' below.
            Leave(r.txtImportoRitenuta)
            form.BolloControl1.txtNumBollo.Text = "B-1"
            form.BolloControl1.txtImportoBollo.Text = "2.00"
            Leave(form.BolloControl1.txtImportoBollo)
            form.cigOrdineAcquistoControl.txtIdDocumento.Text = "ORD-7"
            form.cigOrdineAcquistoControl.txtCUP.Text = "CUP70"
            form.cigOrdineAcquistoControl.txtCIG.Text = "CIG70"
            Leave(form.cigOrdineAcquistoControl.txtCIG)
            form.cigContrattoControl.txtIdDocumento.Text = "CTR-3"
            form.cigContrattoControl.txtCIG.Text = "CIG30"
            Leave(form.cigContrattoControl.txtCIG)
            form.btnExport.PerformClick()

            ' Single fails unless exactly one file was written.
            Dim text As String = File.ReadAllText(Directory.GetFiles(folder).Single())
            For Each expected In {"<TipoRitenuta>RT02</TipoRitenuta>", "<CausalePagamento>A</CausalePagamento>", "<ImportoRitenuta>10.00</ImportoRitenuta>",
                                  "<NumeroBollo>B-1</NumeroBollo>", "<ImportoBollo>2.00</ImportoBollo>",
                                  "<IdDocumento>ORD-7</IdDocumento>", "<CodiceCUP>CUP70</CodiceCUP>", "<CodiceCIG>CIG70</CodiceCIG>",
                                  "<IdDocumento>CTR-3</IdDocumento>", "<CodiceCIG>CIG30</CodiceCIG>",
                                  "<CodiceDestinatario>XYZ789</CodiceDestinatario>", "<ImportoPagamento>161.00</ImportoPagamento>"}
                Assert.Contains(expected, text)
            Next
            Dim doc As New XmlDocument()
            doc.LoadXml(text)
            Assert.Equal("01234567897", doc.SelectSingleNode("//DatiTrasmissione/IdTrasmittente/IdCodice").InnerText)
            ' Reading the preferences back from storage shows that the export saved the firm's
            ' purchase-order data.
            Dim saved As New Prefs()
            saved.Load()
            Assert.Equal("ORD-7", saved.Firm("ALFA").OrdineAcquisto.IdDocumento)

            ' Switching to another firm clears the company name, and switching back reloads the
            ' saved one.
            Pick(form.cmbFirms, "BETA")
            Assert.Equal("", form.AnagraficaControl1.txtRagSoc.Text)
            Pick(form.cmbFirms, "ALFA")
            Assert.Equal("ALFA Impianti Srl", form.AnagraficaControl1.txtRagSoc.Text)
            form.Close()
        End Using

        ' A second form is created after the first one is closed, and it reloads the firm, the
        ' values on its tabs and the output folder.
        Using restarted As New ChooseInvoiceForm()
            restarted.Show()
            ' DoEvents lets the shown form process its pending messages before its fields are
            ' read.
            Application.DoEvents()
            Assert.Equal("ALFA", CStr(restarted.cmbFirms.SelectedItem))
            Assert.Equal("ALFA Impianti Srl", restarted.AnagraficaControl1.txtRagSoc.Text)
            Assert.Equal("RT02", CStr(restarted.RitenutaControl1.cmbTipoRitenuta.SelectedItem))
            Assert.Equal("B-1", restarted.BolloControl1.txtNumBollo.Text)
            Assert.Contains(folder, restarted.lblFullPath.Text)
        End Using
    End Sub

End Class
