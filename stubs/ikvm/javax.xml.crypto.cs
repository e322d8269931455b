// Stand-in for javax.xml.crypto and javax.xml.crypto.dsig (IKVM.OpenJDK.XML.Crypto): the factory,
// descriptions and DOM sign context that 008 uses, signing through System.Security.Cryptography.Xml
// (SignedXml). The factory methods only record the algorithm URIs; XMLSignature.sign does the work.
namespace javax.xml.crypto.dsig.spec
{
	/// <summary>
	/// The factory and its descriptions only record algorithm URIs, references and key data.
	/// XMLSignature.sign does all the signing through System.Security.Cryptography.Xml's SignedXml,
	/// with an RSA key built from the context's BouncyCastle private key.
	/// </summary>
	public interface TransformParameterSpec
	{
	}

	public interface C14NMethodParameterSpec : TransformParameterSpec
	{
	}

	public interface DigestMethodParameterSpec
	{
	}

	public interface SignatureMethodParameterSpec
	{
	}
}

namespace javax.xml.crypto.dsig
{
	public interface XMLSignContext
	{
	}

	public class Transform : java.lang.Object
	{
		internal readonly string algorithm;

		internal Transform(string algorithm)
		{
			this.algorithm = algorithm;
		}
	}

	public class CanonicalizationMethod : Transform
	{
		internal CanonicalizationMethod(string algorithm) : base(algorithm)
		{
		}
	}

	public class DigestMethod : java.lang.Object
	{
		internal readonly string algorithm;

		internal DigestMethod(string algorithm)
		{
			this.algorithm = algorithm;
		}
	}

	public class SignatureMethod : java.lang.Object
	{
		internal readonly string algorithm;

		internal SignatureMethod(string algorithm)
		{
			this.algorithm = algorithm;
		}
	}

	public class Reference : java.lang.Object
	{
		internal readonly string uri;
		internal readonly DigestMethod digestMethod;
		internal readonly java.util.List transforms;
		internal readonly string type;
		internal readonly string id;

		internal Reference(string uri, DigestMethod digestMethod, java.util.List transforms, string type, string id)
		{
			this.uri = uri;
			this.digestMethod = digestMethod;
			this.transforms = transforms;
			this.type = type;
			this.id = id;
		}
	}

	public class SignedInfo : java.lang.Object
	{
		internal readonly CanonicalizationMethod canonicalizationMethod;
		internal readonly SignatureMethod signatureMethod;
		internal readonly java.util.List references;

		internal SignedInfo(CanonicalizationMethod canonicalizationMethod, SignatureMethod signatureMethod, java.util.List references)
		{
			this.canonicalizationMethod = canonicalizationMethod;
			this.signatureMethod = signatureMethod;
			this.references = references;
		}
	}

	public class XMLSignatureFactory : java.lang.Object
	{
		private XMLSignatureFactory()
		{
		}

		public static XMLSignatureFactory getInstance(string mechanismType)
		{
			// Only "DOM" is accepted, and anything else throws a plain RuntimeException, where
			// Java throws its subclass NoSuchMechanismException.
			if (mechanismType != "DOM")
			{
				throw new java.lang.RuntimeException("Mechanism type " + mechanismType + " not available");
			}
			return new XMLSignatureFactory();
		}

		public virtual Reference newReference(string uri, DigestMethod dm, java.util.List transforms, string type, string id)
		{
			return new Reference(uri, dm, transforms, type, id);
		}

		/// <summary>
		/// The parameter spec is ignored and the URI is not checked, here and in the other factory
		/// methods, whereas Java's factory throws NoSuchAlgorithmException for an unsupported
		/// algorithm. An unknown URI surfaces only in sign, through CryptoConfig.
		/// </summary>
		public virtual DigestMethod newDigestMethod(string algorithm, javax.xml.crypto.dsig.spec.DigestMethodParameterSpec @params)
		{
			return new DigestMethod(algorithm);
		}

		public virtual Transform newTransform(string algorithm, javax.xml.crypto.dsig.spec.TransformParameterSpec @params)
		{
			return new Transform(algorithm);
		}

		public virtual SignedInfo newSignedInfo(CanonicalizationMethod cm, SignatureMethod sm, java.util.List references)
		{
			return new SignedInfo(cm, sm, references);
		}

		public virtual CanonicalizationMethod newCanonicalizationMethod(string algorithm, javax.xml.crypto.dsig.spec.C14NMethodParameterSpec @params)
		{
			return new CanonicalizationMethod(algorithm);
		}

		public virtual SignatureMethod newSignatureMethod(string algorithm, javax.xml.crypto.dsig.spec.SignatureMethodParameterSpec @params)
		{
			return new SignatureMethod(algorithm);
		}

		public virtual javax.xml.crypto.dsig.keyinfo.KeyInfoFactory getKeyInfoFactory()
		{
			return new javax.xml.crypto.dsig.keyinfo.KeyInfoFactory();
		}

		public virtual XMLSignature newXMLSignature(SignedInfo si, javax.xml.crypto.dsig.keyinfo.KeyInfo ki)
		{
			return new XMLSignature(si, ki);
		}
	}

	public class XMLSignature : java.lang.Object
	{
		private const string DsigNamespace = "http://www.w3.org/2000/09/xmldsig#";

		private readonly SignedInfo signedInfo;
		private readonly javax.xml.crypto.dsig.keyinfo.KeyInfo keyInfo;

		internal XMLSignature(SignedInfo signedInfo, javax.xml.crypto.dsig.keyinfo.KeyInfo keyInfo)
		{
			this.signedInfo = signedInfo;
			this.keyInfo = keyInfo;
		}

		// Computes the references with SignedXml, appends the Signature element as the last child
		// of the context's parent (its elements prefixed with the context's prefix for the
		// XML-DSig namespace, if one was set), and then computes SignatureValue over the
		// canonical SignedInfo as it stands there, with the namespaces in scope at that place,
		// which is what a verifier reading the written document canonicalizes.
		public virtual void sign(XMLSignContext signContext)
		{
			javax.xml.crypto.dsig.dom.DOMSignContext context = (javax.xml.crypto.dsig.dom.DOMSignContext)signContext;
			System.Xml.XmlNode parent = context.getParent().node;
			System.Xml.XmlDocument document = parent as System.Xml.XmlDocument ?? parent.OwnerDocument;
			System.Security.Cryptography.RSA key = System.Security.Cryptography.RSA.Create();
			// Only an RSA private key held as BouncyCastle CRT parameters gets past these casts,
			// where Java signs with any key that fits the SignatureMethod.
			key.ImportParameters(Org.BouncyCastle.Security.DotNetUtilities.ToRSAParameters((Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)((java.security.KeyStorePrivateKey)context.key).key));

			System.Security.Cryptography.Xml.SignedXml signedXml = new System.Security.Cryptography.Xml.SignedXml(document);
			signedXml.SigningKey = key;
			signedXml.SignedInfo.CanonicalizationMethod = signedInfo.canonicalizationMethod.algorithm;
			signedXml.SignedInfo.SignatureMethod = signedInfo.signatureMethod.algorithm;
			foreach (Reference reference in signedInfo.references)
			{
				System.Security.Cryptography.Xml.Reference xmlReference = new System.Security.Cryptography.Xml.Reference();
				xmlReference.Uri = reference.uri;
				xmlReference.DigestMethod = reference.digestMethod.algorithm;
				if (reference.type != null)
				{
					xmlReference.Type = reference.type;
				}
				if (reference.id != null)
				{
					xmlReference.Id = reference.id;
				}
				if (reference.transforms != null)
				{
					foreach (Transform transform in reference.transforms)
					{
						xmlReference.AddTransform((System.Security.Cryptography.Xml.Transform)System.Security.Cryptography.CryptoConfig.CreateFromName(transform.algorithm));
					}
				}
				signedXml.AddReference(xmlReference);
			}
			if (keyInfo != null)
			{
				signedXml.KeyInfo = keyInfo.toKeyInfo();
			}
			signedXml.ComputeSignature();

			System.Xml.XmlElement signature = (System.Xml.XmlElement)document.ImportNode(signedXml.GetXml(), true);
			string prefix = context.getNamespacePrefix(DsigNamespace, null) ?? "";
			foreach (System.Xml.XmlNode node in signature.SelectNodes("descendant-or-self::*"))
			{
				if (node.NamespaceURI == DsigNamespace)
				{
					node.Prefix = prefix;
				}
			}
			string declaration = prefix.Length == 0 ? "xmlns" : "xmlns:" + prefix;
			if (parent.GetNamespaceOfPrefix(prefix) != DsigNamespace)
			{
				signature.SetAttribute(declaration, DsigNamespace);
			}
			parent.AppendChild(signature);

			System.Xml.XmlElement signedInfoElement = (System.Xml.XmlElement)signature.GetElementsByTagName("SignedInfo", DsigNamespace)[0];
			System.Xml.XmlDocument canonical = new System.Xml.XmlDocument();
			canonical.PreserveWhitespace = true;
			System.Xml.XmlElement signedInfoCopy = (System.Xml.XmlElement)canonical.AppendChild(canonical.ImportNode(signedInfoElement, true));
			for (System.Xml.XmlNode ancestor = signedInfoElement.ParentNode; ancestor is System.Xml.XmlElement; ancestor = ancestor.ParentNode)
			{
				foreach (System.Xml.XmlAttribute attribute in ancestor.Attributes)
				{
					bool inherited = attribute.Name == "xmlns" || attribute.Prefix == "xmlns" || attribute.Prefix == "xml";
					if (inherited && !signedInfoCopy.HasAttribute(attribute.Name))
					{
						signedInfoCopy.SetAttributeNode((System.Xml.XmlAttribute)canonical.ImportNode(attribute, true));
					}
				}
			}
			System.Security.Cryptography.Xml.Transform c14n = (System.Security.Cryptography.Xml.Transform)System.Security.Cryptography.CryptoConfig.CreateFromName(signedInfo.canonicalizationMethod.algorithm);
			c14n.LoadInput(canonical);
			System.Security.Cryptography.SignatureDescription description = (System.Security.Cryptography.SignatureDescription)System.Security.Cryptography.CryptoConfig.CreateFromName(signedInfo.signatureMethod.algorithm);
			System.Security.Cryptography.HashAlgorithm hash = description.CreateDigest();
			hash.ComputeHash((System.IO.Stream)c14n.GetOutput(typeof(System.IO.Stream)));
			byte[] value = description.CreateFormatter(key).CreateSignature(hash);
			signature.GetElementsByTagName("SignatureValue", DsigNamespace)[0].InnerText = System.Convert.ToBase64String(value);
		}
	}
}

namespace javax.xml.crypto.dsig.keyinfo
{
	public class X509Data : java.lang.Object
	{
		internal readonly java.util.List content;

		internal X509Data(java.util.List content)
		{
			this.content = content;
		}
	}

	public class KeyInfo : java.lang.Object
	{
		private readonly java.util.List content;

		internal KeyInfo(java.util.List content)
		{
			this.content = content;
		}

		// X509Data items become X509Data clauses: a string is an X509SubjectName, an
		// X509Certificate an X509Certificate.
		internal System.Security.Cryptography.Xml.KeyInfo toKeyInfo()
		{
			System.Security.Cryptography.Xml.KeyInfo keyInfo = new System.Security.Cryptography.Xml.KeyInfo();
			foreach (object item in content)
			{
				System.Security.Cryptography.Xml.KeyInfoX509Data clause = new System.Security.Cryptography.Xml.KeyInfoX509Data();
				foreach (object data in ((X509Data)item).content)
				{
					if (data is string)
					{
						clause.AddSubjectName((string)data);
					}
					else
					{
						// Every item that is not a string is cast to X509Certificate. Java's
						// X509Data also holds issuer-serial pairs, subject key identifiers and
						// CRLs, which would fail the cast here.
						clause.AddCertificate(new System.Security.Cryptography.X509Certificates.X509Certificate2(((java.security.cert.X509Certificate)data).certificate.GetEncoded()));
					}
				}
				keyInfo.AddClause(clause);
			}
			return keyInfo;
		}
	}

	public class KeyInfoFactory : java.lang.Object
	{
		internal KeyInfoFactory()
		{
		}

		public virtual X509Data newX509Data(java.util.List content)
		{
			return new X509Data(content);
		}

		public virtual KeyInfo newKeyInfo(java.util.List content)
		{
			return new KeyInfo(content);
		}
	}
}

namespace javax.xml.crypto.dom
{
	public class DOMCryptoContext : java.lang.Object
	{
		private string defaultPrefix;

		internal DOMCryptoContext()
		{
		}

		public virtual void setDefaultNamespacePrefix(string defaultPrefix)
		{
			this.defaultPrefix = defaultPrefix;
		}

		internal string getNamespacePrefix(string namespaceURI, string defaultPrefix)
		{
			return this.defaultPrefix ?? defaultPrefix;
		}
	}
}

namespace javax.xml.crypto.dsig.dom
{
	public class DOMSignContext : javax.xml.crypto.dom.DOMCryptoContext, javax.xml.crypto.dsig.XMLSignContext
	{
		internal readonly java.security.Key key;
		private org.w3c.dom.Node parent;

		public DOMSignContext(java.security.Key signingKey, org.w3c.dom.Node parent)
		{
			key = signingKey;
			this.parent = parent;
		}

		public virtual void setParent(org.w3c.dom.Node parent)
		{
			this.parent = parent;
		}

		public virtual org.w3c.dom.Node getParent()
		{
			return parent;
		}
	}
}
