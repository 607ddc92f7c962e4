Imports System.Xml

''' <summary>
''' The XMLPersistence interface is used by an object to reflect its
''' persistence state.  The object implements the load method to restore
''' its state from a XML document.  The object implements the save
''' method to save its state in the XML document.
''' </summary>
Public Interface IXMLPersistence
    '''	<summary>
    '''	Restore the object state from the XML file.
    '''	</summary>
    Sub Load(ByVal reader As XmlTextReader)

    '''	<summary>
    '''	Save the object state in the XML file.
    '''	</summary>
    Sub Save(ByVal writer As XmlTextWriter)
End Interface

''' <summary>
''' The XMLDocumentNode is a simplified version of IXMLPersistence so that we can
''' easily interface with XmlDocument.
''' </summary>
Public Interface IXMLDocumentNode
    ''' <summary>
    ''' Restore the object state from a node of the XML document.
    ''' </summary>
    Sub Load(ByVal current As XmlNode)

    ''' <summary>
    ''' Save the object state to a node of the XML document.
    ''' </summary>
    Sub Save(ByVal current As XmlNode)
End Interface

''' <summary>
''' Shared helpers that write string lists, indexed integer arrays and single child values to
''' XML and read them back.
''' </summary>
Public Class XMLUtilities
    ''' <summary>
    ''' Read a list of items grouped under the identified by <tt>itemName</tt>.
    ''' </summary>
    Public Shared Sub Read(ByVal reader As XmlTextReader, ByVal itemName As String, ByRef s As String())
        Dim idx As Integer = 0

        ' Starts as an empty array, so an empty group or one with no matching items gives a
        ' zero-length array, never Nothing.
        s = New String(-1) {}
        ' The reader must sit on the group element. A self-closing group has no end tag, so
        ' reading on would consume the nodes that follow it.
        If (reader.IsEmptyElement) Then Return
        While (reader.Read())
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    ' Item names match without regard to case. The array grows by one per
                    ' item, so each item costs a copy of the array.
                    If (String.Compare(reader.Name, itemName, True) = 0) Then
                        ReDim Preserve s(idx)
                        s(idx) = reader.ReadString()
                        idx = idx + 1
                    End If

                Case XmlNodeType.EndElement
                    Exit While
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Write a list of items in the string array that are identified by the group name <tt>groupName</tt>
    ''' and the item name <tt>itemName</tt>.
    ''' </summary>
    Public Shared Sub Write(ByVal writer As XmlTextWriter, ByVal groupName As String, ByVal itemName As String, ByVal s As String())
        writer.WriteStartElement(groupName)
        ' One itemName element per string under groupName, the layout Read parses back. An
        ' empty array writes an empty group, and Nothing throws.
        For Each _item As String In s
            writer.WriteElementString(itemName, _item)
        Next _item

        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Get the child value for the given XML node or null.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name to search</param>
    ''' <returns>the child value or null</returns>
    Public Shared Function GetChildValue(ByVal node As XmlNode, ByVal childName As String) As String
        ' The indexer returns the first child element with this exact name, or Nothing.
        Dim child As XmlNode = node(childName)
        If (child IsNot Nothing) Then
            Return child.InnerText
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the child XML that matches the XPath name in the parent node.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the XPath to search</param>
    ''' <returns>the XML child node or null</returns>
    Public Shared Function GetChild(ByVal node As XmlNode, ByVal childName As String) As XmlNode
        ' Unlike GetChildValue, this is an XPath expression relative to node, so it can reach
        ' deeper descendants.
        Return node.SelectSingleNode(childName)
    End Function

    ''' <summary>
    ''' Get the value of children and put it in the array.  Each child must have a sub
    ''' element <tt>index</tt> that gives the index position in the array and the child
    ''' value is given by the node <tt>value</tt>.  This method is symetric of <tt>SetChildValue</tt>
    ''' that uses the same rules.
    ''' </summary>
    Public Shared Function GetChildValue(ByVal node As XmlNode, ByVal childName As String, ByRef values As Integer()) As Boolean
        Dim child As XmlNode = node(childName)
        If (child IsNot Nothing) Then
            Dim index As Integer
            Dim value As Integer
            For Each item As XmlNode In child.ChildNodes
                ' A missing index or value child gives Nothing, which CInt turns into 0.
                ' Non-numeric text throws.
                index = CInt(GetChildValue(item, "index"))
                value = CInt(GetChildValue(item, "value"))
                ' The array grows to fit the largest index. Slots not listed keep their old
                ' value, and new ones start at 0. For example, length 2 and index 4 give
                ' length 5, with slots 2 and 3 at 0. A negative index throws, and values must
                ' not be Nothing.
                If (index >= values.Length) Then ReDim Preserve values(index)
                values(index) = value
            Next item
            ' True whenever the child element exists, even if it held no items.
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Store in the XML child node the values of the array.  Each child value entry
    ''' has two subnodes: <tt>index</tt> that gives the index position and <tt>value</tt>
    ''' that gives the value.  This method is symetric of <tt>GetChildValue</tt> that uses
    ''' the same rules.
    ''' </summary>
    Public Shared Sub SetChildValue(ByVal node As XmlNode, ByVal childName As String, ByRef values As Integer())
        ' A new element is always appended, so calling twice writes two children, and
        ' GetChildValue reads only the first.
        Dim child As XmlElement = node.OwnerDocument.CreateElement(childName)
        Dim item As XmlElement
        Dim i As Integer

        For i = 0 To values.Length - 1
            item = node.OwnerDocument.CreateElement("item")
            ' Every slot is written with its position, zeros included, so the array comes back
            ' at the same length.
            SetChildValue(item, "index", i.ToString())
            SetChildValue(item, "value", values(i).ToString())
            child.AppendChild(item)
        Next i
        node.AppendChild(child)
    End Sub

    ''' <summary>
    ''' Set the child value for the given node.  The child is created if it does not exist.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name</param>
    ''' <param name="value">the value to set</param>
    Public Shared Sub SetChildValue(ByVal node As XmlNode, ByVal childName As String, ByVal value As Double)
        ' Double.ToString follows the current culture, so 1.5 can be written as "1,5" and read
        ' back differently on another machine.
        SetChildValue(node, childName, value.ToString())
    End Sub

    ''' <summary>
    ''' Set the child value for the given node.  The child is created if it does not exist.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name</param>
    ''' <param name="value">the value to set</param>
    Public Shared Sub SetChildValue(ByVal node As XmlNode, ByVal childName As String, ByVal value As Integer)
        SetChildValue(node, childName, value.ToString())
    End Sub

    ''' <summary>
    ''' Set the child value for the given node.  The child is created if it does not exist.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name</param>
    ''' <param name="value">the value to set</param>
    Public Shared Sub SetChildValue(ByVal node As XmlNode, ByVal childName As String, ByVal value As Boolean)
        ' CInt(True) is -1 in Visual Basic, so True is stored as "-1" and False as "0".
        SetChildValue(node, childName, CInt(value))
    End Sub

    ''' <summary>
    ''' Set the child value for the given node.  The child is created if it does not exist.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name</param>
    ''' <param name="value">the value to set</param>
    Public Shared Sub SetChildValue(ByVal node As XmlNode, ByVal childName As String, ByVal value As String)
        ' Reuses the first existing child of that name, so repeated calls overwrite instead of
        ' adding duplicates.
        Dim child As XmlNode = node(childName)
        If (child Is Nothing) Then
            child = node.OwnerDocument.CreateElement(childName)
            node.AppendChild(child)
        End If

        ' Nothing leaves an existing child's text unchanged, but a missing child is still
        ' created as an empty element.
        If Not value Is Nothing Then
            child.InnerText = value.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Set the optional child value for the given node.  If the value is empty
    ''' or null, do not create the child node.
    ''' </summary>
    ''' <param name="node">the parent XML node</param>
    ''' <param name="childName">the child name</param>
    ''' <param name="value">the value to set</param>
    Public Shared Sub SetOptionalChildValue(ByVal node As XmlNode, ByVal childName As String, ByVal value As String)
        ' Empty strings are skipped too, where SetChildValue would write an empty element.
        If (value IsNot Nothing AndAlso value.Length > 0) Then
            SetChildValue(node, childName, value)
        End If
    End Sub
End Class
