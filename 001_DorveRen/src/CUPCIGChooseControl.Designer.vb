<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CUPCIGChooseControl
    Inherits CheckedControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCIG = New System.Windows.Forms.Label()
        Me.txtCIG = New DorveRen.RegularTextBox()
        Me.lblCUP = New System.Windows.Forms.Label()
        Me.txtCUP = New DorveRen.RegularTextBox()
        Me.lblIdDocumento = New System.Windows.Forms.Label()
        Me.txtIdDocumento = New DorveRen.RegularTextBox()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.lblCodCommConv = New System.Windows.Forms.Label()
        Me.txtCodCommConv = New DorveRen.RegularTextBox()
        Me.SuspendLayout()
        '
        'lblCIG
        '
        Me.lblCIG.Location = New System.Drawing.Point(7, 84)
        Me.lblCIG.Name = "lblCIG"
        Me.lblCIG.Size = New System.Drawing.Size(235, 20)
        Me.lblCIG.TabIndex = 8
        Me.lblCIG.Text = "Codice CIG"
        '
        'txtCIG
        '
        Me.txtCIG.Location = New System.Drawing.Point(248, 81)
        Me.txtCIG.MaxLength = 15
        Me.txtCIG.Name = "txtCIG"
        Me.txtCIG.Size = New System.Drawing.Size(161, 20)
        Me.txtCIG.TabIndex = 9
        '
        'lblCUP
        '
        Me.lblCUP.Location = New System.Drawing.Point(7, 58)
        Me.lblCUP.Name = "lblCUP"
        Me.lblCUP.Size = New System.Drawing.Size(235, 20)
        Me.lblCUP.TabIndex = 6
        Me.lblCUP.Text = "Codice CUP"
        '
        'txtCUP
        '
        Me.txtCUP.Location = New System.Drawing.Point(248, 55)
        Me.txtCUP.MaxLength = 15
        Me.txtCUP.Name = "txtCUP"
        Me.txtCUP.Size = New System.Drawing.Size(161, 20)
        Me.txtCUP.TabIndex = 7
        '
        'lblIdDocumento
        '
        Me.lblIdDocumento.Location = New System.Drawing.Point(3, 3)
        Me.lblIdDocumento.Name = "lblIdDocumento"
        Me.lblIdDocumento.Size = New System.Drawing.Size(47, 20)
        Me.lblIdDocumento.TabIndex = 0
        Me.lblIdDocumento.Text = "Id doc."
        '
        'txtIdDocumento
        '
        Me.txtIdDocumento.Location = New System.Drawing.Point(56, 3)
        Me.txtIdDocumento.MaxLength = 20
        Me.txtIdDocumento.Name = "txtIdDocumento"
        Me.txtIdDocumento.Size = New System.Drawing.Size(143, 20)
        Me.txtIdDocumento.TabIndex = 1
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(205, 3)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(34, 20)
        Me.lblDate.TabIndex = 2
        Me.lblDate.Text = "del"
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Location = New System.Drawing.Point(245, 3)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(164, 20)
        Me.DateTimePicker1.TabIndex = 3
        '
        'lblCodCommConv
        '
        Me.lblCodCommConv.Location = New System.Drawing.Point(7, 32)
        Me.lblCodCommConv.Name = "lblCodCommConv"
        Me.lblCodCommConv.Size = New System.Drawing.Size(166, 20)
        Me.lblCodCommConv.TabIndex = 4
        Me.lblCodCommConv.Text = "Codice commessa convenzione"
        '
        'txtCodCommConv
        '
        Me.txtCodCommConv.Location = New System.Drawing.Point(179, 29)
        Me.txtCodCommConv.MaxLength = 100
        Me.txtCodCommConv.Name = "txtCodCommConv"
        Me.txtCodCommConv.Size = New System.Drawing.Size(230, 20)
        Me.txtCodCommConv.TabIndex = 5
        '
        'CUPCIGChooseControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblCodCommConv)
        Me.Controls.Add(Me.txtCodCommConv)
        Me.Controls.Add(Me.DateTimePicker1)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.lblIdDocumento)
        Me.Controls.Add(Me.txtIdDocumento)
        Me.Controls.Add(Me.lblCIG)
        Me.Controls.Add(Me.txtCIG)
        Me.Controls.Add(Me.lblCUP)
        Me.Controls.Add(Me.txtCUP)
        Me.Name = "CUPCIGChooseControl"
        Me.Size = New System.Drawing.Size(453, 137)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCIG As System.Windows.Forms.Label
    Friend WithEvents txtCIG As RegularTextBox
    Friend WithEvents lblCUP As System.Windows.Forms.Label
    Friend WithEvents txtCUP As RegularTextBox
    Friend WithEvents lblIdDocumento As System.Windows.Forms.Label
    Friend WithEvents txtIdDocumento As RegularTextBox
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblCodCommConv As System.Windows.Forms.Label
    Friend WithEvents txtCodCommConv As RegularTextBox

End Class
