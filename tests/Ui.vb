<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows in the tests: the stand-in data, a private prefs folder, and
''' message boxes answered with OK from the test.
''' </summary>
Public Module Ui

    ''' <summary>The texts of the message boxes closed by CloseDialogs.</summary>
    Public ReadOnly Messages As New List(Of String)

    Private WithEvents _closer As New Timer() With {.Interval = 200}

    Public Function RepoFile(ByVal relative As String) As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(System.IO.Path.Combine(dir, "stubs"))
            dir = System.IO.Path.GetDirectoryName(dir.TrimEnd("/"c, "\"c))
        Loop
        Return System.IO.Path.Combine(dir, relative)
    End Function

    Public Function NewTempFolder() As String
        Dim dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "dorveren-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Points the program at the stand-in data and its prefs.xml at an empty folder.
    ''' </summary>
    Public Sub UseStandInData()
        Dim config As String = NewTempFolder()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        Environment.SetEnvironmentVariable("HOME", config)
        DorveRen.My.MySettings.Default("DrivesFolder") = RepoFile("stubs/drives")
    End Sub

    ''' <summary>Answers with OK every message box that opens while the test runs.</summary>
    Public Sub CloseDialogs(ByVal enabled As Boolean)
        _closer.Enabled = enabled
    End Sub

    Private Sub CloseTick(ByVal sender As Object, ByVal e As EventArgs) Handles _closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f.GetType().Name = "MessageBoxForm" Then
                Dim text As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(f.Text & ": " & CStr(text?.GetValue(f)))
                f.DialogResult = DialogResult.OK
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>Opens ChooseInvoiceForm as the program does, on the stand-in data.</summary>
    Public Function OpenMainForm() As ChooseInvoiceForm
        UseStandInData()
        CloseDialogs(True)
        Dim form As New ChooseInvoiceForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function Items(ByVal combo As ComboBox) As String()
        Return combo.Items.Cast(Of Object)().Select(Function(i) combo.GetItemText(i)).ToArray()
    End Function

    ''' <summary>Picks the item shown as text, as a user does.</summary>
    Public Sub Pick(ByVal combo As ComboBox, ByVal text As String)
        Dim index As Integer = Array.IndexOf(Items(combo), text)
        Assert.True(index >= 0, text & " is not among " & String.Join(", ", Items(combo)))
        combo.SelectedIndex = index
        Application.DoEvents()
    End Sub

    Private _fileDialogAnswer As String

    ''' <summary>The next file dialog gets fileName typed in and is confirmed.</summary>
    Public Sub AnswerFileDialog(ByVal fileName As String)
        _fileDialogAnswer = fileName
    End Sub

    Private Sub AnswerTick(ByVal sender As Object, ByVal e As EventArgs) Handles _closer.Tick
        If _fileDialogAnswer Is Nothing Then Return
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f.GetType().Name = "DialogForm" Then
                Dim controls As Control() = f.Controls.Cast(Of Control)().ToArray()
                Dim name As ComboBox = controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown AndAlso c.GetType() Is GetType(ComboBox))
                name.Text = _fileDialogAnswer
                _fileDialogAnswer = Nothing
                controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the form on invoice 1/A of ALFA 2026 and fills the issuer as a user types it, so the
    ''' firm gets its settings.
    ''' </summary>
    Public Function OpenOnFirstInvoice() As ChooseInvoiceForm
        Dim form As ChooseInvoiceForm = OpenMainForm()
        Pick(form.cmbFirms, "ALFA")
        Pick(form.cmbYear, "2026")
        Pick(form.cmbIndexes, "001")
        Pick(form.cmbCustomer, "(C001) Rossi Forniture Srl")
        Dim a As AnagraficaControl = form.AnagraficaControl1
        a.txtRagSoc.Text = "ALFA Impianti Srl"
        a.txtAddress.Text = "Via Verdi"
        a.txtNumCiv.Text = "3"
        a.txtTown.Text = "Milano"
        a.txtCAP.Text = "20100"
        a.txtProv.Text = "MI"
        a.txtPartitaIVA.Text = "01234567897"
        a.txtFiscalCode.Text = "01234567897"
        Leave(a.txtPartitaIVA)
        form.TrasmissionControl1.chkTrasmitterIsEmitter.Checked = True
        Leave(form.TrasmissionControl1.chkTrasmitterIsEmitter)
        Pick(form.cmbTipoDoc, "N")
        Pick(form.cmbTipoDoc, "F")
        Return form
    End Function

    ''' <summary>
    ''' Calls the control's protected handler with the event the window system would deliver (Xvfb
    ''' has no window manager to route real input).
    ''' </summary>
    Public Sub Deliver(ByVal target As Control, ByVal handler As String, ByVal e As EventArgs)
        target.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {e})
    End Sub

    ''' <summary>Moves the focus into the control and out again, as a user does.</summary>
    Public Sub Leave(ByVal c As Control)
        Dim page As Control = c
        Do Until page Is Nothing OrElse TypeOf page Is TabPage
            page = page.Parent
        Loop
        If page IsNot Nothing Then DirectCast(page.Parent, TabControl).SelectedTab = DirectCast(page, TabPage)
        c.FindForm().Activate()
        c.Focus()
        Application.DoEvents()
        DirectCast(c.FindForm(), ChooseInvoiceForm).txtPreview.Focus()
        Application.DoEvents()
    End Sub

    Public Function Descendants(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then found.Add(DirectCast(c, T))
            found.AddRange(Descendants(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>Fills what invoice 1/A asks for: recipient code, exemption nature and bank transfer.</summary>
    Public Sub FillInvoiceTabs(ByVal form As ChooseInvoiceForm)
        Pick(form.CodiceDestinatarioControl1.cmbCodDest, Items(form.CodiceDestinatarioControl1.cmbCodDest).First(Function(i) i.Contains("ABC123")))
        Leave(form.CodiceDestinatarioControl1.cmbCodDest)
        Dim nature As ComboBox = Descendants(Of ComboBox)(form.MapVATControl1).Single(Function(c) c.Items.Count >= 2)
        Pick(nature, Items(nature).First(Function(i) i.Contains("N2")))
        Dim reference As TextBox = Descendants(Of TextBox)(form.MapVATControl1).Last()
        reference.Text = "Art. 8 DPR 633/72"
        Leave(reference)
        Dim pay As PagamentoControl = form.PagamentoControl1
        pay.txtIBAN.Text = "IT60X0542811101000000123456"
        pay.txtIstitutoFinanziario.Text = "Banca di Prova"
        Pick(pay.cmbSplitPayment, Items(pay.cmbSplitPayment).First(Function(i) i.Contains("Immediata")))
        Leave(pay.txtIBAN)
    End Sub

    ''' <summary>Chooses a new empty output folder with Percorso, as a user does.</summary>
    Public Function ChooseOutputFolder(ByVal form As ChooseInvoiceForm) As String
        Dim folder As String = NewTempFolder()
        AnswerFileDialog(System.IO.Path.Combine(folder, "file.xml"))
        form.btnChoosePath.PerformClick()
        Return folder
    End Function

End Module
