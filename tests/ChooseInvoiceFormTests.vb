''' <summary>
''' Drives ChooseInvoiceForm through its chain of combo boxes against a fixed data set: firm, year,
''' index, activity code, customer, document type and invoice number. Each test picks from the top
''' down and checks that every choice narrows the lists beneath it and refreshes the text preview
''' with the rows of the chosen invoice. After an upper combo changes, several steps pick "Tutti" in
''' cmbCustomer again before reading cmbInvoiceNo. The last test covers the radio button that hides
''' rows starting with "@" and the rewrapping of the preview when the form shrinks.
''' </summary>
Public Class ChooseInvoiceFormTests

    <Fact>
    Public Sub OpensOnTheFirmsYearsCustomersAndInvoicesOfTheData()
        Using form As ChooseInvoiceForm = OpenMainForm()
            Assert.Equal({"ALFA", "BETA"}, Items(form.cmbFirms))
            Assert.Equal({"2025", "2026"}, Items(form.cmbYear))
            Pick(form.cmbYear, "2026")
            Assert.Equal({"001", "002"}, Items(form.cmbIndexes))
            Pick(form.cmbIndexes, "001")
            Assert.Equal({"1", "2"}, Items(form.cmbCodAtt))
            ' "Tutti" is listed after the customers and is selected at start, so the invoice list
            ' holds every invoice of the chosen activity.
            Assert.Equal({"(C001) Rossi Forniture Srl", "(C002) Comune di Pietralba", "Tutti"}, Items(form.cmbCustomer))
            Assert.Equal("Tutti", form.cmbCustomer.Text)
            Assert.Equal({"F", "N"}, Items(form.cmbTipoDoc))
            Assert.Equal({"1/A", "2/A"}, Items(form.cmbInvoiceNo))
            Assert.Contains("N.Doc.1/A", form.txtPreview.Text)
            Assert.Contains("Viti inox", form.txtPreview.Text)
            Assert.Contains("161.00", form.txtPreview.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheYearComboShowsTheYearTheInvoicesComeFrom()
        Using form As ChooseInvoiceForm = OpenMainForm()
            Pick(form.cmbCustomer, "Tutti")
            ' The year picked in cmbYear must appear after a slash on the preview's first line.
            Assert.Contains("/" & CStr(form.cmbYear.SelectedItem), form.txtPreview.Lines(0))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingYearIndexActivityCustomerTypeAndInvoiceUpdatesTheLists()
        Using form As ChooseInvoiceForm = OpenMainForm()
            Pick(form.cmbYear, "2025")
            Pick(form.cmbCustomer, "Tutti")
            Assert.Equal({"7/A", "8/A"}, Items(form.cmbInvoiceNo))
            Assert.Contains("(C003) Bianchi Luca", Items(form.cmbCustomer))

            Pick(form.cmbYear, "2026")
            Pick(form.cmbIndexes, "002")
            Assert.Equal({"3"}, Items(form.cmbCodAtt))
            Pick(form.cmbCustomer, "Tutti")
            ' Index 002 has only activity 3 and invoice 4, whose preview shows the second site.
            Assert.Equal({"4"}, Items(form.cmbInvoiceNo))
            Assert.Contains("Seconda sede", form.txtPreview.Text)

            Pick(form.cmbIndexes, "001")
            Pick(form.cmbCodAtt, "2")
            Pick(form.cmbCustomer, "Tutti")
            Assert.Equal({"1"}, Items(form.cmbInvoiceNo))
            Assert.Contains("Progettazione", form.txtPreview.Text)

            Pick(form.cmbCodAtt, "1")
            Pick(form.cmbCustomer, "(C002) Comune di Pietralba")
            Assert.Equal({"2/A"}, Items(form.cmbInvoiceNo))
            Pick(form.cmbCustomer, "Tutti")
            Pick(form.cmbTipoDoc, "N")
            ' Document type N narrows the list to the credit note 1/NC.
            Assert.Equal({"1/NC"}, Items(form.cmbInvoiceNo))
            Assert.Contains("Reso viti", form.txtPreview.Text)

            Pick(form.cmbTipoDoc, "F")
            Pick(form.cmbInvoiceNo, "2/A")
            Assert.Contains("Manutenzione impianti", form.txtPreview.Text)

            Pick(form.cmbFirms, "BETA")
            ' Firm BETA has invoices only in 2026, so the year list shrinks to that one year.
            Assert.Equal({"2026"}, Items(form.cmbYear))
            Pick(form.cmbCustomer, "Tutti")
            Assert.Contains("Pulizia uffici", form.txtPreview.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheAtFilterHidesSpecialRowsAndResizingRewrapsThePreview()
        Using form As ChooseInvoiceForm = OpenMainForm()
            Pick(form.cmbYear, "2026")
            Pick(form.cmbIndexes, "001")
            Assert.Contains("@NOTA", form.txtPreview.Text)
            ' DoEvents lets the radio button's change handler run; afterwards the @NOTA row is
            ' gone while ordinary rows such as Viti inox stay.
            form.radioAt.Checked = True
            Application.DoEvents()
            Assert.DoesNotContain("@NOTA", form.txtPreview.Text)
            Assert.Contains("Viti inox", form.txtPreview.Text)

            ' The widest preview line is measured before the form loses 300 pixels; a shorter
            ' widest line afterwards shows that the text was wrapped again to the new width.
            Dim before As Integer = form.txtPreview.Lines.Max(Function(l) l.Length)
            form.Width -= 300
            Application.DoEvents()
            Assert.True(form.txtPreview.Lines.Max(Function(l) l.Length) < before)
        End Using
    End Sub

End Class
