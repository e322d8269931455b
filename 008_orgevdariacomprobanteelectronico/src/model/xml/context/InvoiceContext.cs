/*
 * Gives the XPath root, a prefix resolver and the element to sign for an XML document whose root
 * is sunat:Invoice. Callers put the resolver from getNamespaceContext on their XPath object, then
 * call getNodeToSign. That call locates /sunat:Invoice/ext:UBLExtensions and appends a new
 * ext:UBLExtension wrapping an empty ext:ExtensionContent, which it returns. Prefixes outside the
 * fixed UBL set, sunat among them, resolve to the Invoice-2 namespace.
 */
using global::IKVM.Runtime;
using global::java.lang;
using global::javax.xml.@namespace;
using global::javax.xml.xpath;
using global::org.w3c.dom;
namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	public class InvoiceContext : Object
	{
		/// <summary>
		/// This path resolves only because sunat is not among the listed prefixes, so
		/// getNamespaceURI gives it the Invoice-2 URN.
		/// </summary>
		public const string INVOICE = "/sunat:Invoice";

		/// <summary>
		/// Prefix resolver for invoice XPath expressions; getPrefix and getPrefixes give nothing
		/// back.
		/// </summary>
		public class InvoiceNamespace : Object, javax.xml.@namespace.NamespaceContext
		{
			internal InvoiceContext outer;

			public InvoiceNamespace(InvoiceContext ic)
			{
				outer = ic;
			}

			public virtual string getNamespaceURI(string prefix)
			{
				// The prefix passes through ten equality tests, and the first match picks its URN.
				// Unmatched prefixes get the Invoice-2 URN. Example: "ext" gives the
				// CommonExtensionComponents-2 URN, and "sunat" gives the Invoice-2 URN.
				return (!String.instancehelper_equals(prefix, "qdt")) ? (
					(!String.instancehelper_equals(prefix, "ccts")) ? (
						(!String.instancehelper_equals(prefix, "ccp")) ? (
							(!String.instancehelper_equals(prefix, "stat")) ? (
								(!String.instancehelper_equals(prefix, "cbc")) ? (
								(!String.instancehelper_equals(prefix, "cac")) ? (
								(!String.instancehelper_equals(prefix, "udt")) ? (
								(!String.instancehelper_equals(prefix, "ext")) ? (
								(!String.instancehelper_equals(prefix, "ds")) ? (
								(!String.instancehelper_equals(prefix, "sac")) ? "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
								: "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
								: "http://www.w3.org/2000/09/xmldsig#")
								: "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
								: "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
								: "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
								: "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
							: "urn:oasis:names:specification:ubl:schema:xsd:DocumentStatusCode-1.0")
						: "urn:oasis:names:specification:ubl:schema:xsd:CoreComponentParameters-2")
					: "urn:un:unece:uncefact:documentation:2")
				: "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2";
			}

			/// <summary>
			/// Reverse lookup is not supported; XPath resolves prefixes through getNamespaceURI.
			/// </summary>
			public virtual string getPrefix(string arg0)
			{
				return null;
			}

			public virtual java.util.Iterator getPrefixes(string arg0)
			{
				return null;
			}
		}

		public virtual string getMainNodeValue()
		{
			return INVOICE;
		}

		/// <summary>
		/// Requires an xpath whose namespace context knows sunat and ext. Every call adds a further
		/// ext:UBLExtension rather than reusing an existing one.
		/// </summary>
		protected internal virtual Node addExtensionContent(Document doc, XPath xpath)
		{
			// The resulting path is /sunat:Invoice/ext:UBLExtensions.
			string path = new StringBuilder(String.valueOf(getMainNodeValue())).append("/ext:UBLExtensions").toString();
			Element extensionContent = null;
			try
			{
				// A missing block makes extensionsNode null. The next line then throws, the catch logs it,
				// and the method returns null.
				Node extensionsNode = (Node)xpath.evaluate(path, doc, XPathConstants.NODE);
				// Whitespace text nodes are interleaved so the serialized block is indented, with
				// one level more for ExtensionContent.
				extensionsNode.appendChild(doc.createTextNode("\n\t\t"));
				Element extensionElement = doc.createElement("ext:UBLExtension");
				extensionElement.appendChild(doc.createTextNode("\n\t\t\t"));
				extensionContent = doc.createElement("ext:ExtensionContent");
				extensionElement.appendChild(extensionContent);
				extensionElement.appendChild(doc.createTextNode("\n\t\t"));
				extensionsNode.appendChild(extensionElement);
				extensionsNode.appendChild(doc.createTextNode("\n\t"));
			}
			catch (System.Exception e)
			{
				// Exceptions that map to java.lang.Exception are printed and swallowed; any other
				// exception is rethrown unchanged.
				Exception ex = ByteCodeHelper.MapException<Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				ex.printStackTrace();
			}
			return extensionContent;
		}

		public InvoiceContext()
		{
		}

		public virtual NamespaceContext getNamespaceContext()
		{
			return new InvoiceContext.InvoiceNamespace(this);
		}

		/// <summary>
		/// Yields the empty ext:ExtensionContent created by addExtensionContent, or null if that
		/// step failed early.
		/// </summary>
		public virtual Node getNodeToSign(Document doc, XPath xpath)
		{
			return addExtensionContent(doc, xpath);
		}
	}
}
