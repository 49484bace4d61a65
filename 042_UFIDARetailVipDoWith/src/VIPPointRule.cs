/*
 * Works out the member points a retail sale earns and records them, reading the sale, its member,
 * the point rules and the payments from SQL Server and writing the result through stored
 * procedures. The PointDispose and CardPointDispose entry points first branch on a bill-state
 * code, may fill a birthday state through FillVIPInfoByRetailVouchID, and use IsAllBackItem to
 * detect a full return of an earlier sale. Otherwise they run a procedure whose result set feeds
 * ComputePoint. ComputePoint builds MDLVIPPointRule objects with VIPPointRuleList and applies them
 * in list order, each rule taking the rows that no earlier rule matched. Each rule turns a money
 * total into whole steps of points, scaled by date-based PointMultiple factors. After the write,
 * the instance fields hold the sale's member, card, code, date and signed point for callers to
 * read through the properties.
 */
using System;
using System.Data;
using UFIDA.Retail.Utility;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Text;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// 会员积分消费规则
    /// </summary>
    public class VIPPointRule
    {
        #region 变量、属性
        /// <summary>
        /// Signed point of the last sale this instance handled: it is read back as ftinPoint, which
        /// is the computed point negated when the sale's fbitNegative is 1. The public setter lets
        /// callers overwrite it.
        /// </summary>
        private double iCurrentPoint;

        /// <summary>
        /// Member ID of the sale, filled from fchrVipConsumerID by whichever dispose call last
        /// found the sale row.
        /// </summary>
        private string strVipID;

        private string strVipCardCode;

        /// <summary>
        /// Copy of the sale's fbitNegative flag, read back only after the full point calculation
        /// path has written its result.
        /// </summary>
        private bool isNegative;

        private string strRetailVouchCode;

        /// <summary>
        /// Holds the sale's flotMoneySum column, read back after the point write.
        /// </summary>
        private double dlGatheringMoney;

        /// <summary>
        /// Stays null until a dispose call finds the sale row. Each branch then parses fdtmDate and
        /// formats it with a 24-hour clock.
        /// </summary>
        private string strLastConsumerTime;//最后消费时间（yyyy-mm-dd HH:MM:SS）
        private string strVIPCardClassID ;

        /// <summary>
        /// Set by ComputePoint when the sale's main row has a non-empty fchrOweCustID. With a rule
        /// whose fintObject is 1 it makes ComputePoint earn nothing.
        /// </summary>
        private bool isOweSale;


        /// <summary>
        /// Read and written by callers. Inside this class only the full calculation path sets it,
        /// from the read-back query.
        /// </summary>
        public double CurrentPoint
        {
            get { return this.iCurrentPoint; }
            set { this.iCurrentPoint = value; }
        }

        /// <summary>
        /// Returns strVipID, which stays null until a dispose call finds the sale.
        /// </summary>
        public string VipConsumerID
        {
            get { return this.strVipID; }
        }

        public string VipCardCode
        {
            get { return this.strVipCardCode; }
        }

        /// <summary>
        /// Reflects fbitNegative of the last sale read back, and is false before any read.
        /// </summary>
        public bool IsNegative
        {
            get { return this.isNegative; }
        }

        public string RetailVouchCode
        {
            get { return strRetailVouchCode; }
        }

        public double GatheringMoney
        {
            get { return dlGatheringMoney; }
        }

        public string LastConsumerTime
        {
            get
            {
                return strLastConsumerTime;
            }
        }

        public string VIPCardClassID
        {
            get
            {
                return this.strVIPCardClassID;
            }
        }

        #endregion

        /// <summary>
        /// Every field is filled by a dispose call, so a new instance starts with null strings,
        /// zero numbers and false flags.
        /// </summary>
        public VIPPointRule() { }

        /// <summary>
        /// SQL字符串值转义
        /// </summary>
        private static string SqlEscape(string value)
        {
            // Doubles each single quote so the value can sit inside a quoted SQL literal; for
            // example ab'c becomes ab''c. Null passes through as null.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 销售单是否为全退货
        /// </summary>
        /// <param name="strRetailVouchID"></param>
        /// <returns></returns>
        private bool IsAllBackItem(string strRetailVouchID,ref double currentPoint)
        {
            // Starts true, so a null or empty voucher ID skips every query, reports a full return
            // and leaves currentPoint as the caller passed it.
            bool flag = true;
            if (!string.IsNullOrEmpty(strRetailVouchID))
            {
                string sql = "";

                DataTable dtOriginalItems = null;
                DataTable dtRefundItems = null;

                double quantitySum = 0;
                double refundQuantitySum = 0;

                //取得原单数量
                sql = "select fchrItemID ,flotQuantity,fchrCoRetailDetailID from RetailVouchDetail with(nolock) where fchrRetailVouchID = (SELECT fchrCoRetailVouchID FROM RetailVouch with(nolock)  WHERE fchrRetailVouchID='{0}') And fchrCoRetailDetailID is null";
                // Original lines are the rows of the sale named by this voucher's
                // fchrCoRetailVouchID that do not themselves point at another detail line.
                dtOriginalItems = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(sql, SqlEscape(strRetailVouchID)));

                // No original lines, which includes a voucher that links to no earlier sale, means
                // this is not a full return, and currentPoint stays untouched.
                if (dtOriginalItems == null || dtOriginalItems.Rows.Count == 0)
                {
                    return false;
                }

                quantitySum = Tools.GetDblColumnValue(dtOriginalItems.Compute("SUM(flotQuantity)", ""));

                //取得退货单数量
                sql = "";
                // Return lines are this voucher's own rows that reference an original detail line
                // through fchrCoRetailDetailID.
                sql = "select fchrItemID ,flotQuantity,fchrCoRetailDetailID from RetailVouchDetail with(nolock)  where fchrRetailVouchID = '{0}' And fchrCoRetailDetailID is not null";
                dtRefundItems = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(sql, SqlEscape(strRetailVouchID)));

                // Only totals are compared, not item by item. For example, an original of 2 + 1
                // against returns of 3 (kept as -3 on the return) counts as a full return.
                refundQuantitySum = Tools.GetDblColumnValue( dtRefundItems.Compute("SUM(flotQuantity)", ""));

                // On a mismatch currentPoint keeps the caller's value. The comparison uses exact
                // double equality, so fractional quantities must add up exactly.
                if (quantitySum != Math.Abs(refundQuantitySum))
                {
                    flag = false;
                }
                else
                {
                    // On a full return the point stored on the linked original sale is passed
                    // back, and ISNULL turns a missing point into 0.
                    sql = string.Format("select ISNULL(flotCurrentPoint,0) from RetailVouch with(nolock) where fchrRetailVouchID = (SELECT fchrCoRetailVouchID FROM RetailVouch with(nolock)  WHERE fchrRetailVouchID='{0}')", SqlEscape(strRetailVouchID));
                    object objCurrentPoint = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                    currentPoint = Tools.GetDblColumnValue(objCurrentPoint);
                }
            }
            return flag;
        }
        
        /// <summary>
        /// Defaults isSaveCardDeposit to false and the given point to 0. When omitted, pointBalance
        /// is -1 and reaches procVIPRetailPoint unchanged.
        /// </summary>
        public bool PointDispose(string fchrRetailVouchID, IDbTransaction transaction, int PresellBillState, ref bool IsSubsequent, double pointBalance = -1)
        {
            return PointDispose(fchrRetailVouchID, transaction, PresellBillState, ref IsSubsequent, pointBalance, false,0);
        }

        /// <summary>
        /// Same as the full overload with no given point, so only the rule calculation or the
        /// original sale's point is written.
        /// </summary>
        public bool PointDispose(string fchrRetailVouchID, IDbTransaction transaction, int PresellBillState, ref bool IsSubsequent, double pointBalance, bool isSaveCardDeposit)
        {
            return PointDispose(fchrRetailVouchID, transaction, PresellBillState, ref IsSubsequent, pointBalance, isSaveCardDeposit, 0);
        }

        /// <summary>
        /// Returns true unless a step fails, and sets IsSubsequent true only when an exception is
        /// caught here or in FillVIPInfoByRetailVouchID. States 3, 5 and 6 write nothing, 1 and 2
        /// only run the birthday lookup, 4 skips that lookup so the birth state stays 0, and any
        /// other value runs the full calculation and write inside the caller's transaction.
        /// </summary>
        public bool PointDispose(string fchrRetailVouchID, IDbTransaction transaction, int PresellBillState, ref bool IsSubsequent,
            double pointBalance, bool isSaveCardDeposit,double flotGivePoint)
        {
            bool flag = true;
            bool containRecharge = false;
            int intBirthState = 0;
            // States 3, 5 and 6 stop before any point work. For 5 and 6 the member, card, class,
            // code and date are still loaded so the properties are filled, while 3 leaves them as
            // they were.
            if (PresellBillState == 5 || PresellBillState == 6 || PresellBillState == 3)
            {
                if (PresellBillState == 5 || PresellBillState == 6)
                {
                    // This read uses the plain connection string rather than the caller's
                    // transaction.
                    DataTable objTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT fdtmDate, fchrCode, fchrVIPCardClassID,fchrVipConsumerID,fnarvipcardcode FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + SqlEscape(fchrRetailVouchID) + "'");
                    if (objTable != null && objTable.Rows.Count > 0)
                    {
                        strVipID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVipConsumerID"]);
                        strVipCardCode = Tools.GetStringColumnValue(objTable.Rows[0]["fnarvipcardcode"]);
                        strVIPCardClassID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVIPCardClassID"]);
                        strRetailVouchCode = Tools.GetStringColumnValue(objTable.Rows[0]["fchrCode"]);
                        strLastConsumerTime = Tools.GetDateTime(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmDate"])).ToString("yyyy-MM-dd HH:mm:ss");
                    }
                }
                return flag;
            }
            // For state 4, intBirthState keeps its initial 0, and that value later goes to
            // procVIPPointByRetailVouchID.
            if (PresellBillState != 4)
            {
                flag = FillVIPInfoByRetailVouchID(fchrRetailVouchID, transaction, ref intBirthState, ref IsSubsequent);
                // A failed birthday lookup returns false before any point is computed or written.
                if (!flag)
                {
                    return flag;
                }
            }

            // States 1 and 2 end here, after the lookup has possibly set IsSubsequent.
            if (PresellBillState == 1 || PresellBillState == 2)
            {
                return flag;
            }

            try
            {
                double point = 0.0;
                // On a full return, point already holds the original sale's point and the rule
                // calculation below is skipped, so that value (plus flotGivePoint) is what gets
                // written.
                bool isAllBackItem = IsAllBackItem(fchrRetailVouchID, ref point);
                //会员消费规则表积分计算

                StringBuilder sbParameter = new StringBuilder();
                DataSet dsPoint = null;
                if (!isAllBackItem)
                {
                    // An empty ID returns false without writing anything.
                    if (fchrRetailVouchID.Equals(""))
                    {
                        return false;
                    }
                    else
                    {  
                        // The birth state is passed as quoted text. The result set is read by
                        // table index: table 4 must have rows, table 0 holds the main rule, and
                        // ComputePoint reads the others.
                        sbParameter.AppendFormat("Exec [procVIPPointByRetailVouchID] @fchrRetailVouchID ='{0}',@fintBirthState='{1}'", SqlEscape(fchrRetailVouchID), intBirthState);
                        dsPoint = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sbParameter.ToString());
                        // No data set returns the current flag, still true here, with nothing
                        // written.
                        if (dsPoint == null)
                        {
                            return flag;
                        }
                        // An empty table 4 also returns before the write, so the sale gets no
                        // point record from this call.
                        if (dsPoint.Tables[4].Rows.Count == 0)
                        {
                            return flag;
                        }
                        if (dsPoint.Tables[0].Rows.Count != 0)
                        {
                            // fbitContainRecharge on the main rule decides whether a card deposit
                            // save earns rule points.
                            containRecharge = Tools.GetBoolColumnValue(dsPoint.Tables[0].Rows[0]["fbitContainRecharge"]);

                            // For a card deposit save under a rule without fbitContainRecharge,
                            // nothing is written when no points are given; when points are given,
                            // only those are written. For example, flotGivePoint 5 sets point to 0
                            // and the procedure receives 5. All other cases run the rule
                            // calculation.
                            if (isSaveCardDeposit && !containRecharge && flotGivePoint == 0)
                            {
                                return flag;
                            }
                            else if (isSaveCardDeposit && !containRecharge)
                            {
                                point = 0;
                            }
                            else
                            {
                                bool isErr = false;
                                // An isErr result makes the method return false but still lets it
                                // continue to the write below, using whatever ComputePoint
                                // returned.
                                point = ComputePoint(dsPoint, ref isErr, fchrRetailVouchID);
                                if (isErr == true)
                                {
                                    flag = false;
                                }
                                // Negative totals are clamped to 0 before the given points are
                                // added.
                                if (point < 0)
                                {
                                    point = 0;
                                }
                            }
                        }
                    }
                }
                // Setting Length to 0 empties the builder so it can hold the next statement.
                sbParameter.Length = 0;
                // Sends the rule point plus flotGivePoint, and pointBalance, on the caller's
                // transaction. For example, point 12 with flotGivePoint 3 sends 15, and the short
                // overload sends -1 as the balance.
                sbParameter.AppendFormat("Exec [procVIPRetailPoint] @fchrRetailVouchID ='{0}',@flotCurrentPoint={1},@flotPointBalance={2}", SqlEscape(fchrRetailVouchID),
                    point + flotGivePoint, pointBalance);
                dsPoint = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sbParameter.ToString());

                sbParameter.Length = 0;
                // The read-back signs the rule point alone: point 12 with fbitNegative 1 gives
                // ftinPoint -12, and with fbitNegative 0 it gives 12. Any other flag value leaves
                // the CASE NULL.
                sbParameter.AppendFormat("SELECT CASE WHEN fbitNegative=1 THEN -1*{0} WHEN fbitNegative=0 THEN {0} END AS ftinPoint,fchrVipConsumerID,fnarVipCardCode,fbitNegative,flotMoneySum AS flotGatheringMoney,fchrCode,fdtmDate,fchrVIPCardClassID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{1}'", point, SqlEscape(fchrRetailVouchID));

                // The read-back runs on the plain connection string rather than on the transaction
                // that made the write.
                DataTable objTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sbParameter.ToString());
                if (objTable != null && objTable.Rows.Count > 0)
                {
                    // Each property is refreshed from this one row; with no row they keep the
                    // values from earlier steps.
                    iCurrentPoint = Tools.GetDblColumnValue(objTable.Rows[0]["ftinPoint"]);
                    strVipID = objTable.Rows[0]["fchrVipConsumerID"].ToString();
                    strVipCardCode = objTable.Rows[0]["fnarVipCardCode"].ToString();
                    isNegative= Tools.GetBoolColumnValue(objTable.Rows[0]["fbitNegative"]);
                    dlGatheringMoney = Tools.GetDblColumnValue(objTable.Rows[0]["flotGatheringMoney"]);
                    strRetailVouchCode = Tools.GetStringColumnValue(objTable.Rows[0]["fchrCode"]);
                    strLastConsumerTime = Tools.GetDateTime(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmDate"])).ToString("yyyy-MM-dd HH:mm:ss");
                    strVIPCardClassID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVIPCardClassID"]);

                } 
            }
            catch (Exception ex)
            {             
                // Any failure in the calculation or the writes is logged and makes the method
                // return false with IsSubsequent true. A SqlException adds its ErrorCode to the
                // log text.
                flag = false;
                IsSubsequent = true;
                string strErrMsg = ex.Message;
                if (ex is System.Data.SqlClient.SqlException)
                    strErrMsg += "\n错误号码：" + (ex as System.Data.SqlClient.SqlException).ErrorCode.ToString();
                Logger.WriteLine(strErrMsg);
              }
           
            return flag;

        }

        /// <summary>
        /// Follows PointDispose with two differences. It never calls FillVIPInfoByRetailVouchID, so
        /// the point procedure always gets birth state 0 and states 1 and 2 return true without
        /// touching the database. It has no card deposit branch, so the rule calculation runs
        /// whenever table 0 has rows.
        /// </summary>
        public bool CardPointDispose(string fchrRetailVouchID, IDbTransaction transaction, int PresellBillState, ref bool IsSubsequent, double pointBalance, bool isSaveCardDeposit, double flotGivePoint)
        {
            bool flag = true;
            int intBirthState = 0;
            // Same early exits as PointDispose: states 5 and 6 fill the properties from the sale
            // row, and state 3 returns at once.
            if (PresellBillState == 5 || PresellBillState == 6 || PresellBillState == 3)
            {
                if (PresellBillState == 5 || PresellBillState == 6)
                {
                    DataTable objTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT fdtmDate, fchrCode, fchrVIPCardClassID,fchrVipConsumerID,fnarvipcardcode FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + SqlEscape(fchrRetailVouchID) + "'");
                    if (objTable != null && objTable.Rows.Count > 0)
                    {
                        strVipID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVipConsumerID"]);
                        strVipCardCode = Tools.GetStringColumnValue(objTable.Rows[0]["fnarvipcardcode"]);
                        strVIPCardClassID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVIPCardClassID"]);
                        strRetailVouchCode = Tools.GetStringColumnValue(objTable.Rows[0]["fchrCode"]);
                        strLastConsumerTime = Tools.GetDateTime(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmDate"])).ToString("yyyy-MM-dd HH:mm:ss");
                    }
                }
                return flag;
            }

            // Without the birthday lookup, states 1 and 2 return true having read nothing.
            if (PresellBillState == 1 || PresellBillState == 2)
            {
                return flag;
            }

            try
            {
                double point = 0.0;
                // A full return again carries the original sale's point forward and skips the rule
                // calculation.
                bool isAllBackItem = IsAllBackItem(fchrRetailVouchID, ref point);
                //会员消费规则表积分计算

                StringBuilder sbParameter = new StringBuilder();
                DataSet dsPoint = null;
                if (!isAllBackItem)
                {
                    if (fchrRetailVouchID.Equals(""))
                    {
                        return false;
                    }
                    else
                    {
                        // intBirthState is still 0 here on every path through this method.
                        sbParameter.AppendFormat("Exec [procVIPPointByRetailVouchID] @fchrRetailVouchID ='{0}',@fintBirthState='{1}'", SqlEscape(fchrRetailVouchID), intBirthState);
                        dsPoint = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sbParameter.ToString());
                        if (dsPoint == null)
                        {
                            return flag;
                        }
                        // A missing data set or an empty table 4 ends the call with true and
                        // nothing written.
                        if (dsPoint.Tables[4].Rows.Count == 0)
                        {
                            return flag;
                        }
                        if (dsPoint.Tables[0].Rows.Count != 0)
                        {
                            bool isErr = false;
                            // An error from ComputePoint marks the result false but does not stop
                            // the write that follows.
                            point = ComputePoint(dsPoint, ref isErr, fchrRetailVouchID);
                            if (isErr == true)
                            {
                                flag = false;
                            }
                            if (point < 0)
                            {
                                point = 0;
                            }
                        }
                    }
                }
                sbParameter.Length = 0;
                // Writes the rule point plus flotGivePoint on the caller's transaction, as in
                // PointDispose.
                sbParameter.AppendFormat("Exec [procVIPRetailPoint] @fchrRetailVouchID ='{0}',@flotCurrentPoint={1},@flotPointBalance={2}", SqlEscape(fchrRetailVouchID),
                    point + flotGivePoint, pointBalance);
                dsPoint = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sbParameter.ToString());

                sbParameter.Length = 0;
                // The sign is applied to the rule point only, following the sale's fbitNegative
                // flag.
                sbParameter.AppendFormat("SELECT CASE WHEN fbitNegative=1 THEN -1*{0} WHEN fbitNegative=0 THEN {0} END AS ftinPoint,fchrVipConsumerID,fnarVipCardCode,fbitNegative,flotMoneySum AS flotGatheringMoney,fchrCode,fdtmDate,fchrVIPCardClassID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{1}'", point, SqlEscape(fchrRetailVouchID));

                DataTable objTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sbParameter.ToString());
                if (objTable != null && objTable.Rows.Count > 0)
                {
                    iCurrentPoint = Tools.GetDblColumnValue(objTable.Rows[0]["ftinPoint"]);
                    strVipID = objTable.Rows[0]["fchrVipConsumerID"].ToString();
                    strVipCardCode = objTable.Rows[0]["fnarVipCardCode"].ToString();
                    isNegative = Tools.GetBoolColumnValue(objTable.Rows[0]["fbitNegative"]);
                    dlGatheringMoney = Tools.GetDblColumnValue(objTable.Rows[0]["flotGatheringMoney"]);
                    strRetailVouchCode = Tools.GetStringColumnValue(objTable.Rows[0]["fchrCode"]);
                    strLastConsumerTime = Tools.GetDateTime(Tools.GetStringColumnValue(objTable.Rows[0]["fdtmDate"])).ToString("yyyy-MM-dd HH:mm:ss");
                    strVIPCardClassID = Tools.GetStringColumnValue(objTable.Rows[0]["fchrVIPCardClassID"]);

                }
            }
            catch (Exception ex)
            {
                // Failures are logged, the result becomes false and IsSubsequent is set, in the
                // same way as in PointDispose.
                flag = false;
                IsSubsequent = true;
                string strErrMsg = ex.Message;
                if (ex is System.Data.SqlClient.SqlException)
                    strErrMsg += "\n错误号码：" + (ex as System.Data.SqlClient.SqlException).ErrorCode.ToString();
                Logger.WriteLine(strErrMsg);
            }
            return flag;
        }
        /// <summary>
        /// 获取会员信息，如生日月、生日日
        /// </summary>
        /// <param name="fchrRetailVouchID"></param>
        /// <param name="transaction"></param>
        /// <param name="fintBirthState"></param>
        /// <param name="IsSubsequent"></param>
        /// <returns></returns>
        public bool FillVIPInfoByRetailVouchID(string fchrRetailVouchID, IDbTransaction transaction,ref int fintBirthState,ref bool IsSubsequent)
        {
            bool flag = true;
            try
            {
                StringBuilder sbParameter = new StringBuilder();

                // An empty ID returns false and leaves fintBirthState as the caller passed it.
                if (fchrRetailVouchID.Equals(""))
                {
                    return false;
                }
                sbParameter.AppendFormat("Exec [procFillVIPInfoByRetailVouchID] @fchrRetailVouchID ='{0}'", SqlEscape(fchrRetailVouchID));

                // The procedure runs on the caller's transaction, and only its first table is
                // read.
                DataTable dsTable = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sbParameter.ToString()).Tables[0];

                // No row leaves fintBirthState unchanged and still returns true.
                if (dsTable.Rows.Count == 0)
                {
                    return flag;
                }
                int fintMonth = Tools.GetIntColumnValue(dsTable.Rows[0]["fintBirthdayMonth"].ToString());
                int fintDay = Tools.GetIntColumnValue(dsTable.Rows[0]["fintBirthdayDay"].ToString());
                DateTime fdtmDate = Tools.GetDateTime(dsTable.Rows[0]["fdtmDate"].ToString());
                // A birthday month of 0 counts as no birthday match, whatever the day column
                // holds.
                if (fintMonth == 0)
                {
                    fintBirthState = 0;
                }
                else
                {
                    int salesMonth = Tools.GetIntColumnValue(fintMonth);
                    if (fdtmDate.Month == salesMonth)
                    {
                        fintBirthState = 2;
                        int toDay = Tools.GetIntColumnValue(fintDay);
                        // The day is checked only after the month matched, so state 1 always
                        // implies the month check passed.
                        if (fdtmDate.Day == toDay)
                        {
                            fintBirthState = 1;
                        }
                    }
                    else
                    {
                        fintBirthState = 0;
                    }
                }
                return flag;

            }
            catch (Exception ex)
            {
                // An exception returns false and sets IsSubsequent, which the dispose methods pass
                // on to their callers.
                flag = false;
                IsSubsequent = true;
                string strErrMsg = ex.Message;
                if (ex is System.Data.SqlClient.SqlException)
                    strErrMsg += "\n错误号码：" + (ex as System.Data.SqlClient.SqlException).ErrorCode.ToString();
                Logger.WriteLine(strErrMsg);
            }

            return flag;
        }
        /// <summary>
        /// 会员积分计算入口
        /// </summary>
        /// <param name="fchrRetailVouchID"></param>
        /// <returns></returns>
        public bool PointDispose(string fchrRetailVouchID)
        {
            bool flag = false;
            try
            {
                StringBuilder sbParameter = new StringBuilder();
                if (fchrRetailVouchID.Equals(""))
                {
                    return flag;
                }
                sbParameter.AppendFormat("Exec [procFillVIPInfoByRetailVouchID] @fchrRetailVouchID ='{0}'",
                    SqlEscape(fchrRetailVouchID));
                SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbParameter.ToString());
                 
                sbParameter = new StringBuilder();
                sbParameter.AppendFormat("Exec [procVIPPointByRetailVouchID] @fchrRetailVouchID ='{0}'", 
                    SqlEscape(fchrRetailVouchID));
                DataSet dsPoint = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbParameter.ToString());
                // An empty table 4 stops before the point write.
                if (dsPoint.Tables[4].Rows.Count == 0)
                {
                    return flag;
                }
                 
                double point = 0.0;
                if (dsPoint.Tables[0].Rows.Count != 0)
                {
                    bool isErr = false;
                    point = ComputePoint(dsPoint, ref isErr,fchrRetailVouchID);
                    // A calculation error stops before the write, whereas the transactional
                    // overloads still write after an error.
                    if (isErr == true)
                    {
                        return false;
                    }
                }

                sbParameter = new StringBuilder();
                sbParameter.AppendFormat("Exec [procVIPRetailPoint] @fchrRetailVouchID ='{0}',@flotCurrentPoint={1}", 
                    SqlEscape(fchrRetailVouchID), point.ToString());
                dsPoint = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbParameter.ToString());
                
                flag = true;
            }
            catch (Exception ex)
            {
                // Errors are shown to the user in a dialog here rather than written to the log.
                RetailMessageBox.ShowExclamation(ex.Message);
                flag = false;
            }
            return false;
        }

        /// <summary>
        /// 积分计算
        /// </summary>
        /// <param name="objRule"></param>
        /// <returns></returns>
        private double ComputePoint(DataSet objRule,ref bool isErr,string retailVouchID)
        {
            double objVIPTotaPoint = 0.0;
            isErr = false;
            try
            {                 
                // Tables are read by position: 0 main rule, 1 rule details, 2 sale rows with
                // ftinState, flotMoney and fbitPromotionVip, 3 payment rows, 5 promotion filters,
                // 6 member, 7 payment methods, 8 main row, 9 multiple settings.
                DataTable objMRule = objRule.Tables[0];
                DataTable objDRule = objRule.Tables[1];
                DataTable drHead = objRule.Tables[2];
                DataTable objItem = objRule.Tables[3];
                DataTable objTRetailVouch = objRule.Tables[5];
                DataTable objTVipConsumer = objRule.Tables[6];
                DataTable objGatheringMethod = objRule.Tables[7];
                DataTable mainDt = objRule.Tables[8];
                DataTable dtPointMultiple = objRule.Tables[9];
                // mainDt must have at least one row; otherwise the indexer throws and the catch
                // below sets isErr.
                string dbFchrOweCust = mainDt.Rows[0]["fchrOweCustID"].ToString();
                isOweSale = !string.IsNullOrEmpty(dbFchrOweCust);


                int fintType = 0;//销售单类型
                if (drHead.Rows.Count > 0)
                {
                    fintType = Tools.GetIntColumnValue(drHead.Rows[0]["ftinState"]);
                }

                // Any head state other than 1, or an empty head table, returns 0 directly.
                if (fintType != 1)
                {
                    return 0;
                }


                # region  防止积分逻辑层出错（后补脚本中会员表为空，调用报错）
                // When the member table is empty, the member is fetched through
                // VIPOnlineOperater.QueryVIPConsumer using the sale's fchrVipConsumerID. If the
                // fetched table has no fdtmDate column, the sale date is added to its first row so
                // VIPPointRuleList can read a bill date.
                if (objTVipConsumer == null || objTVipConsumer.Rows.Count == 0)
                {
                    IDataReader dr = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text,
                        "SELECT fdtmDate, fchrVipConsumerID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + SqlEscape(retailVouchID) + "'");
                    if (dr != null && dr.Read())
                    {
                        object vipId = dr["fchrVipConsumerID"];
                        object RetailVouchTime = dr["fdtmDate"];
                        if (vipId != null && vipId.ToString().Length > 0)
                        {
                            DataSet dstmp = new DataSet();
                            string message = "";
                            int n = VIPOnlineOperater.QueryVIPConsumer("", "", vipId.ToString(), ref message, ref dstmp);

                            if (n != -1 && dstmp != null && dstmp.Tables.Count > 0)
                            {
                                objTVipConsumer = dstmp.Tables[0];
                                if (!objTVipConsumer.Columns.Contains("fdtmDate"))
                                {
                                    objTVipConsumer.Columns.Add("fdtmDate", typeof(string));
                                    objTVipConsumer.Rows[0]["fdtmDate"] = RetailVouchTime.ToString();
                                }
                            }
                        }
                        dr.Close();
                        dr = null;
                    }
                }

                #endregion

                // IsPoint requires a main rule row and at least one row in table 7; otherwise the
                // total is 0.
                if (IsPoint(objMRule,objGatheringMethod))
                {
                    // Detail rules come first and the main rule last with filter 1=1, so the main
                    // rule takes whatever lines the detail rules left.
                    ArrayList objVIPPointRuleList1 = VIPPointRuleList(objDRule,objMRule,objTVipConsumer,dtPointMultiple);

                    VIPPointRule.MDLVIPPointRule objpointRuleTmp = new MDLVIPPointRule();
                    int fintObject = Tools.GetIntColumnValue(objMRule.Rows[0]["fintObject"]);
                    DataTable objTmpUnsales = new DataTable();
                    // A rule of object 1 on a sale with an fchrOweCustID earns nothing.
                    if (fintObject == 1 && isOweSale)
                    {
                        return 0.0;
                    }
                    if (fintObject == 0)
                    {
                        // RetailVouchDetail edits drHead in place and returns it, so the later
                        // assignments of drHead keep the reduced and zeroed amounts.
                        objTmpUnsales = this.RetailVouchDetail(drHead, objItem);
                        # region 按单保存时，计算积分
                        if (objTRetailVouch == null || objTRetailVouch.Rows.Count == 0)
                        {
                            objTmpUnsales = drHead;

                            //积分计算前预处理
                            DataTable objAlonePointDetail = objTmpUnsales.Copy();
                            objAlonePointDetail.Rows.Clear();

                            for (int i = 0; i < objVIPPointRuleList1.Count; i++)
                            {
                                objpointRuleTmp = (VIPPointRule.MDLVIPPointRule)objVIPPointRuleList1[i];
                                // RVDetailNoGroup replaces objTmpUnsales with the unmatched rows,
                                // so each line counts toward its first matching rule only. For
                                // example, with a brand rule then the main rule, a 100 line of
                                // that brand feeds the brand rule and a 50 line of another brand
                                // feeds the main rule.
                                double objGroupPoint = this.RVDetailNoGroup(objpointRuleTmp, ref objTmpUnsales, ref objAlonePointDetail, drHead);
                                objVIPTotaPoint += objGroupPoint;


                            }

                        }

                        # endregion
                        # region 按批保存时，计算积分
                        else
                        {
                            objTmpUnsales = drHead;
                            // The VipTotaPoint extended property carries a running total from one
                            // RVDetailGroup call to the next.
                            objTmpUnsales.ExtendedProperties["VipTotaPoint"] = 0.0;

                            //积分计算前预处理
                            DataTable objTApportion = objTmpUnsales.Copy();
                            objTApportion.Rows.Clear();

                            for (int i = 0; i < objVIPPointRuleList1.Count; i++)
                            {
                                objpointRuleTmp = (VIPPointRule.MDLVIPPointRule)objVIPPointRuleList1[i];
                                // Each call returns the rows left for the next rule and appends
                                // the rows it matched, with their apportioned points, to
                                // objTApportion.
                                objTmpUnsales = RVDetailGroup(objpointRuleTmp, objTmpUnsales, ref objTApportion);
                            }

                            // The final total is the sum of apportioned points times each line's
                            // promotion multiple, not the running VipTotaPoint property.
                            objVIPTotaPoint = PromotionPloyVIPMulti(objTApportion, objTRetailVouch);
                        }

                        # endregion
                    }
                    else
                    {
                        // When some lines are outside member points, each payment amount is cut by
                        // their share of the line total. For example, payments of 200 and
                        // non-point lines of 50 scale every payment by 1 - 50/200 = 0.75.
                        DataRow[] drsItems = drHead.Select("fbitPromotionVip = 0");
                        if (drsItems != null && drsItems.Length > 0)
                        {
                            double gatherings = Tools.GetDblColumnValue(objItem.Compute("sum(flotMoney)", null));
                            double itemsMonny = Tools.GetDblColumnValue(drHead.Compute("sum(flotMoney)", "fbitPromotionVip = 0"));
                            foreach (DataRow row in objItem.Rows)
                            {
                                row["flotMoney"] = Tools.GetDblColumnValue(row["flotMoney"]) * (1 - itemsMonny / gatherings);
                            }
                        }
                        // Payments flagged fbitVipNoPoint are then zeroed in place.
                        objTmpUnsales = GatheringVouchDetail(objItem);

                        if (objTRetailVouch == null || objTRetailVouch.Rows.Count == 0 || fintObject != 0)
                        {
                            //积分计算前预处理
                            objTmpUnsales.ExtendedProperties["VipTotaPoint"] = 0.0;
                            DataTable objTAlonePoint = objTmpUnsales.Copy();
                            objTAlonePoint.Rows.Clear();
                            for (int i = 0; i < objVIPPointRuleList1.Count; i++)
                            {
                                objpointRuleTmp = (VIPPointRule.MDLVIPPointRule)objVIPPointRuleList1[i];
                                // objRule.Tables[2] is the same table as drHead.
                                double objGroupPoint = this.RVDetailNoGroup(objpointRuleTmp, ref objTmpUnsales, ref objTAlonePoint, objRule.Tables[2]);
                                objVIPTotaPoint += objGroupPoint;

                            }
                        }
                        else
                        {
                            //积分计算前预处理
                            objTmpUnsales.ExtendedProperties["VipTotaPoint"] = 0.0;
                            DataTable objTApportion = objTmpUnsales.Copy();
                            objTApportion.Rows.Clear();
                            for (int i = 0; i < objVIPPointRuleList1.Count; i++)
                            {
                                objpointRuleTmp = (VIPPointRule.MDLVIPPointRule)objVIPPointRuleList1[i];
                                objTmpUnsales = RVDetailGroup(objpointRuleTmp, objTmpUnsales, ref objTApportion);

                            }
                            // Payment rows are apportioned the same way as lines and then scaled
                            // by promotion multiples.
                            objVIPTotaPoint = PromotionPloyVIPMulti(objTApportion, objTRetailVouch);
                        }
                    }
                }
                else
                {
                    objVIPTotaPoint = 0.0;
                }
            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0001 + ex.Message);
                Logger.WriteLine(UFIDA_Retail_VipDoWith.RES_STR_INFO_0001 + ex.ToString());
                isErr = true;
            }

            // Math.Round rounds midpoints to even by default, so any result that rose is pulled
            // down by one unit of the last decimal. With 2 digits, 12.346 rounds to 12.35, which
            // is above the raw value, so it becomes 12.34; 12.344 rounds to 12.34 and stays.
            double objRawPoint = objVIPTotaPoint;
            objVIPTotaPoint = Math.Round(objVIPTotaPoint, Tools.GetIntSysPara("VIPPointDecimalDigits"));
            if (objVIPTotaPoint > objRawPoint)
            {//只舍不入
                objVIPTotaPoint -= Math.Pow(10, -1 * Tools.GetIntSysPara("VIPPointDecimalDigits"));
            }
            Logger.WriteLine("vipTotaPoint=" + objVIPTotaPoint);
            return objVIPTotaPoint;

        }


        /// <summary>
        /// 支付方式计算处理
        /// </summary>
        /// <param name="objGVDetail"></param>
        /// <returns></returns>
        private DataTable GatheringVouchDetail(DataTable objGVDetail)
        {
            // Zeroes flotMoney on every payment row flagged fbitVipNoPoint, edits the passed table
            // in place and returns that same table.
            bool isPoint = false;
            for (int intI = 0; intI < objGVDetail.Rows.Count; intI++)
            {
                isPoint = Tools.GetBoolColumnValue(objGVDetail.Rows[intI]["fbitVipNoPoint"]);
                if (isPoint)
                {                    
                    objGVDetail.Rows[intI]["flotMoney"] = 0;                    
                }
            }       

            return objGVDetail;
        }
        /// <summary>
        /// 判断是否需要计算积分
        /// </summary>
        /// <param name="objMRule"></param>
        /// <param name="objTStoreDefine"></param>
        /// <returns></returns>
        private bool IsPoint(DataTable objMRule,DataTable objTStoreDefine)
        {
            // Only row counts are checked. The second table is table 7 from the rule result set.
            if (objMRule.Rows.Count < 1)
            {
                return false;
            }
            if (objTStoreDefine.Rows.Count < 1)
            {
                return false;
            }
            return true;
        }

        #region 按单（款）计算
        /// <summary>
        /// 按款（品牌）计算时，处理零售单
        /// </summary>
        /// <param name="objRVDetail"></param>
        /// <param name="objGVDetail"></param>
        /// <returns></returns>
        private DataTable RetailVouchDetail(DataTable objRVDetail, DataTable objGVDetail)
        {
            double blotGatheringMoney = 0.0;
            bool isPoint = false;
            int i;
            for (i = 0; i < objGVDetail.Rows.Count; i++)
            {
                isPoint = Tools.GetBoolColumnValue(objGVDetail.Rows[i]["fbitVipNoPoint"]);               
                if (isPoint)
                {
                    blotGatheringMoney += Tools.GetDblColumnValue(objGVDetail.Rows[i]["flotMoney"]) ;                    
                }
            }

            double money = 0.0;
            if (blotGatheringMoney != 0)
            {
                for (int j = objRVDetail.Rows.Count - 1; j >= 0; j--)
                {
                    money = Tools.GetDblColumnValue(objRVDetail.Rows[j]["flotMoney"]);
                    // A line larger than the remainder absorbs all of it. Otherwise the line drops
                    // to 0 and the rest carries to the line above.
                    if (money > blotGatheringMoney)
                    {
                        objRVDetail.Rows[j]["flotMoney"] = money - blotGatheringMoney;
                        blotGatheringMoney = 0;
                    }
                    else
                    {
                        objRVDetail.Rows[j]["flotMoney"] = 0;
                        blotGatheringMoney -= money;
                    }

                    if (blotGatheringMoney <= 0)
                    {
                        break;
                    }
                }
            }


            // The fbitPromotionVip zeroing runs after the deduction, over every line.
            for (int j = objRVDetail.Rows.Count - 1; j >= 0; j--)
            {
                if (!Tools.GetBoolColumnValue(objRVDetail.Rows[j]["fbitPromotionVip"]))//不参与积分计算
                {
                    objRVDetail.Rows[j]["flotMoney"] = 0;
                }               
            }

            return objRVDetail;
        }
        /// <summary>
        /// 处理计算生日倍数、促销积分促销倍数
        /// </summary>
        /// <param name="objApportionDetail"></param>
        /// <param name="objPromotionPloyVIPMulti"></param>
        /// <returns></returns>
        private double PromotionPloyVIPMulti(DataTable objApportionDetail, DataTable objPromotionPloyVIPMulti)
        {
            string strSql = "";
            double dlotSalesPromotion = 0.0;      //促销倍数
            double dlotPatcheSalesPromotion = 0.0;//更新RetailVouchDetail用的促销倍数
            DataTable objTmpPromotionApportion = objApportionDetail.Copy();
            DataView myView = objApportionDetail.DefaultView;
            string strRetailVouchDetailID = "";
            for (int i = 0; i < objPromotionPloyVIPMulti.Rows.Count; i++)
            {
                strSql = objPromotionPloyVIPMulti.Rows[i]["fchrSql"].ToString();
                dlotPatcheSalesPromotion = Tools.GetDblColumnValue(objPromotionPloyVIPMulti.Rows[i]["flotMulti"]);
                myView = objApportionDetail.DefaultView;
                // fchrSql is used as a DataView filter expression, and adding
                // len(fchrPromotionPloyID) > 0 limits matches to lines that carry a promotion ID.
                myView.RowFilter = strSql +" and len(fchrPromotionPloyID) > 0";
                objTmpPromotionApportion = myView.ToTable();
                for (int j = 0; j < objTmpPromotionApportion.Rows.Count; j++)
                {
                    strRetailVouchDetailID = objTmpPromotionApportion.Rows[j]["fchrRetailVouchDetailID"].ToString();
                    for (int k = 0; k < objApportionDetail.Rows.Count; k++)
                    {
                        // Detail IDs are compared case-insensitively, and only the first row with
                        // that ID is updated.
                        if (strRetailVouchDetailID.ToLower() == objApportionDetail.Rows[k]["fchrRetailVouchDetailID"].ToString().ToLower())
                        {
                            dlotSalesPromotion = Tools.GetDblColumnValue(objApportionDetail.Rows[k]["fchrSalesPromotionPoint"]);
                            // When several filters match a line, the largest multiple wins rather
                            // than a product.
                            if (dlotPatcheSalesPromotion > dlotSalesPromotion)
                            {//取最大的值
                                dlotSalesPromotion = dlotPatcheSalesPromotion;
                            }
                            objApportionDetail.Rows[k]["fchrSalesPromotionPoint"] = dlotSalesPromotion;
                            break;
                        }
                    }
                }
            }
            double vipTotaPoint = 0.0;

            for (int i = 0; i < objApportionDetail.Rows.Count; i++)
            {
                dlotSalesPromotion = Tools.GetDblColumnValue(objApportionDetail.Rows[i]["fchrSalesPromotionPoint"]);
                if (dlotSalesPromotion == -1)
                {
                    dlotSalesPromotion = 1;
                }
                vipTotaPoint = vipTotaPoint + Tools.GetDblColumnValue(objApportionDetail.Rows[i]["flotApportionPoint"]) * dlotSalesPromotion;
            }
            return vipTotaPoint;
        }
        /// <summary>
        /// 按单计算积分时，积分处理
        /// </summary>
        /// <param name="objPointRule"></param>
        /// <param name="objRVDetail"></param>
        /// <param name="objApportionDetail"></param>
        /// <param name="itemDetails"></param>
        /// <returns></returns>
        private double RVDetailNoGroup(VIPPointRule.MDLVIPPointRule objPointRule, ref DataTable objRVDetail, ref DataTable objApportionDetail, DataTable itemDetails)
        {
            double fintGroupMoney = 0.0;

            DataTable objTmpRVDetail1 = objRVDetail.Copy();
            DataView myView = objTmpRVDetail1.DefaultView;
            myView.RowFilter = objPointRule.RuleSQL;

            DataTable objRuleMatchDetail = myView.ToTable().Copy();

            for (int i = 0; i < objRuleMatchDetail.Rows.Count; i++)
            {
                fintGroupMoney = fintGroupMoney + Tools.GetDblColumnValue(
                        Tools.GetDblColumnValue(objRuleMatchDetail.Rows[i]["flotMoney"]).
                        ToString(SysPara.FormatMoney()));
            }

            // Filtering a copy keeps the caller's original table intact while the ref parameter is
            // pointed at the remaining rows.
            myView = objRVDetail.Copy().DefaultView;
            myView.RowFilter = objPointRule.NotRuleSQL;
            objRVDetail = myView.ToTable().Copy();
            double fintGroupPoint = objPointRule.GetGroupPoint(fintGroupMoney);
            return fintGroupPoint;

        }
        #endregion


        #region 按款计算

        /// <summary>
        /// 按款计算时的积分处理
        /// </summary>
        /// <param name="objVIPPointRule"></param>
        /// <param name="objRVDetail"></param>
        /// <param name="objApportionDetail"></param>
        /// <returns></returns>
        private DataTable RVDetailGroup(MDLVIPPointRule objVIPPointRule, DataTable objRVDetail, ref DataTable objApportionDetail)
        {
            double fintGroupMoney = 0.0;
            double fintGroupPoint = 0.0;
            double VipTotaPoint = 0.0;

            DataTable objTmpRVDetail1 = objRVDetail.Copy();
            DataView myView = objTmpRVDetail1.DefaultView;
            myView.RowFilter = objVIPPointRule.RuleSQL;

            DataTable objRuleMatchDetail = myView.ToTable().Copy();

            for (int i = 0; i < objRuleMatchDetail.Rows.Count; i++)
            {
                fintGroupMoney = fintGroupMoney + Tools.GetDblColumnValue(
                        Tools.GetDblColumnValue(objRuleMatchDetail.Rows[i]["flotMoney"]).
                        ToString(SysPara.FormatMoney()));
            }

            myView = objRVDetail.Copy().DefaultView;
            myView.RowFilter = objVIPPointRule.NotRuleSQL;
            // The running total is read from the incoming table before objRVDetail is replaced,
            // then written onto the new table so it follows the remaining rows.
            VipTotaPoint = Tools.GetIntColumnValue(objRVDetail.ExtendedProperties["VipTotaPoint"]);
            objRVDetail = myView.ToTable().Copy();
            fintGroupPoint = objVIPPointRule.GetGroupPoint(fintGroupMoney);
            // The matched rows, not the remaining ones, are passed on for apportioning.
            objApportionDetail = PointGroupApportion(objRuleMatchDetail, objApportionDetail, fintGroupPoint);
            VipTotaPoint += fintGroupPoint;
            objRVDetail.ExtendedProperties["VipTotaPoint"] = VipTotaPoint;

            return objRVDetail;

        }

        /// <summary>
        /// 按款计算时，积分处理
        /// </summary>
        /// <param name="objSTable"></param>
        /// <param name="objTTable"></param>
        /// <returns></returns>
        private DataTable PointGroupApportion(DataTable objSTable, DataTable objTTable, double fintGroupPoint)
        {

            DataRow dr = null;
            double flotMoney = 0;
            double flotPointPart = 0;          
            double flotPointSubtotal = 0;
            double totalMoney = 0.0;
            for (int i = 0; i < objSTable.Rows.Count; i++)
            {
                totalMoney += Tools.GetDblColumnValue(objSTable.Rows[i]["flotMoney"]);
            }
            for (int i = 0; i < objSTable.Rows.Count; i++)
            {
                dr = objTTable.NewRow();
                for (int j = 0; j < objTTable.Columns.Count; j++)
                {
                    dr[j] = objSTable.Rows[i][ objTTable.Columns[j].ColumnName];
                }
                flotMoney = Tools.GetDblColumnValue(dr["flotMoney"]);

                // With a zero money total every share is 0, so the last row receives the whole
                // group point.
                if (totalMoney == 0)
                {
                    flotPointPart = 0;
                }
                else
                {
                    flotPointPart = flotMoney / totalMoney * Tools.GetDblColumnValue(fintGroupPoint);
                }
                
              
                // Using a remainder on the last row absorbs floating-point drift in the
                // proportional shares.
                if (i == objSTable.Rows.Count - 1)
                {
                    dr["flotApportionPoint"] = Tools.GetDblColumnValue(fintGroupPoint) - flotPointSubtotal;
                }
                else
                {
                    dr["flotApportionPoint"] = flotPointPart;    
                }
                flotPointSubtotal += flotPointPart;        
                objTTable.Rows.Add(dr);
            }
            return objTTable;
        }
        #endregion
        #region 数据读取
        /// <summary>
        /// 获取会员积分消费规则列表
        /// </summary>
        /// <param name="objDRule"></param>
        /// <param name="objMRule"></param>
        /// <param name="objTVipConsumer"></param>
        /// <param name="dtPointMultiple"></param>
        /// <returns></returns>
        private ArrayList VIPPointRuleList(DataTable objDRule, DataTable objMRule, DataTable objTVipConsumer,DataTable dtPointMultiple)
        {
            ArrayList objVIPPointRule = new ArrayList();
            VIPPointRule.MDLVIPPointRule pointRule = new MDLVIPPointRule();
            int fintBirthdayMonth = 0;
            int fintBirthdayDay = 0;
            // Used as the bill date only when the member table has no row.
            DateTime fdtmDate = Tools.GetDateTime("1988-11-21");
            Boolean boolBirthday = false;
            DateTime datetime = DateTime.Now;
            DateTime birthDay = DateTime.MinValue;
            if (objTVipConsumer.Rows.Count > 0)
            {
                fdtmDate = Tools.GetDateTime(objTVipConsumer.Rows[0]["fdtmDate"].ToString());
                fintBirthdayMonth = Tools.GetIntColumnValue(objTVipConsumer.Rows[0]["fintBirthdayMonth"].ToString());
                fintBirthdayDay = Tools.GetIntColumnValue(objTVipConsumer.Rows[0]["fintBirthdayDay"].ToString());

                int intYear = DateTime.Now.Year;
                try
                {
                    // This year's birthday is built from the member's month and day. Month 0, or
                    // day 29 of month 2 in a non-leap current year, makes the constructor throw,
                    // which leaves boolBirthday false.
                    datetime = new DateTime(intYear, fintBirthdayMonth, fintBirthdayDay);
                    birthDay = datetime;
                    datetime = datetime.AddHours(12);
                    if (datetime > DateTime.MinValue && datetime < DateTime.MaxValue)
                    {
                        boolBirthday = true;
                    }
                }
                catch
                {
                    boolBirthday = false;
                }

            }
            for (int i = 0; i < objDRule.Rows.Count; i++)
            {
                pointRule = new MDLVIPPointRule();
                // The rule's money step is rounded through the money format string and parsed back
                // to a double.
                pointRule.RuleMoney = Tools.GetDblColumnValue(
                    Tools.GetDblColumnValue(objDRule.Rows[i]["flotMoney"]).
                    ToString(SysPara.FormatMoney()));

                //指定金额的积分
                pointRule.RulePoint =
                    Tools.GetDblColumnValue(objDRule.Rows[i]["flotPoint"]);

                //sql打散
                pointRule.RuleSQL = Tools.GetStringColumnValue(objDRule.Rows[i]["fchrRuleSQL"])
                    .Replace("{", "").Replace("}", "");
                //其他积分倍数规则
                pointRule.BirthdayDay = fintBirthdayDay;
                pointRule.BirthdayMonth = fintBirthdayMonth;
                pointRule.BillDate = fdtmDate;
                pointRule.BirthDay = birthDay;
                pointRule.IsBirthdayOK = boolBirthday;
                // fintCalcMode of the detail row sets how this rule's multiples combine.
                pointRule.CalcMode = Tools.GetIntColumnValue(objDRule.Rows[i]["fintCalcMode"]);
                DataRow[] rows = dtPointMultiple.Select(string.Format("fchrAddPointRuleID='{0}' AND fchrAddPointRuleDetailID='{1}'",
                    Tools.GetStringColumnValue(objDRule.Rows[i]["fchrAddPointRuleID"]),
                    Tools.GetStringColumnValue(objDRule.Rows[i]["fchrAddPointRuleDetailID"])));

                if (rows != null)
                {
                    foreach (DataRow row in rows)
                    {
                        PointMultiple pm = new PointMultiple();
                        // Every multiple carries the member ID from the first member row. A
                        // non-empty ID enables the online count limit in GetPointMultiple.
                        pm.VipConsumerID = Tools.GetStringColumnValue(objTVipConsumer.Rows[0]["fchrVipConsumerID"]);
                        pm.CalcCount = Tools.GetIntColumnValue(row["fintCalCount"]);
                        pm.MultipleType = Tools.GetIntColumnValue(row["fintMultipleType"]);
                        pm.SetMode = Tools.GetIntColumnValue(row["fintSetMode"]);
                        pm.MonthInYear = Tools.GetIntColumnValue(row["fintMonthInYear"]);
                        pm.DayInMonth = Tools.GetIntColumnValue(row["fintDayInMonth"]);
                        pm.DayInWeek = Tools.GetIntColumnValue(row["fintDayInWeek"]);
                        pm.Multiple = Tools.GetDblColumnValue(row["flotMultiple"]);
                        pointRule.PointMultipleSets.Add(pm);
                    }
                }
                objVIPPointRule.Add(pointRule);
            }

            pointRule = new MDLVIPPointRule();
            pointRule.RuleMoney = Tools.GetDblColumnValue(
                Tools.GetDblColumnValue(objMRule.Rows[0]["flotMoney"]).
                ToString(SysPara.FormatMoney()));
            // The main rule's point is rounded to 2 decimals, while detail rule points are used as
            // read.
            pointRule.RulePoint =
                Math.Round(Tools.GetDblColumnValue(objMRule.Rows[0]["flotPoint"]), 2);
            // 1=1 matches every row still left after the detail rules.
            pointRule.RuleSQL = "1=1";
            //其他积分倍数规则
            pointRule.BirthdayDay = fintBirthdayDay;
            pointRule.BirthdayMonth = fintBirthdayMonth;
            pointRule.BillDate = fdtmDate;
            pointRule.IsBirthdayOK = boolBirthday;
            // The main rule's BirthDay is datetime: the birthday plus 12 hours when that date was
            // valid, otherwise DateTime.Now. GetPointMultiple compares it by month and day only,
            // so the added hours never change a match.
            pointRule.BirthDay = datetime;
            pointRule.CalcMode = Tools.GetIntColumnValue(objMRule.Rows[0]["fintCalcMode"]);

            // Main-rule multiples are the table 9 rows for this rule ID whose
            // fchrAddPointRuleDetailID is NULL.
            DataRow[] rowsh = dtPointMultiple.Select(string.Format("fchrAddPointRuleID='{0}' AND fchrAddPointRuleDetailID IS NULL ",
              Tools.GetStringColumnValue(objMRule.Rows[0]["fchrAddPointRuleID"])));
            if (rowsh != null)
            {
                foreach (DataRow row in rowsh)
                {
                    PointMultiple pm = new PointMultiple();

                    pm.CalcCount = Tools.GetIntColumnValue(row["fintCalCount"]);
                    pm.VipConsumerID = Tools.GetStringColumnValue(objTVipConsumer.Rows[0]["fchrVipConsumerID"]);
                    pm.MultipleType = Tools.GetIntColumnValue(row["fintMultipleType"]);
                    pm.SetMode = Tools.GetIntColumnValue(row["fintSetMode"]);
                    pm.MonthInYear = Tools.GetIntColumnValue(row["fintMonthInYear"]);
                    pm.DayInMonth = Tools.GetIntColumnValue(row["fintDayInMonth"]);
                    pm.DayInWeek = Tools.GetIntColumnValue(row["fintDayInWeek"]);
                    pm.Multiple = Tools.GetDblColumnValue(row["flotMultiple"]);
                    pointRule.PointMultipleSets.Add(pm);
                }
            }
            objVIPPointRule.Add(pointRule);
            return objVIPPointRule;
        }
        #endregion


        /// <summary>
        /// 会员积分消费规则
        /// </summary>
        private class MDLVIPPointRule
        {
            #region 变量、属性
            private string vipConsumerID;


            public string VipConsumerID
            {
                get { return vipConsumerID; }
                set { vipConsumerID = value; }
            }

            private int fintCalCount;
            public int CalcCount
            {
                get { return fintCalCount; }
                set { fintCalCount = value; }
            }
            /// <summary>
            /// Used as a DataView filter; the default matches every row.
            /// </summary>
            private string fchrRuleSQL = "(1=1)";
            public string RuleSQL
            {
                get { return fchrRuleSQL; }
                set { fchrRuleSQL = value; }
            }

            /// <summary>
            /// 取反
            /// </summary>
            public string NotRuleSQL//取反
            {
                // Wrapping RuleSQL in Not(...) gives the filter for the rows this rule leaves for
                // later rules.
                get { return string.Format(" Not ({0})", fchrRuleSQL); }
            }

            private DateTime fdtmDate= Tools.GetDateTime("1988-11-21");
            /// <summary>
            /// The sale date taken from the member table. Every SetMode test in GetPointMultiple is
            /// made against it.
            /// </summary>
            public DateTime BillDate
            {
                get { return fdtmDate; }
                set { fdtmDate = value; }
            }

            private DateTime birthDay = Tools.GetDateTime("1988-11-21");
            public DateTime BirthDay
            {
                get { return birthDay; }
                set { birthDay = value; }
            }

            private bool isBirthdayOK;
            /// <summary>
            /// Only SetMode 2 checks this flag. The other modes compare months and days directly.
            /// </summary>
            public bool IsBirthdayOK
            {
                get { return isBirthdayOK; }
                set { isBirthdayOK = value; }
            }

            private int fintBirthdayYear;
            public int BirthdayYear
            {
                get { return fintBirthdayYear; }
                set { fintBirthdayYear = value; }
            }

            private int fintBirthdayMonth;
            public int BirthdayMonth
            {
                get { return fintBirthdayMonth; }
                set { fintBirthdayMonth = value; }
            }

            private int fintBirthdayDay;
            public int BirthdayDay
            {
                get { return fintBirthdayDay; }
                set { fintBirthdayDay = value; }
            }

            private double flotMoney = 0;
            /// <summary>
            /// Money per point step. A value of 0 makes GetGroupPoint return 0.
            /// </summary>
            public double RuleMoney
            {
                get { return flotMoney; }
                set { flotMoney = value; }
            }

            /// <summary>
            /// 固定值返回的积分
            /// </summary>
            private double flotPoint = 0;//积分规则表内设定的每消费fdlotMoney元消费积分为flotPoint
            /// <summary>
            /// Points granted for each full RuleMoney step.
            /// </summary>
            public double RulePoint
            {
                get { return flotPoint; }
                set { flotPoint = value; }
            }

            private int intCalcMode;
            /// <summary>
            /// Chooses how matched multiples combine: 0 multiplies them, 1 adds them, 2 takes the
            /// largest, and any other value uses 1.
            /// </summary>
            public int CalcMode
            {
                get { return intCalcMode; }
                set { intCalcMode = value; }
            }

            /// <summary>
            /// Starts empty per rule, so a rule with no table 9 rows keeps a multiple of 1.
            /// </summary>
            private List<PointMultiple> lstPointMultipleSets = new List<PointMultiple>();
            public List<PointMultiple> PointMultipleSets
            {
                get { return lstPointMultipleSets; }
                set { lstPointMultipleSets = value; }
            }

            #endregion
            /// <summary>
            /// 获取团组积分
            /// </summary>
            /// <param name="objGroupTotalMoney">团组所有款项和</param>
            /// <returns></returns>
            public double GetGroupPoint(double objGroupTotalMoney)
            {
                double point = 0;
                if (flotMoney != 0)
                {
                    double times = objGroupTotalMoney / flotMoney;//倍数
                    int fintTimes = (int)times;
                    point = fintTimes * this.flotPoint;
                }
                return this.CumputePointMultiple(this.PointMultipleSets) * point;
            }

            private double CumputePointMultiple(List<PointMultiple> pointMultipleSets)
            {
                // Collects the multiples whose date test passes and combines them by CalcMode.
                // With multiples 2 and 3, mode 0 gives 6, mode 1 gives 5 and mode 2 gives 3. With
                // no passing test the factor is 1, and a passing multiple of 0 zeroes the rule's
                // points in modes 0 and 2.
                double point = 1.0;
                List<double> multipleList = new List<double>();
                double multiple = 0.0;
                foreach (PointMultiple  pm in pointMultipleSets)
                {
                    multiple = 0.0;
                    if (GetPointMultiple(pm, ref multiple))
                    {
                        multipleList.Add(multiple);
                    }
                }

                if (multipleList.Count == 0)
                {
                    point = 1.0;
                }
                else
                {
                    switch (CalcMode)
                    {
                        case 0://倍数相乘
                            point = 1.0;
                            foreach (double t in multipleList)
                            {
                                multiple = (double)t;
                                point = point * multiple;
                            }
                            break;
                        case 1://倍数相加
                            point = 0.0;
                            foreach (double t in multipleList)
                            {
                                multiple = (double)t;
                                point = point + multiple;
                            }
                            break;
                        case 2://取最大倍数
                            point = 0.0;
                            foreach (double t in multipleList)
                            {
                                multiple = (double)t;
                                if (multiple > point)
                                {
                                    point = multiple;
                                }
                            }
                            break;
                        default:
                            point = 1.0;
                            break;
                    }
                }

                return point;
            }

            /// <summary>
            /// Returns true with the set's Multiple when BillDate passes the SetMode test. Mode 1
            /// compares the month, 2 looks for the birthday within the bill's week, 3 compares
            /// month and day, 4 tests a weekday bit, 5 compares the day of the month, and 6
            /// compares a month and day. When VipPointOnLine is on and
            /// VipAllowSaleOffLineWhenPointOnLine is off, a set with a member ID and CalcCount
            /// above 0 is dropped once that member's sale count in the period reaches CalcCount.
            /// Any other SetMode returns false.
            /// </summary>
            private bool GetPointMultiple(PointMultiple pointMultiple,ref double dblMultiple)
            {
                bool boolPointMultiple = false;
                dblMultiple = 0;
                switch (pointMultiple.SetMode)
                {
                    case 1://消费会员生日月倍数
                        if (this.fdtmDate.Month == this.fintBirthdayMonth)
                        {
                            dblMultiple = pointMultiple.Multiple;
                            boolPointMultiple = true;
                            if (Tools.GetBoolSysPara("VipPointOnLine")
                               && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {
                                        // The count window runs from midnight on the first day of
                                        // the bill's month to the first day of the next month. For
                                        // example, a bill on day 17 of month 5 counts sales from
                                        // day 1 of month 5 up to day 1 of month 6.
                                        DateTime dtFirstDayOfMonth = this.fdtmDate.AddDays(-(this.fdtmDate.Day - 1));//本工作的月首
                                        DateTime dtStart = Tools.GetDateTime(dtFirstDayOfMonth.ToString("yyyy-MM-dd 00:00:00"));
                                        DateTime dtEnd = Tools.GetDateTime(this.fdtmDate.AddMonths(1).ToString("yyyy-MM-01 00:00:00"));
                                        string message = string.Empty;

                                        // The count comes from
                                        // VIPOnlineOperater.QueryVIPRetailCount; the message it
                                        // returns is not examined.
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, dtStart, dtEnd, ref message);

                                        // Reaching the limit exactly also drops the multiple:
                                        // CalcCount 2 with a count of 2 gives no factor.
                                        if (pointMultiple.CalcCount <= reatilCount)//已达到上限本次不算倍数积分
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 2://消费会员生日周倍数
                        if (isBirthdayOK)
                        {
                            // The position of the bill's weekday in BusinessHelper.ChineseWeek
                            // gives how many days to step back to the week's first day.
                            int fintCurrentFDay = BusinessHelper.ChineseWeek.IndexOf(this.fdtmDate.DayOfWeek);

                            DateTime firstDay = this.fdtmDate.AddDays(-fintCurrentFDay);

                            for (int i = 0; i < 7; i++)
                            {
                                DateTime birthFirstDay = firstDay.AddDays(i);
                                // Each of the seven days is compared with BirthDay by month and
                                // day, so the year of either date does not matter.
                                if (birthFirstDay.ToString("MMdd") == this.BirthDay.ToString("MMdd"))
                                {
                                    dblMultiple = pointMultiple.Multiple;
                                    boolPointMultiple = true;
                                }
                            }

                            if (Tools.GetBoolSysPara("VipPointOnLine")
                                && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {

                                        firstDay = DateTime.Parse(firstDay.ToString("yyyy-MM-dd 00:00:00"));

                                        // The count window for this mode starts at midnight on the
                                        // week's first day and ends eight days later.
                                        DateTime dtEnd = Tools.GetDateTime(firstDay.AddDays(8).ToString("yyyy-MM-dd 00:00:00"));
                                        string message = string.Empty;
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, firstDay, dtEnd, ref message);

                                        if (pointMultiple.CalcCount <= reatilCount)
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 3://消费会员生日天倍数
                        // Both the day and the month must equal the member's birthday fields.
                        if ((this.fdtmDate.Day == this.fintBirthdayDay) && (this.fdtmDate.Month == this.fintBirthdayMonth))
                        {
                            dblMultiple = pointMultiple.Multiple;
                            boolPointMultiple = true;
                            if (Tools.GetBoolSysPara("VipPointOnLine")
                                && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {
                                        // The count window is the bill's own day, from midnight to
                                        // the next midnight.
                                        DateTime dtStart = DateTime.MinValue;
                                        DateTime.TryParse(this.fdtmDate.ToString("yyyy-MM-dd 00:00:00"), out dtStart);

                                        DateTime dtEnd = Tools.GetDateTime(dtStart.AddDays(1).ToString("yyyy-MM-dd 00:00:00"));

                                        string message = string.Empty;
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, dtStart, dtEnd, ref message);

                                        if (pointMultiple.CalcCount <= reatilCount)//已达到上限本次不算倍数积分
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 4://星期倍数
                        int fintWeek = 0;
                        // Each weekday maps to one bit: Monday 1, Tuesday 2, Wednesday 4, Thursday
                        // 8, Friday 16, Saturday 32, Sunday 64.
                        switch (this.fdtmDate.DayOfWeek)
                        {
                            case DayOfWeek.Monday:
                                fintWeek = 1;
                                break;
                            case DayOfWeek.Tuesday:
                                fintWeek = 2;
                                break;
                            case DayOfWeek.Wednesday:
                                fintWeek = 4;
                                break;
                            case DayOfWeek.Thursday:
                                fintWeek = 8;
                                break;
                            case DayOfWeek.Friday:
                                fintWeek = 16;
                                break;
                            case DayOfWeek.Saturday:
                                fintWeek = 32;
                                break;
                            case DayOfWeek.Sunday:
                                fintWeek = 64;
                                break;
                        }
                        // DayInWeek is a mask, so 96 (32 + 64) passes on Saturday and Sunday.
                        if ((fintWeek & pointMultiple.DayInWeek) != 0)
                        {
                            dblMultiple = pointMultiple.Multiple;
                            boolPointMultiple = true;
                            if (Tools.GetBoolSysPara("VipPointOnLine")
                                && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {
                                        DateTime dtStart = DateTime.MinValue;
                                        DateTime.TryParse(this.fdtmDate.ToString("yyyy-MM-dd 00:00:00"), out dtStart);

                                        DateTime dtEnd = Tools.GetDateTime(dtStart.AddDays(1).ToString("yyyy-MM-dd 00:00:00"));

                                        string message = string.Empty;
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, dtStart, dtEnd, ref message);

                                        if (pointMultiple.CalcCount <= reatilCount)
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 5://消费会员纪念日当天倍数
                        // Only the day of the month is compared, so DayInMonth 15 passes on the
                        // 15th of every month.
                        if (this.fdtmDate.Day == pointMultiple.DayInMonth)
                        {
                            dblMultiple = pointMultiple.Multiple;
                            boolPointMultiple = true;
                            if (Tools.GetBoolSysPara("VipPointOnLine")
                                && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {
                                        DateTime dtStart = DateTime.MinValue;
                                        DateTime.TryParse(this.fdtmDate.ToString("yyyy-MM-dd 00:00:00"), out dtStart);

                                        DateTime dtEnd = Tools.GetDateTime(dtStart.AddDays(1).ToString("yyyy-MM-dd 00:00:00"));

                                        string message = string.Empty;
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, dtStart, dtEnd, ref message);

                                        if (pointMultiple.CalcCount <= reatilCount)//已达到上限本次不算倍数积分
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    case 6://消费会员纪念日倍数
                        // Both MonthInYear and DayInMonth must match, which gives one day per
                        // year.
                        if (this.fdtmDate.Month == pointMultiple.MonthInYear && this.fdtmDate.Day == pointMultiple.DayInMonth)
                        {
                            dblMultiple = pointMultiple.Multiple;
                            boolPointMultiple = true;
                            if (Tools.GetBoolSysPara("VipPointOnLine")
                               && !Tools.GetBoolSysPara("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                if (!string.IsNullOrEmpty(pointMultiple.VipConsumerID))
                                {
                                    if (boolPointMultiple && pointMultiple.CalcCount > 0)
                                    {
                                        DateTime dtStart = DateTime.MinValue;
                                        DateTime.TryParse(this.fdtmDate.ToString("yyyy-MM-dd 00:00:00"), out dtStart);

                                        DateTime dtEnd = Tools.GetDateTime(dtStart.AddDays(1).ToString("yyyy-MM-dd 00:00:00"));

                                        string message = string.Empty;
                                        int reatilCount = VIPOnlineOperater.QueryVIPRetailCount(pointMultiple.VipConsumerID, dtStart, dtEnd, ref message);

                                        if (pointMultiple.CalcCount <= reatilCount)//已达到上限本次不算倍数积分
                                        {
                                            dblMultiple = 0;
                                            boolPointMultiple = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        break;
                }
                return boolPointMultiple;
            }
        }

        /// <summary>
        /// Settings for one point multiple, filled from table 9 by VIPPointRuleList. SetMode picks
        /// the date test in GetPointMultiple, and Multiple is the factor returned when the test
        /// passes.
        /// </summary>
        public class PointMultiple
        {
            #region 变量、属性
            private string vipConsumerID;
            /// <summary>
            /// A non-empty value lets GetPointMultiple apply the online sale count limit.
            /// </summary>
            public string VipConsumerID
            {
                get { return vipConsumerID; }
                set { vipConsumerID = value; }
            }

            private int fintCalCount;
            /// <summary>
            /// Sale count limit per period. A value of 0 or less turns the count check off.
            /// </summary>
            public int CalcCount
            {
                get { return fintCalCount; }
                set { fintCalCount = value; }
            }

            private int intMultipleType;
            public int MultipleType
            {
                get { return intMultipleType; }
                set { intMultipleType = value; }
            }

            private int intSetMode;
            public int SetMode
            {
                get { return intSetMode; }
                set { intSetMode = value; }
            }

            private int intMonthInYear;
            /// <summary>
            /// Read only by SetMode 6, together with DayInMonth.
            /// </summary>
            public int MonthInYear
            {
                get { return intMonthInYear; }
                set { intMonthInYear = value; }
            }

            private int intDayInMonth;
            /// <summary>
            /// Read by SetMode 5 alone and by SetMode 6 together with MonthInYear.
            /// </summary>
            public int DayInMonth
            {
                get { return intDayInMonth; }
                set { intDayInMonth = value; }
            }

            private int intDayInWeek;
            /// <summary>
            /// Bit mask of weekdays for SetMode 4, one bit per day from Monday 1 to Sunday 64.
            /// </summary>
            public int DayInWeek
            {
                get { return intDayInWeek; }
                set { intDayInWeek = value; }
            }

            private double dblMultiple;
            /// <summary>
            /// Factor that GetPointMultiple returns when the date test passes, then combined by the
            /// rule's CalcMode.
            /// </summary>
            public double Multiple
            {
                get { return dblMultiple; }
                set { dblMultiple = value; }
            }
            #endregion
        }
    }
}
