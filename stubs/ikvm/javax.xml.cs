// Stand-in for javax.xml.namespace, javax.xml.xpath, javax.xml.parsers and javax.xml.transform
// (IKVM.OpenJDK.XML.*): the members 008 calls, backed by System.Xml and System.Xml.XPath.
namespace javax.xml.@namespace
{
	/// <summary>
	/// Backs the javax.xml API with System.Xml. DocumentBuilder parses into an XmlDocument carried
	/// by the org.w3c.dom wrappers. XPath evaluates on those wrapped nodes, resolving prefixes
	/// through a NamespaceContext. Transformer writes a wrapped node to a java.io stream.
	/// </summary>
	public interface NamespaceContext
	{
		string getNamespaceURI(string prefix);

		string getPrefix(string namespaceURI);

		java.util.Iterator getPrefixes(string namespaceURI);
	}

	public class QName : java.lang.Object
	{
		private readonly string namespaceURI;
		private readonly string localPart;

		public QName(string namespaceURI, string localPart)
		{
			this.namespaceURI = namespaceURI;
			this.localPart = localPart;
		}

		public override string toString()
		{
			return "{" + namespaceURI + "}" + localPart;
		}
	}
}

namespace javax.xml.xpath
{
	public sealed class XPathConstants
	{
		public static readonly javax.xml.@namespace.QName NODE = new javax.xml.@namespace.QName("http://www.w3.org/1999/XSL/Transform", "NODE");

		public static readonly javax.xml.@namespace.QName STRING = new javax.xml.@namespace.QName("http://www.w3.org/1999/XSL/Transform", "STRING");

		private XPathConstants()
		{
		}
	}

	public class XPathFactory : java.lang.Object
	{
		private XPathFactory()
		{
		}

		public static XPathFactory newInstance()
		{
			return new XPathFactory();
		}

		public virtual XPath newXPath()
		{
			return new XPath();
		}
	}

	public class XPath : java.lang.Object
	{
		private javax.xml.@namespace.NamespaceContext namespaceContext;

		internal XPath()
		{
		}

		public virtual void setNamespaceContext(javax.xml.@namespace.NamespaceContext nsContext)
		{
			namespaceContext = nsContext;
		}

		// NODE gives the first node selected (null if none); STRING the XPath string value.
		public virtual object evaluate(string expression, object item, javax.xml.@namespace.QName returnType)
		{
			// Only NODE and STRING are handled, matched by reference against these constants. Any
			// other return type throws ArgumentException, where Java also offers NUMBER, BOOLEAN
			// and NODESET.
			System.Xml.XPath.XPathNavigator navigator = ((org.w3c.dom.Node)item).node.CreateNavigator();
			System.Xml.XPath.XPathExpression compiled;
			if (returnType == XPathConstants.STRING)
			{
				compiled = System.Xml.XPath.XPathExpression.Compile("string(" + expression + ")");
			}
			else if (returnType == XPathConstants.NODE)
			{
				compiled = System.Xml.XPath.XPathExpression.Compile(expression);
			}
			else
			{
				throw new System.ArgumentException("Unsupported return type: " + returnType);
			}
			if (namespaceContext != null)
			{
				compiled.SetContext(new ContextResolver(namespaceContext));
			}
			if (returnType == XPathConstants.STRING)
			{
				return (string)navigator.Evaluate(compiled);
			}
			System.Xml.XPath.XPathNodeIterator nodes = navigator.Select(compiled);
			return nodes.MoveNext() ? org.w3c.dom.Node.wrap(((System.Xml.IHasXmlNode)nodes.Current).GetNode()) : null;
		}

		// Resolves the prefixes of an expression through the NamespaceContext.
		private sealed class ContextResolver : System.Xml.XmlNamespaceManager
		{
			private readonly javax.xml.@namespace.NamespaceContext context;

			internal ContextResolver(javax.xml.@namespace.NamespaceContext context) : base(new System.Xml.NameTable())
			{
				this.context = context;
			}

			public override string LookupNamespace(string prefix)
			{
				return context.getNamespaceURI(prefix);
			}
		}
	}
}

namespace javax.xml.parsers
{
	public class DocumentBuilderFactory : java.lang.Object
	{
		private bool namespaceAware;
		private bool expandEntityReferences = true;
		private bool externalEntities = true;

		private DocumentBuilderFactory()
		{
		}

		public static DocumentBuilderFactory newInstance()
		{
			return new DocumentBuilderFactory();
		}

		public virtual void setNamespaceAware(bool awareness)
		{
			namespaceAware = awareness;
		}

		// The two SAX features that turn off external entities; any other name is refused, as
		// Java refuses a feature its parser does not know.
		public virtual void setFeature(string name, bool value)
		{
			if (name == "http://xml.org/sax/features/external-general-entities" || name == "http://xml.org/sax/features/external-parameter-entities")
			{
				// Once either feature is set false, external entities stay off, even if a later
				// call sets a feature true, whereas Java would turn that feature back on.
				externalEntities = externalEntities && value;
				return;
			}
			// The refusal is a NotSupportedException here, where Java's setFeature throws
			// ParserConfigurationException.
			throw new System.NotSupportedException("Feature '" + name + "' is not recognized.");
		}

		public virtual void setExpandEntityReferences(bool expandEntityRef)
		{
			expandEntityReferences = expandEntityRef;
		}

		public virtual DocumentBuilder newDocumentBuilder()
		{
			return new DocumentBuilder(namespaceAware, expandEntityReferences, externalEntities);
		}
	}

	public class DocumentBuilder : java.lang.Object
	{
		private readonly bool namespaceAware;
		private readonly bool expandEntityReferences;
		private readonly bool externalEntities;

		internal DocumentBuilder(bool namespaceAware, bool expandEntityReferences, bool externalEntities)
		{
			this.namespaceAware = namespaceAware;
			this.expandEntityReferences = expandEntityReferences;
			this.externalEntities = externalEntities;
		}

		// White space is kept, as the Java DOM keeps it; the stream is closed after parsing.
		public virtual org.w3c.dom.Document parse(java.io.InputStream @is)
		{
			System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(@is.stream);
			reader.Namespaces = namespaceAware;
			reader.DtdProcessing = System.Xml.DtdProcessing.Parse;
			System.Xml.XmlResolver resolver = externalEntities ? new System.Xml.XmlUrlResolver() : null;
			reader.XmlResolver = resolver;
			reader.EntityHandling = expandEntityReferences ? System.Xml.EntityHandling.ExpandEntities : System.Xml.EntityHandling.ExpandCharEntities;
			System.Xml.XmlDocument document = new System.Xml.XmlDocument();
			document.PreserveWhitespace = true;
			document.XmlResolver = resolver;
			try
			{
				document.Load(reader);
			}
			finally
			{
				reader.Close();
			}
			return new org.w3c.dom.Document(document);
		}
	}
}

namespace javax.xml.transform
{
	public interface Source
	{
	}

	public interface Result
	{
	}

	public class TransformerFactory : java.lang.Object
	{
		private TransformerFactory()
		{
		}

		public static TransformerFactory newInstance()
		{
			return new TransformerFactory();
		}

		public virtual Transformer newTransformer()
		{
			return new Transformer();
		}
	}

	// The identity transform: writes the DOM as Java's default transformer does, in UTF-8, with
	// the declaration <?xml version="1.0" encoding="UTF-8" standalone="no"?> and the nodes as
	// they are (no indentation added).
	public class Transformer : java.lang.Object
	{
		internal Transformer()
		{
		}

		public virtual void transform(Source xmlSource, Result outputTarget)
		{
			System.Xml.XmlNode node = ((javax.xml.transform.dom.DOMSource)xmlSource).node.node;
			System.IO.Stream output = ((javax.xml.transform.stream.StreamResult)outputTarget).outputStream.stream;
			byte[] declaration = System.Text.Encoding.ASCII.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"no\"?>");
			output.Write(declaration, 0, declaration.Length);
			System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
			settings.Encoding = new System.Text.UTF8Encoding(false);
			settings.OmitXmlDeclaration = true;
			settings.ConformanceLevel = System.Xml.ConformanceLevel.Auto;
			settings.NewLineHandling = System.Xml.NewLineHandling.Entitize;
			settings.CloseOutput = false;
			using (System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(output, settings))
			{
				if (node is System.Xml.XmlDocument)
				{
					// The Java DOM has no declaration node and no white space outside the root.
					foreach (System.Xml.XmlNode child in node.ChildNodes)
					{
						if (!(child is System.Xml.XmlDeclaration) && !(child is System.Xml.XmlWhitespace))
						{
							child.WriteTo(writer);
						}
					}
				}
				else
				{
					node.WriteTo(writer);
				}
			}
			output.Flush();
		}
	}
}

namespace javax.xml.transform.dom
{
	public class DOMSource : java.lang.Object, javax.xml.transform.Source
	{
		internal readonly org.w3c.dom.Node node;

		public DOMSource(org.w3c.dom.Node n)
		{
			node = n;
		}
	}
}

namespace javax.xml.transform.stream
{
	public class StreamResult : java.lang.Object, javax.xml.transform.Result
	{
		internal readonly java.io.OutputStream outputStream;

		public StreamResult(java.io.OutputStream outputStream)
		{
			this.outputStream = outputStream;
		}
	}
}
