/*
 * Answers encrypted XML web-service requests for member data and wraps every reply in a
 * WebSeriveResult element. GetResult decrypts the query, reads its fields through
 * GetQueryFieldValue and stores the language in a field kept on the instance, then returns a fixed
 * encrypted error. GetVipInfo and GetVipRecord pass MyFilter values to stored procedures and
 * return the encoded, encrypted DataSet together with the paging output values. UploadVipInfo
 * decodes a DataSet from the request and passes its XML and schema to SynchoU8VIPInfo. Error
 * bodies are DES-encrypted, except for the empty-result and upload-success bodies, which are plain
 * Base64.
 */
using System;
using System.Xml;
using System.Data;
using System.Text;
using System.Data.SqlClient;

using UFIDA.Retail.Utility;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

public class VIP_U8Handler : WebServiceHandlerBase
{
    private U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Shared by calls on the same instance. Each GetResult call overwrites it from the Language
    /// filter and sets it back to "zh-CN" when that filter is missing or empty.
    /// </summary>
    private string languageType = "zh-CN";

    public VIP_U8Handler()
    {
    }

    /// <summary>
    /// Entry point. The whole request is decrypted first, because both field lookups parse the
    /// decrypted text as XML.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string strQueryXml = DESCryptoServiceHelper.Decrypt(queryXml);
        string fintType = this.GetQueryFieldValue(strQueryXml, "fintType");
        this.languageType = this.GetQueryFieldValue(strQueryXml, "Language");
       
        if (string.IsNullOrEmpty(this.languageType))
        {
            this.languageType = "zh-CN";
        }

        try
        {
            // The reply is the same encrypted message whatever fintType holds, so no query is
            // dispatched from here.
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt("零售已启用易联直连不支持EAI接口") + "</Error></WebSeriveResult>";
        }
        catch (Exception error)
        {
            Logger.WriteLine(error.Message);
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(error.Message) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Returns an empty result envelope with no error element, which is a successful reply in the
    /// shape the other methods use.
    /// </summary>
    private string CheckWS(string queryDecryptXml)
    {
        try
        {
            return "<WebSeriveResult></WebSeriveResult>";
        }
        catch (Exception error)
        {
            Logger.WriteLine(error.Message);
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(error.Message) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Reads paging filters, runs procGetVipInfoForU8 and returns the rows together with the page
    /// count and a continuation ID. Any exception, including a bad PageSize, becomes an encrypted
    /// error reply.
    /// </summary>
    private string GetVipInfo(string queryXml)
    {
        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(queryXml);
            XmlElement root = xmlDoc.DocumentElement;

            string OrgCode = GetQueryFieldValue(queryXml, "OrgCode");
            string STime = GetQueryFieldValue(queryXml, "STime");
            string ETime = GetQueryFieldValue(queryXml, "ETime");
            string PageSize = GetQueryFieldValue(queryXml, "PageSize");
            string id = GetQueryFieldValue(queryXml, "ID");
            string LastConsumeTime = GetQueryFieldValue(queryXml, "LastConsumeTime");
            string Defines = GetQueryFieldValue(queryXml, "Defines");

            SqlParameter Outparam = new SqlParameter("@PageCount", SqlDbType.Float);
            Outparam.Direction = ParameterDirection.Output;

            // The value returned here is later stored under the same "ID" key that the ID filter
            // reads, so it can be sent back as @MinID on the next call.
            SqlParameter Outparam1 = new SqlParameter("@MaxID", SqlDbType.NVarChar);
            Outparam1.Direction = ParameterDirection.Output;
            // A variable-length output parameter needs a Size before execution, and 40 characters
            // is the longest value it can bring back.
            Outparam1.Size = 40;

            SqlParameter[] parameters = new SqlParameter[]{
                new SqlParameter("@OrgCode", SqlDbType.VarChar),
				new SqlParameter("@STime", SqlDbType.VarChar),
				new SqlParameter("@ETime", SqlDbType.VarChar),
				new SqlParameter("@PageSize", SqlDbType.Float),
                new SqlParameter("@MinID",SqlDbType.NVarChar),
				new SqlParameter("@LastConsumeTime",SqlDbType.NVarChar),
                new SqlParameter("@Defines",SqlDbType.NVarChar),
                Outparam,Outparam1
            };

            // Values are set by position, so these indices must stay in step with the order of the
            // array above.
            parameters[0].Value = OrgCode;
            parameters[1].Value = STime;
            parameters[2].Value = ETime;
            // An empty or non-numeric PageSize throws here. For example, "20" becomes 20.0, but a
            // missing filter returns "", which goes to the catch block.
            parameters[3].Value = Convert.ToDouble(PageSize);
            parameters[4].Value = id;
            parameters[5].Value = LastConsumeTime;
            parameters[6].Value = Defines;

            DataSet ds = DatabaseUtility.RunProcRDset("procGetVipInfoForU8", parameters);
            // Output values are only filled in after the procedure has run. Storing them in
            // ExtendedProperties lets them travel inside the encoded DataSet.
            ds.ExtendedProperties.Add("PageCount", Outparam.Value);
            ds.ExtendedProperties.Add("ID", Outparam1.Value);

            if (ds != null)
            {
                return "<WebSeriveResult>" + DESCryptoServiceHelper.Encrypt(NetworkUtility.EncodeDataSet(ds)) + "</WebSeriveResult>";
            }
            else
            {
                // This body is plain UTF-8 Base64, not DES, so a caller must decode it differently
                // from the other errors.
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("查询失败：返回记录集为空！")) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception error)
        {
            Logger.WriteLine(error.Message);
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(error.Message) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Same flow as GetVipInfo without the Defines filter, against procGetVipRecordForU8. It has
    /// one parameter fewer, so its indices differ.
    /// </summary>
    private string GetVipRecord(string queryXml)
    {
        try
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(queryXml);
            XmlElement root = xmlDoc.DocumentElement;

            string OrgCode = GetQueryFieldValue(queryXml, "OrgCode");
            string STime = GetQueryFieldValue(queryXml, "STime");
            string ETime = GetQueryFieldValue(queryXml, "ETime");
            string PageSize = GetQueryFieldValue(queryXml, "PageSize");
            string id = GetQueryFieldValue(queryXml, "ID");
            string LastConsumeTime = GetQueryFieldValue(queryXml, "LastConsumeTime");

            SqlParameter Outparam = new SqlParameter("@PageCount", SqlDbType.Float);
            Outparam.Direction = ParameterDirection.Output;

            SqlParameter Outparam1 = new SqlParameter("@MaxID", SqlDbType.NVarChar);
            Outparam1.Direction = ParameterDirection.Output;
            Outparam1.Size = 40;

            SqlParameter[] parameters = new SqlParameter[]{
                new SqlParameter("@OrgCode", SqlDbType.VarChar),
				new SqlParameter("@STime", SqlDbType.VarChar),
				new SqlParameter("@ETime", SqlDbType.VarChar),
				new SqlParameter("@PageSize", SqlDbType.Float),
                new SqlParameter("@MinID",SqlDbType.NVarChar),
				new SqlParameter("@LastConsumeTime",SqlDbType.NVarChar),
                Outparam,Outparam1
            };

            parameters[0].Value = OrgCode;
            parameters[1].Value = STime;
            parameters[2].Value = ETime;
            parameters[3].Value = Convert.ToDouble(PageSize);
            parameters[4].Value = id;
            parameters[5].Value = LastConsumeTime;

            DataSet ds = DatabaseUtility.RunProcRDset("procGetVipRecordForU8", parameters);
            ds.ExtendedProperties.Add("PageCount", Outparam.Value);
            ds.ExtendedProperties.Add("ID", Outparam1.Value);

            if (ds != null)
            {
                return "<WebSeriveResult>" + DESCryptoServiceHelper.Encrypt(NetworkUtility.EncodeDataSet(ds)) + "</WebSeriveResult>";
            }
            else
            {
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("查询失败：返回记录集为空！")) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception error)
        {
            Logger.WriteLine(error.Message);
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(error.Message) + "</Error></WebSeriveResult>";
        }
    }

    //U8会员同步到零售
    private string UploadVipInfo(string strQueryXml)
    {
        string strRes = string.Empty;
        try
        {
            // Declared as object because SynchoU8VIPInfo fills them by reference. Both start
            // empty, so an untouched ErrorMsg means success.
            object InsertRows = string.Empty;
            object ErrorMsg = string.Empty;

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(strQueryXml);
            XmlElement root = xmlDoc.DocumentElement;

            string orgCode = GetQueryFieldValue(strQueryXml, "OrgCode");
            // Takes the outer XML of the first WebSeriveResult element, tags included, which is
            // the form DecodeDataSet is given.
            String xmlRDS = GetQueryFieldText(strQueryXml, "WebSeriveResult");
            if (string.IsNullOrEmpty(xmlRDS))
            {
                strRes = "上传数据集参数为空！";
                return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(strRes) + "</Error></WebSeriveResult>";
            }
            DataSet dsT = NetworkUtility.DecodeDataSet(xmlRDS);

            if (dsT == null)
            {
                strRes = "上传数据集参数为空！";
                return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(strRes) + "</Error></WebSeriveResult>";
            }

            // The sync call receives a connection string rather than an open connection.
            string tempDBConnection = DatabaseUtility.GetBackConnectionString();
            U860RM_Public.U860RM_Public.ClsStoredCard CClass = new U860RM_Public.U860RM_Public.ClsStoredCard();
            Tracer.WriteLine("UploadVipInfo字符串：" + strQueryXml);
            // Hands over the data and the schema as separate XML strings so that column types
            // survive on the receiving side.
            CClass.SynchoU8VIPInfo(tempDBConnection, dsT.GetXml(), dsT.GetXmlSchema(), ref InsertRows, ref ErrorMsg);
            Tracer.WriteLine("UploadVipInfo字符串：" + dsT.GetXml().ToString());
            Tracer.WriteLine("UploadVipInfo字符串：" + ErrorMsg);

            // Any non-empty message counts as failure, even if rows were reported as inserted.
            if (ErrorMsg.ToString() != "")
            {
                return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(ErrorMsg.ToString()) + "</Error></WebSeriveResult>";
            }
            // On success the row result is Base64 of its UTF-8 text, not DES-encrypted. For
            // example, "3" becomes "Mw==".
            InsertRows = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(InsertRows.ToString()));
            return "<WebSeriveResult>" + InsertRows + "</WebSeriveResult>";
        }
        catch (Exception error)
        {
            Logger.WriteLine(error.Message);
            return "<WebSeriveResult><Error>" + DESCryptoServiceHelper.Encrypt(error.Message) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// Scans the MyFilter elements in document order and returns the Value of the first one whose
    /// Field matches exactly. For example, given &lt;MyFilter Field="OrgCode" Value="001"/&gt;,
    /// asking for "OrgCode" gives "001". A MyFilter without a Field or Value attribute makes this
    /// throw.
    /// </summary>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        XmlNodeList nodes = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodes)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                string value = node.Attributes["Value"].Value;
                return value;
            }
        }
        // An empty string for an absent field lets callers test with IsNullOrEmpty.
        return "";
    }

    /// <summary>
    /// Unlike GetQueryFieldValue, this matches on the element name and returns the whole first
    /// match as XML, or null when there is none.
    /// </summary>
    private string GetQueryFieldText(string queryXml, string filedName)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        XmlNodeList nodes = doc.GetElementsByTagName(filedName);
        if (nodes.Count > 0)
        {
            return nodes.Item(0).OuterXml;
        }
        return null;
    }
}
