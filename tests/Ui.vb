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
                Messages.Add(String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text)) & " " & f.Text)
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

End Module
