/*
 * Serves discount-card requests for a retail backend. GetResult decrypts the incoming request XML,
 * reads the fintType filter and routes the request to a query, a usage-record insert or a cancel
 * operation. Each operation reads its arguments from MyFilter elements through GetQueryFieldValue,
 * stops at the first one that is missing, and then calls a stored procedure through
 * DatabaseUtility.RunProcRDset. Every reply is wrapped in a WebSeriveResult element. A failure
 * carries its message as UTF-8 bytes, Base64-encoded, inside an Error child, while an empty
 * WebSeriveResult means a write succeeded. Query replies are whatever NetworkUtility.EncodeDataSet
 * produces from the returned data set.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;
using System.Data.SqlClient;
using System.Transactions;
using UFIDA.Retail.Utility;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Wxpay;
using U8RM_LanguageLib;
using UFIDA.Retail.BackendSystem;
using System.Net.Security;

/// <summary>
///DiscountCardHandler 的摘要说明
/// </summary>
public class DiscountCardHandler : WebServiceHandlerBase
{
    private GetMessage getms = new GetMessage();
    /// <summary>
    /// GetResult overwrites this on every call, so it reflects only the latest request. It falls
    /// back to zh-CN when the request has no Language filter or an empty one.
    /// </summary>
    string languageType = "zh-CN";
	public DiscountCardHandler()
	{
    }

    /// <summary>
    /// Decryption and the lookups of fintType and Language run before the try block. An exception
    /// in any of them leaves this method instead of becoming an Error reply.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        string fintType;//请求接口的方式
        string resultXml = "";

        //解密
        queryXml = UFIDA.Retail.Utility.DESCryptoServiceHelper.Decrypt(queryXml);
        // Matching below is exact and case-sensitive against Query, Used and Cancel. A missing
        // filter gives null, which matches none of them and falls through to the invalid-parameter
        // reply.
        fintType = GetQueryFieldValue(queryXml, "fintType");

        languageType = GetQueryFieldValue(queryXml, "Language");
        if (string.IsNullOrEmpty(languageType))
        {
            languageType = "zh-CN";
        }

        try
        {
            //比较请求过程中传入的参数
            if (fintType == "Query")
            {
                resultXml = DCNo_Query(queryXml);
                return resultXml;
            }
            if (fintType == "Used")
            {
                resultXml = DCNo_Used(queryXml);
                return resultXml;
            }
            if (fintType == "Cancel")
            {
                resultXml = DCNo_Cancel(queryXml);
                return resultXml;
            }

            // Reached for null or any value other than the three handled ones. The message is
            // Base64-encoded like every other error, so the reply carries only ASCII text inside
            // the XML.
            resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("操作参数[fintType]值非法！")) + "</Error></WebSeriveResult>";
            return resultXml;
        }
        catch (Exception ex)
        {
            // Logs the message and sends the same text back to the caller, Base64-encoded in the
            // Error element.
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }

    /// <summary>
    /// 折扣卡作废
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    private string DCNo_Cancel(string queryXml)
    {
        XmlDocument doc;
        string ErrorDesc;
        string fchrRetailVouchIDS;

        SqlParameter[] parameters;
        string mError;
        string resultXml;

        try
        {
            doc = new XmlDocument();
            doc.LoadXml(queryXml);
            XmlNode rootNodes = doc.DocumentElement;

            ErrorDesc = "";

            // The value is passed to procDCNoCancel unchanged as a single VarChar parameter.
            fchrRetailVouchIDS = GetQueryFieldValue(queryXml, "fchrRetailVouchIDS");
            if (string.IsNullOrEmpty(fchrRetailVouchIDS) || fchrRetailVouchIDS == "")
            {
                ErrorDesc = "请传入零售单ID！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            parameters = new SqlParameter[]{
                new SqlParameter("@fchrRetailVouchIDS",SqlDbType.VarChar),
                new SqlParameter("@ErrorDesc",SqlDbType.NVarChar)};

            parameters[0].Value = fchrRetailVouchIDS;
            // ErrorDesc is the procedure's only way to report a rejection. ADO.NET needs an
            // explicit Size for a variable-length output parameter, and 4000 is the largest
            // NVarChar length short of MAX.
            parameters[1].Direction = ParameterDirection.Output;
            parameters[1].Size = 4000;

            // The returned data set is ignored here. Success is judged only by the output
            // parameter.
            DatabaseUtility.RunProcRDset("procDCNoCancel", parameters);

            // A NULL output comes back as DBNull, whose ToString is an empty string. So a
            // procedure that leaves ErrorDesc NULL counts as success, the same as one that sets it
            // to an empty string.
            mError = parameters[1].Value.ToString();
            if (mError == "")
            {
                resultXml = "<WebSeriveResult></WebSeriveResult>";
                return resultXml;
            }
            else
            {
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(mError)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return resultXml;
    }

    /// <summary>
    /// 折扣卡使用记录新增
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    private string DCNo_Used(string queryXml)
    {
        XmlDocument doc;
        string ErrorDesc;

        string fchrStoreDefineID;
        string fchrDiscountCardCode;
        string fchrDiscountCardNO;
        string fdtmDate;
        string fchrReceiptID;
        string fchrReceiptNO;
        string fchrOperator;

        SqlParameter[] parameters;
        string mError;
        string resultXml;

        try
        {
            doc = new XmlDocument();
            doc.LoadXml(queryXml);
            XmlNode rootNodes = doc.DocumentElement;

            ErrorDesc = "";

            // Seven fields are checked in this order, and the first missing one decides the
            // message. A request lacking both the store ID and the card code reports only the
            // store ID.
            fchrStoreDefineID = GetQueryFieldValue(queryXml, "fchrStoreDefineID");
            if (string.IsNullOrEmpty(fchrStoreDefineID) || fchrStoreDefineID == "")
            {
                ErrorDesc = "请传入门店ID！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrDiscountCardCode = GetQueryFieldValue(queryXml, "fchrDiscountCardCode");
            if (string.IsNullOrEmpty(fchrDiscountCardCode) || fchrDiscountCardCode == "")
            {
                ErrorDesc = "请传入折扣卡编码！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrDiscountCardNO = GetQueryFieldValue(queryXml, "fchrDiscountCardNO");
            if (string.IsNullOrEmpty(fchrDiscountCardNO) || fchrDiscountCardNO == "")
            {
                ErrorDesc = "请传入折扣卡号码！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            // The date is forwarded as a string without parsing, so procDCNoUseDetail decides
            // which formats it accepts.
            fdtmDate = GetQueryFieldValue(queryXml, "fdtmDate");
            if (string.IsNullOrEmpty(fdtmDate) || fdtmDate == "")
            {
                ErrorDesc = "请传入单据日期！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrReceiptID = GetQueryFieldValue(queryXml, "fchrReceiptID");
            if (string.IsNullOrEmpty(fchrReceiptID) || fchrReceiptID == "")
            {
                ErrorDesc = "请传入零售单ID！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrReceiptNO = GetQueryFieldValue(queryXml, "fchrReceiptNO");
            if (string.IsNullOrEmpty(fchrReceiptNO) || fchrReceiptNO == "")
            {
                ErrorDesc = "请传入单据号！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrOperator = GetQueryFieldValue(queryXml, "fchrOperator");
            if (string.IsNullOrEmpty(fchrOperator) || fchrOperator == "")
            {
                ErrorDesc = "请传入制单人！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            // The assignments below address these parameters by position 0 to 7. Inserting a
            // parameter means shifting those indexes, including output index 7.
            parameters = new SqlParameter[]{
                new SqlParameter("@StoreID",SqlDbType.VarChar),
                new SqlParameter("@DiscountCardCode",SqlDbType.NVarChar),
                new SqlParameter("@DiscountCardNO",SqlDbType.NVarChar),
                new SqlParameter("@fdtmDate",SqlDbType.VarChar),
                new SqlParameter("@fchrReceiptID",SqlDbType.VarChar),
                new SqlParameter("@fchrReceiptNO",SqlDbType.VarChar),
                new SqlParameter("@fchrOperator",SqlDbType.NVarChar),
                new SqlParameter("@ErrorDesc",SqlDbType.VarChar)};

            parameters[0].Value = fchrStoreDefineID;
            parameters[1].Value = fchrDiscountCardCode;
            parameters[2].Value = fchrDiscountCardNO;
            parameters[3].Value = fdtmDate;
            parameters[4].Value = fchrReceiptID;
            parameters[5].Value = fchrReceiptNO;
            parameters[6].Value = fchrOperator;
            parameters[7].Direction = ParameterDirection.Output;
            // The error text here is a VarChar output of size 100, so a longer message from the
            // procedure arrives cut to 100 characters.
            parameters[7].Size = 100;

            // As in the cancel path, the data set is discarded and only ErrorDesc is inspected.
            DatabaseUtility.RunProcRDset("procDCNoUseDetail", parameters);

            // An empty or NULL ErrorDesc means the usage record was accepted.
            mError = parameters[7].Value.ToString();
            if (mError == "")
            {
                resultXml = "<WebSeriveResult></WebSeriveResult>";
                return resultXml;
            }
            else
            {
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(mError)) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
        return resultXml;
    }

    /// <summary>
    /// 折扣卡查询
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns></returns>
    private string DCNo_Query(string queryXml)
    {
        XmlDocument doc;
        string ErrorDesc;

        string fchrStoreDefineID;
        string fchrDiscountCardCode;
        string fchrDiscountCardNO;

        SqlParameter[] parameters;

        System.Data.DataSet dataSetResult;

        string resultXml;
        try
        {
            doc = new XmlDocument();
            doc.LoadXml(queryXml);
            XmlNode rootNodes = doc.DocumentElement;

            ErrorDesc = "";

            fchrStoreDefineID = GetQueryFieldValue(queryXml, "fchrStoreDefineID");
            if (string.IsNullOrEmpty(fchrStoreDefineID) || fchrStoreDefineID == "")
            {
                ErrorDesc = "请传入门店ID！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrDiscountCardCode = GetQueryFieldValue(queryXml, "fchrDiscountCardCode");
            if (string.IsNullOrEmpty(fchrDiscountCardCode) || fchrDiscountCardCode == "")
            {
                ErrorDesc = "请传入折扣卡编码！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            fchrDiscountCardNO = GetQueryFieldValue(queryXml, "fchrDiscountCardNO");
            if (string.IsNullOrEmpty(fchrDiscountCardNO) || fchrDiscountCardNO == "")
            {
                ErrorDesc = "请传入折扣卡号码！";
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ErrorDesc)) + "</Error></WebSeriveResult>";
                return resultXml;
            }

            // This call has no output parameter; the procedure's result sets are the answer.
            parameters = new SqlParameter[]{
                new SqlParameter("@StoreID",SqlDbType.VarChar),
                new SqlParameter("@DiscountCardCode",SqlDbType.NVarChar),
                new SqlParameter("@DiscountCardNO",SqlDbType.NVarChar)};
            parameters[0].Value = fchrStoreDefineID;
            parameters[1].Value = fchrDiscountCardCode;
            parameters[2].Value = fchrDiscountCardNO;

            dataSetResult = DatabaseUtility.RunProcRDset("procDCNoQuery", parameters);

            // Only a null data set counts as a failure. A data set with no tables or zero rows is
            // still encoded and returned as a normal reply.
            if (dataSetResult == null)
            {
                resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("查询失败：返回记录集为空！")) + "</Error></WebSeriveResult>";
            }
            else
            {
                resultXml = NetworkUtility.EncodeDataSet(dataSetResult);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            resultXml = "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }

        return resultXml;
    }

    /// <summary>
    /// 根据请求的字段及赋值返回相应的详细信息
    /// </summary>
    /// <param name="queryXml">查询请求xml</param>
    /// <param name="filedName">请求的字段名</param>
    /// <returns></returns>
    private String GetQueryFieldValue(String queryXml, String filedName)
    {
        // The whole request is parsed again on every call, so a handler parses the same XML once
        // for each field it reads. GetElementsByTagName finds MyFilter elements at any depth, in
        // document order.
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);                       //用查询请求xml直接创建1个XmlDocument对象
        XmlNodeList nodeList = doc.GetElementsByTagName("MyFilter");
        // The first MyFilter whose Field equals filedName exactly wins, and later duplicates are
        // ignored. For example, with <MyFilter Field="fintType" Value="Used"/>, a lookup of
        // fintType returns Used.
        foreach (XmlNode node in nodeList)
        {
            // Every MyFilter visited before a match must carry a Field attribute, and the matching
            // one a Value attribute. Otherwise the attribute indexer gives null and this line
            // throws.
            if (node.Attributes["Field"].Value == filedName)
                return node.Attributes["Value"].Value;
        }
        // Null means the field is absent. Every caller treats it the same as an empty value.
        return null;
    }
}
