/*
 * Builds and runs a stock query for one warehouse against a remote import.asp endpoint, acting as
 * the concrete agent behind GetResult. CreateQueryXml looks up the warehouse and organization
 * codes and gets an access token. It then wraps a grouped SQL SELECT over current stock in a
 * ufinterface envelope, adding Items and ItemTypes filters when they are given. GetResultXml reads
 * the server address from connparam and posts the envelope. GetResultXmlForU8 then loads the
 * returned NewDataSet, maps each item code back to a local ID, and serializes the data to bytes.
 * Failures set ErrorMessage and return null.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using UFIDA.Retail.Utility;
using System.IO;
using System.Xml.Serialization;
using System.Security;

/// <summary>
///U8RequireStocksBackSystemAgent请求U8的库存并传回成xml的方法
/// </summary>
public class U8SCMRequireStocksBackSystemAgent : RequireStocksBackSystemAgent
{
    public U8SCMRequireStocksBackSystemAgent()
    { }

    public override string GetServiceIP()
    {
        string sSql = @"select value from connparam where id='8C6729EA-B9BF-42B6-AB28-35851B3648D4' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sSql, false);
    }
    public override string CreateQueryXml()
    {
        string sSql = string.Format("SELECT fchrWhCode FROM warehouse WHERE fchrWareHouseID='{0}'", EscapeSql(Warehouse));
        // The query filters on the warehouse code, not the warehouse ID.
        string strWareHouse = DatabaseUtility.ExecuteScalar(sSql);

        sSql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", EscapeSql(OrgID));
        // The organization code for the account becomes the sender attribute of the envelope.
        string sOrgID = DatabaseUtility.ExecuteScalar(sSql);

        //取得token
        string ssToken = U8BackSystemAgent.getU8Token();

        StringBuilder sXmlSent = new StringBuilder();
        sXmlSent.AppendFormat("<ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n'  from_account='lsfx' accesss_token='{1}'>", sOrgID, ssToken);

        // Each quantity is net of stopped stock and converted by the inventory group type. Type 1
        // divides by the shop unit's ichangrate. Type 2 uses iquantity when the shop unit is the
        // main unit, and inum otherwise. Type 0, or no shop unit, uses iquantity. Example: group 1
        // with 120 in stock, 20 stopped and a rate of 10 gives 10.
        sXmlSent.AppendFormat("<sql value=\"SELECT a.cinvcode AS fchrItemID,SUM(case when c.igrouptype=1 then (isnull(iquantity,0) -isnull(fStopQuantity,0)) /d.ichangrate " +
            "when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)  else isnull(a.inum,0) -isnull(a.fStopnum,0) end) " +
            " when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)) end" +
            ") AS flotQuantity,");

        sXmlSent.AppendFormat(" cFree1 AS fchrFree1,cFree2 AS fchrFree2,cFree3 AS fchrFree3," +
                              "  cFree4 AS fchrFree4,  cFree5 AS fchrFree5,  cFree6 AS fchrFree6," +
                              "cFree7 AS fchrFree7,cFree8 AS fchrFree8,cFree9 AS fchrFree9,cFree10 AS fchrFree10 ");

        // The left join keeps items that have no matching shop unit.
        sXmlSent.AppendFormat(" FROM v_CurrentStock a inner join inventory c on a.cInvCode=c.cInvCode left " +
            " join computationunit d on c.cShopUnit = d.cComunitCode");

        // The SQL sits inside a double-quoted XML attribute, so the code is quote-doubled for SQL
        // and then XML-escaped.
        sXmlSent.AppendFormat(" WHERE a.cwhcode='{0}'", SecurityElement.Escape(EscapeSql(strWareHouse)));

        // An empty Items skips this filter; a null one enters the branch, where BuildInList
        // returns null and the format error is set.
        if (Items != "")
        {
            string sItems = BuildInList(Items);
            if (sItems == null)
            {
                // Returning null here makes GetResult stop before any request is sent.
                ErrorMessage = "查询条件格式有误";
                return null;
            }
            sXmlSent.AppendFormat(" AND a.cinvcode IN ({0})", sItems);
        }

        if (ItemTypes != "")
        {
            string sItemTypes = BuildInList(ItemTypes);
            if (sItemTypes == null)
            {
                ErrorMessage = "查询条件格式有误";
                return null;
            }
            // Item types filter through each inventory item's category code.
            sXmlSent.AppendFormat(" AND a.cinvcode IN (SELECT cinvcode FROM Inventory WHERE cInvCCode IN ({0}))", sItemTypes);
        }

        // Grouping by item code and all ten free fields gives one row per item variant.
        sXmlSent.AppendFormat(" GROUP BY a.cinvcode,cFree1,cFree2,cFree3,cFree4,cFree5,cFree6,cFree7,cFree8,cFree9,cFree10  \"/></ufinterface>");

        return sXmlSent.ToString();
    }

    public override byte[] GetResultXml(string sInXml)
    {
        Tracer.WriteLine("开始从U8系统查询库存...");
        //生成调用U8EAI的URL
        string sServiceIP = GetServiceIP();
        // With no configured address, the method returns null and leaves ErrorMessage as it was.
        if (string.IsNullOrEmpty(sServiceIP)) return null;
        string sServiceUrl = string.Format("{0}/U8eai/import.asp", sServiceIP);
        if (!sServiceUrl.StartsWith("http://")) sServiceUrl = "http://" + sServiceUrl;

        Tracer.WriteLine("U8服务地址" + sServiceUrl);
        Tracer.WriteLine("查询Xml:");
        Tracer.WriteLine(sInXml);
        // PostToServer writes its error text straight into ErrorMessage, which GetResultXmlForU8
        // may overwrite.
        string returnXml = PostToServer(sServiceUrl, sInXml, out ErrorMessage);
        Tracer.WriteLine("查询结果Xml:");
        Tracer.WriteLine(returnXml);
        return GetResultXmlForU8(returnXml, ref ErrorMessage);
    }

    private byte[] GetResultXmlForU8(string xml, ref string strError)
    {
        DataSet ds = new DataSet();
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.LoadXml(xml);

        // A root with roottag return carries a status item instead of data. Every path in this
        // block returns null, and only a succeed value other than 0 fills in an error message.
        if (xmlDoc.DocumentElement.GetAttribute("roottag").ToLower().Equals("return"))
        {
            XmlElement itemXe = xmlDoc.DocumentElement.FirstChild as XmlElement;
            if (itemXe != null)
            {
                if (itemXe.Name.ToLower().Equals("item"))
                {
                    string strSucceed = itemXe.GetAttribute("succeed");
                    string strDsc = itemXe.GetAttribute("dsc");
                    if (strSucceed != "0")
                        strError = string.Format("[U8EAI处理错误]：{0}({1})，请检查U8EAI相关配置", strDsc, strSucceed);
                    return null;
                }
                else
                {
                    strError = "未知错误原因";
                    return null;
                }
            }
            else
            {
                strError = "未知错误原因！";
                return null;
            }
        }

        XmlNode xmlNode = xmlDoc.SelectSingleNode("ufinterface/NewDataSet");
        if (xmlNode.ChildNodes.Count == 0)
        {
            // An empty NewDataSet is reported as zero stock rows.
            strError = "U8EAI处理返回的仓库库存条数为0条";
            return null;
        }

        TextReader reader;

        try
        {
            //将xml添加到DataSet中成功，然后再转换成二进制流传输
            reader = new StringReader(xmlNode.OuterXml);
            ds.ReadXml(reader);
            reader.Close();

            //U8库存的处理
            if (ds.Tables.Count == 1)
            {
                // Only a single-table result is mapped: each row's fchrItemID code is replaced by
                // its local ID, with one query per row.
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    dr["fchrItemID"] = GetIDFromCodeForU8(dr["fchrItemID"].ToString());
                }
            }

            return NetworkUtility.GetBytesFromDataSet(ds, ref strError);
        }
        catch (Exception ex)
        {
            strError = ex.Message;
        }
        return null;
    }

    //将'a','b'形式的编码列表重新组装为SQL字符串列表，格式不符时返回null
    private static string BuildInList(string list)
    {
        // Parses single-quoted values separated by commas, with optional spaces and '' standing
        // for a quote, then rebuilds the list with each value re-escaped. For example, " 'A01',
        // 'B''2'" becomes 'A01','B''2' before XML escaping. A null, empty or blank list, a missing
        // quote, an unclosed value, or anything other than a comma between values gives null.
        if (list == null) return null;
        StringBuilder sb = new StringBuilder();
        int i = 0;
        while (i < list.Length)
        {
            while (i < list.Length && char.IsWhiteSpace(list[i])) i++;
            if (i >= list.Length || list[i] != '\'') return null;
            i++;
            StringBuilder value = new StringBuilder();
            while (true)
            {
                if (i >= list.Length) return null;
                if (list[i] == '\'')
                {
                    // A doubled quote inside a value adds one literal quote and does not end the
                    // value.
                    if (i + 1 < list.Length && list[i + 1] == '\'') { value.Append('\''); i += 2; continue; }
                    i++;
                    break;
                }
                value.Append(list[i]);
                i++;
            }
            if (sb.Length > 0) sb.Append(",");
            sb.Append("'").Append(EscapeSql(value.ToString())).Append("'");
            while (i < list.Length && char.IsWhiteSpace(list[i])) i++;
            if (i < list.Length)
            {
                // A trailing comma ends the loop and is accepted.
                if (list[i] != ',') return null;
                i++;
            }
        }
        // The result is XML-escaped because it lands inside the sql value attribute, so each quote
        // comes out as &apos;.
        return sb.Length == 0 ? null : SecurityElement.Escape(sb.ToString());
    }

    private string GetIDFromCodeForU8(string strCode)
    {
        // Maps a remote inventory code to the local ID for this account through InterconvertList.
        string sSql = string.Format("SELECT fchrIDValue FROM InterconvertList WHERE fchrAccountID='{0}' AND fchrRecordName='{1}' AND fchrCodeValue='{2}'",
           EscapeSql(OrgID), InterconvertItemType.Inventory, EscapeSql(strCode));
        string id = DatabaseUtility.ExecuteScalar(sSql, true);

        return id;
    }
}
