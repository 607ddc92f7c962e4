<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RiepilogoControl
    Inherits DorveRen.CheckedControl

    'Control esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblRounding = New System.Windows.Forms.Label
        Me.txtRounding = New DorveRen.CurrencyTextBox
        Me.lblTotalAmount = New System.Windows.Forms.Label
        Me.txtTotalAmount = New DorveRen.CurrencyTextBox
        Me.lblAmountToPay = New System.Windows.Forms.Label
        Me.txtAmountToPay = New DorveRen.CurrencyTextBox
        Me.SuspendLayout()
        '
        'lblRounding
        '
        Me.lblRounding.Location = New System.Drawing.Point(3, 29)
        Me.lblRounding.Name = "lblRounding"
        Me.lblRounding.Size = New System.Drawing.Size(148, 20)
        Me.lblRounding.TabIndex = 2
        Me.lblRounding.Text = "Arrotondamento"
        '
        'txtRounding
        '
        Me.txtRounding.Location = New System.Drawing.Point(157, 29)
        Me.txtRounding.MaxLength = 6
        Me.txtRounding.Name = "txtRounding"
        Me.txtRounding.Size = New System.Drawing.Size(66, 20)
        Me.txtRounding.TabIndex = 3
        '
        'lblTotalAmount
        '
        Me.lblTotalAmount.Location = New System.Drawing.Point(3, 3)
        Me.lblTotalAmount.Name = "lblTotalAmount"
        Me.lblTotalAmount.Size = New System.Drawing.Size(148, 20)
        Me.lblTotalAmount.TabIndex = 0
        Me.lblTotalAmount.Text = "Importo totale (da fattura)"
        '
        'txtTotalAmount
        '
        Me.txtTotalAmount.Location = New System.Drawing.Point(157, 3)
        Me.txtTotalAmount.MaxLength = 6
        Me.txtTotalAmount.Name = "txtTotalAmount"
        Me.txtTotalAmount.ReadOnly = True
        Me.txtTotalAmount.Size = New System.Drawing.Size(66, 20)
        Me.txtTotalAmount.TabIndex = 1
        '
        'lblAmountToPay
        '
        Me.lblAmountToPay.Location = New System.Drawing.Point(3, 55)
        Me.lblAmountToPay.Name = "lblAmountToPay"
        Me.lblAmountToPay.Size = New System.Drawing.Size(148, 20)
        Me.lblAmountToPay.TabIndex = 4
        Me.lblAmountToPay.Text = "Importo da pagare"
        '
        'txtAmountToPay
        '
        Me.txtAmountToPay.Location = New System.Drawing.Point(157, 55)
        Me.txtAmountToPay.MaxLength = 6
        Me.txtAmountToPay.Name = "txtAmountToPay"
        Me.txtAmountToPay.ReadOnly = True
        Me.txtAmountToPay.Size = New System.Drawing.Size(66, 20)
        Me.txtAmountToPay.TabIndex = 5
        '
        'RiepilogoControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblAmountToPay)
        Me.Controls.Add(Me.txtAmountToPay)
        Me.Controls.Add(Me.lblTotalAmount)
        Me.Controls.Add(Me.txtTotalAmount)
        Me.Controls.Add(Me.lblRounding)
        Me.Controls.Add(Me.txtRounding)
        Me.Name = "RiepilogoControl"
        Me.Size = New System.Drawing.Size(277, 116)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRounding As System.Windows.Forms.Label
    Friend WithEvents txtRounding As CurrencyTextBox
    Friend WithEvents lblTotalAmount As System.Windows.Forms.Label
    Friend WithEvents txtTotalAmount As CurrencyTextBox
    Friend WithEvents lblAmountToPay As System.Windows.Forms.Label
    Friend WithEvents txtAmountToPay As CurrencyTextBox

End Class
