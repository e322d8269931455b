/*
 * Gives the XPath root, a prefix resolver and the element to sign for an XML document whose root
 * is sunat:VoidedDocuments. The caller attaches the resolver from getNamespaceContext to its XPath
 * object before calling getNodeToSign. That call finds the UBLExtensions block under the root,
 * appends a fresh ext:UBLExtension with an empty ext:ExtensionContent, and returns the empty
 * element. Unlisted prefixes, sunat included, map to the VoidedDocuments namespace.
 */
using global::IKVM.Runtime;
using global::java.lang;
using global::javax.xml.@namespace;
using global::javax.xml.xpath;
using global::org.w3c.dom;
namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	public class VoidedInvoiceContext : Object
	{
		/// <summary>
		/// The sunat prefix resolves to the VoidedDocuments-1 URN through the fall-through case in
		/// getNamespaceURI.
		/// </summary>
		public const string VOIDED_INVOICE = "/sunat:VoidedDocuments";

		/// <summary>
		/// Resolves XPath prefixes for this document type; the reverse lookups return null.
		/// </summary>
		public class VoidedInvoiceNamespace : Object, javax.xml.@namespace.NamespaceContext
		{
			internal VoidedInvoiceContext outer;

			public VoidedInvoiceNamespace(VoidedInvoiceContext vic)
			{
				outer = vic;
			}

			public virtual string getNamespaceURI(string prefix)
			{
				// Ten fixed prefixes are checked one after another, and each match returns its
				// URN. Anything else returns VoidedDocuments-1. Example: "ds" gives the xmldsig
				// URN, and "sunat" gives VoidedDocuments-1.
				return (!String.instancehelper_equals(prefix, "qdt")) ? (
					(!String.instancehelper_equals(prefix, "ccts")) ? (
						(!String.instancehelper_equals(prefix, "ccp")) ? (
							(!String.instancehelper_equals(prefix, "stat")) ? (
								(!String.instancehelper_equals(prefix, "cbc")) ? (
								(!String.instancehelper_equals(prefix, "cac")) ? (
								(!String.instancehelper_equals(prefix, "udt")) ? (
								(!String.instancehelper_equals(prefix, "ext")) ? (
								(!String.instancehelper_equals(prefix, "ds")) ? (
								(!String.instancehelper_equals(prefix, "sac")) ? "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1"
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
			/// Not implemented as a reverse lookup; XPath prefix resolution uses getNamespaceURI.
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
			return VOIDED_INVOICE;
		}

		/// <summary>
		/// The xpath argument must resolve sunat and ext. Repeated calls stack extra
		/// ext:UBLExtension elements.
		/// </summary>
		protected internal virtual Node addExtensionContent(Document doc, XPath xpath)
		{
			// Here the path is /sunat:VoidedDocuments/ext:UBLExtensions.
			string path = new StringBuilder(String.valueOf(getMainNodeValue())).append("/ext:UBLExtensions").toString();
			Element extensionContent = null;
			try
			{
				// If no UBLExtensions element exists, evaluate yields null and the append below
				// throws. The catch handles that, and the method returns null.
				Node extensionsNode = (Node)xpath.evaluate(path, doc, XPathConstants.NODE);
				// The text nodes are indentation only: newlines and tabs placed around the new
				// elements.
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
				// A mapped java.lang.Exception is printed and swallowed; an unmapped one is
				// rethrown.
				Exception ex = ByteCodeHelper.MapException<Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				ex.printStackTrace();
			}
			return extensionContent;
		}

		public VoidedInvoiceContext()
		{
		}

		public virtual NamespaceContext getNamespaceContext()
		{
			return new VoidedInvoiceContext.VoidedInvoiceNamespace(this);
		}

		/// <summary>
		/// Returns the empty ext:ExtensionContent element, or null on failure.
		/// </summary>
		public virtual Node getNodeToSign(Document doc, XPath xpath)
		{
			return addExtensionContent(doc, xpath);
		}
	}
}
