/*
 * COM-visible serviced component whose PostToServer sends an XML payload to a web service by HTTP
 * POST and interprets the reply. The reply is expected to hold a CDATA section containing JSON,
 * which Json.NET converts into an XmlDocument so that its code and msg fields can be read with
 * XPath; code "0" means success. Failures are reported through the strError reference and
 * UDRP_Helpers.RaiseError instead of exceptions. HaveError separately treats an Error child of a
 * reply's root element as a failure. Instances are not pooled.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [ComClass("B63C589B-CD7C-4688-B99A-02A820423FEA", "B43AD53E-9F45-462c-B62B-4910D6222F76", "B63C589B-CD7C-4688-B99A-02A820423FEA")]
    [ClassInterface(ClassInterfaceType.None)]
    [Transaction(TransactionOption.NotSupported)]
    [Guid("B63C589B-CD7C-4688-B99A-02A820423FEA")]
    [ProgId("U860RM_Public.ClsWxOnLine")]
    public partial class ClsWxOnLine : ServicedComponent, ClsWxOnLine._ClsWxOnLine
    {
        /// <summary>
        /// COM registration identifiers matching the ComClass and Guid attributes; the class and
        /// events IDs share one GUID.
        /// </summary>
        public const string ClassId = "B63C589B-CD7C-4688-B99A-02A820423FEA";
        public const string InterfaceId = "B43AD53E-9F45-462c-B62B-4910D6222F76";
        public const string EventsId = "B63C589B-CD7C-4688-B99A-02A820423FEA";

        private const string ErrUnknown = "未知错误";

        private const string myUnhandledError = "U860RM_Public.ClsWxOnLine";

        private const string str_UF_RM_ID = "{968DED4A-FA3F-4dc3-8F7E-36422FF827D3}";

        public ClsWxOnLine()
        {
        }

        [ComVisible(true)]
        [Guid("B43AD53E-9F45-462c-B62B-4910D6222F76")]
        public interface _ClsWxOnLine
        {
            [DispId(1)]
            object CallWxOnLine(string UserInfo, string strHandID, string StrInXML, ref string StrOutXML, ref object ErrDesc);
            [DispId(2)]
            object PostToServer(string serviceUrl, string inXml, ref string strError);
        }

        #region _ClsWxOnLine Members

        /// <summary>
        /// Returns the raw response text, also when strError is set for a non-zero code or an
        /// unconvertible reply; if any step throws, PostToServerRet stays null.
        /// </summary>
        public object PostToServer(string serviceUrl, string inXml, ref string strError)
        {
            ProjectData.ClearProjectError();
            object PostToServerRet = default(object);
            byte[] xXmlToSend;
            System.Xml.XmlNode objResultNode;
            System.Xml.XmlDocument objResultDoc = default(System.Xml.XmlDocument);
            System.IO.StreamReader trImgResp;
            System.Net.HttpWebRequest xReq;
            System.IO.Stream requestStream, responseStream = default(System.IO.Stream);

            try
            {
                strError = "";

                xReq = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(serviceUrl);
                xReq.Method = "POST";
                xReq.ContentType = "text/xml";
                // Timeout is in milliseconds: 30 * 60 * 1000 = 1,800,000, thirty minutes.
                xReq.Timeout = 30 * 60 * 1000;

                requestStream = xReq.GetRequestStream();

                xXmlToSend = System.Text.Encoding.UTF8.GetBytes(inXml);
                requestStream.Write(xXmlToSend, 0, xXmlToSend.Length);
                requestStream.Close();

                responseStream = xReq.GetResponse().GetResponseStream();
                trImgResp = new System.IO.StreamReader(responseStream);
                var ret = trImgResp.ReadToEnd();

                var sr = new System.IO.StringReader(ret);
                System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(sr);
                // A null resolver keeps the reader from fetching external resources referenced by
                // the response.
                reader.XmlResolver = null;
                // Only the first CDATA section is parsed, as JSON converted into an XmlDocument; a
                // reply without CDATA leaves objResultDoc null.
                while (reader.Read())
                {
                    if (reader.NodeType == System.Xml.XmlNodeType.CDATA)
                    {
                        objResultDoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(reader.Value);
                        break;
                    }
                }
                reader.Close();
                reader = null;


                if (objResultDoc == null)
                {
                    strError = "U8EAI返回的结果无法转换为XML格式。";
                }
                else
                {
                    // //code searches the whole converted document; if it is absent the InnerText
                    // access throws and the catch path reports the error.
                    objResultNode = (System.Xml.XmlNode)objResultDoc.SelectSingleNode("//code");
                    if (objResultNode.InnerText == "0")
                    {
                        strError = "";
                    }
                    else
                    {
                        // Any code other than "0" is an error, and the msg element's text is
                        // appended to a fixed prefix in strError.
                        objResultNode = (System.Xml.XmlNode)objResultDoc.SelectSingleNode("//msg");
                        strError = "U8EAI返回错误：" + objResultNode.InnerText;
                    }
                }
                responseStream.Close();
                trImgResp.Close();
                PostToServerRet = ret;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                // Only the response stream is closed here; strError keeps an earlier message if
                // one was set, otherwise it takes the exception's description.
                if (responseStream != null)
                {
                    responseStream.Close();
                    responseStream = null;
                }

                if (Strings.Trim(strError) == "")
                    strError = Information.Err().Description;

                var myUnhandledError = U860RM_Public.ClsWxOnLine.myUnhandledError;
                var functionName = "PostToServer Function";
                UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);

                ProjectData.ClearProjectError();
            }
            return PostToServerRet;
        }

        /// <summary>
        /// Returns true with the Error element's text in strResult when the root element has an
        /// Error child, and false with strText echoed back otherwise. Empty input and unparseable
        /// XML both return true, with a fixed message or the exception description respectively,
        /// and are passed to RaiseError.
        /// </summary>
        private object HaveError(string strText, ref string strResult)
        {
            string strHelp = default(string);
            ProjectData.ClearProjectError();
            object HaveErrorRet = default(object);
            System.Xml.XmlElement objXMLDocEle;
            System.Xml.XmlNode objErrorNode;
            System.Xml.XmlDocument objXMLDoc;
            try
            {
                strResult = "";
                objXMLDoc = new System.Xml.XmlDocument();
                objXMLDoc.XmlResolver = null;
                if (string.IsNullOrEmpty(strText))
                {
                    strHelp = "返回结果格式不正确！";
                }
                else
                {
                    objXMLDoc.LoadXml(strText);
                    objXMLDocEle = objXMLDoc.DocumentElement;
                    objErrorNode = objXMLDocEle.SelectSingleNode("Error");
                    if (objErrorNode != null)
                    {
                        strResult = objErrorNode.InnerText;
                        HaveErrorRet = true;
                        return HaveErrorRet;
                    }

                    strResult = strText;
                    HaveErrorRet = false;
                    return HaveErrorRet;
                }

                // Reached only for empty input, so strHelp holds the format message here.
                HaveErrorRet = true;
                if (Strings.Trim(strHelp) == "")
                {
                    strResult = Information.Err().Description;
                }
                else
                    strResult = strHelp;

                var myUnhandledError = U860RM_Public.ClsWxOnLine.myUnhandledError;
                var functionName = "HaveError Function";
                UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                HaveErrorRet = true;
                if (Strings.Trim(strHelp) == "")
                {
                    strResult = Information.Err().Description;
                }
                else
                    strResult = strHelp;

                var myUnhandledError = U860RM_Public.ClsWxOnLine.myUnhandledError;
                var functionName = "HaveError Function";
                UDRP_Helpers.RaiseError(ref myUnhandledError, ref functionName);

                ProjectData.ClearProjectError();
            }

            return HaveErrorRet;
        }

        #endregion

        #region ObjectControl Implementation


        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false tells COM+ not to keep instances in an object pool after deactivation.
        /// </summary>
        protected override bool CanBePooled()
        {
            return false;
        }

        protected override void Deactivate()
        {
        }

        #endregion
    }
}
