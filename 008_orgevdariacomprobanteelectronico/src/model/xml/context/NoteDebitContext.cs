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
		/// XPath root of the debit note; the prefix resolves through the fallback branch of
		/// getNamespaceURI.
		/// </summary>
		public const string NOTE_DEBIT = "/sunat:DebitNote";

		/// <summary>
		/// Prefix resolver for XPath queries on debit-note documents. Only getNamespaceURI is
		/// implemented; reverse lookups return null.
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
				bool flag = java.lang.String.instancehelper_equals(prefix, (object) "qdt");
				string result;
				if (flag)
				{
					result = "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2";
				}
				else
				{
					bool flag2 = java.lang.String.instancehelper_equals(prefix, (object) "ccts");
					if (flag2)
					{
						result = "urn:un:unece:uncefact:documentation:2";
					}
					else
					{
						bool flag3 = java.lang.String.instancehelper_equals(prefix, (object) "ccp");
						if (flag3)
						{
							result = "urn:oasis:names:specification:ubl:schema:xsd:CoreComponentParameters-2";
						}
						else
						{
							bool flag4 = java.lang.String.instancehelper_equals(prefix, (object) "stat");
							if (flag4)
							{
								result = "urn:oasis:names:specification:ubl:schema:xsd:DocumentStatusCode-1.0";
							}
							else
							{
								bool flag5 = java.lang.String.instancehelper_equals(prefix, (object) "cbc");
								if (flag5)
								{
									result = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
								}
								else
								{
									bool flag6 = java.lang.String.instancehelper_equals(prefix, (object) "cac");
									if (flag6)
									{
										result = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
									}
									else
									{
										bool flag7 = java.lang.String.instancehelper_equals(prefix, (object) "udt");
										if (flag7)
										{
											result = "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2";
										}
										else
										{
											bool flag8 = java.lang.String.instancehelper_equals(prefix, (object) "ext");
											if (flag8)
											{
												result = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2";
											}
											else
											{
												bool flag9 = java.lang.String.instancehelper_equals(prefix, (object) "ds");
												if (flag9)
												{
													result = "http://www.w3.org/2000/09/xmldsig#";
												}
												else
												{
													bool flag10 = java.lang.String.instancehelper_equals(prefix, (object) "sac");
													if (flag10)
													{
														result = "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1";
													}
													else
													{
														// Any prefix not listed, including "sunat" from
														// NOTE_DEBIT, maps to the DebitNote namespace, so
														// unknown prefixes never return null.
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

		[LineNumberTable(new byte[]
		{
			159, 167, 127, 1, 98, 130, 115, 114,
			108, 114, 108, 104, 114, 104, 127, 14,
			98, 135
		})]
		protected internal virtual Node addExtensionContent(Document doc, XPath xpath)
		{
			string text = new java.lang.StringBuilder().append(getMainNodeValue()).append("/ext:UBLExtensions").toString();
			org.w3c.dom.Element result = null;
			try
			{
				// If UBLExtensions is absent, evaluate returns null and the appendChild below
				// throws; that exception is printed and null is returned.
				org.w3c.dom.Node node = (org.w3c.dom.Node)(object)xpath.evaluate(text, (object)doc, javax.xml.xpath.XPathConstants.NODE);
				// Whitespace text nodes keep the indentation of the serialized XML; they become
				// part of the signed content, so changing them changes the signed bytes.
				node.appendChild((org.w3c.dom.Node)doc.createTextNode("\n\t\t"));
				// createElement rather than createElementNS, so the element has no namespace URI
				// of its own and relies on the ext prefix being declared in the serialized
				// document.
				org.w3c.dom.Element element = doc.createElement("ext:UBLExtension");
				((org.w3c.dom.Node)element).appendChild((org.w3c.dom.Node)doc.createTextNode("\n\t\t\t"));
				result = doc.createElement("ext:ExtensionContent");
				((org.w3c.dom.Node)element).appendChild((org.w3c.dom.Node)result);
				((org.w3c.dom.Node)element).appendChild((org.w3c.dom.Node)doc.createTextNode("\n\t\t"));
				node.appendChild((org.w3c.dom.Node)element);
				node.appendChild((org.w3c.dom.Node)doc.createTextNode("\n\t"));
			}
			catch (System.Exception val)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(val, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.Exception obj = ex;
				java.lang.Throwable.instancehelper_printStackTrace(obj);
            }
			return result;
		}

		[LineNumberTable((ushort)46)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual NamespaceContext getNamespaceContext()
		{
			return new NoteDebitContext.NoteDebitNamespace(this);
		}

		/// <summary>
		/// Each call adds another UBLExtension, so calling it twice on one document leaves two
		/// extension blocks.
		/// </summary>
		[LineNumberTable((ushort)50)]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual Node getNodeToSign(Document doc, XPath xpath)
		{
			return addExtensionContent(doc, xpath);
		}
	}
}
