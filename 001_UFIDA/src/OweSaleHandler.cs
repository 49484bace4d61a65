/*
 * Decrypts an incoming query, reads its fintType, AccountID and ExchangeID filter fields, and
 * passes the query to an IOweCustomerAgent chosen for the account. When an ExchangeID is given,
 * the 'retailreport' data item for that consumer is looked up first, and its id and log flag are
 * stored on BackSystemHelper before the agent runs. The type code selects credit lookup, relation
 * update or status query. Results come back either as the agent's own string or as Base64 text
 * inside a WebSeriveResult element.
 */
using System;
using System.Collections;
using System.Text;
using System.Data;
using System.Web;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataExchange;

public class OweSaleHandler : WebServiceHandlerBase
{
    static public Hashtable htXsltStyle = new Hashtable();
    public override string GetResult(string queryXml)
    {
        string result;
        string xml;
        string fintType;
        string accout;
        string ret = "";
        string exchangeID;

        // Decryption and the field reads sit outside the try, so a failure here leaves GetResult
        // as an exception rather than as an Error result.
        xml = DESCryptoServiceHelper.Decrypt(queryXml);
        Tracer.WriteLine(queryXml);
        Tracer.WriteLine(xml);
        fintType = XmlHelper.GetQueryFieldValue(xml, "fintType");
        accout = XmlHelper.GetQueryFieldValue(xml, "AccountID");
        exchangeID = XmlHelper.GetQueryFieldValue(xml, "ExchangeID");
        try
        {
            if (!string.IsNullOrEmpty(exchangeID))
            {
                // Single quotes in the exchange ID are doubled before it is placed in the SQL
                // literal.
                string sql = "SELECT id,logenabled FROM dataitem WITH(NOLOCK) WHERE dataconsumerid='"+ exchangeID.Replace("'", "''") +"' AND [name]='retailreport'";
                DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(DatabaseUtility.GetCDXSConnectionString(), sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    DataRow row = dt.Rows[0];
                    if (row["id"] != null && row["id"].ToString().Length > 0)
                    {
                        // An empty id keeps whatever OweDataItemID already held, and that value is
                        // then used for the logger below.
                        BackSystemHelper.OweDataItemID = row["id"].ToString();
                    }
                    BackSystemHelper.IsLogEnable = row["logenabled"].ToString();
                    // A DataItemLog is created only when the flag text is 'true' in any letter
                    // case.
                    if (BackSystemHelper.IsLogEnable.ToLower() == "true")
                    {
                        BackSystemHelper.DataLogger = new UFIDA.Retail.BackendSystem.DataItemLog(BackSystemHelper.OweDataItemID);
                    }
                }
            }

            IOweCustomerAgent agent = OweCustomerAgenFactory.GetOweCustomerAgent(accout);
            if (fintType == "0")//额度查询
            {
                // IsUpdate is false for both lookups (codes 0 and 2) and true only for the
                // relation update (code 1).
                agent.IsUpdate = false;
                result = agent.GetCreditValue(xml);
                return result;
            }
            else if (fintType == "1")//协同门店授权
            {
                Tracer.WriteLine(xml);
                agent.IsUpdate = true;
                result = agent.UpdateRelations(xml);
                return result;
            }
            else if (fintType == "2")//状态查询
            {
                agent.IsUpdate = false;
                // QueryStatus returns a numeric code and fills ret with a message through the ref
                // parameter.
                int code = agent.QueryStatus(xml, ref ret);
                result = string.Format("<Data ResultValue='{0}' Message='{1}'/>", code, ret);
                // The UTF-8 bytes of the Data element are Base64-encoded and wrapped in
                // WebSeriveResult.
                result = "<WebSeriveResult>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(result)) + "</WebSeriveResult>";
                return result;
            }
            // Any other fintType, including null when the field is absent, yields an empty string.
            return "";
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            // Failures in the lookup or the agent come back as the Base64 of the exception message
            // inside an Error element.
            result = "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
            return result;
        }
    }
}
