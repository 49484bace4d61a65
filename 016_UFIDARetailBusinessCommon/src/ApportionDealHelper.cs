/*
 * Spreads each payment of a retail sale over the sale's detail lines and writes the split back to
 * the database. With the three-argument constructor, the gathering vouchers, retail vouchers and
 * their details are loaded, plus any stored-card and gift-token tables. ApportionCalc then turns
 * every payment into settle rows, each with a list of eligible sale lines (item weights). It
 * shares out each settle row's amount by each line's remaining money, sums the pieces per
 * payment-detail and sale-line pair, and sends UPDATE statements and bulk copies inside the
 * caller's transaction. The two-table constructor serves GetOverflowData instead, which shares out
 * gift-token settlements over the items and reports how much each settlement overflows. The
 * working tables dtSettleDetail, dtItemWeights and dtApportionDetail are rebuilt by whichever path
 * runs, while the card and token tables carry online-check and usage state from one gathering
 * voucher to the next.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using System.Runtime.InteropServices;
using Newtonsoft.Json;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using System.Data.SqlClient;



namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 类名：ApportionDealHelper
    /// 功能描述：分摊核心类
    /// </summary>
    public class ApportionDealHelper
    {
        // trans
        IDbTransaction tran = null;

        // 传入的数据集合
        DataSet dsMain = null;
        /// <summary>
        /// Retail voucher headers, copied from the input set or, when that set lacks them, read
        /// through the PaymentWrite links of the gathering vouchers; SaveData writes their
        /// apportion totals.
        /// </summary>
        DataTable dtRetailVouch = null;
        /// <summary>
        /// Retail voucher lines; flotMoney minus flotApportion on each row is the money a line can
        /// still absorb, and this is the weight every allocation uses.
        /// </summary>
        DataTable dtRetailVouchDetail = null;
        DataTable dtGatheringVouch = null;
        /// <summary>
        /// Payment lines of the gathering vouchers; in the main path each row becomes one or more
        /// settle rows, and in the overflow path it is also the table handed back with new totals.
        /// </summary>
        DataTable dtGatheringVouchDetail = null;
        /// <summary>
        /// One row per payment source to be spread, keyed by fchrID; fintType is 0 for a gift
        /// token, 1 for a stored-card consumption, 2 for any other settlement and 3 for the part of
        /// a gift-token payment not covered by listed tokens, and fintLevel orders rows within a
        /// type.
        /// </summary>
        DataTable dtSettleDetail = null;
        /// <summary>
        /// Output rows for PaymentWriteDetail, one per payment line and sale line of the same
        /// voucher; they start at zero, EndCalc fills the totals, SaveData bulk-copies them and
        /// ApportionCalc returns a copy.
        /// </summary>
        DataTable dtApportion = null;
        /// <summary>
        /// Per settle row and sale line share of amount, discount and overflow; EndCalc and
        /// SaveData sum it by payment line, by sale line and by fintType.
        /// </summary>
        DataTable dtApportionDetail = null;
        DataTable dtGiftToken = null;
        DataTable dtSavingCard = null;
        /// <summary>
        /// For each settle row (same fchrID), one row per sale line that the row may be spread
        /// over; flotMoney holds the line's free money at start and flotAmount grows as settle rows
        /// consume it.
        /// </summary>
        DataTable dtItemWeights = null;
        /// <summary>
        /// Settlement style lookup (code and cash, gift-token and stored-card flags) loaded once
        /// per instance and read by GetSettleNO.
        /// </summary>
        DataTable dtAllSettle = null;
        /// <summary>
        /// Gift token items with their fchrSql item filter; GetApportionPriority and IsSuitItem
        /// read the filter from here.
        /// </summary>
        DataTable dtGiftItem = null;
        /// <summary>
        /// Extra gift token rows that InitBaseData merges into dtGiftItem when this field is
        /// non-null at that moment.
        /// </summary>
        DataTable dtUYLGiftItem = null;
        /// <summary>
        /// Set by InitDataEx when the stored-card table has rows; it gates the online card query,
        /// the card settle rows and the card write-back.
        /// </summary>
        bool IsExistCard = false;
        /// <summary>
        /// Set by InitDataEx when the gift-token table has rows; it gates the online token query
        /// and the token usage update.
        /// </summary>
        bool IsExistGiftToken = false;

        // 红蓝单标志
        bool IsBack = false;

        // 分摊操作方式（0：退货，1：GiveUp, 2：正常分摊）
        int DealType = 0;

        /// <summary>
        /// True once stored-card balances count as known: starts true for DealType 0, and becomes
        /// true after the first successful card query, so the card server is asked at most once per
        /// instance.
        /// </summary>
        bool bOnlineUpdateCard = false;

        #region 公开方法
        /// <summary>
        /// 礼券对应类型
        /// </summary>
        private DataTable dtDetailScopes = null;
        /// <summary>
        /// Plain get/set over dtDetailScopes; none of the calculation methods read it.
        /// </summary>
        public DataTable UYLGiftForItemType
        {
            set { dtDetailScopes = value; }
            get
            {
                return dtDetailScopes;
            }
        }

        /// <summary>
        /// Plain get/set over dtUYLGiftItem; InitBaseData only merges it into dtGiftItem if it is
        /// already set when InitBaseData runs, and both constructors run InitBaseData before a
        /// caller can set this property.
        /// </summary>
        public DataTable UYLGiftItem
        {
            set { dtUYLGiftItem = value; }
            get
            {
                return dtUYLGiftItem;
            }
        }

        /// <summary>
        /// 分摊核心类构造函数
        /// </summary>
        /// <param name="objITransaction">事务实例</param>
        /// <param name="ds">传入的数据集合</param>
        /// <param name="iDealType">操作方式</param>
        public ApportionDealHelper(IDbTransaction objITransaction, DataSet ds, int iDealType)
        {
            // InitBaseData loads the lookup tables and InitData copies the input tables; every
            // table taken from ds is a Copy, so the calculation never edits the caller's DataSet
            // directly.
            this.tran = objITransaction;
            this.dsMain = ds;
            DealType = iDealType;
            // With DealType 0, GetAndCheckOnLineData never queries the card server and
            // GetCardDisAmount takes ConsumeDisMoney straight from the consumption rows.
            if (DealType == 0)
            {
                bOnlineUpdateCard = true;
            }
            InitBaseData();
            InitData();
        }

        /// <summary>
        /// 分摊核心类构造函数
        /// </summary>
        /// <param name="dtRetailItemData">销售单据明细</param>
        /// <param name="dtSettle">收款单据明细</param>
        /// <param name="bBack">是否红蓝单据</param>
        public ApportionDealHelper(DataTable dtRetailItemData, DataTable dtSettle, bool bBack)
        {
            // Both tables are stored by reference, so GetOverflowData writes flotMoney and
            // flotOverflowMoney straight into the caller's dtSettle table and returns that same
            // instance.
            this.dtRetailVouchDetail = dtRetailItemData;
            this.dtGatheringVouchDetail = dtSettle;
            this.IsBack = bBack;
            // No transaction is held on this path, so its database queries all go through
            // SysPara.ConnectionString.
            InitBaseData();
        }

        /// <summary>
        /// 分摊核心接口方法
        /// </summary>
        /// <param name="dsOut">返回回写数据</param>
        /// <returns>成功返回true ,失败返回false</returns>
        public bool ApportionCalc(ref DataSet dsOut)
        {
            // Steps must run in this order: InitDataEx builds the working tables, BeginCalc fills
            // the allocation rows, EndCalc totals them and SaveData writes them. InitDataEx adds
            // columns to the input copies, so a second call on the same instance throws on a
            // duplicate column.
            bool Result = true;

            // 准备数据
            InitDataEx();

            // 开始计算数据
            Result = BeginCalc();
            // BeginCalc as written returns true; problems surface as exceptions from the lookups
            // and online checks instead.
            if (Result == false)
            {
                return false;
            }

            // 保存结果
            EndCalc();
            // SaveData rethrows any database error, so reaching the lines below means every
            // statement and bulk copy has run inside the transaction.
            Result = SaveData();
            if (IsExistCard)
            {
                // The card and token tables go out as the same instances the calculation changed,
                // carrying ConsumeMoney, ConsumeDisMoney, flotUseAmount, fchrState and the other
                // added columns.
                dsOut.Tables.Add(dtSavingCard);
            }
            if (IsExistGiftToken)
            {
                dsOut.Tables.Add(dtGiftToken);
            }
            // A copy is needed because SaveData has already put dtApportion into its own DataSet
            // for the bulk copy, and a DataTable can belong to only one DataSet at a time.
            dsOut.Tables.Add(dtApportion.Copy());

            return Result;
        }

        /// <summary>
        /// 获取溢出部分数据
        /// </summary>
        /// <returns>返回收款明细表数据</returns>
        public DataTable GetOverflowData()
        {
            // For a red document (IsBack true), dtGatheringVouchDetail comes back unchanged;
            // otherwise its gift-token rows get new flotMoney and flotOverflowMoney totals.
            bool Result = true;
            if (!IsBack)
            {
                // 准备数据
                CreateDataSourceForOverflow();
                DealDataForOverflow();

                // 开始计算数据
                Result = BeginCalcOverflow();
                if (Result == false)
                {
                    return null;
                }

                // 保存计算结果
                Result = EndCalcOverflow();
                if (Result == false)
                {
                    return null;
                }
            }

            // The returned table is the instance given to the constructor, not a copy.
            return dtGatheringVouchDetail;
        }
        #endregion


        #region 核心类属性及方法 公共
        /// <summary>
        /// 初始化数据集数据
        /// </summary>
        private void InitData()
        {
            // Both strings are reused for the RetailVouch fallback and then the RetailVouchDetail
            // fallback, which is why they are reset before each use.
            string strSql = "";
            string strVouchID = "";
            if (dsMain != null)
            {
                if (dsMain.Tables.Count > 0)
                {
                    #region 初始化传入的数据集
                    // GatheringVouch and GatheringVouchDetail are both required; a missing table
                    // stops construction with an exception.
                    if (dsMain.Tables.Contains("GatheringVouch"))
                    {
                        this.dtGatheringVouch = dsMain.Tables["GatheringVouch"].Copy();
                    }
                    else
                    {
                        throw new Exception("数据集中不包含收款表！");
                    }

                    if (dsMain.Tables.Contains("GatheringVouchDetail"))
                    {
                        this.dtGatheringVouchDetail = dsMain.Tables["GatheringVouchDetail"].Copy();
                    }
                    else
                    {
                        throw new Exception("数据集中不包含收款明细表！");
                    }

                    if (dsMain.Tables.Contains("RetailVouch"))
                    {
                        this.dtRetailVouch = dsMain.Tables["RetailVouch"].Copy();
                    }
                    else
                    {
                        // The RetailVouch fallback needs at least one gathering header, since the
                        // header IDs are the only way to find the retail vouchers.
                        if (dtGatheringVouch == null || dtGatheringVouch.Rows.Count <= 0)
                        {
                            throw new Exception("收款表为空或不包含数据！");
                        }

                        strSql = "";
                        strVouchID = "";
                        // Builds a quoted, comma-separated ID list with single quotes doubled,
                        // e.g. IDs A and B give 'A','B' for the IN clause.
                        foreach (DataRow dr in dtGatheringVouch.Rows)
                        {
                            if (strVouchID.Length == 0)
                            {
                                strVouchID += "'" + dr["fchrGatheringVouchID"].ToString().Replace("'", "''") + "'";
                            }
                            else
                            {
                                strVouchID += ",'" + dr["fchrGatheringVouchID"].ToString().Replace("'", "''") + "'";
                            }
                        }

                        if (strVouchID.Length > 0)
                        {
                            // Runs on the caller's transaction, so rows written earlier in the
                            // same transaction are visible to this query.
                            strSql = "Select RetailVouch.* from RetailVouch WITH(NOLOCK) INNER JOIN PaymentWrite  WITH(NOLOCK) ON RetailVouch.fchrRetailVouchID = PaymentWrite.fchrRetailVouchID  where PaymentWrite.fchrGatheringVouchID IN (" + strVouchID + ")";
                            DataSet dsTemp = SqlAccess.ExecuteDataset(tran, CommandType.Text, strSql);
                            if (dsTemp != null && dsTemp.Tables.Count > 0)
                            {
                                dsTemp.Tables[0].TableName = "RetailVouch";
                                this.dtRetailVouch = dsTemp.Tables[0].Copy();
                            }
                        }
                    }

                    if (dsMain.Tables.Contains("RetailVouchDetail"))
                    {
                        this.dtRetailVouchDetail = dsMain.Tables["RetailVouchDetail"].Copy();
                    }
                    else
                    {
                        // Fetching lines from the database needs the retail headers, whether those
                        // came from the input set or from the query above.
                        if (dtRetailVouch == null || dtRetailVouch.Rows.Count <= 0)
                        {
                            throw new Exception("零售单主表为空或不包含数据！");
                        }

                        strSql = "";
                        strVouchID = "";
                        foreach (DataRow dr in dtRetailVouch.Rows)
                        {
                            if (strVouchID.Length == 0)
                            {
                                strVouchID += "'" + dr["fchrRetailVouchID"].ToString().Replace("'", "''") + "'";
                            }
                            else
                            {
                                strVouchID += ",'" + dr["fchrRetailVouchID"].ToString().Replace("'", "''") + "'";
                            }
                        }

                        if (strVouchID.Length > 0)
                        {
                            // flotMoney is recomputed: a dynamic promotion uses real price ×
                            // quantity − discount, and otherwise the stored flotMoney is kept only
                            // when the real price is 0 or null. Example: price 10, quantity 3,
                            // discount 2 gives 28. For fintPresellState 5 or 6, flotApportion
                            // reads as 0, so the whole line money counts as free.
                            strSql = @"SELECT RetailVouchDetail.fchrRetailVouchID,fchrRetailVouchDetailID,fchrItemID,ftinOrder,
                                    (CASE WHEN Promotion.fbitIsDynamic = 1 THEN flotRealPrice*flotQuantity-ISNULL(flotDiscount,0)
                                     ELSE  (CASE ISNULL(flotRealPrice,0) WHEN 0 THEN  flotMoney ELSE  flotRealPrice*flotQuantity-ISNULL(flotDiscount,0) END)  
                                     END) AS flotMoney,(CASE WHEN (fintPresellState=5 OR fintPresellState=6) THEN 0 ELSE flotApportion END) AS  flotApportion 
                                    FROM RetailVouchDetail 
                                    INNER JOIN RetailVouch ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID 
                                    LEFT OUTER JOIN Promotion ON  RetailVouchDetail.fchrPromotionID = Promotion.fchrPromotionID
                                    WHERE RetailVouchDetail.fchrRetailVouchID IN (" + strVouchID + ")";
                            DataSet dsTemp = SqlAccess.ExecuteDataset(tran, CommandType.Text, strSql);
                            if (dsTemp != null && dsTemp.Tables.Count > 0)
                            {
                                dsTemp.Tables[0].TableName = "RetailVouchDetail";
                                this.dtRetailVouchDetail = dsTemp.Tables[0].Copy();
                            }
                        }
                    }

                    // Stored-card consumption rows and gift-token rows are optional; when they are
                    // absent, the matching IsExist flag stays false and those branches are
                    // skipped.
                    if (dsMain.Tables.Contains("SavingCardConsumeNote"))
                    {
                        this.dtSavingCard = dsMain.Tables["SavingCardConsumeNote"].Copy();
                    }

                    if (dsMain.Tables.Contains("GiftTokenTable"))
                    {
                        this.dtGiftToken = dsMain.Tables["GiftTokenTable"].Copy();
                    }
                    #endregion
                }
                else
                {
                    // An empty DataSet and a null one raise the same message.
                    throw new Exception("传入数据集为空！");
                }
            }
            else
            {
                throw new Exception("传入数据集为空！");
            }
        }

        /// <summary>
        /// 初始化基础数据
        /// </summary>
        private void InitBaseData()
        {
            // Each table is loaded only while its field is null, using SysPara.ConnectionString
            // rather than the transaction, so these reads do not see rows written earlier in the
            // caller's transaction.
            string strSql = "";
            try
            {
                if (dtAllSettle == null)
                {
                    strSql = "";
                    strSql = "SELECT fchrSettleID,fchrSettleCode,fbitCash,fbitIsGiftToken,fbitIsStoredCard FROM SettleStyle WITH(NOLOCK)";
                    // Every settlement style is read in one query, so GetSettleNO can look codes
                    // up in memory for each settle row.
                    dtAllSettle = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                }


                if (dtGiftItem == null)
                {
                    strSql = "";
                    strSql = "SELECT I.fchrItemID,SGT.fchrSettleID,I.fchrItemCode,I.fdtmGiftInvalidate,I.fchrSql,I.fintBackRule,I.flotQuotePrice ";
                    strSql += " FROM Item I WITH(NOLOCK)  ";
                    strSql += "INNER JOIN SettleGiftToken SGT WITH(NOLOCK) ON I.fchrItemID = SGT.fchrItemID";
                    // Gift token items joined to their settlement styles; an item linked to
                    // several styles gives several rows, and the lookups below take the first
                    // match by item ID.
                    dtGiftItem = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    #region 余利券存储数据
                    if (dtUYLGiftItem != null)
                    {
                        DataRow drTemp = null;
                        bool bIsCorrect;
                        //获取列名跟数据类型对应
                        foreach (DataRow dtRow in dtUYLGiftItem.Rows)
                        {
                            // Each merged row copies only the columns whose names exist in both
                            // tables; a row that shares no column is dropped rather than added
                            // empty.
                            drTemp = dtGiftItem.NewRow();
                            bIsCorrect = false;
                            foreach (DataColumn dr in dtGiftItem.Columns)
                            {
                                if (dtUYLGiftItem.Columns.Contains(dr.ColumnName))
                                {
                                    drTemp[dr.ColumnName] = dtRow[dr.ColumnName];
                                    if (!bIsCorrect)
                                    {
                                        bIsCorrect = true;
                                    }
                                }
                            }
                            if (bIsCorrect)
                            {
                                dtGiftItem.Rows.Add(drTemp);
                            }
                        }
                        // Accepting the merged rows makes them look like loaded data to later
                        // Select and Compute calls.
                        dtGiftItem.AcceptChanges();
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // The new exception carries the full text of the original, stack included, in its
                // message, but not its type.
                throw new Exception(ex.ToString());
            }
        }

        /// <summary>
        /// 准备数据
        /// </summary>
        private void InitDataEx()
        {
            // The flags depend only on row counts; an empty table counts as absent for the whole
            // run.
            if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
            {
                IsExistGiftToken = true;
            }
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                IsExistCard = true;
            }
            // CreateDataSource must run before DealData, because DealData fills the tables and
            // columns that CreateDataSource creates.
            CreateDataSource();
            DealData();
        }

        /// <summary>
        /// 创建临时数据集
        /// </summary>
        private void CreateDataSource()
        {
            // fbitCalc on a gathering header becomes 1 when its online check failed; SaveData
            // turns 1 into fbitApportion 0 and any other value into 1.
            this.dtGatheringVouch.Columns.Add("fbitCalc", typeof(int));
            this.dtGatheringVouch.Columns["fbitCalc"].DefaultValue = 0;

            // Settle rows are filled with double literals for fintType and fintLevel; the Int32
            // columns convert them, which the sort in BeginCalc then relies on.
            dtSettleDetail = new DataTable();
            dtSettleDetail.TableName = "DTSettleDetail";
            dtSettleDetail.Columns.Add("fchrID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrGatheringVouchID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrSettleID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrSettleNO", typeof(string));
            dtSettleDetail.Columns.Add("fchrGiftTokenID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrCode", typeof(string));
            dtSettleDetail.Columns.Add("fintType", typeof(System.Int32));
            dtSettleDetail.Columns.Add("fintLevel", typeof(System.Int32));
            dtSettleDetail.Columns.Add("flotAmount", typeof(System.Double));
            dtSettleDetail.Columns.Add("flotDisAmount", typeof(System.Double));

            // The weight rows carry fchrGatheringVouchID so that UpdateItemData can spread
            // consumption to the other settle rows of the same gathering voucher.
            dtItemWeights = new DataTable();
            dtItemWeights.TableName = "DTItemWeight";
            dtItemWeights.Columns.Add("fchrID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrGatheringVouchID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrRetailVouchDetailID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrItemID", typeof(System.Guid));
            dtItemWeights.Columns.Add("ftinOrder", typeof(System.Int32));
            dtItemWeights.Columns.Add("flotMoney", typeof(System.Double));
            dtItemWeights.Columns.Add("flotAmount", typeof(System.Double));
            dtItemWeights.Columns.Add("flotDisAmount", typeof(System.Double));

            // The table name and columns here are what the DataSet passed to ExecuteSqlBulkCopy
            // carries; the amounts are Decimal, while the working tables use Double.
            dtApportion = new DataTable();
            dtApportion.TableName = "PaymentWriteDetail";
            dtApportion.Columns.Add("fchrPaymentWriteDetailID", typeof(System.Guid));
            dtApportion.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtApportion.Columns.Add("fchrRetailVouchDetailID", typeof(System.Guid));
            dtApportion.Columns.Add("flotAmount", typeof(System.Decimal));
            dtApportion.Columns.Add("flotDiscountAmount", typeof(System.Decimal));

            // Holds flotOverflowMoney for each share, which SaveData sums into
            // GatheringVouchDetail.flotOverflowMoney.
            dtApportionDetail = new DataTable();
            dtApportionDetail.TableName = "DTPaymentWriteDetail";
            dtApportionDetail.Columns.Add("fchrID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrRetailVouchDetailID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrSettleID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrCode", typeof(string));
            dtApportionDetail.Columns.Add("fintType", typeof(System.Int32));
            dtApportionDetail.Columns.Add("flotAmount", typeof(System.Double));
            dtApportionDetail.Columns.Add("flotDisAmount", typeof(System.Double));
            dtApportionDetail.Columns.Add("flotOverflowMoney", typeof(System.Double));

            if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
            {
                // flotAmount, flotDisAmount and fbitNegative are added only if missing, but the
                // use, online and state columns are added unconditionally, so the input token
                // table must not already have them.
                if (!dtGiftToken.Columns.Contains("flotAmount"))
                {
                    dtGiftToken.Columns.Add("flotAmount", typeof(System.Double));
                }
                if (!dtGiftToken.Columns.Contains("flotDisAmount"))
                {
                    dtGiftToken.Columns.Add("flotDisAmount", typeof(System.Double));
                }
                dtGiftToken.Columns.Add("flotUseAmount", typeof(System.Double));
                dtGiftToken.Columns.Add("flotUseDisAmount", typeof(System.Double));

                if (!dtGiftToken.Columns.Contains("fbitNegative"))
                {
                    dtGiftToken.Columns.Add("fbitNegative", typeof(System.Boolean));
                }
                // fbitOnlineUpdate and ftinUpdateOrder let GetAndCheckOnLineData find the latest
                // locally recorded state of a token code across gathering vouchers; both start at
                // 0.
                dtGiftToken.Columns.Add("fbitOnlineUpdate", typeof(System.Int32));
                this.dtGiftToken.Columns["fbitOnlineUpdate"].DefaultValue = 0;
                dtGiftToken.Columns.Add("fchrState");
                dtGiftToken.Columns.Add("ftinUpdateOrder", typeof(System.Int32));
                this.dtGiftToken.Columns["ftinUpdateOrder"].DefaultValue = 0;
            }
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                // flotOrgAmount and flotOrgDisAmount receive the card balance from the online
                // query; fbitCalc marks consumption rows already counted in GetCardDisAmount's
                // sums.
                dtSavingCard.Columns.Add("flotOrgAmount", typeof(System.Double));
                dtSavingCard.Columns.Add("flotOrgDisAmount", typeof(System.Double));
                dtSavingCard.Columns.Add("fbitCalc", typeof(System.Int32));
                this.dtSavingCard.Columns["fbitCalc"].DefaultValue = 0;
                dtSavingCard.Columns.Add("fbitOnlineUpdate", typeof(System.Int32));
                this.dtSavingCard.Columns["fbitOnlineUpdate"].DefaultValue = 0;
                dtSavingCard.Columns.Add("fchrState");
            }
        }

        /// <summary>
        /// 处理数据集数据
        /// </summary>
        private void DealData()
        {
            // For each payment line, this creates the zeroed output rows for every sale line of
            // its voucher, then settle rows and weight rows by payment kind: gift token, stored
            // card, or anything else.
            if (dtGatheringVouchDetail != null && dtGatheringVouchDetail.Rows.Count > 0)
            {
                bool bIsGiftToken = false;
                bool bIsStoredCard = false;
                string strRetailVouchID = "";
                // dtApportion has just been created, so rows here are unexpected; they are logged
                // and cleared so no pair is written twice.
                if (dtApportion.Rows.Count > 0)
                {
                    Logger.WriteLine("核销子表数据已存在：" + dtApportion.ToString());
                    dtApportion.Clear();
                }
                foreach (DataRow dr in dtGatheringVouchDetail.Rows)
                {
                    bIsGiftToken = Tools.GetBoolColumnValue(dr["fbitIsGiftToken"]);
                    bIsStoredCard = Tools.GetBoolColumnValue(dr["fbitIsStoredCard"]);

                    // Takes the first matching header; a payment line whose gathering header is
                    // missing stops with an index error.
                    DataRow[] drgatering = dtGatheringVouch.Select("fchrGatheringVouchID='" + dr["fchrGatheringVouchID"] + "'");
                    strRetailVouchID = drgatering[0]["fchrRetailVouchID"].ToString();
                    DataRow[] drRetailVouchDetails = dtRetailVouchDetail.Select("fchrRetailVouchID='" + strRetailVouchID + "'");
                    // Every sale line gets an output row for every payment line of its voucher,
                    // even if no settle row later reaches it; EndCalc then gives it zero totals.
                    if (drRetailVouchDetails != null && drRetailVouchDetails.Length > 0)
                    {
                        foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                        {
                            DataRow dr1 = drRetailVouchDetail;
                            DataRow drWrite = dtApportion.NewRow();
                            drWrite["fchrPaymentWriteDetailID"] = System.Guid.NewGuid();
                            drWrite["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                            drWrite["fchrRetailVouchDetailID"] = dr1["fchrRetailVouchDetailID"];
                            drWrite["flotAmount"] = 0.0;
                            drWrite["flotDiscountAmount"] = 0.0;
                            dtApportion.Rows.Add(drWrite);
                        }
                    }

                    // A gift-token payment yields one type 0 settle row per listed token, spread
                    // only over lines IsSuitItem accepts, plus a type 3 row for any uncovered
                    // remainder.
                    if (bIsGiftToken)
                    {
                        double fSettleMoney = 0;
                        double fGiftTokenMoney = 0;

                        fSettleMoney = Tools.GetDblColumnValue(dr["flotMoney"]);
                        // Sums the listed tokens on this payment line; the difference from the
                        // payment amount decides whether a remainder row is needed.
                        fGiftTokenMoney = Tools.GetDblColumnValue(dtGiftToken.Compute("SUM(flotAmount)", "fchrGatheringVouchDetailID='" + dr["fchrGatheringVouchDetailID"] + "'"));
                        DataRow[] dtemp = dtGiftToken.Select("fchrGatheringVouchDetailID='" + dr["fchrGatheringVouchDetailID"] + "'");
                        if (dtemp != null && dtemp.Length > 0)
                        {
                            foreach (DataRow drGiftToken in dtemp)
                            {
                                DataRow drRecord = dtSettleDetail.NewRow();
                                drRecord["fchrID"] = System.Guid.NewGuid();
                                drRecord["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                drRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                                drRecord["fchrSettleID"] = dr["fchrSettleID"];
                                // GetSettleNO throws if the settlement ID is unknown, so every
                                // settle row carries a valid settlement code for sorting.
                                drRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                                drRecord["fchrGiftTokenID"] = drGiftToken["fchrItemID"].ToString();
                                drRecord["fchrCode"] = drGiftToken["fchrGiftTokenCode"];
                                drRecord["fintType"] = 0.0;
                                // The level is the number of items the token's filter matches, so
                                // within type 0 a token valid for fewer items sorts first and gets
                                // its pick of the lines before broader tokens.
                                drRecord["fintLevel"] = GetApportionPriority(drGiftToken["fchrItemID"].ToString(), "");
                                drRecord["flotAmount"] = drGiftToken["flotAmount"];
                                drRecord["flotDisAmount"] = 0.0;
                                dtSettleDetail.Rows.Add(drRecord);
                                if (drRetailVouchDetails != null && drRetailVouchDetails.Length > 0)
                                {
                                    foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                                    {
                                        DataRow dr1 = drRetailVouchDetail;
                                        bool bSuitFlag = IsSuitItem(drRecord["fchrGiftTokenID"].ToString(), dr1["fchrItemID"].ToString(), "");

                                        if (bSuitFlag)
                                        {
                                            DataRow dr2 = dtItemWeights.NewRow();
                                            dr2["fchrID"] = drRecord["fchrID"];
                                            dr2["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                            dr2["fchrRetailVouchDetailID"] = dr1["fchrRetailVouchDetailID"];
                                            dr2["fchrItemID"] = dr1["fchrItemID"];
                                            dr2["ftinOrder"] = dr1["ftinOrder"];
                                            // Free money is line money minus what earlier runs
                                            // have already apportioned, e.g. a 100 line with 30
                                            // apportioned gives weight 70.
                                            dr2["flotMoney"] = Tools.GetDblColumnValue(dr1["flotMoney"]) - Tools.GetDblColumnValue(dr1["flotApportion"]);
                                            dr2["flotAmount"] = 0.0;
                                            dr2["flotDisAmount"] = 0.0;
                                            dtItemWeights.Rows.Add(dr2);
                                        }
                                    }
                                }
                            }
                        }
                        // Only a gap above 0.01 creates a remainder row. Example: a 100 payment
                        // covered by 95 of tokens gives a type 3 row of 5, valid on every line,
                        // with the payment line's flotOverflowMoney as its overflow.
                        if (fSettleMoney - fGiftTokenMoney > 0.01)
                        {
                            DataRow drRecord = dtSettleDetail.NewRow();
                            drRecord["fchrID"] = System.Guid.NewGuid();
                            drRecord["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                            drRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                            drRecord["fchrSettleID"] = dr["fchrSettleID"];
                            drRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                            drRecord["fchrGiftTokenID"] = DBNull.Value;
                            drRecord["fchrCode"] = DBNull.Value;
                            drRecord["fintType"] = 3.0;
                            // Level 80000 only matters within type 3, since fintType sorts first.
                            drRecord["fintLevel"] = 80000.0;
                            drRecord["flotAmount"] = fSettleMoney - fGiftTokenMoney;
                            drRecord["flotDisAmount"] = dr["flotOverflowMoney"];
                            dtSettleDetail.Rows.Add(drRecord);
                            if (drRetailVouchDetails != null && drRetailVouchDetails.Length > 0)
                            {
                                foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                                {
                                    DataRow dr1 = drRetailVouchDetail;
                                    DataRow dr2 = dtItemWeights.NewRow();
                                    dr2["fchrID"] = drRecord["fchrID"];
                                    dr2["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                    dr2["fchrRetailVouchDetailID"] = dr1["fchrRetailVouchDetailID"];
                                    dr2["fchrItemID"] = dr1["fchrItemID"];
                                    dr2["ftinOrder"] = dr1["ftinOrder"];
                                    dr2["flotMoney"] = Tools.GetDblColumnValue(dr1["flotMoney"]) - Tools.GetDblColumnValue(dr1["flotApportion"]);
                                    dr2["flotAmount"] = 0.0;
                                    dr2["flotDisAmount"] = 0.0;
                                    dtItemWeights.Rows.Add(dr2);
                                }
                            }
                        }
                    }
                    else if (IsExistCard && bIsStoredCard)
                    {
                        // Matches consumption rows whose gathering ID text contains this voucher's
                        // ID and whose SettleID equals this line's settlement; each match becomes
                        // its own type 1 settle row.
                        DataRow[] drTemp = dtSavingCard.Select("convert(fchrGatheringVouchID,'System.String') like '%" + dr["fchrGatheringVouchID"] + "%' And convert(SettleID,'System.String')='" + dr["fchrSettleID"] + "'");
                        if (drTemp != null && drTemp.Length > 0)
                        {
                            foreach (DataRow drCard in drTemp)
                            {
                                DataRow drRecord = dtSettleDetail.NewRow();
                                drRecord["fchrID"] = System.Guid.NewGuid();
                                drRecord["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                drRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                                drRecord["fchrSettleID"] = dr["fchrSettleID"];
                                drRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                                drRecord["fchrGiftTokenID"] = DBNull.Value;
                                drRecord["fchrCode"] = drCard["cardcode"];
                                drRecord["fintType"] = 1.0;
                                drRecord["fintLevel"] = 10000.0;
                                // The card row pays exactly ConsumeMoney; its discount is found
                                // later by GetCardDisAmount.
                                drRecord["flotAmount"] = drCard["ConsumeMoney"];
                                drRecord["flotDisAmount"] = 0.0;
                                dtSettleDetail.Rows.Add(drRecord);
                                if (drRetailVouchDetails != null && drRetailVouchDetails.Length > 0)
                                {
                                    foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                                    {
                                        DataRow dr1 = drRetailVouchDetail;
                                        DataRow dr2 = dtItemWeights.NewRow();
                                        dr2["fchrID"] = drRecord["fchrID"];
                                        dr2["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                        dr2["fchrRetailVouchDetailID"] = dr1["fchrRetailVouchDetailID"];
                                        dr2["fchrItemID"] = dr1["fchrItemID"];
                                        dr2["ftinOrder"] = dr1["ftinOrder"];
                                        dr2["flotMoney"] = Tools.GetDblColumnValue(dr1["flotMoney"]) - Tools.GetDblColumnValue(dr1["flotApportion"]);
                                        dr2["flotAmount"] = 0.0;
                                        dr2["flotDisAmount"] = 0.0;
                                        dtItemWeights.Rows.Add(dr2);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Any other payment, including a stored-card payment when no card table
                        // was given, becomes one type 2 row of the line's full money, valid on
                        // every sale line.
                        DataRow drRecord = dtSettleDetail.NewRow();
                        drRecord["fchrID"] = System.Guid.NewGuid();
                        drRecord["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                        drRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                        drRecord["fchrSettleID"] = dr["fchrSettleID"];
                        drRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                        drRecord["fchrGiftTokenID"] = DBNull.Value;
                        drRecord["fchrCode"] = DBNull.Value;
                        drRecord["fintType"] = 2.0;
                        drRecord["fintLevel"] = 20000.0;
                        drRecord["flotAmount"] = dr["flotMoney"];
                        drRecord["flotDisAmount"] = 0.0;
                        dtSettleDetail.Rows.Add(drRecord);
                        if (drRetailVouchDetails != null && drRetailVouchDetails.Length > 0)
                        {
                            foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                            {
                                DataRow dr1 = drRetailVouchDetail;
                                DataRow dr2 = dtItemWeights.NewRow();
                                dr2["fchrID"] = drRecord["fchrID"];
                                dr2["fchrGatheringVouchID"] = dr["fchrGatheringVouchID"];
                                dr2["fchrRetailVouchDetailID"] = dr1["fchrRetailVouchDetailID"];
                                dr2["fchrItemID"] = dr1["fchrItemID"];
                                dr2["ftinOrder"] = dr1["ftinOrder"];
                                dr2["flotMoney"] = Tools.GetDblColumnValue(dr1["flotMoney"]) - Tools.GetDblColumnValue(dr1["flotApportion"]);
                                dr2["flotAmount"] = 0.0;
                                dr2["flotDisAmount"] = 0.0;
                                dtItemWeights.Rows.Add(dr2);
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// 计算分摊过程
        /// </summary>
        /// <returns>成功返回true ,失败返回false</returns>
        private bool BeginCalc()
        {
            // Gathering vouchers are handled in date order, so earlier vouchers use up line
            // capacity and card or token balances first.
            bool bResult = true;

            //将收款表按日期排序
            DataRow[] drGatherings = dtGatheringVouch.Select("", "fdtmDate ASC");
            foreach (DataRow drGathering in drGatherings)
            {
                bool bOnlineResult = false;
                bool bNegative = false;
                bool bFirstUse = false;
                string strRetailVouchID = "";
                bNegative = Tools.GetBoolColumnValue(drGathering["fbitNegative"]);
                strRetailVouchID = Tools.GetStringColumnValue(drGathering["fchrRetailVouchID"]);
                // The online check runs once per gathering voucher, before its settle rows, and
                // only if the run has cards or tokens at all; its result decides fbitCalc and
                // whether token discounts are kept.
                if (IsExistCard || IsExistGiftToken)
                {
                    bOnlineResult = GetAndCheckOnLineData(drGathering["fchrGatheringVouchID"].ToString(), bNegative, Tools.GetDateTime(drGathering["fdtmDate"].ToString()));
                    bFirstUse = true;
                }

                // Order matters: tokens (type 0) go before cards (1), plain settlements (2) and
                // token remainders (3); within a type the order is level, code and settlement
                // code. Each row sees the capacity left by the rows before it.
                DataRow[] drTotals = dtSettleDetail.Select("fchrGatheringVouchID='" + drGathering["fchrGatheringVouchID"].ToString() + "'", "fintType ASC,fintLevel ASC,fchrCode ASC,fchrSettleNO ASC");
                foreach (DataRow drTotal in drTotals)
                {
                    string fintType = "";
                    double dMaxMoney = 0;
                    double dMaxDisAmount = 0;
                    double dPayMoney = 0;
                    double dNeedMoney = 0;
                    double dAllocateRate = 0;
                    double dNeedDisAmount = 0;
                    double dRate = 0;
                    DataRow[] drItemWeights = null;
                    fintType = drTotal["fintType"].ToString();
                    // Capacity is the free money of this row's lines minus what earlier settle
                    // rows already took. Example: lines with 70 and 30 free, 20 taken, give 80.
                    dMaxMoney = Tools.GetDblColumnValue(dtItemWeights.Compute("SUM(flotMoney)", "fchrID='" + drTotal["fchrID"] + "'"));
                    dMaxDisAmount = Tools.GetDblColumnValue(dtItemWeights.Compute("SUM(flotAmount)", "fchrID='" + drTotal["fchrID"] + "'"));
                    dAllocateRate = dMaxMoney - dMaxDisAmount;
                    switch (fintType)
                    {
                        // When the token needs more than the capacity, the excess becomes overflow
                        // and the discount drops by the unused part. Example: token 50, discount
                        // 10, capacity 40 gives pay 40, discount 10 − (50 − 40) = 0 and overflow
                        // 10.
                        case "0":
                            //礼品券，需要判断是否有足够消费空间,如果没有满足就有多少消费多少。
                            dMaxMoney = Tools.GetDblColumnValue(dtGiftToken.Compute("Max(flotAmount)", "fchrGiftTokenCode='" + drTotal["fchrCode"] + "'"));
                            dMaxDisAmount = Tools.GetDblColumnValue(dtGiftToken.Compute("Max(flotDisAmount)", "fchrGiftTokenCode='" + drTotal["fchrCode"] + "'"));
                            if (dAllocateRate >= dMaxMoney)
                            {
                                dPayMoney = dMaxMoney;
                                dNeedDisAmount = dMaxDisAmount;
                            }
                            else
                            {
                                dPayMoney = dAllocateRate;
                                dNeedDisAmount = dMaxDisAmount - (dMaxMoney - dPayMoney);
                                dNeedMoney = dMaxMoney - dAllocateRate;
                            }
                            break;
                        case "1":
                            //储值卡
                            dPayMoney = Math.Abs(Tools.GetDblColumnValue(drTotal["flotAmount"]));
                            // For DealType other than 1, GetCardDisAmount also marks this
                            // voucher's consumption rows with fbitCalc 1, and that flag changes
                            // later balance sums.
                            dNeedDisAmount = GetCardDisAmount(drGathering["fchrGatheringVouchID"].ToString(), strRetailVouchID, bNegative, drTotal["fchrCode"].ToString(), Tools.GetDblColumnValue(drTotal["flotAmount"]));
                            dNeedMoney = 0;
                            break;
                        case "2":
                            dPayMoney = Tools.GetDblColumnValue(drTotal["flotAmount"]);
                            dNeedDisAmount = 0;
                            dNeedMoney = 0;
                            break;
                        case "3":
                            dPayMoney = Tools.GetDblColumnValue(drTotal["flotAmount"]);
                            dNeedDisAmount = 0;
                            // For a remainder row, the overflow to spread is the flotDisAmount
                            // that DealData copied from the payment line's flotOverflowMoney.
                            dNeedMoney = Tools.GetDblColumnValue(drTotal["flotDisAmount"]);
                            break;
                        default:
                            break;
                    }

                    double dApportion = 0;
                    double dApportionDis = 0;
                    double dApportionMoney = 0;
                    double dSumApportion = 0;
                    double dSumApportionDis = 0;
                    double dSumApportionMoney = 0;
                    int iMax = 0;
                    int iRecord = 0;
                    // Sorting by free money ascending puts the line with the most money last, so
                    // that line absorbs the rounding remainder.
                    drItemWeights = dtItemWeights.Select("fchrID='" + drTotal["fchrID"].ToString() + "'", "flotMoney ASC");
                    iMax = drItemWeights.Length;
                    foreach (DataRow drItemWeight in drItemWeights)
                    {
                        iRecord++;
                        // Each line but the last gets its share of capacity, e.g. capacity 80 and
                        // a line with 50 free gives rate 0.625, so 25 of a 40 payment.
                        if (iRecord != iMax)
                        {
                            ///计算分摊部分
                            dApportion = Tools.GetDblColumnValue(drItemWeight["flotMoney"]) - Tools.GetDblColumnValue(drItemWeight["flotAmount"]);
                            // Zero capacity gives every line but the last a zero share, so the
                            // whole amount falls on the last line.
                            if (dAllocateRate == 0)
                            {
                                dRate = 0;
                            }
                            else
                            {
                                dRate = dApportion / dAllocateRate;
                            }
                            dApportion = dRate * dPayMoney;
                            switch (fintType)
                            {
                                case "0":
                                    dApportionDis = dRate * dNeedDisAmount;
                                    dApportionMoney = dRate * dNeedMoney;
                                    break;
                                case "1":
                                    dApportionDis = dRate * dNeedDisAmount;
                                    dApportionMoney = 0;
                                    break;
                                case "2":
                                    dApportionDis = 0;
                                    dApportionMoney = 0;
                                    break;
                                case "3":
                                    dApportionDis = 0;
                                    dApportionMoney = 0;
                                    break;
                            }
                            //避免出现两个半分钱
                            dApportion = Tools.GetDblColumnValue(dApportion.ToString(SysPara.FormatMoney()));
                            dApportionDis = Tools.GetDblColumnValue(dApportionDis.ToString(SysPara.FormatMoney()));
                            dApportionMoney = Tools.GetDblColumnValue(dApportionMoney.ToString(SysPara.FormatMoney()));
                            dSumApportion += dApportion;
                            dSumApportionDis += dApportionDis;
                            dSumApportionMoney += dApportionMoney;
                        }
                        else
                        {
                            ///计算分摊部分
                            dApportion = dPayMoney - dSumApportion;
                            dApportionDis = dNeedDisAmount - dSumApportionDis;
                            dApportionMoney = dNeedMoney - dSumApportionMoney;
                            dApportion = Tools.GetDblColumnValue(dApportion.ToString(SysPara.FormatMoney()));
                            dApportionDis = Tools.GetDblColumnValue(dApportionDis.ToString(SysPara.FormatMoney()));
                            dApportionMoney = Tools.GetDblColumnValue(dApportionMoney.ToString(SysPara.FormatMoney()));
                            dSumApportion = 0;
                            dSumApportionDis = 0;
                            dSumApportionMoney = 0;
                        }

                        DataRow drApportionDetail = dtApportionDetail.NewRow();
                        drApportionDetail["fchrID"] = System.Guid.NewGuid();
                        drApportionDetail["fchrGatheringVouchDetailID"] = drTotal["fchrGatheringVouchDetailID"];
                        drApportionDetail["fchrRetailVouchDetailID"] = drItemWeight["fchrRetailVouchDetailID"];
                        drApportionDetail["fchrSettleID"] = drTotal["fchrSettleID"];
                        drApportionDetail["fchrCode"] = drTotal["fchrCode"];
                        drApportionDetail["fintType"] = drTotal["fintType"];
                        drApportionDetail["flotAmount"] = dApportion;
                        drApportionDetail["flotDisAmount"] = dApportionDis;
                        drApportionDetail["flotOverflowMoney"] = dApportionMoney;
                        dtApportionDetail.Rows.Add(drApportionDetail);
                        // Consumption is added to every weight row of this gathering, line and
                        // item, so later settle rows of the same gathering see less capacity on
                        // that line.
                        UpdateItemData(drGathering["fchrGatheringVouchID"].ToString(), drItemWeight["fchrRetailVouchDetailID"].ToString(), drItemWeight["fchrItemID"].ToString(), dApportion, dApportionDis);
                    }

                    dtItemWeights.AcceptChanges();
                    dtApportionDetail.AcceptChanges();
                    #region 计算扣减券的已使用额度
                    if (IsExistCard || IsExistGiftToken)
                    {
                        // A failed online check marks the header with fbitCalc 1, which SaveData
                        // writes out as fbitApportion 0.
                        if (!bOnlineResult)
                        {
                            drGathering["fbitCalc"] = 1;
                            dtGatheringVouch.AcceptChanges();
                        }

                        // Records what the token or card actually paid; types 2 and 3 return at
                        // once inside the method.
                        UpdateGiftAndCardDisAmount(fintType, drGathering["fchrGatheringVouchID"].ToString(), drTotal["fchrCode"].ToString(), drTotal["fchrGatheringVouchDetailID"].ToString(), dPayMoney, dNeedDisAmount, bNegative, bOnlineResult);
                    }
                    else
                    {
                        drGathering["fbitCalc"] = 0;
                        dtGatheringVouch.AcceptChanges();
                    }
                    #endregion
                }
            }
            return bResult;
        }

        /// <summary>
        /// 总计部分
        /// </summary>
        private void EndCalc()
        {
            // Each output pair gets the sums over every settle row of its payment line and sale
            // line. Example: a token share of 25 and a remainder share of 5 on one line total 30.
            double dCou;
            double dDou;
            string strWhere = "";
            if (dtApportion != null && dtApportion.Rows.Count > 0)
            {
                foreach (DataRow dr in dtApportion.Rows)
                {
                    dCou = 0;
                    dDou = 0;
                    strWhere = "fchrGatheringVouchDetailID='{0}' And fchrRetailVouchDetailID='{1}'";
                    strWhere = string.Format(strWhere, dr["fchrGatheringVouchDetailID"].ToString(), dr["fchrRetailVouchDetailID"].ToString());

                    dCou = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotAmount)", strWhere));
                    dDou = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotDisAmount)", strWhere));
                    dr["flotAmount"] = dCou;
                    dr["flotDiscountAmount"] = dDou;
                }
                // Accepting the totals matters because the DataTable goes to the bulk copy in
                // SaveData.
                this.dtApportion.AcceptChanges();
            }
        }

        /// <summary>
        /// 更新数据
        /// </summary>
        /// <returns>成功返回true ,失败返回false</returns>
        private bool SaveData()
        {
            // All updates go into one SQL batch that is sent whenever it grows past 50000
            // characters and once more at the end, always through the caller's transaction.
            bool bResult = true;
            try
            {
                StringBuilder strSqlUpdate = new StringBuilder();
                string strSql = "";
                double dApportionGift = 0;
                double dApportionCard = 0;
                double dApportionMainGift = 0;
                double dApportionMainCard = 0;
                double dApportionDetailGift = 0;
                double dApportionDetailCard = 0;
                double dApportionMainAll = 0;
                double dApportionDetailAll = 0;
                double dCardApportionDetail = 0;
                double dApportionMainGiftDis = 0;
                double dApportionMainCardDis = 0;
                bool bNegative = false;
                int iState = 0;

                if (dtGatheringVouch != null && dtGatheringVouch.Rows.Count > 0)
                {
                    // DealType 1 writes ftinOffLine 3 on every gathering voucher; any other
                    // DealType writes 0.
                    if (DealType == 1)
                    {
                        iState = 3;
                    }
                    DataRow[] drGatherings = dtGatheringVouch.Select("", "fdtmDate ASC");
                    foreach (DataRow drGathering in drGatherings)
                    {
                        int iOnLineState = 0;
                        // fbitCalc "1" (online check failed) gives state 0, and anything else
                        // gives 1; the same value goes to fbitApportion on the gathering and
                        // retail headers.
                        if (Tools.GetStringColumnValue(drGathering["fbitCalc"]) == "1")
                        {
                            iOnLineState = 0;
                        }
                        else
                        {
                            iOnLineState = 1;
                        }
                        bNegative = Tools.GetBoolColumnValue(drGathering["fbitNegative"]);
                        DataRow[] drDetails = dtGatheringVouchDetail.Select("fchrGatheringVouchID='" + drGathering["fchrGatheringVouchID"] + "'");
                        foreach (DataRow dr2 in drDetails)
                        {
                            // A payment line's discount apportion is the sum of its output rows,
                            // and its overflow is the sum of the overflow shares of all its settle
                            // rows.
                            dApportionDetailAll = Tools.GetDblColumnValue(dtApportion.Compute("SUM(flotDiscountAmount)", "fchrGatheringVouchDetailID='" + dr2["fchrGatheringVouchDetailID"] + "'"));
                            dCardApportionDetail = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotOverflowMoney)", "fchrGatheringVouchDetailID='" + dr2["fchrGatheringVouchDetailID"] + "'"));

                            strSql = "Update dbo.GatheringVouchDetail Set flotDisApportion = '{0}',flotOverflowMoney = '{1}' Where fchrGatheringVouchDetailID = '{2}' ;";
                            strSqlUpdate.AppendFormat(strSql, dApportionDetailAll.ToString(), dCardApportionDetail, dr2["fchrGatheringVouchDetailID"].ToString().Replace("'", "''"));
                            strSqlUpdate.AppendLine();
                        }
                        strSql = "Update dbo.GatheringVouch Set fbitApportion = {0}, ftinOffLine = {2}  Where fchrGatheringVouchID= '{1}';";
                        strSqlUpdate.AppendFormat(strSql, iOnLineState.ToString(), drGathering["fchrGatheringVouchID"].ToString().Replace("'", "''"), iState.ToString());
                        strSqlUpdate.AppendLine();
                        if (dtRetailVouch != null && dtRetailVouch.Rows.Count > 0)
                        {
                            dApportionMainGift = 0;
                            dApportionMainCard = 0;
                            dApportionMainGiftDis = 0;
                            dApportionMainCardDis = 0;
                            //判断吊点红蓝字---抵扣额是否倒点
                            DataRow[] dr = dtRetailVouch.Select("fchrRetailVouchID='" + drGathering["fchrRetailVouchID"] + "'");
                            foreach (DataRow dr1 in dr)
                            {
                                bNegative = Tools.GetBoolColumnValue(dr1["fbitNegative"]);
                                DataRow[] drRetailVouchDetail = dtRetailVouchDetail.Select("fchrRetailVouchID='" + dr1["fchrRetailVouchID"] + "'");
                                foreach (DataRow dr2 in drRetailVouchDetail)
                                {
                                    // Types 0 and 3 count as gift apportion and type 1 as card
                                    // apportion; type 2 only adds to the total.
                                    dApportionGift = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotAmount)", "fchrRetailVouchDetailID='" + dr2["fchrRetailVouchDetailID"] + "' AND (fintType=0 OR fintType=3)"));
                                    dApportionDetailGift = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotDisAmount)", "fchrRetailVouchDetailID='" + dr2["fchrRetailVouchDetailID"] + "' AND (fintType=0 OR fintType=3)"));

                                    dApportionCard = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotAmount)", "fchrRetailVouchDetailID='" + dr2["fchrRetailVouchDetailID"] + "' AND fintType=1"));
                                    dApportionDetailCard = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotDisAmount)", "fchrRetailVouchDetailID='" + dr2["fchrRetailVouchDetailID"] + "' AND fintType=1"));

                                    dApportionMainAll = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotAmount)", "fchrRetailVouchDetailID='" + dr2["fchrRetailVouchDetailID"] + "'"));

                                    // flotApportion is increased by this run's total rather than
                                    // replaced, so it builds up across runs; this keeps the
                                    // free-money weights in later runs right.
                                    strSql = "Update dbo.RetailVouchDetail Set flotGiftApportion = '{0}',flotGiftDisApportion = '{1}', flotCardApportion = '{2}',flotCardDisApportion = '{3}',flotApportion = flotApportion + '{4}'  Where fchrRetailVouchDetailId = '{5}' ;";
                                    strSqlUpdate.AppendFormat(strSql, dApportionGift.ToString(), dApportionDetailGift.ToString(), dApportionCard.ToString(), dApportionDetailCard.ToString(), dApportionMainAll.ToString(), dr2["fchrRetailVouchDetailID"].ToString().Replace("'", "''"));
                                    strSqlUpdate.AppendLine();
                                    dApportionMainGift += dApportionGift;
                                    dApportionMainCard += dApportionCard;
                                    dApportionMainGiftDis += dApportionDetailGift;
                                    dApportionMainCardDis += dApportionDetailCard;
                                }
                                // Header totals are the sums over the lines of this retail voucher
                                // in this run, and they replace the stored values.
                                strSql = "Update dbo.RetailVouch Set fbitApportion = {0},  flotGiftApportion = '{1}',flotGiftDisApportion = '{2}', flotCardApportion = '{3}',flotCardDisApportion = '{4}' Where fchrRetailVouchID='{5}';";
                                strSqlUpdate.AppendFormat(strSql, iOnLineState, dApportionMainGift.ToString(), dApportionMainGiftDis.ToString(), dApportionMainCard.ToString(), dApportionMainCardDis.ToString(), dr1["fchrRetailVouchID"].ToString().Replace("'", "''"));
                                strSqlUpdate.AppendLine();
                            }
                        }
                        // Card discounts are written back only when DealType is not 0, and only
                        // for consumption rows the online query touched, matched by gathering ID
                        // text.
                        if (IsExistCard && DealType != 0)
                        {
                            //红蓝单储值卡金额变化
                            DataRow[] dr = dtSavingCard.Select("fbitOnlineUpdate=1 And convert(fchrGatheringVouchID,'System.String') LIKE '%" + drGathering["fchrGatheringVouchID"] + "%'");
                            foreach (DataRow dr1 in dr)
                            {
                                dApportionCard = Tools.GetDblColumnValue(dr1["ConsumeMoney"]);
                                dApportionDetailCard = Tools.GetDblColumnValue(dr1["ConsumeDisMoney"]);
                                strSql = "Update dbo.SavingCardConsumeNote Set ConsumeDisMoney = '{0}'  Where fchrGatheringVouchID = '{1}';";
                                strSqlUpdate.AppendFormat(strSql, dApportionDetailCard.ToString(), dr1["fchrGatheringVouchID"].ToString().Replace("'", "''"));
                                strSqlUpdate.AppendLine();
                                // For a negative document, the in-memory consumption is
                                // sign-flipped after the SQL text is built, so the returned card
                                // table holds the reversed values.
                                if (bNegative)
                                {
                                    dr1["ConsumeMoney"] = 0 - dApportionCard;
                                    dr1["ConsumeDisMoney"] = 0 - dApportionDetailCard;
                                }
                            }
                        }

                        // Flushing at this size keeps each batch bounded; the builder is then
                        // emptied so statements are never sent twice.
                        if (strSqlUpdate.Length > 50000)
                        {
                            SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSqlUpdate.ToString());
                            strSqlUpdate.Length = 0;
                        }
                    }
                    if (IsExistCard)
                    {
                        this.dtSavingCard.AcceptChanges();
                    }

                    if (dtApportion != null && dtApportion.Rows.Count > 0)
                    {
                        DataSet dsBul = new DataSet();
                        // After this Add, dtApportion belongs to dsBul, which is why ApportionCalc
                        // returns a copy instead of the table itself.
                        dsBul.Tables.Add(dtApportion);
                        SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dsBul);
                        dsBul = null;
                    }
                }
                // The remaining statements run after the PaymentWriteDetail bulk copy and before
                // the detail bulk copy.
                if (strSqlUpdate.Length > 0)
                {
                    SqlAccess.ExecuteNonQuery(tran, CommandType.Text, strSqlUpdate.ToString());
                }

                if (dtApportionDetail != null && dtApportionDetail.Rows.Count > 0)
                {
                    DataSet dsBul = new DataSet();
                    dsBul.Tables.Add(dtApportionDetail);
                    // Every share row, including those of types 2 and 3, is bulk-copied with its
                    // DataTable name.
                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, dsBul);
                    dsBul = null;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("更新数据出现错误：" + ex.ToString());
                // The full exception goes to the log, while only its message is rethrown.
                throw new Exception(ex.Message);
            }
            return bResult;
        }
        #endregion

        #region 溢出的核心类属性及方法
        /// <summary>
        /// 创建临时数据集
        /// </summary>
        private void CreateDataSourceForOverflow()
        {
            // The overflow tables are keyed by payment line rather than by gathering voucher,
            // since this path has no gathering headers.
            dtSettleDetail = new DataTable();
            dtSettleDetail.TableName = "DTSettleDetail";
            dtSettleDetail.Columns.Add("fchrID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrSettleID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrSettleNO", typeof(string));
            dtSettleDetail.Columns.Add("fchrGiftTokenID", typeof(System.Guid));
            dtSettleDetail.Columns.Add("fchrCode", typeof(string));
            dtSettleDetail.Columns.Add("fintLevel", typeof(System.Int32));
            dtSettleDetail.Columns.Add("flotAmount", typeof(System.Double));
            dtSettleDetail.Columns.Add("flotOverflowMoney", typeof(System.Double));

            dtItemWeights = new DataTable();
            dtItemWeights.TableName = "DTItemWeight";
            dtItemWeights.Columns.Add("fchrID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrRetailVouchDetailID", typeof(System.Guid));
            dtItemWeights.Columns.Add("fchrItemID", typeof(System.Guid));
            dtItemWeights.Columns.Add("ftinOrder", typeof(System.Int32));
            dtItemWeights.Columns.Add("flotMoney", typeof(System.Double));
            dtItemWeights.Columns.Add("flotAmount", typeof(System.Double));
            dtItemWeights.Columns.Add("flotOverflowMoney", typeof(System.Double));

            dtApportionDetail = new DataTable();
            dtApportionDetail.TableName = "DTPaymentWriteDetail";
            dtApportionDetail.Columns.Add("fchrID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrGatheringVouchDetailID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrRetailVouchDetailID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrSettleID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("fchrGiftTokenID", typeof(System.Guid));
            dtApportionDetail.Columns.Add("flotAmount", typeof(System.Double));
            dtApportionDetail.Columns.Add("flotOverflowMoney", typeof(System.Double));
        }

        /// <summary>
        /// 处理数据
        /// </summary>
        private void DealDataForOverflow()
        {
            // Only gift-token payment lines are handled; the ticket list for a settlement comes
            // from the table's ExtendedProperties under the settlement ID, and a line without one
            // is skipped.
            DataRow[] drTotals = dtGatheringVouchDetail.Select("fbitIsGiftToken=1");
            if (drTotals != null && drTotals.Length > 0)
            {
                foreach (DataRow drTotal in drTotals)
                {
                    DataRow dr = drTotal;

                    #region 创建礼券子表
                    if (!dtGatheringVouchDetail.ExtendedProperties.Contains(dr["fchrSettleID"].ToString()))
                    {
                        continue;
                    }

                    DataTable dtTicket = dtGatheringVouchDetail.ExtendedProperties[dr["fchrSettleID"].ToString()] as DataTable;
                    if (dtTicket == null)
                    {
                        continue;
                    }

                    // Tickets with zero money contribute nothing and are left out.
                    DataRow[] drs = dtTicket.Select("flotMoney <> 0");
                    foreach (DataRow dr1 in drs)
                    {
                        bool bIsMulSel = true;
                        // When fintBackRule is true, each token code in GiftTokenCodeData for this
                        // settlement and item becomes a settle row; otherwise the whole ticket
                        // becomes one row.
                        bIsMulSel = Tools.GetBoolColumnValue(dr1["fintBackRule"]);
                        string strTempSql = Tools.GetStringColumnValue(dr1["fchrSql"]);
                        if (bIsMulSel)
                        {
                            if (!dtGatheringVouchDetail.ExtendedProperties.Contains("GiftTokenCodeData"))
                            {
                                continue;
                            }
                            DataTable dtGiftTokenCode = dtGatheringVouchDetail.ExtendedProperties["GiftTokenCodeData"] as DataTable;
                            DataRow[] dtGiftTokenCode1 = dtGiftTokenCode.Select("fchrSettleID='" + dr["fchrSettleID"].ToString() + "' AND fchrItemID='" + dr1["fchrItemID"].ToString() + "'");
                            if (dtGiftTokenCode1 == null || dtGiftTokenCode1.Length == 0)
                            {
                                continue;
                            }
                            foreach (DataRow drToken in dtGiftTokenCode1)
                            {
                                DataRow[] drTicket1 = null;
                                if (dtTicket != null && dtTicket.Rows.Count > 0)
                                {
                                    drTicket1 = dtTicket.Select("fchrItemID = '" + drToken["fchrItemID"].ToString() + "' AND flotMoney <> 0");
                                    if (drTicket1 == null || drTicket1.Length == 0)
                                    {
                                        continue;
                                    }
                                }
                                else
                                {
                                    continue;
                                }

                                //如果多选择的礼券在礼券表中已经存在，则不在增加记录，
                                if (dtSettleDetail != null && dtSettleDetail.Rows.Count > 0)
                                {
                                    // A code that already has exactly one settle row is not added
                                    // again; the 1=1 term does not change the filter.
                                    DataRow[] drSettleDetail = dtSettleDetail.Select("fchrCode = '" + drToken["fchrGiftTokenCode"] + "' AND 1=1 ");
                                    if (drSettleDetail != null && drSettleDetail.Length == 1)
                                    {
                                        continue;
                                    }
                                }


                                DataRow drGiftTokenRecord = dtSettleDetail.NewRow();
                                drGiftTokenRecord["fchrID"] = System.Guid.NewGuid();
                                drGiftTokenRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                                drGiftTokenRecord["fchrSettleID"] = dr["fchrSettleID"];
                                drGiftTokenRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                                drGiftTokenRecord["fchrGiftTokenID"] = drToken["fchrItemID"].ToString();
                                drGiftTokenRecord["fchrCode"] = drToken["fchrGiftTokenCode"];
                                drGiftTokenRecord["fintLevel"] = GetApportionPriority(drToken["fchrItemID"].ToString(), strTempSql);
                                // A multi-select token is worth the ticket's unit value, e.g.
                                // money 100 for quantity 2 gives 50 per code.
                                drGiftTokenRecord["flotAmount"] = Tools.GetDblColumnValue(drTicket1[0]["flotMoney"]) / Tools.GetDblColumnValue(drTicket1[0]["flotQuantity"]);
                                drGiftTokenRecord["flotOverflowMoney"] = 0.0;
                                dtSettleDetail.Rows.Add(drGiftTokenRecord);
                                if (dtRetailVouchDetail != null && dtRetailVouchDetail.Rows.Count > 0)
                                {
                                    int iOrder = 0;
                                    // Eligible lines are all sale lines with an item ID that pass
                                    // IsSuitItem with the ticket's own filter; iOrder numbers them
                                    // 0, 1, 2 in table order so the last one can be found later.
                                    DataRow[] drRetailVouchDetails = dtRetailVouchDetail.Select("fchrItemID <> ''");
                                    foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                                    {
                                        DataRow drItem = drRetailVouchDetail;
                                        bool bSuitFlag = IsSuitItem(drGiftTokenRecord["fchrGiftTokenID"].ToString(), drItem["fchrItemID"].ToString(), strTempSql);
                                        if (bSuitFlag)
                                        {
                                            DataRow dr2 = dtItemWeights.NewRow();
                                            dr2["fchrID"] = drGiftTokenRecord["fchrID"];
                                            dr2["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                                            dr2["fchrRetailVouchDetailID"] = drItem["fchrRetailVouchDetailID"];
                                            dr2["fchrItemID"] = drItem["fchrItemID"];
                                            dr2["ftinOrder"] = iOrder;
                                            dr2["flotMoney"] = Tools.GetDblColumnValue(drItem["flotMoney"]) - Tools.GetDblColumnValue(drItem["flotApportion"]);
                                            dr2["flotAmount"] = 0.0;
                                            dr2["flotOverflowMoney"] = 0.0;
                                            dtItemWeights.Rows.Add(dr2);
                                            iOrder++;
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // A single-select ticket becomes one settle row for its whole money,
                            // with an empty code.
                            DataRow drGiftTokenRecord = dtSettleDetail.NewRow();
                            drGiftTokenRecord["fchrID"] = System.Guid.NewGuid();
                            drGiftTokenRecord["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                            drGiftTokenRecord["fchrSettleID"] = dr["fchrSettleID"];
                            drGiftTokenRecord["fchrSettleNO"] = GetSettleNO(dr["fchrSettleID"].ToString());
                            drGiftTokenRecord["fchrGiftTokenID"] = dr1["fchrItemID"].ToString();
                            drGiftTokenRecord["fchrCode"] = "";
                            drGiftTokenRecord["fintLevel"] = GetApportionPriority(dr1["fchrItemID"].ToString(), strTempSql);
                            drGiftTokenRecord["flotAmount"] = Tools.GetDblColumnValue(dr1["flotMoney"]);
                            drGiftTokenRecord["flotOverflowMoney"] = 0.0;
                            dtSettleDetail.Rows.Add(drGiftTokenRecord);
                            if (dtRetailVouchDetail != null && dtRetailVouchDetail.Rows.Count > 0)
                            {
                                int iOrder = 0;
                                DataRow[] drRetailVouchDetails = dtRetailVouchDetail.Select("fchrItemID <> ''");
                                foreach (DataRow drRetailVouchDetail in drRetailVouchDetails)
                                {
                                    DataRow drItem = drRetailVouchDetail;
                                    bool bSuitFlag = IsSuitItem(drGiftTokenRecord["fchrGiftTokenID"].ToString(), drItem["fchrItemID"].ToString(), strTempSql);
                                    if (bSuitFlag)
                                    {
                                        DataRow dr2 = dtItemWeights.NewRow();
                                        dr2["fchrID"] = drGiftTokenRecord["fchrID"];
                                        dr2["fchrGatheringVouchDetailID"] = dr["fchrGatheringVouchDetailID"];
                                        dr2["fchrRetailVouchDetailID"] = drItem["fchrRetailVouchDetailID"];
                                        dr2["fchrItemID"] = drItem["fchrItemID"];
                                        dr2["ftinOrder"] = iOrder;
                                        dr2["flotMoney"] = Tools.GetDblColumnValue(drItem["flotMoney"]) - Tools.GetDblColumnValue(drItem["flotApportion"]);
                                        dr2["flotAmount"] = 0.0;
                                        dr2["flotOverflowMoney"] = 0.0;
                                        dtItemWeights.Rows.Add(dr2);
                                        iOrder++;
                                    }
                                }
                            }
                        }
                    }
                    #endregion
                }
            }
        }

        /// <summary>
        /// 开始计算
        /// </summary>
        /// <returns>成功返回true ,失败返回false</returns>
        private bool BeginCalcOverflow()
        {
            bool bResult = true;
            try
            {
                // Settle rows are taken by level, code and settlement code, so a token valid for
                // fewer items is spread before broader ones.
                DataRow[] drSettleDetails = dtSettleDetail.Select("", "fintLevel ASC,fchrCode ASC,fchrSettleNO ASC");
                foreach (DataRow drSettleDetail in drSettleDetails)
                {
                    double dMaxMoney;
                    double dTypeMoney;
                    double dMoney;
                    double dApportionMoney;
                    double dNeedMoney;
                    dMaxMoney = 0;
                    dTypeMoney = 0;
                    dMoney = 0;
                    dApportionMoney = 0;
                    dNeedMoney = 0;

                    // Capacity is total free money minus what earlier settle rows took, both as
                    // absolute values, and need is the absolute ticket amount.
                    dMaxMoney = Math.Abs(Tools.GetDblColumnValue(dtItemWeights.Compute("SUM(flotMoney)", "fchrID='" + drSettleDetail["fchrID"] + "'")));
                    dTypeMoney = Math.Abs(Tools.GetDblColumnValue(dtItemWeights.Compute("SUM(flotAmount)", "fchrID='" + drSettleDetail["fchrID"] + "'")));
                    dMoney = dMaxMoney - dTypeMoney;
                    dNeedMoney = Math.Abs(Tools.GetDblColumnValue(drSettleDetail["flotAmount"]));
                    // Whatever the capacity cannot take becomes overflow. Example: capacity 80 and
                    // need 100 allocate 80 and leave 20 to spread as overflow.
                    if (dMoney >= dNeedMoney)
                    {
                        dApportionMoney = dNeedMoney;
                        dNeedMoney = 0;
                    }
                    else
                    {
                        dApportionMoney = dMoney;
                        dNeedMoney = dNeedMoney - dMoney;
                    }

                    double dApportionMoneyTemp;
                    double dApportionRate;
                    double dApportionOverMoneyTemp;
                    double dApportionOverMoney = 0;
                    double dApportionDisMoney = 0;
                    string strCurrent = "";
                    //将商品权重值做为判断分摊结束标致是否为true
                    strCurrent = Tools.GetStringColumnValue(dtItemWeights.Compute("Max(ftinOrder)", "fchrID='" + drSettleDetail["fchrID"] + "' And flotMoney <> 0"));
                    DataRow[] drItemWeights = dtItemWeights.Select("fchrID='" + drSettleDetail["fchrID"] + "'");
                    foreach (DataRow drItemWeight in drItemWeights)
                    {
                        if (drItemWeight["ftinOrder"].ToString() != strCurrent)
                        {
                            dApportionMoneyTemp = Tools.GetDblColumnValue(drItemWeight["flotMoney"]) - Tools.GetDblColumnValue(drItemWeight["flotAmount"]);
                            if (dMoney == 0)
                            {
                                dApportionRate = 0;
                            }
                            else
                            {
                                // The rate is the line's free money over capacity, and no rounding
                                // is done here. Example: a line with 20 of 80 free gets 20 of an
                                // 80 allocation and 5 of a 20 overflow.
                                dApportionRate = dApportionMoneyTemp / dMoney;
                            }
                            dApportionMoneyTemp = dApportionRate * dApportionMoney;
                            dApportionOverMoneyTemp = dApportionRate * dNeedMoney;
                            dApportionDisMoney += dApportionMoneyTemp;
                            dApportionOverMoney += dApportionOverMoneyTemp;
                        }
                        else
                        {
                            // The marked line takes the rest of both the amount and the overflow,
                            // and the running sums reset for the next settle row.
                            dApportionMoneyTemp = dApportionMoney - dApportionDisMoney;
                            dApportionOverMoneyTemp = dNeedMoney - dApportionOverMoney;
                            dApportionDisMoney = 0;
                            dApportionOverMoney = 0;
                        }

                        DataRow drApportionDetail = dtApportionDetail.NewRow();
                        drApportionDetail["fchrID"] = System.Guid.NewGuid();
                        drApportionDetail["fchrGatheringVouchDetailID"] = drSettleDetail["fchrGatheringVouchDetailID"];
                        drApportionDetail["fchrRetailVouchDetailID"] = drItemWeight["fchrRetailVouchDetailID"];
                        drApportionDetail["fchrSettleID"] = drSettleDetail["fchrSettleID"];
                        drApportionDetail["fchrGiftTokenID"] = drSettleDetail["fchrGiftTokenID"];
                        drApportionDetail["flotAmount"] = dApportionMoneyTemp;
                        drApportionDetail["flotOverflowMoney"] = dApportionOverMoneyTemp;
                        dtApportionDetail.Rows.Add(drApportionDetail);
                        // Consumption is added to every weight row of this line and item, across
                        // payment lines, so later settle rows see less capacity.
                        UpdateItemDataForOverflow(drItemWeight["fchrRetailVouchDetailID"].ToString(), drItemWeight["fchrItemID"].ToString(), dApportionMoneyTemp);
                    }

                    dtItemWeights.AcceptChanges();
                    dtApportionDetail.AcceptChanges();
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                // Only the message survives the rethrow, so the false result is never actually
                // returned.
                throw new Exception(ex.Message);
            }
            return bResult;
        }

        /// <summary>
        /// 结束计算
        /// </summary>
        /// <returns>成功返回true ,失败返回false</returns>
        private bool EndCalcOverflow()
        {
            bool bResult = true;
            try
            {
                double dMainMoney = 0;
                double dMainOverMoney = 0;
                for (int i = 0; i < dtApportionDetail.Rows.Count; i++)
                {
                    // Values that render as this fixed text are set to 0 before summing, so one
                    // such row cannot spoil the totals.
                    if (Tools.GetStringColumnValue(dtApportionDetail.Rows[i]["flotOverflowMoney"]) == "非数字")
                    {
                        dtApportionDetail.Rows[i]["flotOverflowMoney"] = 0;
                    }
                    if (Tools.GetStringColumnValue(dtApportionDetail.Rows[i]["flotAmount"]) == "非数字")
                    {
                        dtApportionDetail.Rows[i]["flotAmount"] = 0;
                    }
                }
                // Totals are summed by settlement ID, so two payment lines with the same
                // settlement both receive the combined figure.
                DataRow[] drSettles = dtGatheringVouchDetail.Select("fbitIsGiftToken=1");
                foreach (DataRow drSettle in drSettles)
                {
                    dMainMoney = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotAmount)", "fchrSettleID='" + drSettle["fchrSettleID"] + "'"));
                    dMainOverMoney = Tools.GetDblColumnValue(dtApportionDetail.Compute("SUM(flotOverflowMoney)", "fchrSettleID='" + drSettle["fchrSettleID"] + "'"));
                    if (IsBack)
                    {
                        // IsBack flips the sign of both totals.
                        dMainOverMoney = 0 - dMainOverMoney;
                        dMainMoney = 0 - dMainMoney;
                    }
                    drSettle["flotOverflowMoney"] = dMainOverMoney;
                    drSettle["flotMoney"] = dMainMoney;
                }
                dtGatheringVouchDetail.AcceptChanges();
            }
            catch (Exception ex)
            {
                bResult = false;
                throw new Exception(ex.Message);
            }
            return bResult;
        }

        #endregion

        #region 公用方法
        /// <summary>
        /// 获取结算方式编码
        /// </summary>
        /// <param name="strSettleID">结算方式ID</param>
        /// <returns>返回结算方式编码</returns>
        private string GetSettleNO(string strSettleID)
        {
            string strResult = "";
            try
            {
                // Looks the code up in the in-memory settle style table loaded by InitBaseData; an
                // unknown ID throws.
                DataRow[] drSettles = dtAllSettle.Select("fchrSettleID='" + strSettleID + "'");
                if (drSettles.Length > 0)
                {
                    strResult = Tools.GetStringColumnValue(drSettles[0]["fchrSettleCode"]);
                }
                else
                {
                    throw new Exception("结算方式不存在！");
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return strResult;
        }

        /// <summary>
        /// 得到限制权重
        /// </summary>
        /// <param name="strItemID">商品ID</param>
        /// <param name="tempsql">过滤条件</param>
        /// <returns>返回限制权重</returns>
        private int GetApportionPriority(string strItemID, string tempsql)
        {
            string strSql = "";
            string strFilter = "";
            int iResult = 0;
            try
            {
                // The filter is the token item's fchrSql, replaced by tempsql when that is
                // non-empty, or 1=1 when both are empty.
                DataRow[] dr = dtGiftItem.Select("fchrItemID='" + strItemID + "'");
                if (dr.Length > 0)
                {
                    strFilter = Tools.GetStringColumnValue(dr[0]["fchrSql"]);
                }

                if (tempsql.Length > 0)
                {
                    strFilter = tempsql;
                }

                if (string.IsNullOrEmpty(strFilter))
                {
                    strFilter = " 1=1";
                }

                strSql = "Select Count(1) from dbo.viewItem With(nolock) Where {0}";
                strSql = string.Format(strSql, strFilter);

                // Returns the number of viewItem rows the filter matches, e.g. 12 for a narrow
                // token and every item for a token without a filter; this count is the token's
                // sort level.
                iResult = Tools.GetIntColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return iResult;
        }

        /// <summary>
        /// 判断是否适合于该礼券
        /// </summary>
        /// <param name="strGiftID">礼券ID</param>
        /// <param name="strItemID">商品ID</param>
        /// <param name="tempsql">过滤条件</param>
        /// <returns>成功返回true ,失败返回false</returns>
        private bool IsSuitItem(string strGiftID, string strItemID, string tempsql)
        {
            try
            {
                string strSql = "";
                string strSql1 = "";
                string strSql2 = "";
                int iResult = 0;

                strSql = "";
                strSql1 = "";
                strSql2 = "";
                // Filter choice works as in GetApportionPriority, except that an empty filter
                // means the token suits every item.
                DataRow[] dr = dtGiftItem.Select("fchrItemID='" + strGiftID + "'");
                if (dr.Length > 0)
                {
                    strSql1 = Tools.GetStringColumnValue(dr[0]["fchrSql"]);
                }

                if (tempsql.Length > 0)
                {
                    strSql1 = tempsql;
                }

                if (string.IsNullOrEmpty(strSql1))
                {
                    return true;
                }

                strSql = "Select Count(1) from dbo.viewItem With(nolock) Where fchrItemID='{0}' and {1}";
                strSql = string.Format(strSql, strItemID.Replace("'", "''"), strSql1);
                // One scalar query per token and sale line pair; a count of zero or less means the
                // item does not suit the token.
                iResult = Tools.GetIntColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));
                if (iResult <= 0)
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return true;
        }

        /// <summary>
        /// 获得线上查询的数据
        /// </summary>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <param name="bNegative">红蓝单标志</param>
        /// <param name="dtmDate">单据日期</param>
        /// <returns>成功返回true ,失败返回fals　</returns>
        private bool GetAndCheckOnLineData(string strGatheringVouchID, bool bNegative, DateTime dtmDate)
        {
            // Sets balances and states for the token and card tables from the online services;
            // problems build up in strResult and are thrown at the end, and the catch below turns
            // them into a false result unless DealType is 0.
            bool bResult = true;
            string strResult = "";
            try
            {
                #region 礼卷在线查询调用
                if (IsExistGiftToken)
                {
                    DataTable dtGiftTokenQuery = null;
                    string strResultXml = "";
                    // Balance-type (UYL) tokens are first marked as resolved locally, and
                    // GetQueryGiftTokenData leaves them out of the server query.
                    GetQueryUYLGift();
                    dtGiftTokenQuery = GetQueryGiftTokenData(strGatheringVouchID);
                    if (dtGiftTokenQuery.Rows.Count > 0)
                    {
                        strResultXml = SNOnlineOperator.GetGiftTokenInfo(dtGiftTokenQuery, ref strResult);
                        if (strResult != "")
                        {
                            bResult = false;
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strResultXml))
                            {
                                XmlDocument document = new XmlDocument();
                                document.LoadXml(strResultXml);

                                // Each SN node is one token; a non-empty Err attribute is recorded
                                // as an error, and other nodes give fchrState and Discount.
                                XmlNodeList cardList = document.DocumentElement.SelectNodes("SN");
                                if (cardList.Count > 0)
                                {
                                    int iLast = 0;
                                    foreach (XmlNode card in cardList)
                                    {
                                        if (card.Attributes["Err"] != null && card.Attributes["Err"].Value.Trim() != "")
                                        {
                                            bResult = false;
                                            strResult += string.Format("错误：礼券号{0}{1}!\r\n", card.Attributes["fchrSN"].Value.Trim(), card.Attributes["Err"].Value.Trim());
                                        }
                                        else
                                        {
                                            string fchrState = card.Attributes["fchrState"].Value.Trim();
                                            // iLast is the highest update order recorded for this
                                            // code so far; a row of this gathering voucher at that
                                            // order supplies the local state, which replaces the
                                            // server's state for this check.
                                            iLast = Tools.GetIntColumnValue(dtGiftToken.Compute("MAX(ftinUpdateOrder)", "fchrGiftTokenCode='" + card.Attributes["fchrSN"].Value.Trim() + "' And ISNULL(fbitOnlineUpdate,0)='1'"));
                                            DataRow[] drFrist = dtGiftToken.Select("fchrGatheringVouchID='" + strGatheringVouchID + "' And fchrGiftTokenCode='" + card.Attributes["fchrSN"].Value.Trim() + "' And ISNULL(fbitOnlineUpdate,0)='1' And ftinUpdateOrder='" + iLast + "'");
                                            if (drFrist != null && drFrist.Length > 0)
                                            {
                                                foreach (DataRow drRecord in drFrist)
                                                {
                                                    fchrState = drRecord["fchrState"].ToString();
                                                    break;
                                                }
                                            }
                                            if (bNegative)
                                            {
                                                // A negative document may only reverse a token whose
                                                // state is "used"; any other state is an error and
                                                // that token keeps its old discount.
                                                if (fchrState != "used")
                                                {
                                                    bResult = false;
                                                    strResult += string.Format("错误：礼券号{0}状态为未回收!\r\n", card.Attributes["fchrSN"].Value.Trim());
                                                    continue;
                                                }
                                            }
                                            DataRow[] drGetQueryGiftToken = dtGiftToken.Select("fchrGiftTokenCode = '" + card.Attributes["fchrSN"].Value.Trim() + "'");
                                            foreach (DataRow drGiftToken in drGetQueryGiftToken)
                                            {
                                                // Every row with this code, in any gathering
                                                // voucher, takes the server discount and the next
                                                // update order, e.g. order 0 becomes 1 on the first
                                                // check.
                                                drGiftToken["flotDisAmount"] = Tools.GetDblColumnValue(card.Attributes["Discount"].Value);
                                                drGiftToken["fbitOnlineUpdate"] = 1;
                                                drGiftToken["ftinUpdateOrder"] = iLast + 1;
                                            }
                                        }
                                    }
                                    this.dtGiftToken.AcceptChanges();
                                }
                                else
                                {
                                    strResult += "礼券在线查询结果为空!\r\n";
                                    bResult = false;
                                }
                            }
                            else
                            {
                                strResult += "礼券在线查询结果为空!\r\n";
                                bResult = false;
                            }
                        }
                    }
                }
                #endregion

                #region 储值卡在线查询调用
                // The card server is asked only once per instance and never for DealType 0,
                // because bOnlineUpdateCard is then already true.
                if (IsExistCard && !bOnlineUpdateCard)
                {
                    DataTable dtTableCardQuery = null;
                    //与储值卡服务器进行交互
                    dtTableCardQuery = CardOnLineHelper.MulCardQuery(dtSavingCard, "cardcode", ref strResult);
                    if (strResult != "")
                    {
                        bResult = false;
                    }
                    else
                    {
                        bOnlineUpdateCard = true;
                        //储值卡服务器返回查询错误
                        if (dtTableCardQuery != null && dtTableCardQuery.Rows.Count > 0)
                        {
                            foreach (DataRow drResult in dtTableCardQuery.Rows)
                            {
                                // The first row with an error message returns false right away,
                                // without reaching the exception below.
                                if (!string.IsNullOrEmpty(drResult["fchrError"].ToString()))
                                {
                                    strResult += Tools.GetStringColumnValue(drResult["fchrError"].ToString()) + "\r\n";
                                    bResult = false;
                                    return bResult;
                                }
                            }
                        }
                        // 储值卡信息
                        if (dtTableCardQuery != null && dtTableCardQuery.Rows.Count > 0)
                        {
                            foreach (DataRow drCard in dtTableCardQuery.Rows)
                            {
                                string strIsSold = drCard["fbitSaled"].ToString();
                                string strIsStopped = drCard["fbitIsStop"].ToString();
                                // A stopped card ("true") or an unsold card ("0") is an error; any
                                // other card copies its balance into every consumption row with
                                // that code and resets fbitCalc to 0.
                                if (strIsStopped == "true")
                                {
                                    bResult = false;
                                    strResult += string.Format("错误：储值卡{0}已停用!\r\n", drCard["fchrStoredCardCode"].ToString());
                                }
                                else if (strIsSold == "0")
                                {
                                    bResult = false;
                                    strResult += string.Format("错误：储值卡{0}未销售，不能使用!\r\n", drCard["fchrStoredCardCode"].ToString());
                                }
                                else
                                {
                                    DataRow[] drSelect = dtSavingCard.Select("cardcode = '" + drCard["fchrStoredCardCode"].ToString() + "'");
                                    foreach (DataRow dr in drSelect)
                                    {
                                        dr["flotOrgAmount"] = drCard["flotAmount"];
                                        dr["flotOrgDisAmount"] = drCard["flotDisAmount"];
                                        dr["fbitCalc"] = 0;
                                        dr["fbitOnlineUpdate"] = 1;
                                    }
                                }
                            }
                            this.dtSavingCard.AcceptChanges();
                        }
                        else
                        {
                            strResult += "储值卡在线查询结果为空!\r\n";
                            bResult = false;
                        }
                    }
                }
                #endregion

                if (!string.IsNullOrEmpty(strResult))
                {
                    // The gathered messages become one exception, so the catch below decides
                    // between throwing and returning false.
                    throw new Exception(strResult);
                }
            }
            catch (Exception ex)
            {
                // For DealType 0, any online problem aborts the run; for other values, the voucher
                // is calculated anyway and the false result marks it in BeginCalc.
                if (DealType == 0)
                {
                    throw new Exception(ex.Message);
                }
                else
                {
                    bResult = false;
                }
            }
            return bResult;
        }

        /// <summary>
        /// 更新商品权重表数据
        /// </summary>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <param name="strRetailVouchDetailID">销售单明细ID</param>
        /// <param name="strItemID">商品ID</param>
        /// <param name="dAmount">数量</param>
        /// <param name="dDisAmount">折扣</param>
        private void UpdateItemData(string strGatheringVouchID, string strRetailVouchDetailID, string strItemID, double dAmount, double dDisAmount)
        {
            if (dtItemWeights != null && dtItemWeights.Rows.Count > 0)
            {
                // Only weight rows with non-zero money are updated; a line with no free money
                // never collects a consumption total.
                DataRow[] drWs = dtItemWeights.Select("fchrGatheringVouchID='" + strGatheringVouchID + "' And fchrRetailVouchDetailID='" + strRetailVouchDetailID + "' And fchrItemID='" + strItemID + "' And flotMoney <> 0");
                foreach (DataRow drW in drWs)
                {
                    drW["flotAmount"] = Tools.GetDblColumnValue(drW["flotAmount"]) + dAmount;
                    drW["flotDisAmount"] = Tools.GetDblColumnValue(drW["flotDisAmount"]) + dDisAmount;
                }
            }
        }

        /// <summary>
        /// 获得储值卡返回的已使用额度
        /// </summary>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <param name="strRetailVouchID">零售单ID</param>
        /// <param name="bIsNegative">红蓝单标志</param>
        /// <param name="strCardCode">储值卡条码</param>
        /// <param name="dSumAmount">当前结算类型已消费总额</param>
        /// <returns>返回储值卡可使用余额</returns>
        private double GetCardDisAmount(string strGatheringVouchID, string strRetailVouchID, bool bIsNegative, string strCardCode, double dSumAmount)
        {
            // Returns the card discount that goes with dSumAmount, negated for a negative
            // document; it is 0 when there is no card table, or for DealType 1 before the card
            // balance is known.
            double Result = 0;
            string strColGatheringVouchID = "";
            if (IsExistCard)
            {
                #region 处理残值卡查询数据
                double dbDisAmount = 0;//在线查询返回的折扣基数
                double dbOrgDisAmount = 0;//在线查询返回的折扣额
                double dblConsumeMoney = 0;
                double dblConsumeDisMoney = 0;
                strColGatheringVouchID = GetColGatheringVouchID(strRetailVouchID, bIsNegative);
                if (DealType == 1)
                {
                    if (bOnlineUpdateCard)
                    {
                        //处理红蓝字存储卡抵扣支付金额
                        if (!(string.IsNullOrEmpty(strColGatheringVouchID) || !bIsNegative))
                        {
                            DataRow[] drCards = dtSavingCard.Select("cardcode='" + strCardCode + "' And fchrGatheringVouchID = '" + strColGatheringVouchID + "' And fbitCalc='1'");
                            if (drCards.Length > 0)
                            {
                                dblConsumeMoney = Tools.GetDblColumnValue(drCards[0]["ConsumeMoney"]);
                                dblConsumeDisMoney = Tools.GetDblColumnValue(drCards[0]["ConsumeDisMoney"]);
                                // Discount follows the original consumption ratio. Example: an
                                // original 200 consumption with 20 discount and a return of 50
                                // gives 50 / 200 × 20 = 5.
                                Result = dSumAmount / dblConsumeMoney * dblConsumeDisMoney;
                            }
                            else
                            {
                                DataTable dtHistorys = null;
                                // When the original consumption is not in memory, it is read from
                                // SavingCardConsumeNote in the database.
                                dtHistorys = GetHistoryCardRecord(strColGatheringVouchID, strCardCode);
                                if (dtHistorys != null && dtHistorys.Rows.Count > 0)
                                {
                                    dblConsumeMoney = Tools.GetDblColumnValue(dtHistorys.Rows[0]["ConsumeMoney"]);
                                    dblConsumeDisMoney = Tools.GetDblColumnValue(dtHistorys.Rows[0]["ConsumeDisMoney"]);
                                    Result = dSumAmount / dblConsumeMoney * dblConsumeDisMoney;
                                }
                                else
                                {
                                    dbDisAmount = Tools.GetDblColumnValue(dtSavingCard.Compute("Max(flotOrgAmount)", "cardcode='" + strCardCode + "'"));
                                    dbOrgDisAmount = Tools.GetDblColumnValue(dtSavingCard.Compute("Max(flotOrgDisAmount)", "cardcode='" + strCardCode + "'"));
                                    dblConsumeMoney = Tools.GetDblColumnValue(dtSavingCard.Compute("SUM(ConsumeMoney)", "cardcode='" + strCardCode + "' And fbitCalc='1'"));
                                    dblConsumeDisMoney = Tools.GetDblColumnValue(dtSavingCard.Compute("SUM(ConsumeDisMoney)", "cardcode='" + strCardCode + "' And fbitCalc='1'"));
                                    if (dbDisAmount - dblConsumeMoney == 0)
                                    {
                                        Result = 0;
                                    }
                                    else
                                    {
                                        // Discount follows the card's remaining ratio. Example:
                                        // balance 500 with discount 50, of which 100 and 10 are
                                        // already counted, gives 80 / 400 × 40 = 8 for 80; a zero
                                        // remaining balance gives 0.
                                        Result = dSumAmount / (dbDisAmount - dblConsumeMoney) * (dbOrgDisAmount - dblConsumeDisMoney);
                                    }
                                }
                            }
                        }
                        else
                        {
                            dbDisAmount = Tools.GetDblColumnValue(dtSavingCard.Compute("Max(flotOrgAmount)", "cardcode='" + strCardCode + "'"));
                            dbOrgDisAmount = Tools.GetDblColumnValue(dtSavingCard.Compute("Max(flotOrgDisAmount)", "cardcode='" + strCardCode + "'"));
                            dblConsumeMoney = Tools.GetDblColumnValue(dtSavingCard.Compute("SUM(ConsumeMoney)", "cardcode='" + strCardCode + "' And fbitCalc='1'"));
                            dblConsumeDisMoney = Tools.GetDblColumnValue(dtSavingCard.Compute("SUM(ConsumeDisMoney)", "cardcode='" + strCardCode + "' And fbitCalc='1'"));
                            if (dbDisAmount - dblConsumeMoney == 0)
                            {
                                Result = 0;
                            }
                            else
                            {
                                Result = dSumAmount / (dbDisAmount - dblConsumeMoney) * (dbOrgDisAmount - dblConsumeDisMoney);
                            }
                        }
                    }
                }
                else
                {
                    string strCol = "";
                    // For any DealType other than 1, this voucher's uncounted rows for the card
                    // are marked counted, and the result is the last row's stored ConsumeDisMoney
                    // once balances are known.
                    strCol = "fchrGatheringVouchID ='{0}' And cardcode='{1}' And ISNULL(fbitCalc,0) <> 1 ";
                    strCol = string.Format(strCol, strGatheringVouchID, strCardCode);
                    DataRow[] dr = dtSavingCard.Select(strCol);
                    foreach (DataRow dr1 in dr)
                    {
                        //0:正常单据的更新
                        dr1["fbitCalc"] = 1;
                        if (bOnlineUpdateCard)
                        {
                            Result = Tools.GetDblColumnValue(dr1["ConsumeDisMoney"]);
                        }
                    }
                    dtSavingCard.AcceptChanges();
                }
                #endregion
                if (bIsNegative)
                {
                    Result = 0 - Result;
                }
            }
            return Result;
        }

        /// <summary>
        /// 获得需要更新的收款单ID
        /// </summary>
        /// <param name="strRetailVouchID">零售单ID</param>
        /// <param name="bIsNegative">红蓝单标志</param>
        /// <returns>返回需要更新的收款单ID</returns>
        private string GetColGatheringVouchID(string strRetailVouchID, bool bIsNegative)
        {
            string strSql = "";
            string strResult = "";
            string strRetailVIID = "";
            try
            {
                // Only negative documents look up a linked voucher: the retail voucher's
                // fchrCoRetailVouchID, then the first gathering voucher of that linked voucher;
                // otherwise the result is empty.
                if (bIsNegative)
                {
                    strSql = "select fchrCoRetailVouchID from RetailVouch with(nolock) Where fchrRetailVouchID = '{0}'";
                    strSql = string.Format(strSql, (strRetailVouchID ?? "").Replace("'", "''"));
                    strRetailVIID = Tools.GetStringColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));
                    if (!string.IsNullOrEmpty(strRetailVIID))
                    {
                        strSql = "select top 1 fchrGatheringVouchID from GatheringVouch with(nolock) Where fchrRetailVouchID = '{0}'";
                        strSql = string.Format(strSql, strRetailVIID.Replace("'", "''"));
                        strResult = Tools.GetStringColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return strResult;
        }

        /// <summary>
        /// 获得储值卡历史消费记录
        /// </summary>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <param name="strCardCode">储值卡条码</param>
        /// <returns>返回储值卡历史消费记录</returns>
        private DataTable GetHistoryCardRecord(string strGatheringVouchID, string strCardCode)
        {
            string strSql = "";
            DataTable Result = null;
            try
            {
                // Returns at most one stored consumption row for this gathering voucher and card,
                // read outside the transaction.
                strSql = "Select top 1 ConsumeMoney,ConsumeDisMoney from SavingCardConsumeNote with(nolock) Where fchrGatheringVouchID = '{0}' And cardcode = '{1}'";
                strSql = string.Format(strSql, (strGatheringVouchID ?? "").Replace("'", "''"), (strCardCode ?? "").Replace("'", "''"));

                Result = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            return Result;
        }

        /// <summary>
        /// 更新还原数据表要使用的数据
        /// </summary>
        /// <param name="strType">券标志</param>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <param name="strCode">礼券号/储值卡卡号</param>
        /// <param name="strGatheringVouchDetailID">收款明细单ID</param>
        /// <param name="dAmount">使用额度</param>
        /// <param name="dDisAmount">折扣</param>
        /// <param name="bIsNegative">红蓝单标志</param>
        /// <param name="bOnlineResult">线上查询标志</param>
        private void UpdateGiftAndCardDisAmount(string strType, string strGatheringVouchID, string strCode, string strGatheringVouchDetailID, double dAmount, double dDisAmount, bool bIsNegative, bool bOnlineResult)
        {
            // Only gift tokens (0) and stored cards (1) keep usage; the other types return at
            // once.
            if (strType != "0" && strType != "1")
            {
                return;
            }

            if (strType == "0" && IsExistGiftToken)
            {
                if (!bOnlineResult)
                {
                    // Without a successful online check, a token's used discount is recorded as 0.
                    dDisAmount = 0;
                }
                DataRow[] drs = dtGiftToken.Select("fchrGiftTokenCode='" + strCode + "' And fchrGatheringVouchDetailID = '" + strGatheringVouchDetailID + "'");
                foreach (DataRow dr in drs)
                {
                    dr["flotUseAmount"] = dAmount;
                    dr["flotUseDisAmount"] = dDisAmount;
                    dr["fbitNegative"] = bIsNegative;
                    // State "unused" for a reversal and "used" otherwise; GetAndCheckOnLineData
                    // reads this state for later gathering vouchers in the same run.
                    dr["fchrState"] = bIsNegative ? "unused" : "used";
                }
                this.dtGiftToken.AcceptChanges();
            }
            if (strType == "1" && IsExistCard)
            {
                if (bIsNegative)
                {
                    // Card usage is stored with the document's sign, and fbitCalc 1 makes the row
                    // count in GetCardDisAmount's consumed sums.
                    dAmount = 0 - dAmount;
                    dDisAmount = 0 - dDisAmount;
                }
                DataRow[] drs = dtSavingCard.Select("cardcode='" + strCode + "' And fchrGatheringVouchID = '" + strGatheringVouchID + "'");
                foreach (DataRow dr in drs)
                {
                    dr["ConsumeMoney"] = dAmount;
                    dr["ConsumeDisMoney"] = dDisAmount;
                    dr["fbitCalc"] = 1;
                }
                this.dtSavingCard.AcceptChanges();
            }
        }
        #endregion

        #region 溢出核心类属性及方法

        /// <summary>
        /// 更新商品权重表数据
        /// </summary>
        /// <param name="strRetailVouchDetailID">销售单明细ID</param>
        /// <param name="strItemID">商品ID</param>
        /// <param name="dAmount">数量</param>
        private void UpdateItemDataForOverflow(string strRetailVouchDetailID, string strItemID, double dAmount)
        {
            if (dtItemWeights != null && dtItemWeights.Rows.Count > 0)
            {
                // Unlike UpdateItemData there is no gathering filter, so the consumption reaches
                // this line's weight rows under every payment line.
                DataRow[] drWs = dtItemWeights.Select("fchrRetailVouchDetailID='" + strRetailVouchDetailID + "' And fchrItemID='" + strItemID + "' And flotMoney <> 0");
                foreach (DataRow drW in drWs)
                {
                    drW["flotAmount"] = Tools.GetDblColumnValue(drW["flotAmount"]) + dAmount;
                }
            }
        }

        /// <summary>
        /// 获取线上查询礼券的数据
        /// </summary>
        /// <param name="strGatheringVouchID">收款单ID</param>
        /// <returns>返回线上查询的数据</returns>
        private DataTable GetQueryGiftTokenData(string strGatheringVouchID)
        {
            // Works on a copy holding only this gathering voucher's tokens, with balance-type
            // (UYL) tokens removed when the table has the fbitIsUYL column.
            DataTable Result = dtGiftToken.Copy();
            foreach (DataRow dr in Result.Select("fchrGatheringVouchID <> '" + strGatheringVouchID + "'"))
            {
                dr.Delete();
            }
            if (Result.Columns.Contains("fbitIsUYL"))
            {
                DataRow[] drs = Result.Select("fbitIsUYL = 1");
                foreach (DataRow dr in drs)
                {
                    dr.Delete();
                }
                Result.AcceptChanges();
            }
            return Result;
        }

        /// <summary>
        /// 余利券查询操作
        /// </summary>
        private void GetQueryUYLGift()
        {
            //如果存在余利券，对其设置属性
            if (dtGiftToken.Columns.Contains("fbitIsUYL"))
            {
                // Balance-type tokens are treated as fully discounted and already updated, with
                // update order 99, so they need no server answer.
                DataRow[] drs = dtGiftToken.Select("fbitIsUYL = 1");
                foreach (DataRow dr in drs)
                {
                    dr["flotDisAmount"] = Tools.GetDblColumnValue(dr["flotAmount"]);
                    dr["fbitOnlineUpdate"] = 1;
                    dr["ftinUpdateOrder"] = 99;
                }
                dtGiftToken.AcceptChanges();
            }
        }
        #endregion
    }
}
