Imports System.Xml

Public Class ExportTests

    Private Shared Function ChooseOutputFolder(ByVal form As ChooseInvoiceForm) As String
        Dim folder As String = NewTempFolder()
        AnswerFileDialog(System.IO.Path.Combine(folder, "file.xml"))
        form.btnChoosePath.PerformClick()
        Return folder
    End Function

    <Fact>
    Public Sub EsportaWritesTheInvoiceXmlAndAdvancesTheProgressive()
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim folder As String = ChooseOutputFolder(form)
            Assert.Contains(folder, form.lblFullPath.Text)
            FillInvoiceTabs(form)
            Messages.Clear()
            form.btnExport.PerformClick()
            Dim files As String() = Directory.GetFiles(folder)
            Assert.True(files.Length = 1, String.Join(" | ", Messages))
            Assert.Equal("IT01234567897_00001.xml", System.IO.Path.GetFileName(files(0)))
            Dim doc As New XmlDocument()
            doc.Load(files(0))
            Dim text As String = doc.OuterXml
            For Each expected In {"Viti inox", "Consulenza esente", "Rossi Forniture Srl", "<Numero>1/A</Numero>", "ALFA Impianti Srl",
                                  "<CodiceDestinatario>ABC123</CodiceDestinatario>", "<Natura>N2</Natura>", "Art. 8 DPR 633/72",
                                  "IT60X0542811101000000123456", "Banca di Prova", "<AliquotaIVA>22.00</AliquotaIVA>", "161.00"}
                Assert.Contains(expected, text)
            Next

            form.btnExport.PerformClick()
            Assert.True(File.Exists(System.IO.Path.Combine(folder, "IT01234567897_00002.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub EsportaRefusesWhileATabHoldsABlockingField()
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim folder As String = ChooseOutputFolder(form)
            FillInvoiceTabs(form)
            form.PagamentoControl1.txtIBAN.Text = ""
            Leave(form.PagamentoControl1.txtIBAN)
            Messages.Clear()
            form.btnExport.PerformClick()
            Assert.True(Directory.GetFiles(folder).Length = 0, String.Join(" | ", Messages))
            Assert.Contains(Messages, Function(m) m.Contains("Sistemare impostazioni"))

            form.PagamentoControl1.txtIBAN.Text = "IT60X0542811101000000123456"
            Leave(form.PagamentoControl1.txtIBAN)
            form.AnagraficaControl1.txtPartitaIVA.Text = "01234567890"
            Leave(form.AnagraficaControl1.txtPartitaIVA)
            form.btnExport.PerformClick()
            Assert.Empty(Directory.GetFiles(folder))
        End Using
    End Sub

End Class
