using IKVM.Attributes;
using java.io;
using java.lang;
using java.security;
using java.security.cert;
using java.util;
using javax.xml.crypto.dsig;
using javax.xml.crypto.dsig.dom;
using javax.xml.crypto.dsig.keyinfo;
using javax.xml.crypto.dsig.spec;
using javax.xml.parsers;
using javax.xml.transform;
using javax.xml.transform.dom;
using javax.xml.transform.stream;
using javax.xml.xpath;
using org.evdaria.comprobanteelectronico.commons.xml.util;
using org.evdaria.comprobanteelectronico.model.xml.context;
using org.w3c.dom;

namespace org.evdaria.comprobanteelectronico.model.xml.ctr
{
	/// <summary>
	/// Signs a receipt file with the key of an alias in a JKS keystore. The signature is enveloped
	/// (RSA-SHA1, SHA-1 digest, inclusive C14N, prefix "ds") and goes into a new
	/// ext:UBLExtension/ext:ExtensionContent that the context of the document adds, as in
	/// NoteCreditContext.cargaYFirmaXml.
	/// </summary>
	public class SignatureBean : Object
	{
		public SignatureBean()
		{
		}

		/// <summary>
		/// Reads rutaOrigen, signs it and writes the whole document to rutaDestino; the callers pass
		/// the same path for both, so the signed file replaces the unsigned one. rutaRepositorio is
		/// the keystore, opened with contrasenaRepositorio; usuarioCertificado is the alias, whose
		/// key is read with contrasenaCertificado. Every failure is thrown: the callers' Catch logs
		/// it and returns False.
		/// </summary>
		[Throws(new string[]
		{
			"java.lang.Exception"
		})]
		public virtual void executeDllLog(string rutaOrigen, string rutaDestino, string rutaRepositorio, string usuarioCertificado, string contrasenaCertificado, string contrasenaRepositorio)
		{
			XMLSignatureFactory sigFactory = XMLSignatureFactory.getInstance("DOM");
			Reference reference = sigFactory.newReference("", sigFactory.newDigestMethod("http://www.w3.org/2000/09/xmldsig#sha1", (DigestMethodParameterSpec)null), Collections.singletonList(sigFactory.newTransform("http://www.w3.org/2000/09/xmldsig#enveloped-signature", (TransformParameterSpec)null)), null, null);
			SignedInfo signedInfo = sigFactory.newSignedInfo(sigFactory.newCanonicalizationMethod("http://www.w3.org/TR/2001/REC-xml-c14n-20010315", (C14NMethodParameterSpec)null), sigFactory.newSignatureMethod("http://www.w3.org/2000/09/xmldsig#rsa-sha1", (SignatureMethodParameterSpec)null), Collections.singletonList(reference));

			// The keystore (RutaRepositorio) opens with its own password (ContrasenaRepositorio); the
			// key of the alias (UsuarioCertificado) with the certificate's (ContrasenaCertificado).
			KeyStore ks = KeyStore.getInstance("JKS");
			FileInputStream repositorio = new FileInputStream(rutaRepositorio);
			ks.load(repositorio, String.instancehelper_toCharArray(contrasenaRepositorio));
			repositorio.close();
			KeyStore.PrivateKeyEntry pkEntry = (KeyStore.PrivateKeyEntry)ks.getEntry(usuarioCertificado, new KeyStore.PasswordProtection(String.instancehelper_toCharArray(contrasenaCertificado)));
			X509Certificate cert = (X509Certificate)pkEntry.getCertificate();
			KeyInfoFactory kif = sigFactory.getKeyInfoFactory();
			List x509Content = new ArrayList();
			x509Content.add(cert.getSubjectX500Principal().getName());
			x509Content.add(cert);
			X509Data xd = kif.newX509Data(x509Content);
			KeyInfo keyInfo = kif.newKeyInfo(Collections.singletonList(xd));

			DocumentBuilderFactory docBuilderFactory = DocumentBuilderFactory.newInstance();
			docBuilderFactory.setNamespaceAware(true);
			docBuilderFactory.setFeature("http://xml.org/sax/features/external-general-entities", false);
			docBuilderFactory.setFeature("http://xml.org/sax/features/external-parameter-entities", false);
			docBuilderFactory.setExpandEntityReferences(false);
			// The source is closed before anything is written, since the destination is the same file.
			FileInputStream origen = new FileInputStream(rutaOrigen);
			Document doc = docBuilderFactory.newDocumentBuilder().parse(origen);
			origen.close();
			string rootElementName = doc.getDocumentElement().getNodeName();
			if (rootElementName == null)
			{
				throw new RuntimeException("No se encontro el elemento raiz del documento xml.");
			}
			rootElementName = String.instancehelper_toUpperCase(String.instancehelper_trim(rootElementName));

			// The root picks the context: Invoice (facturas and boletas), CreditNote, DebitNote,
			// SummaryDocuments (resumen diario) and VoidedDocuments (comunicacion de baja). Each
			// context resolves the prefixes of its XPath and adds the empty ExtensionContent at the
			// end of ext:UBLExtensions; without that block it returns null and the signature goes
			// under the root.
			XPath xpath = XPathFactory.newInstance().newXPath();
			string mainNode;
			Node extensions;
			if (String.instancehelper_equals(ComprobanteUtilBean.FACTURA_TEXT, rootElementName))
			{
				InvoiceContext context = new InvoiceContext();
				xpath.setNamespaceContext(context.getNamespaceContext());
				mainNode = context.getMainNodeValue();
				extensions = context.addExtensionContent(doc, xpath);
			}
			else if (String.instancehelper_equals(ComprobanteUtilBean.NOTA_CREDITO_TEXT, rootElementName))
			{
				NoteCreditContext context = new NoteCreditContext();
				xpath.setNamespaceContext(context.getNamespaceContext());
				mainNode = context.getMainNodeValue();
				extensions = context.addExtensionContent(doc, xpath);
			}
			else if (String.instancehelper_equals(ComprobanteUtilBean.NOTA_DEBITO_TEXT, rootElementName))
			{
				NoteDebitContext context = new NoteDebitContext();
				xpath.setNamespaceContext(context.getNamespaceContext());
				mainNode = context.getMainNodeValue();
				extensions = context.addExtensionContent(doc, xpath);
			}
			else if (String.instancehelper_equals(ComprobanteUtilBean.BOLETA_TEXT, rootElementName))
			{
				ConsolidateInvoiceContext context = new ConsolidateInvoiceContext();
				xpath.setNamespaceContext(context.getNamespaceContext());
				mainNode = context.getMainNodeValue();
				extensions = context.addExtensionContent(doc, xpath);
			}
			else if (String.instancehelper_equals(ComprobanteUtilBean.COMPROBANTES_NO_EMITIDOS_TEXT, rootElementName))
			{
				VoidedInvoiceContext context = new VoidedInvoiceContext();
				xpath.setNamespaceContext(context.getNamespaceContext());
				mainNode = context.getMainNodeValue();
				extensions = context.addExtensionContent(doc, xpath);
			}
			else
			{
				throw new RuntimeException("El archivo contiene un tipo de comprobante incorrecto.");
			}

			// The Id of the signature is the one the document names in its cac:Signature
			// (signatureKG in every generator).
			string uri = (string)xpath.evaluate(new StringBuilder(mainNode).append("/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI").toString(), doc, XPathConstants.STRING);
			if (uri == null || String.instancehelper_equals(String.instancehelper_trim(uri), ""))
			{
				throw new RuntimeException(new StringBuilder("No se pudo encontrar el elemento: ").append(doc.getDocumentElement().getNodeName()).append("/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI").toString());
			}

			DOMSignContext dsc = new DOMSignContext(pkEntry.getPrivateKey(), doc.getDocumentElement());
			if (extensions != null)
			{
				dsc.setParent(extensions);
			}
			dsc.setDefaultNamespacePrefix("ds");
			XMLSignature signature = sigFactory.newXMLSignature(signedInfo, keyInfo);
			signature.sign(dsc);
			Element parentElement = (Element)dsc.getParent();
			Element element = (Element)parentElement.getElementsByTagName("ds:Signature").item(0);
			element.setAttribute("Id", uri);

			FileOutputStream destino = new FileOutputStream(rutaDestino);
			TransformerFactory.newInstance().newTransformer().transform(new DOMSource(doc), new StreamResult(destino));
			destino.close();
		}
	}
}
