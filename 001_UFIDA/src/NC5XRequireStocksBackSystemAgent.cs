/*
 * Queries a remote stock service for warehouse balances. CreateQueryXml reads the account from
 * connparam, translates item and item-type ids to remote codes and fills an XML request.
 * GetResultXml posts that request to the address stored in connparam and passes the reply to
 * GetResultXmlForNC, which parses it into a DataSet, renames its columns and translates item ids
 * back. CreateQueryXml must run first because it initialises objTran, which the parsing step also
 * uses. Failures return null and leave their text in ErrorMessage.
 */
using System;
using System.Data;
using System.Xml;

using UFIDA.Retail.Utility;
using System.IO;

public class NC5XRequireStocksBackSystemAgent : RequireStocksBackSystemAgent
{
    /// <summary>
    /// 账号
    /// </summary>
    private string account; 
    
    /// <summary>
    ///编码转换类
    /// </summary>
    private CodeIDForNC objTran;

    public NC5XRequireStocksBackSystemAgent() {}

    /// <summary>
    /// NC5V5系统Get IP地址
    /// </summary>
    /// <returns></returns>
    public override string GetServiceIP()
    {
        // The host comes from connparam; GetResultXml treats a null or empty result as no
        // configured service.
        string sql = "select value from connparam where id='9D043D9A-988E-4090-8A1A-BC8A23A299EF' and name='ServerName'";
        return DatabaseUtility.ExecuteScalar(sql, false);
    }

    /// <summary>
    /// 生成xml文件
    /// </summary>
    /// <returns></returns>
    public override string CreateQueryXml()
    {
        #region 构造查询参数

        string sql = "SELECT value FROM connparam WHERE name='Account' AND id='9D043D9A-988E-4090-8A1A-BC8A23A299EF'";
        // Kept in the field and written into the request's account attribute.
        account = DatabaseUtility.ExecuteScalar(sql, false);

        objTran = new CodeIDForNC();
        // objTran is created per organisation here and reused by GetResultXmlForNC for the reverse
        // translation.
        objTran.Init(OrgID);

        string[] items;
        if (!String.IsNullOrEmpty(ItemTypes))
        {
            // Quotes are stripped, the list is split on commas, each id is translated, and the
            // codes are rejoined in quotes, e.g. 'A','B' becomes A,B and then 'codeA','codeB'. The
            // property itself is overwritten with the result.
            ItemTypes = ItemTypes.Replace("\'", "");
            items = ItemTypes.Split(',');
            for (int i = 0; i < items.Length; i++)
                items[i] = objTran.RMID2NCCode(items[i]);
            ItemTypes = "\'" + string.Join("\',\'", items) + "\'";
        }

        string[] commodities;
        if (!String.IsNullOrEmpty(Items))
        {
            Items = Items.Replace("\'", "");
            commodities = Items.Split(',');
            for (int i = 0; i < commodities.Length; i++)
                commodities[i] = objTran.RMID2NCCode(commodities[i]);
            Items = "\'" + string.Join("\',\'", commodities) + "\'";
        }

        // {0} to {5} are filled below. {1} already sits inside single quotes, while {2} and {3}
        // get their quotes from the joins above. An empty list leaves its element empty.
        string queryStr = @"<?xml version=""1.0"" encoding=""utf-8"" ?><ufinterface account=""{0}"" billtype=""U8RMLoadCond"" filename="""" isexchange=""Y"" proc=""add"" receiver=""0001"" replace=""Y"" roottag="""" sender=""U8RM"" subbilltype=""""> <bill><billhead><cwarehouseid>'{1}'</cwarehouseid><cinvbaseid>{2}</cinvbaseid><cinvclassid>{3}</cinvclassid><markid>{4}</markid><pk_corp>{5}</pk_corp><bnotshowspace>Y</bnotshowspace></billhead></bill></ufinterface>"; 

        // The warehouse code comes from translating the warehouse's account id, then translating
        // that result again with Warehouse as a second argument. The organisation id is translated
        // for pk_corp.
        return String.Format(queryStr, account, objTran.RMID2NCCode(objTran.RMID2NCCode(objTran.GetWarehouseAccountID(this.Warehouse)), this.Warehouse), Items, ItemTypes, "C0C100E5-2785-4116-BB95-B9C44807D122", objTran.RMID2NCCode(OrgID));

#endregion
    }

    /// <summary>
    /// 获取NC系统数据
    /// </summary>
    /// <param name="sInXml"></param>
    /// <returns></returns>
    public override byte[] GetResultXml(string sInXml)
    {
        Tracer.WriteLine("开始从NC系统查询库存...");

        string url = GetServiceIP();
        // Returns null without setting ErrorMessage.
        if (String.IsNullOrEmpty(url))
            return null;
        url = String.Format("{0}/service/XChangeServlet", url);
        if (!url.StartsWith("http://"))
            url = "http://" + url;
        Tracer.WriteLine("NC服务地址" + url);

        // ErrorMessage from the post is passed on by ref, so parsing may overwrite it.
        string ret = this.PostToServer(url,  sInXml, out ErrorMessage);
        Tracer.WriteLine(ret);
        return GetResultXmlForNC(ret, ref ErrorMessage);
    }

    /// <summary>
    /// 获取NC系统数据
    /// </summary>
    /// <param name="xml"></param>
    /// <returns></returns>
    private byte[] GetResultXmlForNC(string xml, ref string strError)
    {
        DataSet result = new DataSet();
        XmlDocument xmlDocument = new XmlDocument();
        // A null resolver stops the parser from fetching external resources named in the reply.
        xmlDocument.XmlResolver = null;
        try
        {
            xmlDocument.LoadXml(xml);
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("nc返回结果集加载错误：" + ex.Message);
            strError = ex.Message;
            return null;
        }

        // A resultcode other than "1", or a missing one, records an error message but does not
        // stop parsing. Whether data is returned depends only on the billbody check below.
        XmlNode xmlNode = xmlDocument.DocumentElement.SelectSingleNode("sendresult/resultcode");
        if (xmlNode != null)
        {
            if (!xmlNode.InnerText.Equals("1"))
            {
                xmlNode = xmlDocument.DocumentElement.SelectSingleNode("sendresult/resultdescription");
                if (xmlNode != null && xmlNode.Value != string.Empty)
                {
                    strError = xmlNode.InnerText;
                    // Keeps only the text after the last marker. The offset 5 is the marker's
                    // length.
                    int pos =strError.LastIndexOf("异常信息:");
                    if(pos!=-1)
                        strError = strError.Substring(pos + 5);
                }
                else
                    strError = "未知错误原因";
            }
        }
        else
            strError = "未知错误原因";

        // Rows are read from billbody nested three ufinterface levels deep. A missing or empty
        // body returns null.
        XmlNode xmlBody = xmlDocument.SelectSingleNode("ufinterface/ufinterface/ufinterface/bill/billbody");
        if (xmlBody == null || xmlBody.ChildNodes.Count == 0)
        {
            strError = "NC处理返回的仓库库存条数为0条";
            return null;
        }

        try
        {
            TextReader reader = new StringReader(xmlBody.OuterXml);
            // ReadXml infers the tables from the billbody markup, and only the first table is
            // used.
            result.ReadXml(reader);
            reader.Close();

            if (result.Tables.Count >= 1)
            {
                foreach (DataColumn dataColumn in result.Tables[0].Columns)
                {
                    // Matching is case-insensitive through ToLower. Columns not listed keep their
                    // names.
                    switch (dataColumn.ColumnName.ToLower())
                    {
                        case "cinvid":
                            dataColumn.ColumnName = "fchrItemID";
                            break;
                        case "balancenum":
                            dataColumn.ColumnName = "flotQuantity";
                            break;
                        case "free1value":
                            dataColumn.ColumnName = "fchrFree1";
                            break;
                        case "free2value":
                            dataColumn.ColumnName = "fchrFree2";
                            break;
                        case "free3value":
                            dataColumn.ColumnName = "fchrFree3";
                            break;
                        case "free4value":
                            dataColumn.ColumnName = "fchrFree4";
                            break;
                        case "free5value":
                            dataColumn.ColumnName = "fchrFree5";
                            break;
                        case "free6value":
                            dataColumn.ColumnName = "fchrFree6";
                            break;
                        case "free7value":
                            dataColumn.ColumnName = "fchrFree7";
                            break;
                        case "free8value":
                            dataColumn.ColumnName = "fchrFree8";
                            break;
                        case "free9value":
                            dataColumn.ColumnName = "fchrFree9";
                            break;
                        case "free10value":
                            dataColumn.ColumnName = "fchrFree10";
                            break;
                    }
                }

                foreach (DataRow dataRow in result.Tables[0].Rows)
                {
                    // Indexing assumes a cinvid column existed. If it is absent, the indexer
                    // throws, and the catch below returns null with the message.
                    dataRow["fchrItemID"] = this.objTran.NCCode2RMID(dataRow["fchrItemID"].ToString());
                }
            }

            return NetworkUtility.GetBytesFromDataSet(result, ref strError);
        }
        catch (Exception ex)
        {
            // Any failure while reading, renaming or serializing yields null with the exception
            // text.
            strError = ex.Message;
        }
        return null;
    }

}
