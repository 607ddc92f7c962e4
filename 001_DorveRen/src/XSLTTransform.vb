' Applies an XSLT stylesheet to an XML input and writes the output indented by two spaces in the
' system default encoding, either between files named by path or between streams. Both overloads
' rethrow failures instead of returning False, so whenever they return, the result is True.
Imports System.Xml.Xsl
Imports System.Xml
Imports System.IO

Public Class XSLTTransform

    ''' <summary>
    ''' The writer is closed in a separate step even after a failure. An error from the transform is
    ''' rethrown before any error from Close, so the first cause is the one reported.
    ''' </summary>
    Public Shared Function Make(ByVal input As String, ByVal xslt As String, ByRef output As String) As Boolean
        Dim exc As Exception = Nothing
        Dim exc2 As Exception = Nothing
        Dim doc As XmlTextWriter = Nothing

        Try
            Dim Transform As New XslCompiledTransform()
            ' Load the stylesheet.
            Transform.Load(xslt)
            ' Transform( input , output)
            Dim document As XPath.XPathDocument
            Using inputReader As XmlReader = XmlReader.Create(input)
                document = New XPath.XPathDocument(inputReader)
            End Using
            doc = New XmlTextWriter(output, System.Text.Encoding.Default)
            doc.Formatting = Formatting.Indented
            doc.Indentation = 2
            Transform.Transform(document, Nothing, doc)
            Make = True

        Catch ex As Exception
            exc = ex
        End Try

        Try
            If Not doc Is Nothing Then
                doc.Close()
            End If
        Catch ex As Exception
            exc2 = ex
        End Try

        If Not exc Is Nothing Then
            Throw exc
        End If

        If Not exc2 Is Nothing Then
            Throw exc2
        End If
    End Function


    ''' <summary>
    ''' The stylesheet and input are read from the streams' current positions. This overload closes
    ''' neither the writer nor the streams, so the caller keeps ownership of them.
    ''' </summary>
    Public Shared Function Make(ByVal input As System.IO.Stream, ByVal xslt As System.IO.Stream, ByRef output As System.IO.Stream) As Boolean
        Dim exc As Exception = Nothing
        Dim doc As XmlTextWriter = Nothing
        Dim reader As XmlReader

        Try
            reader = XmlReader.Create(xslt)
            Dim Transform As New XslCompiledTransform()
            ' Load the stylesheet.
            Transform.Load(reader)
            ' Transform( input , output)
            Dim document As New XPath.XPathDocument(XmlReader.Create(input))
            doc = New XmlTextWriter(output, System.Text.Encoding.Default)
            doc.Formatting = Formatting.Indented
            doc.Indentation = 2
            Transform.Transform(document, Nothing, doc)
            Return True

        Catch ex As Exception
            exc = ex
        End Try

        If Not exc Is Nothing Then
            Throw exc
        End If

    End Function

End Class
