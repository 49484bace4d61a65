/*
 * Fetches warehouse stock from a back-end system through a fixed sequence. GetResult first looks
 * up OrgID for the Warehouse field. It then asks the subclass to build a query XML and, when that
 * is non-empty, to send it and return the result as bytes. Subclasses read the public Warehouse,
 * Items, ItemTypes and OrgID fields and report problems through ErrorMessage. PostToServer is a
 * shared helper that POSTs the XML and reads back the reply text.
 */
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Text;
using UFIDA.Retail.Utility;

public abstract class RequireStocksBackSystemAgent
{
    /// <summary>
    /// Filled by GetOrgID at the start of GetResult, so subclasses can rely on it inside
    /// CreateQueryXml and GetResultXml but not before.
    /// </summary>
    public string OrgID;
    /// <summary>
    /// GetResult never writes this itself; subclasses set it, and a null result from GetResult
    /// tells the caller to look here.
    /// </summary>
    public string ErrorMessage;
    public string Warehouse;
    public string Items;
    public string ItemTypes;
    public RequireStocksBackSystemAgent()
    { }

    /// <summary>
    /// The order matters because CreateQueryXml reads the OrgID that GetOrgID has just set.
    /// </summary>
    public byte[] GetResult()
    {
        //1.查询机构ID
        GetOrgID();

        //2.生成从业务系统查询的Xml
        Tracer.WriteLine("开始生成从业务系统查询Xml...");
        string sInXml = CreateQueryXml();
        Tracer.WriteLine("生成从业务系统查询Xml完成，Xml如下：\r\n" + sInXml);
        // A null or empty query ends here with null, so GetResultXml never receives an empty
        // request.
        if (string.IsNullOrEmpty(sInXml)) return null;

        //3.从业务系统查询库存并返回DataBytes
        return GetResultXml(sInXml);
    }


    private void GetOrgID()
    {
        Tracer.WriteLine("正在获取机构ID...");
        // When several warehouse rows share the ID, the one with the latest fdtmlastmodifytime
        // supplies the account ID.
        string sSql = string.Format("SELECT top 1 fchrAccountID FROM warehouse WHERE fchrWarehouseID='{0}' ORDER BY fdtmlastmodifytime DESC ", EscapeSql(Warehouse));
        OrgID = DatabaseUtility.ExecuteScalar(sSql, true);
        Tracer.WriteLine("正在获取机构ID完成。");
    }

    public abstract string GetServiceIP();

    public abstract string CreateQueryXml();
    public abstract byte[] GetResultXml(string sInXml);

    /// <summary>
    /// 转义SQL字符串中的单引号
    /// </summary>
    protected static string EscapeSql(string value)
    {
        // Doubling single quotes keeps a value inside its SQL string literal, for example O'Neil
        // becomes O''Neil.
        return value == null ? null : value.Replace("'", "''");
    }

    /// <summary>
    /// 通过POST请求将xml传送到第三方系统
    /// </summary>
    /// <param name="serviceUrl">第三方系统Url地址</param>
    /// <param name="inXml">传输的xml内容</param>
    /// <param name="strError">返回的错误信息</param>
    /// <returns>返回从第三方系统返回的xml</returns>
    protected string PostToServer(string serviceUrl, string inXml, out string strError)
    {
        string resulfStr = string.Empty;
        strError = string.Empty;
        Stream stream = null;
        try
        {
            //提交Web服务请求，进行数据传递
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(serviceUrl);
            request.Method = "POST";
            request.ContentType = "text/xml";
            // 1000 * 60 * 30 milliseconds is a 30-minute timeout.
            request.Timeout = 1000 * 60 * 30;

            //传递query请求参数
            Stream myRequestStream = request.GetRequestStream();
            byte[] bets = Encoding.Default.GetBytes(inXml);
            myRequestStream.Write(bets, 0, bets.Length);
            myRequestStream.Close();

            //接收返回数据结果
            WebResponse response = request.GetResponse();
            stream = response.GetResponseStream();
            StreamReader sr = new StreamReader(stream);
            resulfStr = sr.ReadToEnd();
            stream.Close();
            sr.Close();
        }
        catch (Exception ex)
        {
            // On failure the message goes to strError and the method returns what was read so far,
            // which is the empty string unless the failure came after ReadToEnd.
            strError = ex.Message;
        }
        finally
        {
            // Closing again here covers exceptions thrown after the response stream was opened but
            // before the explicit Close.
            if (stream != null) stream.Close();
        }
        return resulfStr;
    }
}
