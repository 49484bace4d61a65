/*
 * Runs stored-value card operations against a remote management service: the network operations
 * build an XML filter request, encrypt it with DESCryptoServiceHelper, send it through
 * WSOnline.GetResult under handlerID, and read a base64 Error node, a decoded DataSet or an amount
 * from the reply. Public entry points check the card code and the web connection, then query
 * through SaveAndQuery (a BackgroundWorker behind a waiting form, result handed back in objResult)
 * or SaveAndQueryToBackSystem (synchronous under a wait cursor). Both query routes and the card
 * list lookup first send locally recorded failures as cancellations via CancelStoredCard. changInt
 * turns OperateType values into the fintType codes the SpellXml builders embed.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt.Modle;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;
using System.Collections.Generic;

namespace UFIDA.Retail.GatheringReceipt.business
{
    /// <summary>
    /// Mostly static helpers; DocumentTemplateForQuerying, DealWithReportData and SetColumnsStyle
    /// are instance members, so callers need an instance of this class to reach them, while
    /// everything else is called on the type.
    /// </summary>
    public class InTerfaceCartSavingOperater
    {
        /// <summary>
        /// Handler name passed as the first argument of every WSOnline.GetResult call in this
        /// class, so all requests here reach the same server-side handler and are told apart only
        /// by the fintType filter inside the payload.
        /// </summary>
        static readonly string handlerID = "StoredCard";
        /// <summary>
        /// Written by backgroundWorker_RunWorkerCompleted and read by SaveAndQuery after its wait
        /// loop; it is shared by all callers and holds either a DataSet or an error string from the
        /// most recent background query.
        /// </summary>
        private static object objResult = null;

        /// <summary>
        /// 储存卡查询
        /// </summary>
        /// <param name="cardCode">储存卡编码</param>
        /// <param name="customer">客户姓名</param>
        /// <param name="phone">客户手机号</param>
        /// <param name="errorString">返回信息</param>
        /// <param name="SCID">当前流水的ID</param>
        /// <returns>查询储存卡列表</returns>
        public static DataTable CardQuery(string cardCode, string customer, string phone, ref string errorString, string SCID)
        {
            errorString = "";
            DataSet ds = null;
            try
            {
                // At least one of code, customer name or phone must be non-empty; with all three
                // empty the method returns null and the resource message without touching the
                // network.
                if ((string.IsNullOrEmpty(cardCode)) && (string.IsNullOrEmpty(customer)) && (string.IsNullOrEmpty(phone)))
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0008; //查询的参数不能全为空
                    return null;
                }
                if (!string.IsNullOrEmpty(cardCode))
                {
                    // The code is only format-checked when supplied, so a search by name or phone
                    // alone skips this test.
                    if (!BusinesOperate.IsNumbOrChart(cardCode))
                    {
                        errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009; //储存卡编码出现异常
                        return null;
                    }
                }
                // The connection test comes before any request is built, so an unreachable server
                // yields its own message and no query is attempted.
                bool con = IsConnecttion();
                if (!con)
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return null;
                }
                String strErrorString = "";
                string allowQueryByUE = "True";

                // Only a false result for AllowUseStoredCardOffLine turns the string flag to
                // "False"; any other result leaves "True". The flag is passed in SaveAndQuery's
                // fchrCheckScid position.
                if (SysPara.GetBoolean("AllowUseStoredCardOffLine") == false) {  //设置为false才不允许查询UEL库存储值卡信息，否则强行允许查询UEL储值卡    
                    allowQueryByUE = "False";
                }
                // 模糊查询 maps to fintType 7, for which SpellXml adds an fchrType=2 filter; this path
                // runs on a BackgroundWorker behind the waiting form and blocks the caller until
                // the worker finishes.
                ds = SaveAndQuery(OperateType.模糊查询, cardCode, 0, "", customer, phone, "", "", null, ref strErrorString, SCID, allowQueryByUE);
                if (!string.IsNullOrEmpty(strErrorString))
                {
                    errorString = strErrorString;
                    return null;
                }
                // A reply with no tables or an empty first table is reported as not found and null
                // is returned, so a table returned from this path has at least one row.
                if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count <= 0)
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0011;
                    return null;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0012;
            }

            return ds.Tables[0];
        }

        /// <summary>
        /// 设置储存卡停用或是启用
        /// </summary>
        /// <param name="cardStatus">要设置的状态</param>
        /// <param name="cardID">储存卡ID</param>
        /// <param name="cardCode">储存卡编码</param>
        /// <param name="flotAmount">金额</param>
        /// <param name="errorString">返回错误信息</param>
        public static bool SetCardStatus(CardStatus cardStatus, string cardID, string cardCode, string flotAmount, ref string errorString)
        {
            errorString = "";
            bool flag = false;
            try
            {
                // Unlike CardQuery, the card code is mandatory here; cardID is passed on without
                // any check.
                if (string.IsNullOrEmpty(cardCode))
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0013; //储存卡编码不能为空
                    return flag;
                }
                if (!BusinesOperate.IsNumbOrChart(cardCode))
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009;  //储存卡编码异常
                    return flag;
                }
                bool con = IsConnecttion();
                if (!con)
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return flag;
                }
                // The operator name comes from the system parameter keyed 操作员名称 rather than from
                // the caller, and is sent as fchrOperator.
                string fchrOperator = Tools.GetStringSysPara("操作员名称");
                // Any status other than CardStatus.Enable takes the disable branch; both map to
                // fintType 5 and are told apart by the fbitIsStop value DoSetCardStatus sends.
                if (cardStatus == CardStatus.Enable)
                {
                    flag = DoSetCardStatus(OperateType.启用卡, cardID, cardCode, fchrOperator, flotAmount, ref errorString);
                }
                else
                {
                    flag = DoSetCardStatus(OperateType.停用卡, cardID, cardCode, fchrOperator, flotAmount, ref errorString);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0012;
            }
            return flag;
        }

        /// <summary>
        /// 修改储存卡卡号
        /// </summary>
        /// <param name="storeID">当前门店</param>
        /// <param name="oldCardID">要修改储存卡内码</param>
        /// <param name="newCardID">新储存卡内码</param>
        /// <param name="oldCardCode">要修改的储存卡编码</param>
        /// <param name="newCardCode">修改后的储存卡编码</param>
        /// <param name="reason">修改原因</param>
        /// <param name="strOperator">操作员</param>
        /// <param name="errorString">返回错误信息</param>
        public static bool ChangeCardCode(string storeID, string oldCardID, string newCardID, string oldCardCode, string newCardCode, string reason, string strOperator, string oldCardMoney, string newCardMoney, ref string errorString)
        {
            errorString = "";
            bool flag = false;
            try
            {
                // Only connectivity is checked here; code formats are not validated, and the store
                // identifier that DoChangeCardCode sends is read from the StoreId system
                // parameter.
                bool con = IsConnecttion();
                if (!con)
                {
                    errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return flag;
                }
                flag = DoChangeCardCode(OperateType.换卡, oldCardID, newCardID, oldCardCode, newCardCode, reason, strOperator, oldCardMoney, newCardMoney, ref errorString);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0012;
            }
            return flag;
        }

        /// <summary>
        /// 充值卡信息校验
        /// </summary>
        public static ReturnCardInfo CardValidate(string cardcode, ref string errorstring, string SCID)
        {
            // Defaults ToUEL to true, which makes SpellXml send fbitQueryByUE=1.
            return CardValidate(cardcode, ref errorstring, SCID, true);
        }
        public static ReturnCardInfo CardValidate(string cardcode, ref string errorstring, string SCID, bool ToUEL)
        {
            errorstring = "";
            ReturnCardInfo cardInfo = new ReturnCardInfo();
            try
            {
                if (string.IsNullOrEmpty(cardcode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0013; //储存卡编码不能为空
                    return cardInfo;
                }
                if (!BusinesOperate.IsNumbOrChart(cardcode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009;  //储存卡编码异常
                    return cardInfo;
                }
                bool con = IsConnecttion();
                if (!con)
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return cardInfo;
                }
                String strErrorString = "";

                string allowQueryByUE = "True";
                if (SysPara.GetBoolean("AllowUseStoredCardOffLine") == false) {  //设置为false才不允许查询UEL库存储值卡信息，否则强行允许查询UEL储值卡    
                    allowQueryByUE = "False";
                }

                // 充值查询 maps to 18 in changInt, and SpellXml rewrites "18" to "0" when formatting,
                // so the server sees fintType 0; the fchrType=2 filter is not added because that
                // test runs on the unrewritten "18". The call is synchronous under a wait cursor.
                DataSet ds = SaveAndQueryToBackSystem(OperateType.充值查询, cardcode, 0, "", "", "", "", "", null, ref strErrorString, SCID, allowQueryByUE, ToUEL);
                if (!string.IsNullOrEmpty(strErrorString))
                {
                    errorstring = strErrorString;
                    return cardInfo;
                }
                // A null DataSet with no error text skips the parsing and goes straight to the
                // local product check below.
                if (ds != null)
                {
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        // Columns are matched by name, so their order and presence mostly don't
                        // matter, except that the loop returns at a true fbitIsStop, leaving
                        // fields from later columns unset. Only the first row is read.
                        for(int k= 0; k < ds.Tables[0].Columns.Count; k++)
                        {
                            switch (ds.Tables[0].Columns[k].ColumnName)
                            {
                                case "fchrItemCode":
                                    cardInfo.FchrItemCode = ds.Tables[0].Rows[0][k].ToString();
                                    break;
                                case "flotAmount":
                                    cardInfo.FloadAmount = Convert.ToDouble(ds.Tables[0].Rows[0][k].ToString()).ToString(SysPara.FormatMoney());
                                    break;
                                case "flotDisAmount":
                                    cardInfo.FloatDisAmount = Convert.ToDouble(ds.Tables[0].Rows[0][k].ToString()).ToString(SysPara.FormatMoney());
                                    break;
                                case "fbitSaled":
                                    cardInfo.FbitSaled = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0][k]);
                                    break;
                                case "fchrPassWord":
                                    cardInfo.FchrPassWord = ds.Tables[0].Rows[0][k].ToString();
                                    break;
                                case "fchrSCID":
                                    cardInfo.FchrSCID = ds.Tables[0].Rows[0][k].ToString().Trim();//Trim去除头尾空格
                                    break;
                                // A stopped card ends validation with the stopped-card message;
                                // the partly filled cardInfo is still returned, so callers must
                                // check errorstring rather than the object.
                                case "fbitIsStop":
                                    if (ds.Tables[0].Rows[0][k] != null && ds.Tables[0].Rows[0][k].ToString().ToLower() == "true")
                                    {
                                        errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0014; //储存卡已被停用
                                        return cardInfo;
                                    }
                                    break;
                            }
                        }     
                        // A card counts as bound to a member when either fchrCustomerName or
                        // fchrCustomerCode is non-empty; both columns must exist in the reply,
                        // otherwise the DataRow indexer throws and the catch sets the generic
                        // message.
                        cardInfo.FbitBandVip = (!string.IsNullOrEmpty(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrCustomerName"]))) || (!string.IsNullOrEmpty(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrCustomerCode"])));
                    }
                    else
                    {
                        errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0011;
                        return cardInfo;
                    }
                }
                // Runs whenever no earlier return fired and overwrites errorstring with what
                // ProductLocalExiste reports, so an empty string here means the card passed every
                // check.
                errorstring = BusinesOperate.ProductLocalExiste(ref cardInfo);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0012;
            }

            return cardInfo;
        }

        /// <summary>
        /// 消费卡信息校验
        /// </summary>
        public static ReturnCardInfo CardValidateConsume(string cardcode, double consumemoney, bool Refundmenflag, string password, ref string errorstring, string SCID)
        {
            errorstring = "";
            ReturnCardInfo cardInfo = new ReturnCardInfo();
            try
            {
                if (string.IsNullOrEmpty(cardcode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0013; //储存卡编码不能为空
                    return cardInfo;
                }
                if (!BusinesOperate.IsNumbOrChart(cardcode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009;  //储存卡编码异常
                    return cardInfo;
                }
                bool con = IsConnecttion();
                if (!con)
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return cardInfo;
                }
                string faultString = "";
                string allowQueryByUE = "true";

                if (SysPara.GetBoolean("AllowUseStoredCardOffLine") == false)
                {  //设置为false才不允许查询UEL库存储值卡信息，否则强行允许查询UEL储值卡    
                    allowQueryByUE = "False";
                }

                // 查询 maps to fintType 0, so SpellXml adds the fchrType=2 filter; the password is
                // forwarded in fchrPassword and ToUEL is always true on this path.
                DataSet ds = SaveAndQueryToBackSystem(OperateType.查询, cardcode, 0, "", "", "", "", "", password, ref faultString, SCID,allowQueryByUE,true);
                if (!string.IsNullOrEmpty(faultString))
                {
                    errorstring = faultString;
                    return cardInfo;
                }
                if (ds != null)
                {
                    // A first table with a single column is treated like an empty one and reported
                    // as not found; a reply needs rows and at least two columns to be parsed.
                    if (ds.Tables[0].Rows.Count > 0 && ds.Tables[0].Columns.Count > 1)
                    {
                        for(int k= 0; k < ds.Tables[0].Columns.Count; k++)
                        {
                            switch (ds.Tables[0].Columns[k].ColumnName)
                            {
                                case "fchrItemID":
                                    cardInfo.FchrItemID = ds.Tables[0].Rows[0][k].ToString();
                                    break;
                                case "flotAmount":
                                    cardInfo.FloadAmount = Convert.ToDouble(ds.Tables[0].Rows[0][k].ToString()).ToString(SysPara.FormatMoney());
                                    break;
                                case "flotDisAmount":
                                    cardInfo.FloatDisAmount = Convert.ToDouble(ds.Tables[0].Rows[0][k].ToString()).ToString(SysPara.FormatMoney());
                                    break;
                                case "fbitSaled":
                                    cardInfo.FbitSaled = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0][k]);
                                    break;
                                case "fchrMemo":
                                    cardInfo.Memo = Tools.GetStringColumnValue(ds.Tables[0].Rows[0][k]);
                                    break;
                                case "fchrSCID":
                                    cardInfo.FchrSCID = ds.Tables[0].Rows[0][k].ToString().Trim();//Trim去除头尾空格
                                    break;
                                case "fchrPassWord":
                                    cardInfo.FchrPassWord = ds.Tables[0].Rows[0][k].ToString()  ;
                                    break;
                                case "fbitIsStop":
                                    if (ds.Tables[0].Rows[0][k] != null && ds.Tables[0].Rows[0][k].ToString().ToLower() == "true")
                                    {
                                        errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0014; //储存卡已被停用
                                        return cardInfo;
                                    }
                                    break;
                                case "fbitUE":
                                    cardInfo.FbitBandUEL = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0][k]);
                                    break;
                                case "fNoPasswordLimit"://本次不需要密码控制
                                    cardInfo.FNoPasswordLimit = Tools.GetStringColumnValue(ds.Tables[0].Rows[0][k]);
                                    break;
                            }
                        }

                        if (Refundmenflag == false)
                        {
                            // The balance check applies to sales only; with Refundmenflag true any
                            // amount passes. The formatted balance text is parsed back, e.g.
                            // FloadAmount "50.00" with consumemoney 60 gives 60 > 50 and the
                            // insufficient-balance message, while consumemoney 50 passes.
                            double usemoney = Convert.ToDouble(cardInfo.FloadAmount);
                            //判断账户余额是否足够消费  
                            if (consumemoney > usemoney)
                            {
                                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0015; //储存卡账户余额不足
                                return cardInfo;
                            }
                        }
                    }
                    else
                    {
                        // The not-found message is set but execution still falls through to return
                        // the empty cardInfo, the same outcome as the early returns.
                        errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0011;


                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0012;
            }
            return cardInfo;
        }

        /// <summary>
        /// 判断连接是否正常
        /// </summary>
        public static bool IsConnecttion()
        {
            bool flag = false;

            try
            {
                string strUrl = string.Format("http://{0}:{1}", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));
                bool enableProxy = false;
                if(SysPara.GetSysPara("EnableProxy")!= null)
                {
                    // EnableProxy is cast straight to bool; a value stored with another type
                    // throws, which the empty catch turns into a false result.
                    enableProxy = (bool)SysPara.GetSysPara("EnableProxy");
                }

                string proxyDomain = "";
                string proxyUser = "";
                string proxyPwd = "";
                // Missing proxy parameters leave empty strings rather than null, so
                // TestWebConnnection gets non-null proxy user, password and domain.
                if(SysPara.GetSysPara("ProxyDomain")!= null)
                {
                    proxyDomain = (string)SysPara.GetSysPara("ProxyDomain");
                }
                if (SysPara.GetSysPara("ProxyUser")!=null)
                {
                    proxyUser=(string)SysPara.GetSysPara("ProxyUser");
                }
                if (SysPara.GetSysPara("ProxyPwd")!= null)
                {
                    proxyPwd = (string)SysPara.GetSysPara("ProxyPwd");
                }
                flag = Tools.TestWebConnnection(strUrl, enableProxy,proxyUser,proxyPwd,proxyDomain);
            }
            catch
            {
            }
            // Any exception while reading parameters or testing leaves flag false, so callers see
            // every failure here as no connection.
            return flag;
        }

        /// <summary>
        /// 获取储值卡列表
        /// </summary>
        /// <param name="vipConsumerID">会员内码</param>
        /// <param name="vipName">会员姓名</param>
        /// <param name="vipPhone">会员手机号</param>
        /// <param name="errorMessage">出错信息</param>
        /// <returns>储值卡信息列表</returns>
        public static System.Data.DataTable GetStoredCardList(string vipConsumerID, string vipName, string vipPhone, ref string errorMessage)
        {
            DataSet ds = null;
            DataTable dt = null;
            string errorstring = string.Empty;
            try
            {
                BusinessHelper.SetUICultureInfo();
                // Pending failed consumption records are sent as cancellations first; if that
                // reports an error, null is returned and no list request is sent.
                CancelStoredCard(ref errorstring);
                if (errorstring.Length > 0)
                {
                    return dt;
                }
                errorstring = "";
                string faultString = "";
                string strStoreId = "";
                if (SysPara.GetSysPara("StoreId") != null)
                {
                    strStoreId = SysPara.GetSysPara("StoreId").ToString();
                }
                // Placeholders {0} to {4} are filled by the Format call below in order as type,
                // store ID, member ID, phone and name.
                string strDataXml = " <data><Filter>"
                    + "<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>"  //类型
                    + "<MyFilter Field=\"fchrStoredID\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>" //门店内码
                    + "<MyFilter Field=\"fchrVipConsumerID\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/>" //客户内码
                    + "</Filter>" 
                    + "<MyFilter Field=\"fchrCustomerPhone\" Expression=\"=\" LMark=\"\" Value=\"{3}\" RMark=\"\"/>" //客户手机号
                    + "<MyFilter Field=\"fchrCustomerName\" Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\"\"/>" //客户姓名
                    +"</data>";

                // 21 is the fintType for this card list lookup and is written directly rather than
                // through changInt; a missing StoreId parameter sends an empty fchrStoredID.
                string strReqData = string.Format(strDataXml, 21, strStoreId, vipConsumerID, vipPhone, vipName);
                Tracer.WriteLine("调用管理端查询串：" + strReqData);
                // The plain request is traced before DESCryptoServiceHelper.Encrypt replaces it,
                // so trace output holds the readable XML.
                strReqData = DESCryptoServiceHelper.Encrypt(strReqData);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strReqData);
                Tracer.WriteLine("调用管理端返回结果：" + faultString);
                // HaveError returns the decoded text of an Error element, or empty when the reply
                // has none; only then is the reply decoded as a DataSet and its first table
                // returned.
                errorstring = HaveError(faultString);
                if (errorstring == "")
                {
                    ds = NetworkUtility.DecodeDataSet(faultString);
                    if (ds != null && ds.Tables.Count > 0)
                    {
                        dt = ds.Tables[0];
                    }
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorstring); 
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
            return dt;
        }

        /// <summary>
        /// 储存卡消费
        /// </summary>
        /// <param name="opetype">消费枚举</param>
        /// <param name="cardcode">卡号</param>
        /// <param name="flotAmount">消费金额，查询时需要则传“”空字符串</param>
        /// <param name="fchrOperater">操作员</param>
        /// <param name="errorMesg">传出参数</param>
        /// <param name="gatheringVouchID">收款单号</param>
        /// <param name="strComment">操作备注</param>
        /// <param name="flotRealAmount">实际金额</param>
        /// <param name="fchrItemIDs">支付方式</param>
        /// <param name="fchrItemNames">支付方式名称</param>
        /// <param name="fchrMaker">销售员</param>
        public static string ConsumNoteSave(OperateType opetype, string cardcode, string flotAmount, string fchrOperater, ref string errorMesg, string gatheringVouchID, string strComment, string flotRealAmount, string fchrItemIDs, string fchrItemNames, string fchrMaker)
        {
            string strPayCode = "";
            string faultString = "";
            string strStoreId = "";
            if (SysPara.GetSysPara("StoreId") != null)
            {
                strStoreId = SysPara.GetSysPara("StoreId").ToString();
            }
            string checkSCID = "Ture";
            // Reuses the general SpellXml builder with ToUEL true, so fbitQueryByUE=1 is sent; the
            // comment travels in fchrMemo, the real amount in flotRealAmount, the item IDs and
            // names in the LMark and Value of the fchrItem filter, and the null password formats
            // as an empty fchrPassword.
            string strReqDataXML = SpellXml(changInt(opetype).ToString(), cardcode, strStoreId, flotAmount, fchrOperater, "", "", "", "", gatheringVouchID, null, strComment, "", flotRealAmount, fchrItemIDs, fchrItemNames, fchrMaker, checkSCID, true);

            // Building and encrypting happen before the try, so an exception from them reaches the
            // caller instead of being turned into the error message.
            strReqDataXML = DESCryptoServiceHelper.Encrypt(strReqDataXML);
            try
            {
                WSOnline client = new WSOnline();              
                faultString = client.GetResult(handlerID, strReqDataXML);
                errorMesg = HaveError(faultString);
                if (errorMesg == "")
                {
                    // On success the value attribute of the reply's flotAmount node is returned;
                    // an empty string comes back both for a missing node and for a parse failure
                    // inside changexml.
                    strPayCode = changexml(faultString);
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorMesg);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorMesg = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }

            return strPayCode;
        }

        public static String ConsumNoteSave(OperateType opetype, List<CardRechargeInfo> rechargeDatas, string strRetailVouchID, string strGatheringVouchID, string strGatheringVouchDetailID,string fchrMaker, string strRechargePloyID, ref string errorMesg)
        {
            string strPayCode = "";
            bool isSell = false;
            string strReqDataXML = "";
            string fchrOperater = Tools.GetStringSysPara("操作员名称");
            string eachReqDataXML = "";
            // One SpellXmlForRecharge fragment per card is concatenated, so a card being sold adds
            // two data blocks and any other card adds one; an empty list sends an empty Root
            // element.
            foreach (CardRechargeInfo rechargeDataInfo in rechargeDatas)
            {
                // Amounts and point values are turned into text with Tools.GetStringColumnValue,
                // checkSCID is a fixed literal, and the operator comes from the 操作员名称 system
                // parameter.
                eachReqDataXML = SpellXmlForRecharge(changInt(opetype).ToString(), rechargeDataInfo.CardCode, SysPara.GetSysPara("StoreId").ToString(), rechargeDataInfo.ItemID, rechargeDataInfo.IsSell, Tools.GetStringColumnValue(rechargeDataInfo.RechargeAmount), Tools.GetStringColumnValue(rechargeDataInfo.RechargeDisMoney), fchrOperater, "", "", "", "", strRetailVouchID, rechargeDataInfo.RetailVouchDetailID, strGatheringVouchID, strGatheringVouchDetailID, null, rechargeDataInfo.Memo, "", Tools.GetStringColumnValue(rechargeDataInfo.SettlementAmount), rechargeDataInfo.LargessItemIDs, rechargeDataInfo.LargessItemNames, fchrMaker, "Ture", strRechargePloyID,Tools.GetStringColumnValue(rechargeDataInfo.SetGivePoint));
                      
                if (rechargeDataInfo.IsSell == true)
                {
                    isSell = true; ;
                }
                strReqDataXML += eachReqDataXML;
            }
            if (isSell)
            {
                // Fragments are wrapped in a Root element with type 17 in both branches.
                strReqDataXML = "<Root type=\"17\">" + strReqDataXML + "</Root>";              
            }
            else
            {
                strReqDataXML = "<Root type=\"17\">" + strReqDataXML + "</Root>";
            }
            // The full plain request is written to the log before encryption.
            Logger.WriteLine("储存卡充值记录：" + strReqDataXML);
            strReqDataXML = DESCryptoServiceHelper.Encrypt(strReqDataXML);
            try
            {
                WSOnline client = new WSOnline();
                string faultString = client.GetResult(handlerID, strReqDataXML);
                Logger.WriteLine("储存卡充值记录返回结果：" + faultString);
                errorMesg = HaveError(faultString);
                if (errorMesg == "")
                {
                    strPayCode = changexml(faultString);
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorMesg);
                }
            }
            catch (Exception ex)
            {
                // Unlike the single-card overload, the whole exception text including the stack
                // trace is logged here.
                Logger.WriteLine(ex.ToString());
                errorMesg = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
            return strPayCode;
            
        }

        /// <summary>
        /// 查询（用于查询储存卡限制信息、查询储存卡下的消费记录）
        /// </summary>
        /// <param name="opetype">查询操作类型</param>
        /// <param name="cardcode">卡号</param>
        /// <param name="flotAmount">消费金额，查询时需要则传“”空字符串</param>
        /// <param name="fchrOperator">操作员</param>
        /// <param name="fchrCustomerName">客户名称</param>
        /// <param name="fchrCustomerPhone">客户手机号</param>
        /// <param name="fdtmBeginDate">开始日期</param>
        /// <param name="fdtmEndDate">终止日期</param>
        /// <param name="errorstring">返回错误信息</param>
        public static DataSet SaveAndQuery(OperateType opetype, string cardcode, double flotAmount, string fchrOperator, string fchrCustomerName, string fchrCustomerPhone, string fdtmBeginDate, string fdtmEndDate, string password, ref string errorstring, string SCID, string fchrCheckScid)
        {
            // Defaults ToUEL to true, so fbitQueryByUE=1 is sent.
            return SaveAndQuery(opetype, cardcode, flotAmount, fchrOperator, fchrCustomerName, fchrCustomerPhone, fdtmBeginDate, fdtmEndDate, password, ref errorstring, SCID, fchrCheckScid, true);
        }

        public static DataSet SaveAndQuery(OperateType opetype, string cardcode, double flotAmount, string fchrOperator, string fchrCustomerName, string fchrCustomerPhone, string fdtmBeginDate, string fdtmEndDate, string password, ref string errorstring, string SCID, string fchrCheckScid,bool ToUEL)
        {
            FrmWaitting fWaiting = null;

            try
            {
                // Arguments are packed into one SaveAndQueryArgu because the worker receives a
                // single object through RunWorkerAsync.
                SaveAndQueryArgu argument = new SaveAndQueryArgu(opetype, cardcode, flotAmount, fchrOperator, fchrCustomerName, fchrCustomerPhone, fdtmBeginDate, fdtmEndDate, password, SCID, fchrCheckScid,ToUEL);
                System.ComponentModel.BackgroundWorker backgroundWorker = new System.ComponentModel.BackgroundWorker();
                // A new worker is created per call and both handlers are attached before the run
                // starts.
                backgroundWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(backgroundWorker_DoWork);
                backgroundWorker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(backgroundWorker_RunWorkerCompleted);

                // The waiting form is shown topmost and refreshed at once so it paints before the
                // loop below starts pumping messages.
                fWaiting = new FrmWaitting(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0224);
                fWaiting.TopMost = true;
                fWaiting.Show();
                fWaiting.BringToFront();
                fWaiting.Refresh();

                backgroundWorker.RunWorkerAsync(argument);

                // Busy-wait on the calling thread: Application.DoEvents keeps pumping messages,
                // which keeps the waiting form responsive and, when called on the UI thread, lets
                // the completion handler posted there run and fill objResult. The caller thus sees
                // a synchronous call while the request runs on the worker.
                while (backgroundWorker.IsBusy)
                {
                    System.Windows.Forms.Application.DoEvents();
                }

                // The worker reports either a DataSet or an error string; a DataSet clears
                // errorstring. When the worker produced no DataSet and no message the result is
                // null, so errorstring becomes null and null is returned.
                if (objResult is DataSet)
                {
                    errorstring = string.Empty;
                    return objResult as DataSet;
                }
                else
                {
                    errorstring = objResult as string;
                    return null;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
                return null;
            }
            finally
            {
                // The waiting form is closed on every exit, both returns and the exception path
                // included.
                if (fWaiting != null)
                {
                    fWaiting.Close();
                }
            }
        }

        public static bool DoSetCardStatus(OperateType opeType, string cardID, string cardCode, string fchrOperator, string flotAmount, ref string errorString)
        {
            string faultString = "";
            string strStoreId = "";
            bool flag = false;
            if (SysPara.GetSysPara("StoreId") != null)
            {
                strStoreId = SysPara.GetSysPara("StoreId").ToString();
            }
            try
            {
                string strStatus = "";
                // fbitIsStop is "0" for 启用卡 and "1" for any other type, which matters because
                // changInt gives enable and disable the same fintType 5.
                if (opeType == OperateType.启用卡)
                {
                    strStatus = "0";
                }
                else
                {
                    strStatus = "1";
                }
                // Uses the seven-argument SpellXml, with cardID going to fchrStoredCardID and
                // cardCode to fchrStoredCode.
                string strReqDataXML = SpellXml(changInt(opeType).ToString(), cardID, cardCode, strStoreId, flotAmount, strStatus, fchrOperator);
                strReqDataXML = DESCryptoServiceHelper.Encrypt(strReqDataXML);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strReqDataXML);
                // When the reply is empty errorString keeps the value it came in with;
                // SetCardStatus clears it first, so an empty reply counts as success there.
                if (!string.IsNullOrEmpty(faultString))
                {
                    errorString = HaveError(faultString); //出现用户错误
                }
                if (errorString == "")
                {
                    flag = true;
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorString);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
            return flag;
        }

        public static bool DoChangeCardCode(OperateType opeType, string oldCardID, string newCardID, string oldCardCode, string newCardCode, string reason, string strOperator, string oldCardMoney, string newCardMoney,ref string errorString)
        {
            string faultString = "";
            string strStoreId = "";
            bool flag = false;
            if (SysPara.GetSysPara("StoreId") != null)
            {
                strStoreId = SysPara.GetSysPara("StoreId").ToString();
            }
            try
            {
                // The ten-argument SpellXml receives reason in its fchrChangeType position and the
                // store from the StoreId system parameter.
                string strReqDataXML = SpellXml(changInt(opeType).ToString(), oldCardID, newCardID, oldCardCode, newCardCode, reason, strOperator, strStoreId, oldCardMoney, newCardMoney);
                strReqDataXML = DESCryptoServiceHelper.Encrypt(strReqDataXML);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strReqDataXML);
                if (!string.IsNullOrEmpty(faultString))
                {
                    errorString = HaveError(faultString); //出现用户错误
                }
                // Same empty-reply rule as DoSetCardStatus: ChangeCardCode clears errorString
                // first, so no reply text means success.
                if (errorString == "")
                {
                    flag = true;
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorString);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorString = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
                flag = false;
            }
            return flag;
        }

        public static string changexml(string xmlstring)
        {
            string amount = "";
            try
            {


                XmlDocument xmlDoc = new XmlDocument();
                // XmlResolver is null so LoadXml does not fetch external DTDs or entities
                // referenced in the reply.
                xmlDoc.XmlResolver = null;
                xmlDoc.LoadXml(xmlstring);
                XmlElement root = xmlDoc.DocumentElement;
                XmlNode xmlErr = root;
                if (xmlErr != null)
                {
                    // The root element's content is base64 text holding UTF-8 XML, which is
                    // decoded and loaded into the same XmlDocument.
                    byte[] code = Convert.FromBase64String(xmlErr.InnerXml);
                    string str1 = System.Text.Encoding.UTF8.GetString(code);

                    xmlDoc.LoadXml(str1);
                    XmlElement frot = xmlDoc.DocumentElement;
                    // The amount is read from the value attribute of a Data/flotAmount node under
                    // root; with no such node the empty string is returned.
                    XmlNode nodeli = root.SelectSingleNode("Data/flotAmount");
                    if (nodeli != null)
                    {
                        amount = nodeli.Attributes["value"].Value;
                    }
                }
            }
            catch (System.Exception exP)
            {
                // Parse and base64 failures are only logged and the empty string is returned, as
                // for a missing node.
                Logger.WriteLine(exP.Message);
            }
            return amount;
        }

        /// <summary>
        /// 获得异常信息
        /// </summary>
        public static string HaveError(string text)
        {
            string str = "";
            XmlDocument frot = new XmlDocument();
            frot.XmlResolver = null;
            // LoadXml throws on empty or malformed text; every caller here runs this inside its
            // own try block, where it becomes the generic error.
            frot.LoadXml(text);
            XmlElement root = frot.DocumentElement;
            // Only a direct Error child of the root counts; its text is base64 of UTF-8 and is
            // returned decoded, while a reply without Error returns the empty string.
            XmlNode xmlErr = root.SelectSingleNode("Error");
            if (xmlErr != null)
            {
                byte[] code = Convert.FromBase64String(xmlErr.InnerText);
                str = System.Text.Encoding.UTF8.GetString(code);
            }
            return str;
        }

        /// <summary>
        /// 转换int类型
        /// </summary>
        public static int changInt(OperateType opertype)
        {
            // Types without a case keep -1, which callers send as the fintType text "-1".
            int intpro = -1;
            switch (opertype)
            {
                    //查询储存卡限制
                case OperateType.查询:
                    intpro = 0;
                    break;
                    //充值
                case OperateType.充值:
                    intpro = 1;
                    break;
                    //消费
                case OperateType.消费:
                    intpro = 2;
                    break;
                    //退货
                case OperateType.退货:
                    intpro = 3;
                    break;
                    //查询消费记录
                case OperateType.查询消费记录:
                    intpro = 4;
                    break;
                // Enable and disable share code 5; the fbitIsStop value in the request decides
                // which is meant.
                case OperateType.启用卡:
                case OperateType.停用卡:
                    intpro = 5;
                    break;
                case OperateType.换卡:
                    intpro = 6;
                    break;
                case OperateType.模糊查询:
                    intpro = 7;
                    break;
                case OperateType.卡较验:
                    intpro = 9;
                    break;
                case OperateType.更改储值卡状态:
                    intpro = 17;
                    break;
                // 18 is rewritten to 0 by the main SpellXml overload before sending.
                case OperateType.充值查询:
                    intpro = 18;
                    break;
                case OperateType.查询付款码:
                    intpro = 23;
                    break;
            }

            return intpro;
        }

        /// <summary>
        /// Builds one data block for a recharge and, when bSell is true, a second block that marks
        /// the card as sold with fintType 17 (更改储值卡状态). Values go into attribute text through
        /// string.Format without escaping, so they must not contain quotes, angle brackets or
        /// ampersands.
        /// </summary>
        public static string SpellXmlForRecharge(string fintType, string fchrStoredCode, string fchrStoreDefineID, string fchrItemID, bool bSell,string flotAmount,string flotDisAmount, string fchrOperator, string fchrCustomerName, string fchrCustomerPhone, string fdtmBeginDate, string fdtmEndDate, string retailVouchID, string retailVouchDetailID, string gatheringVouchID, string gatheringVouchDetailID, string password, string strComment, string strSCID, string flotRealAmount, string fchrItemIDs, string fchrItemNames, string fchrMaker, string fchrCheckScid, string fchrRechargePloyID, string GivePoint)
        {
            string myXml = "";
            string strTempXml = "";
            // Placeholders are not in field order: {19} is the gathering detail ID and {20} and
            // {21} the recharge policy and given points, matching the argument order in the Format
            // call below.
            strTempXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"flotAmount\" Expression=\"=\" LMark=\"\"  Value=\"{3}\" RMark=\"\" /> "
                      + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\" \"/> "
                      + " <MyFilter Field=\"fchrCustomerName\" Expression=\"=\" LMark=\"\" Value=\"{5}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrCustomerPhone\" Expression=\"=\" LMark=\"\"  Value=\"{6}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fdtmBeginDate\" Expression=\"=\" LMark=\"\" Value=\"{7}\" RMark=\"\"/>  "
                      + " <MyFilter Field=\"fdtmEndDate\" Expression=\"=\" LMark=\"\" Value=\"{8}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrGatheringVouchID\" Expression=\"=\" LMark=\"\" Value=\"{9}\" RMark=\"\"/> "
                       + " <MyFilter Field=\"fchrGatheringVouchDetailID\" Expression=\"=\" LMark=\"\" Value=\"{19}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrPassword\" Expression=\"=\" LMark=\"\" Value=\"{10}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fchrMemo\" Expression=\"=\" LMark=\"\" Value=\"{11}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fchrSCID\" Expression=\"=\" LMark=\"\" Value=\"{12}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"flotRealAmount\" Expression=\"=\" LMark=\"\" Value=\"{13}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fchrItem\" Expression=\"=\" LMark=\"{14}\" Value=\"{15}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fchrMaker\" Expression=\"=\" LMark=\"\" Value=\"{16}\" RMark=\"\"/>"
                      //国际化 国际化增加参数：语言类型
                      + " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>"
                      + " <MyFilter Field=\"checkSCID\"  Expression=\"=\" LMark=\"\" Value=\"{17}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"flotDisAmount\" Expression=\"=\" LMark=\"\"  Value=\"{18}\" RMark=\"\" />"
                      + " <MyFilter Field=\"fchrRechargePloyID\" Expression=\"=\" LMark=\"\"  Value=\"{20}\" RMark=\"\" />"
                      + " <MyFilter Field=\"flotGivePoint\" Expression=\"=\" LMark=\"\"  Value=\"{21}\" RMark=\"\" />"
                      + "</Filter></data> ";
            // For a sold card the first block carries flotDisAmount 0 and the discount moves to
            // the second block; e.g. bSell true with flotDisAmount "20" gives 0 here and 20 in the
            // status block, while bSell false gives 20 here and no second block.
            myXml = string.Format(strTempXml, fintType, fchrStoredCode, fchrStoreDefineID, flotAmount, fchrOperator, fchrCustomerName, fchrCustomerPhone, fdtmBeginDate, fdtmEndDate, gatheringVouchID
                , password, strComment, strSCID, flotRealAmount, fchrItemIDs, fchrItemNames, fchrMaker, fchrCheckScid.ToString(), bSell == false ? flotDisAmount : "0",gatheringVouchDetailID,fchrRechargePloyID,GivePoint);
            if(bSell == true)
            {
                strTempXml = "";
                // The status block fixes flotAmount and flotRealAmount at 0 and fbitSaled at 1,
                // and has no name, phone, date, password or memo filters.
                strTempXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrItemID\"  Expression=\"=\" LMark=\"\" Value=\"{3}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"flotAmount\" Expression=\"=\" LMark=\"\"  Value=\"0\" RMark=\"\" /> "
                      + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\" \"/> "
                      + " <MyFilter Field=\"fchrGatheringVouchID\" Expression=\"=\" LMark=\"\" Value=\"{5}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrGatheringVouchDetailID\" Expression=\"=\" LMark=\"\" Value=\"{9}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"fchrSCID\" Expression=\"=\" LMark=\"\" Value=\"{6}\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fbitSaled\" Expression=\"=\" LMark=\"\" Value=\"1\" RMark=\"\" />"
                      + " <MyFilter Field=\"flotRealAmount\" Expression=\"=\" LMark=\"\" Value=\"0\" RMark=\"\"/>"
                      + " <MyFilter Field=\"fchrMaker\" Expression=\"=\" LMark=\"\" Value=\"{7}\" RMark=\"\"/>"
                      //国际化 国际化增加参数：语言类型
                      + " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>"
                      + " <MyFilter Field=\"checkSCID\"  Expression=\"=\" LMark=\"\" Value=\"{8}\" RMark=\"\"/> "
                      + " <MyFilter Field=\"flotDisAmount\" Expression=\"=\" LMark=\"\"  Value=\"{10}\" RMark=\"\" />"
                      + " <MyFilter Field=\"fchrRechargePloyID\" Expression=\"=\" LMark=\"\"  Value=\"{11}\" RMark=\"\" />"
                      + " <MyFilter Field=\"flotGivePoint\" Expression=\"=\" LMark=\"\"  Value=\"{12}\" RMark=\"\" />"
                      + "</Filter></data> ";
                // {5} and {9} take retailVouchID and retailVouchDetailID, so this block's
                // fchrGatheringVouchID and fchrGatheringVouchDetailID filters carry the retail
                // voucher IDs.
                myXml += string.Format(strTempXml, changInt(OperateType.更改储值卡状态), fchrStoredCode, fchrStoreDefineID, fchrItemID, fchrOperator, retailVouchID, strSCID, fchrMaker,fchrCheckScid.ToString(), retailVouchDetailID,flotDisAmount,fchrRechargePloyID,GivePoint);
            }
            return myXml;
        }

        /// <summary>
        /// 拼装查询条件串
        /// 若OperateType==消费时，fchrGatheringVouchID值必须传销售出库单号；
        /// 当OperateType==查询、充值、退货时，fchrGatheringVouchID传空，SCID表示当前流水的ID
        /// </summary>
        /// <param name="fintType">操作类型</param>
        /// <param name="fchrStoredCode">储值卡卡号</param>
        /// <param name="fchrStoreDefineID">门店内码</param>
        /// <param name="flotAmount">金额</param>
        /// <param name="fchrOperator">操作员</param>
        /// <param name="fchrCustomerName">顾客姓名</param>
        /// <param name="fchrCustomerPhone">顾客手机号</param>
        /// <param name="fdtmBeginDate">起始日期</param>
        /// <param name="fdtmEndDate">终止日期</param>
        /// <param name="gatheringVouchID">收款单号</param>
        /// <param name="password">储存卡密码</param>
        /// <param name="fchrCheckScid">该卡是否已绑定</param>
        public static string SpellXml(string fintType, string fchrStoredCode, string fchrStoreDefineID, string flotAmount
                    , string fchrOperator, string fchrCustomerName, string fchrCustomerPhone
                    , string fdtmBeginDate, string fdtmEndDate, string gatheringVouchID, string password
            , string strComment, string strSCID, string flotRealAmount, string fchrItemIDs, string fchrItemNames, string fchrMaker, string fchrCheckScid, bool ToUEL)
        {
            // Placeholders map to the Format arguments in order, {10} being the password, and a
            // null argument formats as empty text. The Language value is concatenated into the
            // template itself from UICultureName.
            string myXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"flotAmount\" Expression=\"=\" LMark=\"\"  Value=\"{3}\" RMark=\"\" /> "
                    + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\" \"/> "
                    + " <MyFilter Field=\"fchrCustomerName\" Expression=\"=\" LMark=\"\" Value=\"{5}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrCustomerPhone\" Expression=\"=\" LMark=\"\"  Value=\"{6}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fdtmBeginDate\" Expression=\"=\" LMark=\"\" Value=\"{7}\" RMark=\"\"/>  "
                    + " <MyFilter Field=\"fdtmEndDate\" Expression=\"=\" LMark=\"\" Value=\"{8}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrGatheringVouchDetailID\" Expression=\"=\" LMark=\"\" Value=\"{9}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrPassword\" Expression=\"=\" LMark=\"\" Value=\"{10}\" RMark=\"\"/>";
            // The extra fchrType=2 filter is added only for fintType 0 (查询) and 7 (模糊查询).
            if ((fintType == "0") || (fintType == "7"))
            {
                myXml += " <MyFilter Field=\"fchrType\" Expression=\"=\" LMark=\"\" Value=\"2\" RMark=\"\"/> ";
            }
            if (fintType == "180")
            {
                //订单支付，只查销售储值卡类型，卡状态非停用状态
                myXml += " <MyFilter Field=\"fintquery\" Expression=\"=\" LMark=\"\" Value=\"1\" RMark=\"\"/> ";
            }
            // The trailing filters are appended after the optional type filters above, so those
            // land in the middle of the Filter element.
            myXml += " <MyFilter Field=\"fchrMemo\" Expression=\"=\" LMark=\"\" Value=\"{11}\" RMark=\"\"/>";
            myXml += " <MyFilter Field=\"fchrSCID\" Expression=\"=\" LMark=\"\" Value=\"{12}\" RMark=\"\"/>";
            myXml += " <MyFilter Field=\"flotRealAmount\" Expression=\"=\" LMark=\"\" Value=\"{13}\" RMark=\"\"/>";
            myXml += " <MyFilter Field=\"fchrItem\" Expression=\"=\" LMark=\"{14}\" Value=\"{15}\" RMark=\"\"/>";
            myXml += " <MyFilter Field=\"fchrMaker\" Expression=\"=\" LMark=\"\" Value=\"{16}\" RMark=\"\"/>";

            //国际化 国际化增加参数：语言类型
            myXml += " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>";
            myXml += "  <MyFilter Field=\"checkSCID\"  Expression=\"=\" LMark=\"\" Value=\"{17}\" RMark=\"\"/> ";
            // ToUEL decides fbitQueryByUE: true sends 1, false sends 0.
            if (ToUEL)
            {
                myXml += "  <MyFilter Field=\"fbitQueryByUE\"  Expression=\"=\" LMark=\"\" Value=\"1\" RMark=\"\"/> ";
            }
            else {
                    myXml += "  <MyFilter Field=\"fbitQueryByUE\"  Expression=\"=\" LMark=\"\" Value=\"0\" RMark=\"\"/> ";
            }

            myXml += "</Filter></data>";
            // "18" is rewritten to "0" only here, after the tests above, so a 充值查询 request goes
            // out as type 0 without the fchrType filter; e.g. fintType "18" yields Value="0" while
            // "7" stays "7".
            string strDataXml =string.Format( myXml, fintType=="18"?"0":fintType, fchrStoredCode, fchrStoreDefineID, flotAmount, fchrOperator, fchrCustomerName, fchrCustomerPhone
                , fdtmBeginDate, fdtmEndDate, gatheringVouchID, password, strComment, strSCID, flotRealAmount, fchrItemIDs, fchrItemNames, fchrMaker, fchrCheckScid.ToString());
            return strDataXml;
        }

        /// <summary>
        /// 拼装查询条件串
        /// 若OperateType==消费时，fchrGatheringVouchID值必须传销售出库单号；
        /// 当OperateType==查询、充值、退货时，fchrGatheringVouchID传空，SCID表示当前流水的ID
        /// </summary>
        /// <param name="fintType">操作类型</param>
        /// <param name="fchrStoredCardID">储值卡内码</param>
        /// <param name="fchrStoredCode">储值卡卡号</param>
        /// <param name="fchrStoreDefineID">门店内码</param>
        /// <param name="flotAmount">金额</param>
        /// <param name="fbitIsStop">停用卡</param>
        /// <param name="fchrOperator">操作员</param>
        public static string SpellXml(string fintType, string fchrStoredCardID, string fchrStoredCode, string fchrStoreDefineID,
            string flotAmount, string fbitIsStop, string fchrOperator)
        {
            // Card status request: after the type, cardID, code, store, amount, stop flag and
            // operator fill {1} to {6} in that order.
            string myXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"fchrStoredCardID\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{3}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"flotAmount\" Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"fbitIsStop\" Expression=\"=\" LMark=\"\" Value=\"{5}\" RMark=\"\"/> "
                        + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{6}\" RMark=\" \"/>" 
                        //国际化 国际化增加参数：语言类型
                        + " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\" \"/>"
                        + " </Filter></data>";

            string strDataXml =string.Format(myXml, fintType, fchrStoredCardID, fchrStoredCode, fchrStoreDefineID, flotAmount, fbitIsStop, fchrOperator);
            return strDataXml;
        }

        /// <summary>
        /// Returns an empty string for a null or empty code list; otherwise one data block inside a
        /// Root element with type 20, carrying all codes in a single fchrStoredCode value.
        /// </summary>
        public static string SpellXmlForMulCard(string fintType, string fchrStoredCardCode, string fchrStoreDefineID, string fchrOperator)
        {
            string myXml = "";
            string strAnd = "";
            if (!String.IsNullOrEmpty(fchrStoredCardCode))
            {
                // Splitting on '#' and joining the parts back with '#' yields the same text, e.g.
                // "A#B#C" becomes "A#B#C"; empty segments such as in "A##B" are kept.
                string[] sCol = fchrStoredCardCode.Split('#');
                myXml = "<Root type = \"20\">";
                foreach (string fchrCode in sCol)
                {
                    if (strAnd.Length == 0)
                    {
                        strAnd += fchrCode.ToString();
                    }
                    else
                    {
                        strAnd = strAnd + "#" + fchrCode.ToString();
                    }
                }

                string strDataXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
                    + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{3}\" RMark=\" \"/>"
                     + " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\" \"/> " 
                    + " </Filter></data>";

                myXml += string.Format(strDataXml, fintType, strAnd, fchrStoreDefineID, fchrOperator);
                myXml += "</Root>";
            }
            return myXml;
        }

        /// <summary>
        /// 储值卡换卡
        /// </summary>
        /// <param name="fchrOldStoredID">原储值卡内码</param>
        /// <param name="fchrNewStoredID">新储值卡内码</param>
        /// <param name="fchrOldStoredCode">原储值卡号</param>
        public static string SpellXml(string fintType, string fchrOldStoredID, string fchrNewStoredID,
                                             string fchrOldStoredCode, string fchrNewStoredCode,
                                             string fchrChangeType, string fchrOperator, string fchrStoreDefineID, string oldCardMoney, string newCardMoney)
        {

            // Card exchange request; placeholders run from the old card ID at {1} to
            // flotRealAmount at {9}.
            string myXml = "<data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrStoredCardID\"  Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrStoredCardNewID\"  Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{3}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrNewStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"{4}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrChangeType\" Expression=\"=\" LMark=\"\" Value=\"{5}\" RMark=\"\"/> "
          + " <MyFilter Field=\"fchrVIPClassID\" Expression=\"=\" LMark=\"\" Value=\"{6}\" RMark=\" \"/>"
          + " <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{7}\" RMark=\" \"/>" 
          + " <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{8}\" RMark=\" \"/>"
          + " <MyFilter Field=\"flotRealAmount\" Expression=\"=\" LMark=\"\" Value=\"{9}\" RMark=\" \"/>"
          //国际化 国际化增加参数：语言类型
          + " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\" \"/>"
          + " </Filter></data>";

            // fchrVIPClassID ({6}) is always filled with an empty string, and the old card amount
            // goes into flotRealAmount.
            string strDataXml =string.Format( myXml, fintType, fchrOldStoredID, fchrNewStoredID, fchrOldStoredCode, fchrNewStoredCode, fchrChangeType, "", fchrOperator, fchrStoreDefineID, oldCardMoney);
            return strDataXml;
        }

        /// <summary>
        /// 查询用的Xml帮定
        /// </summary>
        public XmlDocument DocumentTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            try
            {
                string strStoreId = "";
                if (UFIDA.Retail.Common.SysPara.GetSysPara("StoreId") != null)
                {
                    strStoreId = UFIDA.Retail.Common.SysPara.GetSysPara("StoreId").ToString();
                }
                // Existing filters are looked up in the document that owns queryData; the rebuilt
                // filter text is written back into queryData, and dom itself is returned.
                XmlDocument FilterDom = queryData.OwnerDocument;
                if (!IsConnecttion())
                {
                    // Errors are signalled by replacing queryData's content with the message text
                    // rather than by an exception or return value.
                    queryData.InnerXml = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0019; //与储存卡的连接存在异常
                    return dom;
                }
                // {3} later receives the caller's existing filter elements, so the fixed type,
                // store and operator filters come first and the caller's follow; the closing
                // Filter tag is appended at the end.
                string strSqlText = "<Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>"
                               + "  <MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/> "
                               + "  <MyFilter Field=\"fchrOperator\" Expression=\"=\" LMark=\"\" Value=\"{2}\" RMark=\" \"/> "
                               + "  {3}  ";

                // Each of code, name and phone that the caller did not supply gets an empty
                // filter, so the server sees all three fields.
                XmlNode MyFilterNode1 = FilterDom.SelectSingleNode("data/Filter/MyFilter[@Field='fchrStoredCode']");
                if (MyFilterNode1 == null)
                {
                    strSqlText += "<MyFilter Field=\"fchrStoredCode\"  Expression=\"=\" LMark=\"\" Value=\"\" RMark=\"\"/> ";
                }
                XmlNode MyFilterNode2 = FilterDom.SelectSingleNode("data/Filter/MyFilter[@Field='fchrCustomerName']");
                if (MyFilterNode2 == null)
                {
                    strSqlText += "<MyFilter Field=\"fchrCustomerName\"  Expression=\"=\" LMark=\"\" Value=\"\" RMark=\"\"/> ";
                }
                XmlNode MyFilterNode3 = FilterDom.SelectSingleNode("data/Filter/MyFilter[@Field='fchrCustomerPhone']");
                if (MyFilterNode3 == null)
                {
                    strSqlText += "<MyFilter Field=\"fchrCustomerPhone\"  Expression=\"=\" LMark=\"\" Value=\"\" RMark=\"\"/> ";
                }
                //国际化 国际化增加参数：语言类型
                strSqlText += " <MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\" \"/>";

                // Rejects a query with none of the three fields and one where all three exist but
                // are blank after trimming; a mix, e.g. a blank code filter with name and phone
                // absent, is accepted.
                if (MyFilterNode1 == null && MyFilterNode2 == null && MyFilterNode3 == null)
                {
                    queryData.InnerXml = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0020; //储存卡上作限制查询
                    return dom;
                }
                if ((MyFilterNode1 != null && MyFilterNode2 != null && MyFilterNode3 != null) && (string.IsNullOrEmpty(MyFilterNode1.Attributes["Value"].Value.Trim()) && string.IsNullOrEmpty(MyFilterNode2.Attributes["Value"].Value.Trim()) && string.IsNullOrEmpty(MyFilterNode3.Attributes["Value"].Value.Trim())))
                {
                    queryData.InnerXml = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0020; //储存卡上作限制查询
                    return dom;
                }
                // fbitRelating gets an empty filter when absent; it is appended after the Language
                // filter.
                XmlNode MyFilterNode4 = FilterDom.SelectSingleNode("data/Filter/MyFilter[@Field='fbitRelating']");
                if (MyFilterNode4 == null)
                {
                    strSqlText += "<MyFilter Field=\"fbitRelating\"  Expression=\"=\" LMark=\"\" Value=\"\" RMark=\"\"/> ";
                }
                strSqlText += " </Filter> ";

                //组合各条件
                XmlNode root = FilterDom.SelectSingleNode("data/Filter");
                // The caller's Filter children are taken as raw XML and stray Filter tags are
                // stripped from that text so it can sit inside the new Filter element. A missing
                // data/Filter node throws and is swallowed below.
                string rootstring = root.InnerXml;
                rootstring = rootstring.Replace("<Filter>", "");
                rootstring = rootstring.Replace("</Filter>", "");
                //拼装的Xml字符串
                string strDataXml =string.Format( strSqlText, changInt(OperateType.查询消费记录), strStoreId, UFIDA.Retail.Common.Tools.GetStringSysPara(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0018), rootstring);
                // The text formatted above uses changInt(查询消费记录), i.e. fintType 4, and takes the
                // operator from the system parameter whose key is the resource string
                // RES_STR_INFO_0018.
                queryData.InnerXml = strDataXml;
            }
            catch { }
            // Any exception, including a filter without a Value attribute, is swallowed and dom is
            // returned with queryData possibly unchanged.
            return dom;
        }

        /// <summary>
        /// 自定义的新的查询走这个方法
        /// </summary>
        public DataSet DealWithReportData(object sender, ReportEventArgs e)
        {
            // Null or table-less data yields null; otherwise the same DataSet instance comes back
            // with its first table formatted in place.
            if (e.DataSource == null || e.DataSource.Tables.Count == 0)
            {
                return null;
            }
            DataTable dt = e.DataSource.Tables[0];
            try
            {
                // Formatting errors are swallowed and the DataSet is returned with whatever rows
                // were already rewritten.
                SetColumnsStyle(dt, e.ReportFields);
            }
            catch
            {
                return e.DataSource;
            }
            return e.DataSource;
        }
        /// <summary>
        /// Rewrites each cell of a report field whose Format equals the money, quantity or price
        /// format as text in that format; cells of other fields are left as they are.
        /// </summary>
        private void SetColumnsStyle(DataTable dtDeal, ReportFieldCollection ReportFieldList)
        {
            if (dtDeal == null || dtDeal.Rows.Count == 0)
            {
                return;
            }
            for (int i = 0; i < dtDeal.Rows.Count; i++)
            {
                //获取并拼装数据
                foreach (ReportField ReportField in ReportFieldList)
                {
                    // Money is tested first, then quantity, then price, so when two formats are
                    // equal the earlier one wins; e.g. with a money format of "0.00" a cell
                    // holding 3.456 becomes "3.46".
                    if (ReportField.Format == SysPara.FormatMoney())
                    {
                        dtDeal.Rows[i][ReportField.MappingName] = Tools.GetDblColumnValue(dtDeal.Rows[i][ReportField.MappingName]).ToString(SysPara.FormatMoney());
                    }
                    else if (ReportField.Format == SysPara.FormatQuantity())
                    {
                        dtDeal.Rows[i][ReportField.MappingName] = Tools.GetDblColumnValue(dtDeal.Rows[i][ReportField.MappingName]).ToString(SysPara.FormatQuantity());
                    }
                    else if (ReportField.Format == SysPara.FormatPrice())
                    {
                        dtDeal.Rows[i][ReportField.MappingName] = Tools.GetDblColumnValue(dtDeal.Rows[i][ReportField.MappingName]).ToString(SysPara.FormatPrice());
                    }
                }
            }
        }


        /// <summary>
        /// 运费接口消费时如果失败是需要取消挂账
        /// </summary>
        public static void CancelStoredCard(ref string errorstring)
        {
            // Pending records are rows of OnLineFailedRecord with ftinType 0 and ftinState 1, read
            // without locks; distinct keeps duplicate (fchrID, fchrMainID) pairs from being sent
            // twice.
            string sql = @"SELECT distinct fchrID,fchrMainID FROM OnLineFailedRecord WITH(NOLOCK) WHERE ftinType = 0 AND ftinState = 1";

            DataTable dtFail = SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, sql);

            // With nothing pending the method returns before touching errorstring, so callers must
            // clear it beforehand, as the query paths in this class do.
            if (dtFail == null || dtFail.Rows.Count == 0)
            {
                return;
            }
            errorstring = "";
            string faultString = "";
            string strStoreId = "";
            if (SysPara.GetSysPara("StoreId") != null)
            {
                strStoreId = SysPara.GetSysPara("StoreId").ToString();
            }
            string strLanguage = Tools.GetStringSysPara("UICultureName");
            try
            {
                string tempFIchrID = "";
                string tempfchrGatheringVouchID = "";
                string tempfchrGatheringVouchDetailID = "";
                // One cancellation request, fintType 8, carries every pending record at once as
                // comma-separated main and detail IDs.
                string strDataXml = "<data><Filter>"
                    + "<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"8\" RMark=\"\"/>"
                    + "<MyFilter Field=\"fchrGatheringVouchID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>"
                    + "<MyFilter Field=\"fchrGatheringVouchDetailID\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>"
                    + "<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"" + strStoreId + "\" RMark=\"\"/>"
                    + "<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + strLanguage + "\" RMark=\"\"/>"
                    + "</Filter></data>";

                // For rows (fchrID A, fchrMainID M1) and (B, M2) this builds "M1,M2" for the
                // voucher IDs, "A,B" for the detail IDs and 'A','B' for the SQL IN list.
                foreach (DataRow dr in dtFail.Rows)
                {
                    if (tempfchrGatheringVouchID.Length == 0)
                    {
                        tempfchrGatheringVouchID += dr["fchrMainID"].ToString();
                    }
                    else
                    {
                        tempfchrGatheringVouchID = tempfchrGatheringVouchID + "," + dr["fchrMainID"].ToString();
                    }

                    if (tempfchrGatheringVouchDetailID.Length == 0)
                    {
                        tempfchrGatheringVouchDetailID += dr["fchrID"].ToString();
                    }
                    else
                    {
                        tempfchrGatheringVouchDetailID = tempfchrGatheringVouchDetailID + "," + dr["fchrID"].ToString();
                    }
                    if (tempFIchrID.Length == 0)
                    {
                        // Single quotes inside IDs are doubled so the IN list stays a valid list
                        // of SQL string literals.
                        tempFIchrID = tempFIchrID + "'" + dr["fchrID"].ToString().Replace("'", "''") + "'";
                    }
                    else
                    {
                        tempFIchrID = tempFIchrID + ",'" + dr["fchrID"].ToString().Replace("'", "''") + "'";
                    }
                }

                strDataXml = string.Format(strDataXml, tempfchrGatheringVouchID, tempfchrGatheringVouchDetailID);
                strDataXml = DESCryptoServiceHelper.Encrypt(strDataXml);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strDataXml);
                if (!string.IsNullOrEmpty(faultString))
                {
                    errorstring = HaveError(faultString); //出现用户错误
                }
                // Local records are deleted only when no error text came back, an empty reply
                // included; on error they stay and are sent again the next time this runs.
                if (errorstring == "")
                {
                    sql = "DELETE FROM OnLineFailedRecord WHERE ftinType = 0 " +
                    "     AND fchrID IN (" + tempFIchrID + ") ";
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorstring);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
        }


        /// <summary>
        /// 异步执行
        /// </summary>
        private static void backgroundWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            DataSet ds = null;
            string errorstring = string.Empty;
            try
            {
                // SetUICultureInfo runs on the worker thread before any resource message is read
                // there.
                BusinessHelper.SetUICultureInfo();
                SaveAndQueryArgu argument = e.Argument as SaveAndQueryArgu;
                // A cancellation failure returns early; the finally block still runs and hands the
                // error text back as the worker's result.
                CancelStoredCard(ref errorstring);
                if (errorstring.Length > 0)
                {
                    return;
                }
                errorstring = "";
                string faultString = "";
                string strStoreId = "";
                if (SysPara.GetSysPara("StoreId") != null)
                {
                    strStoreId = SysPara.GetSysPara("StoreId").ToString();
                }
                // Only the query-related fields of SaveAndQueryArgu reach SpellXml; gathering
                // voucher, memo, real amount, item and maker positions are sent empty.
                string strDataXml = SpellXml(changInt(argument.OpType).ToString(), argument.CardCode, strStoreId, argument.Amount.ToString(),
                    argument.Operater, argument.CustomerName, argument.CustomerPhone, argument.BeginDate, argument.EndDate, "", argument.Passord, "", argument.SCID, "", "", "", "", argument.CheckScid,argument.ToUEL);
                Tracer.WriteLine("调用管理端查询串：" + strDataXml);
                strDataXml = DESCryptoServiceHelper.Encrypt(strDataXml);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strDataXml);
                Tracer.WriteLine("调用管理端返回结果：" + faultString);
                errorstring = HaveError(faultString);
                if (errorstring == "")
                {
                    if (!string.IsNullOrEmpty(faultString))
                    {
                        ds = NetworkUtility.DecodeDataSet(faultString);
                    }
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorstring); 
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
            finally
            {
                // Result is the DataSet on success (null if nothing was decoded) and the error
                // text otherwise, the contract SaveAndQuery relies on.
                if (errorstring == "")
                {
                    e.Result = ds;
                }
                else
                {
                    e.Result = errorstring;
                }
            }
        }

        /// <summary>
        /// 异步执行完毕
        /// </summary>
        private static void backgroundWorker_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // Runs after the worker finishes; with a UI synchronization context it is posted to
            // the calling thread, which SaveAndQuery's DoEvents loop pumps.
            objResult = e.Result;
        }

        /// <summary>
        /// 查询付款码
        /// </summary>
        public static DataSet QueryGatheringCode(string gatheringCode, ref string errorstring)
        {
            errorstring = "";
            ReturnCardInfo cardInfo = new ReturnCardInfo();
            DataSet ds = null;
            try
            {
                if (string.IsNullOrEmpty(gatheringCode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0013; //付款码不能为空
                    return ds;
                }
                if (!BusinesOperate.IsNumbOrChart(gatheringCode))
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0009;  //查询异常
                    return ds;
                }
                bool con = IsConnecttion();
                if (!con)
                {
                    errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0010;
                    return ds;
                }
               
                string faultString = "";

                // 查询付款码 maps to fintType 23; SCID and checkSCID are empty and ToUEL is true.
                ds = SaveAndQueryToBackSystem(OperateType.查询付款码, gatheringCode, 0, "", "", "", "", "", "", ref faultString, "", "",true);
                if (!string.IsNullOrEmpty(faultString))
                {
                    errorstring = faultString;                   
                }      
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                // Unlike the card methods, the raw exception message is returned instead of a
                // resource text.
                errorstring = ex.Message;
            }
            return ds;
        }

        /// <summary>
        /// 储存卡消费，查询；
        /// </summary>
        /// <param name="opetype">查询操作类型</param>
        /// <param name="cardcode">卡号</param>
        /// <param name="flotAmount">消费金额，查询时需要则传“”空字符串</param>
        /// <param name="fchrOperator">操作员</param>
        /// <param name="fchrCustomerName">客户名称</param>
        /// <param name="fchrCustomerPhone">客户手机号</param>
        /// <param name="fdtmBeginDate">开始日期</param>
        /// <param name="fdtmEndDate">终止日期</param>
        /// <param name="errorstring">返回错误信息</param>
        public static DataSet SaveAndQueryToBackSystem(OperateType opetype, string cardcode, double flotAmount, string fchrOperator, string fchrCustomerName, string fchrCustomerPhone, string fdtmBeginDate, string fdtmEndDate, string password, ref string errorstring, string SCID, string fchrCheckScid, bool ToUEL)
        {
            // Synchronous counterpart of SaveAndQuery: no worker or waiting form, only a wait
            // cursor restored in finally, and the request runs on the calling thread.
            CursorHelper.SetCursorWaiting();
            try
            {
                Logger.WriteLine("SaveAndQueryToBackSystem start:");
                //第一步 准备传递对象
                SaveAndQueryArgu argument = new SaveAndQueryArgu(opetype, cardcode, flotAmount, fchrOperator, fchrCustomerName, fchrCustomerPhone, fdtmBeginDate, fdtmEndDate, password, SCID, fchrCheckScid,ToUEL);
                //第二步 发送查询信息
                Object result = SendQueryToBackSystem(argument);
                Logger.WriteLine("SaveAndQueryToBackSystem end:");
                //第三步 返回查询结果
                if (result is DataSet)
                {
                    // Same contract as SaveAndQuery: a DataSet clears errorstring, anything else
                    // is cast to string, and a null result gives a null errorstring and a null
                    // DataSet.
                    errorstring = string.Empty;
                    return result as DataSet;
                }
                else
                {
                    errorstring = result as string;
                    return null;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
                return null;
            }
            finally
            {
                CursorHelper.RestoreCursor();
            }
        }

        /// <summary>
        /// 发送查询信息
        /// </summary>
        /// <param name="arg">储值卡查询信息对象</param>
        private static Object SendQueryToBackSystem(SaveAndQueryArgu arg)
        {
            DataSet ds = null;
            string errorstring = string.Empty;
            Object result = null;
            try
            {
                BusinessHelper.SetUICultureInfo();
                CancelStoredCard(ref errorstring);
                // If sending failed records reports an error, that text is returned at once as the
                // result and no query is sent.
                if (errorstring.Length > 0)
                {
                    //如果挂账存储卡未解冻成功则返回
                    return errorstring;
                }
                errorstring = "";
                string faultString = "";
                string strStoreId = "";
                if (SysPara.GetSysPara("StoreId") != null)
                {
                    strStoreId = SysPara.GetSysPara("StoreId").ToString();
                }
                // Built the same way as in the worker path, so both query routes send identical
                // XML for the same arguments.
                string strDataXml =  SpellXml(changInt(arg.OpType).ToString(), arg.CardCode, strStoreId, arg.Amount.ToString(),
                    arg.Operater, arg.CustomerName, arg.CustomerPhone, arg.BeginDate, arg.EndDate, "", arg.Passord, "", arg.SCID, "", "", "", "", arg.CheckScid,arg.ToUEL);
                Tracer.WriteLine("调用管理端查询串：" + strDataXml);
                strDataXml = DESCryptoServiceHelper.Encrypt(strDataXml);
                // The encrypted request is traced as well, after the plain one.
                Tracer.WriteLine("调用管理端查询串加密：" + strDataXml);
                WSOnline client = new WSOnline();
                faultString = client.GetResult(handlerID, strDataXml);
                Tracer.WriteLine("调用管理端返回结果：" + faultString);
                // No error text means the reply is decoded as a DataSet; otherwise the message is
                // logged and becomes the result.
                errorstring = HaveError(faultString);
                if (errorstring == "")
                {
                    ds = NetworkUtility.DecodeDataSet(faultString);
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errorstring);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                errorstring = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0016; //操作储存卡时出现异常
            }
            finally
            {
                // A DataSet, or null when nothing was decoded, on success; otherwise the error
                // string.
                if (errorstring == "")
                {
                    result = ds;
                }
                else
                {
                    result = errorstring;
                }

            }
            return result;
        } 

    }
}
