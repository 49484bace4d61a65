/*
 * Static helpers used across the program: Win32 and native-library imports, helpers that store a
 * field's data in a "Value" attribute of the first matching descendant element, date fallback
 * parsing, root-attribute extraction and a reversible string encoding. The XML helpers come in two
 * flavours: late-bound ones that work on MSXML DOM objects passed as object, and ones working on
 * System.Xml XmlElement. Every tag-name lookup takes index 0 of the result, so elements with the
 * same name after the first are ignored. EnPassWord and DiPassWord pair through a trailing \x3
 * marker, so each returns input already in its target form unchanged.
 */
using System;
using System.Runtime.InteropServices;
using MSXML2;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Xml;

namespace U860RM_Public
{
    internal static class Comm
    {
        /// <summary>
        /// Sequential layout keeps the eight 16-bit fields in the order the Win32 SYSTEMTIME
        /// structure expects, so GetSystemTime can fill it directly by reference.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SYSTEMTIME
        {
            public short wYear;
            public short wMonth;
            public short wDayOfWeek;
            public short wDay;
            public short wHour;
            public short wMinute;
            public short wSecond;
            public short wMilliseconds;
        }

        [DllImport("kernel32", EntryPoint = "GetSystemTime", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        public static extern void GetSystemTime(ref SYSTEMTIME lpSystemTime);

        /// <summary>
        /// VBByRefStr lets the native routine write its output into the caller's preallocated
        /// string; DiPassWord passes a 512-character buffer as cTar and reads back up to the first
        /// NUL.
        /// </summary>
        [DllImport("SecuComm.dll", EntryPoint = "CommDecode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        public static extern bool CommDecode([MarshalAs(UnmanagedType.VBByRefStr)] ref string cSrc, [MarshalAs(UnmanagedType.VBByRefStr)] ref string cTar);

        /// <summary>
        /// Counterpart of CommDecode with the same buffer contract, used by EnPassWord.
        /// </summary>
        [DllImport("SecuComm.dll", EntryPoint = "CommEncode", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        public static extern bool CommEncode([MarshalAs(UnmanagedType.VBByRefStr)] ref string cSrc, [MarshalAs(UnmanagedType.VBByRefStr)] ref string cTar);

        /// <summary>
        /// Stores sAttrValue in the Value attribute of the first descendant element named sNodename
        /// and returns that element; returns null, leaving the tree unchanged, when objXmlDoc is
        /// null or has no such descendant.
        /// </summary>
        public static XmlElement setNodeValue(ref XmlElement objXmlDoc, string sNodename, string sAttrValue)
        {
            XmlElement setNodeValueRet = null;

            if (objXmlDoc == null)
                return setNodeValueRet;

            var selectedNodes = objXmlDoc.GetElementsByTagName(sNodename);
            var nodeCount = selectedNodes.Count;
            XmlElement objNode = (nodeCount > 0) ? (XmlElement)selectedNodes[0] : null;

            if (objNode == null)
                return setNodeValueRet;

            objNode.SetAttribute("Value", sAttrValue);
            setNodeValueRet = objNode;
            return setNodeValueRet;
        }

        public static object setXMLNodeValue(ref object PNode, ref object NodeName, ref object varValue)
        {
            object setXMLNodeValueRet = default(object);
            IXMLDOMElement objNode;
            // Late-bound getElementsByTagName on PNode followed by item 0, so PNode may be any
            // MSXML node exposing that method; the result is cast to IXMLDOMElement.
            objNode = (IXMLDOMElement)NewLateBinding.LateIndexGet(NewLateBinding.LateGet(PNode, null, "getElementsByTagName", new object[] { NodeName }, null, null, null), new object[] { 0 }, null);

            if (objNode == null)
                return setXMLNodeValueRet;

            // A DBNull value sets the attribute named after the node to an empty string; any other
            // value is converted to a string, trimmed and written to Value, e.g. "  12 " is stored
            // as "12".
            if (Information.IsDBNull(varValue))
            {
                objNode.setAttribute(Conversions.ToString(NodeName), "");
            }
            else
            {
                objNode.setAttribute("Value", Strings.Trim(Conversions.ToString(varValue)));
            }
            setXMLNodeValueRet = objNode;
            return setXMLNodeValueRet;
        }

        /// <summary>
        /// Reads the Value attribute of the first descendant named NodeName on an MSXML node,
        /// returning an empty string when no such element exists.
        /// </summary>
        public static object getNodeValue(ref object PNode, ref object NodeName)
        {
            object getNodeValueRet = default(object);
            IXMLDOMElement objNode;
            objNode = (IXMLDOMElement)NewLateBinding.LateIndexGet(NewLateBinding.LateGet(PNode, null, "getElementsByTagName", new object[] { NodeName }, null, null, null), new object[] { 0 }, null);
            if (objNode == null)
            {
                getNodeValueRet = "";
            }
            else
            {
                getNodeValueRet = objNode.getAttribute("Value");
            }
            return getNodeValueRet;
        }

        /// <summary>
        /// Writes the trimmed varValue to the Value attribute of PNode's first descendant named
        /// NodeName. When none exists and bCanAdd is true, a new element is created through objXML,
        /// which must own PNode for AppendChild to accept it, and appended as PNode's last child;
        /// with bCanAdd false nothing changes and null is returned.
        /// </summary>
        public static XmlNode SetXMLNodeValue_Net(ref XmlDocument objXML, ref XmlElement PNode, string NodeName, string varValue, bool bCanAdd = false)
        {
            XmlElement objNode;
            XmlNode SetXMLNodeValue_NetRet = null;
            var selectedNodes = PNode.GetElementsByTagName(NodeName);
            var nodeCount = selectedNodes.Count;
            objNode = (nodeCount > 0) ? (XmlElement)(selectedNodes[0]) : null;
            if (objNode == null)
            {
                if (bCanAdd)
                {
                    objNode = objXML.CreateElement(NodeName);
                    objNode.SetAttribute("Value", Strings.Trim(varValue));
                    PNode.AppendChild(objNode);
                    SetXMLNodeValue_NetRet = objNode;
                }
            }
            else
            {
                if (Information.IsDBNull(varValue))
                {
                    objNode.SetAttribute(NodeName, "");
                }
                else
                {
                    objNode.SetAttribute("Value", Strings.Trim(varValue));
                }
                SetXMLNodeValue_NetRet = objNode;
            }
            return SetXMLNodeValue_NetRet;
        }

        /// <summary>
        /// System.Xml twin of the late-bound getNodeValue: an empty string when no descendant
        /// matches, otherwise the Value attribute, which GetAttribute returns as an empty string if
        /// the element lacks it.
        /// </summary>
        public static object getNodeValue(ref XmlElement PNode, string sNodename)
        {
            object getNodeValueRet = default(object);
            var selectedNodes = PNode.GetElementsByTagName(sNodename);
            var nodeCount = selectedNodes.Count;
            XmlElement objNode = (nodeCount > 0) ? (XmlElement)(selectedNodes[0]) : null;
            if (objNode == null)
            {
                getNodeValueRet = "";
            }
            else
            {
                getNodeValueRet = objNode.GetAttribute("Value");
            }
            return getNodeValueRet;
        }

        /// <summary>
        /// Returns varDefault unless the element exists and actually carries strAttrName.
        /// GetNamedItem is checked first because GetAttribute alone returns an empty string for a
        /// missing attribute, which would hide the default; an attribute present with an empty
        /// value yields "", not the default.
        /// </summary>
        public static object GetXmlElementAttrValue(ref XmlElement objXmlElement, string strAttrName, object varDefault)
        {
            object GetXmlElementAttrValueRet = varDefault;

            if (objXmlElement == null)
                return GetXmlElementAttrValueRet;

            var objXmlAttr = objXmlElement.Attributes;

            if (objXmlAttr == null)
                return GetXmlElementAttrValueRet;

            var namedItem = objXmlAttr.GetNamedItem(strAttrName);
            if (namedItem != null)
            {
                GetXmlElementAttrValueRet = objXmlElement.GetAttribute(strAttrName);
            }

            return GetXmlElementAttrValueRet;
        }

        /// <summary>
        /// Removes the first descendant named NodeName by a late-bound removeChild on PNode;
        /// returns "" when nothing matched and null after a removal.
        /// </summary>
        public static object RemoveNode(ref object PNode, ref object NodeName)
        {
            object RemoveNodeRet = default(object);

            IXMLDOMElement objNode;
            objNode = (IXMLDOMElement)NewLateBinding.LateIndexGet(NewLateBinding.LateGet(PNode, null, "getElementsByTagName", new object[] { NodeName }, null, null, null), new object[] { 0 }, null);
            if (objNode == null)
            {
                RemoveNodeRet = "";
            }
            else
            {
                NewLateBinding.LateCall(PNode, null, "removeChild", new object[] { objNode }, null, null, null, true);
            }
            return RemoveNodeRet;
        }

        /// <summary>
        /// Late-bound setAttribute on any node object passed as object. DBNull sets the attribute
        /// to an empty string, other values are converted and trimmed, and the node itself is
        /// returned.
        /// </summary>
        public static object setNodeAttribute(ref object tnode, ref object name, ref object value)
        {
            object setNodeAttributeRet = null;
            if (Information.IsDBNull(value))
            {
                NewLateBinding.LateCall(tnode, null, "setAttribute", new object[] { name, "" }, null, null, new bool[] { true, false }, true);
            }
            else
            {
                NewLateBinding.LateCall(tnode, null, "setAttribute", new object[] { name, Strings.Trim(Conversions.ToString(value)) }, null, null, new bool[] { true, false }, true);
            }
            setNodeAttributeRet = tnode;
            return setNodeAttributeRet;
        }

        /// <summary>
        /// Works like SetXMLNodeValue_Net with adding enabled: creates and appends the element
        /// under PNode when no descendant named NodeName exists, otherwise updates the first one.
        /// </summary>
        public static object InsertNode(ref XmlDocument objXML, ref XmlElement PNode, ref object NodeName, ref object varValue)
        {
            object InsertNodeRet = default(object);
            var selectedNodes = PNode.GetElementsByTagName(Conversions.ToString(NodeName));
            var nodeCount = selectedNodes.Count;
            XmlElement objNode = (nodeCount > 0) ? (XmlElement)(selectedNodes[0]) : null;
            if (objNode == null)
            {
                objNode = objXML.CreateElement(Conversions.ToString(NodeName));
                objNode.SetAttribute("Value", Strings.Trim(Conversions.ToString(varValue)));
                PNode.AppendChild(objNode);
            }
            else
            {
                if (Information.IsDBNull(varValue))
                {
                    objNode.SetAttribute(Conversions.ToString(NodeName), "");
                }
                else
                {
                    objNode.SetAttribute("Value", Strings.Trim(Conversions.ToString(varValue)));
                }
            }
            return InsertNodeRet;
        }

        /// <summary>
        /// Maps an empty string, DBNull or anything IsDate rejects to 1900-01-01, so the result is
        /// always a Date; e.g. "abc" and "" both yield 1900-01-01, while a valid date string is
        /// converted as is.
        /// </summary>
        public static object ConvertToDate(ref object inputDateStr)
        {
            object ConvertToDateRet = default(object);
            if (Operators.ConditionalCompareObjectEqual(inputDateStr, "", false))
            {
                ConvertToDateRet = Conversions.ToDate("1900-01-01");
            }
            else if (Information.IsDBNull(inputDateStr))
            {
                ConvertToDateRet = Conversions.ToDate("1900-01-01");
            }
            else if (!Information.IsDate(inputDateStr))
            {
                ConvertToDateRet = Conversions.ToDate("1900-01-01");
            }
            else
            {
                ConvertToDateRet = Conversions.ToDate(inputDateStr);
            }
            return ConvertToDateRet;
        }

        /// <summary>
        /// Parses strXML with MSXML and returns the attribute named xNode on the root element;
        /// errors are reported through strErr rather than thrown, so callers must check strErr for
        /// a non-empty value.
        /// </summary>
        public static string xm_getAttribute(string strXML, ref string xNode, ref string strErr)
        {
            ProjectData.ClearProjectError();
            string xm_getAttributeRet = default(string);
            DOMDocument doc;
            IXMLDOMElement doce;
            string ret;
            try
            {
                strErr = "";
                doc = new DOMDocumentClass();
                // External definitions are not resolved while loading, so parsing depends only on
                // the passed string.
                doc.resolveExternals = false;
                if (!doc.loadXML(strXML))
                {
                    strErr = "输入的XML格式用户信息字符串不正确";
                }
                else
                {
                    doce = doc.documentElement;
                    // IIf evaluates both branches, so getAttribute runs twice; a DBNull result
                    // becomes an empty string.
                    ret = Conversions.ToString(Interaction.IIf(Information.IsDBNull((doce.getAttribute(xNode))), "", (doce.getAttribute(xNode))));
                    doc = null;
                    doce = null;
                    xm_getAttributeRet = ret;
                    return xm_getAttributeRet;
                }

                // Reached only when loadXML failed; strErr already holds the format message, so
                // the else branch replaces it with the general message and "" is returned.
                if (Strings.Trim(strErr) == "")
                {
                    strErr = Information.Err().Description;

                    var myUnhandledError = UDRP_Helpers.myUnhandledError;
                    var functionName = "xm_getAttribute Function";
                    UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);
                }
                else
                    strErr = "获取机构信息错误或未知系统错误，请重新登陆连接。";
                doc = null;
                doce = null;
                xm_getAttributeRet = "";

                return xm_getAttributeRet;
            }
            catch (Exception exc)
            {
                // Any exception while loading or reading lands here; strErr was cleared at the
                // start, so unless it was set it takes the exception's description and the error
                // is reported through UDRP_Helpers.RaiseError, with the return value left as "".
                ProjectData.SetProjectError(exc);
                if (Strings.Trim(strErr) == "")
                {
                    strErr = Information.Err().Description;

                    var myUnhandledError = UDRP_Helpers.myUnhandledError;
                    var functionName = "xm_getAttribute Function";
                    UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);
                }
                else
                    strErr = "获取机构信息错误或未知系统错误，请重新登陆连接。";
                doc = null;
                doce = null;
                xm_getAttributeRet = "";

                ProjectData.ClearProjectError();
            }
            return xm_getAttributeRet;
        }

        /// <summary>
        /// Overload that discards the error text, so a failure shows only as an empty return value.
        /// </summary>
        public static string xm_getAttribute(string strXML, ref string xNode)
        {
            ProjectData.ClearProjectError();
            string xm_getAttributeRet = default(string);
            try
            {
                string strErr = "";
                xm_getAttributeRet = xm_getAttribute(strXML, ref xNode, ref strErr);
                return xm_getAttributeRet;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                ProjectData.ClearProjectError();
            }
            return xm_getAttributeRet;
        }

        /// <summary>
        /// Wraps the value in single quotes, e.g. abc becomes 'abc'.
        /// </summary>
        public static string FormatField(ref string strField)
        {
            ProjectData.ClearProjectError();
            string FormatFieldRet = null;
            try
            {
                FormatFieldRet = string.Concat("'", strField, "'");
                return FormatFieldRet;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                ProjectData.ClearProjectError();
            }
            return FormatFieldRet;
        }

        /// <summary>
        /// Decodes only a string ending in the \x3 marker that EnPassWord appends; any other input
        /// is returned unchanged.
        /// </summary>
        public static string DiPassWord(string sSrc)
        {
            string DiPassWordRet = null;
            Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString cTar = new Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(512);
            if (Operators.CompareString(Strings.Right(sSrc, 1), "\x3", false) == 0)
            {
                // Drops the marker, trims, and NUL-terminates the input for the native routine.
                sSrc = Strings.Trim(Strings.Left(sSrc, Strings.Len(sSrc) - 1)) + "\0";
                var xx = cTar;
                var strReceived = xx.Value;
                CommDecode(ref sSrc, ref strReceived);
                xx.Value = strReceived;
                // The native call fills the 512-character buffer; only the text before the first
                // NUL is returned.
                DiPassWordRet = Strings.Left(cTar.Value, Strings.InStr(1, cTar.Value, "\0", CompareMethod.Binary) - 1);
            }
            else
            {
                DiPassWordRet = sSrc;
            }
            return DiPassWordRet;
        }

        /// <summary>
        /// Encodes only input that does not already end in \x3 and appends \x3 to the result, so
        /// calling it twice encodes once and DiPassWord can recognise the output.
        /// </summary>
        public static string EnPassWord(string sSrc)
        {
            string EnPassWordRet = null;
            Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString cTar = new Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(512);
            if (Operators.CompareString(Strings.Right(sSrc, 1), "\x3", false) != 0)
            {
                // Same NUL termination and 512-character output buffer contract as DiPassWord.
                sSrc = Strings.Trim(sSrc) + "\0";
                var xx = cTar;
                var strReceived = xx.Value;
                CommEncode(ref sSrc, ref strReceived);
                xx.Value = strReceived;
                EnPassWordRet = Strings.Left(cTar.Value, Strings.InStr(1, cTar.Value, "\0", CompareMethod.Binary) - 1);
                EnPassWordRet = EnPassWordRet + "\x3";
            }
            else
            {
                EnPassWordRet = sSrc;
            }
            return EnPassWordRet;
        }
    }
}
