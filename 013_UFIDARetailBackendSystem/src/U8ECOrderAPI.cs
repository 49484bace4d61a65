/*
 * Marks e-commerce O2O orders as processed through the U8 EAI interface, building on U8EaiAPI.
 * DoModifyFlag reads a result document and collects the header/autoid of each child of its root.
 * It then appends one eb_o2o_update block per id, with o2o_status 1, to a caller-supplied flag
 * document and posts it to ServerName. Both XML payloads are written to the event log with the
 * access token masked. ServerName has to be set before DoModifyFlag posts.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml;


namespace UFIDA.Retail.BackendSystem
{
    public class U8ECOrderAPI : U8EaiAPI
    {
        /// <summary>
        /// Query template whose positional placeholders are {0} sender, {1} proc, {2} timestamp,
        /// {3} dynamicdate, {4} warehouse code, {5} store code and {6} access token.
        /// </summary>
        public const string C_EAI_INTERFACE_CONDITIONQUERY_ECORDER =
                                @"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface roottag='eb_trade_o2o' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='{1}' timestamp='{2}' dynamicdate='{3}'  from_account='lsfx'  accesss_token='{6}'> 
                                <eb_trade_o2o> 
                                <field starttime='' endtime='' receiver_name='' receiver_mobile='' tid='' buyer_nick='' cinvcode='' autoid='' cwhcode='{4}' cstorecode='{5}'/> 
                                </eb_trade_o2o> 
                                </ufinterface>";

        /// <summary>
        /// Update template with an empty root, so eb_o2o_update blocks can be appended directly
        /// under its root element.
        /// </summary>
        public const string C_EAI_INTERFACE_CONDITIONQUERY_ECORDERUPDATE =
                                @"<?xml version='1.0' encoding='utf-8'?> 
                                <ufinterface roottag='eb_o2o_update' paginate='0' source='RM' billtype='' docid='' receiver='u8' codeexchanged='' exportneedexch='' version='2.0' family='电商订单中心' sender='{0}' proc='Add' dynamicdate='{1}'  from_account='lsfx'  accesss_token='{2}'> 
                                    
                                </ufinterface>";

        private string s =
            @"<ufinterface roottag='eb_o2o_update' billtype='' docid='' receiver='' sender='' proc='' codeexchanged='' exportneedexch='' version='2.0'>    <eb_o2o_update>      <header>     <outid />    <autoid />    <o2o_status />  </header>     </eb_o2o_update>  </ufinterface>";

        private string serverName;
        public string ServerName
        {

            get
            {
                return serverName;
            }
            set
            {
                serverName = value;
            }
        }


        /// <summary>
        /// Every child of outXmlData's root needs a header/autoid node, or SelectSingleNode returns
        /// null and InnerText throws. For example, children with autoid 7 and 9 produce two
        /// appended update blocks. Any error from PostToServer is returned only through strError.
        /// </summary>
        public bool DoModifyFlag(string outXmlData, ref string strFlagXml, string strDataItemName, ref string strError)
        {
            bool boolResult = false;

            XmlDocument xmlDocResult = new XmlDocument();
            xmlDocResult.LoadXml(outXmlData);
            XmlElement xeBodyNode = xmlDocResult.DocumentElement;

            List<string> strSucceedfulIds = new List<string>();

            foreach (XmlNode node in xeBodyNode.ChildNodes)
            {
                var xmlnode = node as XmlElement;
                var idnode = node.SelectSingleNode("header/autoid");
                strSucceedfulIds.Add(idnode.InnerText);
            }



            // With no ids, nothing is logged or posted, strFlagXml is left unchanged and the
            // method returns false.
            if (strSucceedfulIds.Count > 0)
            {
                EventLog.WriteEntry("ex", HideAccessToken(strFlagXml));
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.LoadXml(strFlagXml);

                foreach (string id in strSucceedfulIds)
                {
                    var eboo = xmldoc.CreateElement("eb_o2o_update");
                    var header = xmldoc.CreateElement("header");

                    var outid = xmldoc.CreateElement("outid");
                    var autoid = xmldoc.CreateElement("autoid");
                    autoid.InnerText = id;
                    var o2o_status = xmldoc.CreateElement("o2o_status");
                    o2o_status.InnerText = "1";

                    header.AppendChild(outid);
                    header.AppendChild(autoid);
                    header.AppendChild(o2o_status);

                    eboo.AppendChild(header);
                    xmldoc.DocumentElement.AppendChild(eboo);
                }
             
                EventLog.WriteEntry("ex", HideAccessToken(xmldoc.OuterXml));
                // The caller gets back, through the ref parameter, exactly the XML that is posted.
                strFlagXml = xmldoc.OuterXml;
                this.PostToServer(ServerName, strFlagXml, out strError);
                // True means a post was attempted, not that it succeeded; strError must be checked
                // separately.
                boolResult = true;
            }

            return boolResult;
        }

        /// <summary>
        /// Replaces the root's accesss_token attribute value with "***". If the input cannot be
        /// parsed, it returns an empty string, so the raw text is never logged.
        /// </summary>
        private static string HideAccessToken(string xml)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(xml);
                if (doc.DocumentElement != null && doc.DocumentElement.HasAttribute("accesss_token"))
                {
                    doc.DocumentElement.SetAttribute("accesss_token", "***");
                }
                return doc.OuterXml;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }




    }
}
