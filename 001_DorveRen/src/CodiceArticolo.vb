''' <summary>
''' Holds a code type and its value as two strings.
''' </summary>
Public Class CodiceArticolo
    Public CodiceTipo As String
    Public CodiceValore As String
End Class
