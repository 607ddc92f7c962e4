Imports System.Xml

Public Class AttachmentTests

    ''' <summary>
    ''' Writes a file of size bytes, all 65, and returns its full path; only the size and extension
    ''' matter to the control, so 100 and 10 bytes are accepted while 600000 bytes is refused.
    ''' </summary>
    Private Shared Function NewFile(ByVal folder As String, ByVal name As String, ByVal size As Integer) As String
        Dim file As String = System.IO.Path.Combine(folder, name)
        System.IO.File.WriteAllBytes(file, Enumerable.Repeat(CByte(65), size).ToArray())
        Return file
    End Function

    Private Shared Sub Add(ByVal control As AttachmentControl, ByVal file As String)
        AnswerFileDialog(file)
        control.btnAdd.PerformClick()
        ' DoEvents lets the queued window messages from the click run before the caller asserts on
        ' the list.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub AllegatiAddsRefusesDeletesAndEmbedsTheFiles()
        Using form As ChooseInvoiceForm = OpenOnFirstInvoice()
            Dim out As String = ChooseOutputFolder(form)
            FillInvoiceTabs(form)
            Dim files As String = NewTempFolder()
            Dim a As AttachmentControl = form.AttachmentControl1
            ' The control's parent must be the TabPage itself, or DirectCast throws; selecting it
            ' puts the control on screen before it is used.
            form.TabControl1.SelectedTab = DirectCast(a.Parent, TabPage)

            Add(a, NewFile(files, "offerta.pdf", 100))
            Add(a, NewFile(files, "note.txt", 10))
            Assert.Equal(2, a.listFiles.Items.Count)
            Assert.True(a.ImageList1.Images.ContainsKey("PDF"))
            Assert.Equal("PDF", a.listFiles.Items(0).ImageKey.ToUpperInvariant())

            Messages.Clear()
            ' A second offerta.pdf, an .exe and a 600000-byte pdf each leave the list at two and
            ' add one message, in that order: duplicate name, file type, size.
            Add(a, System.IO.Path.Combine(files, "offerta.pdf"))
            Add(a, NewFile(files, "programma.exe", 10))
            Add(a, NewFile(files, "grande.pdf", 600000))
            Assert.Equal(2, a.listFiles.Items.Count)
            Assert.Equal(3, Messages.Count)
            Assert.Contains("già presente", Messages(0))
            Assert.Contains("tipo consentito", Messages(1))
            Assert.Contains("dimensioni consentite", Messages(2))

            Add(a, NewFile(files, "lettera.rtf", 10))
            Add(a, NewFile(files, "tabella.xls", 10))
            Assert.Equal(4, a.listFiles.Items.Count)
            ' With four files listed btnAdd is disabled, so four is the limit here.
            Assert.False(a.btnAdd.Enabled)

            ' Index 1 is note.txt, so offerta.pdf, lettera.rtf and tabella.xls remain, and the
            ' export must name them in that order.
            a.listFiles.Items(1).Selected = True
            a.btnDelete.PerformClick()
            Assert.Equal(3, a.listFiles.Items.Count)

            form.btnExport.PerformClick()
            Dim doc As New XmlDocument()
            ' Single also asserts that the export wrote exactly one file into the output folder.
            doc.Load(Directory.GetFiles(out).Single())
            Dim names = doc.SelectNodes("//Allegati/NomeAttachment").Cast(Of XmlNode)().Select(Function(n) n.InnerText).ToArray()
            Assert.Equal({"offerta.pdf", "lettera.rtf", "tabella.xls"}, names)
            ' The first Attachment node must hold the Base64 of offerta.pdf's bytes, so files are
            ' embedded in list order.
            Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(System.IO.Path.Combine(files, "offerta.pdf"))),
                         doc.SelectSingleNode("//Allegati/Attachment").InnerText)

            a.btnClear.PerformClick()
            Assert.Equal(0, a.listFiles.Items.Count)
            Assert.True(a.btnAdd.Enabled)

            ' Five files dropped together: the four that fit are added, the fifth is refused.
            Dim dropped As String() = {"a", "b", "c", "d", "e"}.Select(Function(n) NewFile(files, n & ".pdf", 10)).ToArray()
            ' One DragEventArgs carrying five paths serves both calls, first OnDragEnter and then
            ' OnDragDrop, as in a real drag.
            Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, dropped), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
            Messages.Clear()
            Deliver(a.listFiles, "OnDragEnter", drop)
            Deliver(a.listFiles, "OnDragDrop", drop)
            Assert.Equal(4, a.listFiles.Items.Count)
            ' Single fails unless the four accepted files and the refused fifth produced exactly
            ' one message.
            Assert.Contains("Non si possono aggiungere altri file", Messages.Single())
        End Using
    End Sub

End Class
