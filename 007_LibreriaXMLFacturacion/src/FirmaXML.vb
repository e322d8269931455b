' Adds an enveloped XML digital signature to a document using a certificate from the local
' machine's personal store, or hands signing to an external SignatureBean that works from a
' keystore. Firmar loads a file, SignXml builds the signature, and the signed document is saved
' back over the same path. SignXml first asks DevuelveCertificado for the certificate, since its
' private key is the signing key. InsertaFirma then places the signature element inside the
' document's first empty ExtensionContent element.
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports log4net

Public Class FirmaXML

    Dim log As ILog = LogManager.GetLogger(GetType(ValGenProc))
    Public Shared CodigoHash As String

    ''' <summary>
    ''' Firma XML para código JAVA
    ''' </summary>
    Public Shared Function FirmaJKS(ByVal rutaArchivo As String, ByVal rutaRepositorio As String, ByVal usuarioCertificado As String, ByVal contrasenaCertificado As String, ByVal contrasenaRepositorio As String) As Boolean
        Dim signatureBean As New org.evdaria.comprobanteelectronico.model.xml.ctr.SignatureBean()
        Try
            ' The same path is passed as both source and destination, so the file is signed in
            ' place.
            signatureBean.executeDllLog(rutaArchivo, rutaArchivo, rutaRepositorio, usuarioCertificado, contrasenaCertificado, contrasenaRepositorio)
            Return True
        Catch ex As Exception
            ' Any exception is swallowed here, and the caller only sees False.
            Return False
        End Try
    End Function

    Public Shared Sub Firmar(ruta As String, nombreCertificado As String)
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, loading does not fetch external resources such as DTDs.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(ruta)
        Dim xmlDocFirma As XmlDocument = SignXml(xmlDoc, nombreCertificado)
        xmlDocFirma.Save(ruta)
    End Sub

    Public Shared Function SignXml(xmlDoc As XmlDocument, nombreCertificado As String) As XmlDocument
        Try
            ' Check arguments.
            If xmlDoc Is Nothing Then Throw New ArgumentException("xmlDoc")
            ' Keeps whitespace as it appears, so the signed content matches the saved file.
            xmlDoc.PreserveWhitespace = True
            ' Create a SignedXml object.
            Dim signedXml As SignedXml = New SignedXml(xmlDoc)

            ' Create a reference to be signed.
            Dim reference As Reference = New Reference()
            ' An empty URI makes the reference cover the whole document.
            reference.Uri = ""

            ' Add an enveloped transformation to the reference.
            Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
            ' The enveloped transform leaves the signature element out of the digest, so inserting
            ' it afterwards does not change the signed content.
            reference.AddTransform(env)

            ' Add the reference to the SignedXml object.
            signedXml.AddReference(reference)

            ' Create a new KeyInfo object
            Dim keyInfo As KeyInfo = New KeyInfo()
            Dim cert As X509Certificate2 = DevuelveCertificado(nombreCertificado)

            ' load the firm key.
            signedXml.SigningKey = cert.PrivateKey

            Dim certData As KeyInfoX509Data = New KeyInfoX509Data(cert)
            ' Adds the certificate's subject name beside the certificate itself in the KeyInfo.
            certData.AddSubjectName(cert.SubjectName.Name.ToString)
            keyInfo.AddClause(certData)
            signedXml.KeyInfo = keyInfo

            ' Gives the Signature element a fixed Id attribute.
            signedXml.Signature.Id = "signatureKG"
            ' Compute the signature.
            signedXml.ComputeSignature()

            ' Get the XML representation of the signature and save
            ' it to an XmlElement object.
            Dim xmlDigitalSignature As XmlElement = signedXml.GetXml
            ' Insertion happens after ComputeSignature, because the enveloped transform leaves the
            ' signature out of what is hashed.
            InsertaFirma(xmlDoc.ChildNodes, xmlDigitalSignature)

            env = Nothing
            keyInfo = Nothing
            reference = Nothing
            signedXml = Nothing
            xmlDigitalSignature = Nothing

            ' Return the signed XmlDocument object.
            Return xmlDoc

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function DevuelveCertificado(ByVal nombreCertificado As String) As X509Certificate2
        ' An empty name fails at once with a message saying the company has no certificate
        ' registered.
        If (nombreCertificado.Equals("")) Then
            Throw New Exception("La empresa no tiene registrado ningún certificado.")
        End If

        Dim cert As X509Certificate2 = New X509Certificate2
        Dim store As X509Store = New X509Store(
        StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        For Each c As X509Certificate2 In store.Certificates
            ' Matches on FriendlyName exactly, and the first certificate that matches wins. If
            ' nothing matches, the empty certificate created above is returned.
            If c.FriendlyName.Equals(nombreCertificado) Then
                cert = c
                Exit For
            End If
        Next
        store.Close()
        Return cert
    End Function

    Private Shared Sub RecursivaNodos(nodos As System.Xml.XmlNodeList)
        For Each nodo As System.Xml.XmlNode In nodos
            ' Sets the ds prefix on every node in the list and, through recursion, on all of its
            ' descendants.
            nodo.Prefix = "ds"
            If nodo.HasChildNodes Then
                RecursivaNodos(nodo.ChildNodes)
            End If
        Next
    End Sub

    Private Shared Sub InsertaFirma(l_nodos As System.Xml.XmlNodeList, element As System.Xml.XmlElement)

        For Each nodo As System.Xml.XmlNode In l_nodos
            ' Searches depth-first in document order and uses only an ExtensionContent element
            ' that has no children yet.
            If nodo.LocalName.Equals("ExtensionContent") Then
                If Not nodo.HasChildNodes Then
                    nodo.AppendChild(nodo.OwnerDocument.ImportNode(element, True))
                    ' Exit For only ends this level of the search, so parent levels continue
                    ' through their remaining siblings.
                    Exit For
                End If
            End If
            If nodo.HasChildNodes Then
                InsertaFirma(nodo.ChildNodes, element)
            End If
        Next
    End Sub
End Class
