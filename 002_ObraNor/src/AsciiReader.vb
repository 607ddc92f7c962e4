Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text

''' <summary>Reads data in formatted ASCII file, extracting creating lines and extracting _
''' vector of string, one for each item.</summary>
''' <remarks></remarks>
Public Class AsciiReader
    Implements IDisposable

    Private objReader As StreamReader
    Private m_FileName As String = ""
    Private m_separator As String = ","
    Private m_lineCount As Integer
    ''' <summary>
    ''' m_pos is the index in m_line of the next item; m_pos = m_lineLen means the line is used up
    ''' and the next read loads a new line, which is why both start at 0.
    ''' </summary>
    Private m_pos As Integer = 0
    Private m_lineLen As Integer = 0
    Private m_line As String = ""
    ''' <summary>
    ''' True while m_pos is left on a trailing separator that already ended an item, so that
    ''' separator only stands before the line's last, empty item.
    ''' </summary>
    Private m_separatorPassed As Boolean
    Private m_forcePoint As Boolean = True

    ''' <summary>Constructor</summary>
    ''' <remarks>Same as statement: objAscii = new AsciiReader : objascii.Open(Filename, encoding)</remarks>
    Public Sub New()
    End Sub
    Public Sub New(ByVal fileName As String, _
        Optional ByVal encoding As Encoding = Nothing)
        Open(fileName, encoding)
    End Sub

    ''''''''''''''''
    ' Open Close
    ''''''''''''''''

    ''' <summary>Open an ascii text file in read-only mode.</summary>
    ''' <param name="fileName">File name</param>
    ''' <param name="encoding">Encoding. If nothing the default is assumed</param>
    ''' <remarks>See V.B. documentation for encoding default values</remarks>
    Public Sub Open(ByVal fileName As String, _
        Optional ByVal encoding As Encoding = Nothing)
        ' Closing first releases any previous file and resets the line state; Separator and
        ' ForcePoint keep their values.
        Close()
        If encoding Is Nothing Then
            ' In .NET Framework this is the system ANSI code page; a byte order mark in the file
            ' still selects its own encoding.
            encoding = System.Text.Encoding.Default
        End If
        objReader = New StreamReader(fileName, encoding)
        m_FileName = fileName
    End Sub


    ''''''''''''''''
    ' Read entire lines
    ''''''''''''''''

    Public Shared Sub ReadAllLines(ByVal fileName As String, ByRef result() As String)
        Dim objReader As AsciiReader = Nothing
        Dim lines As ArrayList
        Dim lineText As String
        lineText = Nothing

        Try
            objReader = New AsciiReader(fileName)
            lines = New ArrayList()
            Do While Not objReader.EOF
                objReader.ReadLine(lineText)
                lines.Add(lineText)
            Loop
        Finally
            If Not (objReader Is Nothing) Then
                objReader.Dispose()
            End If
        End Try
        If lines.Count > 0 Then
            ReDim result(lines.Count - 1)
            lines.CopyTo(result, 0)
        Else
            ' An empty file yields a zero-length array rather than Nothing.
            ReDim result(-1)
        End If
    End Sub

    ''''''''''''''''
    ' Close
    ''''''''''''''''

    ''' <summary>Close the current file</summary>
    ''' <remarks>Current text line buffer is always cleared. Current file name is cleared _
    ''' and FileName property returns zero length string</remarks>
    Public Sub [Close]()
        If objReader IsNot Nothing Then
            objReader.Close()
            objReader = Nothing
            m_FileName = ""
            m_lineCount = 0
            m_line = ""
            m_lineLen = 0
            m_pos = 0
        End If
    End Sub

    ''''''''''''''''
    ' Properties
    ''''''''''''''''

    ''' <summary>True if a file is opened</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsOpened() As Boolean
        Get
            Return objReader IsNot Nothing
        End Get
    End Property

    ''' <summary>File name open It returns a zero-length string if the file has been closed.</summary>
    Public ReadOnly Property FileName() As String
        Get
            Return m_FileName
        End Get
    End Property

    ''' <summary>
    ''' Length of the base stream, in bytes
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Length() As Long
        Get
            ' Requires an open file.
            Return objReader.BaseStream.Length
        End Get
    End Property

    ''' <summary>End of file when returns true.</summary>
    ''' <remarks>Return true only if end of line is reached and the file has ended.</remarks>
    Public ReadOnly Property EOF() As Boolean
        Get
            ' Requires an open file. Stays False while items of the last line remain unread, even
            ' after the stream is exhausted.
            Return (objReader.Peek = -1) And m_pos = m_lineLen
        End Get
    End Property

    ''' <summary>Current line number. Reset to 0 by Close() and Open().</summary>
    Public ReadOnly Property Line() As Long
        Get
            Return m_lineCount
        End Get
    End Property

    ''' <summary>To get or set the single char separator that is to split the line in items.</summary>
    ''' <value>Separator cahracter, taken as first character from string.</value>
    Public Property Separator() As String
        Get
            Return m_separator
        End Get
        Set(ByVal value As String)
            ' Only the first character is kept; an empty string or Nothing throws.
            m_separator = value.Substring(0, 1)
        End Set
    End Property

    ''' <summary>Set or return the point mode. <code>
    ''' If File.ForcePoint = True Then
    '''    Double values read by the framework function cdbl are raised to _
    '''    invariant cultute by replacing comma with point, assuming _
    '''    the original decimal separator was "," and the file should have been _
    '''    a point-separated one. The framework function Val() is therefore called.
    ''' Else
    '''    Valuers are read by using normal cdbl conversion</code></summary>
    ''' <remarks></remarks>
    Public Property ForcePoint() As Boolean
        Get
            Return m_forcePoint
        End Get
        Set(ByVal value As Boolean)
            m_forcePoint = value
        End Set
    End Property

    ''''''''
    'Private parser
    '''''''''

    Private Function ReadData() As String
        Dim item As String
        Dim l As Integer
        Dim t As Integer

        ' Loads the next line only when the current one is used up; call only while EOF is False,
        ' since at end of stream ReadLine returns Nothing.
        If m_pos = m_lineLen Then
            m_line = objReader.ReadLine
            m_lineCount += 1
            m_lineLen = m_line.Length
            m_pos = 0
            m_separatorPassed = False
        End If
        t = m_line.IndexOf(m_separator, m_pos)
        Select Case t
            ' No separator left: the rest of the line is the item and the line is used up; an
            ' empty line thus yields one empty item.
            Case -1
                item = m_line.Substring(m_pos)
                m_pos = m_lineLen
            ' The separator is the last character: m_pos is left on it so the next read returns
            ' the empty item after it, e.g. "a,b," reads "a", "b" and "", and "a,," reads "a",
            ' "" and "".
            Case m_lineLen - 1
                If t = m_pos AndAlso m_separatorPassed Then
                    item = ""
                    m_pos = t + 1
                Else
                    l = t - m_pos
                    item = m_line.Substring(m_pos, l)
                    m_pos = t
                    m_separatorPassed = True
                End If
            Case Else
                l = t - m_pos
                item = m_line.Substring(m_pos, l)
                m_pos = t + 1
        End Select
        Return item
    End Function

    ''''''
    'Public parser interface
    '''''''

    ''' <summary>Readline readd the current fine as a string and skips to the following.</summary>
    ''' <remarks></remarks>
    Public Sub ReadLine(ByRef data As String)
        Select Case m_pos
            Case m_lineLen
                m_line = objReader.ReadLine
                m_lineCount += 1
                m_lineLen = Len(m_line)
                data = m_line
            Case m_lineLen - 1
                ' Only a separator that already ended an item leaves nothing; otherwise the last
                ' character is the rest of the line.
                If m_separatorPassed Then
                    data = ""
                Else
                    data = m_line.Substring(m_pos)
                End If
            Case Else
                data = m_line.Substring(m_pos)
        End Select
        ' The rest of the current line is always discarded, so the next read starts on a new line.
        m_pos = m_lineLen
    End Sub
    Public Sub Read(ByRef data As String)
        data = ReadData()
    End Sub
    Public Sub Read(ByRef data As Boolean)
        Dim d As Double
        ' Val reads the leading number with a point separator; empty or non-numeric text gives 0
        ' and therefore False, any nonzero number True.
        d = Val(ReadData())
        data = Not (d = 0.0)
    End Sub
    Public Sub Read(ByRef data As Short)
        ' These conversions follow the current culture and throw on empty or non-numeric text and
        ' on out-of-range values; fractional text is rounded to the nearest even integer.
        data = CShort(ReadData())
    End Sub
    Public Sub Read(ByRef data As Integer)
        data = CInt(ReadData())
    End Sub
    Public Sub Read(ByRef data As Long)
        data = CLng(ReadData())
    End Sub
    Public Sub Read(ByRef data As Single)
        Dim d As Double
        ' Val always uses a point and never throws: non-numeric text gives 0 and a comma ends the
        ' number, so "1,5" reads 1. Without ForcePoint the culture's separator applies and bad
        ' text throws.
        If m_forcePoint Then
            d = Val(ReadData())
            data = CSng(d)
        Else
            data = CSng(ReadData)
        End If
    End Sub
    Public Sub Read(ByRef data As Double)
        If m_forcePoint Then
            data = Val(ReadData())
        Else
            data = CDbl(ReadData)
        End If
    End Sub

    ''''''''''''''''''''''''''''''
    ' Dispose with finalization
    ''''''''''''''''''''''''''''''

    ''' <summary>Dispose</summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
        System.GC.SuppressFinalize(Me)
    End Sub
End Class
