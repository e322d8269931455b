/*
 * Gives the XPath root, a prefix resolver and the element to sign for an XML document whose root
 * is sunat:SummaryDocuments. A caller sets the resolver from getNamespaceContext on its XPath
 * object, then calls getNodeToSign. That call finds /sunat:SummaryDocuments/ext:UBLExtensions,
 * appends a new ext:UBLExtension holding an empty ext:ExtensionContent, and returns that empty
 * element. The resolver maps fixed UBL prefixes to their URNs and sends every other prefix, sunat
 * included, to the SummaryDocuments namespace.
 */
using global::IKVM.Runtime;
using global::java.lang;
using global::javax.xml.@namespace;
using global::javax.xml.xpath;
using global::org.w3c.dom;
namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	public class ConsolidateInvoiceContext : Object
	{
		/// <summary>
		/// The sunat prefix here works only because getNamespaceURI maps unlisted prefixes to the
		/// SummaryDocuments URN.
		/// </summary>
		public const string CONSOLIDATE_INVOICE = "/sunat:SummaryDocuments";

		/// <summary>
		/// Resolves the prefixes used in XPath expressions against this document type; only
		/// getNamespaceURI returns real values.
		/// </summary>
		public class ConsolidateInvoiceNamespace : Object, javax.xml.@namespace.NamespaceContext
		{
			internal ConsolidateInvoiceContext outer;

			public ConsolidateInvoiceNamespace(ConsolidateInvoiceContext cic)
			{
				outer = cic;
			}

			public virtual string getNamespaceURI(string prefix)
			{
				// Compares the prefix against ten fixed names in order, and each name gives one
				// URN. Any other prefix falls through to the SummaryDocuments-1 URN. Example:
				// "cbc" gives the CommonBasicComponents-2 URN, while "sunat" or "xyz" give the
				// SummaryDocuments-1 URN.
				return (!String.instancehelper_equals(prefix, "qdt")) ? (
					(!String.instancehelper_equals(prefix, "ccts")) ? (
						(!String.instancehelper_equals(prefix, "ccp")) ? (
							(!String.instancehelper_equals(prefix, "stat")) ? (
								(!String.instancehelper_equals(prefix, "cbc")) ? (
								(!String.instancehelper_equals(prefix, "cac")) ? (
								(!String.instancehelper_equals(prefix, "udt")) ? (
								(!String.instancehelper_equals(prefix, "ext")) ? (
								(!String.instancehelper_equals(prefix, "ds")) ? (
								(!String.instancehelper_equals(prefix, "sac")) ? "urn:sunat:names:specification:ubl:peru:schema:xsd:SummaryDocuments-1"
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
			/// There is no lookup from URI back to prefix; resolving prefixes in XPath expressions
			/// uses getNamespaceURI.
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
			return CONSOLIDATE_INVOICE;
		}

		/// <summary>
		/// The xpath argument must carry a namespace context that resolves sunat and ext, such as
		/// the one from getNamespaceContext. Each call appends one more ext:UBLExtension, so two
		/// calls leave two siblings.
		/// </summary>
		protected internal virtual Node addExtensionContent(Document doc, XPath xpath)
		{
			// For this class the path is /sunat:SummaryDocuments/ext:UBLExtensions.
			string path = new StringBuilder(String.valueOf(getMainNodeValue())).append("/ext:UBLExtensions").toString();
			Element extensionContent = null;
			try
			{
				// If the block is absent, extensionsNode is null and the appendChild below throws. The catch
				// then logs it and the method returns null.
				Node extensionsNode = (Node)xpath.evaluate(path, doc, XPathConstants.NODE);
				// These text nodes only indent the output: a newline and tabs go before the new
				// extension, before its content, and before the parent's closing tag.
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
				Exception ex = ByteCodeHelper.MapException<Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				ex.printStackTrace();
			}
			return extensionContent;
		}

		public ConsolidateInvoiceContext()
		{
		}

		public virtual NamespaceContext getNamespaceContext()
		{
			return new ConsolidateInvoiceContext.ConsolidateInvoiceNamespace(this);
		}

		/// <summary>
		/// Returns the new empty ext:ExtensionContent element, or null when the lookup or append
		/// failed.
		/// </summary>
		public virtual Node getNodeToSign(Document doc, XPath xpath)
		{
			return addExtensionContent(doc, xpath);
		}
	}
}
