Imports System.IO
Imports System.Text

''' <summary>
''' Classe per scrivere un file ascii in formato CSV
''' </summary>
''' <remarks></remarks>
Public Class AsciiWriter
    Implements IDisposable

    Private _writer As StreamWriter
    Private _fileName As String = ""
    Private _separator As String = ","
    Private _lineCount As Integer = 0
    Private _forcePoint As Boolean = True
    ''' <summary>
    ''' Read once per instance; a culture change after construction is not reflected when Write
    ''' swaps the separator.
    ''' </summary>
    Private _decimalSeparator As String = Str.SystemDecimalSeparator()

    ''' <summary>ForcePoint è 
    ''' uguale a True se viene
    ''' forzato il punto decimale nei numeri Single e Double</summary>
    ''' <remarks></remarks>
    Public Property ForcePoint() As Boolean
        Get
            Return _forcePoint
        End Get
        Set(ByVal value As Boolean)
            _forcePoint = value
        End Set
    End Property

    ''' <summary>Restituisce la lunghezza del file</summary>
    Public ReadOnly Property Length() As Long
        Get
            ' Counts only bytes that reached the stream; text still buffered in the writer is not
            ' included until Flush.
            Return _writer.BaseStream.Length
        End Get
    End Property

    ''' <summary>Restituisce il numero di righe scritte con Write</summary>
    Public ReadOnly Property Line() As Long
        Get
            ' Only Write increments this; WriteLine does not, and Close or Open reset it to 0.
            Line = _lineCount
        End Get
    End Property


    ''' <summary>
    ''' Restituisce il nome del file assegnato
    ''' alla variabile Writer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String
        Get
            FileName = _fileName
        End Get
    End Property

    ''' <summary>
    ''' Restituisce True se il file è aperto
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsOpened() As Boolean
        Get
            Return Not _writer Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Separatore di colonne, viene usata solo la
    ''' prima lettera passata
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Separator() As String
        Get
            Separator = _separator
        End Get
        Set(ByVal value As String)
            ' An empty value leaves no separator, so the values run together.
            If value.Length > 0 Then
                ' Only the first character is kept, e.g. "; " becomes ";".
                _separator = value.Substring(0, 1)
            Else
                _separator = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Costruttore vuoto
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Costruttore con nome del file di output
    ''' è possibile omettere se intanto che si lavora sul file, se no
    ''' il file viene aperto per la append.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal fileName As String, _
                   Optional ByVal append As Boolean = False, _
                   Optional ByVal encoding As System.Text.Encoding = Nothing)

        Open(fileName, append, encoding)

    End Sub

    ''' <summary>
    ''' Crea in output il file fileName con le linee di testo lines passate
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="lines"></param>
    ''' <remarks></remarks>
    Public Shared Sub WriteAllLines(ByVal fileName As String, _
                                    ByVal lines() As String)
        ' Opened without append, so an existing file is overwritten.
        Dim f As New AsciiWriter(fileName)
        For i As Integer = 0 To lines.Length - 1
            f.WriteLine(lines(i))
        Next
        f.Dispose()

    End Sub

    ''' <summary>Apre il file, se un file è già aperto
    ''' viene chiuso prima di aprire il nuovo passato.
    ''' Openes file</summary>
    Public Sub Open(ByVal fileName As String, _
                    Optional ByVal append As Boolean = False, _
                    Optional ByVal encoding As System.Text.Encoding = Nothing)
        ' Closing first releases any previous file and resets the line count and name.
        Close()
        ' On .NET Framework, Encoding.Default is the system ANSI code page.
        If encoding Is Nothing Then encoding = System.Text.Encoding.Default
        _writer = New StreamWriter(fileName, append, encoding)
        ' Set only after the writer is created, so a failed open leaves FileName empty.
        _fileName = fileName

    End Sub

    ''' <summary>
    ''' Chiude il file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' With no open file this does nothing, so repeated calls have no effect.
        If Not _writer Is Nothing Then
            _writer.Close()
            _writer = Nothing
            _fileName = ""
            _lineCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Rilascia il buffer scrivendo su file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Flush()
        If Not _writer Is Nothing Then
            _writer.Flush()
        End If
    End Sub


    ''' <summary>
    ''' Writes the text as given, without separators or line counting.
    ''' </summary>
    Public Sub WriteLine(ByVal data As String)
        _writer.WriteLine(data)
    End Sub


    ''' <summary>
    ''' Scrive i dati passati in UNA riga con il separatore
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub Write(ByVal ParamArray data() As Object)
        Dim max, min, i As Integer
        ' With no arguments the loop is skipped, an empty line is written and still counted.
        min = LBound(data)
        max = UBound(data)
        Dim s As String = ""
        For i = min To max
            If i <> min Then s += _separator
            ' The exact type code decides; Decimal, Char, DateTime and unsigned types end up in
            ' Case Else.
            Select Case Type.GetTypeCode(data(i).GetType)
                Case TypeCode.String
                    ' Strings are written without quoting or escaping.
                    s += CStr(data(i))

                Case TypeCode.Boolean
                    If CBool(data(i)) Then
                        s += "1"
                    Else
                        s += "0"
                    End If

                Case TypeCode.Byte
                    s += CStr(CByte(data(i)))

                Case TypeCode.Int16
                    s += CStr(CShort(data(i)))

                Case TypeCode.Int32
                    s += CStr(CInt(data(i)))

                Case TypeCode.Int64
                    s += CStr(CLng(data(i)))

                Case TypeCode.Single
                    ' ToString follows the current culture, so 3.5 may come out as "3,5" before
                    ' the replacement.
                    If _forcePoint Then
                        s += ForceDecimalSeparator(CSng(data(i)).ToString)
                    Else
                        ' Without the replacement, a comma culture with the "," separator makes
                        ' 3,5 read as two columns.
                        s += CStr(CSng(data(i)))
                    End If

                Case TypeCode.Double
                    If _forcePoint Then 'NOTE https://msdn.microsoft.com/it-it/library/59h4c85f.aspx

                        s += ForceDecimalSeparator(CDbl(data(i)).ToString)
                    Else
                        s += CStr(CDbl(data(i)))
                    End If

                Case Else
                    ' Nothing of this line is written and the count is unchanged.
                    Throw New NotSupportedException("Tipo di dato " + data(i).GetType.Name + " sconosciuto")

            End Select
        Next
        _writer.WriteLine(s)
        _lineCount += 1

    End Sub

    Private Function ForceDecimalSeparator(ByVal inText As String) As String
        If _decimalSeparator = "." Then Return inText
        ' For example "1,25E-05" becomes "1.25E-05".
        Return Replace(inText, _decimalSeparator, ".")
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Close()
        GC.SuppressFinalize(Me)
    End Sub ' IDisposable.Dispose

End Class
