' Stand-in for the signing library XadesNetLib that DorveRen calls: only DigitalSigning.SignCADES
' and DigitalSigning.SignXADES. The certificate and its private key come from a PKCS#12 file with
' no password; the framework's CMS and XML-signature classes sign.
Imports System.IO
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class DigitalSigning

    ''' <summary>
    ''' Writes to outP7m the CMS (PKCS#7) signed data that holds the file and its signature.
    ''' Returns False when the file or the certificate can't be read or signing fails.
    ''' </summary>
    Public Shared Function SignCADES(ByVal xmlFile As String, ByVal certFile As String, ByVal outP7m As String) As Boolean
        Try
            Dim cert As X509Certificate2 = LoadCertificate(certFile)
            Dim cms As New SignedCms(New ContentInfo(File.ReadAllBytes(xmlFile)), False)
            cms.ComputeSignature(New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, cert))
            File.WriteAllBytes(outP7m, cms.Encode())
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes to outXml the file with an enveloped XML signature added to its root element.
    ''' Returns False when the file or the certificate can't be read or signing fails.
    ''' </summary>
    Public Shared Function SignXADES(ByVal xmlFile As String, ByVal certFile As String, ByVal outXml As String) As Boolean
        Try
            Dim cert As X509Certificate2 = LoadCertificate(certFile)
            Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
            doc.Load(xmlFile)
            Dim signed As New SignedXml(doc) With {.SigningKey = cert.PrivateKey}
            Dim reference As New Reference("")
            reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            signed.AddReference(reference)
            signed.KeyInfo = New KeyInfo()
            signed.KeyInfo.AddClause(New KeyInfoX509Data(cert))
            signed.ComputeSignature()
            doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), True))
            doc.Save(outXml)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function LoadCertificate(ByVal certFile As String) As X509Certificate2
        Dim cert As New X509Certificate2(certFile, "", X509KeyStorageFlags.Exportable)
        If Not cert.HasPrivateKey Then Throw New ArgumentException("The certificate has no private key.")
        Return cert
    End Function

End Class
