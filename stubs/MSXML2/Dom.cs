// Stand-in for the MSXML 4.0 COM library (namespace MSXML2): the DOM types the program calls
// (DOMDocument, DOMDocument40, IXMLDOMNode/Element/Attribute/NodeList/NamedNodeMap), working on
// System.Xml. Members follow the COM names so that early- and late-bound callers find them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Xml;

namespace MSXML2
{
    /// <summary>
    /// Wraps System.Xml nodes in classes named after the MSXML interfaces. DOMNode.Wrap keeps one
    /// wrapper for each XmlNode in a weak table and picks the class by node type, and Unwrap goes
    /// back to the XmlNode, so every call works on the underlying System.Xml tree. Node lists and
    /// attribute maps hold the same XmlNodes and wrap each item as it is read.
    /// </summary>
    public enum DOMNodeType
    {
        NODE_INVALID = 0,
        NODE_ELEMENT = 1,
        NODE_ATTRIBUTE = 2,
        NODE_TEXT = 3,
        NODE_CDATA_SECTION = 4,
        NODE_ENTITY_REFERENCE = 5,
        NODE_ENTITY = 6,
        NODE_PROCESSING_INSTRUCTION = 7,
        NODE_COMMENT = 8,
        NODE_DOCUMENT = 9,
        NODE_DOCUMENT_TYPE = 10,
        NODE_DOCUMENT_FRAGMENT = 11,
        NODE_NOTATION = 12
    }

    public interface IXMLDOMNode
    {
        string nodeName { get; }
        object nodeValue { get; set; }
        DOMNodeType nodeType { get; }
        string nodeTypeString { get; }
        string baseName { get; }
        string prefix { get; }
        string namespaceURI { get; }
        IXMLDOMNode parentNode { get; }
        IXMLDOMNodeList childNodes { get; }
        IXMLDOMNode firstChild { get; }
        IXMLDOMNode lastChild { get; }
        IXMLDOMNode previousSibling { get; }
        IXMLDOMNode nextSibling { get; }
        IXMLDOMNamedNodeMap attributes { get; }
        IXMLDOMDocument ownerDocument { get; }
        string text { get; set; }
        string xml { get; }
        IXMLDOMNode insertBefore(IXMLDOMNode newChild, object refChild);
        IXMLDOMNode replaceChild(IXMLDOMNode newChild, IXMLDOMNode oldChild);
        IXMLDOMNode removeChild(IXMLDOMNode childNode);
        IXMLDOMNode appendChild(IXMLDOMNode newChild);
        bool hasChildNodes();
        IXMLDOMNode cloneNode(bool deep);
        IXMLDOMNodeList selectNodes(string queryString);
        IXMLDOMNode selectSingleNode(string queryString);
    }

    public interface IXMLDOMElement : IXMLDOMNode
    {
        string tagName { get; }
        object getAttribute(string name);
        void setAttribute(string name, object value);
        void removeAttribute(string name);
        IXMLDOMAttribute getAttributeNode(string name);
        IXMLDOMAttribute setAttributeNode(IXMLDOMAttribute DOMAttribute);
        IXMLDOMNodeList getElementsByTagName(string tagName);
    }

    public interface IXMLDOMAttribute : IXMLDOMNode
    {
        string name { get; }
        object value { get; set; }
    }

    public interface IXMLDOMText : IXMLDOMNode
    {
        string data { get; set; }
    }

    public interface IXMLDOMParseError
    {
        int errorCode { get; }
        string reason { get; }
        string srcText { get; }
        int line { get; }
        int linepos { get; }
    }

    public interface IXMLDOMDocument : IXMLDOMNode
    {
        IXMLDOMElement documentElement { get; set; }
        bool async { get; set; }
        bool preserveWhiteSpace { get; set; }
        bool validateOnParse { get; set; }
        bool resolveExternals { get; set; }
        IXMLDOMParseError parseError { get; }
        bool loadXML(string bstrXML);
        bool load(object xmlSource);
        void save(object destination);
        IXMLDOMElement createElement(string tagName);
        IXMLDOMAttribute createAttribute(string name);
        IXMLDOMText createTextNode(string data);
        IXMLDOMNode createNode(object type, string name, string namespaceURI);
        IXMLDOMNode createProcessingInstruction(string target, string data);
        IXMLDOMNodeList getElementsByTagName(string tagName);
    }

    public interface IXMLDOMDocument2 : IXMLDOMDocument
    {
        void setProperty(string name, object value);
        object getProperty(string name);
    }

    public interface IXMLDOMNodeList : IEnumerable
    {
        int length { get; }
        [IndexerName("Default")]
        IXMLDOMNode this[int index] { get; }
        IXMLDOMNode item(int index);
        IXMLDOMNode get_item(int index);
        IXMLDOMNode nextNode();
        void reset();
    }

    public interface IXMLDOMNamedNodeMap : IEnumerable
    {
        int length { get; }
        [IndexerName("Default")]
        IXMLDOMNode this[int index] { get; }
        IXMLDOMNode item(int index);
        IXMLDOMNode get_item(int index);
        IXMLDOMNode getNamedItem(string name);
        IXMLDOMNode setNamedItem(IXMLDOMNode newItem);
        IXMLDOMNode removeNamedItem(string name);
    }

    /// <summary>A DOM node: one wrapper for each System.Xml node, so that the same node gives the same object.</summary>
    public class DOMNode : IXMLDOMNode
    {
        static readonly ConditionalWeakTable<XmlNode, DOMNode> wrappers = new ConditionalWeakTable<XmlNode, DOMNode>();

        internal XmlNode node;

        internal DOMNode(XmlNode node)
        {
            this.node = node;
            if (node != null)
            {
                wrappers.Remove(node);
                wrappers.Add(node, this);
            }
        }

        internal static DOMNode Wrap(XmlNode node)
        {
            if (node == null) return null;
            DOMNode wrapper;
            if (wrappers.TryGetValue(node, out wrapper)) return wrapper;
            switch (node.NodeType)
            {
                case XmlNodeType.Element: return new DOMElement((XmlElement)node);
                case XmlNodeType.Attribute: return new DOMAttribute((XmlAttribute)node);
                case XmlNodeType.Text:
                case XmlNodeType.CDATA:
                case XmlNodeType.Whitespace:
                case XmlNodeType.SignificantWhitespace: return new DOMText(node);
                case XmlNodeType.Document: return new DOMDocument((XmlDocument)node);
                default: return new DOMNode(node);
            }
        }

        internal static XmlNode Unwrap(object value)
        {
            DOMNode wrapper = value as DOMNode;
            return wrapper == null ? null : wrapper.node;
        }

        /// <summary>Text of a value as a COM VARIANT turns into a string; Nothing and Null give "".</summary>
        internal static string ToText(object value)
        {
            if (value == null || value is DBNull) return "";
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(value);
        }

        XmlDocument Document
        {
            get { return node as XmlDocument ?? node.OwnerDocument; }
        }

        public string nodeName { get { return node.Name; } }
        public object nodeValue
        {
            get
            {
                switch (node.NodeType)
                {
                    case XmlNodeType.Element:
                    case XmlNodeType.Document:
                    case XmlNodeType.DocumentFragment:
                        return DBNull.Value;
                }
                return node.Value;
            }
            set { node.Value = ToText(value); }
        }
        public DOMNodeType nodeType
        {
            get
            {
                switch (node.NodeType)
                {
                    case XmlNodeType.Element: return DOMNodeType.NODE_ELEMENT;
                    case XmlNodeType.Attribute: return DOMNodeType.NODE_ATTRIBUTE;
                    case XmlNodeType.Text:
                    case XmlNodeType.Whitespace:
                    case XmlNodeType.SignificantWhitespace: return DOMNodeType.NODE_TEXT;
                    case XmlNodeType.CDATA: return DOMNodeType.NODE_CDATA_SECTION;
                    case XmlNodeType.ProcessingInstruction:
                    case XmlNodeType.XmlDeclaration: return DOMNodeType.NODE_PROCESSING_INSTRUCTION;
                    case XmlNodeType.Comment: return DOMNodeType.NODE_COMMENT;
                    case XmlNodeType.Document: return DOMNodeType.NODE_DOCUMENT;
                    case XmlNodeType.DocumentType: return DOMNodeType.NODE_DOCUMENT_TYPE;
                    case XmlNodeType.DocumentFragment: return DOMNodeType.NODE_DOCUMENT_FRAGMENT;
                }
                return DOMNodeType.NODE_INVALID;
            }
        }
        public string nodeTypeString
        {
            get
            {
                switch (nodeType)
                {
                    case DOMNodeType.NODE_ELEMENT: return "element";
                    case DOMNodeType.NODE_ATTRIBUTE: return "attribute";
                    case DOMNodeType.NODE_TEXT: return "text";
                    case DOMNodeType.NODE_CDATA_SECTION: return "cdatasection";
                    case DOMNodeType.NODE_PROCESSING_INSTRUCTION: return "processinginstruction";
                    case DOMNodeType.NODE_COMMENT: return "comment";
                    case DOMNodeType.NODE_DOCUMENT: return "document";
                }
                return node.NodeType.ToString().ToLowerInvariant();
            }
        }
        public string baseName { get { return node.LocalName; } }
        public string prefix { get { return node.Prefix; } }
        public string namespaceURI { get { return node.NamespaceURI; } }
        public IXMLDOMNode parentNode { get { return Wrap(node is XmlAttribute ? null : node.ParentNode); } }
        /// <summary>
        /// The list is a copy of the children taken at this call, unlike MSXML's live childNodes,
        /// so later inserts and removals do not show in it.
        /// </summary>
        public IXMLDOMNodeList childNodes { get { return new DOMNodeList(node.ChildNodes.Cast()); } }
        public IXMLDOMNode firstChild { get { return Wrap(node.FirstChild); } }
        public IXMLDOMNode lastChild { get { return Wrap(node.LastChild); } }
        public IXMLDOMNode previousSibling { get { return Wrap(node.PreviousSibling); } }
        public IXMLDOMNode nextSibling { get { return Wrap(node.NextSibling); } }
        public IXMLDOMNamedNodeMap attributes { get { return node.Attributes == null ? null : new DOMNamedNodeMap(node.Attributes); } }
        public IXMLDOMDocument ownerDocument { get { return node is XmlDocument ? null : (IXMLDOMDocument)Wrap(node.OwnerDocument); } }

        public string text
        {
            get { return node.InnerText; }
            set { node.InnerText = value; }
        }

        public string xml
        {
            get
            {
                if (node is XmlDocument)
                {
                    // The whole document, each top-level node on its own line, as MSXML writes it.
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        sb.Append(child.OuterXml).Append("\r\n");
                    }
                    return sb.ToString();
                }
                return node.OuterXml;
            }
        }

        /// <summary>Brings a node of another document into this one; MSXML moves such nodes.</summary>
        XmlNode Adopt(IXMLDOMNode child)
        {
            // Only the wrapper passed in is moved to the imported copy. Wrappers already held for
            // its descendants still point at the old, detached nodes, whereas in MSXML those
            // objects move with the subtree.
            DOMNode wrapper = (DOMNode)child;
            if (wrapper.node.OwnerDocument != Document && !(wrapper.node is XmlDocument))
            {
                XmlNode imported = Document.ImportNode(wrapper.node, true);
                if (wrapper.node.ParentNode != null) wrapper.node.ParentNode.RemoveChild(wrapper.node);
                wrapper.node = imported;
                wrappers.Remove(imported);
                wrappers.Add(imported, wrapper);
            }
            return wrapper.node;
        }

        public IXMLDOMNode insertBefore(IXMLDOMNode newChild, object refChild)
        {
            XmlNode reference = Unwrap(refChild);
            XmlNode added = Adopt(newChild);
            return Wrap(reference == null ? node.AppendChild(added) : node.InsertBefore(added, reference));
        }

        public IXMLDOMNode replaceChild(IXMLDOMNode newChild, IXMLDOMNode oldChild)
        {
            XmlNode added = Adopt(newChild);
            return Wrap(node.ReplaceChild(added, Unwrap(oldChild)));
        }

        public IXMLDOMNode removeChild(IXMLDOMNode childNode)
        {
            return Wrap(node.RemoveChild(Unwrap(childNode)));
        }

        public IXMLDOMNode appendChild(IXMLDOMNode newChild)
        {
            return Wrap(node.AppendChild(Adopt(newChild)));
        }

        public bool hasChildNodes()
        {
            return node.HasChildNodes;
        }

        public IXMLDOMNode cloneNode(bool deep)
        {
            return Wrap(node.CloneNode(deep));
        }

        public IXMLDOMNodeList selectNodes(string queryString)
        {
            // Queries run as System.Xml XPath with no namespace manager, so prefixes set through
            // SelectionNamespaces are not resolved here, unlike MSXML.
            return new DOMNodeList(node.SelectNodes(queryString).Cast());
        }

        public IXMLDOMNode selectSingleNode(string queryString)
        {
            return Wrap(node.SelectSingleNode(queryString));
        }
    }

    public class DOMElement : DOMNode, IXMLDOMElement
    {
        internal DOMElement(XmlElement element) : base(element) { }

        XmlElement Element { get { return (XmlElement)node; } }

        public string tagName { get { return node.Name; } }

        /// <summary>The attribute's text, or Null (DBNull) when the element has no such attribute.</summary>
        public object getAttribute(string name)
        {
            XmlAttribute attribute = Element.GetAttributeNode(name);
            return attribute == null ? (object)DBNull.Value : attribute.Value;
        }

        public void setAttribute(string name, object value)
        {
            Element.SetAttribute(name, ToText(value));
        }

        public void removeAttribute(string name)
        {
            Element.RemoveAttribute(name);
        }

        public IXMLDOMAttribute getAttributeNode(string name)
        {
            return (IXMLDOMAttribute)Wrap(Element.GetAttributeNode(name));
        }

        public IXMLDOMAttribute setAttributeNode(IXMLDOMAttribute DOMAttribute)
        {
            XmlAttribute attribute = (XmlAttribute)Unwrap(DOMAttribute);
            if (attribute.OwnerDocument != node.OwnerDocument)
            {
                attribute = (XmlAttribute)node.OwnerDocument.ImportNode(attribute, true);
            }
            return (IXMLDOMAttribute)Wrap(Element.SetAttributeNode(attribute));
        }

        public IXMLDOMNodeList getElementsByTagName(string tagName)
        {
            return new DOMNodeList(Element.GetElementsByTagName(tagName).Cast());
        }
    }

    public class DOMAttribute : DOMNode, IXMLDOMAttribute
    {
        internal DOMAttribute(XmlAttribute attribute) : base(attribute) { }

        public string name { get { return node.Name; } }

        public object value
        {
            get { return node.Value; }
            set { node.Value = ToText(value); }
        }
    }

    public class DOMText : DOMNode, IXMLDOMText
    {
        internal DOMText(XmlNode text) : base(text) { }

        public string data
        {
            get { return node.Value; }
            set { node.Value = value; }
        }
    }

    public class DOMParseError : IXMLDOMParseError
    {
        public int errorCode { get; internal set; }
        public string reason { get; internal set; }
        public string srcText { get; internal set; }
        public int line { get; internal set; }
        public int linepos { get; internal set; }
    }

    public class DOMNodeList : IXMLDOMNodeList
    {
        readonly List<XmlNode> nodes;
        int position;

        internal DOMNodeList(List<XmlNode> nodes)
        {
            this.nodes = nodes;
        }

        public int length { get { return nodes.Count; } }

        [IndexerName("Default")]
        public IXMLDOMNode this[int index] { get { return item(index); } }

        /// <summary>The node at index, or Nothing past the end.</summary>
        public IXMLDOMNode item(int index)
        {
            return index >= 0 && index < nodes.Count ? DOMNode.Wrap(nodes[index]) : null;
        }

        public IXMLDOMNode get_item(int index)
        {
            return item(index);
        }

        public IXMLDOMNode nextNode()
        {
            return position < nodes.Count ? DOMNode.Wrap(nodes[position++]) : null;
        }

        public void reset()
        {
            position = 0;
        }

        public IEnumerator GetEnumerator()
        {
            foreach (XmlNode node in nodes)
            {
                yield return DOMNode.Wrap(node);
            }
        }
    }

    public class DOMNamedNodeMap : IXMLDOMNamedNodeMap
    {
        readonly XmlAttributeCollection map;

        internal DOMNamedNodeMap(XmlAttributeCollection map)
        {
            this.map = map;
        }

        public int length { get { return map.Count; } }

        [IndexerName("Default")]
        public IXMLDOMNode this[int index] { get { return item(index); } }

        public IXMLDOMNode item(int index)
        {
            return index >= 0 && index < map.Count ? DOMNode.Wrap(map[index]) : null;
        }

        public IXMLDOMNode get_item(int index)
        {
            return item(index);
        }

        public IXMLDOMNode getNamedItem(string name)
        {
            return DOMNode.Wrap(map.GetNamedItem(name));
        }

        public IXMLDOMNode setNamedItem(IXMLDOMNode newItem)
        {
            return DOMNode.Wrap(map.SetNamedItem(DOMNode.Unwrap(newItem)));
        }

        public IXMLDOMNode removeNamedItem(string name)
        {
            return DOMNode.Wrap(map.RemoveNamedItem(name));
        }

        public IEnumerator GetEnumerator()
        {
            foreach (XmlNode node in map)
            {
                yield return DOMNode.Wrap(node);
            }
        }
    }

    static class NodeListExtensions
    {
        internal static List<XmlNode> Cast(this XmlNodeList list)
        {
            List<XmlNode> nodes = new List<XmlNode>(list.Count);
            foreach (XmlNode node in list)
            {
                nodes.Add(node);
            }
            return nodes;
        }
    }
}
