// Stand-in for org.w3c.dom (IKVM.OpenJDK.XML.API): Node, Document, Element, Text and NodeList as
// wrappers over System.Xml's XmlNode, with the members 008 calls.
namespace org.w3c.dom
{
	public class Node : java.lang.Object
	{
		internal readonly System.Xml.XmlNode node;

		internal Node(System.Xml.XmlNode node)
		{
			this.node = node;
		}

		// The wrapper of the matching DOM type, or null for null.
		internal static Node wrap(System.Xml.XmlNode node)
		{
			if (node == null)
			{
				return null;
			}
			if (node is System.Xml.XmlDocument)
			{
				return new Document((System.Xml.XmlDocument)node);
			}
			if (node is System.Xml.XmlElement)
			{
				return new Element((System.Xml.XmlElement)node);
			}
			if (node is System.Xml.XmlText)
			{
				return new Text((System.Xml.XmlText)node);
			}
			return new Node(node);
		}

		public virtual Node appendChild(Node newChild)
		{
			return wrap(node.AppendChild(newChild.node));
		}

		public virtual string getNodeName()
		{
			return node.Name;
		}
	}

	public class Document : Node
	{
		internal Document(System.Xml.XmlDocument document) : base(document)
		{
		}

		public virtual Element getDocumentElement()
		{
			return (Element)wrap(((System.Xml.XmlDocument)node).DocumentElement);
		}

		// Java's createElement makes a plain name ("ext:UBLExtension") whose prefix is bound when
		// the document is written out and read again, through the declarations in scope. System.Xml
		// binds it when the element is made, so the prefix takes the namespace that the document
		// element declares for it.
		public virtual Element createElement(string tagName)
		{
			System.Xml.XmlDocument document = (System.Xml.XmlDocument)node;
			int colon = tagName.IndexOf(':');
			string prefix = colon < 0 ? "" : tagName.Substring(0, colon);
			string namespaceURI = document.DocumentElement == null ? "" : document.DocumentElement.GetNamespaceOfPrefix(prefix);
			return new Element(document.CreateElement(tagName, namespaceURI));
		}

		public virtual Text createTextNode(string data)
		{
			return new Text(((System.Xml.XmlDocument)node).CreateTextNode(data));
		}
	}

	public class Element : Node
	{
		internal Element(System.Xml.XmlElement element) : base(element)
		{
		}

		public virtual void setAttribute(string name, string value)
		{
			((System.Xml.XmlElement)node).SetAttribute(name, value);
		}

		// Matches the qualified name ("ds:Signature"), or every element for "*".
		public virtual NodeList getElementsByTagName(string name)
		{
			return new NodeList(((System.Xml.XmlElement)node).GetElementsByTagName(name));
		}
	}

	public class Text : Node
	{
		internal Text(System.Xml.XmlText text) : base(text)
		{
		}
	}

	public class NodeList : java.lang.Object
	{
		private readonly System.Xml.XmlNodeList list;

		internal NodeList(System.Xml.XmlNodeList list)
		{
			this.list = list;
		}

		// Null past the end, as in Java.
		public virtual Node item(int index)
		{
			return index < 0 || index >= list.Count ? null : Node.wrap(list[index]);
		}
	}
}
