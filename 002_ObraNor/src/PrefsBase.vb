Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Base class for preferences. It keeps one bounds entry per form type and reads or writes settings
''' as XML, either through XmlNode trees or through XmlTextWriter/XmlTextReader streams.
''' </summary>
Public Class PrefsBase

    Private Const WINDOWPOSITIONS_KEY As String = "windowpositions"

#Region "Delegates & Events"

    Public Event Changed(ByVal sender As Object, ByVal param As Object)

#End Region

#Region "Constructor"

    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' The copy gets its own table from Initialize, so adding or replacing a form's entry later
    ''' changes only one of the two objects.
    ''' </summary>
    Public Sub New(ByVal original As PrefsBase)
        Initialize()

        ' copy prefs
        _debugMode = original._debugMode
        _prefsFileName = original._prefsFileName

        Dim k As Object
        For Each k In original._windowPositions.Keys
            _windowPositions.Item(k) = original._windowPositions.Item(k)
        Next
    End Sub

    Public Sub New(ByVal path As String)
        Initialize()
        _prefsFileName = path
    End Sub

    ''' <summary>
    ''' Runs from every constructor before a derived class's own field initializers, so an override
    ''' cannot rely on them. It must call this base version, or _windowPositions stays Nothing and
    ''' SaveDesktopBounds fails.
    ''' </summary>
    Protected Overridable Sub Initialize()

        ' clear params
        _prefsFileName = ""
        ' A second call clears the existing table in place instead of swapping in a new one.
        If (_windowPositions Is Nothing) Then
            _windowPositions = New Hashtable
        Else
            _windowPositions.Clear()
        End If
        _debugMode = DebugCodes.Standard

    End Sub

#End Region

#Region "Properties"

    Private _debugMode As DebugCodes
    Public Property [DebugMode]() As DebugCodes
        Get
            Return _debugMode
        End Get
        Set(ByVal Value As DebugCodes)
            _debugMode = Value
        End Set
    End Property

    <CLSCompliant(False)> Protected _prefsFileName As String

#End Region

#Region "Methods"

#Region "Raise Events"

    Protected Sub RaiseChangedEvent(ByVal param As Object)
        RaiseEvent Changed(Me, param)
    End Sub

#End Region

#Region "Save & Manage Window Positions"

    <CLSCompliant(False)> Protected _windowPositions As Hashtable
    Public Sub SaveDesktopBounds(ByVal form As Form)
        ' The key is the form's full type name, so all open instances of one form class share a
        ' single entry and the last one saved wins.
        _windowPositions.Item(form.GetType.ToString) = FormUtility.GetDesktopBounds(form)
    End Sub

    Public Sub LoadDesktopBounds(ByVal form As Form)
        ' A form type with no stored entry passes Nothing on.
        FormUtility.SetDesktopBounds(form, _windowPositions.Item(form.GetType.ToString))
    End Sub

#End Region

#Region "Prefs Management Methods"

#Region "Save and Load All Windows Positions"

    'two routines that save the position of all windows for later reloading

    Protected Sub SaveWindowPositions(ByVal node As XmlNode)

        ' declare working variables
        Dim k As String
        Dim nodeWinPos As XmlNode
        Dim winPos As XmlNode

        ' create window position node 
        nodeWinPos = node.OwnerDocument.CreateElement(WINDOWPOSITIONS_KEY)

        ' loop through window bounds
        For Each k In _windowPositions.Keys
            ' Each key becomes an element name, so it must be a legal XML name or CreateElement
            ' throws.
            winPos = node.OwnerDocument.CreateElement(k)
            ' The stored value is converted to text here, and loading gives back strings, so after
            ' a round trip every entry is a string.
            winPos.InnerText = _windowPositions.Item(k)
            nodeWinPos.AppendChild(winPos)
        Next k

        ' append node
        node.AppendChild(nodeWinPos)

    End Sub

    Protected Sub LoadWindowPositions(ByVal node As XmlNode)

        ' make sure window positions exists
        If (_windowPositions Is Nothing) Then
            _windowPositions = New Hashtable
        End If

        ' declare working variables
        Dim i As XmlNode
        Dim nodeWinPos As XmlNode

        ' get window bounds node
        nodeWinPos = node.Item(WINDOWPOSITIONS_KEY)
        ' With no container node the table is left as it is. Otherwise loaded entries are merged
        ' over the existing ones and are not cleared first.
        If (nodeWinPos Is Nothing) Then Exit Sub

        ' loop through window bounds
        For Each i In nodeWinPos.ChildNodes
            Dim k As String = i.Name
            Dim b As String = i.InnerText
            _windowPositions.Item(k) = b
        Next

    End Sub

#End Region

#Region "Save and Load Element Node"

    ' move a string array into an xml node
    Protected Sub SaveArray(ByVal parent As XmlNode, ByVal nodeName As String, ByVal values() As String)

        ' assume values has been properly initialized and has only legitimate entries

        ' declare working variables
        Dim xnArray As XmlNode
        Dim xn As XmlNode
        Dim i As Integer

        ' create parent node
        xnArray = parent.OwnerDocument.CreateElement(nodeName)

        ' loop grabbing elements
        For i = 0 To values.Length - 1

            ' create element node
            xn = parent.OwnerDocument.CreateElement("item")
            xnArray.AppendChild(xn)

            ' store index
            Dim xnItem As XmlNode = parent.OwnerDocument.CreateElement("index")
            ' Indexes are written 1-based. {"a","b"} becomes items (1,"a") and (2,"b").
            xnItem.InnerText = (i + 1).ToString
            xn.AppendChild(xnItem)

            ' store value
            xnItem = parent.OwnerDocument.CreateElement("value")
            xnItem.InnerText = values(i)
            xn.AppendChild(xnItem)

        Next

        ' append array
        parent.AppendChild(xnArray)

    End Sub

    ' move an xml node to a string array
    Protected Sub LoadArray(ByVal node As XmlNode, ByRef values() As String)

        ' declare working variables
        Dim nodeEntries As XmlNode
        Dim nodeEntry As XmlNode
        Dim indexExists As Boolean
        Dim valueExists As Boolean
        Dim index As Integer
        Dim val As String

        ' parse the list entries
        For Each nodeEntries In node.ChildNodes
            ' Only children named "item" are read. An item missing its index or its value is
            ' skipped.
            If (nodeEntries.Name = "item") Then

                ' reinitialize temp parameters
                indexExists = False
                valueExists = False

                ' retrieve the index
                nodeEntry = nodeEntries.SelectSingleNode("index")
                If ((nodeEntry IsNot Nothing)) Then
                    indexExists = True
                    ' An index that is not a number makes CInt throw. Index 0 in the file gives -1
                    ' here, which cannot be stored.
                    index = CInt(nodeEntry.InnerText) - 1
                End If

                ' retrieve the value
                nodeEntry = nodeEntries.SelectSingleNode("value")
                If (nodeEntry IsNot Nothing) Then
                    valueExists = True
                    val = nodeEntry.InnerText
                End If

                ' if we have both the index and value, then save the entry
                If ((indexExists) AndAlso (valueExists)) Then
                    ' The array grows to fit the highest index and keeps its existing entries.
                    ' Indexes 1 and 3 give length 3 with slot 1 left Nothing. With no items, a
                    ' Nothing array stays Nothing.
                    If (values Is Nothing) Then
                        ReDim values(index)
                    ElseIf (index >= values.Length) Then
                        ReDim Preserve values(index)
                    End If
                    values(index) = val
                End If

            End If
        Next nodeEntries

    End Sub

    ' move a bool array into an xml node
    Protected Sub SaveArray(ByVal parent As XmlNode, ByVal nodeName As String, ByVal values() As Boolean)

        ' assume values has been properly initialized and has only legitimate entries

        Dim xs(values.Length - 1) As String
        Dim i As Integer
        For i = 0 To values.Length - 1
            ' CInt(True) is -1, so True is written as "-1" and False as "0". On load, any nonzero
            ' number reads back as True.
            xs(i) = CInt(values(i)).ToString
        Next

        SaveArray(parent, nodeName, xs)

    End Sub

    ' move an xml node to a bool array
    Protected Sub LoadArray(ByVal node As XmlNode, ByRef values() As Boolean)

        ' record length of passed array
        Dim Scount As Integer
        If (values IsNot Nothing) Then Scount = values.Length

        ' get value
        Dim xs() As String = Nothing
        LoadArray(node, xs)

        ' extend array to ensure that it is as long as desired
        If xs IsNot Nothing Then

            ' size array to larger count
            ReDim values(System.Math.Max(xs.Length, Scount) - 1)

            ' add elements
            Dim i As Integer
            For i = 0 To xs.Length - 1
                values(i) = CBool(CInt(xs(i)))
            Next

        End If

    End Sub

    ' move a datetime array into an xml node
    Protected Sub SaveArray(ByVal parent As XmlNode, ByVal nodeName As String, ByVal values() As DateTime)

        ' assume values has been properly initialized and has only legitimate entries

        Dim xs(values.Length - 1) As String
        Dim i As Integer
        For i = 0 To values.Length - 1
            ' Only the date is kept, with no zero padding and no time of day. Month 3, day 7 ends
            ' in "-3-7".
            xs(i) = values(i).Year.ToString & "-" & values(i).Month.ToString & "-" & values(i).Day.ToString
        Next

        SaveArray(parent, nodeName, xs)

    End Sub

    ' Load a typed element
    Protected Sub LoadElementNode(ByVal parent As XmlNode, ByVal name As String, ByRef value As String)
        Dim xn As XmlNode = parent.SelectSingleNode(name)
        ' When the element is missing, the caller's value is left untouched, so it keeps its
        ' default.
        If (Xn IsNot Nothing) Then
            Value = xn.innertext
        End If
    End Sub

    Protected Sub LoadElementNode(ByVal parent As XmlNode, ByVal name As String, ByRef value As Integer)
        Dim xn As XmlNode = parent.SelectSingleNode(name)
        If (xn IsNot Nothing) Then
            ' Text that is not an integer makes CInt throw.
            value = CInt(xn.innertext)
        End If
    End Sub

    Protected Sub LoadElementNode(ByVal parent As XmlNode, ByVal name As String, ByRef value As Boolean)
        Dim xn As XmlNode = parent.SelectSingleNode(name)
        If (xn IsNot Nothing) Then
            value = CBool(CInt(xn.innertext))
        End If
    End Sub

    ' Save a typed element
    Protected Sub SaveElementNode(ByVal parent As XmlNode, ByVal name As String, ByVal value As String)
        Dim xn As XmlNode = parent.OwnerDocument.CreateElement(name)
        xn.Innertext = value
        parent.AppendChild(xn)
    End Sub


#End Region

#Region "Save and Load XmlTextWriter"

    Protected Sub SaveWindowPositions(ByVal writer As XmlTextWriter)

        ' write header indicating window positions start
        writer.WriteStartElement(WINDOWPOSITIONS_KEY)

        ' declare working variables
        Dim k As String
        If (_windowPositions IsNot Nothing) Then
            For Each k In _windowPositions.Keys
                writer.WriteElementString(k, _windowPositions.Item(k))
            Next
        End If

        ' write header indicating window positions end
        writer.WriteEndElement()

    End Sub

    Protected Sub LoadWindowPositions(ByVal reader As XmlTextReader)

        ' clear values
        _windowPositions.Clear()

        Dim k As String
        Dim v As String

        ' The reader must be on the container's start tag. Reading stops at the first end tag
        ' reached here, which closes the container. A container saved with no entries has no end
        ' tag, so nothing is read.
        If reader.IsEmptyElement Then Return
        While reader.Read
            Select Case reader.NodeType

                Case XmlNodeType.Element

                    ' get window positions
                    k = reader.Name
                    ' ReadString consumes the child's text, so the child's own end tag does not
                    ' end the loop.
                    v = reader.ReadString()
                    _windowPositions.Item(k) = v

                Case XmlNodeType.EndElement
                    Exit While

            End Select

        End While

    End Sub

    Protected Sub SaveArray(ByVal writer As XmlTextWriter, ByVal nodeName As String, ByVal values() As String)

        ' assume values has been properly initialized and has only legitimate entries

        ' declare working variables
        Dim i As Integer

        ' create parent node
        writer.WriteStartElement(nodeName)

        ' loop grabbing elements
        For i = 0 To values.Length - 1
            writer.WriteStartElement("item")
            writer.WriteElementString("index", (i + 1).ToString)
            writer.WriteElementString("value", values(i))
            writer.WriteEndElement()
        Next

        ' write footer indicating array end
        writer.WriteEndElement()

    End Sub

    Protected Sub LoadArray(ByVal reader As XmlTextReader, ByRef values() As String)

        ' declare working variables
        Dim indexExists As Boolean
        Dim valueExists As Boolean
        Dim index As Integer
        Dim val As String

        ' An array saved with no entries has no end tag, so nothing is read.
        If reader.IsEmptyElement Then Return
        ' parse the list entries
        While reader.Read
            Select Case reader.NodeType

                Case XmlNodeType.Element
                    ' Names are compared case-insensitively, unlike the XmlNode version.
                    If (String.Compare(reader.Name(), "item", True) = 0) Then

                        indexExists = False
                        valueExists = False

                        ' Reads one item's children until the item's end tag. The outer loop then
                        ' stops at the array's end tag.
                        Do While reader.Read
                            Select Case reader.NodeType
                                Case XmlNodeType.Element
                                    If (String.Compare(reader.Name(), "index", True) = 0) Then
                                        ' Each index and value element is read as start tag, text,
                                        ' end tag. The first Read reaches the text and the second
                                        ' moves past it.
                                        reader.Read()
                                        index = CInt(reader.Value()) - 1
                                        reader.Read()
                                        indexExists = True
                                    End If
                                    If (String.Compare(reader.Name(), "value", True) = 0) Then
                                        ' An empty value is saved self-closing, with no text or
                                        ' end tag to read past.
                                        If reader.IsEmptyElement Then
                                            val = ""
                                        Else
                                            reader.Read()
                                            val = reader.Value()
                                            reader.Read()
                                        End If
                                        valueExists = True
                                    End If
                                Case XmlNodeType.EndElement
                                    Exit Do
                            End Select

                            ' if we have both the index and value, then save the entry
                            If (indexExists) Then
                                If (valueExists) Then
                                    If (values Is Nothing) Then
                                        ReDim values(index)
                                    ElseIf (index >= values.Length) Then
                                        ReDim Preserve values(index)
                                    End If
                                    values(index) = val
                                    ' Flags are reset once an entry is stored, so a second
                                    ' index/value pair inside the same item stores another entry.
                                    indexExists = False
                                    valueExists = False
                                End If
                            End If
                        Loop

                    End If
                Case XmlNodeType.EndElement
                    Exit While

            End Select
        End While

    End Sub

    ' move a bool array into an xml node
    Protected Sub SaveArray(ByVal writer As XmlTextWriter, ByVal nodeName As String, ByVal values() As Boolean)

        ' assume values has been properly initialized and has only legitimate entries

        Dim xs(values.Length - 1) As String
        Dim i As Integer
        For i = 0 To values.Length - 1
            xs(i) = CInt(values(i)).ToString
        Next

        SaveArray(writer, nodeName, xs)

    End Sub

    ' move an xml node to a bool array
    Protected Sub LoadArray(ByVal reader As XmlTextReader, ByRef values() As Boolean)

        ' record length of passed array
        Dim Scount As Integer
        If (values IsNot Nothing) Then Scount = values.Length

        ' get value
        Dim xs() As String = Nothing
        LoadArray(reader, xs)

        If xs IsNot Nothing Then

            ' size array to larger count
            ReDim values(System.Math.Max(xs.Length, Scount) - 1)

            ' add elements
            Dim i As Integer
            For i = 0 To xs.Length - 1
                values(i) = CBool(CInt(xs(i)))
            Next

        End If

    End Sub

    ' move a datetime array into an xml node
    Protected Sub SaveArray(ByVal writer As XmlTextWriter, ByVal nodeName As String, ByVal values() As DateTime)

        ' assume values has been properly initialized and has only legitimate entries

        Dim xs(values.Length - 1) As String
        Dim i As Integer
        For i = 0 To values.Length - 1
            xs(i) = values(i).Year.ToString & "-" & values(i).Month.ToString & "-" & values(i).Day.ToString
        Next

        SaveArray(writer, nodeName, xs)

    End Sub

#End Region

#End Region


#End Region

End Class
