''' <summary>
''' Opens the main form on the first invoice through the Ui helpers and checks two things. First, a
''' Windows Forms timer polling every 300 ms closes any HTMLPreviewWindow that the preview button
''' opens, and records that one appeared. Second, the test chooses an empty output folder, fills the
''' invoice tabs and exports. It then runs the single exported XML through the stylesheet embedded
''' in ChooseInvoiceForm and asserts that the HTML holds the parties, the invoice number, the lines,
''' an amount and the payment code.
''' </summary>
Public Class PreviewTests

    <Fact>
    Public Sub AnteprimaOpensTheWindowAndTheStylesheetRendersTheInvoice()
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim shown As Boolean
            Dim t As New Timer() With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   For Each w As HTMLPreviewWindow In Application.OpenForms.OfType(Of HTMLPreviewWindow)().ToArray()
                                       shown = True
                                       w.Close()
                                   Next
                               End Sub
            t.Start()
            form.btnPreview.PerformClick()
            t.Stop()
            Assert.True(shown)

            ' The browser control has no engine here: the HTML is what the embedded stylesheet makes
            ' of the exported invoice.
            Dim folder As String = ChooseOutputFolder(form)
            FillInvoiceTabs(form)
            form.btnExport.PerformClick()
            Dim html As New MemoryStream()
            Using xml As Stream = File.OpenRead(Directory.GetFiles(folder).Single()),
                  xsl As Stream = ChooseInvoiceForm.GetResourceStream(GetType(ChooseInvoiceForm), "fatturapa_v12.xsl")
                Assert.True(XSLTTransform.Make(xml, xsl, html))
            End Using
            Dim text As String = System.Text.Encoding.UTF8.GetString(html.ToArray())
            For Each expected In {"ALFA Impianti Srl", "Rossi Forniture Srl", "1/A", "Viti inox", "Consulenza esente", "11.00", "MP05"}
                Assert.Contains(expected, text)
            Next
        End Using
    End Sub

End Class
