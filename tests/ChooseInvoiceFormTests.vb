Public Class ChooseInvoiceFormTests

    <Fact>
    Public Sub OpensOnTheFirmsOfTheStandInData()
        Using form As ChooseInvoiceForm = OpenMainForm()
            Assert.Equal({"ALFA", "BETA"}, form.cmbFirms.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray())
            Assert.Equal("ALFA", form.cmbFirms.SelectedItem.ToString())
        End Using
    End Sub

End Class
