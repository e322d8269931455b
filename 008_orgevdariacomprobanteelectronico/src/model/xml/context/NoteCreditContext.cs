/*
 * Signs a credit note XML file with an XML digital signature and returns the signed document as
 * bytes. cargaYFirmaXml loads a private key and certificate from a JKS key store and parses the
 * file, then checks the root element. It then uses getNamespaceContext so XPath can resolve the
 * document's prefixes. It calls getNodeToSign, which appends an
 * ext:UBLExtension/ext:ExtensionContent pair under the UBLExtensions element, and signs into that
 * new ExtensionContent. The signature element gets the cac:Signature URI as its Id before the
 * whole document is serialized.
 */
namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	[global::IKVM.Attributes.SourceFile("NoteCreditContext.java")]
	public class NoteCreditContext : java.lang.Object
	{
		/// <summary>
		/// Builds the XPath to UBLExtensions from getMainNodeValue, giving
		/// "/sunat:CreditNote/ext:UBLExtensions". It returns the new empty ExtensionContent
		/// element, or null if any step throws. If the XPath finds no node, the first appendChild
		/// fails on null, the exception is printed, and null is returned.
		/// </summary>
		protected internal virtual global::org.w3c.dom.Node addExtensionContent(global::org.w3c.dom.Document doc, javax.xml.xpath.XPath xpath)
		{
			string currentExpression = new global::java.lang.StringBuilder(java.lang.String.valueOf(this.getMainNodeValue())).append("/ext:UBLExtensions").toString();
			global::org.w3c.dom.Element extensionContent = null;
			try
			{
				global::org.w3c.dom.Node extensionsNode = (global::org.w3c.dom.Node)xpath.evaluate(currentExpression, doc, javax.xml.xpath.XPathConstants.NODE);
				// The whitespace text nodes only indent the output. The result is UBLExtensions >
				// UBLExtension > ExtensionContent, with newlines and tabs between the tags.
				extensionsNode.appendChild(doc.createTextNode("\n\t\t"));
				global::org.w3c.dom.Element extensionElement = doc.createElement("ext:UBLExtension");
				extensionElement.appendChild(doc.createTextNode("\n\t\t\t"));
				extensionContent = doc.createElement("ext:ExtensionContent");
				extensionElement.appendChild(extensionContent);
				extensionElement.appendChild(doc.createTextNode("\n\t\t"));
				extensionsNode.appendChild(extensionElement);
				extensionsNode.appendChild(doc.createTextNode("\n\t"));
			}
			catch (global::System.Exception e)
			{
				global::java.lang.Throwable.instancehelper_printStackTrace(e);
			}
			return extensionContent;
		}
		
		public NoteCreditContext() : base()
		{
		}
		
		public const string NOTE_CREDIT = "/sunat:CreditNote";
		
		/// <summary>
		/// Returns the root path prefix that every XPath in this class is built on.
		/// </summary>
		public virtual string getMainNodeValue()
		{
			return NOTE_CREDIT;
		}
		
		public virtual global::javax.xml.@namespace.NamespaceContext getNamespaceContext()
		{
			// Gives the namespace resolver a reference to this context.
			return new global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext.NoteCrediteNamespace(this);
		}
		
		/// <summary>
		/// Appends a new extension block on each call, so calling it twice on one document adds two
		/// UBLExtension elements.
		/// </summary>
		public virtual global::org.w3c.dom.Node getNodeToSign(global::org.w3c.dom.Document doc, javax.xml.xpath.XPath xpath)
		{
			return this.addExtensionContent(doc, xpath);
		}
		
		public virtual byte[] cargaYFirmaXml(global::java.io.File file)
		{
			global::java.lang.System.@out.println("Entro a firmar el XML");
			global::javax.xml.crypto.dsig.XMLSignatureFactory sigFactory = global::javax.xml.crypto.dsig.XMLSignatureFactory.getInstance("DOM");
			// The empty reference URI covers the whole document. The enveloped-signature transform
			// leaves the Signature element itself out of the digest, so the signature can sit
			// inside the document it signs.
			global::javax.xml.crypto.dsig.Reference reference = sigFactory.newReference("", sigFactory.newDigestMethod("http://www.w3.org/2000/09/xmldsig#sha1", null), global::java.util.Collections.singletonList(sigFactory.newTransform("http://www.w3.org/2000/09/xmldsig#enveloped-signature", null)), null, null);
			global::javax.xml.crypto.dsig.SignedInfo signedInfo = sigFactory.newSignedInfo(sigFactory.newCanonicalizationMethod("http://www.w3.org/TR/2001/REC-xml-c14n-20010315", null), sigFactory.newSignatureMethod("http://www.w3.org/2000/09/xmldsig#rsa-sha1", null), global::java.util.Collections.singletonList(reference));
			global::java.security.KeyStore ks = global::java.security.KeyStore.getInstance("JKS");
			ks.load(new global::java.io.FileInputStream("rutadelstorage.jks"), global::java.lang.String.instancehelper_toCharArray("PASS"));
			// The cast throws if the entry under that alias is not a private key entry, for
			// example a certificate-only entry.
			global::java.security.KeyStore.PrivateKeyEntry pkEntry = (global::java.security.KeyStore.PrivateKeyEntry)ks.getEntry("USER", new global::java.security.KeyStore.PasswordProtection(global::java.lang.String.instancehelper_toCharArray("PASS")));
			global::java.security.cert.X509Certificate cert = (global::java.security.cert.X509Certificate)pkEntry.getCertificate();
			global::javax.xml.crypto.dsig.keyinfo.KeyInfoFactory kif = sigFactory.getKeyInfoFactory();
			global::java.util.List x509Content = new global::java.util.ArrayList();
			// The KeyInfo carries both the subject's distinguished name and the full certificate
			// inside one X509Data element.
			x509Content.add(cert.getSubjectX500Principal().getName());
			x509Content.add(cert);
			global::javax.xml.crypto.dsig.keyinfo.X509Data xd = kif.newX509Data(x509Content);
			global::javax.xml.crypto.dsig.keyinfo.KeyInfo keyInfo = kif.newKeyInfo(global::java.util.Collections.singletonList(xd));
			global::javax.xml.parsers.DocumentBuilderFactory docBuilderFactory = global::javax.xml.parsers.DocumentBuilderFactory.newInstance();
			// Namespace awareness is required here, otherwise the prefixed XPath expressions below
			// would not match any nodes.
			docBuilderFactory.setNamespaceAware(true);
			// External general and parameter entities are not resolved, and entity references are
			// kept rather than expanded.
			docBuilderFactory.setFeature("http://xml.org/sax/features/external-general-entities", false);
			docBuilderFactory.setFeature("http://xml.org/sax/features/external-parameter-entities", false);
			docBuilderFactory.setExpandEntityReferences(false);
			global::org.w3c.dom.Document doc = docBuilderFactory.newDocumentBuilder().parse(new global::java.io.FileInputStream(file));
			string rootElementName = doc.getDocumentElement().getNodeName();
			if (rootElementName == null)
			{
				throw new global::java.lang.RuntimeException("No se encontro el elemento raiz del documento xml.");
			}
			// getNodeName returns the qualified name, so any prefix is part of the trimmed,
			// uppercased value compared with NOTA_CREDITO_TEXT.
			rootElementName = global::java.lang.String.instancehelper_toUpperCase(global::java.lang.String.instancehelper_trim(rootElementName));
			global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext contexto;
			if (java.lang.String.instancehelper_equals(global::org.evdaria.comprobanteelectronico.commons.xml.util.ComprobanteUtilBean.NOTA_CREDITO_TEXT, rootElementName))
			{
				contexto = new global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext();
			}
			else
			{
				throw new global::java.lang.RuntimeException("El archivo contiene un tipo de comprobante incorrecto.");
			}
			global::javax.xml.xpath.XPathFactory factory = global::javax.xml.xpath.XPathFactory.newInstance();
			global::javax.xml.xpath.XPath xpath = factory.newXPath();
			xpath.setNamespaceContext(contexto.getNamespaceContext());
			global::org.w3c.dom.Node extensions;
			try
			{
				// Any failure while locating or building the extension block is rethrown as a
				// RuntimeException. A null return from getNodeToSign does not count as a failure.
				extensions = contexto.getNodeToSign(doc, xpath);
			}
			catch (global::System.Exception)
			{
				throw new global::java.lang.RuntimeException("No se pudo obtener el TAG extensions para agregarle la firma");
			}
			// A STRING XPath result is an empty string when the node is missing, which is why the
			// check below trims and compares with "" as well as testing for null.
			string uri = (string)xpath.evaluate(new global::java.lang.StringBuilder(java.lang.String.valueOf(contexto.getMainNodeValue())).append("/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI").toString(), doc, javax.xml.xpath.XPathConstants.STRING);
			if (uri == null || java.lang.String.instancehelper_equals(global::java.lang.String.instancehelper_trim(uri), ""))
			{
				throw new global::java.lang.RuntimeException(new global::java.lang.StringBuilder("No se pudo encontrar el elemento: ").append(doc.getDocumentElement().getNodeName()).append("/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI").toString());
			}
			// The document element is the default parent for the signature. setParent below moves
			// the signature into the new ExtensionContent when one was created.
			global::javax.xml.crypto.dsig.dom.DOMSignContext dsc = new global::javax.xml.crypto.dsig.dom.DOMSignContext(pkEntry.getPrivateKey(), doc.getDocumentElement());
			global::javax.xml.crypto.dsig.XMLSignature signature = sigFactory.newXMLSignature(signedInfo, keyInfo);
			if (extensions != null)
			{
				dsc.setParent(extensions);
			}
			// With the "ds" prefix the signature element is named ds:Signature, which is the tag
			// name the lookup after signing searches for.
			dsc.setDefaultNamespacePrefix("ds");
			signature.sign(dsc);
			global::org.w3c.dom.Element parentElement = (global::org.w3c.dom.Element)dsc.getParent();
			if (uri != null && parentElement.getElementsByTagName("ds:Signature") != null)
			{
				global::org.w3c.dom.Element element = (global::org.w3c.dom.Element)parentElement.getElementsByTagName("ds:Signature").item(0);
				// The Id is set after signing. This attribute sits outside SignedInfo, and the
				// enveloped transform excludes the Signature element from the reference digest.
				element.setAttribute("Id", uri);
			}
			global::java.io.ByteArrayOutputStream bs = new global::java.io.ByteArrayOutputStream();
			// A default Transformer writes the whole DOM, signature included, into the in-memory
			// stream.
			global::javax.xml.transform.TransformerFactory.newInstance().newTransformer().transform(new global::javax.xml.transform.dom.DOMSource(doc), new global::javax.xml.transform.stream.StreamResult(bs));
			byte[] salida = bs.toByteArray();
			bs.close();
			return salida;
		}
		
		[global::IKVM.Attributes.SourceFile("NoteCreditContext.java")]
		[global::IKVM.Attributes.InnerClass(null, global::IKVM.Attributes.Modifiers.Public)]
		public class NoteCrediteNamespace : java.lang.Object, javax.xml.@namespace.NamespaceContext
		{
			/// <summary>
			/// Compares the prefix against a fixed list of UBL, signature and SUNAT prefixes. Any
			/// other prefix, such as "sunat" in the root path or an empty prefix, falls through to
			/// the CreditNote-2 namespace. For example, "/sunat:CreditNote" therefore matches a
			/// CreditNote element in that namespace.
			/// </summary>
			public virtual string getNamespaceURI(string prefix)
			{
				if (java.lang.String.instancehelper_equals(prefix, "qdt"))
				{
					return "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2";
				}
				else 
				{
					if (java.lang.String.instancehelper_equals(prefix, "ccts"))
					{
						return "urn:un:unece:uncefact:documentation:2";
					}
					else 
					{
						if (java.lang.String.instancehelper_equals(prefix, "ccp"))
						{
							return "urn:oasis:names:specification:ubl:schema:xsd:CoreComponentParameters-2";
						}
						else 
						{
							if (java.lang.String.instancehelper_equals(prefix, "stat"))
							{
								return "urn:oasis:names:specification:ubl:schema:xsd:DocumentStatusCode-1.0";
							}
							else 
							{
								if (java.lang.String.instancehelper_equals(prefix, "cbc"))
								{
									return "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
								}
								else 
								{
									if (java.lang.String.instancehelper_equals(prefix, "cac"))
									{
										return "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
									}
									else 
									{
										if (java.lang.String.instancehelper_equals(prefix, "udt"))
										{
											return "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2";
										}
										else 
										{
											if (java.lang.String.instancehelper_equals(prefix, "ext"))
											{
												return "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2";
											}
											else 
											{
												if (java.lang.String.instancehelper_equals(prefix, "ds"))
												{
													return "http://www.w3.org/2000/09/xmldsig#";
												}
												else 
												{
													if (java.lang.String.instancehelper_equals(prefix, "sac"))
													{
														return "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1";
													}
													else 
													{
														return "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2";
													}
												}
											}
										}
									}
								}
							}
						}
					}
				}
			}
			
			/// <summary>
			/// Reverse lookup from URI to prefix is not supported; this method returns null for any
			/// argument.
			/// </summary>
			public virtual string getPrefix(string arg0)
			{
				return null;
			}
			
			[global::IKVM.Attributes.Signature("(Ljava/lang/String;)Ljava/util/Iterator<*>;")]
			public virtual global::java.util.Iterator getPrefixes(string arg0)
			{
				return null;
			}
			
			[global::IKVM.Attributes.ModifiersAttribute(global::IKVM.Attributes.Modifiers.Final | global::IKVM.Attributes.Modifiers.Synthetic)]
			internal global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext creditContext;
			
			/// <summary>
			/// Stores the enclosing context passed in by getNamespaceContext.
			/// </summary>
			public NoteCrediteNamespace(global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext ncc) : base()
			{
				this.creditContext = ncc;
			}
		}
	}
}
