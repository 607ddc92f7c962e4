Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports XadesNetLib

''' <summary>
''' Signs one small invoice file both as CAdES and XAdES, verifies each result with the framework's
''' own classes, and shows that a missing certificate file makes signing fail.
''' </summary>
Public Class SigningTests

    <Fact>
    Public Sub SignsTheInvoiceAsCadesAndXades()
        Dim dir As String = NewTempFolder()
        Dim xml As String = System.IO.Path.Combine(dir, "IT01234567890_00001.xml")
        File.WriteAllText(xml, "<FatturaElettronica><Numero>1</Numero></FatturaElettronica>")
        Dim cert As String = RepoFile("tests/data/cert_key.p12")

        Assert.True(DigitalSigning.SignCADES(xml, cert, xml & ".p7m"))
        Dim cms As New SignedCms()
        cms.Decode(File.ReadAllBytes(xml & ".p7m"))
        ' True verifies the signature alone, not the certificate chain.
        cms.CheckSignature(True)
        ' The .p7m must embed the original file bytes unchanged.
        Assert.Equal(File.ReadAllBytes(xml), cms.ContentInfo.Content)

        Dim signedFile As String = System.IO.Path.Combine(dir, "signed.xml")
        Assert.True(DigitalSigning.SignXADES(xml, cert, signedFile))
        ' Whitespace is preserved so the check reads the signed bytes as written.
        Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
        doc.Load(signedFile)
        Dim check As New SignedXml(doc)
        check.LoadXml(DirectCast(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.True(check.CheckSignature())

        Assert.False(DigitalSigning.SignCADES(xml, System.IO.Path.Combine(dir, "missing.p12"), xml & ".p7m"))
    End Sub

End Class
