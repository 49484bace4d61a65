// Stand-in for the MSXML 4.0 COM library: the DOM document classes (DOMDocument, DOMDocumentClass,
// DOMDocument40), an XmlDocument underneath.
using System;
using System.IO;
using System.Xml;

namespace MSXML2
{
    /// <summary>
    /// Maps the MSXML document calls onto one System.Xml XmlDocument and records load failures in
    /// parseError instead of throwing. In this stub, async and validateOnParse are only stored.
    /// Loads always finish before returning and nothing is validated, unlike MSXML with those flags
    /// set.
    /// </summary>
    public class DOMDocument : DOMNode, IXMLDOMDocument2
    {
        readonly DOMParseError error = new DOMParseError { reason = "" };

        public DOMDocument() : this(new XmlDocument()) { }

        internal DOMDocument(XmlDocument document) : base(document)
        {
            async = true;
            validateOnParse = true;
        }

        XmlDocument Document { get { return (XmlDocument)node; } }

        public bool async { get; set; }
        public bool validateOnParse { get; set; }
        public bool resolveExternals { get; set; }

        public bool preserveWhiteSpace
        {
            get { return Document.PreserveWhitespace; }
            set { Document.PreserveWhitespace = value; }
        }

        public IXMLDOMParseError parseError { get { return error; } }

        public IXMLDOMElement documentElement
        {
            get { return (IXMLDOMElement)Wrap(Document.DocumentElement); }
            set
            {
                XmlNode root = Unwrap(value);
                if (root.OwnerDocument != Document) root = Document.ImportNode(root, true);
                if (Document.DocumentElement == null) Document.AppendChild(root);
                else Document.ReplaceChild(root, Document.DocumentElement);
            }
        }

        /// <summary>Loads the text; on a parse error the document is left empty and parseError tells why.</summary>
        public bool loadXML(string bstrXML)
        {
            return Load(() => Document.LoadXml(bstrXML ?? ""));
        }

        /// <summary>Loads a file (a path or URL) or a stream.</summary>
        public bool load(object xmlSource)
        {
            Stream stream = xmlSource as Stream;
            if (stream != null) return Load(() => Document.Load(stream));
            return Load(() => Document.Load(ToText(xmlSource)));
        }

        bool Load(Action load)
        {
            try
            {
                load();
                error.errorCode = 0;
                error.reason = "";
                error.line = 0;
                error.linepos = 0;
                return true;
            }
            catch (Exception ex)
            {
                Document.RemoveAll();
                XmlException xmlError = ex as XmlException;
                // Every failure gets this one code, and srcText is never set here. MSXML gives a
                // code for each kind of error and the text of the failing line.
                error.errorCode = unchecked((int)0xC00CE558);
                error.reason = ex.Message;
                error.line = xmlError == null ? 0 : xmlError.LineNumber;
                error.linepos = xmlError == null ? 0 : xmlError.LinePosition;
                return false;
            }
        }

        public void save(object destination)
        {
            Stream stream = destination as Stream;
            if (stream != null) Document.Save(stream);
            else Document.Save(ToText(destination));
        }

        public IXMLDOMElement createElement(string tagName)
        {
            return (IXMLDOMElement)Wrap(Document.CreateElement(tagName));
        }

        public IXMLDOMAttribute createAttribute(string name)
        {
            return (IXMLDOMAttribute)Wrap(Document.CreateAttribute(name));
        }

        public IXMLDOMText createTextNode(string data)
        {
            return (IXMLDOMText)Wrap(Document.CreateTextNode(data));
        }

        public IXMLDOMNode createProcessingInstruction(string target, string data)
        {
            // The data argument is ignored, so any encoding or standalone setting is lost, unlike
            // MSXML.
            if (target == "xml") return Wrap(Document.CreateXmlDeclaration("1.0", null, null));
            return Wrap(Document.CreateProcessingInstruction(target, data));
        }

        /// <summary>type is a DOMNodeType number or its name ("element", "attribute", "text").</summary>
        public IXMLDOMNode createNode(object type, string name, string namespaceURI)
        {
            DOMNodeType kind;
            string typeName = type as string;
            if (typeName != null && !char.IsDigit(typeName, 0))
            {
                switch (typeName.ToLowerInvariant())
                {
                    case "attribute": kind = DOMNodeType.NODE_ATTRIBUTE; break;
                    case "text": kind = DOMNodeType.NODE_TEXT; break;
                    case "cdatasection": kind = DOMNodeType.NODE_CDATA_SECTION; break;
                    case "comment": kind = DOMNodeType.NODE_COMMENT; break;
                    default: kind = DOMNodeType.NODE_ELEMENT; break;
                }
            }
            else
            {
                kind = (DOMNodeType)Convert.ToInt32(type);
            }
            string ns = namespaceURI ?? "";
            switch (kind)
            {
                case DOMNodeType.NODE_ATTRIBUTE: return Wrap(Document.CreateAttribute(name, ns));
                case DOMNodeType.NODE_TEXT: return Wrap(Document.CreateTextNode(""));
                case DOMNodeType.NODE_CDATA_SECTION: return Wrap(Document.CreateCDataSection(""));
                case DOMNodeType.NODE_COMMENT: return Wrap(Document.CreateComment(""));
                default: return Wrap(Document.CreateElement(name, ns));
            }
        }

        public IXMLDOMNodeList getElementsByTagName(string tagName)
        {
            return new DOMNodeList(Document.GetElementsByTagName(tagName).Cast());
        }

        /// <summary>SelectionLanguage, SelectionNamespaces and the like: queries are XPath here, so the values are only kept.</summary>
        public void setProperty(string name, object value)
        {
            properties[name] = value;
        }

        public object getProperty(string name)
        {
            object value;
            return properties.TryGetValue(name, out value) ? value : null;
        }

        readonly System.Collections.Generic.Dictionary<string, object> properties = new System.Collections.Generic.Dictionary<string, object>();
    }

    public class DOMDocumentClass : DOMDocument { }

    public class DOMDocument40 : DOMDocument { }

    public class DOMDocument40Class : DOMDocument40 { }
}
