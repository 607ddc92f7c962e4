''' <summary>
''' Lets a text box take only the listed characters (for Currency, the digits and the listed
''' signs); control keys such as backspace always pass.
''' </summary>
Public Class TextBoxFilter

    Public Enum FilterCodes
        None
        Currency
    End Enum

    Private _allowed As String

    Public Sub SetTextBoxFilter(ByVal box As TextBox, ByVal code As FilterCodes, ByVal chars As String)
        _allowed = If(code = FilterCodes.Currency, "0123456789", "") & chars
        AddHandler box.KeyPress, AddressOf OnKeyPress
    End Sub

    Private Sub OnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso _allowed.IndexOf(e.KeyChar) < 0 Then e.Handled = True
    End Sub

End Class
