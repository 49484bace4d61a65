/*
 * Wraps the member-point, member-profile, coupon and trade-record calls that the store client
 * makes to the management-side online service, along with the local SQL bookkeeping tied to them.
 * Requests are lists of MyFilter field/value pairs, or Filter groups built from SaveData records.
 * SpellXml turns them into a <data> document, DESCryptoServiceHelper encrypts it, and
 * WSOnline.GetResult sends it with the VipPointHandleID key. HaveError pulls a Base64 error text
 * out of an XML reply, and NetworkUtility.DecodeDataSet turns a good reply into a DataSet. Most
 * public methods test IsConnecttion first and report failure as -1 or false with an error string.
 * The static AsyncPointXML carries one prepared point request from SavePointAsync to
 * SavePointAsyncAfterSave, and coupon and trade calls exchange JSON wrapped in CDATA.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using System.Security.Cryptography;
using UFIDA.Retail.WebServiceAgent.Online;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace UFIDA.Retail.Business.Common
{
#region Online
/// <summary>
/// Online积分接口操作类。
/// </summary>
public class VIPOnlineOperater
{
    /// <summary>
    ///record文件夹识别符
    /// </summary>
    private const string VipPointHandleID = "VIPPoint";

    /// <summary>
    /// 积分过滤数据集合类。
    /// </summary>
    public class SaveData
    {
        /// <summary>
        /// 会员卡类ID。
        /// </summary>
        public string vipCardClassID;
        /// <summary>
        /// 上次消费时间。
        /// </summary>
        public string lastConsumerTime;
        /// <summary>
        /// 会员ID。
        /// </summary>
        public string vipConsumerID;
        /// <summary>
        /// 会员卡号。
        /// </summary>
        public string vipCardCode;
        /// <summary>
        /// 零售组织ID。
        /// </summary>
        public string storeDefineID;
        /// <summary>
        /// 零售组织名称。
        /// </summary>
        public string storeName;
        /// <summary>
        /// 积分主键ID。
        /// </summary>
        public string id;
        /// <summary>
        /// 单据编码。
        /// </summary>
        public string code;
        /// <summary>
        /// 积分值。
        /// </summary>
        public string point;
        /// <summary>
        /// 赠送积分值。
        /// </summary>
        public string GivePoint;
        /// <summary>
        /// 会员储值消费金额。
        /// </summary>
        public string gatheringMoney;
        /// <summary>
        /// 负负得正标识。
        /// </summary>
        public bool isNegative;
        /// <summary>
        /// 积分销售金额。
        /// </summary>
        public string pointPayMoney;
        /// <summary>
        /// 原始单据ID。
        /// </summary>
        public string mainID;
        /// <summary>
        /// 积分值描述。
        /// </summary>
        public string desc;
        /// <summary>
        /// 积分操作类型。
        /// </summary>
        public string opType;
        /// <summary>
        /// 消费人员编码。
        /// </summary>
        public string employee;

        /// <summary>
        /// 将积分数据封装至WhereFilter中。
        /// </summary>
        /// <returns></returns>
        public List<MyFilter> GetFilters()
        {
            // Builds one MyFilter per SaveData field, 17 in all, in a fixed order. The point
            // methods append an fintType filter to the returned list and wrap it in a Filter, so
            // each SaveData becomes one <Filter> group of the request. A null field is sent as an
            // empty Value attribute, because MyFilter.ToString escapes null to an empty string.
            List<MyFilter> filters = new List<MyFilter>();
            string myFilter = "";

            MyFilter newFilter = new MyFilter();
            newFilter.field = "fchrVIPConsumerID";
            newFilter.value = this.vipConsumerID;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fnarVIPCardCode";
            newFilter.value = this.vipCardCode;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrStoreDefineID";
            newFilter.value = this.storeDefineID;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrStoreName";
            newFilter.value = this.storeName;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrID";
            newFilter.value = this.id;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrCode";
            newFilter.value = this.code;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fintPoint";
            newFilter.value = this.point;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "flotGivePoint";
            newFilter.value = this.GivePoint;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "flotGatheringMoney";
            newFilter.value = this.gatheringMoney;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fbitNegative";
            // bool.ToString gives "True" or "False", so the flag travels as that text and not as 1
            // or 0.
            newFilter.value = this.isNegative.ToString();
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fdtmLastConsumeTime";
            newFilter.value = this.lastConsumerTime;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "flotPointPayMoney";
            newFilter.value = this.pointPayMoney;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrMainID";
            newFilter.value = this.mainID;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrDesc";
            newFilter.value = this.desc;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fintOpType";
            newFilter.value = this.opType;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrVIPCardClassID";
            newFilter.value = this.vipCardClassID;
            filters.Add(newFilter);

            newFilter = new MyFilter();
            newFilter.field = "fchrEmployee";
            newFilter.value = this.employee;
            filters.Add(newFilter);

            return filters;
        }

        /// <summary>
        /// 将数据SaveData转换为XML节点的格式。
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Renders the same 17 fields in the same order as GetFilters. Each is a self-closing
            // MyFilter element, separated by single spaces, with no <Filter> or <data> wrapper.
            // The first element has no leading space, and no Language condition is added.
            string strFilter = "";

            MyFilter newFilter = new MyFilter();
            newFilter.field = "fchrVIPConsumerID";
            newFilter.value = this.vipConsumerID;
            strFilter = strFilter + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fnarVIPCardCode";
            newFilter.value = this.vipCardCode;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrStoreDefineID";
            newFilter.value = this.storeDefineID;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrStoreName";
            newFilter.value = this.storeName;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrID";
            newFilter.value = this.id;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrCode";
            newFilter.value = this.code;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fintPoint";
            newFilter.value = this.point;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "flotGivePoint";
            newFilter.value = this.GivePoint;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "flotGatheringMoney";
            newFilter.value = this.gatheringMoney;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fbitNegative";
            newFilter.value = this.isNegative.ToString();
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fdtmLastConsumeTime";
            newFilter.value = this.lastConsumerTime;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "flotPointPayMoney";
            newFilter.value = this.pointPayMoney;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrMainID";
            newFilter.value = this.mainID;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrDesc";
            newFilter.value = this.desc;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fintOpType";
            newFilter.value = this.opType;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrVIPCardClassID";
            newFilter.value = this.vipCardClassID;
            strFilter = strFilter + " " + newFilter.ToString();

            newFilter = new MyFilter();
            newFilter.field = "fchrEmployee";
            newFilter.value = this.employee;
            strFilter = strFilter + " " + newFilter.ToString();
            return strFilter;
        }
    }

    /// <summary>
    /// 一组过滤条件，对应一个Filter节点。
    /// </summary>
    public class Filter
    {
        /// <summary>
        /// 过滤条件列表。
        /// </summary>
        public List<MyFilter> myFilters;

        public Filter()
        {
            // Starts with an empty list so ToString works before any condition is added. The point
            // methods replace this list with the one returned by SaveData.GetFilters.
            myFilters = new List<MyFilter>();
        }

        /// <summary>
        /// 转换为Filter节点，并附加当前界面语言。
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Concatenates the conditions inside one <Filter> element with no separator between
            // them. It always closes with an extra Language condition whose value is the escaped
            // UICultureName system parameter. For conditions A and B the result is
            // <Filter>AB<MyFilter Field="Language" .../></Filter>, so every group sent through
            // this class carries the UI language.
            string strFilter = "<Filter>";
            foreach (MyFilter myFilter in myFilters)
            {
                strFilter = strFilter + myFilter.ToString();
            }
            strFilter = strFilter + "<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + EscapeXmlAttribute(Tools.GetStringSysPara("UICultureName")) + "\" RMark=\"\"/></Filter>";
            return strFilter;
        }
    }

    /// <summary>
    /// 单个过滤条件，对应一个MyFilter节点。
    /// </summary>
    public class MyFilter
    {
        /// <summary>
        /// field is written as the Field attribute the service reads. expression, lMark and rMark
        /// become the Expression, LMark and RMark attributes. value becomes the Value attribute
        /// unless isJason is set.
        /// </summary>
        public string field;
        public string expression;
        public string lMark;
        public string rMark;
        public string value;
        /// <summary>
        /// 值是否作为节点内容（JSON数据）输出。
        /// </summary>
        public bool isJason;

        /// <summary>
        /// The defaults give an equality condition with empty marks and value, so callers only set
        /// field and value. isJason keeps the bool default false.
        /// </summary>
        public MyFilter()
        {
            field = "";
            expression = "=";
            lMark = "";
            rMark = "";
            value = "";
        }

        public override string ToString()
        {
            // When isJason is true, value is written unescaped as element content and the Value
            // attribute stays empty. Callers put JSON inside a CDATA section, and escaping here
            // would turn the section markers into entities and break it. The other attributes are
            // still escaped.
            if (isJason)
            {
                return string.Format("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"\" RMark=\"{4}\">{3}</MyFilter>", EscapeXmlAttribute(field), EscapeXmlAttribute(expression), EscapeXmlAttribute(lMark), value, EscapeXmlAttribute(rMark));
            }
            // Otherwise every attribute, value included, goes through EscapeXmlAttribute. A value
            // such as a&"b becomes a&amp;&quot;b, and a null value becomes an empty attribute.
            return string.Format("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", EscapeXmlAttribute(field), EscapeXmlAttribute(expression), EscapeXmlAttribute(lMark), EscapeXmlAttribute(value), EscapeXmlAttribute(rMark));
        }
    }

    /// <summary>
    /// 是否启用会员积分在线。
    /// </summary>
    /// <returns></returns>
    public static bool IsVIPOnline()
    {
        // Reads the VipPointOnLine boolean system parameter only; no network call is made.
        bool result = false;
        result = Tools.GetBoolSysPara("VipPointOnLine");
        return result;
    }

    /// <summary>
    /// 检查与管理端服务的连接。
    /// </summary>
    /// <returns></returns>
    public static bool IsConnecttion()
    {
        bool result = false;
        try
        {
            string url = string.Format("http://{0}:{1}", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));
            bool enableProxy = false;
            // Each proxy setting is read only when its parameter exists. Missing ones leave the
            // proxy off and the domain, user and password empty. A stored value of another type
            // makes its cast throw, and the empty catch turns that into false.
            if (SysPara.GetSysPara("EnableProxy") != null)
            {
                enableProxy = (bool)SysPara.GetSysPara("EnableProxy");
            }
            string proxyDomain = "";
            string proxyUser = "";
            string proxyPwd = "";
            if (SysPara.GetSysPara("ProxyDomain") != null)
            {
                proxyDomain = (string)SysPara.GetSysPara("ProxyDomain");
            }
            if (SysPara.GetSysPara("ProxyUser") != null)
            {
                proxyUser = (string)SysPara.GetSysPara("ProxyUser");
            }
            if (SysPara.GetSysPara("ProxyPwd") != null)
            {
                proxyPwd = (string)SysPara.GetSysPara("ProxyPwd");
            }
            // Tools.TestWebConnnection decides reachability. Any exception in this method also
            // gives false, so callers treat every failure as disconnected.
            result = Tools.TestWebConnnection(url, enableProxy, proxyUser, proxyPwd, proxyDomain);
        }
        catch
        {
        }
        return result;
    }

    /// <summary>
    /// 转义SQL字符串常量中的单引号。
    /// </summary>
    private static string EscapeSqlValue(string value)
    {
        // Doubles each single quote so the value can sit inside a '...' SQL literal; O'Neil
        // becomes O''Neil. Null becomes an empty string, so a null ID only matches rows whose key
        // is empty.
        return value == null ? string.Empty : value.Replace("'", "''");
    }

    /// <summary>
    /// 转义XML属性值中的特殊字符。
    /// </summary>
    private static string EscapeXmlAttribute(string value)
    {
        // SecurityElement.Escape replaces &, <, >, " and ' with entities, so a<b becomes a&lt;b.
        // Null becomes an empty string, so the text null is never written.
        return value == null ? string.Empty : System.Security.SecurityElement.Escape(value);
    }

    #region 私有方法 SpellXml、HaveError、DoOnlineWork
    /// <summary>
    /// 组合MyFilter为xml格式。
    /// </summary>
    /// <param name="listFilter">多个过滤条件。</param>
    /// <returns></returns>
    public static string SpellXml(List<MyFilter> listFilter)
    {
        // Joins the conditions with single spaces into one <Filter> inside <data>, followed by a
        // trailing space after </data>. Unlike Filter.ToString, it adds no Language condition. An
        // empty list gives <data><Filter></Filter></data> with the trailing space.
        string strSpellXml = "";

        foreach (MyFilter filterString in listFilter)
        {
            if (strSpellXml.Length == 0)
            {
                strSpellXml = strSpellXml + filterString.ToString();
            }
            else
            {
                strSpellXml = strSpellXml + " " + filterString.ToString();
            }
        }

        strSpellXml = "<data><Filter>" + strSpellXml + "</Filter></data> ";

        return strSpellXml;
    }

    /// <summary>
    /// 组合xml格式合成data节点内容。
    /// </summary>
    /// <param name="listFilter">Filter条件列表。</param>
    /// <returns></returns>
    public static string SpellXml(List<Filter> listFilter)
    {
        // Puts each Filter's text, Language condition included, inside one <data> element,
        // separated by spaces. A request about two SaveData records therefore carries two <Filter>
        // groups: <data><Filter>...</Filter> <Filter>...</Filter></data>.
        string strSpellXml = "";

        foreach (Filter filter in listFilter)
        {
            if (strSpellXml.Length == 0)
            {
                strSpellXml = strSpellXml + filter.ToString();
            }
            else
            {
                strSpellXml = strSpellXml + " " + filter.ToString();
            }
        }

        strSpellXml = "<data>" + strSpellXml + "</data> ";

        return strSpellXml;
    }

    /// <summary>
    /// 判断XML是否存在错误，并返回错误描述。
    /// </summary>
    /// <param name="text">XML字符串。</param>
    /// <returns>返回错误描述。</returns>
    public static string HaveError(string text)
    {
        // An empty result means no error was found. The reply must be XML whose root has a direct
        // child named Error, and that node's text is decoded as Base64 of a UTF-8 message. A reply
        // that is not XML, or whose Error text is not Base64, is only logged and also gives an
        // empty string, so callers treat it as success.
        string errorString = "";
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(text);
            XmlElement xmlRoot = doc.DocumentElement;

            XmlNode nodeErr = xmlRoot.SelectSingleNode("Error");
            if (nodeErr != null)
            {
                // The Error text is decoded exactly as sent; no trimming or other checks are
                // applied before Convert.FromBase64String.
                byte[] buffer = Convert.FromBase64String(nodeErr.InnerText);
                errorString = Encoding.UTF8.GetString(buffer);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine("解析VIP在线保存积分的返回串错误！详细：" + text);
        }
        return errorString;
    }
    #endregion

    /// <summary>
    /// 查询指定会员积分。
    /// </summary>
    /// <param name="vipConsumerID">会员ID。</param>
    /// <param name="errorString">错误描述。</param>
    /// <returns></returns>
    public static double QueryPoint(string vipConsumerID, ref string errorString, ref DataTable dtPoint)
    {
        // Returns -1 with errorString set on an empty ID, no connection, a service error or an
        // exception. Otherwise it returns the fintTotals value of the first reply row, or 0 when
        // the reply has no usable row. The double return type carries the -1 failure marker as
        // well.
        errorString = "";
        DataSet returnDs = null;
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            //Online：
            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            //fintType,根据实际情况进行区分，其中0为查询。
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "0";
            filters.Add(filter);
            //fchrVIPConsumerID：会员Key。
            filter = new MyFilter();
            filter.field = "fchrVIPConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);
            // An empty reply gives a null DataSet with no error text, so execution falls through
            // to the 0 result below.
            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }

            double point = 0;
            // The first column of the first row must be non-null and non-DBNull for the row to
            // count. Only then is the total read from fintTotals, which must exist; a missing
            // column throws, and the catch returns -1 with AlertMsg.
            if (returnDs != null
               && returnDs.Tables.Count > 0
               && returnDs.Tables[0].Rows.Count > 0
               && returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0]
            )
            {
                if (returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0])
                {
                    point = Tools.GetDblColumnValue(returnDs.Tables[0].Rows[0]["fintTotals"]);
                    // dtPoint receives the whole first table only when a usable row exists;
                    // otherwise the caller's table is left untouched.
                    dtPoint = returnDs.Tables[0];
                }
            }

            return point;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 刷新会员积分值
    /// </summary>
    /// <param name="vipConsumerID">会员ID。</param>
    /// <param name="errorString">错误描述。</param>
    /// <returns></returns>
    public static bool RefreshVipPoint(IDbTransaction transaction, string vipConsumerID, ref string errorString)
    {
        // Brings the six local VipConsumer point columns in line with the service. Returns true
        // when the values already match, when no local consumer row exists, when the reply has no
        // usable row, or after the rewrite. Returns false with errorString set on an empty ID, no
        // connection, a service error or an exception.
        bool result = false;
        errorString = "";
        DataSet returnDs = null;
        try
        {
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }

            // This first connection test gates the request. A second test further down decides
            // whether pending offline sales are added.
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            //Online：
            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            //fintType,根据实际情况进行区分，其中0为查询。
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "0";
            filters.Add(filter);
            //fchrVIPConsumerID：会员Key。
            filter = new MyFilter();
            filter.field = "fchrVIPConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);
            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }

            double point = 0;
            if (returnDs != null
               && returnDs.Tables.Count > 0
               && returnDs.Tables[0].Rows.Count > 0
               && returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0]
            )
            {
                if (returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0])
                {
                    point = Tools.GetDblColumnValue(returnDs.Tables[0].Rows[0]["fintTotals"]);
                    DataTable dtPoint = returnDs.Tables[0];
                    //更新会员积分
                    if (dtPoint != null
                        && dtPoint.Rows.Count == 1
                        && dtPoint.Columns.Count == 7)
                    {
                        // The rewrite runs only when the reply is a single row with exactly seven
                        // columns. Any other shape leaves the local values untouched, and the
                        // method still returns true.
                        DataRow dr = dtPoint.Rows[0];
                        // Sums the six local point columns, with NULL read as 0, into a
                        // DECIMAL(28,6) balance for this consumer. This balance is compared with
                        // the online fintTotals. Local columns 50, 0, 10, 40, 0 and -20 give 80.
                        string strSQL = string.Format(" SELECT CONVERT(DECIMAL(28,6), ISNULL(dbo.VipConsumer.fintMinusTotal, 0)\r\n                                                      + ISNULL(dbo.VipConsumer.fintReturnTotal, 0) + ISNULL(dbo.VipConsumer.flotInitialTotal, 0) + ISNULL(dbo.VipConsumer.fintTotal, 0)\r\n                                                      + ISNULL(dbo.VipConsumer.fintInitTotal, 0) + ISNULL(dbo.VipConsumer.fintPointPayTotal, 0)) AS flotPointBalance FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='{0}'",
                                                       EscapeSqlValue(vipConsumerID));
                        object retObj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                        // No local row exists for this consumer, so there is nothing to rewrite
                        // and the method ends with success.
                        if (retObj == null)
                        {
                            return true;
                        }
                        double dbPoint = Tools.GetDblColumnValue(retObj);
                        // The two values are compared as doubles. Equal balances skip every write
                        // below.
                        if (point != dbPoint)
                        {
                            double SumCurrentPoint = 0;
                            double SumPointPay = 0;
                            double SumReturnPoint = 0;
                            // The connection is tested again here. If the link has dropped since
                            // the request and the VipAllowSaleOffLineWhenPointOnLine parameter
                            // allows offline sales, three totals are summed from local vouchers
                            // not yet exported or counted (fbitExport 0, fbitCalcVIP 0,
                            // ftinPayment 2). They are point payments outside presell state 6,
                            // positive current points and negative current points, and they keep
                            // offline activity on top of the online figures.
                            if (!IsConnecttion() && SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                //VipAllowSaleOffLineWhenPointOnLine
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6",
                                    EscapeSqlValue(vipConsumerID));
                                SumPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                                //本次可获得积分
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND flotCurrentPoint>0",
                                    EscapeSqlValue(vipConsumerID));
                                SumCurrentPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND flotCurrentPoint<0",
                                    EscapeSqlValue(vipConsumerID));
                                SumReturnPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                            }
                            // Each online column is written back, and three of them get the
                            // pending sums added. Online fintTotal 100 with pending positive
                            // points 20 is stored as 120. When the sums were not computed they
                            // stay 0, and the online values are stored unchanged.
                            strSQL = string.Format(@"SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'",
                        Tools.GetDblColumnValue(dr["fintMinusTotal"]).ToString(),
                        (Tools.GetDblColumnValue(dr["fintReturnTotal"]) + SumReturnPoint).ToString(),
                        Tools.GetDblColumnValue(dr["flotInitialTotal"]).ToString(),
                        (Tools.GetDblColumnValue(dr["fintTotal"]) + SumCurrentPoint).ToString(),
                        Tools.GetDblColumnValue(dr["fintInitTotal"]).ToString(),
                         (Tools.GetDblColumnValue(dr["fintPointPayTotal"]) + SumPointPay).ToString(), EscapeSqlValue(vipConsumerID));
                            // With no transaction the statement runs on its own connection.
                            // Otherwise it joins the caller's transaction, so a rollback there
                            // also undoes the rewrite.
                            if (transaction == null)
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                            else
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);
                        }
                    }
                }
            }
            result = true;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.ToString());
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
        return result;
    }

    /// <summary>
    /// 重置会员积分：联机查询失败时本地积分不可信，清零后待联机刷新。
    /// </summary>
    /// <param name="vipConsumerID">会员ID。</param>
    public static void ResetVipPoint(string vipConsumerID)
    {
        // Sets all six point columns of this consumer to zero. The ID is passed as a SQL
        // parameter, so no quoting is needed. Errors are not caught here and reach the caller.
        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
            "UPDATE VipConsumer SET fintMinusTotal=0,fintReturnTotal=0,flotInitialTotal=0,fintTotal=0,fintInitTotal=0,fintPointPayTotal=0 WHERE fchrVipConsumerID=@id",
            new System.Data.SqlClient.SqlParameter("@id", vipConsumerID));
    }

    /// <summary>
    /// 查询指定会员积分。
    /// </summary>
    /// <param name="filters">过滤条件。</param>
    /// <param name="errString">错误描述。</param>
    /// <returns></returns>
    public static DataSet DoQueryPoint(List<MyFilter> filters, ref string errString)
    {
        // Follows the same path as the single-group DoOnlineWork: build, encrypt, call with
        // VipPointHandleID, look for an Error node, then decode. It returns null on error, with
        // errString holding the service message or ExceptionMsg.
        errString = "";
        string ret = "";
        string myError = "";
        DataSet ds = null;
        string sqlCmd = SpellXml(filters);
        try
        {
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);

            WSOnline myWebServiceEx = new WSOnline();
            ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
            errString = HaveError(ret);
            if (errString == "")
            {
                ds = NetworkUtility.DecodeDataSet(ret);
            }
            else
            {
                Logger.WriteLine("管理端错误提示:" + errString);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            errString = WSOnlineAgent.ExceptionMsg;
        }

        return ds;
    }

    /// <summary>
    /// 积分兑换接口。
    /// </summary>
    /// <param name="datas"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static bool PointPay(List<SaveData> datas, ref string errorString)
    {
        // Returns true only when the service answered without error text. A null or empty list, or
        // a first record without vipConsumerID, fails before any network call. Only the first
        // record's consumer ID is checked.
        errorString = "";
        DataSet returnDs = null;
        bool result = false;
        try
        {
            if (datas == null || datas.Count == 0 || string.IsNullOrEmpty(datas[0].vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            #region online接口
            string onlineErr = "";
            List<Filter> filters = new List<Filter>();
            // Each SaveData becomes its own <Filter> group with its 17 fields plus fintType 3, and
            // Filter.ToString adds the Language condition. The whole list goes out in one request.
            foreach (SaveData data in datas)
            {
                Filter filter = new Filter();
                List<MyFilter> myfilter = data.GetFilters();
                MyFilter my = new MyFilter();
                my.field = "fintType";
                my.value = "3";
                myfilter.Add(my);
                filter.myFilters = myfilter;
                filters.Add(filter);
            }

            // The returned DataSet is not read; only the error text decides the result.
            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = HaveError(onlineErr);
                return result;
            }
            #endregion
            return true;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 积分兑换接口，异步上传。
    /// </summary>
    /// <param name="datas"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static bool PointPayAsync(List<SaveData> datas, ref string errorString)
    {
        // Uses the same validation and request body as PointPay, but starts the call with
        // GetResultAsync and returns true once it is sent. The service's answer is only logged by
        // the completion handler, so the caller is not told whether it was accepted.
        errorString = "";
        DataSet returnDs = null;
        bool result = false;
        bool serviceConnect = false;

        string onlineErr = "";
        try
        {
            if (datas == null || datas.Count == 0 || string.IsNullOrEmpty(datas[0].vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }
            serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            #region online接口

            List<Filter> filters = new List<Filter>();
            foreach (SaveData data in datas)
            {
                Filter filter = new Filter();
                List<MyFilter> myfilter = data.GetFilters();
                MyFilter my = new MyFilter();
                my.field = "fintType";
                my.value = "3";
                myfilter.Add(my);
                filter.myFilters = myfilter;
                filters.Add(filter);
            }
            string sqlCmd = SpellXml(filters);
            // Logs the plain XML through Tracer before it is encrypted.
            Tracer.WriteLine("VIP在线字符串：" + sqlCmd);
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            // Runs when the call completes. A null e.Error means a reply arrived, and it is
            // logged. On error, a missing InnerException makes the log line itself throw, and the
            // inner catch logs that instead.
            myWebServiceEx.GetResultCompleted += (sender, e) =>
            {
                try
                {
                    if (e.Error == null)
                    {
                        string ret = e.Result;
                        Logger.WriteLine("异步上传积分:" + ret);
                    }

                    else
                    {
                        Logger.WriteLine("异步上传积分：" + e.ToString() + e.Error.InnerException.ToString());
                    }
                }
                catch (Exception err)
                {

                    Logger.WriteLine("异步上传积分：" + err.ToString());
                }

            };
            myWebServiceEx.GetResultAsync(VipPointHandleID, sqlCmd);
            #endregion
            return true;
        }
        catch (Exception idErr)
        {
            Logger.WriteLine("执行PointPayAsync 出现异常：" + idErr.ToString());
            return false;
        }
    }

    /// <summary>
    /// 会员积分操作接口。
    /// </summary>
    /// <param name="datas">多个积分数据。</param>
    /// <param name="errorString">错误描述。</param>
    /// <returns></returns>
    public static bool SavePoint(List<SaveData> datas, ref string errorString)
    {
        // Synchronous point save with the same checks as PointPay. Each record's group carries
        // fintType 1, and the service's error text is passed back unchanged.
        errorString = "";
        DataSet returnDs = null;
        bool result = false;

        try
        {
            if (datas == null || datas.Count == 0 || string.IsNullOrEmpty(datas[0].vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            #region online接口
            string onlineErr = "";
            List<Filter> filters = new List<Filter>();
            foreach (SaveData data in datas)
            {
                Filter filter = new Filter();
                List<MyFilter> myfilter = data.GetFilters();
                MyFilter my = new MyFilter();
                my.field = "fintType";
                my.value = "1";
                myfilter.Add(my);
                filter.myFilters = myfilter;
                filters.Add(filter);
            }

            // One request covers all records, so the service either reports one error for the
            // batch or none.
            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            #endregion
            return true;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// Holds one prepared, unencrypted request between SavePointAsync and SavePointAsyncAfterSave.
    /// Because it is static, every caller in the process shares this single slot, and a second
    /// SavePointAsync before the send replaces the first.
    /// </summary>
    static string _AsyncPointXML = "";

    /// <summary>
    /// 异步保存积分，因为需要事物控制，所以需要先准备好xml，然后在外部事物提交之后再提交服务器
    /// </summary>
    static public string AsyncPointXML { get { return _AsyncPointXML; } set { _AsyncPointXML = value; } }

    /// <summary>
    /// First of two steps. It builds the same fintType 1 request as SavePoint but only stores the
    /// XML in AsyncPointXML. That lets it run inside the caller's database transaction, with the
    /// send left to SavePointAsyncAfterSave after the commit. The connection is still tested here;
    /// a failed test returns false with DisConnectMsg and leaves AsyncPointXML unchanged.
    /// </summary>
    public static bool SavePointAsync(List<SaveData> datas, ref string errorString)
    {
        errorString = "";
        DataSet returnDs = null;
        bool result = false;
        bool serviceConnect = false;

        string onlineErr = "";
        try
        {
            if (datas == null || datas.Count == 0 || string.IsNullOrEmpty(datas[0].vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }
            serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            #region online接口

            List<Filter> filters = new List<Filter>();
            foreach (SaveData data in datas)
            {
                Filter filter = new Filter();
                List<MyFilter> myfilter = data.GetFilters();
                MyFilter my = new MyFilter();
                my.field = "fintType";
                my.value = "1";
                myfilter.Add(my);
                filter.myFilters = myfilter;
                filters.Add(filter);
            }
            string sqlCmd = SpellXml(filters);
            Tracer.WriteLine("VIPSave在线字符串准备数据：" + sqlCmd);
            // Nothing is sent yet; the stored XML waits for SavePointAsyncAfterSave.
            AsyncPointXML = sqlCmd;

            #endregion
            return true;
        }
        catch (Exception idErr)
        {
            Logger.WriteLine("执行SavePointAsync 出现异常：" + idErr.ToString());
            errorString = WSOnlineAgent.AlertMsg;
            return false;
        }
    }

    /// <summary>
    /// Second step. It encrypts and sends the XML held in AsyncPointXML, then clears it. Returns
    /// false with an empty errorString when nothing was prepared. True only means the call was
    /// started; the reply is logged by the completion handler and not returned.
    /// </summary>
    public static bool SavePointAsyncAfterSave(ref string errorString)
    {
        errorString = "";
        bool result = false;
        bool serviceConnect = false;

        string onlineErr = "";
        try
        {
            // Read from the shared slot, so it is whatever the last SavePointAsync in this process
            // stored.
            string sqlCmd = AsyncPointXML;
            if (string.IsNullOrEmpty(sqlCmd))
                return false;
            Tracer.WriteLine("VIPSave在线字符串数据上传：" + sqlCmd);
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            myWebServiceEx.GetResultCompleted += (sender, e) =>
            {
                try
                {
                    if (e.Error == null)
                    {
                        string ret = e.Result;
                        Logger.WriteLine("异步上传积分Save:" + ret);
                    }

                    else
                    {
                        Logger.WriteLine("异步上传积分Save：" + e.ToString() + e.Error.InnerException.ToString());
                    }
                }
                catch (Exception err)
                {

                    Logger.WriteLine("异步上传积分Save：" + err.ToString());
                }

            };
            myWebServiceEx.GetResultAsync(VipPointHandleID, sqlCmd);

            // Cleared right after the send starts, so a second call without a new SavePointAsync
            // returns false instead of sending the same points again. If encryption or the call
            // start throws first, the XML stays for another attempt.
            AsyncPointXML = string.Empty;

            return true;
        }
        catch (Exception idErr)
        {
            Logger.WriteLine("执行SavePointAsync 出现异常：" + idErr.ToString());
            errorString = WSOnlineAgent.AlertMsg;
            return false;
        }
    }

    /// <summary>
    /// 会员余额抵用。
    /// </summary>
    /// <param name="datas"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static bool VipMinusRecords(List<SaveData> datas, ref string errorString)
    {
        // Same pattern as SavePoint, with fintType 2 on each record's group. True means the
        // service returned no error text.
        errorString = "";
        DataSet returnDs = null;
        bool result = false;

        string onlineErr = "";
        try
        {
            if (datas == null || datas.Count == 0 || string.IsNullOrEmpty(datas[0].vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0019;
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            #region online接口

            List<Filter> filters = new List<Filter>();
            foreach (SaveData data in datas)
            {
                Filter filter = new Filter();
                List<MyFilter> myfilter = data.GetFilters();
                MyFilter my = new MyFilter();
                my.field = "fintType";
                my.value = "2";
                myfilter.Add(my);
                filter.myFilters = myfilter;
                filters.Add(filter);
            }

            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            #endregion
            return true;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 执行Online相关，统一动作处理。
    /// </summary>
    /// <param name="filters"></param>
    /// <param name="errString"></param>
    /// <returns></returns>
    public static DataSet DoOnlineWork(List<MyFilter> filters, ref string errString)
    {
        // Shared request path for single-group calls. SpellXml builds
        // <data><Filter>...</Filter></data>, the text is encrypted and sent with VipPointHandleID,
        // and an Error node in the reply becomes errString. A good non-empty reply is decoded into
        // a DataSet. An empty reply gives null with an empty errString, so callers must handle a
        // null result without an error. Exceptions give ExceptionMsg and null.
        errString = "";
        string ret = "";
        string myError = "";
        Logger.WriteLine("VIP在线字符串MyFilter：" + filters);
        DataSet ds = null;
        string sqlCmd = SpellXml(filters);
        try
        {
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);

            // HaveError only runs on a non-empty reply, so an empty reply is never parsed.
            if (!string.IsNullOrEmpty(ret))
                errString = HaveError(ret);
            if (errString == "")
            {
                if (!string.IsNullOrEmpty(ret))
                {
                    ds = NetworkUtility.DecodeDataSet(ret);
                }
            }
            else
            {
                Logger.WriteLine("管理端错误提示:" + errString);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            errString = WSOnlineAgent.ExceptionMsg;
        }

        return ds;
    }

    /// <summary>
    /// Multi-group variant. Each Filter becomes one &lt;Filter&gt; group with its Language
    /// condition, and the plain XML is logged before encryption. Error and empty-reply handling
    /// match the single-group overload.
    /// </summary>
    public static DataSet DoOnlineWork(List<Filter> filters, ref string errString)
    {
        errString = "";
        string ret = "";
        string myError = "";
        DataSet ds = null;
        string sqlCmd = SpellXml(filters);
        Logger.WriteLine("VIP在线字符串Filter：" + sqlCmd);
        try
        {
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
            if (!string.IsNullOrEmpty(ret))
                errString = HaveError(ret);
            if (errString == "")
            {
                if (!string.IsNullOrEmpty(ret))
                {
                    ds = NetworkUtility.DecodeDataSet(ret);
                }
            }
            else
            {
                Logger.WriteLine("管理端错误提示:" + errString);
            }
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            errString = WSOnlineAgent.ExceptionMsg;
        }

        return ds;
    }

    /// <summary>
    /// Sends an already built XML document unchanged and returns the raw reply text rather than a
    /// DataSet. errString carries any Error node text or ExceptionMsg, and the reply is returned
    /// even when it held an error.
    /// </summary>
    public static string DoOnlineWork(string xmlString, ref string errString)
    {
        errString = "";
        string ret = "";
        try
        {
            Tracer.WriteLine("VIP在线字符串：" + xmlString);
            xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
            WSOnline myWebServiceEx = new WSOnline();
            ret = myWebServiceEx.GetResult(VipPointHandleID, xmlString);
            if (!string.IsNullOrEmpty(ret))
                errString = HaveError(ret);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            errString = WSOnlineAgent.ExceptionMsg;
        }
        return ret;
    }

    #region 失败单据处理

    /// <summary>
    /// 删除指定失败的积分上传记录
    /// </summary>
    /// <param name="datas"></param>
    public static void DeleteFailedRecord(List<SaveData> datas, IDbTransaction transaction)
    {
        // Builds one DELETE per record into a single batch, so the whole list goes in one call.
        // IDs are quote-escaped, and an empty list sends nothing.
        try
        {
            string sql = "";
            foreach (SaveData data in datas)
            {
                sql += string.Format("DELETE FROM  OnLineFailedRecord WHERE fchrID='{0}';", EscapeSqlValue(data.id));
            }

            if (sql.Length > 0)
            {
                // The caller's transaction is used when the data service is enabled or the
                // transaction has a live connection, so the delete commits or rolls back with the
                // caller's work. Otherwise it runs on its own connection. Failures are only logged
                // and are not reported to the caller.
                if (AppConfig.Instance.UseDataService || (transaction != null && transaction.Connection != null))
                {
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                }
                else
                {
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                }
            }
        }
        catch (Exception err)
        {
            Logger.WriteLine(UFIDA_Retail_Business_Common.RES_STR_INFO_0024 + err.Message);
        }
    }

    /// <summary>
    /// 删除指定失败的积分上传记录
    /// </summary>
    /// <param name="data"></param>
    public static void DeleteFailedRecord(SaveData data, IDbTransaction transaction)
    {
        try
        {
            string sql = string.Format("DELETE FROM  OnLineFailedRecord WHERE fchrID='{0}';", EscapeSqlValue(data.id));

            // Same routing as the list overload: the caller's transaction when the data service is
            // on or the transaction has a connection, otherwise a separate connection. Errors are
            // only logged.
            if (AppConfig.Instance.UseDataService || (transaction != null && transaction.Connection != null))
            {
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
            }
            else
            {
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
            }
        }
        catch (Exception err)
        {
            Logger.WriteLine(UFIDA_Retail_Business_Common.RES_STR_INFO_0024 + err.Message);
        }
    }

    /// <summary>
    /// 保存积分失败记录
    /// </summary>
    /// <param name="datas"></param>
    public static void SaveFailedRecord(List<SaveData> datas)
    {
        // Inserts one OnLineFailedRecord row per record, with type 1, the record ID, its card code
        // and the local time as yyyy-MM-dd HH:mm:ss. All rows go in one batch on their own
        // connection. Errors are logged and swallowed, so a failed insert leaves nothing for
        // CancelFailedRecord to pick up.
        try
        {
            string sql = "";
            foreach (SaveData data in datas)
            {
                sql += string.Format("INSERT INTO OnLineFailedRecord(fchrID,fdtmDate,fchrCode,ftinType) VALUES('{0}','{1}','{2}',1);", EscapeSqlValue(data.id), System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), EscapeSqlValue(data.vipCardCode));
            }

            if (sql.Length > 0)
            {
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
            }
        }
        catch (Exception err)
        {
            Logger.WriteLine(UFIDA_Retail_Business_Common.RES_STR_INFO_0023 + err.Message);
        }
    }

    /// <summary>
    /// 保存积分失败记录
    /// </summary>
    /// <param name="data"></param>
    public static void SaveFailedRecord(SaveData data)
    {
        // Type 1 matches what the list overload writes and is one of the types CancelFailedRecord
        // collects.
        SaveFailedRecord(data, 1);
    }

    /// <summary>
    /// 保存积分失败记录
    /// </summary>
    /// <param name="data"></param>
    public static void SaveFailedRecord(SaveData data, int type)
    {
        try
        {
            // The type is written as a bare number. CancelFailedRecord collects types 1 and 9 and
            // later deletes types 1, 8 and 9.
            string sql = string.Format("INSERT INTO OnLineFailedRecord(fchrID,fdtmDate,fchrCode,ftinType) VALUES('{0}','{1}','{2}',{3});", EscapeSqlValue(data.id), System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), EscapeSqlValue(data.vipCardCode), type);

            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
        }
        catch (Exception err)
        {
            Logger.WriteLine(UFIDA_Retail_Business_Common.RES_STR_INFO_0023 + err.Message);
        }
    }

    /// <summary>
    /// 取消失败记录
    /// </summary>
    /// <param name="errorstring"></param>
    public static void CancelFailedRecord(ref string errorstring)
    {
        // Sends one cancel request for all locally recorded failures of type 1 or 9, then deletes
        // them once the service reports no error. With no such rows, or no connection, it returns
        // early and leaves errorstring as the caller passed it.
        try
        {
            string sql = "SELECT distinct fchrID FROM OnLineFailedRecord  WITH(NOLOCK) WHERE ftinType IN (1,9)";

            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

            if (dt == null || dt.Rows.Count == 0) return;

            // Logs the result of one connection test; the condition below runs a second test.
            Logger.WriteLine(IsConnecttion() + "");

            if (!IsConnecttion())
            {
                return;
            }

            errorstring = "";
            string onlineErr = "";
            DataSet returnDs = null;

            // Joins the distinct IDs with commas into one value, so rows A and B give A,B, sent in
            // a single fchrID condition.
            string mainIDs = "";
            foreach (DataRow dr in dt.Rows)
            {
                if (mainIDs.Length == 0)
                {
                    mainIDs = mainIDs + dr["fchrID"].ToString();
                }
                else
                {
                    mainIDs = mainIDs + "," + dr["fchrID"].ToString();
                }
            }
            // Hand-built request. fintType is the integer value of VIPPointOperaterType.Cancel,
            // printed with format D, and the ID list is attribute-escaped. No Language condition
            // is added.
            string OnlineStr = " <data><Filter>"
                                     + "<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"" + VIPPointOperaterType.Cancel.ToString("D") + "\" RMark=\"\"/>"
                                     + "<MyFilter Field=\"fchrID\" Expression=\"=\" LMark=\"\" Value=\"" + EscapeXmlAttribute(mainIDs) + "\" RMark=\"\"/>"
                                     + "</Filter></data>";
            OnlineStr = DESCryptoServiceHelper.Encrypt(OnlineStr);
            WSOnline myWebService = new WSOnline();
            onlineErr = myWebService.GetResult(VipPointHandleID, OnlineStr);
            // An empty reply leaves errorstring empty and counts as success.
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorstring = HaveError(onlineErr);
            }
            if (errorstring == "")
            {
                // The DELETE is appended to the SELECT text, so the batch runs the query again and
                // then removes types 1, 8 and 9. Type 8 rows are removed even though they were not
                // part of the cancel request.
                sql += "DELETE FROM OnLineFailedRecord WHERE ftinType IN (1,8,9)";
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
            }
            else
            {
                // On a service error the local rows stay, so the next call sends the same IDs
                // again.
                Logger.WriteLine(UFIDA_Retail_Business_Common.RES_STR_INFO_0022 + errorstring);
            }
        }
        catch (Exception err)
        {
            // The exception text is only logged; the caller gets a fixed resource message.
            Logger.WriteLine(err.Message);
            errorstring = UFIDA_Retail_Business_Common.RES_STR_INFO_0017;
        }
    }
    #endregion

    #region 会员信息保存相关
    /// <summary>
    /// 查询VIP会员资料。
    /// </summary>
    /// <param name="queryType">0:查询的实体，1:查询积分，2：查询储值，3查询优惠券</param>
    /// <param name="mobilePhone">检查是否可以使用的手机号</param>
    /// <param name="decryptValue">会员编号/会员手机</param>
    /// <param name="vipCode">会员名称</param>
    /// <param name="consumerID">会员ID</param>
    /// <param name="errorString">错误描述</param>
    /// <param name="ds">数据集返回值</param>
    /// <returns></returns>
    public static int QueryVIPConsumer(int queryType, string mobilePhone, string wechatMemberID, string decryptValue, string vipCode, string consumerID, string UEFliter, ref string errorString, ref DataSet ds)
    {
        // Returns 0 when the service answered without error, leaving the reply in ds, which may be
        // null for an empty reply. Returns -1 with errorString on no connection, a service error
        // or an exception. No argument is checked, so empty values go out as empty conditions.
        errorString = "";
        int result = -1;
        try
        {
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            // fintType 5 selects this lookup, and fintquery, sent last, carries queryType. The
            // store and account IDs come from system parameters, not from the arguments.
            filter.value = "5";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "DecryptValue";
            filter.value = decryptValue; //传过来的是手机或是会员编码
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "VipCode";
            filter.value = vipCode;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "wechatmemberid";
            filter.value = wechatMemberID;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Cmobilephone";
            filter.value = mobilePhone;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "AccountID";
            filter.value = SysPara.GetString("AccountId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "CsmID";
            filter.value = consumerID;
            filters.Add(filter);
            filter = new MyFilter();
            filter.field = "fbitUEFliter";
            filter.value = UEFliter;
            filters.Add(filter);
            filter = new MyFilter();
            filter.field = "fintquery";
            filter.value = queryType.ToString();
            filters.Add(filter);

            // ds is overwritten even on error, with null or whatever DoOnlineWork returned.
            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 查询VIP会员资料。
    /// </summary>
    /// <param name="decryptValue"></param>
    /// <param name="vipCode"></param>
    /// <param name="consumerID"></param>
    /// <param name="errorString"></param>
    /// <param name="ds">会员信息</param>
    /// <returns></returns>
    public static int QueryVIPConsumer(string mobilePhone, string wechatMemberID, string decryptValue, string vipCode, string consumerID, string UEFliter, ref string errorString, ref DataSet ds)
    {
        // Forwards with queryType 0.
        return QueryVIPConsumer(0, mobilePhone, wechatMemberID, decryptValue, vipCode, consumerID, UEFliter, ref errorString, ref ds);
    }

    /// <summary>
    /// 查询VIP会员资料。
    /// </summary>
    /// <param name="decryptValue"></param>
    /// <param name="vipCode"></param>
    /// <param name="consumerID"></param>
    /// <param name="errorString"></param>
    /// <param name="ds">会员信息</param>
    /// <returns></returns>
    public static int QueryVIPConsumer(string decryptValue, string vipCode, string consumerID, ref string errorString, ref DataSet ds)
    {
        // Forwards with an empty phone and member ID and UEFliter "0"; the next overload then sets
        // queryType 0.
        return QueryVIPConsumer("", "", decryptValue, vipCode, consumerID, "0", ref errorString, ref ds);
    }

    /// <summary>
    /// 查询VIP会员资料。
    /// </summary>
    /// <param name="queryType">0:查询的实体，1:查询积分，2：查询储值，3查询优惠券</param>
    /// <param name="decryptValue"></param>
    /// <param name="vipCode"></param>
    /// <param name="consumerID"></param>
    /// <param name="errorString"></param>
    /// <param name="ds">会员信息</param>
    /// <returns></returns>
    public static int QueryVIPConsumer(int queryType, string decryptValue, string vipCode, string consumerID, ref string errorString, ref DataSet ds)
    {
        // Same empty phone, member ID and UEFliter "0", with the caller's queryType.
        return QueryVIPConsumer(queryType, "", "", decryptValue, vipCode, consumerID, "0", ref errorString, ref ds);
    }

    /// <summary>
    /// 查询VIP会员资料
    /// </summary>
    /// <param name="decryptValue"></param>
    /// <param name="vipCode"></param>
    /// <param name="consumerID"></param>
    /// <param name="UEFliter"></param>
    /// <param name="errorString"></param>
    /// <param name="ds">会员信息</param>
    /// <returns></returns>
    public static int QueryVIPConsumer(string decryptValue, string vipCode, string consumerID, string UEFliter, ref string errorString, ref DataSet ds)
    {
        // Empty phone and member ID with the caller's UEFliter; queryType becomes 0 through the
        // next overload.
        return QueryVIPConsumer("", "", decryptValue, vipCode, consumerID, UEFliter, ref errorString, ref ds);
    } 
    #endregion

    #region 会员交易相关
    /// <summary>
    /// 查询VIP会员交易信息。
    /// </summary>
    /// <param name="vipConsumerID"></param>
    /// <param name="start"></param>
    /// <param name="end"></param>
    /// <param name="errorString"></param>
    /// <param name="ds"></param>
    /// <returns></returns>
    public static int QueryVIPRetailDetail(string vipConsumerID, int resultType, DateTime start, DateTime end, string item, ref string errorString, ref DataSet ds)
    {
        // Builds an fintType 6 request. Dates go out as yyyy-MM-dd HH:mm:ss text, resultType as
        // its decimal string, and the store ID comes from system parameters. Returns 0 with the
        // reply in ds, or -1 with errorString.
        errorString = "";
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0021;
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "6";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "VipConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "ResultType";
            filter.value = resultType.ToString();
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "TmBegin";
            filter.value = start.ToString("yyyy-MM-dd HH:mm:ss");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "TmEnd";
            filter.value = end.ToString("yyyy-MM-dd HH:mm:ss");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Item";
            filter.value = item;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 会员消费数量查询
    /// </summary>
    /// <param name="vipConsumerID"></param>
    /// <param name="start"></param>
    /// <param name="end"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static int QueryVIPRetailCount(string vipConsumerID, DateTime start, DateTime end, ref string errorString)
    {
        // Returns the calCount value of the first reply row. -1 comes back with errorString set on
        // failure, and also with an empty errorString when the reply has no rows. A non-empty
        // errorString is what marks a real failure.
        errorString = "";
        int result = -1;
        DataSet ds = new DataSet();
        try
        {
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0021;
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            // fintType 13 request with the consumer, the period as yyyy-MM-dd HH:mm:ss text and
            // the store ID.
            filter.value = "13";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrVIPConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fdtmBegin";
            filter.value = start.ToString("yyyy-MM-dd HH:mm:ss");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fdtmEnd";
            filter.value = end.ToString("yyyy-MM-dd HH:mm:ss");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);


            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                // A present but null or empty calCount is converted by Tools.GetIntColumnValue.
                result = Tools.GetIntColumnValue(ds.Tables[0].Rows[0]["calCount"]);
            }
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }
    #endregion

    /// <summary>
    /// 新增或修改vip机构接口
    /// </summary>
    /// <param name="vipConsumer"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static string SaveVIPConsumerInfo(VIPConsumerInfo vipConsumer, ref string errorString)
    {
        // vipConsumer.ToString() supplies the full request XML and is logged before it is sent.
        // The raw reply text is returned, and errorString carries any error. A null vipConsumer
        // throws here, outside any catch.
        Logger.WriteLine("输入：" + vipConsumer.ToString());
        return DoOnlineWork(vipConsumer.ToString(), ref errorString);
    }

    /// <summary>
    /// 查询VIP积分有效期。
    /// </summary>
    /// <param name="vipConsumerID"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static int QueryVIPPointValidate(string vipConsumerID, string startDate, string days, string status, ref string errorString, ref DataSet ds)
    {
        // fintType 9 request carrying the consumer, store, start date, day count and status
        // exactly as given. 0 means the reply in ds came back without error.
        errorString = "";
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0021;
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "9";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "VipConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "StartDate";
            filter.value = startDate;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Days";
            filter.value = days;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Status";
            filter.value = status;
            filters.Add(filter);

            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    /// <summary>
    /// 检查移动电话在线号码是否重复
    /// </summary>
    /// <param name="mobilePhone"></param>
    /// <param name="vipConsumerID"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static int QueryVIPPhone(string mobilePhone, string vipConsumerID, ref string errorString, ref DataSet ds)
    {
        // fintType 10 request. Only the phone is required; the consumer ID may be empty. Returns 0
        // with the matches in ds, or -1 with errorString. OpenCheckVipPhoneUsed reads the first
        // table of ds and treats any row as a duplicate.
        errorString = "";
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(mobilePhone))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0020;
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }
            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "10";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "VipConsumerID";
            filter.value = vipConsumerID;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Cmobilephone";
            filter.value = mobilePhone;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "AccountID";
            filter.value = SysPara.GetString("AccountId");
            filters.Add(filter);

            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }

    public static bool OpenCheckVipPhoneUsed(string strPhone, string strVipID)
    {
        // The IsMobileCheckOnly parameter chooses the path. When it is off, only the local table
        // is checked, and a duplicate raises a question the user can accept. When it is on, an
        // empty phone is refused, the local check becomes strict, and the management side is also
        // asked if BusinessHelper reports a connection. Returns true when saving may continue.
        bool bMobileCheckOnly = Tools.GetBoolSysPara("IsMobileCheckOnly");
        try
        {
            bool bResult = false;
            if (bMobileCheckOnly == false) //不强制手机号唯一
            {
                //判断本地是否有该数据存在.
                bResult = OpenCheckVipPhoneUsedExtern(strPhone, strVipID, false);
            }
            else
            {
                if (string.IsNullOrEmpty(strPhone))
                {
                    RetailMessageBox.ShowWarning("移动电话号码不能为空！");
                    return false;
                }

                // Both branches run the same strict local check; the online branch goes on only if
                // it passed.
                if (BusinessHelper.IsConnecttion() == false)
                {
                    bResult = OpenCheckVipPhoneUsedExtern(strPhone, strVipID, true);
                }
                else
                {
                    bResult = OpenCheckVipPhoneUsedExtern(strPhone, strVipID, true);
                    if (bResult == false)
                    {
                        return bResult;
                    }

                    CursorHelper.SetCursorWaiting();

                    //再检验管理端数据库是否存在该数据，存在相应提示.
                    DataSet dsTemp = new DataSet();
                    string strError = "";
                    // The remote result decides only in some cases. A failure with a message shows
                    // it and refuses. A failure without a message, or a null dataset, keeps the
                    // local result of true. No rows accepts, and any row refuses.
                    int result = QueryVIPPhone(strPhone, strVipID, ref strError, ref dsTemp);

                    if (result == -1)
                    {
                        Logger.WriteLine("管理端检查电话号码重复失败！" + strError);

                        if (!string.IsNullOrEmpty(strError))
                        {
                            RetailMessageBox.ShowExclamation(strError);
                            bResult = false;
                        }
                    }
                    else if (dsTemp == null)
                    {
                        Logger.WriteLine("数据集返回Null");
                    }
                    else if (dsTemp.Tables[0].Rows.Count < 1)
                    {
                        CursorHelper.RestoreCursor();
                        bResult = true;
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning("移动电话号码重复,不能保存！");
                        CursorHelper.RestoreCursor();
                        bResult = false;
                    }
                }
            }

            return bResult;
        }
        catch (Exception ex)
        {
            // Any exception, including a reply dataset without tables, is shown to the user and
            // refuses the save.
            RetailMessageBox.ShowException(ex.Message);
            Logger.WriteLine("CheckVipPhoneUsed error:" + ex.ToString());
            return false;
        }
    }

    /// <summary>
    /// 发送验证码到手机
    /// </summary>
    /// <param name="mobilePhone">手机号</param>
    /// <param name="VerifiCode">验证码</param>
    /// <param name="Usetype">20 会员入会，26 会员升级，28会员密码重置</param>
    /// <param name="errorString">错误信息</param>
    /// <returns></returns>
    public static int VerifiCodeToPhone(string mobilePhone, string VerifiCode, string Usetype, ref string errorString)
    {
        // fintType 12 request with the code, phone, Usetype and the store and account IDs; the
        // service does the sending. Returns 0 when no error came back, or -1 with errorString. The
        // reply dataset is not read.
        errorString = "";
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(mobilePhone))
            {
                errorString = "手机号不能为空！";
                return result;
            }
            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "12";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Code";
            filter.value = VerifiCode;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Cmobilephone";
            filter.value = mobilePhone;
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "AccountID";
            filter.value = SysPara.GetString("AccountId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Usetype";
            filter.value = Usetype;
            filters.Add(filter);


            DataSet ds = new DataSet();
            ds = DoOnlineWork(filters, ref onlineErr);
            if (!string.IsNullOrEmpty(onlineErr))
            {
                errorString = onlineErr;
                return result;
            }
            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
    }
    /// <summary>
    /// 获取验证码
    /// </summary>
    /// <param name="strPhone">手机号</param>
    /// <param name="Usetype">20 会员入会，26 会员升级，28会员密码重置</param>
    /// <param name="strVerifiCode">验证码</param>
    /// <returns></returns>
    public static bool GetVerifiCodeToPhone(string strPhone, string Usetype, ref string strVerifiCode)
    {
        // Generates the code locally, asks the service to send it, and returns it through
        // strVerifiCode so the caller can compare it with what the user types. The code is set
        // even when sending fails.
        CursorHelper.SetCursorWaiting();

        string strError = "";

        //开始获取本地的随机四位数
        byte[] randomBytes = new byte[4];
        // The cryptographic generator supplies the random bytes and is disposed right after use.
        using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
        {
            rng.GetBytes(randomBytes);
        }
        // Four random bytes read as an unsigned 32-bit number, taken modulo 8999 and added to
        // 1000, give a code from 1000 to 9998. For example, 123456789 % 8999 = 8507, so the code
        // is 9507.
        strVerifiCode = (1000 + (int)(BitConverter.ToUInt32(randomBytes, 0) % 8999)).ToString();

        int result = VerifiCodeToPhone(strPhone, strVerifiCode, Usetype, ref strError);

        if (result == -1)
        {
            Logger.WriteLine("管理端发送验证码短信接口失败！" + strError);
            // One specific error code from the service is swapped for a rate-limit message before
            // it is shown. Other texts are shown unchanged, and an empty text shows nothing.
            if (strError.Equals("ERVICE_SHIELD_VERCODE"))
            {
                strError = "发送频率过高，请稍后再试！";
            }
            if (!string.IsNullOrEmpty(strError))
            {
                RetailMessageBox.ShowExclamation(strError);
            }
            return false;
        }
        else
        {
            CursorHelper.RestoreCursor();
            return true;
        }
    }
    public static bool OpenCheckVipPhoneUsedExtern(string strPhone, string strVipID, bool IsMobileCheckStop)
    {
        try
        {
            //判断本地是否有该数据存在.
            if (string.IsNullOrEmpty(strPhone))
                return true;
            // The phone may be stored as plain text or encrypted, so both forms are searched. The
            // encrypted form is computed from the trimmed number with quotes doubled, while the
            // plain form is matched untrimmed.
            string strEncryphone = DESCryptoServiceHelper.Encrypt(strPhone.Trim().Replace("'", "''"));

            string strSel = string.Format("SELECT fnarconsumername FROM VipConsumer WHERE (fnarmobilephone='{0}' OR fnarmobilephone='{1}') ", EscapeSqlValue(strPhone), strEncryphone, strVipID);
            // When a consumer ID is given, that consumer's own row is excluded, so editing an
            // existing member does not match itself.
            if (!string.IsNullOrEmpty(strVipID))
                strSel = strSel + "AND fchrvipconsumerid != '" + EscapeSqlValue(strVipID) + "'";
            DataTable dtTemp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSel);

            if (dtTemp != null && dtTemp.Rows.Count > 0)
            {
                string strMessage;
                // Non-strict mode asks the user and returns true only on Yes; strict mode warns
                // and returns false. An empty phone or no match returns true, and a query error is
                // shown and returns false.
                if (IsMobileCheckStop == false)
                {
                    strMessage = string.Format("移动电话号码重复，是否保存？", dtTemp.Rows[0]["fnarconsumername"].ToString());
                    if (System.Windows.Forms.DialogResult.Yes == RetailMessageBox.ShowQuestion(strMessage))
                    {
                        return true;
                    }
                    return false;
                }
                else
                {
                    strMessage = string.Format("移动电话号码重复,不能保存！", dtTemp.Rows[0]["fnarconsumername"].ToString());
                    RetailMessageBox.ShowWarning(strMessage);
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            RetailMessageBox.ShowException(ex.Message);
            Logger.WriteLine("CheckVipPhoneUsedExtern error:" + ex.ToString());
            return false;
        }
    }

    /// <summary>
    /// 获取用户最新优惠劵token值
    /// </summary>
    /// <param name="memberID">与会员关连的会员号。</param>
    /// <param name="errorString">错误描述。</param>
    /// <param name="ds">返回的优惠劵数据。</param>
    /// <returns></returns>
    public static int LoadUYLGiftToken(string memberID, ref string errorString, ref DataSet ds)
    {
        errorString = "";
        int result = -1;
        try
        {
            // The wait cursor is restored in the finally block on every path out, early returns
            // included.
            CursorHelper.SetCursorWaiting();

            if (string.IsNullOrEmpty(memberID))
            {
                errorString = "LoadUYLGiftToken传入参数错误！";
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "11";
            filters.Add(filter);

            filter = new MyFilter();   
            filter.field = "AccountID";
            filter.value =  SysPara.GetString("AccountId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            // Two payloads go in one request. Content holds JSON for one coupon API naming the
            // member; uemethod and contentnew hold the request for the other coupon interface.
            // JsonConvert.ToString writes the ID as a quoted, escaped JSON string, so M1 becomes
            // "M1".
            filter = new MyFilter();
            filter.field = "Content";
            filter.isJason = true;
            filter.value = "<![CDATA[{\"apiname\":\"taldavel.members.coupon.get\",\"parames\":{\"memberID\":" + JsonConvert.ToString(memberID) + "}}]]>";
            filters.Add(filter);

            //Filter0基础上增加UEMETHOD和CONTENTNEW
            filter = new MyFilter();
            filter.field = "uemethod";
            filter.value = "ylmycoupon";
            filters.Add(filter);

            string strJsoncontentNew = GetNewJsonForLoadUYLGift(memberID);
            filter = new MyFilter();
            filter.field = "contentnew";
            filter.isJason = true;
            filter.value = string.Format("<![CDATA[{0}]]>", strJsoncontentNew);
            filters.Add(filter);

            // Sent directly rather than through DoOnlineWork because the reply is JSON, not an
            // encoded DataSet. It is parsed by CreateUYLGift.
            string sqlCmd = SpellXml(filters);
            Logger.WriteLine(sqlCmd);
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            string ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
            // HaveError only finds errors in XML replies. A JSON reply fails its parse, is logged
            // there, and passes as having no error.
            if (!string.IsNullOrEmpty(ret))
                errorString = HaveError(ret);

            if (!string.IsNullOrEmpty(errorString))
            {
                Logger.WriteLine("管理端错误提示:" + errorString);
                return result;
            }

            // Returns 0 whether or not coupons were found. ds is replaced only when the reply has
            // at least one data node, so callers check ds for tables. A parse failure inside
            // CreateUYLGift is logged and also ends in 0.
            if (!string.IsNullOrEmpty(ret))
            {
                try
                {
                    CreateUYLGift(ret, ref ds);
                    if (ds != null && ds.Tables.Count > 0)
                    {
                        return 0;
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("VIPOnlineOperator error:" + ex.ToString());
                }
            }

            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
        finally
        {
            CursorHelper.RestoreCursor();
        }
    }

    /// <summary>
    /// 获取用户最新优惠劵token值 By指定商品种类或贴类
    /// </summary>
    /// <param name="memberID">与会员关连的会员号。</param>
    /// <param name="errorString">错误描述。</param>
    /// <param name="ds">返回的优惠劵数据。</param>
    /// <returns></returns>
    public static int LoadUYLGiftTokenForItems(string memberID, string strItems, string strItemTypes, ref string errorString, ref DataSet ds)
    {
        // Same request and reply handling as LoadUYLGiftToken, with a different uemethod and a
        // contentnew body limited to the given items and item types.
        errorString = "";
        int result = -1;
        try
        {
            CursorHelper.SetCursorWaiting();

            if (string.IsNullOrEmpty(memberID))
            {
                errorString = "LoadUYLGiftToken传入参数错误！";
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "11";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "AccountID";
            filter.value = SysPara.GetString("AccountId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Content";
            filter.isJason = true;
            filter.value = "<![CDATA[{\"apiname\":\"taldavel.members.coupon.get\",\"parames\":{\"memberID\":" + JsonConvert.ToString(memberID) + "}}]]>";
            filters.Add(filter);

            //Filter0基础上增加UEMETHOD和CONTENTNEW
            filter = new MyFilter();
            filter.field = "uemethod";
            filter.value = "ylqueryscope";
            filters.Add(filter);

            string strJsoncontentNew = GetNewJsonForLoadUYLGift(memberID, strItems, strItemTypes);
            filter = new MyFilter();
            filter.field = "contentnew";
            filter.isJason = true;
            filter.value = string.Format("<![CDATA[{0}]]>", strJsoncontentNew);
            filters.Add(filter);

            string sqlCmd = SpellXml(filters);
            Logger.WriteLine("ylqueryscope filter");
            Logger.WriteLine(sqlCmd);
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
            WSOnline myWebServiceEx = new WSOnline();
            string ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
            if (!string.IsNullOrEmpty(ret))
                errorString = HaveError(ret);

            if (!string.IsNullOrEmpty(errorString))
            {
                Logger.WriteLine("管理端错误提示:" + errorString);

                // This exact service message is read as an empty result: 0 is returned and ds is
                // left as passed in.
                if (errorString == "找不到符合条件的信息！")
                    return 0;

                return result;
            }

            Logger.WriteLine("ylqueryscope return");
            Logger.WriteLine(ret);

            if (!string.IsNullOrEmpty(ret))
            {
                try
                {
                    CreateUYLGift(ret, ref ds);
                    if (ds != null && ds.Tables.Count > 0)
                    {
                        return 0;
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("VIPOnlineOperator error:" + ex.ToString());
                }
            }

            result = 0;
            return result;
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            errorString = WSOnlineAgent.AlertMsg;
            return result;
        }
        finally
        {
            CursorHelper.RestoreCursor();
        }
    }

    /// <summary>
    /// Builds the paged query body. It matches the given member ID with status "0", asks for the
    /// first page of 10 rows ordered by receive_date newest first, and lists the coupon fields to
    /// return. AppendLine adds line breaks between parts, which JSON allows between tokens.
    /// </summary>
    private static string GetNewJsonForLoadUYLGift(string uylMemberID)
    {
        string rtnString = string.Empty;

        StringBuilder sb = new StringBuilder();
        //为新版优惠劵接口准备的数据
        sb.AppendLine("{\"conditions\":[{\"name\":\"mid\",\"value1\":" + JsonConvert.ToString(uylMemberID) + ",\"type\":\"string\",\"op\":\"eq\"},{\"name\":\"status\",\"value1\":\"0\",\"type\":\"string\",\"op\":\"eq\"}],");
        sb.AppendLine("\"pager\":{\"pageIndex\":1,\"pageSize\":10,\"totalPage\":null,\"totalCount\":null},");
        sb.AppendLine("\"orders\":[{\"name\":\"receive_date\" ,\"order\":\"desc\"}],");
        sb.AppendLine("\"fields\":[{\"name\":\"id\"},{\"name\":\"coupon_id\"},{\"name\":\"mid\"},{\"name\":\"status\"},{\"name\":\"sn\"},");
        sb.AppendLine("{\"name\":\"verify_data\"},{\"name\":\"receive_date\"},{\"name\":\"effect_date\"},{\"name\":\"exp_date\"},{\"name\":\"qrcode_Url\"},");
        sb.AppendLine("{\"name\":\"barcode_url\"},{\"name\":\"ts\"},{\"name\":\"type\",\"entity\":\"Coupon\"},{\"name\":\"scope_type\",\"entity\":\"Coupon\"},{\"name\":\"title\",\"entity\":\"Coupon\"},");
        sb.AppendLine("{\"name\":\"reduce_amount\",\"entity\":\"Coupon\"},{\"name\":\"start_amount\",\"entity\":\"Coupon\"},{\"name\":\"remain_times\"}]}");

        return sb.ToString();
    }

    /// <summary>
    /// 加载优惠券 By指定商品种类或贴类
    /// </summary>
    /// <param name="uylMemberID">会员编号</param>
    /// <param name="sItems">商品编号集</param>
    /// <param name="strItemTypes">商品种类编号集</param>
    /// <returns></returns>
    private static string GetNewJsonForLoadUYLGift(string uylMemberID, string sItems, string strItemTypes)
    {
        // The member ID is inserted without JSON quoting, so it must already be a valid JSON value
        // such as a number. Items and types are wrapped between " ," and ",", so A01,A02 becomes "
        // ,A01,A02,". Both lists must be non-null because Trim is called on them, and the store
        // code comes from the StoreCode parameter.
        string rtnString = string.Empty;

        rtnString = "{\"mid\":" + uylMemberID + ",\"key_type\":1,\"scope_type\":[1,2,3] ,\"store_code\":\"" + Tools.GetStringSysPara("StoreCode").Trim() + "\"" +
            " , \"goods_array\":\" ," + sItems.Trim() + ",\", \"goods_class_array\":\" ," + strItemTypes.Trim() + ",\"}";     

        return rtnString;
    }

    /// <summary>
    /// Turns the coupon reply into three tables. Main has one row per coupon_id, with iCount
    /// counting its instances. Detail has one row per coupon instance, and DetailScopes one row per
    /// scope_id. Every element named data anywhere in the converted reply is one instance. Any
    /// failure is logged and leaves ds partly filled or as it was.
    /// </summary>
    private static void CreateUYLGift(string rtnString, ref DataSet ds)
    {
        try
        {
            #region 转换
            // DeserializeXmlNode needs a JSON object with a single root property; other shapes
            // throw into the catch below.
            XmlDocument xmlDoc = JsonConvert.DeserializeXmlNode(rtnString);
            XmlNodeList xnlData = xmlDoc.SelectNodes("//data");

            string strLists = string.Empty;
            if (xnlData != null && xnlData.Count > 0)
            {
                ds = new DataSet();
                ds.Tables.Add("Main");
                ds.Tables.Add("Detail");
                ds.Tables.Add("DetailScopes");
                DataTable dtMain = ds.Tables["Main"];
                DataTable dtDetail = ds.Tables["Detail"];
                DataTable dtDetailScopes = ds.Tables["DetailScopes"];

                dtMain.Columns.Add("fReduceAmount", typeof(double));
                dtMain.Columns.Add("fStartAmount", typeof(double));
                dtMain.Columns.Add("cTitle", typeof(string));
                dtMain.Columns.Add("fchrItemID", typeof(string));
                dtMain.Columns.Add("icouponid", typeof(string));
                dtMain.Columns.Add("iType", typeof(string));
                dtMain.Columns.Add("cType_name", typeof(string));
                dtMain.Columns.Add("flotQuotePrice", typeof(string));
                dtMain.Columns.Add("exp_date", typeof(string));
                dtMain.Columns.Add("fchrSql", typeof(string));
                dtMain.Columns.Add("iCount", typeof(int));
                dtMain.Columns.Add("discount", typeof(double));
                dtDetail.Columns.Add("icouponid", typeof(string));
                dtDetail.Columns.Add("cSN", typeof(string));
                dtDetail.Columns.Add("iStatus", typeof(string));
                dtDetail.Columns.Add("iAvlTimes", typeof(string));
                dtDetail.Columns.Add("ts", typeof(string));
                dtDetailScopes.Columns.Add("icouponid", typeof(string));
                dtDetailScopes.Columns.Add("cSN", typeof(string));
                dtDetailScopes.Columns.Add("scope_type", typeof(string));
                dtDetailScopes.Columns.Add("scope_id", typeof(string));

                XmlNodeList xnlDetailScopes;
                XmlNode xnTypeName, xnt, xntScopes, xntStart_amount, xnTitle;
                string sSN = string.Empty;
                string strToken = string.Empty;
                string scope_type_name = string.Empty;
                DataRow drMain = null;

                if (xnlData != null)
                {
                    strLists = "";

                    DataRow[] MainRows = null;
                    foreach (XmlNode xnl in xnlData)
                    {
                        strLists = "";

                        xnt = xnl.SelectSingleNode("coupon_id");
                        // Instances of a coupon already in Main only raise its iCount. Two data
                        // nodes with coupon_id 7 give one Main row with iCount 2 and two Detail
                        // rows.
                        MainRows = ds.Tables["Main"].Select("icouponid ='" + xnt.InnerText + "'");
                        if (MainRows == null || MainRows.Length == 0)
                        {
                            drMain = dtMain.NewRow();

                            if (xnt != null)
                            {
                                drMain["icouponid"] = xnt.InnerText;
                            }
                            if (xnt != null)
                            {
                                // fchrItemID is derived with GetGuidFromCode from the AccountCode
                                // parameter and the coupon ID, so the same coupon always maps to
                                // the same GUID-shaped key.
                                drMain["fchrItemID"] = GetGuidFromCode(SysPara.GetString("AccountCode"), xnt.InnerText);
                            }
                            else
                            {
                                drMain["fchrItemID"] = Guid.NewGuid().ToString();
                            }

                            //fchrSql传出去的object ,是 Json scopes 节点中的scope_type 的描述 
                            xnt = xnl.SelectSingleNode("scope_type");
                            // scope_type 2 builds a condition on fchrItemType, and scope_type 3
                            // one on fchrItemCode, from the quoted scope_id values. Scope ids A1
                            // and B2 with type 3 give fchrItemCode IN ('A1','B2') in fchrSql.
                            // Other types leave the column name empty, and no scope ids leave
                            // fchrSql unset.
                            if (xnt != null)
                            {
                                scope_type_name = "";
                                if (xnt.InnerText == "2")
                                    scope_type_name = "fchrItemType";
                                else if (xnt.InnerText == "3")
                                    scope_type_name = "fchrItemCode";

                                xnt = xnl.SelectSingleNode("scopes");
                                if (xnt != null)
                                {
                                    xnTypeName = null;
                                    xnlDetailScopes = null;
                                    string strScopeType = string.Empty;

                                    xnTypeName = xnt.SelectSingleNode("scope_type");
                                    if (xnTypeName != null)
                                        strScopeType = xnTypeName.InnerText;

                                    xnlDetailScopes = xnt.SelectNodes("scope");
                                    foreach (XmlNode xn in xnlDetailScopes)
                                    {
                                        xntScopes = (XmlNode)xn;
                                        xnt = xntScopes.SelectSingleNode("scope_id");
                                        if (xnt != null)
                                        {
                                            if (strLists.Length > 0)
                                            {
                                                strLists = strLists + ",'" + xnt.InnerText + "'";
                                            }
                                            else
                                            {
                                                strLists = strLists + "'" + xnt.InnerText + "'";
                                            }
                                        }
                                    }

                                    if (strLists.Length > 0)
                                    {
                                        strLists = "" + scope_type_name + " IN (" + strLists + ")";
                                        drMain["fchrSql"] = strLists;
                                    }
                                }
                            }

                            string sType = "";
                            xnt = xnl.SelectSingleNode("type");
                            if (xnt != null)
                            {
                                drMain["iType"] = xnt.InnerText;
                                sType = xnt.InnerText;
                            }
                            xnt = xnl.SelectSingleNode("type_name");
                            if (xnt != null)
                            {
                                drMain["cType_name"] = xnt.InnerText;
                            }
                            else if (sType == "6")
                            {
                                // A type 6 coupon without a type_name gets a fixed label.
                                drMain["cType_name"] = "兑换券";
                            }
                            xnt = xnl.SelectSingleNode("reduce_amount");
                            if (xnt != null && !xnt.InnerText.Equals(""))
                            {
                                // The reduce amount also fills flotQuotePrice. Empty text leaves
                                // both columns null.
                                drMain["fReduceAmount"] = xnt.InnerText;
                                drMain["flotQuotePrice"] = drMain["fReduceAmount"];
                            }
                            xntStart_amount = xnl.SelectSingleNode("start_amount");
                            Logger.WriteLine("start_amount:" + (xntStart_amount != null ? xntStart_amount.InnerText : ""));
                            if (xntStart_amount != null && !xntStart_amount.InnerText.Equals(""))
                            {
                                // An empty start_amount leaves the column null rather than zero.
                                drMain["fStartAmount"] = xntStart_amount.InnerText;
                            }
                            xnTitle = xnl.SelectSingleNode("title");
                            if (xnTitle != null)
                            {
                                drMain["cTitle"] = xnTitle.InnerText;
                            }
                            xnt = xnl.SelectSingleNode("exp_date");
                            if (xnt != null)
                            {
                                drMain["exp_date"] = xnt.InnerText;
                            }
                            // A new Main row starts with one instance; later instances add to it
                            // above.
                            drMain["iCount"] = 1;

                            xnt = xnl.SelectSingleNode("discount");
                            if (xnt != null)
                            {
                                drMain["discount"] = xnt.InnerText;
                            }

                            dtMain.Rows.Add(drMain);
                        }
                        else
                        {
                            MainRows[0]["iCount"] = Convert.ToInt32(MainRows[0]["iCount"]) + 1;
                        }


                        // Every data node adds one Detail row keyed by coupon_id and sn, whether
                        // or not its Main row already existed.
                        drMain = dtDetail.NewRow();
                        xnt = xnl.SelectSingleNode("coupon_id");
                        if (xnt != null)
                        {
                            drMain["icouponid"] = xnt.InnerText;
                            strToken = xnt.InnerText;
                        }
                        sSN = "";
                        xnt = xnl.SelectSingleNode("sn");
                        if (xnt != null)
                        {
                            drMain["cSN"] = xnt.InnerText;
                            sSN = xnt.InnerText;
                        }
                        xnt = xnl.SelectSingleNode("status");
                        if (xnt != null)
                        {
                            drMain["iStatus"] = xnt.InnerText;
                        }
                        xnt = xnl.SelectSingleNode("avl_times");
                        if (xnt != null)
                        {
                            drMain["iAvlTimes"] = xnt.InnerText;
                        }
                        xnt = xnl.SelectSingleNode("ts");
                        if (xnt != null)
                        {
                            drMain["ts"] = xnt.InnerText;
                        }
                        dtDetail.Rows.Add(drMain);

                        // Scope rows take the scopes element's own scope_type, and each repeats
                        // the coupon ID and sn of the current instance.
                        xnt = xnl.SelectSingleNode("scopes");
                        if (xnt != null)
                        {
                            xnTypeName = null;
                            xnlDetailScopes = null;
                            string strScopeType = string.Empty;

                            xnTypeName = xnt.SelectSingleNode("scope_type");
                            if (xnTypeName != null)
                                strScopeType = xnTypeName.InnerText;

                            xnlDetailScopes = xnt.SelectNodes("scope");
                            foreach (XmlNode xn in xnlDetailScopes)
                            {
                                xntScopes = (XmlNode)xn;
                                xnt = xntScopes.SelectSingleNode("scope_id");
                                if (xnt != null)
                                {
                                    drMain = dtDetailScopes.NewRow();
                                    drMain["icouponid"] = strToken;
                                    drMain["cSN"] = sSN;
                                    drMain["scope_type"] = strScopeType;
                                    drMain["scope_id"] = xnt.InnerText;
                                    dtDetailScopes.Rows.Add(drMain);
                                }
                            }
                        }
                    }
                }
            }
            #endregion
        }
        catch (Exception e)
        {
            Logger.WriteLine("VIPOnlineOperator error:" + e.ToString());
        }
    }


    /// <summary>
    /// 仅在零售交易保存时，更新优惠劵的使用次数
    /// </summary>
    /// <param name="weChatID">会员的微信号。</param>
    /// <param name="outSysID">对应的零售交易单据ID。</param>
    /// <param name="dtGiftToken">零售交易单据的赠送优惠劵DataTable。</param>
    /// <param name="errorString">错误消息。</param>
    /// <returns></returns>
    public static int UpdateUYLGiftToken(string weChatID, string outSysID, DataTable dtGiftToken, ref string errorString, bool isNegative)
    {
        // Reports coupon use on a sale, or a refund, to the service, sending one request per
        // coupon code. Returns 0 when every request was accepted or there was nothing to send.
        // Returns -1 on bad input, no connection, a service error or a rejected coupon. In the
        // finally block the comma list of accepted codes is written to VouchSession for outSysID.
        errorString = "";
        int result = 0;
        string strToken = string.Empty;

        try
        {
            CursorHelper.SetCursorWaiting();

            // A null or empty table, or no outSysID, fails before the connection test.
            if (string.IsNullOrEmpty(outSysID) || dtGiftToken == null || dtGiftToken.Rows.Count == 0)
            {
                errorString = "UpdateUYLGiftToken传入参数错误！";
                result = -1;
                return result;
            }

            //仅在零售交易保存时，更新优惠劵的使用次数，向服务相应的方法发送请求；

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                result = -1;
                return result;
            }

            System.Text.StringBuilder jsonData = new StringBuilder();
            string onlineErr = "";

            List<string> lists = new List<string>();

            Dictionary<string, int> dicCode = new Dictionary<string, int>();

            Dictionary<string, string> dicts = new Dictionary<string, string>();     //ts （时间戳） 

            object obj = null;
            string sSN = string.Empty;
            string sICouponID = string.Empty;
            string iUYLType = string.Empty;
            string iUYLQty = string.Empty;
            string sts = string.Empty;

            for (int i = 0; i < dtGiftToken.Rows.Count; i++)
            {
                // Only rows flagged fbitIsUYL take part; all others are skipped.
                if (!Tools.GetBoolColumnValue(dtGiftToken.Rows[i]["fbitIsUYL"]))
                {
                    continue;
                }

                // ts is read only when the column exists. The first non-empty ts for each code is
                // kept in dicts and sent back with that code.
                if (dtGiftToken.Columns.Contains("ts"))
                {
                    sts = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["ts"]);
                }

                sSN = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fchrGiftTokenCode"]);
                if (!dicts.ContainsKey(sSN) && !string.IsNullOrEmpty(sts))
                {
                    dicts.Add(sSN, sts);
                }

                // For a sale, type 5 coupons are keyed by code, with fintUYLQuantity summed over
                // all rows of that code; rows of 1 and 2 give a use count of 3. Other types are
                // keyed code@@couponID with the marker -99. The marker later picks the request
                // form that sends the coupon ID instead of a count.
                if (isNegative == false)
                {
                    sICouponID = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fchrICouponID"]);
                    iUYLType = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fintUYLType"]);
                    if (!dicCode.ContainsKey(sSN))
                    {
                        if (iUYLType == "5")
                        {
                            obj = dtGiftToken.Compute("sum(fintUYLQuantity)", "fchrGiftTokenCode='" + sSN + "'");
                            dicCode.Add(sSN, Tools.GetIntColumnValue(obj));
                        }
                        else
                        {
                            sSN = sSN + "@@" + sICouponID;
                            dicCode.Add(sSN, -99);

                        }
                    }
                }
                else
                {
                    // A refund uses the same grouping, but non-type-5 coupons are keyed by the
                    // code alone.
                    iUYLType = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fintUYLType"]);
                    iUYLQty = Tools.GetStringColumnValue(dtGiftToken.Rows[i]["fintUYLQuantity"]);
                    if (!dicCode.ContainsKey(sSN))
                    {
                        if (iUYLType == "5")
                        {
                            obj = dtGiftToken.Compute("sum(fintUYLQuantity)", "fchrGiftTokenCode='" + sSN + "'");
                            dicCode.Add(sSN, Tools.GetIntColumnValue(obj));
                        }
                        else
                        {
                            dicCode.Add(sSN, -99);
                        }
                    }
                }
            }

            //Dictionary<string, int>  拆单处理
            foreach (KeyValuePair<string, int> kvp in dicCode)
            {
                // Each grouped code gets its own request. A failure stops the loop, so later codes
                // are not sent.
                string uwslyJson = "";

                List<MyFilter> filters = new List<MyFilter>();
                MyFilter filter = new MyFilter();
                filter.field = "fintType";
                filter.value = "11";
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "AccountID";
                filter.value = SysPara.GetString("AccountId");
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "fchrStoreDefineID";
                filter.value = SysPara.GetString("StoreId");
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "Content";
                filter.isJason = true;
                // isNegative is false inside this branch, so each conditional picks the update API
                // name and the cSN key. The -99 marker chooses between sending times, the summed
                // count, and iCouponID, split back out of the code@@couponID key.
                if (isNegative == false)
                {
                    if (kvp.Value != -99)
                    {
                        //名称：taldavel.members.coupon.update
                        //描述：使用抵用劵
                        filter.value = string.Format("<![CDATA[{{\"apiname\":\"{0}\",\"parames\":{{{1},\"cOutSysKey\":\"{2}\",\"times\":\"{3}\",\"cConsumeSite\":\"{4}\"}}}}]]>", isNegative == true ? "taldavel.coupon.cancel" : "taldavel.members.coupon.update", isNegative == true ? string.Format("   \"sn\":\"{0}\"", Tools.GetStringColumnValue(kvp.Key)) : string.Format("   \"cSN\":\"{0}\"", Tools.GetStringColumnValue(kvp.Key)), outSysID, Tools.GetStringColumnValue(kvp.Value), Tools.GetStringSysPara("StoreName"));
                    }
                    else
                    {
                        string[] strarraytemp = kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries);
                        //名称：taldavel.members.coupon.update
                        //描述：使用抵用劵
                        filter.value = string.Format("<![CDATA[{{\"apiname\":\"{0}\",\"parames\":{{{1},\"cOutSysKey\":\"{2}\",\"iCouponID\":\"{3}\",\"cConsumeSite\":\"{4}\"}}}}]]>", isNegative == true ? "taldavel.coupon.cancel" : "taldavel.members.coupon.update", isNegative == true ? string.Format("   \"sn\":\"{0}\"", Tools.GetStringColumnValue(strarraytemp[0])) : string.Format("   \"cSN\":\"{0}\"", Tools.GetStringColumnValue(strarraytemp[0])), outSysID, strarraytemp[1], Tools.GetStringSysPara("StoreName"));
                    }
                }
                else
                {
                    // In the refund branch the conditionals pick the refund API name and the sn
                    // key. Counted coupons send times; the others send only the code.
                    if (kvp.Value != -99)
                    {
                        //名称：taldavel.members.coupon.update
                        //描述：优惠券退款
                        filter.value = string.Format("<![CDATA[{{\"apiname\":\"{0}\",\"parames\":{{{1},\"times\":\"{2}\"}}}}]]>", isNegative == true ? "taldavel.coupon.refundCoupon" : "taldavel.members.coupon.update", isNegative == true ? string.Format("   \"sn\":\"{0}\"", Tools.GetStringColumnValue(kvp.Key)) : string.Format("   \"cSN\":\"{0}\"", Tools.GetStringColumnValue(kvp.Key)), Tools.GetStringColumnValue(kvp.Value));
                    }
                    else
                    {
                        string[] strarraytemp = kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries);
                        //名称：taldavel.members.coupon.update
                        //描述：优惠券退款
                        filter.value = string.Format("<![CDATA[{{\"apiname\":\"{0}\",\"parames\":{{{1}}}}}]]>", isNegative == true ? "taldavel.coupon.refundCoupon" : "taldavel.members.coupon.update", isNegative == true ? string.Format("   \"sn\":\"{0}\"", Tools.GetStringColumnValue(strarraytemp[0])) : string.Format("   \"cSN\":\"{0}\"", Tools.GetStringColumnValue(strarraytemp[0])));
                    }
                }

                filters.Add(filter);

                //Filter0基础上增加UEMETHOD和CONTENTNEW
                if (isNegative == false)
                {
                    // Sales use the consume method. contentnew carries weChatID as mid, the code
                    // with its use count (none for -99 keys), its ts from dicts or empty, and
                    // outSysID as source1.
                    filter = new MyFilter();
                    filter.field = "uemethod";
                    filter.value = "ylcouponconsume";
                    filters.Add(filter);

                    filter = new MyFilter();
                    filter.field = "contentnew";
                    filter.isJason = true;
                    if (kvp.Value != -99)
                    {
                        filter.value = string.Format("<![CDATA[{0}]]>", string.Format("{{\"mid\": \"{0}\",\"expense_type\": \"2\",\"sns\": [{{\"sn\":\"{1}\",\"use_times\":\"{2}\",\"ts\":\"{3}\"}}],\"source1\": \"{4}\",\"source2\": \"\"}}", weChatID, Tools.GetStringColumnValue(kvp.Key), Tools.GetStringColumnValue(kvp.Value), dicts.ContainsKey(kvp.Key) ? dicts[kvp.Key] : "", outSysID));
                    }
                    else
                    {
                        string[] strarraytemp = kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries);
                        filter.value = string.Format("<![CDATA[{0}]]>", string.Format("{{\"mid\": \"{0}\",\"expense_type\": \"2\",\"sns\": [{{\"sn\":\"{1}\",\"ts\":\"{2}\"}}],\"source1\": \"{3}\",\"source2\": \"\"}}", weChatID, Tools.GetStringColumnValue(strarraytemp[0]), dicts.ContainsKey(strarraytemp[0]) ? dicts[strarraytemp[0]] : "", outSysID));
                    }
                    filters.Add(filter);
                }
                else
                {
                    // Refunds use the refund method. ts is looked up directly in dicts, so
                    // whenever any code has a ts, this code must have one too.
                    filter = new MyFilter();
                    filter.field = "uemethod";
                    filter.value = "ylrefundCoupon";
                    filters.Add(filter);

                    filter = new MyFilter();
                    filter.field = "contentnew";
                    filter.isJason = true;
                    if (kvp.Value != -99)
                    {
                        string tempts = string.Empty;
                        if (dicts.Count > 0 && dicts[kvp.Key] != null)
                            tempts = Tools.GetStringColumnValue(dicts[kvp.Key]);
                        filter.value = string.Format("<![CDATA[{0}]]>", string.Format("{{\"mid\": \"{0}\",\"expense_type\": \"2\",\"sns\": [{{\"sn\":\"{1}\",\"use_times\":\"{2}\",\"ts\":\"{3}\",\"source1\": \"{4}\",\"source2\": \"\"}}]}}", weChatID, Tools.GetStringColumnValue(kvp.Key), Tools.GetStringColumnValue(kvp.Value), tempts, outSysID));
                    }
                    else
                    {
                        string[] strarraytemp = kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries);
                        string tempts = string.Empty;
                        if (dicts.Count > 0 && dicts[strarraytemp[0]] != null)
                            tempts = Tools.GetStringColumnValue(dicts[strarraytemp[0]]);
                        filter.value = string.Format("<![CDATA[{0}]]>", string.Format("{{\"mid\": \"{0}\",\"expense_type\": \"2\",\"sns\": [{{\"sn\":\"{1}\",\"ts\":\"{2}\",\"source1\": \"{3}\",\"source2\": \"\"}}]}}", weChatID, Tools.GetStringColumnValue(strarraytemp[0]), tempts, outSysID));
                    }
                    filters.Add(filter);
                }
                // Sent directly rather than through DoOnlineWork because the reply is JSON. An
                // Error node found by HaveError returns -1 at once.
                string sqlCmd = SpellXml(filters);
                sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
                WSOnline myWebServiceEx = new WSOnline();
                string ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
                if (!string.IsNullOrEmpty(ret))
                    errorString = HaveError(ret);

                if (!string.IsNullOrEmpty(errorString))
                {
                    Logger.WriteLine("管理端错误提示:" + errorString);
                    result = -1;
                    return result;
                }
                if (!string.IsNullOrEmpty(ret))
                {
                    XmlDocument doc = null;
                    // The JSON reply must contain a flag element. "1" adds the code, the part
                    // before @@, to strToken. Any other value takes errormsg as the error and
                    // stops the loop.
                    doc = JsonConvert.DeserializeXmlNode(ret);
                    if (doc != null)
                    {
                        XmlNode xnl = doc.SelectSingleNode("//flag");
                        if (xnl.InnerText == "1")
                        {
                            result = 0;
                            if (!string.IsNullOrEmpty(strToken))
                            {
                                strToken = strToken + "," + kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries)[0];
                            }
                            else
                            {
                                strToken = kvp.Key.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries)[0];
                            }
                        }

                        else
                        {
                            xnl = doc.SelectSingleNode("//errormsg");
                            errorString = xnl.InnerText;
                            result = -1;
                            break;
                        }

                        doc = null;
                    }
                    else
                    {
                        errorString = "U8EAI返回的结果无法转换为XML格式。";
                        result = -1;
                    }
                }

                if (result == -1)
                {
                    break;
                }
            }
        }
        catch (Exception err)
        {
            // Network and SOAP failures get a distinct message prefix; other exceptions use the
            // resource format.
            if (err is System.Net.WebException || err is System.Web.Services.Protocols.SoapException)
            {
                errorString = string.Format("网络错误消息头\u0007单据保存出错:{0}", err.Message);
            }
            else
            {
                errorString = string.Format(UFIDA_Retail_Business_Common.RES_STR_INFO_0002, err.Message);
            }

            Logger.WriteLine("VIPOnlineOperator.UpdateUYLGiftToken异常，错误：" + err.Message);
        }
        finally
        {
            //尽量更新
            if (!string.IsNullOrEmpty(strToken))
            {
                // Runs even after an error or exception, so codes the service already accepted are
                // recorded against outSysID. If both S1 and S2 succeeded, S1,S2 is stored.
                string strSQL = string.Format("UPDATE VouchSession SET fchrData='{0}' WHERE fchrID='{1}'", EscapeSqlValue(strToken), EscapeSqlValue(outSysID));
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
            }

            CursorHelper.RestoreCursor();
        }

        return result;
    }

    /// <summary>
    /// 重载更新会员已经使用的优惠劵
    /// </summary>
    /// <param name="outSysID"></param>
    /// <param name="dtGiftToken"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static int UpdateUYLGiftToken(string outSysID, DataTable dtGiftToken, ref string errorString)
    {
        // Sale-mode shortcut with an empty weChatID, so contentnew carries an empty mid.
        return UpdateUYLGiftToken(string.Empty, outSysID, dtGiftToken, ref errorString, false);
    }


    /// <summary>
    /// 回滚
    /// </summary>
    /// <param name="outSysID"></param>
    /// <param name="giftTokens"></param>
    /// <param name="errorString"></param>
    /// <returns></returns>
    public static int RollbackUYLGiftToken(string outSysID, string giftTokens, ref string errorString)
    {
        // Undoes coupon receipts for one order. giftTokens must have the form mid@@sn1,sn2: the
        // part before @@ is the member ID, and the rest is split on commas. M1@@S1,S2 sends two
        // requests, for S1 and S2. A string without @@ makes the index lookup throw into the
        // catch.
        errorString = "";
        int result = 0;

        try
        {
            CursorHelper.SetCursorWaiting();

            if (string.IsNullOrEmpty(outSysID) || string.IsNullOrEmpty(giftTokens))
            {
                errorString = "UpdateUYLGiftToken传入参数错误！";
                result = -1;
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                result = -1;
                return result;
            }

            StringBuilder jsonData = new StringBuilder();
            string[] strarray = giftTokens.Split(new string[] { "@@" }, StringSplitOptions.RemoveEmptyEntries);
            string mid = strarray[0];
            string[] strarray2 = strarray[1].Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string context in strarray2)
            {
                string onlineErr = "";
                #region ReceiveOrderVerifier
                List<MyFilter> filters = new List<MyFilter>();
                MyFilter filter = new MyFilter();
                filter.field = "fintType";
                filter.value = "11";
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "AccountID";
                filter.value = SysPara.GetString("AccountId");
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "fchrStoreDefineID";
                filter.value = SysPara.GetString("StoreId");
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "Content";
                filter.isJason = true;
                // Each code gets the rollback call in Content and the refund method in contentnew,
                // both with outSysID as the outside key.
                filter.value = string.Format("<![CDATA[{{\"apiname\":\"taldavel.members.couponreceiverecord.rollback\",\"parames\":{{\"cSN\":\"{0}\",\"cOutSysKey\":\"{1}\"}}}}]]>", Tools.GetStringColumnValue(context), outSysID);
                filters.Add(filter);

                //Filter0基础上增加UEMETHOD和CONTENTNEW
                filter = new MyFilter();
                filter.field = "uemethod";
                filter.value = "ylrefundCoupon";
                filters.Add(filter);

                filter = new MyFilter();
                filter.field = "contentnew";
                filter.isJason = true;
                filter.value = string.Format("<![CDATA[{0}]]>", string.Format("{{\"mid\": \"{0}\",\"sns\": [{{\"sn\":\"{1}\",\"source1\": \"{2}\"}}]}}", mid, Tools.GetStringColumnValue(context), outSysID));
                filters.Add(filter);

                string sqlCmd = SpellXml(filters);
                sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);
                WSOnline myWebServiceEx = new WSOnline();
                string ret = myWebServiceEx.GetResult(VipPointHandleID, sqlCmd);
                if (!string.IsNullOrEmpty(ret))
                    errorString = HaveError(ret);

                if (!string.IsNullOrEmpty(errorString))
                {
                    Logger.WriteLine("管理端错误提示:" + errorString);
                    result = -1;
                    return result;
                }

                if (!string.IsNullOrEmpty(ret))
                {
                    //开始提取cdata数据
                    XmlDocument doc = null;
                    // The reply is XML carrying JSON in a CDATA section. The first CDATA section
                    // found is converted, and a reply without one leaves doc null, which is
                    // reported as a conversion error.
                    System.IO.StringReader sr = new System.IO.StringReader(ret);
                    XmlTextReader xtr = new XmlTextReader(sr);
                    while (xtr.Read())
                    {
                        if (xtr.NodeType == XmlNodeType.CDATA)
                        {
                            doc = JsonConvert.DeserializeXmlNode(xtr.Value);
                            break;
                        }
                    }
                    xtr.Close();
                    xtr = null;

                    if (doc != null)
                    {
                        // Here success is a code of "0", and msg supplies the error text. A
                        // failure stops the loop.
                        XmlNode xnl = doc.SelectSingleNode("//code");
                        if (xnl.InnerText == "0")
                        {
                            result = 0;
                        }
                        else
                        {
                            xnl = doc.SelectSingleNode("//msg");
                            errorString = xnl.InnerText;
                            result = -1;
                            break;
                        }

                        doc = null;
                    }
                    else
                    {
                        errorString = "U8EAI返回的结果无法转换为XML格式。";
                        result = -1;
                    }
                }
            }
            #endregion
        }
        catch (Exception err)
        {
            if (err is System.Net.WebException || err is System.Web.Services.Protocols.SoapException)
            {
                errorString = string.Format("网络错误消息头\u0007单据保存出错:{0}", err.Message);
            }
            else
            {
                errorString = string.Format(UFIDA_Retail_Business_Common.RES_STR_INFO_0002, err.Message);
            }

            Logger.WriteLine("VIPOnlineOperator.RollbackUYLGiftToken异常，错误：" + err.Message);
        }
        finally
        {
            CursorHelper.RestoreCursor();
        }

        return result;
    }

    /// <summary>
    /// 将优惠券的券号转化为Guid格式
    /// </summary>
    /// <returns></returns>
    public static string GetGuidFromCode(string strAccountCode, string strCode)
    {
        // Turns a coupon code into a GUID-shaped string. A matching account prefix is stripped and
        // flagged, digits and A to D are kept, and other characters go through ConvertBigChar. The
        // result is zero-padded to 32 hex digits, with its length encoded in front.
        StringBuilder builer = new StringBuilder();

        bool bIsHome = false;
        // The prefix test compares the first four characters, so it matches only a four-character
        // account code; that many characters are then removed and the home flag set. Codes of four
        // characters or fewer are never stripped.
        if (strAccountCode != string.Empty && strCode.Length > 4)
        {
            if (strCode.Substring(0, 4) == strAccountCode)
            {
                strCode = strCode.Remove(0, strAccountCode.Length);
                bIsHome = true;
            }
        }

        string sc = strCode.ToUpper();
        foreach (char c in sc)
        {
            // Uppercased digits and A to D are already hex digits. Letters from E onward become
            // two hex digits, so E gives E0 and X gives F4.
            if ((c > 47 && c < 58) || (c > 64 && c < 69))
                builer.Append(c);
            else
                builer.Append(ConvertBigChar(c));
        }

        // A final 1 marks a code that carried the account prefix, and 0 one that did not.
        builer.Append(bIsHome ? "1" : "0");

        string str = builer.ToString();
        int len = str.Length; //desLen
        // The first two hex digits hold 32 minus the body length, and the body is left-padded to
        // 30. Without a prefix, 123xy gives body 123F4F50 (length 8) and prefix 18. The result is
        // 18000000-0000-0000-0000-0000123f4f50. A body longer than 30 characters makes the padding
        // count negative and throws.
        string valueStr = string.Format("{0}{1}", GetFullString(32 - len, 2), GetFullString(str, 30));

        str = string.Format("{0}-{1}-{2}-{3}-{4}", valueStr.Substring(0, 8), valueStr.Substring(8, 4), valueStr.Substring(12, 4), valueStr.Substring(16, 4), valueStr.Substring(20));

        return str.ToLower();

    }

    /// <summary>
    /// Maps a character to two hex digits by its distance from E. Distances 0 to 15 give E0 to EF;
    /// 16 and above give F plus (distance - 15). U, at 16, gives F1, and Z, at 21, gives F6.
    /// </summary>
    private static string ConvertBigChar(char c)
    {
        int value = c - 'E';
        string tempStr = value.ToString("X");

        if (tempStr.Length == 1)
            tempStr = "E" + tempStr;
        else
            tempStr = "F" + (value - 15).ToString("X");

        return tempStr;
    }

    /// <summary>
    /// Left-pads with zeros to the given length. A value already longer than that throws, because
    /// new string rejects a negative count.
    /// </summary>
    private static string GetFullString(string value, int length)
    {
        return string.Format("{0}{1}", new string('0', length - value.Length), value);
    }

    /// <summary>
    /// Hex form of the number, zero-padded; 24 gives 18 at length 2.
    /// </summary>
    private static string GetFullString(int value, int length)
    {
        return GetFullString(value.ToString("X"), length);
    }

    /// <summary>
    /// 零售交易保存上传至易联
    /// </summary>
    /// <param name="retailData">零售数据集</param>
    /// <param name="message">错误消息</param>
    /// <returns>0：已提交上传；1：未上传</returns>
    public static int UploadRetailDataAsync(DataSet retailData, ref string message)
    {
        // Returns 1 without sending when there is no RetailVouch row, no detail rows in the
        // database, or no member identifier (member number, OpenID and VIP phone all empty).
        // Otherwise it starts an asynchronous upload and returns 0; the outcome arrives later in
        // the completion handler.
        if (retailData == null) return 1;

        DataTable dtRetailVouch = retailData.Tables["RetailVouch"];
        if (dtRetailVouch == null || dtRetailVouch.Rows.Count == 0) return 1;

        // Details are loaded from the database for the first voucher only, so only that voucher's
        // lines can match in the JSON builders.
        string strSQL = string.Format("SELECT * FROM RetailVouchDetail(nolock) WHERE fchrRetailVouchID='{0}'",
           EscapeSqlValue(Tools.GetStringColumnValue(dtRetailVouch.Rows[0]["fchrRetailVouchID"])));

        DataTable dtRetailVouchDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

        string mainIDs = string.Empty;
        int preSellState;
        string retailVouchID = string.Empty;

        if (dtRetailVouch == null || dtRetailVouch.Rows.Count == 0)
        {
            return 1;
        }

        // The presell state of the first voucher is applied to every voucher row in both builders.
        preSellState = Tools.GetIntColumnValue(dtRetailVouch.Rows[0]["fintPresellState"]);
        retailVouchID = Tools.GetStringColumnValue(dtRetailVouch.Rows[0]["fchrRetailVouchID"]);

        if (dtRetailVouchDetail == null || dtRetailVouchDetail.Rows.Count == 0)
            return 1;

        #region 处理明细单是否是储值卡(因为V6x的单明细不需要保存此字段)
        // No member number, OpenID or VIP phone on the first voucher means there is nobody to
        // attach the trade to, so nothing is sent.
        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtRetailVouch.Rows[0]["fintwechatid"])) && string.IsNullOrEmpty(Tools.GetStringColumnValue(dtRetailVouch.Rows[0]["fchrOpenID"])) && string.IsNullOrEmpty(Tools.GetStringColumnValue(dtRetailVouch.Rows[0]["fchrVIPMobilePhone"])))
        {
            return 1;
        }

        // When the detail table lacks the item name or stored-card column, the missing columns are
        // added and filled from Item by fchrItemID, since both JSON builders read them.
        if (dtRetailVouchDetail.Columns.Contains("fchrItemName") == false || dtRetailVouchDetail.Columns.Contains("fbitIsStoredCard") == false)
        {
            if (dtRetailVouchDetail.Columns.Contains("fchrItemName") == false)
            {
                dtRetailVouchDetail.Columns.Add("fchrItemName", typeof(string));
            }
            if (dtRetailVouchDetail.Columns.Contains("fchrItemCode") == false)
            {
                dtRetailVouchDetail.Columns.Add("fchrItemCode", typeof(string));
            }
            if (dtRetailVouchDetail.Columns.Contains("fbitIsStoredCard") == false)
            {
                dtRetailVouchDetail.Columns.Add("fbitIsStoredCard", typeof(string));
            }
            foreach (DataRow dr in dtRetailVouchDetail.Rows)
            {
                if (!string.IsNullOrEmpty(mainIDs))
                {
                    mainIDs = mainIDs + ",'" + EscapeSqlValue(Tools.GetStringColumnValue(dr["fchrItemID"])) + "'";
                }
                else
                {
                    mainIDs = "'" + EscapeSqlValue(Tools.GetStringColumnValue(dr["fchrItemID"])) + "'";
                }
            }

            if (!string.IsNullOrEmpty(mainIDs))
            {
                // Each detail line with a matching item ID gets the name, code and stored-card
                // flag; lines whose item is not found keep null values.
                DataTable Items = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT DISTINCT fchrItemID,fchrItemName,fchrItemCode,fbitIsStoredCard,fbitIsGiftToken FROM Item WITH(NOLOCK) WHERE fchrItemID IN (" + mainIDs + ")");
                foreach (DataRow dr in Items.Rows)
                {
                    DataRow[] drs = dtRetailVouchDetail.Select("fchrItemID='" + Tools.GetStringColumnValue(dr["fchrItemID"]) + "'");
                    foreach (DataRow dr1 in drs)
                    {
                        dr1["fchrItemName"] = Tools.GetStringColumnValue(dr["fchrItemName"]);
                        dr1["fchrItemCode"] = Tools.GetStringColumnValue(dr["fchrItemCode"]);
                        dr1["fbitIsStoredCard"] = Tools.GetStringColumnValue(dr["fbitIsStoredCard"]);
                    }
                }
            }
        }
        #endregion

        #region online接口

        try
        {
            string retailVouchIDs = string.Empty;
            // Both builders append the voucher IDs to the same retailVouchIDs, so each ID appears
            // twice, as in 'A','A'. The IN list used later is unaffected.
            string strOldJsonsContext = GetOldJsonForUploadRetailVouch(dtRetailVouch, dtRetailVouchDetail, ref retailVouchIDs, retailVouchID, preSellState);
            string strJsonsContext = GetNewJsonForUploadRetailVouch(dtRetailVouch, dtRetailVouchDetail, ref retailVouchIDs, retailVouchID, preSellState);
            //去除多余的首位，尾位的大括号
            if (dtRetailVouchDetail.Rows.Count > 1)
            {
                // The new body arrives as {"traderecord":[...]} for several rows or
                // {"traderecord":{...}} for one row. For several rows, the wrapper and its last
                // brace are cut, leaving [...]. For one row, the wrapper becomes [ and the last
                // brace ], giving [{...}]. Either way contentnew is a JSON array.
                strJsonsContext = strJsonsContext.Replace("{\"traderecord\":", "");
                int iCount = strJsonsContext.LastIndexOf('}');
                strJsonsContext = strJsonsContext.Substring(0, iCount) + "";
            }
            else
            {
                strJsonsContext = strJsonsContext.Replace("{\"traderecord\":", "[");
                int iCount = strJsonsContext.LastIndexOf('}');
                strJsonsContext = strJsonsContext.Substring(0, iCount) + "]";
            }
            List<MyFilter> filters = new List<MyFilter>();
            MyFilter filter = new MyFilter();
            filter.field = "fintType";
            filter.value = "11";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "AccountID";
            filter.value = SysPara.GetString("AccountId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = SysPara.GetString("StoreId");
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "Content";
            filter.isJason = true;
            // The legacy body, with its DataSet root, goes into Content as jsonData of the
            // trade-record API. The array goes into contentnew with the batch-upload method.
            filter.value = string.Format("<![CDATA[{{\"apiname\":\"taldavel.members.traderecord.add\",\"parames\":{{\"jsonData\":{0}}}}}]]>", strOldJsonsContext);
            filters.Add(filter);

            //Filter0基础上增加UEMETHOD和CONTENTNEW
            filter = new MyFilter();
            filter.field = "uemethod";
            filter.value = "ylordbatchupload";
            filters.Add(filter);

            filter = new MyFilter();
            filter.field = "contentnew";
            filter.isJason = true;
            filter.value = string.Format("<![CDATA[{0}]]>", strJsonsContext);
            filters.Add(filter);

            string sqlCmd = SpellXml(filters);
            sqlCmd = DESCryptoServiceHelper.Encrypt(sqlCmd);

            WSOnline myWebService = new WSOnline();

            // When CheckResultFromUE accepts the reply, the vouchers are marked fintTradeRecord =
            // 1. Failures are only logged and leave the mark unchanged.
            myWebService.GetResultCompleted += (sender, e) =>
            {
                try
                {
                    if (e.Error == null)
                    {
                        string ret = e.Result;
                        string testmessages = string.Empty;
                        Logger.WriteLine("异步上传消费记录至易联的返回结果:" + ret);
                        // testmessages starts empty, as CheckResultFromUE requires, so only this
                        // reply decides the result.
                        if (CheckResultFromUE(ret, ref testmessages))
                        {
                            //如果成功将标记置为1
                            string strmainIds = "UPDATE RetailVouch SET fintTradeRecord = 1 WHERE fchrRetailVouchID IN (" + retailVouchIDs + ")";
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strmainIds);
                        }
                        else
                        {
                            Logger.WriteLine("异步上传消费记录至易联出现错误:" + (!string.IsNullOrEmpty(testmessages) ? testmessages : "未知错误"));
                        }
                    }
                    else
                    {
                        Logger.WriteLine("异步上传消费记录至易联出现异常：" + e.ToString() + e.Error.InnerException.ToString());
                    }
                }
                catch (Exception err)
                {
                    Logger.WriteLine("更新消费记录上传至易联的上传标记出现错误：" + err.ToString());
                }
            };
            myWebService.GetResultAsync(VipPointHandleID, sqlCmd);
        }
        catch (Exception idErr)
        {
            Logger.WriteLine("执行UploadRetailDataAsync 出现异常：" + idErr.ToString());
            return 1;
        }
        #endregion
        return 0;
    }

    #region 3.2.0.6改版前接口
    /// <summary>
    /// 开始拼凑零售交易的jsons数据,注意要求请求接口的字符串代替特殊字符
    /// </summary>
    /// <returns></returns>
    private static string GetOldJsonForUploadRetailVouch(DataTable dtRetail, DataTable dtRetailDetail, ref string retailVouchIDs, string retailVouchID, int presellState)
    {
        // Builds the legacy JSON: one traderecord row per detail line of each voucher, serialized
        // through DataSet XML with its DataSet root kept. Errors are logged and give an empty
        // string.
        string jsonText = string.Empty;
        DataSet ds = new DataSet();
        DataTable dt = new DataTable();
        DataRow dr = null;

        DataRow[] drsDetail = null;

        string negative = string.Empty;
        string tradeCode = string.Empty;
        double sum;
        string tradeDate = string.Empty;
        string cOpenID = string.Empty;
        string fintWechatID = string.Empty;
        string fchrVIPMobilePhone = string.Empty;
        string strSource = Tools.GetStringSysPara("StoreName");
        string strAccountId = Tools.GetStringSysPara("AccountId");
        string storeCode = Tools.GetStringSysPara("StoreCode");
        string IsRecharge = "0";

        try
        {
            ds.DataSetName = "DataSet";
            dt.TableName = "traderecord";
            ds.Tables.Add(dt);

            dt.Columns.Add("cMemo", typeof(string));
            dt.Columns.Add("dTradeDate", typeof(string));
            dt.Columns.Add("cTradeCode", typeof(string));
            dt.Columns.Add("cOpenID", typeof(string));
            dt.Columns.Add("cGoodsName", typeof(string));
            dt.Columns.Add("fQuantity", typeof(string));
            dt.Columns.Add("fSum", typeof(string));
            dt.Columns.Add("cTradeSource", typeof(string));
            dt.Columns.Add("cOutSysKey", typeof(string));
            dt.Columns.Add("cStoreCode", typeof(string));
            dt.Columns.Add("bRegularStorageGoods", typeof(string));
            dt.Columns.Add("iMemberID", typeof(string));
            dt.Columns.Add("cMobile", typeof(string));
            dt.Columns.Add("iTradeFrom", typeof(string));
            for (int i = 0; i < dtRetail.Rows.Count; i++)
            {
                // The retailVouchID parameter is overwritten by each voucher row's own ID before
                // its lines are selected.
                retailVouchID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrRetailVouchID"]);
                negative = Tools.GetStringColumnValue(dtRetail.Rows[i]["fbitNegative"]);
                tradeCode = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrCode"]);
                sum = Tools.GetDblColumnValue(dtRetail.Rows[i]["flotGatheringMoney"]);
                tradeDate = Tools.GetStringColumnValue(dtRetail.Rows[i]["fdtmDate"]);
                cOpenID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrOpenID"]);
                fintWechatID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fintWechatID"]);
                fchrVIPMobilePhone = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrVIPMobilePhone"]);
                // fbitRecharge text "false" or empty becomes 0, and "true" becomes 1. Other text
                // passes unchanged, and a missing column gives 0.
                if (dtRetail.Columns.Contains("fbitRecharge"))
                {
                    IsRecharge = Tools.GetStringColumnValue(dtRetail.Rows[i]["fbitRecharge"]);
                    if (IsRecharge.ToLower() == "false" || string.IsNullOrEmpty(IsRecharge))
                    {
                        IsRecharge = "0";
                    }
                    if (IsRecharge.ToLower() == "true")
                    {
                        IsRecharge = "1";
                    }
                }
                else
                {
                    IsRecharge = "0";
                }
                // Each voucher ID is quote-escaped and added to the shared list that the
                // completion handler later marks as uploaded.
                if (retailVouchIDs.Length == 0)
                {
                    retailVouchIDs = "'" + EscapeSqlValue(retailVouchID) + "'";
                }
                else
                {
                    retailVouchIDs = retailVouchIDs + ",'" + EscapeSqlValue(retailVouchID) + "'";
                }

                drsDetail = dtRetailDetail.Select("fchrRetailVouchID='" + retailVouchID + "'", "ftinOrder");
                for (int j = 0; j < drsDetail.Length; j++)
                {
                    // fbitNegative "2" skips every line of that voucher.
                    if (negative == "2")
                    {
                        continue;
                    }
                    // fbitNegative "1" or presell state 6 negates the line amount, so flotMoney 50
                    // becomes -50, and the memo shows -50 as well.
                    sum = (negative == "1" || presellState == 6) ? -Tools.GetDblColumnValue(drsDetail[j]["flotMoney"]) : Tools.GetDblColumnValue(drsDetail[j]["flotMoney"]);

                    dr = dt.NewRow();
                    dr["cGoodsName"] = Tools.GetStringColumnValue(drsDetail[j]["fchrItemName"]);
                    dr["cMemo"] = string.Format("{0}：订单{1}，消费{2}元", strSource, tradeCode, sum);
                    // fdtmDate text is parsed with the current culture and rewritten as yyyy-MM-dd
                    // HH:mm:ss. Unparsable text throws into the catch, and the whole body becomes
                    // empty.
                    dr["dTradeDate"] = DateTime.Parse(tradeDate).ToString("yyyy-MM-dd HH:mm:ss");
                    dr["cTradeCode"] = tradeCode;
                    dr["cOpenID"] = cOpenID;
                    dr["iMemberID"] = fintWechatID;
                    dr["cMobile"] = fchrVIPMobilePhone;
                    dr["iTradeFrom"] = "2";
                    dr["fSum"] = sum;
                    dr["cTradeSource"] = strSource;

                    // Presell state 6 adds the suffix -6 to the line key, so it differs from the
                    // key of the same line's normal upload.
                    if (presellState == 6)
                    {
                        dr["cOutSysKey"] = Tools.GetStringColumnValue(drsDetail[j]["fchrRetailVouchDetailID"]) + "-" + presellState;
                    }
                    else
                    {
                        dr["cOutSysKey"] = Tools.GetStringColumnValue(drsDetail[j]["fchrRetailVouchDetailID"]);
                    }

                    dr["cStoreCode"] = storeCode;
                    dr["bRegularStorageGoods"] = IsRecharge;
                    // A stored-card item always sends 1, whatever the recharge flag says.
                    if (Tools.GetBoolColumnValue(drsDetail[j]["fbitIsStoredCard"]))
                    {
                        dr["bRegularStorageGoods"] = 1;
                    }
                    dr["fQuantity"] = Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"]);
                    dt.Rows.Add(dr);
                }
            }
            //取xml，生成json
            System.Xml.XmlDocument xnl = new System.Xml.XmlDocument();
            xnl.LoadXml(ds.GetXml());
            // Serialized with the root kept, giving {"DataSet":{"traderecord":...}}. A single row
            // becomes an object, several rows an array.
            jsonText = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xnl);
            xnl = null;
        }
        catch (Exception err)
        {
            Logger.WriteLine("GetOldJson异常：" + err.ToString());
        }
        return jsonText;
    }


    #endregion

    /// <summary>
    /// 开始拼凑零售交易的jsons数据,注意要求请求接口的字符串代替特殊字符
    /// </summary>
    /// <returns></returns>
    private static string GetNewJsonForUploadRetailVouch(DataTable dtRetail, DataTable dtRetailDetail, ref string retailVouchIDs, string retailVouchID, int presellState)
    {
        // Builds the newer JSON with the same voucher loop and line filter as the legacy builder.
        // It is serialized without the DataSet root so the caller can reshape it into an array.
        string jsonText = string.Empty;
        DataSet ds = new DataSet();
        DataTable dt = new DataTable();
        DataRow dr = null;
        DataRow[] drsDetail = null;

        string negative = string.Empty;
        string tradeCode = string.Empty;
        double sum;
        string tradeDate = string.Empty;
        string cOpenID = string.Empty;
        string fintWechatID = string.Empty;
        string fchrVIPMobilePhone = string.Empty;
        string strSource = Tools.GetStringSysPara("StoreName");
        string strAccountId = Tools.GetStringSysPara("AccountId");
        string storeCode = Tools.GetStringSysPara("StoreCode");
        string IsRecharge = "0";

        try
        {
            ds.DataSetName = "DataSet";
            dt.TableName = "traderecord";
            ds.Tables.Add(dt);

            dt.Columns.Add("mid", typeof(string));
            dt.Columns.Add("trade_date", typeof(string));
            dt.Columns.Add("trade_code", typeof(string));
            dt.Columns.Add("goods_code", typeof(string));
            dt.Columns.Add("goods_name", typeof(string));
            dt.Columns.Add("quantity", typeof(string));
            dt.Columns.Add("sum", typeof(string));
            dt.Columns.Add("trade_source", typeof(string));
            dt.Columns.Add("memo", typeof(string));
            dt.Columns.Add("store_code", typeof(string));
            dt.Columns.Add("out_sys_key", typeof(string));
            dt.Columns.Add("bRegularStorageGoods", typeof(string));
            dt.Columns.Add("pay_sum", typeof(string));
            for (int i = 0; i < dtRetail.Rows.Count; i++)
            {
                retailVouchID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrRetailVouchID"]);
                negative = Tools.GetStringColumnValue(dtRetail.Rows[i]["fbitNegative"]);
                tradeCode = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrCode"]);
                sum = Tools.GetDblColumnValue(dtRetail.Rows[i]["flotGatheringMoney"]);
                tradeDate = Tools.GetStringColumnValue(dtRetail.Rows[i]["fdtmDate"]);
                cOpenID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrOpenID"]);
                fintWechatID = Tools.GetStringColumnValue(dtRetail.Rows[i]["fintWechatID"]);
                fchrVIPMobilePhone = Tools.GetStringColumnValue(dtRetail.Rows[i]["fchrVIPMobilePhone"]);
                if (dtRetail.Columns.Contains("fbitRecharge"))
                {
                    IsRecharge = Tools.GetStringColumnValue(dtRetail.Rows[i]["fbitRecharge"]);
                    if (IsRecharge.ToLower() == "false" || string.IsNullOrEmpty(IsRecharge))
                    {
                        IsRecharge = "0";
                    }
                    if (IsRecharge.ToLower() == "true")
                    {
                        IsRecharge = "1";
                    }
                }
                else
                {
                    IsRecharge = "0";
                }

                // The same IDs are appended again to the list the legacy builder already filled.
                if (retailVouchIDs.Length == 0)
                {
                    retailVouchIDs = "'" + EscapeSqlValue(retailVouchID) + "'";
                }
                else
                {
                    retailVouchIDs = retailVouchIDs + ",'" + EscapeSqlValue(retailVouchID) + "'";
                }

                drsDetail = dtRetailDetail.Select("fchrRetailVouchID='" + retailVouchID + "'", "ftinOrder");
                for (int j = 0; j < drsDetail.Length; j++)
                {
                    if (negative == "2")
                    {
                        continue;
                    }

                    sum = (negative == "1" || presellState == 6) ? -Tools.GetDblColumnValue(drsDetail[j]["flotMoney"]) : Tools.GetDblColumnValue(drsDetail[j]["flotMoney"]);

                    dr = dt.NewRow();
                    dr["mid"] = fintWechatID;
                    dr["trade_date"] = DateTime.Parse(tradeDate).ToString("yyyy-MM-dd HH:mm:ss");
                    dr["trade_code"] = tradeCode;
                    dr["goods_code"] = Tools.GetStringColumnValue(drsDetail[j]["fchrItemCode"]);
                    dr["goods_name"] = Tools.GetStringColumnValue(drsDetail[j]["fchrItemName"]);

                    // Negative vouchers and presell state 6 negate both quantity and sum.
                    if (negative == "1" || presellState == 6)
                        dr["quantity"] = -1 * Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"]));
                    else
                        dr["quantity"] = Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"]);

                    // With quantity 0 the sum is the quote price itself, unsigned. Otherwise sum
                    // is quantity times quote price: 2 × 15 gives 30, or -30 on a negative
                    // voucher. Empty quantity or price text makes Convert.ToDecimal throw into the
                    // catch, which empties the whole body.
                    if (Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"])) == 0)
                    {
                        dr["sum"] = 1 * Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuotePrice"]));
                    }
                    else
                    {
                        if (negative == "1" || presellState == 6)
                            dr["sum"] = -1 * Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"])) * Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuotePrice"]));
                        else
                            dr["sum"] = Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuantity"])) * Convert.ToDecimal(Tools.GetStringColumnValue(drsDetail[j]["flotQuotePrice"]));
                    }

                    // pay_sum carries the signed flotMoney, while sum is rebuilt from quantity and
                    // price.
                    dr["pay_sum"] = sum;
                    dr["trade_source"] = strSource;
                    dr["memo"] = string.Format("{0}：订单{1}，消费{2}元", strSource, tradeCode, sum);
                    dr["store_code"] = storeCode;

                    if (presellState == 6)
                    {
                        dr["out_sys_key"] = Tools.GetStringColumnValue(drsDetail[j]["fchrRetailVouchDetailID"]) + "-" + presellState;
                    }
                    else
                    {
                        dr["out_sys_key"] = Tools.GetStringColumnValue(drsDetail[j]["fchrRetailVouchDetailID"]);
                    }
                    dr["bRegularStorageGoods"] = IsRecharge;

                    if (Tools.GetBoolColumnValue(drsDetail[j]["fbitIsStoredCard"]))
                    {
                        dr["bRegularStorageGoods"] = 1;
                    }

                    dt.Rows.Add(dr);
                }
            }
            //取xml，生成json
            System.Xml.XmlDocument xnl = new System.Xml.XmlDocument();
            xnl.LoadXml(ds.GetXml());
            // omitRootObject true drops the DataSet wrapper, giving {"traderecord":...} for the
            // caller to trim.
            jsonText = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xnl, Newtonsoft.Json.Formatting.None, true);
            xnl = null;
        }
        catch (Exception err)
        {
            Logger.WriteLine("GetNewJson异常：" + err.ToString());
        }
        return jsonText;
    }

    /// <summary>
    /// 做为U易联接口返回结果校验函数。
    /// </summary>
    /// <param name="xml"></param>
    /// <param name="strError"></param>
    /// <returns></returns>
    public static bool CheckResultFromUE(string xml, ref string strError)
    {
        // Success means strError is empty on exit. The method never clears strError, so callers
        // must pass in an empty string. An empty reply fails, and a reply without the text flag is
        // accepted unchecked. Otherwise the root's flag child must be "1", or errormsg becomes the
        // error; a parse failure puts the exception message there.
        bool result = false;

        string flag = string.Empty;


        if (string.IsNullOrEmpty(xml))
        {
            strError = "参数不合法！";

        }
        else
        {

            DataSet ds = new DataSet();
            XmlDocument xmlDoc = null;

            // The substring test runs on the raw text, so the word flag anywhere in the reply
            // triggers the full parse.
            if (xml.IndexOf("flag") != -1)
            {
                try
                {
                    xmlDoc = JsonConvert.DeserializeXmlNode(xml);

                    if (xmlDoc != null)
                    {
                        flag = xmlDoc.DocumentElement.SelectSingleNode("flag").InnerText;
                        if (flag != "1")
                        {
                            strError = xmlDoc.DocumentElement.SelectSingleNode("errormsg").InnerText;
                        }
                    }
                    else
                    {
                        strError = "U易联请求返回异常";
                    }
                }
                catch (Exception ex)
                {
                    strError = ex.Message;
                }
                finally
                {
                    xmlDoc = null;
                }
            }
        }

        if (string.IsNullOrEmpty(strError))
        {
            result = true;
        }
        else
        {
            result = false;
        }

        return result;
    }

    /// <summary>
    /// 获取在线积分
    /// </summary>
    /// <param name="weChatID">易联会员ID。</param>
    /// <param name="message">错误描述。</param>
    /// <returns></returns>
    public static int GetOnlinePoint(string weChatID, string fchrvipconsumerid, ref double point, ref string message)
    {
        // Fetches the balance by member number and syncs the local VipConsumer row named in the
        // reply. Returns 0 once a usable row came back, even when the local row is missing.
        // Returns -1 with message on bad input, no connection, a service error or an exception,
        // and -1 with an empty message when the reply has no usable row.
        message = "";
        DataSet returnDs = null;
        int result = -1;
        try
        {
            if (string.IsNullOrEmpty(weChatID))
            {
                message = "该接口要求传入易联会员";
                return result;
            }

            bool serviceConnect = IsConnecttion();
            if (!serviceConnect)
            {
                message = WSOnlineAgent.DisConnectMsg;
                return result;
            }

            //Online：
            string onlineErr = "";
            List<MyFilter> filters = new List<MyFilter>();
            //fintType,根据实际情况进行区分，其中0为查询。
            MyFilter filter = new MyFilter();
            // fintType 15 request with the store ID parameter and the member number.
            filter.field = "fintType";
            filter.value = "15";
            filters.Add(filter);
            //fchrStoreDefineID：零售单位ID。
            filter = new MyFilter();
            filter.field = "fchrStoreDefineID";
            filter.value = Tools.GetStringSysPara("StoreId");
            filters.Add(filter);


            filter = new MyFilter();
            filter.field = "wechatmemberid";
            filter.value = weChatID;
            filters.Add(filter);

            returnDs = DoOnlineWork(filters, ref onlineErr);

            if (!string.IsNullOrEmpty(onlineErr))
            {
                message = onlineErr;
                return result;
            }

            if (returnDs != null
               && returnDs.Tables.Count > 0
               && returnDs.Tables[0].Rows.Count > 0
               && returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0]
            )
            {
                if (returnDs.Tables[0].Rows[0][0] != null && DBNull.Value != returnDs.Tables[0].Rows[0][0])
                {
                    // point is set before the local sync, so it holds the online balance even if
                    // the sync later throws.
                    point = Tools.GetDblColumnValue(returnDs.Tables[0].Rows[0]["flotPointBalance"]);
                    // The local row to sync is the consumer ID taken from the reply, not from an
                    // argument.
                    string strvipconsumerid = Tools.GetStringColumnValue(returnDs.Tables[0].Rows[0]["fchrVipConsumerID"]);
                    //更新会员积分
                    DataTable dtPoint = returnDs.Tables[0];
                    if (dtPoint != null
                        && dtPoint.Rows.Count == 1)
                    {
                        // Same comparison and rewrite as RefreshVipPoint. Pending offline sums are
                        // added only when the connection has dropped and offline sales are
                        // allowed. Here the reply is checked only for being one row, and the
                        // update always runs on its own connection.
                        DataRow dr = dtPoint.Rows[0];
                        string strSQL = string.Format(" SELECT CONVERT(DECIMAL(28,6), ISNULL(dbo.VipConsumer.fintMinusTotal, 0)\r\n                                                      + ISNULL(dbo.VipConsumer.fintReturnTotal, 0) + ISNULL(dbo.VipConsumer.flotInitialTotal, 0) + ISNULL(dbo.VipConsumer.fintTotal, 0)\r\n                                                      + ISNULL(dbo.VipConsumer.fintInitTotal, 0) + ISNULL(dbo.VipConsumer.fintPointPayTotal, 0)) AS flotPointBalance FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='{0}'",
                                                       EscapeSqlValue(strvipconsumerid));
                        object retObj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                        if (retObj == null)
                        {
                            // A missing local row ends with success and no write, matching
                            // RefreshVipPoint.
                            return 0;
                        }
                        double dbPoint = Tools.GetDblColumnValue(retObj);
                        if (point != dbPoint)
                        {
                            double SumCurrentPoint = 0;
                            double SumPointPay = 0;
                            double SumReturnPoint = 0;

                            // Same recheck of the connection and offline-sale parameter as in
                            // RefreshVipPoint, so the pending sums stay 0 while the link is up.
                            if (!IsConnecttion() && SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                //VipAllowSaleOffLineWhenPointOnLine
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6",
                                    EscapeSqlValue(strvipconsumerid));
                                SumPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                                //本次可获得积分
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND flotCurrentPoint>0",
                                    EscapeSqlValue(strvipconsumerid));
                                SumCurrentPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                                strSQL = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND flotCurrentPoint<0",
    EscapeSqlValue(strvipconsumerid));
                                SumReturnPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL));
                            }

                            strSQL = string.Format(@"SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'",
                                Tools.GetDblColumnValue(dr["fintMinusTotal"]).ToString(),
                                (Tools.GetDblColumnValue(dr["fintReturnTotal"]) + SumReturnPoint).ToString(),
                                Tools.GetDblColumnValue(dr["flotInitialTotal"]).ToString(),
                                (Tools.GetDblColumnValue(dr["fintTotal"]) + SumCurrentPoint).ToString(),
                                Tools.GetDblColumnValue(dr["fintInitTotal"]).ToString(),
                                (Tools.GetDblColumnValue(dr["fintPointPayTotal"]) + SumPointPay).ToString(), EscapeSqlValue(strvipconsumerid));
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                        }
                    }

                }
                result = 0;
            }
        }
        catch (Exception err)
        {
            Logger.WriteLine(err.Message);
            message = WSOnlineAgent.AlertMsg;
            return result;
        }
        return result;
    }

}
#endregion
}
