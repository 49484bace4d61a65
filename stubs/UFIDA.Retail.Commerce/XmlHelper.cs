// Part of the stand-in for the ERP back system's voucher posting (NC): the posting message built from a voucher's data set.
using System.Data;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.Commerce
{
    /// <summary>
    /// 单据数据集与 ERP 过账报文之间的转换：&lt;Vouch TemplateID=""&gt;数据集（含架构）&lt;/Vouch&gt;
    /// </summary>
    public class XmlHelper
    {
        private static readonly XmlHelper instance = new XmlHelper();

        private XmlHelper()
        {
        }

        public static XmlHelper Instance
        {
            get { return instance; }
        }

        /// <summary>
        /// 单据数据集（连同行状态）转为报文
        /// </summary>
        public string GetXmlFromDataSet(DataSet ds, string templateID)
        {
            StringWriter writer = new StringWriter();
            ds.WriteXml(writer, XmlWriteMode.DiffGram);
            StringWriter schema = new StringWriter();
            ds.WriteXmlSchema(schema);
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("Vouch");
            root.SetAttribute("TemplateID", templateID);
            XmlElement schemaNode = doc.CreateElement("Schema");
            schemaNode.InnerText = schema.ToString();
            XmlElement dataNode = doc.CreateElement("Data");
            dataNode.InnerText = writer.ToString();
            root.AppendChild(schemaNode);
            root.AppendChild(dataNode);
            doc.AppendChild(root);
            return doc.OuterXml;
        }

        /// <summary>
        /// 报文还原为数据集
        /// </summary>
        public DataSet GetDataSetFromXml(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            DataSet ds = new DataSet();
            ds.ReadXmlSchema(new StringReader(doc.DocumentElement.SelectSingleNode("Schema").InnerText));
            ds.ReadXml(new StringReader(doc.DocumentElement.SelectSingleNode("Data").InnerText), XmlReadMode.DiffGram);
            return ds;
        }
    }
}
