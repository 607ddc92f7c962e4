' Moves the stamp number and amount between string fields and same-named child elements of an XML
' node, keeping the amount as unparsed text.
Imports ObraNor

Public Class DatiBollo
    Inherits FPAObject

    Public NumeroBollo As String, ImportoBollo As String

    Public Sub Read(node As System.Xml.XmlNode)
        NumeroBollo = XMLUtilities.GetChildValue(node, "NumeroBollo")
        ImportoBollo = XMLUtilities.GetChildValue(node, "ImportoBollo")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "NumeroBollo", NumeroBollo)
        XMLUtilities.SetChildValue(node, "ImportoBollo", ImportoBollo)
    End Sub

End Class
