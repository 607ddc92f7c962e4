' Copies five string fields (Denominazione, Nome, Cognome, Titolo, CodEORI) to and from the child
' elements of one XML node that have the same names. The class derives from FPAObject.
Imports System.Xml

Public Class Anagrafica
    Inherits FPAObject

    Public Denominazione As String
    Public Nome As String
    Public Cognome As String
    Public Titolo As String
    Public CodEORI As String

    Public Sub Read(ByVal node As XmlNode)
        Denominazione = ObraNor.XMLUtilities.GetChildValue(node, "Denominazione")
        Nome = ObraNor.XMLUtilities.GetChildValue(node, "Nome")
        Cognome = ObraNor.XMLUtilities.GetChildValue(node, "Cognome")
        Titolo = ObraNor.XMLUtilities.GetChildValue(node, "Titolo")
        CodEORI = ObraNor.XMLUtilities.GetChildValue(node, "CodEORI")
    End Sub

    ''' <summary>
    ''' Write calls SetChildValue for every field, including fields that are still Nothing, and uses
    ''' the same element names as Read so that a saved node round-trips.
    ''' </summary>
    Public Sub Write(ByVal node As XmlNode)
        ObraNor.XMLUtilities.SetChildValue(node, "Denominazione", Denominazione)
        ObraNor.XMLUtilities.SetChildValue(node, "Nome", Nome)
        ObraNor.XMLUtilities.SetChildValue(node, "Cognome", Cognome)
        ObraNor.XMLUtilities.SetChildValue(node, "Titolo", Titolo)
        ObraNor.XMLUtilities.SetChildValue(node, "CodEORI", CodEORI)

    End Sub

End Class
