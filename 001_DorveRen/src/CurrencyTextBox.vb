''' <summary>
''' Text box for currency amounts: a TextBoxFilter limits what can be typed, and on leaving, the
''' text is parsed and rewritten through FEBuilder.
''' </summary>
Public Class CurrencyTextBox
    Inherits System.Windows.Forms.TextBox

    Private _filter As New TextBoxFilter

    Public Sub New()
        MyBase.New()

        _filter.SetTextBoxFilter(Me, TextBoxFilter.FilterCodes.Currency, "-,.")
    End Sub

    Protected Overrides Sub OnLeave(e As System.EventArgs)
        ' Normalizing before the base OnLeave lets Leave handlers see the reformatted text.
        Me.Text = VerifyNumeric(Me.Text)
        MyBase.OnLeave(e)
    End Sub


    ''' <summary>
    ''' Round trip that replaces the typed text with the formatted form of the parsed amount.
    ''' </summary>
    Private Function VerifyNumeric(text As String) As String
        Dim v As Double

        'Controllo
        v = FEBuilder.StringToCurrency(text, True)

        'Edit
        Return FEBuilder.CurrencyToString(v, True)

    End Function

End Class
