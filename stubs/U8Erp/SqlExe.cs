// The ERP stand-in's EAI query (roottag SQLEXE): runs the document's <sql value="..."/> on its own
// database and answers the rows as a NewDataSet, which the head office reads (store stocks, the credit
// sale's state in EAI_TRACE, the e-invoice client ID and item code field).
using System.Data;
using System.Xml;

namespace U8ErpStandIn
{
    public class SqlExe : ErpHandler
    {
        public override bool Handles(ErpRequest request)
        {
            return request.IsEai("SQLEXE");
        }

        public override string Answer(ErpRequest request)
        {
            XmlElement sql = (XmlElement)request.Document.SelectSingleNode("sql");
            DataSet result = new DataSet("NewDataSet");
            result.Tables.Add(Erp.Query(sql.GetAttribute("value")));
            return string.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?><ufinterface sender=\"u8\" receiver=\"{0}\" roottag=\"SQLEXE\" proc=\"{1}\">{2}</ufinterface>",
                System.Security.SecurityElement.Escape(request.Document.GetAttribute("sender")), System.Security.SecurityElement.Escape(request.Proc), result.GetXml());
        }
    }
}
