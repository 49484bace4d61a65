/*
 * Static helpers for a store client's sales and credit (owe) accounts: stock and reserved-quantity
 * sums from the local database, VIP point updates, lookups between members and owe customers,
 * spreading a payment over open retail vouchers, and uploading a voucher DataSet to the back
 * office. Each web call builds a filter XML, encrypts it with DESCryptoServiceHelper, sends it
 * through WSOnline.GetResult and checks the reply with HaveError before decoding base64 payloads.
 * GetCreditValue stores the server time in serverDateTime. SyncDateTime, which both upload methods
 * run just before serializing, uses it to correct voucher dates. Two instance methods check edits
 * on a template screen.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using System.Net;
using System.Web.Services.Protocols;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 业务公用方法类
    /// </summary>
    public sealed class BusinessHelper
    {  
        /// <summary>
        /// Weekdays in Monday-first order, filled by the static constructor, so a position here
        /// differs from the DayOfWeek value: Monday sits at index 0 although its enum value is 1,
        /// and Sunday sits at index 6 although its enum value is 0. It is a public, mutable
        /// ArrayList, so a caller that adds or removes entries changes the order every other reader
        /// sees.
        /// </summary>
        public static ArrayList ChineseWeek = new ArrayList(7);
        /// <summary>
        /// 登录时或单据保存时取到的服务器时间
        /// </summary>
        public static DateTime serverDateTime = DateTime.MinValue;
        /// <summary>
        /// 是否已经上传到后台系统
        /// </summary>
        public static bool IsUpLoadToBackSys = true;
        /// <summary>
        /// 挂账关系临时文件名 
        /// </summary>
        public static string TempOweRelationFileName = AppConfig.Instance.InstallDir + @"\User\TempOweRelation.xml" ;

        /// <summary>
        /// Runs once before any static member is first used, so ChineseWeek holds its seven days
        /// before any caller can read it.
        /// </summary>
        static BusinessHelper()
        {
            ChineseWeek.Add(DayOfWeek.Monday);
            ChineseWeek.Add(DayOfWeek.Tuesday);
            ChineseWeek.Add(DayOfWeek.Wednesday);
            ChineseWeek.Add(DayOfWeek.Thursday);
            ChineseWeek.Add(DayOfWeek.Friday);
            ChineseWeek.Add(DayOfWeek.Saturday);
            ChineseWeek.Add(DayOfWeek.Sunday);
        }

        /// <summary>
        /// 检查网络是否连通
        /// </summary>
        /// <returns></returns>
        public static bool IsConnecttion()
        {
            bool returnValue = false;

            // Any exception is swallowed and the method answers false, including an invalid cast
            // when EnableProxy is stored as something other than a bool. Callers therefore cannot
            // tell a failed settings read from an unreachable server.
            try
            {
                string WebServerAddress = string.Format("http://{0}:{1}", UFIDA.Retail.Common.SysPara.GetSysPara("WebServerAddress"), UFIDA.Retail.Common.SysPara.GetSysPara("WebServerPort"));
                bool EnableProxy = false;

                // Each proxy setting falls back to a default when absent: proxy off, and empty
                // domain, user and password. A present value is cast directly, so it must be
                // stored as a bool or a string respectively.
                if (UFIDA.Retail.Common.SysPara.GetSysPara("EnableProxy")!=null)
                {
                    EnableProxy = (bool)UFIDA.Retail.Common.SysPara.GetSysPara("EnableProxy");
                }
                string ProxyDomain = "";
                string ProxyUser = "";
                string ProxyPwd = "";
                if (UFIDA.Retail.Common.SysPara.GetSysPara("ProxyDomain") != null)
                {
                    ProxyDomain = (string)UFIDA.Retail.Common.SysPara.GetSysPara("ProxyDomain");
                }
                if (UFIDA.Retail.Common.SysPara.GetSysPara("ProxyUser") != null)
                {
                    ProxyUser = (string)UFIDA.Retail.Common.SysPara.GetSysPara("ProxyUser");
                }
                if (UFIDA.Retail.Common.SysPara.GetSysPara("ProxyPwd") != null)
                {
                    ProxyPwd = (string)UFIDA.Retail.Common.SysPara.GetSysPara("ProxyPwd");
                }
                // Tools.TestWebConnnection takes the user before the password and the domain last,
                // which is not the order the values are read in above.
                returnValue = Tools.TestWebConnnection(WebServerAddress, EnableProxy, ProxyUser, ProxyPwd, ProxyDomain);
            }
            catch
            {
            }

            return returnValue;
        }

        /// <summary>
        /// 零售结算是否 收款机录入
        /// </summary>
        public static bool IsRetailGathering
        {
            get
            {
                // Only the value 2 counts as entry at the register, and any other value gives
                // false. GetUseQuantity and GetOrderUseQuantity compare the same ReceiveMethod
                // parameter, read as a string, against 1.
                int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                if (receiveMethod == 2)
                    return true;
                else
                    return false;
            }
        }
        /// <summary>
        /// 获得使用数量
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="strWhere">and fchrStoreID='' and fqdtmProduceDate=''</param>
        /// <returns></returns>
        public static double GetUseQuantity(string fchrItemID, string strWhere)
        {
            // Quotes in the item ID are doubled because the ID sits between single quotes in the
            // SQL. A null ID is left as is and formats as an empty string inside those quotes.
            if (fchrItemID != null)
                fchrItemID = fchrItemID.Replace("'", "''");
            // strWhere must be SQL text that can follow the item condition. Text already starting
            // with AND, in any case after leading spaces, is used verbatim; anything else is
            // wrapped, so fchrStoreID='S1' becomes AND ( fchrStoreID='S1'). Filters from
            // GetItemInfo already start with And and pass through unchanged. The same filter is
            // applied to ItemStocks and to viewRetailVouchDetail, so its columns must exist in
            // both.
            if (!string.IsNullOrEmpty(strWhere)
                && !strWhere.TrimStart(' ').ToLower().StartsWith("and"))
                strWhere = " AND ( " + strWhere + ") ";
            StringBuilder strSQL = new StringBuilder();
            // With ReceiveMethod 1 the result is stock on hand minus quantities sold but not yet
            // settled. These are retail detail rows that are either not presales with ftinPayment
            // 0, or in presell state 3, excluding rows flagged fbitNegative. The outer SUM adds
            // the two parts: stock 50 and pending sales 8 give 50 + (-8) = 42. Any other
            // ReceiveMethod value sums only ItemStocks.
            if (Tools.GetStringSysPara("ReceiveMethod").Trim() == "1")
            {
                strSQL.Append("SELECT  Sum(flotQuantity) as flotQuantity From ");
                strSQL.AppendFormat("(SELECT Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{0}' {1} UNION ", fchrItemID, strWhere);
                strSQL.AppendFormat(" SELECT Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' AND ", fchrItemID);
                strSQL.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0) OR IsNull(fintPresellState,0)=3) AND fbitNegative=0 {0} ", strWhere);
                strSQL.Append(" ) as TempTable ");
            }
            else
            {
                strSQL.AppendFormat("SELECT Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{0}' {1} ", fchrItemID, strWhere);
            }
            // The scalar is a single SUM, which SQL Server returns as NULL when no row matches.
            // How that NULL becomes a double is left to Tools.GetDblColumnValue.
            object obj_return = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            return Tools.GetDblColumnValue(obj_return);
        }
        /// <summary>
        /// 获取商品预订使用量原方法，允许供应商订货，门店订货
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="strWhere"></param>
        /// <returns></returns>
        public static double GetOrderUseQuantity(string fchrItemID, string strWhere)
        {
            // Passes empty EC-order and presell filters, so only the shared filter narrows each
            // branch.
            return GetOrderUseQuantity(fchrItemID, strWhere,"","");
        }
        /// <summary>
        /// 获取商品预订使用量，允许供应商订货，门店订货
        /// </summary>
        /// <param name="itemID"></param>
        /// <param name="where"></param>
        /// <param name="ecOrderWhere"></param>
        /// <param name="presellWhere"></param>
        /// <returns></returns>
        public static double GetOrderUseQuantity(string itemID, string where, string ecOrderWhere, string presellWhere)
        {
            // The item ID and where are prepared exactly as in GetUseQuantity. ecOrderWhere and
            // presellWhere are appended verbatim, so each must be empty or start with AND itself.
            if (itemID != null)
                itemID = itemID.Replace("'", "''");
            if (!string.IsNullOrEmpty(where) && !where.TrimStart(' ').ToLower().StartsWith("and"))
                where = " AND ( " + where + ") ";
            StringBuilder sql = new StringBuilder();
            // Four branches are joined with UNION ALL, so equal partial sums are all kept, and
            // then summed: stock on hand, minus open presell orders, minus open EC orders, minus
            // unsettled ordinary sales. Each deduction branch is switched on by a system parameter
            // whose value is written into the SQL as the left side of a constant comparison.
            sql.Append("SELECT  Sum(flotQuantity) as flotQuantity From ");
            sql.AppendFormat("(SELECT Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{0}' {1} UNION ALL ", itemID, where);
            sql.AppendFormat(" SELECT isnull(Sum(flotQuantity*(-1)),0) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' AND ", itemID);
            sql.AppendFormat(" ftinSource =1 AND ftinState=0 AND (ISNULL(fintPresellState,0)=1 OR ISNULL(fintPresellState,0)=2) AND (fchrShipmentStoreID is null or (fchrShipmentStoreID in (select fchrStoreDefineID from StoreDefine))) ");
            // PreRetailCalcBalance switches the presell deduction. A value of 1 yields the
            // predicate 1=1 and the branch counts; 0 yields 0=1, the branch finds nothing and
            // ISNULL turns its sum into 0. The branch covers rows with ftinSource 1 and ftinState
            // 0 in presell state 1 or 2 that ship from no store or from a store listed in
            // StoreDefine. presellWhere applies only here.
            sql.AppendFormat(" AND {0}=1 {1} {2} UNION ALL ", Tools.GetStringSysPara("PreRetailCalcBalance"), where, presellWhere);
            sql.AppendFormat(" SELECT isnull(Sum(flotQuantity*(-1)),0) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' AND ", itemID);
            sql.AppendFormat(" fbitECOrder=1 AND ISNULL(fintECState,0)=0 ");
            // The EC-order branch counts only when OrderControlCalcItem is 2, because 2=2 is the
            // only value that holds. It takes rows with fbitECOrder 1 and EC state 0 or NULL, and
            // applies ecOrderWhere after the shared filter.
            sql.AppendFormat(" AND {0}=2 {1} {2} UNION ALL ", Tools.GetStringSysPara("OrderControlCalcItem"), where, ecOrderWhere);
            sql.AppendFormat(" SELECT Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{0}' AND ", itemID);
            sql.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0) OR IsNull(fintPresellState,0)=3) AND fbitNegative=0 AND fbitECOrder=0 ");
            // The last branch repeats GetUseQuantity's unsettled-sales rule, limited to non-EC
            // rows, and counts only when ReceiveMethod is 1. With all three switches on, stock
            // 100, open presell 10, open EC 5 and unsettled sales 3 give 100 - 10 - 5 - 3 = 82.
            sql.AppendFormat(" AND {0}=1 {1} ", Tools.GetStringSysPara("ReceiveMethod"), where);
            sql.Append(" ) as TempTable ");
            
            object obj_return = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql.ToString());
            return Tools.GetDblColumnValue(obj_return);
        }
        /// <summary>
        /// 获得库存量
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="strWhere"></param>
        /// <returns></returns>
        public static double GetStockQuantity(string fchrItemID, string strWhere)
        {
            // The ID and filter are prepared as in GetUseQuantity, but only ItemStocks is summed,
            // so pending sales and orders are never deducted.
            if (fchrItemID != null)
                fchrItemID = fchrItemID.Replace("'", "''");
            if (!string.IsNullOrEmpty(strWhere) && !strWhere.TrimStart(' ').ToLower().StartsWith("and"))
                strWhere = " AND ( " + strWhere + ") ";
            StringBuilder strSQL = new StringBuilder();
            strSQL.AppendFormat("SELECT Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{0}' {1} ", fchrItemID, strWhere);

            object obj_return = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            return Tools.GetDblColumnValue(obj_return);
        }

        /// <summary>
        /// 更新会员积分
        /// </summary>
        /// <param name="fchrVipConsumerID"></param>
        /// <param name="ftinPointBalance"></param>
        /// <param name="strMenuName"></param>
        /// <returns></returns>
        public static bool SetVipPoint(IDbTransaction transaction, string fchrVipConsumerID, double ftinPointBalance, string strMenuName)
        {
            // An empty member ID or a zero change counts as done and returns true without a
            // database call. strMenuName must not be null, since IndexOf is called on it.
            if (string.IsNullOrEmpty(fchrVipConsumerID) || ftinPointBalance == 0)
                return true;
            StringBuilder strSQL = new StringBuilder();
            int ireturn = 0;
            bool isOK = false;
            // Points are written only for menus whose name contains the literal tested here; for
            // any other menu no SQL is built and the method returns true. Positive amounts add to
            // fintTotal and negative ones to fintReturnTotal. A return of 20 points therefore adds
            // -20 to fintReturnTotal and leaves fintTotal alone.
            if (strMenuName.IndexOf("零售单") != -1)
            {
                // SET NOCOUNT OFF makes ExecuteNonQuery report the affected row count. ISNULL
                // starts a missing total at 0, so NULL plus 20 becomes 20 rather than NULL.
                if (ftinPointBalance > 0)
                    strSQL.AppendFormat("SET NOCOUNT OFF;UPDATE VIPCONSUMER SET fintTotal=ISNULL(fintTotal,0)+{0} WHERE FCHRVIPCONSUMERID='{1}'", ftinPointBalance, fchrVipConsumerID.Replace("'", "''"));
                else
                    strSQL.AppendFormat("SET NOCOUNT OFF;UPDATE VIPCONSUMER SET fintReturnTotal=ISNULL(fintReturnTotal,0)+{0} WHERE FCHRVIPCONSUMERID='{1}'", ftinPointBalance, fchrVipConsumerID.Replace("'", "''"));
            }
            if (strSQL.Length > 0)
            {
                // With a transaction, the update joins the caller's unit of work and stands or
                // falls with it. Without one, it runs on its own connection under SQL Server's
                // default autocommit.
                if (transaction != null)
                    ireturn = SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL.ToString());
                else
                    ireturn = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
                // Only -1 counts as failure. Zero affected rows, as when no member has that ID,
                // still returns true.
                if (ireturn == -1)
                {
                    isOK = false;
                }
                else
                {
                    isOK = true;
                }
            }
            else
                isOK = true;
            return isOK;

        }

        /// <summary>
        /// 退积分支付是否可用时更新会员积分
        /// </summary>
        /// <param name="fchrVipConsumerID"></param>
        /// <param name="ftinPointBalance"></param>
        /// <param name="strMenuName"></param>
        /// <returns></returns>
        public static bool SetVipPointOfBackPointPay(IDbTransaction transaction, string fchrVipConsumerID, double ftinPointBalance, string strMenuName)
        {
            // Follows SetVipPoint's rules for an empty ID, a zero amount, the menu name and
            // success. However, every amount, positive or negative, goes to fintPointPayTotal,
            // which is one of the totals summed into flotPointBalance in GetVipByOweCustomer.
            if (string.IsNullOrEmpty(fchrVipConsumerID) || ftinPointBalance == 0)
                return true;
            StringBuilder strSQL = new StringBuilder();
            int ireturn = 0;
            bool isOK = false;
            if (strMenuName.IndexOf("零售单") != -1)
            {
                strSQL.AppendFormat("SET NOCOUNT OFF;UPDATE VIPCONSUMER SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0} WHERE FCHRVIPCONSUMERID='{1}'", ftinPointBalance, fchrVipConsumerID.Replace("'", "''"));
               
            }
            if (strSQL.Length > 0)
            {
                if (transaction != null)
                    ireturn = SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL.ToString());
                else
                    ireturn = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
                if (ireturn == -1)
                {
                    isOK = false;
                }
                else
                {
                    isOK = true;
                }
            }
            else
                isOK = true;
            return isOK;

        }

        /// <summary>
        /// 是否空行 
        /// </summary>
        /// <param name="dr"></param>
        /// <returns></returns>
        public bool IsBlankRow(DataRow dr)
        {
            // A null row counts as blank. A deleted row does not, and it returns before its values
            // are read, because reading the current values of a deleted row throws.
            if (dr == null)
            {
                return true;
            }
            if (dr.RowState == DataRowState.Deleted)
            {
                return false;
            }
            // Every column must equal its DefaultValue by object.Equals. A column without a
            // default has DBNull as its default, so a new row whose cells are all DBNull is blank.
            // A row holding 0 in such a column is not blank, because a boxed 0 does not equal
            // DBNull.
            foreach (DataColumn c in dr.Table.Columns)
            {
                if (!dr[c].Equals(c.DefaultValue))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 根据挂账客户得到会员
        /// </summary>
        /// <param name="customer"></param>
        /// <returns></returns>
        public static VipCustomer GetVipByOweCustomer(OweCustomer customer,DateTime billDate)
        {
            VipCustomer vip = null;
            // Without a customer or an OCTID, null is returned and no query is made.
            if (customer != null && !string.IsNullOrEmpty(customer.OCTID))
            {
                // The query links members to owe customers through VipConsumer.fchrOCTID, and the
                // inner joins drop members whose card class or card type is missing.
                // flotPointBalance adds the initial, earned, returned, deducted and point-pay
                // totals, each NULL counted as 0. fbitOneStore compares the member's store with
                // the StoreDefine store, replacing a NULL store with a fixed GUID first.
                string cmdText = string.Format(@"DECLARE @StoreID AS UNIQUEIDENTIFIER 
	                                   SELECT @StoreID = fchrStoreDefineID FROM StoreDefine WITH(NOLOCK) 
                                            SELECT dbo.VIPCardClass.fchrVIPCardClassName, dbo.VipConsumer.fchrvipconsumerid, dbo.VipConsumer.fchrVIPCardClassID, 
		                                          dbo.VipConsumer.fnarconsumername, dbo.VipConsumer.fnarsex, dbo.VipConsumer.fdtmbirthday, dbo.VipConsumer.fnarcertificatetype,dbo.VipConsumer.fchrvipcards,
		                                          dbo.VipConsumer.fnarcertificatecode, dbo.VipConsumer.fnarphone, dbo.VipConsumer.fnarmobilephone, dbo.VipConsumer.fnaremail, 
		                                          dbo.VipConsumer.fnaraddress, dbo.VipConsumer.fnarpostalcode, dbo.VipConsumer.fbitExport, dbo.VipConsumer.fbitProvide, 
		                                          dbo.VipConsumer.fdtmDate, dbo.VipConsumer.fdtmApplyTime, dbo.VipConsumer.fchrEmployee, dbo.VipConsumer.fchrStoreid, 
		                                          dbo.VipConsumer.fchrVIPCusDefine1, dbo.VipConsumer.fchrVIPCusDefine2, dbo.VipConsumer.fchrVIPCusDefine3, dbo.VipConsumer.fchrVIPCusDefine4, 
		                                          dbo.VipConsumer.fchrVIPCusDefine5, dbo.VipConsumer.fchrVIPCusDefine6, dbo.VipConsumer.fchrVIPCusDefine7, dbo.VipConsumer.fchrVIPCusDefine8, 
		                                          dbo.VipConsumer.fchrVIPCusDefine9, dbo.VipConsumer.fchrVIPCusDefine10, dbo.VipConsumer.fchrVIPCusDefine11, 
		                                          dbo.VipConsumer.fchrVIPCusDefine12, dbo.VipConsumer.fchrVIPCusDefine13, dbo.VipConsumer.fchrVIPCusDefine14, 
		                                          dbo.VipConsumer.fchrVIPCusDefine15, dbo.VipConsumer.fchrVIPCusDefine16, dbo.VipConsumer.fchrVIPCusDefine17, 
		                                          dbo.VipConsumer.fchrVIPCusDefine18, dbo.VipConsumer.fchrVIPCusDefine19, dbo.VipConsumer.fchrVIPCusDefine20, 
		                                          dbo.VipConsumer.fchrVIPCusDefine21, dbo.VipConsumer.fchrVIPCusDefine22, dbo.VipConsumer.fchrVIPCusDefine23, 
		                                          dbo.VipConsumer.fchrVIPCusDefine24, dbo.VipConsumer.fchrVIPCusDefine25, dbo.VipConsumer.fchrVIPCusDefine26, dbo.VipCodeCollate.fchrVipCode, 
		                                          --dbo.VipCodeCollate.fdtmEndDate, dbo.VipCodeCollate.fdtmStartDate, dbo.VipCodeCollate.fdtmStopDate, 
		                                         (IsNull(fintMinusTotal,0) +IsNull(VipConsumer.fintReturnTotal,0)+IsNull(flotInitialTotal,0)+IsNull(VipConsumer.fintTotal,0)+IsNull(fintInitTotal,0))+IsNull(fintPointPayTotal,0) as flotPointBalance, 
		                                          --dbo.VipCodeCollate.fbitUse, dbo.VipCodeCollate.fintLevels, 
                                                   dbo.VIPCardClass.fchrVIPCardTypeID, dbo.vipcardtype.fdecvipdiscountrate, dbo.vipcardtype.fnarcardtypename,
                                                   dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fbitNoUsed,dbo.VIPCardClass.fintCard,
                                                   CASE WHEN ISNULL(fchrStoreID,'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF') != @StoreID THEN '否' ELSE '是' END AS fbitOneStore,dbo.VipConsumer.fchrvipcards
			                        FROM  dbo.VipConsumer WITH(NOLOCK) --INNER JOIN
				                          LEFT JOIN dbo.VipCodeCollate WITH(NOLOCK)  ON dbo.VipConsumer.fchrvipconsumerid = dbo.VipCodeCollate.fchrvipconsumerid 
                                          INNER JOIN
				                          dbo.VIPCardClass WITH(NOLOCK)  ON dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID INNER JOIN
				                          dbo.vipcardtype WITH(NOLOCK)  ON dbo.VIPCardClass.fchrVIPCardTypeID = dbo.vipcardtype.fchrVipCardTypeID
                                   Where  dbo.VipConsumer.fchrOCTID='{1}'",billDate.ToString("yyyy-MM-dd HH:mm:ss"),customer.OCTID.Replace("'", "''"));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, cmdText);
                // Only the first row is used, and the LEFT JOIN to VipCodeCollate can return
                // several rows for one member. VipCode takes the first entry of the
                // comma-separated card list, so C01,C02 gives C01 and an empty list gives an empty
                // code.
                if (dt != null && dt.Rows.Count > 0)
                {
                    vip = new VipCustomer();
                    vip.VipID = dt.Rows[0]["fchrVipConsumerID"].ToString();
                    vip.VipCode = dt.Rows[0]["fchrvipcards"].ToString().Split(',')[0];
                    vip.VipName = dt.Rows[0]["fnarconsumername"].ToString();
                }

            }
            return vip;
        }
        /// <summary>
        /// 根据会员得到挂账客户
        /// </summary>
        /// <param name="customer"></param>
        /// <returns></returns>
        public static OweCustomer GetOweCustomerByVip(VipCustomer customer)
        {
            OweCustomer oweCustomer = null;
            //启用挂账
            if (Tools.GetBoolSysPara("IsOweSale"))
            {
                if (customer != null && !string.IsNullOrEmpty(customer.VipID))
                {
                    // The batch first looks up the member's OCTID into a variable, then returns
                    // the first active (fbitNoUsed 0) owe customer with that OCTID. A member
                    // without an OCTID leaves the variable NULL. Under SQL Server's default ANSI
                    // null handling, fchrOCTID = NULL matches no row, so null is returned.
                    string text = string.Format(@"DECLARE @OCTID uniqueidentifier
                                                    SELECT TOP 1 @OCTID=fchrOCTID FROM VipConsumer WITH(NOLOCK) 
                                                    WHERE VipConsumer.fchrvipconsumerid ='{0}' 
                                                    SELECT TOP 1 fchrOweCustID,fchrOCTID,fchrOweCust,fchrOweCustName,fbitControl FROM OweCustomer WITH(NOLOCK) WHERE fchrOCTID = @OCTID AND fbitNoUsed=0", customer.VipID.Replace("'", "''"));
                    DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, text);
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        // Only the ID, code, name and control flag are filled from the row; no
                        // other OweCustomer member is set here.
                        oweCustomer = new OweCustomer();
                        oweCustomer.OweCustID = dt.Rows[0]["fchrOweCustID"].ToString();
                        oweCustomer.OCTCode = dt.Rows[0]["fchrOweCust"].ToString();
                        oweCustomer.OCTName = dt.Rows[0]["fchrOweCustName"].ToString();
                        oweCustomer.IsControl = Tools.GetBoolColumnValue(dt.Rows[0]["fbitControl"]);
                    }
                }

            }
            return oweCustomer;
        }      
        /// <summary>
        /// 返回客户的信用金额
        /// </summary>
        /// <param name="customer"></param>
        /// <returns></returns>
        public static DataTable GetCreditValue(OweCustomer customer)
        {
            // Asks the back office for the customer's credit data. Any exception inside the try, a
            // null customer included, is logged and shown, and null is returned. An empty reply
            // also gives null.
            StringBuilder xmlString = new StringBuilder();
            string departmentCode = SysPara.GetString("DepartmentCode");
            try
            {

                // fintType is sent as 0 here, while both upload methods send 1 to the same
                // OweCustomer handler. Values go into single-quoted attributes as they are.
                // DepartmentCode and ExchangeID come from SysPara, and the UI culture comes from
                // the system parameters.
                xmlString.AppendFormat(@"<data><Filter>
                                                        <MyFilter Field='fintType' Expression='=' LMark='' Value='{0}' RMark=''/>
                                                        <MyFilter Field='CustomerID' Expression='=' LMark='' Value='{1}' RMark=''/>
                                                        <MyFilter Field='CustomerCode' Expression='=' LMark='' Value='{2}' RMark=''/>
                                                        <MyFilter Field='DepartmentCode' Expression='=' LMark='' Value='{3}' RMark=''/>
                                                        <MyFilter Field='AccountID' Expression='=' LMark='' Value='{4}' RMark=''/>
                                                        <MyFilter Field='ExchangeID' Expression='=' LMark='' Value='{5}' RMark=''/>
                                                        <MyFilter Field='Language' Expression='=' LMark='' Value='{6}' RMark=''/>
                                                    </Filter></data>",
                                                                0, customer.OweCustID, customer.OCTCode, departmentCode,
                                                                customer.AccountID, SysPara.GetString("ExchangeID"), Tools.GetStringSysPara("UICultureName"));

                xmlString = new StringBuilder(DESCryptoServiceHelper.Encrypt(xmlString.ToString()));
                WSOnline wsOnline = new WSOnline();
                // The timeout is in milliseconds: 4 * 60 * 1000 = 240000, four minutes.
                wsOnline.Timeout = 4 * 60 * 1000;
                string result = wsOnline.GetResult("OweCustomer", xmlString.ToString());
                string errorString = "";
                if (!string.IsNullOrEmpty(result))
                {
                    // HaveError returns an empty string when the reply has no Error node, so only
                    // an exactly empty string goes on to decode the DataSet.
                    errorString = HaveError(result);
                    if (errorString == "")
                    {
                        DataSet ds = NetworkUtility.DecodeDataSet(result);
                        if (ds != null && ds.Tables.Count > 0)
                        {
                            // When the reply carries ServerDateTime, the first row's value becomes
                            // serverDateTime for later SyncDateTime calls. That row must exist and
                            // hold a DateTime, or the index or cast throws into the catch below.
                            if (ds.Tables[0].Columns.Contains("ServerDateTime"))
                            {
                                serverDateTime = (DateTime)ds.Tables[0].Rows[0]["ServerDateTime"];
                            }
                            return ds.Tables[0];
                        }
                        return null;
                    }
                    Logger.WriteLine(string.Format("管理端错误提示:{0}", errorString));
                    RetailMessageBox.ShowException(UFIDA_Retail_Business_Common.RES_STR_INFO_0001 + errorString);
                    return null;

                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowException(UFIDA_Retail_Business_Common.RES_STR_INFO_0002 + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// 同步时间
        /// </summary>
        /// <param name="transaction"></param>
        /// <param name="dsAll"></param>
        public static void SyncDateTime(IDbTransaction transaction, DataSet dsAll)
        {
            try
            {
                // Nothing happens until GetCreditValue has recorded a server time. From then on
                // LastDataExchangeDate is stored on every call. Dates are rewritten only when the
                // server's calendar day differs from the local day and the two clocks are at least
                // three minutes apart.
                if (serverDateTime != DateTime.MinValue)
                {
                    string whereRetailVouch = "";
                    string whereGatheringVouch = "";
                    string whereRetailReport = "";
                    string wherePaymentWrite = "";
                    string strSql = "";
                    Tools.UpdateSetting("LastDataExchangeDate", serverDateTime.ToString());
                    DateTime oldTime = DateTime.Now;
                    // Local 23:59 against server 00:01 the next day differ by day but only by two
                    // minutes, so nothing changes. Local 23:55 against server 00:05 the next day
                    // differ by ten minutes and are synced. Clocks an hour apart on the same day
                    // are left alone. Both days are compared through ToShortDateString in the same
                    // current culture.
                    if (serverDateTime.ToShortDateString() != oldTime.ToShortDateString())//跨天
                    {
                        if (Math.Abs(serverDateTime.Subtract(oldTime).TotalMinutes) >= 3)
                        {
                            // LoginDate is replaced and Tools.SetDateTime receives the server time
                            // before any row is touched.
                            SysPara.AddSysPara("LoginDate", serverDateTime.ToString());
                            Tools.SetDateTime(serverDateTime);
                            // Table names match case-insensitively. For each of the four voucher
                            // tables, the in-memory date columns are overwritten and the row IDs
                            // are collected, quote-doubled, into a comma-separated list such as
                            // 'A','B' for an IN clause.
                            foreach (DataTable dt in dsAll.Tables)
                            {
                                if (dt.TableName.ToLower() == "retailvouch")
                                {
                                    foreach (DataRow row in dt.Rows)
                                    {
                                        row["fdtmDate"] = serverDateTime.ToString();
                                        row["fdtmMakeDate"] = serverDateTime.ToString();
                                        if (whereRetailVouch.Length > 0)
                                        {
                                            whereRetailVouch += ",'" + Convert.ToString(row["fchrRetailVouchID"]).Replace("'", "''") + "'";
                                        }
                                        else
                                        {
                                            whereRetailVouch += "'" + Convert.ToString(row["fchrRetailVouchID"]).Replace("'", "''") + "'";
                                        }
                                    }
                                }
                                if (dt.TableName.ToLower() == "gatheringvouch")
                                {
                                    foreach (DataRow row in dt.Rows)
                                    {
                                        row["fdtmDate"] = serverDateTime.ToString();
                                        if (whereGatheringVouch.Length > 0)
                                        {
                                            whereGatheringVouch += ",'" + Convert.ToString(row["fchrGatheringVouchID"]).Replace("'", "''") + "'";
                                        }
                                        else
                                        {
                                            whereGatheringVouch += "'" + Convert.ToString(row["fchrGatheringVouchID"]).Replace("'", "''") + "'";
                                        }
                                    }
                                }
                                if (dt.TableName.ToLower() == "retailreport")
                                {
                                    foreach (DataRow row in dt.Rows)
                                    {
                                        row["fdtmDate"] = serverDateTime.ToString();
                                        // fdtmretailvouchdate gets the server day at midnight.
                                        // fdtmshipmentdate is changed only when the row already
                                        // holds a non-empty value, so rows without a shipment date
                                        // stay empty.
                                        row["fdtmretailvouchdate"] = serverDateTime.Date.ToString();
                                        if (row["fdtmshipmentdate"] != null && !string.IsNullOrEmpty(row["fdtmshipmentdate"].ToString()))
                                        {
                                            row["fdtmshipmentdate"] = serverDateTime.Date.ToString();
                                        }
                                        if (whereRetailReport.Length > 0)
                                        {
                                            whereRetailReport += ",'" + Convert.ToString(row["fchrRetailReportID"]).Replace("'", "''") + "'";
                                        }
                                        else
                                        {
                                            whereRetailReport += "'" + Convert.ToString(row["fchrRetailReportID"]).Replace("'", "''") + "'";
                                        }
                                    }
                                }
                                if (dt.TableName.ToLower() == "paymentwrite")
                                {
                                    foreach (DataRow row in dt.Rows)
                                    {
                                        row["fdtmWriteOff"] = serverDateTime.ToString();
                                        if (wherePaymentWrite.Length > 0)
                                        {
                                            wherePaymentWrite += ",'" + Convert.ToString(row["fchrPaymentWriteID"]).Replace("'", "''") + "'";
                                        }
                                        else
                                        {
                                            wherePaymentWrite += "'" + Convert.ToString(row["fchrPaymentWriteID"]).Replace("'", "''") + "'";
                                        }
                                    }
                                }
                            }
                            // Each non-empty ID list becomes one UPDATE ending in a semicolon. The
                            // statements are joined into one batch run inside the caller's
                            // transaction, so the stored dates change together with the rest of
                            // that work.
                            if (!string.IsNullOrEmpty(whereRetailVouch))
                            {
                                whereRetailVouch = string.Format("UPDATE RetailVouch SET fdtmDate='{0}' WHERE fchrRetailVouchID IN ({1});", serverDateTime, whereRetailVouch);
                            }
                            if (!string.IsNullOrEmpty(whereGatheringVouch))
                            {
                                whereGatheringVouch = string.Format("UPDATE GatheringVouch SET fdtmDate='{0}' WHERE fchrGatheringVouchID IN ({1});", serverDateTime, whereGatheringVouch);
                            }
                            if (!string.IsNullOrEmpty(whereRetailReport))
                            {
                                whereRetailReport = string.Format("UPDATE RetailReport SET fdtmDate='{0}',fdtmretailvouchdate='{1}' WHERE fchrRetailReportID IN ({2});", serverDateTime, serverDateTime.Date, whereRetailReport);
                            }
                            if (!string.IsNullOrEmpty(wherePaymentWrite))
                            {
                                wherePaymentWrite = string.Format("UPDATE PaymentWrite SET fdtmWriteOff='{0}' WHERE fchrPaymentWriteID IN ({1});", serverDateTime, wherePaymentWrite);
                            }

                            strSql = whereRetailVouch + whereGatheringVouch + whereRetailReport + wherePaymentWrite;
                            if (!string.IsNullOrEmpty(strSql))
                            {
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Errors are shown, not rethrown, so callers carry on with whatever rows were
                // already rewritten in memory.
                RetailMessageBox.ShowException(UFIDA_Retail_Business_Common.RES_STR_INFO_0003 + ex.Message);
            }
        }

        /// <summary>
        /// 获得挂账关系
        /// </summary>
        /// <param name="dtRetail"></param>
        /// <param name="money"></param>
        /// <param name="strgatheringVouchID"></param>
        /// <returns></returns>
        public static DataTable GetRelations(IDbTransaction transaction, DataTable dtRetail, decimal money, string strGatheringVouchID, OweRelationMode mode)
        {
            // The payment's direction picks the order. A positive amount visits vouchers with
            // fbitNegative set first, a negative amount visits them last, and within each group
            // the oldest fdtmdate comes first. The sort is set on dtRetail.DefaultView itself, so
            // the caller's default view stays sorted this way. The working rows are copies made by
            // ToTable.
            DataTable newTable = new DataTable();
            if (money > 0)
            {
                DataView dv = dtRetail.DefaultView;
                dv.Sort = "fbitNegative desc,fdtmdate asc";
                newTable = dv.ToTable();
            }
            else
            {
                DataView dv = dtRetail.DefaultView;
                dv.Sort = "fbitNegative asc,fdtmdate asc";
                newTable = dv.ToTable();
            }
            // The copy needs ftinPayment for the status set below. When the column is added here
            // with default 0, a row still at 0 afterwards is one the loop never reached.
            if (!newTable.Columns.Contains("ftinPayment"))
            {
                DataColumn dcPayment = new DataColumn("ftinPayment", typeof(int));
                dcPayment.DefaultValue = 0;
                newTable.Columns.Add(dcPayment);
            }
            DataTable dtRelation = new DataTable();
            dtRelation.TableName = "OweRelations";
            dtRelation.Columns.Add("fchrGatheringVouchID", typeof(string));
            dtRelation.Columns.Add("fchrRetailVouchID", typeof(string));
            dtRelation.Columns.Add("flotAmount", typeof(string));
            dtRelation.Columns.Add("ftinGathMode", typeof(int));
            // gatheringMoney is the part of the payment still to place, and remainMoney is each
            // voucher's unpaid amount. For a negative voucher it is gathered minus total, so total
            // -100 and gathered -30 give 70. For an ordinary voucher it is total minus gathered,
            // so 100 and 30 give 70.
            decimal gatheringMoney = money;
            Decimal remainMoney = 0;
            foreach (DataRow workRow in newTable.Rows)
            {
                bool fbitNegative = Tools.GetBoolColumnValue(workRow["fbitNegative"]);
                if (fbitNegative)
                {
                    remainMoney = Decimal.Subtract((0 - Convert.ToDecimal(workRow["flotMoneySum"])), (0 - Convert.ToDecimal(workRow["flotGatheringMoney"])));
                }
                else
                {
                    remainMoney = Decimal.Subtract(Convert.ToDecimal(workRow["flotMoneySum"]), Convert.ToDecimal(workRow["flotGatheringMoney"]));
                }
                // fintType encodes direction and voucher kind: 0 or 1 for a positive payment, 2 or
                // 3 for a negative one, with the low part taken from fbitNegative. It is stored as
                // ftinGathMode in the relation row.
                int fintType = 0;
                if (money > 0)
                {
                    fintType = Tools.GetIntColumnValue(workRow["fbitNegative"]);
                }
                if (money < 0)
                {
                    fintType = 2 + Tools.GetIntColumnValue(workRow["fbitNegative"]);
                }
                // Trace money 150 over A (unpaid 100) and then B (unpaid 80). At A, 150 - 100 > 0,
                // so A takes its whole 100 and 50 remains. At B, 50 - 80 <= 0, so B takes the last
                // 50 and the rest reaches 0, and the next row hits the break. For a negative
                // payment the test flips: the rest must be at least the unpaid amount.
                if (gatheringMoney !=  0 )
                {
                    if (money<0 && (gatheringMoney - remainMoney >= 0) || money>0 && (gatheringMoney - remainMoney <= 0))
                    {
                        // flotGatheringMoney grows by the absolute amount placed, while the
                        // relation row keeps the signed amount.
                        workRow["flotGatheringMoney"] = Tools.GetDblColumnValue(Math.Abs(gatheringMoney)) + Tools.GetDblColumnValue(workRow["flotGatheringMoney"]);
                        dtRelation.Rows.Add(strGatheringVouchID, workRow["fchrRetailVouchID"].ToString(), gatheringMoney, fintType);
                        gatheringMoney = decimal.Zero;
                    }
                    else
                    {
                        workRow["flotGatheringMoney"] = Tools.GetDblColumnValue(workRow["flotGatheringMoney"]) + Tools.GetDblColumnValue(Math.Abs(remainMoney));
                        dtRelation.Rows.Add(strGatheringVouchID, workRow["fchrRetailVouchID"].ToString(), remainMoney, fintType);
                        gatheringMoney = gatheringMoney - Convert.ToDecimal(remainMoney);
                    }
                    // The original dtRetail row is found by ID and updated as well, so the caller
                    // sees the new gathered amount and status. If the ID is missing there or
                    // appears twice, only the copy changes.
                    DataRow[] drs = dtRetail.Select("fchrRetailVouchID='" + Convert.ToString(workRow["fchrRetailVouchID"]).Replace("'", "''") + "'");
                    if (drs != null && drs.Length == 1)
                    {
                        drs[0]["flotGatheringMoney"] = workRow["flotGatheringMoney"];
                    }
                    // Status becomes 2 when less than 0.1 stays unpaid after comparing absolute
                    // values, and 1 otherwise. In the trace above, B with total 80 and gathered 50
                    // leaves 30 and gets 1, and A with 100 of 100 gets 2.
                    double remainingSum = Math.Abs(Tools.GetDblColumnValue(workRow["flotMoneySum"])) - Math.Abs(Tools.GetDblColumnValue(workRow["flotGatheringMoney"]));
                    if (remainingSum < 0 || remainingSum < 0.1)
                    {
                        workRow["ftinPayment"] = 2;
                        if (drs != null && drs.Length == 1)
                        {
                            drs[0]["ftinPayment"] = 2;
                        }
                    }
                    else
                    {
                        workRow["ftinPayment"] = 1;
                        if (drs != null && drs.Length == 1)
                        {
                            drs[0]["ftinPayment"] = 1;
                        }
                    }
                }
                else
                {
                    break;
                }
            }
            // Rows whose ftinPayment is 0 or NULL are not written. Each other voucher gets one
            // UPDATE setting status, gathered amount and fbitExport 0, and all of them run as one
            // batch in the caller's transaction.
            DataRow[] changeRows = newTable.Select("ISNULL(ftinPayment,0)<>0");
            string strSQL = "";
            if (changeRows != null)
            {
                foreach (DataRow dr in changeRows)
                {
                    DataRow drUP = dr;
                    strSQL = strSQL 
                        + "UPDATE RetailVouch SET ftinPayment = " +
                        (drUP["ftinPayment"] == DBNull.Value ? 0 : drUP["ftinPayment"]) +
                        ", flotGatheringMoney = " + drUP["flotGatheringMoney"]
                        + ",fbitExport = 0 WHERE fchrRetailVouchID = '" + Convert.ToString(drUP["fchrRetailVouchID"]).Replace("'", "''") + "';";
                }
                if (!string.IsNullOrEmpty(strSQL))
                {
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);
                }
            }

            // WHERE 1 = 2 returns no rows but the full PaymentWrite schema. This read uses the
            // connection string, not the transaction. Merge with MissingSchemaAction.Ignore copies
            // the relation rows and drops any column PaymentWrite lacks.
            string selectCmdText = "SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE 1 = 2";
            DataTable dtWrite = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, selectCmdText);
            dtWrite.Merge(dtRelation, true, MissingSchemaAction.Ignore);

            // Each write-off row then gets a new GUID, the account, the local time and the mode's
            // numeric value, since format D writes an enum as its integer. SyncDateTime may later
            // replace fdtmWriteOff with the server time.
            foreach (DataRow row in dtWrite.Rows)
            {
                row["fchrGatheringVouchID"] = strGatheringVouchID;
                row["fchrPaymentWriteID"] = System.Guid.NewGuid().ToString();
                row["fchrAccountID"] = Tools.GetStringSysPara("AccountId");
                row["fdtmWriteOff"] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                row["ftinMode"] = mode.ToString("D");
            }
            dtWrite.TableName = "PaymentWrite";
            return dtWrite;
        }
        /// <summary>
        /// 向系统服务器上传挂账关系数据
        /// </summary>
        /// <param name="transaction"></param>
        /// <param name="dsAll"></param>
        /// <returns></returns>
        public static bool UpdateOweRelations(IDbTransaction transaction, OweCustomer customer, DataSet dsAll, OweRelationMode mode, decimal money)
        {
            // Returns true without doing anything for a missing or uncontrolled owe customer, or
            // for a null or empty DataSet.
            if (customer == null || string.IsNullOrEmpty(customer.OweCustID) || !customer.IsControl)
            {
                return true;
            }
            if (dsAll == null || dsAll.Tables.Count == 0)
            {
                return true;
            }
            try
            {
                string xml = "";
                DataTable dt = dsAll.Tables["GatheringVouch"];
                string strgatheringVouchID = "";
                DataTable dtRetails = dsAll.Tables["RetailVouch"];
                // The RetailVouch table must exist and hold at least one row; otherwise this read
                // throws and the outer catch returns false.
                string strretailCode = dtRetails.Rows[0]["fchrRetailVouchID"].ToString();//查询条件
                string cmdText = "";
                // The owe-sale license flag is read from the Setting table. A missing row, NULL or
                // the text false in any case stops with a warning and returns false.
                cmdText = "SELECT fchrValue FROM Setting WITH(NOLOCK) WHERE fchrCode='LicenseInfoOweSale'";
                object result = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, cmdText);
                if (result == null || result == DBNull.Value || result.ToString().ToLower() == "false")
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0004);
                    return false;
                }
                // Both IsOweSale and IsCreditManage must be on, or the method returns true having
                // changed nothing.
                try
                {
                    //挂账参数关闭时,不继续处理 
                    if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage"))
                    {
                        //挂账参数从多核客户打开时，要取消调用
                        if ((customer == null || !customer.IsControl) && string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                        {
                            return true;
                        }
                    }
                    else
                    {
                        return true;
                    }
                    // In retail mode the voucher IDs are copied out first, because the four
                    // voucher tables are removed next. They are then rebuilt from
                    // procDoWithRetailReportForOweVouch, called once per non-empty ID inside the
                    // transaction.
                    if (mode == OweRelationMode.Retail)
                    {
                        string[] retailCodes = new string[dtRetails.Rows.Count];
                        for (int indexRow = 0; indexRow < dtRetails.Rows.Count; indexRow++)
                        {
                            retailCodes[indexRow] = dtRetails.Rows[indexRow]["fchrRetailVouchID"].ToString();
                        }
                        if (dsAll.Tables.Contains("RetailVouch"))
                        {
                            dsAll.Tables["RetailVouch"].Clear();
                            dsAll.Tables.Remove("RetailVouch");
                        }
                        if (dsAll.Tables.Contains("RetailVouchDetail"))
                        {
                            dsAll.Tables["RetailVouchDetail"].Clear();
                            dsAll.Tables.Remove("RetailVouchDetail");
                        }
                        if (dsAll.Tables.Contains("GatheringVouch"))
                        {
                            dsAll.Tables["GatheringVouch"].Clear();
                            dsAll.Tables.Remove("GatheringVouch");
                        }
                        if (dsAll.Tables.Contains("GatheringVouchDetail"))
                        {
                            dsAll.Tables["GatheringVouchDetail"].Clear();
                            dsAll.Tables.Remove("GatheringVouchDetail");
                        }
                        foreach (string retailCode in retailCodes)
                        {
                            if (retailCode.Length > 0)
                            {
                                cmdText = string.Format("exec procDoWithRetailReportForOweVouch '{0}'", retailCode.Replace("'", "''"));
                                DataSet ds = SqlAccess.ExecuteDataset(transaction, CommandType.Text, cmdText);
                                if (ds != null)
                                {
                                    // Result sets are taken by position: 0 to 3 feed the voucher
                                    // and gathering tables, 6 to 8 feed the report tables, and
                                    // sets 4 and 5 are not used. The first time a name is seen, a
                                    // Copy is added, because a DataTable owned by one DataSet
                                    // cannot be added to another. Later results are merged into
                                    // it.
                                    DataTable retailVouch = ds.Tables[0];
                                    retailVouch.TableName = "RetailVouch";
                                    if (dsAll.Tables.Contains("RetailVouch"))
                                    {
                                        dsAll.Tables["RetailVouch"].Merge(retailVouch);
                                    }
                                    else
                                    {
                                        dsAll.Tables.Add(retailVouch.Copy());
                                    }
                                    DataTable retailVouchDetail = ds.Tables[1];
                                    retailVouchDetail.TableName = "RetailVouchDetail";
                                    if (dsAll.Tables.Contains("RetailVouchDetail"))
                                    {
                                        dsAll.Tables["RetailVouchDetail"].Merge(retailVouchDetail);
                                    }
                                    else
                                    {
                                        dsAll.Tables.Add(retailVouchDetail.Copy());
                                    }
                                    DataTable gathering = ds.Tables[2];
                                    gathering.TableName = "GatheringVouch";
                                    if (dsAll.Tables.Contains("GatheringVouch"))
                                    {
                                        dsAll.Tables["GatheringVouch"].Merge(gathering);
                                    }
                                    else
                                    {
                                        dsAll.Tables.Add(gathering.Copy());
                                    }

                                    DataTable gatheringDetail = ds.Tables[3];
                                    gatheringDetail.TableName = "GatheringVouchDetail";
                                    if (dsAll.Tables.Contains("GatheringVouchDetail"))
                                    {
                                        dsAll.Tables["GatheringVouchDetail"].Merge(gatheringDetail);
                                    }
                                    else
                                    {
                                        dsAll.Tables.Add(gatheringDetail.Copy());
                                    }
                                    DataTable retailReport = ds.Tables[6];
                                    retailReport.TableName = "RetailReport";
                                    if (!dsAll.Tables.Contains("RetailReport"))
                                    {
                                        dsAll.Tables.Add(retailReport.Copy());
                                    }
                                    else
                                    {
                                        dsAll.Tables["RetailReport"].Merge(retailReport);
                                    }

                                    DataTable retailReportDetail = ds.Tables[7];
                                    retailReportDetail.TableName = "RetailReportDetail";
                                    if (!dsAll.Tables.Contains("RetailReportDetail"))
                                    {
                                        dsAll.Tables.Add(retailReportDetail.Copy());
                                    }
                                    else
                                    {
                                        dsAll.Tables["RetailReportDetail"].Merge(retailReportDetail);
                                    }

                                    DataTable gatheringDetailReport = ds.Tables[8];
                                    gatheringDetailReport.TableName = "GatheringReport";
                                    if (!dsAll.Tables.Contains("GatheringReport"))
                                    {
                                        dsAll.Tables.Add(gatheringDetailReport.Copy());
                                    }
                                    else
                                    {
                                        dsAll.Tables["GatheringReport"].Merge(gatheringDetailReport);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Other modes work on the first GatheringVouch row only, so that table
                        // must exist and hold a row.
                        strgatheringVouchID = dt.Rows[0]["fchrGatheringVouchID"].ToString();
                        cmdText = string.Format("exec procDoWithGatheringReportForOweSale '{0}'", strgatheringVouchID.Replace("'", "''"));

                        DataSet ds = SqlAccess.ExecuteDataset(transaction, CommandType.Text, cmdText);
                        if (ds != null)
                        {
                            DataTable retailVouch = dsAll.Tables["RetailVouch"];
                            // Adding a column that has a DefaultValue fills existing rows with
                            // that value. So when fchrOweCustID was missing, every RetailVouch and
                            // GatheringVouch row gets this customer's ID.
                            if (retailVouch != null && !retailVouch.Columns.Contains("fchrOweCustID"))
                            {
                                DataColumn column = new DataColumn("fchrOweCustID", typeof(string));
                                if (customer != null)
                                {
                                    column.DefaultValue = customer.OweCustID;
                                }
                                else
                                {
                                    column.DefaultValue = DBNull.Value;
                                }
                                retailVouch.Columns.Add(column);
                            }
                            DataTable gatheringVouch = dsAll.Tables["GatheringVouch"];
                            if (gatheringVouch != null && !gatheringVouch.Columns.Contains("fchrOweCustID"))
                            {
                                DataColumn column = new DataColumn("fchrOweCustID", typeof(string));
                                if (customer != null)
                                {
                                    column.DefaultValue = customer.OweCustID;
                                }
                                else
                                {
                                    column.DefaultValue = DBNull.Value;
                                }
                                gatheringVouch.Columns.Add(column);
                            }
                            if (gatheringVouch != null && !gatheringVouch.Columns.Contains("fchrSquadName"))
                            {
                                DataColumn column = new DataColumn("fchrSquadName", typeof(string));
                                column.DefaultValue = Tools.GetStringSysPara("SquadName");
                                gatheringVouch.Columns.Add(column);
                            }
                            // When fchrRetailVouchCode is missing, it is added with the code from
                            // f_GetRetailVouchCode as its default. When it exists, only the first
                            // row receives that code, and a null result leaves the row unchanged.
                            if (gatheringVouch != null && !gatheringVouch.Columns.Contains("fchrRetailVouchCode"))
                            {
                                DataColumn column = new DataColumn("fchrRetailVouchCode", typeof(string));
                                string getStrSql = string.Format("SELECT dbo.f_GetRetailVouchCode('{0}') AS fchrRetailVouchCode ", strgatheringVouchID.Replace("'", "''"));
                                object objCode = SqlAccess.ExecuteScalar(transaction, CommandType.Text, getStrSql);
                                if (objCode != null)
                                {
                                    column.DefaultValue = Tools.GetStringColumnValue(objCode);
                                }
                                else
                                {
                                    column.DefaultValue = "";
                                }
                                gatheringVouch.Columns.Add(column);
                            }
                            else
                            {
                                string getStrSql = string.Format("SELECT dbo.f_GetRetailVouchCode('{0}') AS fchrRetailVouchCode ", strgatheringVouchID.Replace("'", "''"));
                                object objCode = SqlAccess.ExecuteScalar(transaction, CommandType.Text, getStrSql);
                                if (objCode != null)
                                {
                                    dt.Rows[0]["fchrRetailVouchCode"] = Tools.GetStringColumnValue(objCode);
                                }
                            }

                            // The procedure's first result set is added as GatheringReport. dsAll
                            // must not already hold a table of that name, or Add throws and the
                            // method returns false.
                            DataTable gatheringDetailReport = ds.Tables[0];
                            gatheringDetailReport.TableName = "GatheringReport";
                            dsAll.Tables.Add(gatheringDetailReport.Copy());
                        }
                    }
                    //上传到后台系统
                    if (IsUpLoadToBackSys)
                    {
                        // SyncDateTime runs before WriteXml so any server-time correction is in
                        // the serialized data. The whole DataSet travels as base64 of its XML in
                        // the dataset attribute, with account, store, exchange, numeric mode and
                        // UI culture. The encrypted request uses a 15-minute timeout, 900000 ms.
                        CursorHelper.SetCursorWaiting();
                        SyncDateTime(transaction, dsAll);
                        MemoryStream mem = new MemoryStream();
                        dsAll.WriteXml(mem);
                        byte[] myData = mem.ToArray();
                        xml = Convert.ToBase64String(myData);
                        string xmlString = " <data><Filter>"
                                  + "<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"" + 1 + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"dataset\" Expression=\"=\" LMark=\"\" Value=\"" + xml + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"AccountID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("AccountId") + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("StoreId") + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"ExchangeID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("ExchangeID") + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"OperationType\" Expression=\"=\" LMark=\"\" Value=\"" + mode.ToString("D") + "\" RMark=\"\"/>"
                                  + "<MyFilter Field=\"Language\" " +
                                  " Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>"
                                  + "</Filter></data>";
                        xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
                        WSOnline wsOnline = new WSOnline();
                        wsOnline.Timeout = 15 * 60 * 1000;
                        string uploadResult = wsOnline.GetResult("OweCustomer", xmlString);
                        // An empty reply counts as success; only a decoded Error text stops with a
                        // warning and false.
                        if (!string.IsNullOrEmpty(uploadResult))
                        {
                            string errorString = HaveError(uploadResult);
                            if (!string.IsNullOrEmpty(errorString))
                            {
                                CursorHelper.RestoreCursor();
                                Logger.WriteLine(string.Format("管理端错误提示:{0}", errorString));
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0005 + errorString);
                                return false;
                            }
                        }
                    }//end upload

                }
                catch (Exception ex)
                {
                    // Both catch blocks show the message, restore the cursor and return false. Any
                    // SQL already run in the transaction is left for the caller to commit or roll
                    // back.
                    Logger.WriteLine(ex.Message);
                    RetailMessageBox.ShowException(UFIDA_Retail_Business_Common.RES_STR_INFO_0002 + ex.Message);
                    CursorHelper.RestoreCursor();
                    return false;
                }
            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowException(UFIDA_Retail_Business_Common.RES_STR_INFO_0002 + ex.Message);
                CursorHelper.RestoreCursor();
                return false;
            }
            CursorHelper.RestoreCursor();
            return true;
        }


        /// <summary>
        /// 实施判断统一调用此方法处理挂账
        /// </summary>
        /// <param name="transaction"></param>
        /// <param name="dsAll"></param>
        /// <param name="backType"></param>
        /// <returns></returns>
        public static bool DoUpdateOweRelations(IDbTransaction transaction, DataSet dsAll, int backType,OweRelationMode mode,ref string message)
        {
            // Unlike UpdateOweRelations, this method checks no customer, license or parameter and
            // does not reshape the DataSet. It always syncs dates and uploads, and it reports
            // problems through message instead of a dialog.
            bool flag = true;
            try
            {
                CursorHelper.SetCursorWaiting();
                SyncDateTime(transaction, dsAll);
                MemoryStream mem = new MemoryStream();
                dsAll.WriteXml(mem);
                byte[] myData = mem.ToArray();
                string xml = Convert.ToBase64String(myData);

                string serialXml=string.Empty;
                string snXml=string.Empty;
                // Serial-number XML is carried in the DataSet's ExtendedProperties under two keys,
                // and an absent key sends an empty value. Both values go into the filter as they
                // are, beside BackType, which UpdateOweRelations does not send.
                if (dsAll.ExtendedProperties.ContainsKey("retailSerialNoXml"))
                {
                    serialXml = dsAll.ExtendedProperties["retailSerialNoXml"].ToString();
                }
                if (dsAll.ExtendedProperties.ContainsKey("gatheringSerialNoXml"))
                {
                    snXml = dsAll.ExtendedProperties["gatheringSerialNoXml"].ToString();
                }

                string xmlString = " <data><Filter>"
                                    + "<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"" + 1 + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"dataset\" Expression=\"=\" LMark=\"\" Value=\"" + xml + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"AccountID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("AccountId") + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("StoreId") + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"ExchangeID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("ExchangeID") + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"OperationType\" Expression=\"=\" LMark=\"\" Value=\"" + mode.ToString("D") + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"BackType\" Expression=\"=\" LMark=\"\" Value=\"" + backType + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"retailSerialNoXml\" Expression=\"=\" LMark=\"\" Value=\"" + serialXml + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"gatheringSerialNoXml\" Expression=\"=\" LMark=\"\" Value=\"" + snXml + "\" RMark=\"\"/>"
                                    + "<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>"
                                  + "</Filter></data>";
                xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
                WSOnline wsOnline = new WSOnline();
                wsOnline.Timeout = 15 * 60 * 1000;
                string result = wsOnline.GetResult("OweCustomer", xmlString);
                if (!string.IsNullOrEmpty(result))
                {
                    string errorString = HaveError(result);
                    if (!string.IsNullOrEmpty(errorString))
                    {
                        CursorHelper.RestoreCursor();
                        Logger.WriteLine(string.Format("管理端错误提示:{0}", errorString));
                        // RES_STR_INFO_0004 is used as a format string here, with the server error
                        // as its argument.
                        message = string.Format(UFIDA_Retail_Business_Common.RES_STR_INFO_0004, errorString);
                        return false;
                    }
                    else
                    {
                        // A successful reply may hold a ResultSet node: base64 UTF-8 XML whose SN
                        // elements pair a gift-token code (fchrSN) with a server ID (GTID). Each
                        // pair with a non-empty GTID becomes one UPDATE of
                        // GatheringVouchGiftTokendetail, and all run as one batch inside the
                        // transaction. An SN with GTID but no fchrSN throws into the catch.
                        string  snString = "";//礼券返回的序列号
                        XmlDocument xmlSNXml = new XmlDocument();
                        xmlSNXml.LoadXml(result);
                        XmlElement snRoot = xmlSNXml.DocumentElement;
                        XmlNode snNode = snRoot.SelectSingleNode("ResultSet");
                        if (snNode != null)
                        {
                            byte[] vByte = System.Convert.FromBase64String(snNode.InnerText);
                            string vString = System.Text.Encoding.UTF8.GetString(vByte);

                            XmlDocument xmlSNRelationXml = new XmlDocument();
                            xmlSNRelationXml.LoadXml(vString);

                            XmlNodeList relationList = xmlSNRelationXml.DocumentElement.SelectNodes("SN");
                            foreach (XmlNode relation in relationList)
                            {
                                if (relation.Attributes["GTID"] != null && relation.Attributes["GTID"].Value.Length > 0)
                                    snString += string.Format(" UPDATE GatheringVouchGiftTokendetail SET fchrGiftTokenID ='{0}' WHERE fchrGiftTokenCode='{1}'",
                                        relation.Attributes["GTID"].Value.Replace("'", "''"), relation.Attributes["fchrSN"].Value.Replace("'", "''"));
                            }
                        }

                        if (snString.Length > 0)
                            SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, snString);
                        xmlSNXml = null;
                    }
                }
                else
                {
                    // An empty reply sets message to that empty or null value and still returns
                    // true.
                    message = result;
                }

            }
            catch (Exception ex)
            {
                // Network and SOAP failures get a separate save-error text, and any other
                // exception uses RES_STR_INFO_0002 as a format. Every exception path restores the
                // cursor, logs and returns false.
                CursorHelper.RestoreCursor();
                if (ex is WebException || ex is SoapException)
                {
                    message = string.Format("网络错误消息头\u0007单据保存出错:{0}", ex.Message);
                }
                else
                {
                    message = string.Format(UFIDA_Retail_Business_Common.RES_STR_INFO_0002, ex.Message);
                }               
                Logger.WriteLine("BusinessHelper.DoUpdateOweRelations异常，错误：" + ex.Message);
                flag = false;
            }
            return flag;
        }

        /// <summary>
        /// 获得BS返回的xml
        /// </summary>
        /// <param name="handleName"></param>
        /// <param name="xmlString"></param>
        /// <returns></returns>
        public static string GetResultOnLine(string handleName, string xmlString, ref string errorString)
        {
            // A missing handler or request returns null with a resource error text. Otherwise the
            // request is encrypted and sent with WSOnline's default timeout. On a non-empty reply
            // errorString is set, empty when there is no error, and the root text is decoded as
            // base64 UTF-8. On an empty reply errorString keeps the caller's value and the empty
            // reply is returned.
            if (string.IsNullOrEmpty(handleName) || string.IsNullOrEmpty(xmlString))
            {
                errorString = UFIDA_Retail_Business_Common.RES_STR_INFO_0006;
                return null;
            }
            string result = "";
            xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
            WSOnline wsOnline = new WSOnline();
            result = wsOnline.GetResult(handleName, xmlString);
            if (!string.IsNullOrEmpty(result))
            {
                errorString = HaveError(result);
                result = GetResult(result);
            }
            return result;
        }
        /// <summary>
        /// 返回是否有错误
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public static string HaveError(string text)
        {
            // Only a direct child of the root named Error is examined, and its text is base64 of
            // UTF-8: a node holding b2s= yields ok. Invalid XML or base64 throws to the caller,
            // and an empty return means no error.
            string strError = "";
            XmlDocument xmlData = new XmlDocument();
            xmlData.LoadXml(text);
            XmlElement xmlRoot = xmlData.DocumentElement;
            XmlNode xmlNode = xmlRoot.SelectSingleNode("Error");
            if (xmlNode != null)
            {
                byte[] vByte = System.Convert.FromBase64String(xmlNode.InnerText);
                strError = System.Text.Encoding.UTF8.GetString(vByte);
            }
            xmlData = null;
            return strError;
        }
        
        /// <summary>
        /// 根据xml文档中指定的XmlString获得返回的值
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        private static string GetResult(string text)
        {
            // InnerText of the root joins the text of all its descendants, so the reply is read as
            // one base64 payload. A root without text decodes to an empty string.
            string strValue = "";
            XmlDocument xmlData = new XmlDocument();
            xmlData.LoadXml(text);
            XmlElement xmlRoot = xmlData.DocumentElement;
            if (xmlRoot != null)
            {
                byte[] vByte = System.Convert.FromBase64String(xmlRoot.InnerText);
                strValue = System.Text.Encoding.UTF8.GetString(vByte);
            }
            return strValue;
        }
        /// <summary>
        /// 判断系统是否联机
        /// </summary>
        /// <returns></returns>
        public static bool IsBackSystemOnLine()
        {
            // Runs the same reachability test as IsConnecttion, with the same settings and
            // defaults, and likewise answers false on any exception.
            bool returnValue = false;
            try
            {
                string WebServerAddress = string.Format("http://{0}:{1}", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));
                bool EnableProxy = false;

                if (SysPara.GetSysPara("EnableProxy") != null)
                {
                    EnableProxy = (bool)SysPara.GetSysPara("EnableProxy");
                }
                string ProxyDomain = "";
                string ProxyUser = "";
                string ProxyPwd = "";
                if (SysPara.GetSysPara("ProxyDomain") != null)
                {
                    ProxyDomain = (string)SysPara.GetSysPara("ProxyDomain");
                }
                if (SysPara.GetSysPara("ProxyUser") != null)
                {
                    ProxyUser = (string)SysPara.GetSysPara("ProxyUser");
                }
                if (SysPara.GetSysPara("ProxyPwd") != null)
                {
                    ProxyPwd = (string)SysPara.GetSysPara("ProxyPwd");
                }
                returnValue = Tools.TestWebConnnection(WebServerAddress, EnableProxy, ProxyUser, ProxyPwd, ProxyDomain);
            }
            catch
            {
            }

            return returnValue;
        }
        /// <summary>
        /// 已商品的行数有几个
        /// </summary>
        /// <param name="dtDetail">商品明细表</param>
        /// <returns></returns>
        public static  int GetTableRowsCount(DataTable dtDetail)
        {

            // GetChanges with these three states copies every row that is not Deleted or Detached,
            // so five rows with one deleted give 4. GetChanges returns null when no row qualifies,
            // which is counted as 0.
            DataTable table = dtDetail.GetChanges(DataRowState.Unchanged | DataRowState.Added | DataRowState.Modified);
            return table == null ? 0 : table.Rows.Count;
        }

        /// <summary>
        /// 获得出库的货位 调用视图viewokword  viewbackword
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="strVouchType">出入库类型</param>
        /// <returns></returns>
        public static string GetPositionID(string fchrItemID, string strVouchType)
        {
            // The voucher type must be InVouch or OutVouch exactly, case included. Any other
            // value, null included, gives an empty string without a query. Each branch asks
            // f_GetPosID or f_GetOutPosID for the item, sending a null item ID as empty.
            if (strVouchType == "InVouch")
            {
                StringBuilder strTemp = new StringBuilder();
                strTemp.AppendFormat("select dbo.f_GetPosID('{0}')", (fchrItemID ?? "").Replace("'", "''"));
                object objectTmp;
                objectTmp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTemp.ToString());

                return Tools.GetStringColumnValue(objectTmp);
            }

            else if (strVouchType == "OutVouch")
            {
                StringBuilder strTemp = new StringBuilder();
                strTemp.AppendFormat("select dbo.f_GetOutPosID('{0}')", (fchrItemID ?? "").Replace("'", "''"));
                object objectTmp;
                objectTmp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTemp.ToString());

                return Tools.GetStringColumnValue(objectTmp);
            }

            return "";
        }

        /// <summary>
        /// 返回货位名称
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="strVouchType"></param>
        /// <returns></returns>
        public static string GetPositionName(string fchrItemID, string strVouchType)
        {
            // Compares case-insensitively through ToUpper, so invouch also matches. Unlike
            // GetPositionID, strVouchType must not be null here.
            if (strVouchType.ToUpper() == "INVOUCH")
            {
                StringBuilder strTemp = new StringBuilder();
                strTemp.AppendFormat("select dbo.f_GetPosName('{0}')", (fchrItemID ?? "").Replace("'", "''"));
                object objectTmp;
                objectTmp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTemp.ToString());

                return Tools.GetStringColumnValue(objectTmp);
            }
            else if (strVouchType.ToUpper() == "OUTVOUCH")
            {
                StringBuilder strTemp = new StringBuilder();
                strTemp.AppendFormat("select dbo.f_GetOutPosName('{0}')", (fchrItemID ?? "").Replace("'", "''"));
                object objectTmp;
                objectTmp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTemp.ToString());

                return Tools.GetStringColumnValue(objectTmp);
            }
            return "";
        }

        /// <summary>
        /// 根据货位ID返回货位名称
        /// </summary>
        /// <param name="fchrPosID"></param>
        /// <returns></returns>
        public static string GetPositionNameByPosID(string fchrPosID)
        {
            // An empty ID returns an empty string without a query. Otherwise the result is the
            // matching Position row's name, with a missing row converted by
            // Tools.GetStringColumnValue.
            if (string.IsNullOrEmpty(fchrPosID))
            {
                return string.Empty;
            }
            string strTemp = string.Format("SELECT fchrPosName FROM Position WHERE fchrPosID='{0}'", fchrPosID.Replace("'", "''"));
            object objectTmp;
            objectTmp = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strTemp);
            return Tools.GetStringColumnValue(objectTmp);
        }

        /// <summary>
        /// Builds an AND filter describing the row's item variant for GetUseQuantity. Only columns
        /// present in the row's table contribute: non-empty fchrFree1 to fchrFree10, batch code,
        /// position and production date. fchrFree1 Red, batch B1 and no position give And
        /// fchrFree1='Red' And IsNull(fchrBatchCode,'')='B1' AND fchrPosID IS NULL. A table with
        /// none of these columns gives an empty filter.
        /// </summary>
        private static string GetItemInfo(DataRow dr)
        {
            StringBuilder sbTemp = new StringBuilder();

            string strFree;
            for (int i = 1; i <= 10; i++)
            {
                if (dr.Table.Columns.Contains("fchrFree" + i))
                {
                    strFree = Tools.GetStringColumnValue(dr["fchrFree" + i]);
                    if (!strFree.Equals(""))
                    {
                        sbTemp.Append(" And");
                        // Free-item values have single quotes removed rather than doubled, so
                        // O'Neil is matched as ONeil.
                        sbTemp.AppendFormat(" fchrFree{0}='{1}' ", i.ToString(), strFree.Replace("'", ""));
                    }
                }
            }

            if (dr.Table.Columns.Contains("fchrBatchCode"))//批号
            {
                // An empty batch code matches both NULL and empty stored codes through IsNull.
                sbTemp.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}' ", Tools.GetStringColumnValue(dr["fchrBatchCode"]).Replace("'", "''"));
            }
            if (dr.Table.Columns.Contains("fchrPosID"))//货位
            {
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrPosID"])))
                {
                    sbTemp.Append(" AND fchrPosID IS NULL ");
                }
                else
                {
                    sbTemp.AppendFormat(" AND fchrPosID ='{0}' ", Convert.ToString(dr["fchrPosID"]).Replace("'", "''"));
                }
            }
            if (dr.Table.Columns.Contains("fdtmProduceDate"))//生产日期
            {

                // Dates are compared on the first ten characters of style 121, yyyy-mm-dd, so the
                // time of day is ignored. An empty date matches a NULL or empty stored date.
                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fdtmProduceDate"])))
                {
                    sbTemp.Append(" AND ISNULL(fdtmProduceDate ,'')='' ");
                }
                else
                {
                    sbTemp.AppendFormat(" AND IsNull(convert(varchar(10),fdtmProduceDate,121) ,'')=convert(varchar(10),cast ('{0}' as datetime),121) ", Convert.ToString(dr["fdtmProduceDate"]).Replace("'", "''"));
                }
            }

            return sbTemp.ToString();
        }

        /// <summary>
        /// 获得商品的销售量
        /// </summary>
        /// <param name="dr"></param>
        /// <returns></returns>
        public static double GetUseQuantity(DataRow dr)
        {
            // Returns 0 for a null row, a table without flotUseQuantity, or an empty item ID. The
            // column only gates the call and its value is never read. Otherwise the row's variant
            // filter from GetItemInfo narrows the sum.
            if (dr == null)
            {
                return 0;
            }
            if (!dr.Table.Columns.Contains("flotUseQuantity"))
            {
                return 0;
            }
            string id = Tools.GetStringColumnValue(dr["fchrItemID"]);
            if (string.IsNullOrEmpty(id))
            {
                return 0;
            }
            return GetUseQuantity(id, GetItemInfo(dr));
        }

        /// <summary>
        /// 获得商品的可用量
        /// </summary>
        /// <param name="dr"></param>
        /// <returns></returns>
        public static double GetStockQuantity(DataRow dr)
        {
            // Applies the same guards as GetUseQuantity(DataRow), but gated on the
            // flotStockQuantity column instead.
            if (dr == null)
            {
                return 0;
            }
            if (!dr.Table.Columns.Contains("flotStockQuantity"))
            {
                return 0;
            }
            string id = Tools.GetStringColumnValue(dr["fchrItemID"]);
            if (string.IsNullOrEmpty(id))
            {
                return 0;
            }
            return GetUseQuantity(id, GetItemInfo(dr));
        }

        /// <summary>
        /// 根据总部 仓库的id 生成一个门店的id
        /// 总部：0001   门店：00000001
        /// </summary>
        /// <param name="strWarehouseID">总部库房ID</param>
        /// <returns></returns>
        public static string ConvertStoreID2RMID(string strWarehouseID)
        {
            try
            {
                // Only a 36-character ID, the length of a hyphenated GUID string, is converted;
                // anything else gives an empty string.
                if (string.IsNullOrEmpty(strWarehouseID)
                    || strWarehouseID.Length != 36)
                {
                    return string.Empty;
                }

                // 总部 "0001" -> 门店   "00000001"

                string strWarehouseIDConvert = strWarehouseID.Substring(0, 2)
                    + "0000" + strWarehouseID.Substring(6);

                // Characters 2 to 5 become four zeros and the rest is kept, so the length stays
                // 36: ab12cdef-... becomes ab0000ef-....
                return strWarehouseIDConvert;
            }
            catch (System.Exception exp)
            {
                Logger.WriteLine("UFIDA.Retail.Business.Common.ConvertStoreID2RMID:" + exp.Message);
            }

            return string.Empty;
        }
        /// <summary>
        /// HandleEvent.FindControl(name, InitFormClass.MainForm) of the template screen that calls the two
        /// checks below. The screens' assembly (UFIDA.Retail.Components) references this one, so its types
        /// (ExternalMethodCallArgs, HandleEvent, IValueControl, ExUltraGrid) are reached at run time.
        /// </summary>
        private static Control FindTemplateControl(string controlName, dynamic args)
        {
            // FindControl is looked up by reflection on the runtime type of args.HandleEvent, with
            // a string and Form signature. It is invoked with a null target, so it must be static.
            // If no such method exists, findControl is null and the Invoke throws.
            object handleEvent = args.HandleEvent;
            System.Reflection.MethodInfo findControl = handleEvent.GetType().GetMethod("FindControl", new Type[] { typeof(string), typeof(Form) });
            return (Control)findControl.Invoke(null, new object[] { controlName, (Form)args.HandleEvent.InitFormClass.MainForm });
        }

        /// <summary>
        /// 检查是否能够修改
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckReportCanModify(object sender, dynamic args)
        {
            // With no such control or an empty value there is nothing to check, and the change is
            // allowed. The control's value serves both as a RetailReport ID and as a RetailVouch
            // ID.
            Control control = FindTemplateControl("fchrRetailReportID", args);
            if (control != null && ((dynamic)control).ControlValue.Length > 0)
            {
                // One batch returns two result sets: first the report's code, source, state and
                // presell style, then the voucher's source, state and style. Columns are read by
                // position, so the order inside each SELECT matters.
                DataSet dsResult = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, " " +
                    "SELECT ISNULL(fchrCode,''),ISNULL(ftinSource,0),ISNULL(ftinState,0),ISNULL(fintPresellStyle,0) FROM RetailReport WITH(NOLOCK) WHERE fchrRetailReportID='" +
                    ((dynamic)control).ControlValue.Replace("'", "''") + "';" +
                    "SELECT ISNULL(ftinSource,0), ISNULL(ftinState,0),ISNULL(fintPresellStyle,0) FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + ((dynamic)control).ControlValue.Replace("'", "''") + "'");
                // A missing report stops with RES_STR_INFO_0001. When a voucher row exists, its
                // state and presell style replace the report's, and the change is allowed only for
                // state 1 with a presell style other than 1. When no voucher exists, this check is
                // skipped.
                if (dsResult != null && dsResult.Tables.Count > 1 && dsResult.Tables[0].Rows.Count > 0)
                {
                    if (dsResult.Tables[1].Rows.Count > 0)
                    {
                        int ftinSource = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][1]);
                        int ftinState = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][2]);
                        int fintPresellStyle = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][3]);
                        if (dsResult.Tables[1].Rows.Count > 0)
                        {
                            ftinState = Tools.GetIntColumnValue(dsResult.Tables[1].Rows[0][1]);
                            fintPresellStyle = Tools.GetIntColumnValue(dsResult.Tables[1].Rows[0][2]);
                        }
                        if (ftinState != 1 || fintPresellStyle == 1)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0033);
                            return false;
                        }
                    }
                    // A voucher whose code starts with TH and that has a fchrCoRetailVouchID is
                    // refused with RES_STR_INFO_0036.
                    string strSql = "select fchrCoRetailVouchID from retailVouch where fchrCode like 'TH%' and fchrRetailVouchID='" + ((dynamic)control).ControlValue.Replace("'", "''") + "'";
                    DataTable dtVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (dtVouch != null && dtVouch.Rows.Count > 0)
                    {
                        if (dtVouch.Rows[0][0] != DBNull.Value)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0036);
                            return false;
                        }
                    }
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0001);
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 检查是否能修改序列号
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckReportCanModifySN(object sender, dynamic args)
        {
            Control control = FindTemplateControl("fchrRetailReportID", args);
            if (control != null && ((dynamic)control).ControlValue.Length > 0)
            {
                // The current row is read from the grid DataSet's detail table by CurrentRowIndex.
                // So the grid's DataSource must be a DataSet containing
                // ApplicationConstraints.DetailTableName, and the index must be in range. An item
                // that is both a stored-value card and serial-tracked is refused before the
                // database is read.
                dynamic myGrid = args.HandleEvent.InitFormClass.DGrid;
                DataSet dsAll = myGrid.DataSource as DataSet;
                DataTable dtDetail = dsAll.Tables[ApplicationConstraints.DetailTableName];
                DataRow dr = dtDetail.Rows[myGrid.CurrentRowIndex];

                if (Tools.GetBoolColumnValue(dr["fbitIsStoredCard"]) && Tools.GetBoolColumnValue(dr["fbitSerialNo"]))
                {
                    RetailMessageBox.ShowExclamation(string.Format("序列号储值卡商品【{0}】不允许修改序列号！", Tools.GetStringColumnValue(dr["fchrItemName"])));
                    return false;
                }

                // Here the voucher SELECT orders its columns state, style, source, unlike
                // CheckReportCanModify, so the indexes read below differ.
                DataSet dsResult = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, " " +
                    "SELECT ISNULL(fchrCode,''),ISNULL(ftinSource,0),ISNULL(ftinState,0),ISNULL(fintPresellStyle,0) FROM RetailReport WITH(NOLOCK) WHERE fchrRetailReportID='" +
                    ((dynamic)control).ControlValue.Replace("'", "''") + "';" +
                    "SELECT ISNULL(ftinState,0),ISNULL(fintPresellStyle,0),ISNULL(ftinSource,0) FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + ((dynamic)control).ControlValue.Replace("'", "''") + "'");
                if (dsResult != null && dsResult.Tables.Count > 1 && dsResult.Tables[0].Rows.Count > 0)
                {
                    string strCode = Tools.GetStringColumnValue(dsResult.Tables[0].Rows[0][0]);
                    int ftinSource = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][1]);
                    int ftinState = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][2]);
                    int fintPresellStyle = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][3]);
                    // A report code starting with R is refused first. The source always comes from
                    // the report, while state and style come from the voucher when one exists.
                    if (strCode.StartsWith("R"))
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0007);
                        return false;
                    }
                    if (dsResult.Tables[1].Rows.Count > 0)
                    {
                        ftinState = Tools.GetIntColumnValue(dsResult.Tables[1].Rows[0][0]);
                        fintPresellStyle = Tools.GetIntColumnValue(dsResult.Tables[1].Rows[0][1]);
                    }
                    // Source 1 with state 0 is tested before the general state rule so that it
                    // gets its own message. Source 1 with state 0 gives 0008, source 0 with state
                    // 0 gives 0035, and state 1 with style 0 moves on to the TH check.
                    if (ftinSource == 1 && ftinState == 0)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0008);
                        return false;
                    }
                    if (ftinState != 1 || fintPresellStyle == 1)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0035);
                        return false;
                    }
                    string strSql = "select fchrCoRetailVouchID from retailVouch where fchrCode like 'TH%' and fchrRetailVouchID='" + ((dynamic)control).ControlValue.Replace("'", "''") + "'";
                    DataTable dtVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (dtVouch != null && dtVouch.Rows.Count > 0)
                    {
                        if (dtVouch.Rows[0][0] != DBNull.Value)
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0037);
                            return false;
                        }
                    }
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_Business_Common.RES_STR_INFO_0001);
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 营业日期：登录日期（当前时刻）
        /// </summary>
        public static DateTime GetOperateDate()
        {
            return Tools.CreateBillDate();
        }

        /// <summary>
        /// 修改单据日期是否超过盘结日期
        /// </summary>
        /// <param name="billDate"></param>
        /// <param name="checkSetoutDate"></param>
        /// <returns></returns>
        public static bool BillDateCompareToCheckSetoutDate(string billDate, ref DateTime checkSetoutDate)
        {
            bool flag = false;
            try
            {
                // With VouchDateBeyondCheckDate off, every date passes and checkSetoutDate is left
                // as the caller passed it.
                if (!SysPara.GetBoolean("VouchDateBeyondCheckDate"))
                {
                    return true;
                }
                //不能晚于上上次或者开机时间
                DateTime changeDate = Tools.GetDateTime(billDate);              
             
                //上上次或者开机时间
                checkSetoutDate = SysPara.GetDateTime("LastDeleteCheckSetOutDate");

                //如果盘结表中比上者记录大，取盘结表时间
                string strSql = "SELECT MAX(fdtmDATE) FROM CheckSetout";
                // The boundary is the later of LastDeleteCheckSetOutDate and the newest
                // CheckSetout date. MAX over an empty table gives DBNull, which keeps the
                // parameter value. checkSetoutDate hands that boundary back to the caller.
                Object heightDate = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                if (heightDate != null)
                {
                    if (heightDate.GetType()!=typeof(DBNull))
                    {
                        if (Convert.ToDateTime(heightDate).CompareTo(checkSetoutDate) > 0 )
                        {
                            checkSetoutDate = Convert.ToDateTime(heightDate);
                        }
                    }
                }

                // The bill date may equal the boundary: with a boundary of 10:00, a bill at 10:00
                // passes and one at 09:59 fails. Any exception is logged and gives false.
                if (changeDate.CompareTo(checkSetoutDate) >= 0)
                {
                    flag = true;
                }                
            }
            catch (Exception e)
            {
                Logger.WriteLine("BusinessHelper.BillDateCompareToCheckSetoutDate:" + e.Message);
                flag = false;
            }
            return flag;
        }


        /// <summary>
        /// 设置语言包
        /// </summary>
        public static void SetUICultureInfo()
        {
            try
            {
                // Reads UICultureName from the executable's own config file, not from the system
                // parameters. It sets only the calling thread's UI culture, so other threads keep
                // theirs. A missing key leaves the culture unchanged, and an unknown culture name
                // or a config error is swallowed.
                Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                KeyValueConfigurationElement kv = config.AppSettings.Settings["UICultureName"];
                if (kv != null)
                {
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(kv.Value);
                }
            }
            catch
            {
            }
        }
    }
}
