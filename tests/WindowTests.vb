Public Class WindowTests

    Private Class AppWindow
        Inherits BaseWindow

        Public QuitItem As ToolStripMenuItem
        Public CopyItem As ToolStripMenuItem

        Public Sub New()
            Initialize()
            AddHandlers()
        End Sub

        Protected Overrides Sub SetupMenus()
            Dim file As ToolStripMenuItem = AddMenu(MainMenu, "File")
            CopyItem = AddMenuItem(file, "Copia", False, CommandCodes.Copy)
            QuitItem = AddMenuItem(file, "Esci", True, CommandCodes.Quit)
        End Sub
    End Class

    <Fact>
    Public Sub QuitIsEnabledAndClosesTheWindowFromTheMenu()
        Using w As New AppWindow()
            w.Show()
            Application.DoEvents()
            Assert.True(w.QuitItem.Enabled)
            Assert.False(w.CopyItem.Enabled)
            w.QuitItem.PerformClick()
            Application.DoEvents()
            Assert.False(w.Visible)
        End Using
    End Sub

    ''' <summary>Types into the next LoginWindow and presses the named button.</summary>
    Private Shared Function AnswerLogin(ByVal user As String, ByVal password As String, ByVal button As String) As Timer
        Dim t As New Timer() With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each w As LoginWindow In Application.OpenForms.OfType(Of LoginWindow)().ToArray()
                                   w.Controls.Find("txtUserName", True)(0).Text = user
                                   w.Controls.Find("txtPwd", True)(0).Text = password
                                   DirectCast(w.Controls.Find(button, True)(0), Button).PerformClick()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub LoginReturnsTheTypedValuesOnOkOnly()
        Dim login As String = "vecchio@esempio.it", password As String = "x"
        Using AnswerLogin(" mario@esempio.it ", "segreta", "btnOK")
            Assert.True(LoginWindow.HandleDialog(Nothing, login, password))
        End Using
        Assert.Equal("mario@esempio.it", login)
        Assert.Equal("segreta", password)
        Using AnswerLogin("altro@esempio.it", "altra", "btnCancel")
            Assert.False(LoginWindow.HandleDialog(Nothing, login, password))
        End Using
        Assert.Equal("mario@esempio.it", login)
    End Sub

    <Fact>
    Public Sub AboutDialogHidesItselfWhenAskedTo()
        Using picture As New System.Drawing.Bitmap(200, 100)
            Dim started As Date = Now
            Assert.True(AboutDialog.HandleDialog(Nothing, picture, "DorveRen 1.0", True))
            Assert.True((Now - started).TotalSeconds < 10)
        End Using
    End Sub

    <Fact>
    Public Sub RalnoTorKeepsChecksByText()
        Using list As New RalnoTor()
            list.Strings = {"uno", "due", "tre"}
            list.CheckedStrings = {"due"}
            list.Strings = {"zero", "due", "tre"}
            Assert.Equal({"zero", "due", "tre"}, list.Items.Cast(Of String)().ToArray())
            Assert.Equal({"due"}, list.CheckedStrings)
            list.Strings = {"uno"}
            Assert.Empty(list.CheckedStrings)
        End Using
    End Sub

    Private Class StoppableProgress
        Inherits ProgressDialog

        Public Stopped As Integer

        Protected Overrides Sub OnAbortClicked()
            Stopped += 1
        End Sub
    End Class

    <Fact>
    Public Sub ProgressDialogShowsTheLogTheBarAndItsStopButton()
        ProgressDialog.ShowModeless(Nothing)
        Dim d As ProgressDialog = Application.OpenForms.OfType(Of ProgressDialog)().Single()
        ProgressDialog.Append("primo passo")
        ProgressDialog.Progress(0.25)
        Assert.Contains("primo passo", d.Controls.Find("txtLog", True)(0).Text)
        Assert.Equal(2500, DirectCast(d.Controls.Find("ProgressBar1", True)(0), ProgressBar).Value)
        ProgressDialog.HideModeless()
        Assert.False(d.Visible)
        d.Close()

        Using s As New StoppableProgress()
            s.Show()
            DirectCast(s.Controls.Find("btnAbort", True)(0), Button).PerformClick()
            Assert.Equal(1, s.Stopped)
        End Using
    End Sub

    <Fact>
    Public Sub WindowBoundsAreSavedRestoredAndCentred()
        Using first As New Form() With {.StartPosition = FormStartPosition.Manual}, second As New Form() With {.StartPosition = FormStartPosition.Manual}
            first.Show()
            first.DesktopBounds = New System.Drawing.Rectangle(40, 50, 300, 200)
            Application.DoEvents()
            Dim prefs As New PrefsBase()
            prefs.SaveDesktopBounds(first)
            second.Show()
            prefs.LoadDesktopBounds(second)
            Application.DoEvents()
            Assert.Equal(first.DesktopBounds, second.DesktopBounds)

            FormUtility.Center(second, New System.Drawing.Rectangle(0, 0, 1000, 800))
            Assert.Equal(New System.Drawing.Point(500 - second.Width \ 2, 400 - second.Height \ 2), second.Location)
        End Using
    End Sub

End Class
