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

End Class
