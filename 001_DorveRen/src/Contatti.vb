' Copies a phone, fax and email between string fields and same-named child elements of an XML
' node: Read fills the fields, and Write emits them in the same order.
Imports ObraNor

Public Class Contatti
    Inherits FPAObject

    Public Telefono As String, Fax As String, Email As String

    Public Sub Read(node As System.Xml.XmlNode)
        Telefono = XMLUtilities.GetChildValue(node, "Telefono")
        Fax = XMLUtilities.GetChildValue(node, "Fax")
        Email = XMLUtilities.GetChildValue(node, "Email")
    End Sub

    Public Sub Write(node As System.Xml.XmlNode)
        XMLUtilities.SetChildValue(node, "Telefono", Telefono)
        XMLUtilities.SetChildValue(node, "Fax", Fax)
        XMLUtilities.SetChildValue(node, "Email", Email)
    End Sub

End Class
