/*
 * Supplies XPath settings for a UBL debit-note document. getNamespaceContext returns a resolver
 * that maps UBL prefixes to namespace URIs. getNodeToSign adds an empty
 * ext:UBLExtension/ext:ExtensionContent under the document's existing ext:UBLExtensions and
 * returns the ExtensionContent element. The XPath given to getNodeToSign must resolve the "sunat"
 * and "ext" prefixes, as this class's resolver does, or the lookup fails and null is returned.
 */
using System;
using System.Text;
using System.Runtime.CompilerServices;
using IKVM.Attributes;

using IKVM.Runtime;

using javax.xml.@namespace;
using javax.xml.xpath;
using org.w3c.dom;

namespace org.evdaria.comprobanteelectronico.model.xml.context
{
	public class NoteDebitContext : java.lang.Object
	{
		/// <summary>
		/// Absolute path to the root element. The "sunat" prefix is not listed in getNamespaceURI,
		/// so it goes to the final branch and maps to the DebitNote namespace.
		/// </summary>
		public const string NOTE_DEBIT = "/sunat:DebitNote";

		/// <summary>
		/// Resolves prefixes to URIs only; the reverse lookups return null.
		/// </summary>
		public class NoteDebitNamespace : java.lang.Object, NamespaceContext
		{
			[Modifiers(Modifiers.Final | Modifiers.Synthetic)]
			internal NoteDebitContext debitContext;

			[LineNumberTable((ushort)54)]
			[MethodImpl(MethodImplOptions.NoInlining)]
			public NoteDebitNamespace(NoteDebitContext ndc)
			{
				debitContext = ndc;
			}

			[LineNumberTable(new byte[]
			{
				7, 109, 102, 109, 102, 109, 102, 109,
				102, 109, 102, 109, 102, 109, 102, 109,
				102, 109, 102, 109, 166
			})]
			public virtual string getNamespaceURI(string prefix)
			{
				string result;
				if (java.lang.String.instancehelper_equals(prefix, "qdt"))
				{
					result = "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2";
				}
				else
				{
					if (java.lang.String.instancehelper_equals(prefix, "ccts"))
					{
						result = "urn:un:unece:uncefact:documentation:2";
					}
					else
					{
						if (java.lang.String.instancehelper_equals(prefix, "ccp"))
						{
							result = "urn:oasis:names:specification:ubl:schema:xsd:CoreComponentParameters-2";
						}
						else
						{
							if (java.lang.String.instancehelper_equals(prefix, "stat"))
							{
								result = "urn:oasis:names:specification:ubl:schema:xsd:DocumentStatusCode-1.0";
							}
							else
							{
								if (java.lang.String.instancehelper_equals(prefix, "cbc"))
								{
									result = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
								}
								else
								{
									if (java.lang.String.instancehelper_equals(prefix, "cac"))
									{
										result = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
									}
									else
									{
										if (java.lang.String.instancehelper_equals(prefix, "udt"))
										{
											result = "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2";
										}
										else
										{
											if (java.lang.String.instancehelper_equals(prefix, "ext"))
											{
												result = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2";
											}
											else
											{
												if (java.lang.String.instancehelper_equals(prefix, "ds"))
												{
													result = "http://www.w3.org/2000/09/xmldsig#";
												}
												else
												{
													if (java.lang.String.instancehelper_equals(prefix, "sac"))
													{
														result = "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1";
													}
													else
													{
														// Any prefix not matched above, including "sunat",
														// maps to the DebitNote document namespace rather
														// than to no namespace.
														result = "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2";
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
				return result;
			}

			public virtual string getPrefix(string arg0)
			{
				return null;
			}

			[Signature("(Ljava/lang/String;)Ljava/util/Iterator<*>;")]
			public virtual java.util.Iterator getPrefixes(string arg0)
			{
				return null;
			}
		}

		[LineNumberTable((ushort)13)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public NoteDebitContext()
		{
		}

		public virtual string getMainNodeValue()
		{
			return NOTE_DEBIT;
		}

		/// <summary>
		/// Appends one UBLExtension wrapping an empty ExtensionContent and returns the
		/// ExtensionContent. Any failure before that element is created, such as a path that
		/// matches no node, is printed and gives null.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			159, 167, 127, 1, 98, 130, 115, 114,
			108, 114, 108, 104, 114, 104, 127, 14,
			98, 135
		})]
		protected internal virtual Node addExtensionContent(Document doc, XPath xpath)
		{
			string path = new java.lang.StringBuilder().append(getMainNodeValue()).append("/ext:UBLExtensions").toString();
			org.w3c.dom.Element extensionContent = null;
			try
			{
				org.w3c.dom.Node extensionsNode = (org.w3c.dom.Node)xpath.evaluate(path, doc, javax.xml.xpath.XPathConstants.NODE);
				// Newline and tab text nodes are placed around the new elements so the serialized
				// XML keeps its indentation.
				extensionsNode.appendChild(doc.createTextNode("\n\t\t"));
				// createElement gives only a prefixed name, so the ext prefix must already be
				// declared in the document for the output to resolve it.
				org.w3c.dom.Element extensionElement = doc.createElement("ext:UBLExtension");
				extensionElement.appendChild(doc.createTextNode("\n\t\t\t"));
				extensionContent = doc.createElement("ext:ExtensionContent");
				extensionElement.appendChild(extensionContent);
				extensionElement.appendChild(doc.createTextNode("\n\t\t"));
				extensionsNode.appendChild(extensionElement);
				extensionsNode.appendChild(doc.createTextNode("\n\t"));
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.Throwable.instancehelper_printStackTrace(ex);
            }
			return extensionContent;
		}

		/// <summary>
		/// Each call returns a new resolver bound to this context.
		/// </summary>
		[LineNumberTable((ushort)46)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual NamespaceContext getNamespaceContext()
		{
			return new NoteDebitContext.NoteDebitNamespace(this);
		}

		/// <summary>
		/// Each call appends another UBLExtension, since nothing checks for one already present.
		/// </summary>
		[LineNumberTable((ushort)50)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual Node getNodeToSign(Document doc, XPath xpath)
		{
			return addExtensionContent(doc, xpath);
		}
	}
}
