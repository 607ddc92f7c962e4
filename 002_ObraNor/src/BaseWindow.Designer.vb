Partial Class BaseWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            If _progressBar IsNot Nothing Then
                If StatusBar1.Controls.Contains(_progressBar) Then
                    StatusBar1.Controls.Remove(_progressBar)
                End If
                _progressBar.Dispose()
                _progressBar = Nothing

            End If

            If (Not (components) Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents connectionPanel As System.Windows.Forms.StatusBarPanel
    Friend WithEvents infoPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents progressPanel As System.Windows.Forms.StatusBarPanel
    Friend WithEvents mainToolstrip As System.Windows.Forms.ToolStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.StatusBar1 = New System.Windows.Forms.StatusBar()
        Me.connectionPanel = New System.Windows.Forms.StatusBarPanel()
        Me.infoPanel1 = New System.Windows.Forms.StatusBarPanel()
        Me.progressPanel = New System.Windows.Forms.StatusBarPanel()
        Me.mainToolstrip = New System.Windows.Forms.ToolStrip()
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        CType(Me.connectionPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.infoPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.progressPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 272)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.connectionPanel, Me.infoPanel1, Me.progressPanel})
        Me.StatusBar1.ShowPanels = True
        Me.StatusBar1.Size = New System.Drawing.Size(544, 22)
        Me.StatusBar1.TabIndex = 3
        Me.StatusBar1.Text = "StatusBar1"
        '
        'connectionPanel
        '
        Me.connectionPanel.Name = "connectionPanel"
        Me.connectionPanel.Width = 32
        '
        'infoPanel1
        '
        Me.infoPanel1.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.infoPanel1.Name = "infoPanel1"
        Me.infoPanel1.Text = ""
        Me.infoPanel1.Width = 395
        '
        'progressPanel
        '
        Me.progressPanel.Name = "progressPanel"
        '
        'mainToolstrip
        '
        Me.mainToolstrip.AutoSize = False
        Me.mainToolstrip.Location = New System.Drawing.Point(0, 24)
        Me.mainToolstrip.Name = "mainToolstrip"
        Me.mainToolstrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.mainToolstrip.Size = New System.Drawing.Size(544, 40)
        Me.mainToolstrip.TabIndex = 4
        Me.mainToolstrip.Text = "ToolStrip1"
        '
        'MainMenu1
        '
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.MainMenu1.Size = New System.Drawing.Size(544, 24)
        Me.MainMenu1.TabIndex = 5
        Me.MainMenu1.Text = "MainMenu1"
        '
        'BaseWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(544, 294)
        Me.Controls.Add(Me.mainToolstrip)
        Me.Controls.Add(Me.MainMenu1)
        Me.Controls.Add(Me.StatusBar1)
        Me.MainMenuStrip = Me.MainMenu1
        Me.MinimumSize = New System.Drawing.Size(300, 200)
        Me.Name = "BaseWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MainWindow"
        CType(Me.connectionPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.infoPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.progressPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
