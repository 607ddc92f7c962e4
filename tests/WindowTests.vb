''' <summary>
''' Drives the program's window classes without a window manager. Dialogs that block inside
''' HandleDialog or Dialog calls are answered by WhenOpen: a Windows Forms timer ticks during the
''' dialog's message loop, finds the form by type name, stops itself and runs one action, and the
''' test disposes the timer with Using once the call returns. Clicks and keys reach controls through
''' ClickAt and Deliver, which invoke the protected handlers by reflection. AppWindow is a minimal
''' BaseWindow whose menu and toolbar share the Copy and Quit commands, which RecordingCommander
''' records.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' Stores the data passed with the last command, then lets the base class run it, so tests see
    ''' both the data and the command's effect.
    ''' </summary>
    Private Class RecordingCommander
        Inherits BaseWindowCommander

        Public Data As Object

        Public Sub New(ByVal window As BaseWindow)
            MyBase.New(window)
        End Sub

        Public Overrides Function ExecuteCommand(ByVal code As Integer, ByVal data As Object) As Boolean
            Me.Data = data
            Return MyBase.ExecuteCommand(code, data)
        End Function
    End Class

    Private Class AppWindow
        Inherits BaseWindow

        ''' <summary>
        ''' Set by CreateCommander, so tests can read what the commander recorded.
        ''' </summary>
        Public Commander As RecordingCommander

        Public QuitItem As ToolStripMenuItem
        Public CopyItem As ToolStripMenuItem
        Public QuitButton As ToolStripItem
        Public CopyButton As ToolStripItem

        Public Sub New()
            Initialize()
            AddHandlers()
        End Sub

        Protected Overrides Function CreateCommander() As BaseWindowCommander
            Commander = New RecordingCommander(Me)
            Return Commander
        End Function

        Public Sub Run(ByVal code As Integer, ByVal data As Object)
            ExecuteCommand(code, data)
        End Sub

        ''' <summary>
        ''' Copy and Quit use the same command codes in the menu and on the toolbar, so a test can
        ''' compare their enabled state in both places.
        ''' </summary>
        Protected Overrides Sub SetupMenus()
            Dim file As ToolStripMenuItem = AddMenu(MainMenu, "File")
            CopyItem = AddMenuItem(file, "Copia", False, CommandCodes.Copy)
            QuitItem = AddMenuItem(file, "Esci", True, CommandCodes.Quit)
        End Sub

        Protected Overrides Sub SetupToolbar()
            MyBase.SetupToolbar()
            ' Both buttons use image index 0, so one blank image must be in the list before they
            ' are added.
            mImagesList.Images.Add(New System.Drawing.Bitmap(32, 32))
            CopyButton = AddToolbarButton("Copia", 0, CommandCodes.Copy)
            QuitButton = AddToolbarButton("Esci", 0, CommandCodes.Quit)
        End Sub

        Public ReadOnly Property InfoText As String
            Get
                Return InfoPanel.Text
            End Get
        End Property

        Public ReadOnly Property Bar As ProgressBar
            Get
                ' Single fails the test unless the status bar holds exactly one progress bar.
                Return StatusBar.Controls.OfType(Of ProgressBar)().Single()
            End Get
        End Property
    End Class

    <Fact>
    Public Sub CommandsAreEnabledInMenuAndToolbarAndQuitClosesFromTheMenu()
        Using w As New AppWindow()
            w.Show()
            Application.DoEvents()
            ' Quit starts enabled and Copy disabled, and the menu item agrees with its toolbar
            ' button.
            Assert.True(w.QuitItem.Enabled)
            Assert.False(w.CopyItem.Enabled)
            Assert.True(w.QuitButton.Enabled)
            Assert.False(w.CopyButton.Enabled)
            w.QuitItem.PerformClick()
            Application.DoEvents()
            Assert.False(w.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsGetTheirDataAndStillRunAfterACancelledClose()
        Using w As New AppWindow()
            w.Show()
            w.Run(CommandCodes.Copy, "riga 3")
            Assert.Equal("riga 3", w.Commander.Data)
            Dim keepOpen As Boolean = True
            ' The lambda reads keepOpen at each close, so setting it to False below lets the later
            ' close go through.
            AddHandler w.Closing, Sub(sender, e) e.Cancel = keepOpen
            w.Close()
            Application.DoEvents()
            ' The cancelled close leaves the window shown, and Quit still works afterwards.
            Assert.True(w.Visible)
            keepOpen = False
            w.QuitItem.PerformClick()
            Application.DoEvents()
            Assert.False(w.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ToolbarRunsCommandsAndTheStatusBarShowsTextAndProgress()
        Using w As New AppWindow()
            w.Show()
            w.ShowInfoMessage("Lettura fatture")
            Assert.Equal("Lettura fatture", w.InfoText)
            Assert.False(w.Bar.Visible)
            w.ShowProgressBar = True
            ' The bar shows a percentage: 0.375 is 37.5, displayed as 38, while the property still
            ' returns 0.375.
            w.ProgressAdvance = 0.375
            Assert.True(w.Bar.Visible)
            Assert.Equal(38, w.Bar.Value)
            Assert.Equal(0.375, w.ProgressAdvance)
            w.ShowProgressBar = False
            Assert.False(w.Bar.Visible)
            ' Hiding the bar resets the advance to zero.
            Assert.Equal(0.0, w.ProgressAdvance)
            ' The click goes to the toolbar at a point inside the Quit button's bounds, because
            ' real input cannot be routed here.
            ClickAt(w.QuitButton.Owner, w.QuitButton.Bounds.X + 5, w.QuitButton.Bounds.Y + 5)
            Application.DoEvents()
            Assert.False(w.Visible)
        End Using
    End Sub

    ''' <summary>Types into the next LoginWindow and presses the named button.</summary>
    Private Shared Function AnswerLogin(ByVal user As String, ByVal password As String, ByVal button As String) As Timer
        ' The timer is returned so the caller's Using disposes it after the dialog has closed.
        Return WhenOpen("LoginWindow", Sub(w)
                                           w.Controls.Find("txtUserName", True)(0).Text = user
                                           w.Controls.Find("txtPwd", True)(0).Text = password
                                           DirectCast(w.Controls.Find(button, True)(0), Button).PerformClick()
                                       End Sub)
    End Function

    <Fact>
    Public Sub LoginReturnsTheTypedValuesOnOkOnly()
        Dim login As String = "vecchio@esempio.it", password As String = "x"
        ' The typed user name has spaces around it, and the returned login is expected trimmed.
        Using AnswerLogin(" mario@esempio.it ", "segreta", "btnOK")
            Assert.True(LoginWindow.HandleDialog(Nothing, login, password))
        End Using
        Assert.Equal("mario@esempio.it", login)
        Assert.Equal("segreta", password)
        ' Cancel returns False and leaves login and password as they were.
        Using AnswerLogin("altro@esempio.it", "altra", "btnCancel")
            Assert.False(LoginWindow.HandleDialog(Nothing, login, password))
        End Using
        Assert.Equal("mario@esempio.it", login)
    End Sub

    <Fact>
    Public Sub AboutDialogHidesItselfWhenAskedTo()
        Using picture As New System.Drawing.Bitmap(200, 100)
            Dim started As Date = Now
            ' With the last argument True, the dialog closes itself without any input, within ten
            ' seconds.
            Assert.True(AboutDialog.HandleDialog(Nothing, picture, "DorveRen 1.0", True))
            Assert.True((Now - started).TotalSeconds < 10)
        End Using
    End Sub

    ''' <summary>Runs action once on the next open form whose type has the given name.</summary>
    Private Shared Function WhenOpen(ByVal typeName As String, ByVal action As Action(Of Form)) As Timer
        Dim t As New Timer() With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o.GetType().Name = typeName)
                               If f Is Nothing Then Return
                               ' Stopped before the action runs, so a later tick cannot act again
                               ' on a form that is still closing.
                               t.Stop()
                               action(f)
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Delivers a left click at the point, in the control's coordinates.</summary>
    Private Shared Sub ClickAt(ByVal target As Control, ByVal x As Integer, ByVal y As Integer)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        ' Move, down, up, then click, in the order a real click produces them, each with the same
        ' arguments.
        For Each handler As String In {"OnMouseMove", "OnMouseDown", "OnMouseUp", "OnClick"}
            Deliver(target, handler, e)
        Next
    End Sub

    <Fact>
    Public Sub AboutDialogShowsPictureAndTextAndClosesOnClickOrKey()
        Using picture As New System.Drawing.Bitmap(200, 100)
            Dim shown As String = Nothing
            Using WhenOpen("AboutDialog", Sub(f)
                                              Dim box As PictureBox = DirectCast(f.Controls.Find("PictureBox1", True)(0), PictureBox)
                                              ' Records the label text and whether the picture box
                                              ' shows the very Image passed in, then closes the
                                              ' dialog by clicking the picture.
                                              shown = f.Controls.Find("lblInfo", True)(0).Text & If(box.Image Is picture, " with picture", "")
                                              ClickAt(box, 5, 5)
                                          End Sub)
                Assert.True(AboutDialog.HandleDialog(Nothing, picture, "DorveRen 1.0", False))
            End Using
            Assert.Equal("DorveRen 1.0 with picture", shown)
            For Each key As Keys In {Keys.Enter, Keys.Escape}
                ' Enter and Escape each close the dialog through its key-up handler.
                Using WhenOpen("AboutDialog", Sub(f) Deliver(f, "OnKeyUp", New KeyEventArgs(key)))
                    Assert.True(AboutDialog.HandleDialog(Nothing, picture, "DorveRen 1.0", False))
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ColorDialogReturnsThePickedColourOnOkOnly()
        Dim colour As System.Drawing.Color = System.Drawing.Color.Red
        Using WhenOpen("DialogForm", Sub(f) Descendants(Of Button)(f).First(Function(b) b.Text = "Cancel").PerformClick())
            ' Cancel must return False and leave colour red.
            Assert.False(Dialog.Color(colour))
        End Using
        Assert.Equal(System.Drawing.Color.Red.ToArgb(), colour.ToArgb())
        Dim picked As System.Drawing.Color
        Using WhenOpen("DialogForm", Sub(f)
                                         ' Clicks the twenty-first colour cell and reads the
                                         ' colour from the RGB text boxes; the indexes depend on
                                         ' the dialog's control order.
                                         Dim cell As Control = Descendants(Of Control)(f).Where(Function(c) c.GetType().Name = "SmallColorControl").ElementAt(20)
                                         ClickAt(cell, 3, 3)
                                         Dim rgb As List(Of TextBox) = Descendants(Of TextBox)(f)
                                         picked = System.Drawing.Color.FromArgb(CInt(rgb(3).Text), CInt(rgb(4).Text), CInt(rgb(5).Text))
                                         Descendants(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
                                     End Sub)
            Assert.True(Dialog.Color(colour))
        End Using
        ' The picked colour must differ from red, so the next check proves the colour changed.
        Assert.NotEqual(System.Drawing.Color.Red.ToArgb(), picked.ToArgb())
        Assert.Equal(picked.ToArgb(), colour.ToArgb())
    End Sub

    <Fact>
    Public Sub FileDialogsLeaveTheNameAloneOnCancel()
        Dim name As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fattura.xml")
        Dim names As String() = {name}
        Using WhenOpen("DialogForm", Sub(f) Descendants(Of Button)(f).First(Function(b) b.Text = "Cancel").PerformClick())
            ' Cancel in either file dialog returns False and leaves the name and the array
            ' unchanged.
            Assert.False(Dialog.SaveFile("Salva", name, "XML|*.xml", 1, name))
        End Using
        Using WhenOpen("DialogForm", Sub(f) Descendants(Of Button)(f).First(Function(b) b.Text = "Cancel").PerformClick())
            Assert.False(Dialog.OpenFile("Apri", name, "XML|*.xml", 1, names))
        End Using
        Assert.Equal(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fattura.xml"), name)
        Assert.Equal({name}, names)
    End Sub

    <Fact>
    Public Sub RalnoTorKeepsChecksByText()
        Using list As New RalnoTor()
            list.Strings = {"uno", "due", "tre"}
            ' Checks are kept by text: "due" stays checked when the list is replaced, and is
            ' dropped once it is gone.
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

        ''' <summary>
        ''' Counts calls to OnAbortClicked, so the test sees the stop button reach it once.
        ''' </summary>
        Public Stopped As Integer

        Protected Overrides Sub OnAbortClicked()
            Stopped += 1
        End Sub
    End Class

    <Fact>
    Public Sub ProgressDialogShowsTheLogTheBarAndItsStopButton()
        Dim prefs As New PrefsBase()
        ProgressDialog.ShowModeless(prefs)
        Dim d As ProgressDialog = Application.OpenForms.OfType(Of ProgressDialog)().Single()
        ProgressDialog.Append("primo passo")
        ' A fraction of 0.25 shows as 2500 on the bar.
        ProgressDialog.Progress(0.25)
        Assert.Contains("primo passo", d.Controls.Find("txtLog", True)(0).Text)
        Assert.Equal(2500, DirectCast(d.Controls.Find("ProgressBar1", True)(0), ProgressBar).Value)
        ' Hiding keeps the form open; it is moved and closed only afterwards.
        ProgressDialog.HideModeless()
        Assert.False(d.Visible)
        d.Location = New System.Drawing.Point(60, 70)
        d.Close()
        ' A new dialog is created, and with the same prefs it opens where the closed one was
        ' moved.
        ProgressDialog.ShowModeless(prefs)
        Dim again As ProgressDialog = Application.OpenForms.OfType(Of ProgressDialog)().Single()
        Assert.NotSame(d, again)
        Assert.Equal(New System.Drawing.Point(60, 70), again.Location)
        again.Close()

        Using s As New StoppableProgress()
            s.Show()
            DirectCast(s.Controls.Find("btnAbort", True)(0), Button).PerformClick()
            Assert.Equal(1, s.Stopped)
        End Using
    End Sub

    <Fact>
    Public Sub FormsWithoutUsableSavedBoundsAreCentred()
        Using form As New Form() With {.StartPosition = FormStartPosition.Manual}
            form.Show()
            Dim area As System.Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
            ' For both strings the test expects centring in the primary working area: on a 1024 by
            ' 768 area, a 300 by 200 form goes to (362, 284).
            For Each saved As String In {"", "1|1|0|40|50|300|200"}
                form.DesktopBounds = New System.Drawing.Rectangle(0, 0, 300, 200)
                FormUtility.SetDesktopBounds(form, saved)
                Assert.Equal(New System.Drawing.Point(CInt(0.5 * (area.Width - 300)), CInt(0.5 * (area.Height - 200))), form.Location)
            Next
            ' Centres on the middle of the rectangle: a 300 by 200 form in 1000 by 800 goes to
            ' (350, 300).
            FormUtility.Center(form, New System.Drawing.Rectangle(0, 0, 1000, 800))
            Assert.Equal(New System.Drawing.Point(500 - form.Width \ 2, 400 - form.Height \ 2), form.Location)
        End Using
    End Sub

End Class
