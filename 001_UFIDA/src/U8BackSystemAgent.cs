/*
 * Fetches store stock from a remote import service and fits the reply into the application's fixed
 * stock DataSet. GetStoreStocks runs the chain in order. GetServiceUrl reads the server name from
 * the local connparam table. GetQueryXml turns the args' store, org and item IDs into codes
 * through local queries and wraps a SELECT statement in an ufinterface envelope that carries an
 * encrypted, time-based token. Query posts the envelope, and GetStoreStocksDataSet merges the
 * reply into the schema. The warehouse and item lookups leave their rows in the instance fields. A
 * separate post method returns its errors as text through a ref parameter.
 */
using System;
using System.Data;
using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;
using System.Web;
using System.Security.Cryptography;
using System.Net;
using System.Xml;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Linq;

public class U8BackSystemAgent : BackSystemAgent
{
    /// <summary>
    /// Warehouse rows (fchrWhCode, fchrWhName) from the latest GetWarehouseCodes call. Each query
    /// replaces them.
    /// </summary>
    private DataTable dtWarehouse;
    /// <summary>
    /// Item rows from the latest GetItemCodes call, with the extra fchrUnitName and fbitOTC
    /// columns. Each query replaces them.
    /// </summary>
    private DataTable dtItem;

    public U8BackSystemAgent()
    {
    }

    /// <summary>
    /// Returns null when a local lookup finds nothing. When the post fails, Query returns null, and
    /// that null is then passed on to GetStoreStocksDataSet.
    /// </summary>
    public override DataSet GetStoreStocks(StoreStocksBackSystemArgs args)
    {
        string url = GetServiceUrl();
        string inXml = GetQueryXml(args);

        if (string.IsNullOrEmpty(inXml)) return null;

        string resultXml = Query(url, inXml);
        DataSet dataSet = GetStoreStocksDataSet(resultXml);

        return dataSet;
    }

    public string GetServiceUrl()
    {
        string serverName = GetServerName();
        string url = string.Format("{0}/U8eai/import.asp", serverName);

        if (!url.StartsWith("http://")) url = "http://" + url;

        return url;
    }

    /// <summary>
    /// Uses the same server name and prefix rule as GetServiceUrl, with the token service path in
    /// place of the import path.
    /// </summary>
    public string GetEinvoiceTokenUrl()
    {
        string serverName = GetServerName();
        string url = string.Format("{0}/TIService/TI_Service.asmx/UpGetToken_VatInovice_One", serverName);

        if (!url.StartsWith("http://")) url = "http://" + url;

        return url;
    }

    private string GetServerName()
    {
        // Reads the value of the connparam row with this fixed id and the name ServerName. Both
        // URL builders depend on it.
        string strSqlCon = "select value from connparam where id='8C6729EA-B9BF-42B6-AB28-35851B3648D4' and name='ServerName'";
        string ServerName = DatabaseUtility.ExecuteScalar(strSqlCon, false);

        return ServerName;
    }

        /// <summary>
        /// Builds the request envelope, whose sql attribute holds a SELECT for the remote database.
        /// The three lookups run in order, and any empty result returns an empty string, which
        /// makes GetStoreStocks return null before anything is sent. ShowPosition "1" selects the
        /// two-part UNION ALL form; any other value gives one SELECT. ShowQuantityIsZero "0" adds a
        /// HAVING clause that drops groups whose summed quantity is zero.
        /// </summary>
        private string GetQueryXml(StoreStocksBackSystemArgs args)
    {
        string wherehouseCodes = GetWarehouseCodes(args.AdjacentStoreIDs);

        if (string.IsNullOrEmpty(wherehouseCodes)) return string.Empty;

        string orgCode = GetOrgCode(args.OrgID);

        if (string.IsNullOrEmpty(orgCode)) return string.Empty;

        string itemCodes = GetItemCodes(args.ItemIDs);

        // GetItemCodes never returns an empty string: with no rows it returns two quote marks. So
        // this check does not stop the query.
        if (string.IsNullOrEmpty(itemCodes)) return string.Empty;

        // Throws if ItemCDefs is null, because GetInvdefines calls Replace on it. An empty string
        // adds no filter.
        string sInvdefines = GetInvdefines(args.ItemCDefs);

        StringBuilder xmlSql = new StringBuilder();
        // Made anew for each envelope, because it embeds the current time.
        string sU8Token = getU8Token();
        if (args.ShowPosition == "1")
        {
            // The sender attribute carries the org code. The SQL sits in a double-quoted value
            // attribute, so the single quotes around codes need no XML escaping.
            xmlSql.AppendFormat("<?xml version='1.0' encoding='gb2312'?><ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n' from_account='lsfx' accesss_token='{1}'>", orgCode, sU8Token);
            // The quantity CASE is tried in order. igrouptype 1 divides stock by the shop unit's
            // ichangrate. igrouptype 2 takes iquantity when ccomunitcode equals the shop unit, and
            // inum otherwise. igrouptype 0, or no shop unit, takes iquantity. Example: igrouptype
            // 1, iquantity 24, ichangrate 12 gives 2. This first part reads InvPositionsum and
            // does not subtract stop quantities.
            xmlSql.AppendFormat("<sql value=\"SELECT a.cwhcode as fchrStoreCode, e.cWhName as fchrStoreName, a.cinvcode AS fchrItemCode,c.cinvname as fchrItemName, SUM(case when c.igrouptype=1 then (isnull(iquantity,0) ) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0)   else isnull(a.inum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) ) end) AS flotQuantity,");
            xmlSql.Append(" c.cinvstd as fchrSpec,");
            xmlSql.Append(" d.cComUnitName as fchrUnitName,");
            xmlSql.AppendFormat(" cFree1 AS fchrFree1,cFree2 AS fchrFree2,cFree3 AS fchrFree3,  cFree4 AS fchrFree4,  cFree5 AS fchrFree5,  cFree6 AS fchrFree6,cFree7 AS fchrFree7,cFree8 AS fchrFree8,cFree9 AS fchrFree9,cFree10 AS fchrFree10, " );
            xmlSql.Append(" cbatch as fchrBatchCode,");
            xmlSql.Append(" dvdate as fdtmProduceDate,");
            xmlSql.Append(" c.caddress as fchrProducingArea,");
            xmlSql.Append(" 0 as fchrLevel,");
            // irecipebatch 1, 2 or 3 gives 是 (yes); anything else gives 否 (no). The position code
            // and name columns follow.
            xmlSql.Append(" case c.irecipebatch when 1 then  N'是' when 2 then N'是' when 3 then  N'是' else N'否' end as fbitOTC,a.cposcode as fchrPosCode,p.cPosName as fchrPosName,");
            xmlSql.Append(" c.cInvdefine1 as fchrItemCDef1,c.cInvdefine2 as fchrItemCDef2,c.cInvdefine3 as fchrItemCDef3,c.cInvdefine4 as fchrItemCDef4,c.cInvdefine5 as fchrItemCDef5,c.cInvdefine6 as fchrItemCDef6,c.cInvdefine7 as fchrItemCDef7,c.cInvdefine8 as fchrItemCDef8,c.cInvdefine9 as fchrItemCDef9,c.cInvdefine10 as fchrItemCDef10,c.cInvdefine11 as fchrItemCDef11,c.cInvdefine12 as fchrItemCDef12,c.cInvdefine13 as fchrItemCDef13,c.cInvdefine14 as fchrItemCDef14,c.cInvdefine15 as fchrItemCDef15,c.cInvdefine16 as fchrItemCDef16");
            xmlSql.AppendFormat(" FROM InvPositionsum a inner join inventory c on a.cInvCode=c.cInvCode left  join computationunit d on c.cShopUnit = d.cComunitCode left join Warehouse e on a.cWhCode = e.cWhCode left join Position p on p.cPosCode = a.cPosCode ");
            // bWhPos picks the part: warehouses with 1 are read per position here, and those with
            // 0 are read in the second part.
            xmlSql.AppendFormat(" WHERE e.bWhPos =1 and a.cwhcode in ({0})", wherehouseCodes);
            xmlSql.AppendFormat(" AND a.cinvcode IN ({0})", itemCodes);
            if (sInvdefines != "") {
                xmlSql.AppendFormat(" AND  ({0})", sInvdefines);
            }
            xmlSql.AppendFormat(" GROUP BY a.cinvcode,c.cinvname,c.cinvstd,d.cComUnitName,cFree1,cFree2,cFree3,cFree4,cFree5,cFree6,cFree7,cFree8,cFree9,cFree10,cbatch,dvdate,c.caddress,c.irecipebatch,a.cwhcode,e.cWhName ,a.cposcode,p.cPosName,c.cInvdefine1,c.cInvdefine2,c.cInvdefine3,c.cInvdefine4,c.cInvdefine5,c.cInvdefine6,c.cInvdefine7,c.cInvdefine8,c.cInvdefine9,c.cInvdefine10,c.cInvdefine11,c.cInvdefine12,c.cInvdefine13,c.cInvdefine14,c.cInvdefine15,c.cInvdefine16");
            // The HAVING clause repeats the SUM expression because the alias cannot be used there.
            // It filters this SELECT only.
            if (args.ShowQuantityIsZero == "0")
            {
                xmlSql.Append(" HAVING SUM(case when c.igrouptype=1 then (isnull(iquantity,0) ) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0)   else isnull(a.inum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) ) end)!=0   ");
            }

            xmlSql.Append(" union all ");
            // The second part reads v_CurrentStock and subtracts fStopQuantity or fStopnum.
            // Example: igrouptype 0, iquantity 30, fStopQuantity 6 gives 24.
            xmlSql.Append(" SELECT a.cwhcode as fchrStoreCode, e.cWhName as fchrStoreName, a.cinvcode AS fchrItemCode,c.cinvname as fchrItemName, SUM(case when c.igrouptype=1 then (isnull(iquantity,0) -isnull(fStopQuantity,0)) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)  else isnull(a.inum,0) -isnull(a.fStopnum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)) end) AS flotQuantity, ");
            xmlSql.Append(" c.cinvstd as fchrSpec, ");
            xmlSql.Append(" d.cComUnitName as fchrUnitName, ");
            xmlSql.Append(" cFree1 AS fchrFree1,cFree2 AS fchrFree2,cFree3 AS fchrFree3,  cFree4 AS fchrFree4,  cFree5 AS fchrFree5,  cFree6 AS fchrFree6,cFree7 AS fchrFree7,cFree8 AS fchrFree8,cFree9 AS fchrFree9,cFree10 AS fchrFree10,  ");
            xmlSql.Append(" cbatch as fchrBatchCode, ");
            xmlSql.Append(" dvdate as fdtmProduceDate, ");
            xmlSql.Append(" c.caddress as fchrProducingArea, ");
            xmlSql.Append(" 0 as fchrLevel, ");
            // The two nulls fill the position code and name slots, because UNION ALL needs the
            // same column count and order as the first part.
            xmlSql.Append(" case c.irecipebatch when 1 then  N'是' when 2 then N'是' when 3 then  N'是' else N'否' end as fbitOTC,null,null, ");
            xmlSql.Append(" c.cInvdefine1 as fchrItemCDef1,c.cInvdefine2 as fchrItemCDef2,c.cInvdefine3 as fchrItemCDef3,c.cInvdefine4 as fchrItemCDef4,c.cInvdefine5 as fchrItemCDef5,c.cInvdefine6 as fchrItemCDef6,c.cInvdefine7 as fchrItemCDef7,c.cInvdefine8 as fchrItemCDef8,c.cInvdefine9 as fchrItemCDef9,c.cInvdefine10 as fchrItemCDef10,c.cInvdefine11 as fchrItemCDef11,c.cInvdefine12 as fchrItemCDef12,c.cInvdefine13 as fchrItemCDef13,c.cInvdefine14 as fchrItemCDef14,c.cInvdefine15 as fchrItemCDef15,c.cInvdefine16 as fchrItemCDef16");
            xmlSql.Append(" FROM v_CurrentStock a inner join inventory c on a.cInvCode=c.cInvCode left  join computationunit d on c.cShopUnit = d.cComunitCode left join Warehouse e on a.cWhCode = e.cWhCode ");
            xmlSql.AppendFormat(" WHERE e.bWhPos =0 and a.cwhcode in ({0})", wherehouseCodes);
            xmlSql.AppendFormat(" AND a.cinvcode IN ({0})", itemCodes);
            if (sInvdefines != "") {
                xmlSql.AppendFormat(" AND  ({0})", sInvdefines);
            }
            xmlSql .AppendFormat(" GROUP BY a.cinvcode,c.cinvname,c.cinvstd,d.cComUnitName,cFree1,cFree2,cFree3,cFree4,cFree5,cFree6,cFree7,cFree8,cFree9,cFree10,cbatch,dvdate,c.caddress,c.irecipebatch,a.cwhcode,e.cWhName,c.cInvdefine1,c.cInvdefine2,c.cInvdefine3,c.cInvdefine4,c.cInvdefine5,c.cInvdefine6,c.cInvdefine7,c.cInvdefine8,c.cInvdefine9,c.cInvdefine10,c.cInvdefine11,c.cInvdefine12,c.cInvdefine13,c.cInvdefine14,c.cInvdefine15,c.cInvdefine16  ");
            if (args.ShowQuantityIsZero == "0")
            {
                xmlSql.Append(" HAVING SUM(case when c.igrouptype=1 then (isnull(iquantity,0) -isnull(fStopQuantity,0)) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)  else isnull(a.inum,0) -isnull(a.fStopnum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)) end) !=0   ");
            }

            // Closes the value attribute and the envelope after both parts.
            xmlSql.Append(" \"/></ufinterface>");
        }
        else
        {
            // Without positions, a single SELECT over v_CurrentStock covers all listed warehouses,
            // subtracts stop quantities and has no position columns.
            xmlSql.AppendFormat("<?xml version='1.0' encoding='gb2312'?><ufinterface sender='{0}' receiver='u8' roottag='SQLEXE'  proc='Stock' source='RM' codeexchanged='n' from_account='lsfx' accesss_token='{1}'>", orgCode, sU8Token);
            xmlSql.AppendFormat("<sql value=\"SELECT a.cwhcode as fchrStoreCode, e.cWhName as fchrStoreName, a.cinvcode AS fchrItemCode,c.cinvname as fchrItemName, SUM(case when c.igrouptype=1 then (isnull(iquantity,0) -isnull(fStopQuantity,0)) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)  else isnull(a.inum,0) -isnull(a.fStopnum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)) end) AS flotQuantity,");
            xmlSql.Append(" c.cinvstd as fchrSpec,");
            xmlSql.Append(" d.cComUnitName as fchrUnitName,");
            xmlSql.AppendFormat(" cFree1 AS fchrFree1,cFree2 AS fchrFree2,cFree3 AS fchrFree3,  cFree4 AS fchrFree4,  cFree5 AS fchrFree5,  cFree6 AS fchrFree6,cFree7 AS fchrFree7,cFree8 AS fchrFree8,cFree9 AS fchrFree9,cFree10 AS fchrFree10, ");
            xmlSql.Append(" cbatch as fchrBatchCode,");
            xmlSql.Append(" dvdate as fdtmProduceDate,");
            xmlSql.Append(" c.caddress as fchrProducingArea,");
            xmlSql.Append(" 0 as fchrLevel,");
            xmlSql.Append(" case c.irecipebatch when 1 then  N'是' when 2 then N'是' when 3 then  N'是' else N'否' end as fbitOTC,");
            xmlSql.Append(" c.cInvdefine1 as fchrItemCDef1,c.cInvdefine2 as fchrItemCDef2,c.cInvdefine3 as fchrItemCDef3,c.cInvdefine4 as fchrItemCDef4,c.cInvdefine5 as fchrItemCDef5,c.cInvdefine6 as fchrItemCDef6,c.cInvdefine7 as fchrItemCDef7,c.cInvdefine8 as fchrItemCDef8,c.cInvdefine9 as fchrItemCDef9,c.cInvdefine10 as fchrItemCDef10,c.cInvdefine11 as fchrItemCDef11,c.cInvdefine12 as fchrItemCDef12,c.cInvdefine13 as fchrItemCDef13,c.cInvdefine14 as fchrItemCDef14,c.cInvdefine15 as fchrItemCDef15,c.cInvdefine16 as fchrItemCDef16");
            xmlSql.AppendFormat(" FROM v_CurrentStock a inner join inventory c on a.cInvCode=c.cInvCode left  join computationunit d on c.cShopUnit = d.cComunitCode left join Warehouse e on a.cWhCode = e.cWhCode" );
            xmlSql.AppendFormat(" WHERE a.cwhcode in ({0})", wherehouseCodes);
            xmlSql.AppendFormat(" AND a.cinvcode IN ({0})", itemCodes);
            if (sInvdefines != "") {
                xmlSql.AppendFormat(" AND  ({0})", sInvdefines);
            }
            xmlSql.AppendFormat(" GROUP BY a.cinvcode,c.cinvname,c.cinvstd,d.cComUnitName,cFree1,cFree2,cFree3,cFree4,cFree5,cFree6,cFree7,cFree8,cFree9,cFree10,cbatch,dvdate,c.caddress,c.irecipebatch,a.cwhcode,e.cWhName,c.cInvdefine1,c.cInvdefine2,c.cInvdefine3,c.cInvdefine4,c.cInvdefine5,c.cInvdefine6,c.cInvdefine7,c.cInvdefine8,c.cInvdefine9,c.cInvdefine10,c.cInvdefine11,c.cInvdefine12,c.cInvdefine13,c.cInvdefine14,c.cInvdefine15,c.cInvdefine16  ");
            if (args.ShowQuantityIsZero == "0")
            {
                // In this branch the closing quote and tags go in with the HAVING text, so each
                // path ends the envelope exactly once.
                xmlSql.Append(" HAVING SUM(case when c.igrouptype=1 then (isnull(iquantity,0) -isnull(fStopQuantity,0)) /d.ichangrate when c.igrouptype=2  then (case when c.ccomunitcode=isnull(c.cshopunit,N'') then isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)  else isnull(a.inum,0) -isnull(a.fStopnum,0) end)  when c.igrouptype=0 or isnull(c.cshopunit,N'')=N''then (isnull(a.iquantity,0) -isnull(a.fStopQuantity,0)) end) !=0   \"/></ufinterface>");
            }
            else
            {
                xmlSql.Append(" \"/></ufinterface>");
            }
        }

        return xmlSql.ToString();
    }

    /// <summary>
    /// Returns the codes of matching local item rows as a quoted comma list: rows A01 and B02 give
    /// 'A01','B02'. A row matches when its fchrItemID, cast to text, occurs anywhere inside
    /// itemIDs, so the separator used in itemIDs does not matter.
    /// </summary>
    private string GetItemCodes(string itemIDs)
    {
        string sql = string.Format("select fchrUnit as fchrUnitName, CASE fbitOTC WHEN 1 THEN '是' ELSE '否' END AS fbitOTC, *  from item where patindex('%' + cast(fchrItemID as varchar(1000)) + '%', '{0}') > 0", EscapeSqlValue(itemIDs));
        dtItem = DatabaseUtility.ExecuteDataTable(sql);
        StringBuilder sb = new StringBuilder();

        for (int i = 0; i < dtItem.Rows.Count; i++)
        {
            // The separator goes before every code except the first. The outer quotes are added
            // after the loop.
            if (sb.Length > 0) sb.Append("','");

            sb.Append(dtItem.Rows[i]["fchrItemCode"]);
        }

        string itemCodes = "'" + sb.ToString() + "'";

        return itemCodes;
    }

    /// <summary>
    /// Maps local column names to the remote item columns: "fchrItemCDef3='x'" becomes
    /// "c.cInvdefine3='x'", and fchrItemCDef10 becomes c.cInvdefine10. The rest of the text goes
    /// into the WHERE clause as given.
    /// </summary>
    private string GetInvdefines(string Invdefines)
    {
        string sInvdefines = Invdefines.Replace("fchrItemCDef", "c.cInvdefine");
        return sInvdefines;
    }

    /// <summary>
    /// Uses the same substring match and quoted list as GetItemCodes, applied to warehouse IDs.
    /// Returns null when nothing matches, so GetQueryXml stops.
    /// </summary>
    private string GetWarehouseCodes(string warehouseIDs)
    {
        string sql = string.Format("SELECT fchrWhCode,fchrWhName FROM warehouse WHERE patindex('%' + cast(fchrWareHouseID as varchar(100)) + '%', '{0}') > 0", EscapeSqlValue(warehouseIDs));

        dtWarehouse = DatabaseUtility.ExecuteDataTable(sql);

        if (dtWarehouse.Rows.Count == 0) return null;

        StringBuilder sb = new StringBuilder();

        for (int i = 0; i < dtWarehouse.Rows.Count; i++)
        {
            if (sb.Length > 0) sb.Append("','");

            sb.Append(dtWarehouse.Rows[i]["fchrWhCode"]);
        }

        string warehouseCodes = "'" + sb.ToString() + "'";

        return warehouseCodes;
    }

    /// <summary>
    /// Builds the plain text open#lsfx#&lt;time&gt;#24 and returns it encrypted by the external
    /// public class's RSAEncrypt. The time uses hh, a 12-hour clock, so 15:00 and 03:00 both format
    /// as 03.
    /// </summary>
    public static string getU8Token()
    {
        string sCurTime = System.DateTime.Now.ToString("yyyyMMddhhmmss");

        string sToken = "open#lsfx#" + sCurTime + "#24";
        U860RM_Public.U860RM_Public.ClsU8RMPublic _clsU8RMPublic = new U860RM_Public.U860RM_Public.ClsU8RMPublic();
        sToken = _clsU8RMPublic.RSAEncrypt(sToken);
        return sToken;
    }

    /// <summary>
    /// Returns the org code stored for the account ID. A null or empty result makes GetQueryXml
    /// stop.
    /// </summary>
    private string GetOrgCode(string orgID)
    {
        string sql = string.Format("SELECT fchrOrgCode FROM Organization WHERE fchrAccountID='{0}'", EscapeSqlValue(orgID));
        string orgCode = DatabaseUtility.ExecuteScalar(sql);

        return orgCode;
    }

    /// <summary>
    /// Doubles single quotes so a value stays inside one quoted SQL literal: a'b becomes a''b. Null
    /// stays null, and string.Format then inserts nothing.
    /// </summary>
    private static string EscapeSqlValue(string value)
    {
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// Hides the token in trace output. It matches the single-quoted accesss_token attribute
    /// exactly as GetQueryXml writes it.
    /// </summary>
    private static string MaskAccessToken(string xml)
    {
        if (string.IsNullOrEmpty(xml)) return xml;

        return Regex.Replace(xml, "accesss_token='[^']*'", "accesss_token='***'");
    }

    /// <summary>
    /// Posts the envelope with a 30-second timeout and returns the raw reply text. If any step
    /// throws, it logs the message and returns null.
    /// </summary>
    public string Query(string serviceUrl, string queryXml)
    {
        Tracer.WriteLine("开始从U8SCM查询数据..." + serviceUrl);
        Tracer.WriteLine(MaskAccessToken(queryXml));

        Stream stream = null;

        try
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(serviceUrl);

            request.Method = "POST";
            request.ContentType = "text/xml";
            request.Timeout = 30000;

            Stream outputStream = request.GetRequestStream();
            // Encoding.Default is the machine's ANSI code page, while the envelope header declares
            // gb2312.
            byte[] bytes = Encoding.Default.GetBytes(queryXml);

            outputStream.Write(bytes, 0, bytes.Length);
            outputStream.Close();

            WebResponse webResponse = request.GetResponse();

            stream = webResponse.GetResponseStream();

            StreamReader streamReader = new StreamReader(stream);
            string data = streamReader.ReadToEnd();

            Tracer.WriteLine("从U8SCM查询数据完成。" + data);
            Tracer.WriteLine(data);

            stream.Close();
            streamReader.Close();

            return data;
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("从U8SCM查询数据失败。");
            Logger.WriteLine(ex.Message);

            return null;
        }
        finally
        {
            // Closes the stream again on the failure path; on success it is already closed.
            if (stream != null) stream.Close();
        }
    }
    /// <summary>
    /// Posts inXml to serviceUrl with a 120-second timeout and returns the reply text, or an empty
    /// string on failure. Errors come back through strError rather than as exceptions: a message,
    /// then the BEL character '\a', then the exception text, so callers can split on '\a'. An empty
    /// reply also sets strError.
    /// </summary>
    public string U8EinvoiceToServer(string serviceUrl, string token, string inXml, ref string strError)
    {
        string pStrRespctn = string.Empty;
        strError = string.Empty;
        Stream stream = null;
        try
        {
            // This setting is process-wide: it raises the limit for every ServicePoint created
            // afterwards, not just for this request.
            ServicePointManager.DefaultConnectionLimit = int.MaxValue;

            HttpWebRequest pHttpWebRequest = null;

            pHttpWebRequest = (HttpWebRequest)WebRequest.Create(serviceUrl);

            pHttpWebRequest.KeepAlive = true;
            pHttpWebRequest.Method = "POST";
            pHttpWebRequest.ContentType = "application/x-www-form-urlencoded";
            pHttpWebRequest.Timeout = 120000;

            Stream pStreamPost = pHttpWebRequest.GetRequestStream();

            // The body is sent as UTF-8 text exactly as given, under a form content type.
            byte[] pBytePost = System.Text.Encoding.UTF8.GetBytes(inXml);
            pStreamPost.Write(pBytePost, 0, pBytePost.Length);
            pStreamPost.Close();

            WebResponse pWebResponse = pHttpWebRequest.GetResponse();

            stream = pWebResponse.GetResponseStream();
            StreamReader reader = new StreamReader(stream);
            pStrRespctn = reader.ReadToEnd();

            if (string.IsNullOrEmpty(pStrRespctn))
            {
                strError = "U8服务器返回空信息";
            }

            stream.Close();
            reader.Close();

            if (pHttpWebRequest != null)
            {
                pHttpWebRequest.Abort();
            }

            if (pWebResponse != null)
            {
                pWebResponse.Close();
            }
        }
        catch (Exception ex)
        {
            // A WebException covers network failures and HTTP error statuses. Any other exception
            // gets the second message.
            if (ex is WebException)
            {
                strError = "U8服务器网络错误消息头" + '\a' + ex.Message;
            }
            else
            {
                strError = "U8服务器发消息异常" + '\a' + ex.Message;
            }
        }
        finally
        {
            if (stream != null)
            {
                stream.Close();
            }
        }
        return pStrRespctn;
    }
    /// <summary>
    /// Reads the first NewDataSet element anywhere in the reply into its own DataSet, renames its
    /// first table to the schema table's name, then merges it into the fixed stock schema. Returns
    /// null when the reply has no NewDataSet. A null or malformed reply throws from LoadXml.
    /// </summary>
    public DataSet GetStoreStocksDataSet(string resultXml)
    {
        DataSet schemaDataSet = StoreStocksWebServiceHandlerHelper.GetStoreStocksSchemaDataSet();
        DataTable schemaDataTable = schemaDataSet.Tables[0];

        XmlDocument xmlDocument = new XmlDocument();
        xmlDocument.LoadXml(resultXml);

        XmlNode resultNode = xmlDocument.SelectSingleNode("//NewDataSet");
        if (resultNode == null) return null;

        DataSet resultDataSet = new DataSet();
        resultDataSet.ReadXml(new StringReader(resultNode.OuterXml));
        resultDataSet.Tables[0].TableName = schemaDataTable.TableName;

        // Merge matches tables by name, which is why the rename comes first. With
        // MissingSchemaAction.Ignore, reply columns that are not in the schema are dropped rather
        // than added.
        schemaDataSet.Merge(resultDataSet, true, MissingSchemaAction.Ignore);

        return schemaDataSet;
    }

    /// <summary>
    /// Follows the same steps as GetStoreStocksDataSet, against the e-invoice schema.
    /// </summary>
    public DataSet GetEinvoiceSchemaDataSet(string resultXml)
    {
        DataSet schemaDataSet = StoreStocksWebServiceHandlerHelper.GetEinvoiceSchemaDataSet();
        DataTable schemaDataTable = schemaDataSet.Tables[0];

        XmlDocument xmlDocument = new XmlDocument();
        xmlDocument.LoadXml(resultXml);

        XmlNode resultNode = xmlDocument.SelectSingleNode("//NewDataSet");
        if (resultNode == null) return null;

        DataSet resultDataSet = new DataSet();
        resultDataSet.ReadXml(new StringReader(resultNode.OuterXml));
        resultDataSet.Tables[0].TableName = schemaDataTable.TableName;

        schemaDataSet.Merge(resultDataSet, true, MissingSchemaAction.Ignore);

        return schemaDataSet;
    }
    /// <summary>
    /// For each stock row, copies the code and name from every warehouse row with the same
    /// fchrWhCode, so when several match, the last one wins. The parameter hides the field of the
    /// same name.
    /// </summary>
    private void FillWarehouse(DataTable dtStoreStocks, DataTable dtWarehouse)
    {
        foreach (DataRow drStoreStocks in dtStoreStocks.Rows)
        {
            string warehouseCode = Convert.ToString(drStoreStocks["fchrStoreCode"]);

            foreach (DataRow drWarehouse in dtWarehouse.Rows)
            {
                if (Convert.ToString(drWarehouse["fchrWhCode"]) == warehouseCode)
                {
                    drStoreStocks["fchrStoreCode"] = drWarehouse["fchrWhCode"];
                    drStoreStocks["fchrStoreName"] = drWarehouse["fchrWhName"];
                }
            }
        }
    }

    /// <summary>
    /// For each stock row, copies every column that shares a name with the stock table from each
    /// item row with the same fchrItemCode. Later matches overwrite earlier ones. The work grows
    /// with stock rows times item rows times item columns.
    /// </summary>
    private void FillItem(DataTable dtStoreStocks, DataTable dtItem)
    {
        foreach (DataRow drStoreStocks in dtStoreStocks.Rows)
        {
            string itemCode = Convert.ToString(drStoreStocks["fchrItemCode"]);

            foreach (DataRow drItem in dtItem.Rows)
            {
                if (Convert.ToString(drItem["fchrItemCode"]) == itemCode)
                {
                    foreach (DataColumn dataColumn in dtItem.Columns)
                    {
                        if (dtStoreStocks.Columns.Contains(dataColumn.ColumnName))
                        {
                            drStoreStocks[dataColumn.ColumnName] = drItem[dataColumn];
                        }
                    }
                }
            }
        }
    }
}
