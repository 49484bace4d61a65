// The ERP stand-in's credit query (roottag salecredit, proc query): the credit a customer (cCusCode) and
// a department (cDepCode, the store's credit) have left, that is the credit line less what is owed
// (Customer / Department, less the open credit sales in CreditSale), as content/Customer and
// content/Department with code and value, which the head office's credit query reads.
using System.Data;
using System.Security;
using System.Xml;

namespace U8ErpStandIn
{
    public class SaleCredit : ErpHandler
    {
        public override bool Handles(ErpRequest request)
        {
            return request.IsEai("salecredit", "query");
        }

        public override string Answer(ErpRequest request)
        {
            XmlElement field = (XmlElement)request.Document.SelectSingleNode("credit/field");
            return string.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?><ufinterface sender=\"u8\" receiver=\"{0}\" roottag=\"salecredit\" proc=\"query\"><content>{1}{2}</content></ufinterface>",
                SecurityElement.Escape(request.Document.GetAttribute("sender")),
                Left("Customer", "SELECT c.cCusCode, c.iCusCreLine - ISNULL((SELECT SUM(s.iMoney - s.iPaid) FROM CreditSale s WHERE s.cCusCode = c.cCusCode), 0) FROM Customer c WHERE c.cCusCode = @p0", field.GetAttribute("cCusCode")),
                Left("Department", "SELECT d.cDepCode, d.iDepCreLine - ISNULL((SELECT SUM(s.iMoney - s.iPaid) FROM CreditSale s WHERE s.cDepCode = d.cDepCode), 0) FROM Department d WHERE d.cDepCode = @p0", field.GetAttribute("cDepCode")));
        }

        private static string Left(string name, string sql, string code)
        {
            DataTable table = Erp.Query(sql, code);
            if (table.Rows.Count == 0) return "";
            return string.Format("<{0} code=\"{1}\" value=\"{2}\"/>", name, SecurityElement.Escape(table.Rows[0][0].ToString()), table.Rows[0][1]);
        }
    }
}
