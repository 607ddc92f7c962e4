' A modal dialog that shows an HTML stream in a WebBrowser and keeps its screen bounds in Prefs.
' The private constructor restores the bounds, OnClosed stores them, and HandleDialog is the only
' way to open the dialog.
Imports System.IO
Imports System.Windows.Forms


Public Class HTMLPreviewWindow

    Private _prefs As Prefs

    ''' <summary>
    ''' If the browser rejects the stream, the error is swallowed and the dialog still opens. The
    ''' result is True only for DialogResult.OK and otherwise stays at its default of False.
    ''' </summary>
    Public Shared Function HandleDialog(ByVal owner As IWin32Window, ByVal prefs As Prefs, ByVal stream As Stream) As Boolean
        Dim w As New HTMLPreviewWindow(prefs)

        Try
            w.WebBrowser1.DocumentStream = stream
        Catch ex As Exception

        End Try

        If w.ShowDialog(owner) = Windows.Forms.DialogResult.OK Then
            HandleDialog = True
        End If
        w.Close()
        w.Dispose()
    End Function

    Private Sub New(ByVal prefs As Prefs)
        ' This call is required by the designer.
        InitializeComponent()
        ShowIcon = False
        MinimizeBox = False
        _prefs = prefs
        If Not _prefs Is Nothing Then
            _prefs.LoadDesktopBounds(Me)
        End If
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        If Not _prefs Is Nothing Then
            _prefs.SaveDesktopBounds(Me)
        End If
        MyBase.OnClosed(e)
    End Sub
End Class
