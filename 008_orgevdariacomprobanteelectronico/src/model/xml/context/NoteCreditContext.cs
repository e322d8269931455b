namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	[global::IKVM.Attributes.SourceFile("NoteCreditContext.java")]
	public class NoteCreditContext : java.lang.Object
	{
		protected internal virtual global::org.w3c.dom.Node addExtensionContent(global::org.w3c.dom.Document doc, javax.xml.xpath.XPath xpath)
		{
			string currentExpression;
			currentExpression = new global::java.lang.StringBuilder(java.lang.String.valueOf(((object)this.getMainNodeValue()))).append(((string)"/ext:UBLExtensions")).toString();
			global::org.w3c.dom.Element extensionContent = null;
			try
			{
				global::org.w3c.dom.Node extensionsNode = (global::org.w3c.dom.Node)xpath.evaluate(((string)currentExpression), (object)doc, javax.xml.xpath.XPathConstants.NODE);
				extensionsNode.appendChild((global::org.w3c.dom.Node)doc.createTextNode(((string)"\n\t\t")));
				global::org.w3c.dom.Element extensionElement = doc.createElement(((string)"ext:UBLExtension"));
				extensionElement.appendChild((global::org.w3c.dom.Node)doc.createTextNode(((string)"\n\t\t\t")));
				extensionContent = (global::org.w3c.dom.Element)doc.createElement(((string)"ext:ExtensionContent"));
				extensionElement.appendChild((global::org.w3c.dom.Node)extensionContent);
				extensionElement.appendChild((global::org.w3c.dom.Node)doc.createTextNode(((string)"\n\t\t")));
				extensionsNode.appendChild((global::org.w3c.dom.Node)extensionElement);
				extensionsNode.appendChild((global::org.w3c.dom.Node)doc.createTextNode(((string)"\n\t")));
			}
			catch (global::System.Exception e)
			{
				global::java.lang.Throwable.instancehelper_printStackTrace(e);
			}
			return (global::org.w3c.dom.Node)extensionContent;
		}
		
		public NoteCreditContext() : base()
		{
		}
		
		public const string NOTE_CREDIT = "/sunat:CreditNote";
		
		public virtual string getMainNodeValue()
		{
			return ((string)NOTE_CREDIT);
		}
		
		public virtual global::javax.xml.@namespace.NamespaceContext getNamespaceContext()
		{
			return (global::javax.xml.@namespace.NamespaceContext)new global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext.NoteCrediteNamespace(this);
		}
		
		public virtual global::org.w3c.dom.Node getNodeToSign(global::org.w3c.dom.Document doc, javax.xml.xpath.XPath xpath)
		{
			return (global::org.w3c.dom.Node)this.addExtensionContent(doc, xpath);
		}
		
		public virtual byte[] cargaYFirmaXml(global::java.io.File file)
		{
			global::java.lang.System.@out.println(((string)"Entro a firmar el XML"));
			global::javax.xml.crypto.dsig.XMLSignatureFactory sigFactory = global::javax.xml.crypto.dsig.XMLSignatureFactory.getInstance(((string)"DOM"));
			global::javax.xml.crypto.dsig.Reference reference = sigFactory.newReference(((string)""), sigFactory.newDigestMethod(((string)"http://www.w3.org/2000/09/xmldsig#sha1"), (global::javax.xml.crypto.dsig.spec.DigestMethodParameterSpec)default(global::javax.xml.crypto.dsig.spec.DigestMethodParameterSpec)), (global::java.util.List)global::java.util.Collections.singletonList((object)sigFactory.newTransform(((string)"http://www.w3.org/2000/09/xmldsig#enveloped-signature"), (global::javax.xml.crypto.dsig.spec.TransformParameterSpec)default(global::javax.xml.crypto.dsig.spec.TransformParameterSpec))), (string)null, (string)null);
			global::javax.xml.crypto.dsig.SignedInfo signedInfo = sigFactory.newSignedInfo(sigFactory.newCanonicalizationMethod(((string)"http://www.w3.org/TR/2001/REC-xml-c14n-20010315"), (global::javax.xml.crypto.dsig.spec.C14NMethodParameterSpec)default(global::javax.xml.crypto.dsig.spec.C14NMethodParameterSpec)), sigFactory.newSignatureMethod(((string)"http://www.w3.org/2000/09/xmldsig#rsa-sha1"), (global::javax.xml.crypto.dsig.spec.SignatureMethodParameterSpec)default(global::javax.xml.crypto.dsig.spec.SignatureMethodParameterSpec)), (global::java.util.List)global::java.util.Collections.singletonList((object)reference));
			global::java.security.KeyStore ks = global::java.security.KeyStore.getInstance(((string)"JKS"));
			ks.load((global::java.io.InputStream)new global::java.io.FileInputStream(((string)"rutadelstorage.jks")), global::java.lang.String.instancehelper_toCharArray(((string)"PASS")));
			global::java.security.KeyStore.PrivateKeyEntry pkEntry = (global::java.security.KeyStore.PrivateKeyEntry)ks.getEntry(((string)"USER"), (global::java.security.KeyStore.ProtectionParameter)new global::java.security.KeyStore.PasswordProtection(global::java.lang.String.instancehelper_toCharArray(((string)"PASS"))));
			global::java.security.cert.X509Certificate cert = (global::java.security.cert.X509Certificate)pkEntry.getCertificate();
			global::javax.xml.crypto.dsig.keyinfo.KeyInfoFactory kif = sigFactory.getKeyInfoFactory();
			global::java.util.List x509Content = (global::java.util.List)new global::java.util.ArrayList();
			x509Content.add((object)cert.getSubjectX500Principal().getName());
			x509Content.add((object)cert);
			global::javax.xml.crypto.dsig.keyinfo.X509Data xd = kif.newX509Data((global::java.util.List)x509Content);
			global::javax.xml.crypto.dsig.keyinfo.KeyInfo keyInfo = kif.newKeyInfo((global::java.util.List)global::java.util.Collections.singletonList((object)xd));
			global::javax.xml.parsers.DocumentBuilderFactory docBuilderFactory = global::javax.xml.parsers.DocumentBuilderFactory.newInstance();
			docBuilderFactory.setNamespaceAware(true);
			docBuilderFactory.setFeature(((string)"http://xml.org/sax/features/external-general-entities"), false);
			docBuilderFactory.setFeature(((string)"http://xml.org/sax/features/external-parameter-entities"), false);
			docBuilderFactory.setExpandEntityReferences(false);
			global::org.w3c.dom.Document doc = docBuilderFactory.newDocumentBuilder().parse((global::java.io.InputStream)new global::java.io.FileInputStream(file));
			string rootElementName = ((global::org.w3c.dom.Node)doc.getDocumentElement()).getNodeName();
			if (rootElementName == null)
			{
				throw new global::java.lang.RuntimeException(((string)"No se encontro el elemento raiz del documento xml."));
			}
			rootElementName = global::java.lang.String.instancehelper_toUpperCase(global::java.lang.String.instancehelper_trim(rootElementName));
			global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext fptk;
			if (java.lang.String.instancehelper_equals(((string)"CREDITNOTE"), ((object)rootElementName)))
			{
				fptk = new global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext();
			}
			else
			{
				throw new global::java.lang.RuntimeException(((string)"El archivo contiene un tipo de comprobante incorrecto."));
			}
			global::javax.xml.xpath.XPathFactory factory = global::javax.xml.xpath.XPathFactory.newInstance();
			global::javax.xml.xpath.XPath xpath = factory.newXPath();
			xpath.setNamespaceContext(fptk.getNamespaceContext());
			global::org.w3c.dom.Node extensions;
			try
			{
				extensions = fptk.getNodeToSign(doc, (global::javax.xml.xpath.XPath)xpath);
			}
			catch (global::System.Exception)
			{
				throw new global::java.lang.RuntimeException(((string)"No se pudo obtener el TAG extensions para agregarle la firma"));
			}
			string uri = (string)xpath.evaluate(new global::java.lang.StringBuilder(java.lang.String.valueOf(((object)fptk.getMainNodeValue()))).append(((string)"/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI")).toString(), (object)doc, javax.xml.xpath.XPathConstants.STRING);
			if (uri == null || java.lang.String.instancehelper_equals(global::java.lang.String.instancehelper_trim(uri), ((object)"")))
			{
				throw new global::java.lang.RuntimeException(new global::java.lang.StringBuilder(((string)"No se pudo encontrar el elemento: ")).append(((global::org.w3c.dom.Node)doc.getDocumentElement()).getNodeName()).append(((string)"/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI")).toString());
			}
			global::javax.xml.crypto.dsig.dom.DOMSignContext dsc;
			dsc = new global::javax.xml.crypto.dsig.dom.DOMSignContext((global::java.security.Key)pkEntry.getPrivateKey(), (global::org.w3c.dom.Node)doc.getDocumentElement());
			global::javax.xml.crypto.dsig.XMLSignature signature = sigFactory.newXMLSignature((global::javax.xml.crypto.dsig.SignedInfo)signedInfo, (global::javax.xml.crypto.dsig.keyinfo.KeyInfo)keyInfo);
			if (extensions != null)
			{
				dsc.setParent((global::org.w3c.dom.Node)extensions);
			}
			((global::javax.xml.crypto.dom.DOMCryptoContext)dsc).setDefaultNamespacePrefix(((string)"ds"));
			signature.sign((global::javax.xml.crypto.dsig.XMLSignContext)dsc);
			global::org.w3c.dom.Element parentElement = (global::org.w3c.dom.Element)dsc.getParent();
			if (uri != null && parentElement.getElementsByTagName(((string)"ds:Signature")) != null)
			{
				global::org.w3c.dom.Element element = (global::org.w3c.dom.Element)parentElement.getElementsByTagName(((string)"ds:Signature")).item(0);
				element.setAttribute(((string)"Id"), (string)uri);
			}
			global::java.io.ByteArrayOutputStream bs = new global::java.io.ByteArrayOutputStream();
			global::javax.xml.transform.TransformerFactory.newInstance().newTransformer().transform((global::javax.xml.transform.Source)new global::javax.xml.transform.dom.DOMSource((global::org.w3c.dom.Node)doc), (global::javax.xml.transform.Result)new global::javax.xml.transform.stream.StreamResult((global::java.io.OutputStream)bs));
			byte[] salida = bs.toByteArray();
			bs.close();
			return (byte[])salida;
		}
		
		[global::IKVM.Attributes.SourceFile("NoteCreditContext.java")]
		[global::IKVM.Attributes.InnerClass(null, global::IKVM.Attributes.Modifiers.Public)]
		public class NoteCrediteNamespace : java.lang.Object, javax.xml.@namespace.NamespaceContext
		{
			public virtual string getNamespaceURI(string prefix)
			{
				if (java.lang.String.instancehelper_equals(prefix, ((object)"qdt")))
				{
					return "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2";
				}
				else 
				{
					if (java.lang.String.instancehelper_equals(prefix, ((object)"ccts")))
					{
						return "urn:un:unece:uncefact:documentation:2";
					}
					else 
					{
						if (java.lang.String.instancehelper_equals(prefix, ((object)"ccp")))
						{
							return "urn:oasis:names:specification:ubl:schema:xsd:CoreComponentParameters-2";
						}
						else 
						{
							if (java.lang.String.instancehelper_equals(prefix, ((object)"stat")))
							{
								return "urn:oasis:names:specification:ubl:schema:xsd:DocumentStatusCode-1.0";
							}
							else 
							{
								if (java.lang.String.instancehelper_equals(prefix, ((object)"cbc")))
								{
									return "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
								}
								else 
								{
									if (java.lang.String.instancehelper_equals(prefix, ((object)"cac")))
									{
										return "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
									}
									else 
									{
										if (java.lang.String.instancehelper_equals(prefix, ((object)"udt")))
										{
											return "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2";
										}
										else 
										{
											if (java.lang.String.instancehelper_equals(prefix, ((object)"ext")))
											{
												return "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2";
											}
											else 
											{
												if (java.lang.String.instancehelper_equals(prefix, ((object)"ds")))
												{
													return "http://www.w3.org/2000/09/xmldsig#";
												}
												else 
												{
													if (java.lang.String.instancehelper_equals(prefix, ((object)"sac")))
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
			internal global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext h;
			
			public NoteCrediteNamespace(global::org.evdaria.comprobanteelectronico.model.xml.context.NoteCreditContext ncc) : base()
			{
				this.h = ncc;
			}
		}
	}
}
