''' <summary>
''' Classe di utilita per la validazione dell'International Bank Account Number
''' </summary>
Public NotInheritable Class CheckIban
    ''' <summary>
    ''' Modulo numerico
    ''' </summary>
    Private Const MOD_NUM As Integer = 97
    ''' <summary>
    ''' Codici paese ammessi
    ''' </summary>
    Private Const STATI As String = "IT,SM"
    ''' <summary>
    ''' Lunghezza standard dell'IBAN 
    ''' (lunghezza massima e` pero` 34)
    ''' </summary>
    Private Const L_IBAN As Integer = 27
    ''' <summary>
    ''' Codice IBAN da validare
    ''' </summary>
    Private Shared mIBAN As String = String.Empty

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' IBAN da controllare
    ''' </summary>
    ''' <value>Nessuno</value>
    ''' <returns>IBAN corrente</returns>
    Public Shared Property IBAN() As String
        Get
            Return mIBAN
        End Get
        Set(ByVal Value As String)
            mIBAN = Value
        End Set
    End Property

    ''' <summary>
    ''' Verifica se il codice IBAN fornito e` valido
    ''' </summary>
    ''' <param name="pIBAN">Codice IBAN da verificare</param>
    ''' <returns>Vero se l'IBAN e' valido, falso altrimenti</returns>
    Public Overloads Shared Function ValidateIBAN(ByVal pIBAN As String) As Boolean
        ' pIBAN must not be Nothing, because Trim is called on it. Spaces at the ends are
        ' dropped and letters upper-cased before any check.
        Dim localIban As String = pIBAN.Trim.ToUpper()
        Dim resto As Integer
        Dim newIBAN As String

        ' Controlla che l'IBAN non sia nullo
        If localIban = String.Empty Then
            Return False
        End If

        ' Controlla la lunghezza dell'IBAN
        If localIban.Length <> L_IBAN Then
            Return False
        End If

        ' Controlla la validita` del codice paese
        If Not CheckPaese(localIban.Substring(0, 2)) Then
            Return False
        End If

        Try
            ' Calcola il codice numerico dell'IBAN
            newIBAN = CalcolaCodiceNumerico(localIban)
            ' Finche` supera i 6 caratteri
            ' sostituisce le prime 6 cifre con il resto
            While newIBAN.Length > 6
                resto = Integer.Parse(newIBAN.Substring(0, 6)) Mod MOD_NUM
                newIBAN = resto.ToString & newIBAN.Substring(6)
            End While
            ' Calcola se il resto della divisione e` uguale a 1
            resto = Integer.Parse(newIBAN) Mod MOD_NUM
            ' A valid IBAN leaves remainder 1 when taken modulo 97.
            Return resto = 1
        Catch ex As Exception
            ' Invalid characters or parse errors make the IBAN invalid instead of raising an
            ' exception.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica se il codice IBAN fornito e` valido
    ''' </summary>
    ''' <returns>Vero se l'IBAN e' valido, falso altrimenti</returns>
    Public Overloads Shared Function ValidateIBAN() As Boolean
        ' Validates the shared IBAN property, so every caller sees the same value.
        ValidateIBAN = ValidateIBAN(IBAN)
    End Function

    ''' <summary>
    ''' Verifica se il codice paese fornito e` contenuto nello string separato
    ''' da virgole
    ''' </summary>
    ''' <param name="codicePaese">Stringa contenente il codice paese da verificare</param>
    ''' <returns>Vero se il codice e` valido, falso altrimenti</returns>
    Private Shared Function CheckPaese(ByVal codicePaese As String) As Boolean
        CheckPaese = (STATI.IndexOf(codicePaese) <> -1)
    End Function

    ''' <summary>
    ''' Calcola la codifica numerica del codice IBAN fornito
    ''' </summary>
    ''' <param name="codiceIBAN">Stringa contenente il codice IBAN</param>
    ''' <returns>Stringa contenente la codifica numerica</returns>
    Private Shared Function CalcolaCodiceNumerico(ByVal codiceIBAN As String) As String
        ' Moves country code and check digits to the end, then writes each character as its
        ' index: digits stay as they are and A..Z become 10..35. For example, "IT" becomes
        ' "1829".
        Dim dblRes As New System.Text.StringBuilder
        Dim refChar As Char
        Dim refValue As Integer
        Dim i As Integer

        ' Sostituisci le prime 4 cifre al termine
        Dim numeratedIBAN As String = codiceIBAN.Substring(4) & codiceIBAN.Substring(0, 4)
        For i = 0 To numeratedIBAN.Length - 1
            refChar = numeratedIBAN.Chars(i)
            refValue = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ".IndexOf(refChar)
            If refValue = -1 Then
                ' Caught in ValidateIBAN, where it yields False.
                Throw New Exception("Caratteri non validi nella stringa")
            End If
            dblRes.Append(refValue)
        Next
        Return dblRes.ToString
    End Function
End Class
