' Modal login dialog that the caller opens through HandleDialog, never directly. It fills the text
' boxes from the ByRef arguments and, only on OK, writes the trimmed entries back.
Partial Public Class LoginWindow

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Shared Shadows Function HandleDialog _
        (ByVal owner As System.Windows.Forms.IWin32Window, ByRef login As String, _
        ByRef pwd As String) As Boolean
        Dim dlg As New LoginWindow
        Dim result As Boolean

        dlg.SetControls(login, pwd)

        ' On Cancel, login and pwd keep the caller's values and the result stays False.
        If dlg.ShowDialog(owner) = DialogResult.OK Then
            dlg.GetControls(login, pwd)
            result = True
        End If
        ' The dialog is disposed on both paths, after its text has been read.
        dlg.Dispose()
        Return result
    End Function

#Region " Private "

    Private Sub SetControls(ByVal login As String, ByVal pwd As String)
        txtUserName.Text = login
        txtPwd.Text = pwd
    End Sub

    Private Sub GetControls(ByRef login As String, ByRef pwd As String)
        login = Trim(txtUserName.Text)
        pwd = Trim(txtPwd.Text)
    End Sub

#End Region

End Class
