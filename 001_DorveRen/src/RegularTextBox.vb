Public Class RegularTextBox
    Inherits TextBox

    Dim _filter As New TextBoxFilter

    ''' <summary>
    ''' La casella di testo permette in input:
    ''' 1) i caratteri alfabetici
    ''' 2) i caratteri numerici
    ''' 3) i caratteri punto, virgola, punto e virgola, trattino, barra, apostrofo, spazio
    ''' </summary>
    Sub New()

        ' Only unaccented letters are listed, so accented letters are not among the allowed
        ' characters.
        _filter.SetTextBoxFilter(Me, TextBoxFilter.FilterCodes.None, " /-,.;'abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ" &
                                                                   "0123456789")
    End Sub
End Class
