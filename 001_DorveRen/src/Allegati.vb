' Holds one attachment as five strings and copies them to and from an XML node. Read takes each
' value from the child element of the same name, and Write puts it back with the optional-child
' setter.
Imports System.Xml

Public Class Allegati
    Public NomeAttachment As String
    Public AlgoritmoCompressione As String
    Public FormatoAttachment As String
    Public DescrizioneAttachment As String
    Public Attachment As String

    Public Sub Read(ByVal node As XmlNode)
        NomeAttachment = ObraNor.XMLUtilities.GetChildValue(node, "NomeAttachment")
        AlgoritmoCompressione = ObraNor.XMLUtilities.GetChildValue(node, "AlgoritmoCompressione")
        FormatoAttachment = ObraNor.XMLUtilities.GetChildValue(node, "FormatoAttachment")
        DescrizioneAttachment = ObraNor.XMLUtilities.GetChildValue(node, "DescrizioneAttachment")
        Attachment = ObraNor.XMLUtilities.GetChildValue(node, "Attachment")

    End Sub

    ''' <summary>
    ''' Write uses SetOptionalChildValue, where Anagrafica and CedentePrestatore use SetChildValue.
    ''' Keep the same five element names in Read and Write so that a written node reads back into
    ''' the same fields.
    ''' </summary>
    Public Sub Write(ByVal node As XmlNode)
        ObraNor.XMLUtilities.SetOptionalChildValue(node, "NomeAttachment", NomeAttachment)
        ObraNor.XMLUtilities.SetOptionalChildValue(node, "AlgoritmoCompressione", AlgoritmoCompressione)
        ObraNor.XMLUtilities.SetOptionalChildValue(node, "FormatoAttachment", FormatoAttachment)
        ObraNor.XMLUtilities.SetOptionalChildValue(node, "DescrizioneAttachment", DescrizioneAttachment)
        ObraNor.XMLUtilities.SetOptionalChildValue(node, "Attachment", Attachment)

    End Sub
End Class
