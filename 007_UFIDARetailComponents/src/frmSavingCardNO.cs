/*
 * Collects stored-value card numbers for one detail row of a receipt grid handed in at
 * construction, either one number at a time or as a numeric start/end range, and writes them back
 * into the grid's shared DataSet. The constructor reads the grid's DataSource and CurrentRowIndex
 * by reflection. Load then calls Init, which loads that row's existing cards from the card table
 * into a separate display table bound to dgvSN, refreshing balances through a caller-supplied
 * batch delegate. InputSN and BatchInputSN clean and check the typed numbers, query card details
 * through OnLineGetMultiCardInfoHandler and add display rows that carry any error text.
 * CheckInputSerialNos merges the display table's row changes into the card table, enforces the
 * card count and one shared balance, and writes that balance into the detail row's price. Quit
 * restores the card table from a copy taken by the last Init.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 序列还录入窗体类
    /// </summary>
    public partial class frmSavingCardNO : Form
    {
        #region 公共变量
        /// <summary>
        /// 序列号控件，不为提示时绑定到文本框，使之处于禁用状态
        /// </summary>
        public bool IsSN = false;
        #endregion

        #region 私有变量
        /// <summary>
        /// 传入对象，用来确定准备显示的控件
        /// </summary>
        private Control ctlGrid;
        /// <summary>
        /// 界面的数据集对象
        /// </summary>
        private DataSet dsDataSource;
        /// <summary>
        /// 单据明细表
        /// </summary>
        private DataTable dtDetail;
        /// <summary>
        /// 储值卡卡号表
        /// </summary>
        private DataTable dtSavingCardNO;
        /// <summary>
        /// 储值卡卡号表老数据副本
        /// </summary>
        private DataTable dtSavingCardNOOld;
        /// <summary>
        /// 显示的储值卡卡号表
        /// </summary>
        private DataTable dtInputedSCNO;
        /// <summary>
        /// 单据明细表标识
        /// </summary>
        private string strDetailPrimaryKey;
        /// <summary>
        /// 卡号长度信息
        /// </summary>
        private int intSNLenth;
        /// <summary>
        /// 当前正在录入储值卡卡号的记录表
        /// </summary>
        private int intCurrentRowIndex;
        /// <summary>
        /// 当前录入储值卡卡号状态
        /// </summary>
        private OperateType CurrentOperateType = OperateType.SingleInput;
        /// <summary>
        /// 能够使用的储值卡卡号录入的方式
        /// </summary>
        private OperateType EnableOperateType = OperateType.All;
        /// <summary>
        /// 带输出的商品编码
        /// </summary>
        private string ItemID = "";
        /// <summary>
        /// Holds the current detail row's primary key value, refreshed by Init and again after
        /// merging in CheckInputSerialNos; InputSN uses it to find cards saved under other detail
        /// rows when checking for duplicates.
        /// </summary>
        private string strPKID = "";
        /// <summary>
        /// 是否可以录入储值卡卡号
        /// </summary>
        private bool blnCanQuantityChangeable = false;
        /// <summary>
        /// 从单位信息中获得该商品的单位数量
        /// </summary>
        public double quantityFromUnit = Double.MinValue;

        /// <summary>
        /// 联机取得储值卡扩展信息委托
        /// </summary>
        public delegate DataTable OnLineGetMultiCardInfoDelegate(string storeCard, ref string error);
        /// <summary>
        /// 联机取得储值卡扩展信息委托
        /// </summary>
        public OnLineGetMultiCardInfoDelegate OnLineGetMultiCardInfoHandler;

        /// <summary>
        /// 批量联机取得储值卡扩展信息委托
        /// </summary>
        public delegate DataTable OnLineGetMultiCardInfoDelegateEx(DataTable dtSC,string CardCodeName, ref string error);
        /// <summary>
        /// 批量联机取得储值卡扩展信息委托
        /// </summary>
        public OnLineGetMultiCardInfoDelegateEx OnlineGetMultiCardInfoExHandler;

        /// <summary>
        /// 重新计算价格的委托
        /// </summary>
        /// <param name="RowIndex">商品行索引</param>
        public delegate void ReCalcItemPrice(int RowIndex);
        /// <summary>
        /// 重新计算价格委托触发
        /// </summary>
        public ReCalcItemPrice ReCalcItemPriceHandler;

        #endregion

        #region 事件
        /// <summary>
        /// 事件：当清除事件触发时，发生
        /// </summary>
        public event EventHandler ClearClicked;
        /// <summary>
        /// 事件：当退出按钮事件触发时，发生
        /// </summary>
        public event EventHandler QuitClicked;
        /// <summary>
        /// 事件：当完成时事件被触发，发生
        /// </summary>
        public event EventHandler FinishClicked;
        #endregion

        #region 属性定义
        /// <summary>
        /// 是否是销售操作
        /// </summary>
        public bool SaleBack
        {
            // Only reads and writes IsSaleBack; the effect of the flag lives in Init and
            // InsertSerialNoToResultTable.
            get { return IsSaleBack; }
            set
            {
                IsSaleBack = value;
            }
        }
        /// <summary>
        /// When true, Init refreshes card balances online an extra time before loading, and
        /// InsertSerialNoToResultTable overwrites each loaded card row's fchrReceiptDetailID with
        /// the current detail row's key before copying it.
        /// </summary>
        private bool IsSaleBack = false;

        /// <summary>
        /// 是否已经销售
        /// </summary>
        public string SaleStatus
        {
            get 
            {
                // The returned word fills the {0} slot of the card-status warnings that InputSN
                // and BatchInputSN record when a card's fbitSaled differs from IsSaled, so the
                // text depends only on the current IsSaled value.
                if (IsSaled == false)
                {
                    return "已";
                }
                return "未";
            }
        }
        /// <summary>
        /// Set just before each online lookup from the sign of quantityFromUnit, true for a
        /// negative quantity and false otherwise, and compared against each returned card's
        /// fbitSaled.
        /// </summary>
        private bool IsSaled = false;

        /// <summary>
        /// 不显示按钮
        /// </summary>
        public bool NotDisplayButton
        {
            get
            {
                return this.blnNotDisplayButton;
            }
            set
            {
                this.blnNotDisplayButton = value;
            }
        }
        /// <summary>
        /// Read once by the Load handler, so it must be set before the form is shown to take
        /// effect.
        /// </summary>
        private bool blnNotDisplayButton = false;

        /// <summary>
        /// 窗体的显示背景色
        /// </summary>
        public Color DisplayBackColor
        {
            get
            {
                // Reports the form's own BackColor, which the constructor takes from the shared
                // style instance.
                return this.BackColor;
            }
            set
            {
            }
        }
        #endregion

        #region 方法

        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="ctlGrid">传入对象，用来确定准备显示的控件</param>
        /// <param name="strDetailPrimaryKey">单据明细表标识</param>
        /// <param name="blnCanQuantityChangeable">是否可以改变数量</param>
        /// <param name="otEnableOperateType">能够使用的储值卡卡号录入的方式</param>
        public frmSavingCardNO(Control ctlGrid,
            string strDetailPrimaryKey,
            bool blnCanQuantityChangeable,
            OperateType otEnableOperateType)
        {
            //初始化组件
            InitializeComponent();

            // Applied after InitializeComponent so it replaces the white background set by the
            // designer code.
            this.BackColor = Style.Instance.MainFormColor;
            this.ctlGrid = ctlGrid;
            this.blnCanQuantityChangeable = blnCanQuantityChangeable;
            this.EnableOperateType = otEnableOperateType;

            // The grid's concrete type is not known here, so its DataSource is read through
            // reflection; it may be a DataSet itself or a DataTable, in which case the table's
            // owning DataSet is used.
            object obj = ctlGrid.GetType().InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, ctlGrid, null);

            if (obj is DataSet)
            {
                dsDataSource = obj as DataSet;
            }
            else
            {
                // A DataTable that belongs to no DataSet leaves dsDataSource null here, and Init
                // later reports that there are no records to enter.
                dsDataSource = (obj as DataTable).DataSet;
            }

            // The grid's current row index, read the same way, chooses the detail row whose cards
            // are edited; -1 means nothing is selected and Init stops with a warning.
            this.intCurrentRowIndex = Tools.GetIntColumnValue(ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.
                        BindingFlags.GetProperty, null, ctlGrid, null));
            this.strDetailPrimaryKey = strDetailPrimaryKey;

            // Disabling the input method editor on all three boxes makes typed or scanned card
            // numbers arrive as plain characters rather than composed text.
            this.txtSN.TextBox.ImeMode = ImeMode.Disable;
            this.txtStartSN.TextBox.ImeMode = ImeMode.Disable;
            this.txtEndSN.TextBox.ImeMode = ImeMode.Disable;
            // This first pass enables boxes from the allowed modes alone; SetInfo later disables
            // them all when the detail row's item is not flagged as a stored-value card item.
            this.SetControlStatus(this.EnableOperateType, true);
        }

        /// <summary>
        /// 检查输入的储值卡卡号是否满足要求
        /// </summary>
        /// <returns></returns>
        public bool CheckInputSerialNos()
        {
            // A range still waiting in the end box while batch mode is active is checked first.
            // With isSave true, BatchInputSN only validates the pair and then empties both boxes;
            // it does not add the range, so a rejected pair stops the whole check.
            if (this.CurrentOperateType == OperateType.BatchInput &&
                txtEndSN.Enabled && !(string.IsNullOrEmpty(txtEndSN.ControlValue)))
            {
                bool test = BatchInputSN(true);
                if (!test)
                {
                    return false;
                }
            }
            //数量不能修改，检查当前输入的记录总数要和数量一致
            if (!this.blnCanQuantityChangeable)
            {
                // With a fixed quantity, the number of card rows must equal the absolute value of
                // quantityFromUnit; a quantity of -3 still needs exactly 3 cards. The warning
                // itself shows the absolute flotquantity of the detail row.
                if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null &&
                    Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted &&
                    Tools.GetDataTableRowCount(this.dtInputedSCNO) != Math.Abs(quantityFromUnit))

                {
                    // Returning false here leaves both tables untouched, so the user can correct
                    // the list and try again.
                    RetailMessageBox.ShowWarning(string.Format("当前储值卡号总数与可输入数量不一致，可输入数量 {0}!", Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]))));
                    return false;
                }
            }
            else
            {
                //数量可以修改，那么认为数量=输入的记录总数
                int index = Tools.GetDataTableRowCount(dtInputedSCNO);
                // With a changeable quantity the detail row's quantity is overwritten with the
                // card count, so entering 4 cards sets flotQuantity to 4 whatever it held before.
                DataRow dr = Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex);
                dr["flotQuantity"] = index;
            }

            //先把产生的DataRow (dtInputedSCNO) 全部转化为dtSavingCardNO
            foreach (DataRow drInputedSCNO in dtInputedSCNO.Rows)
            {
                // Row states in the display table describe what changed since its last
                // AcceptChanges: Added rows become new card rows, Modified rows update the card
                // with the same fchrID, and Deleted rows delete the card with the same fchrID.
                if (drInputedSCNO.RowState == DataRowState.Added)
                {
                    string strPK = string.Empty;
                    // A detail row with no key yet gets a new GUID here so its new cards have a
                    // fchrReceiptDetailID to link by; later Added rows in the same loop find the
                    // key already set and reuse it.
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey] == DBNull.Value)
                    {
                        strPK = Guid.NewGuid().ToString("D");
                        Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey] = strPK;
                    }
                    else
                    {
                        strPK = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
                    }
                    // The new card row copies id, receipt id, number, balance and error text from
                    // the display row, but takes its detail link from the current detail row
                    // rather than from the display row, which InputSN leaves null.
                    DataRow drSavingCardNO = this.dtSavingCardNO.NewRow();
                    drSavingCardNO["fchrID"] = drInputedSCNO["fchrID"];
                    drSavingCardNO["fchrReceiptID"] = drInputedSCNO["fchrReceiptID"];
                    drSavingCardNO["fchrReceiptDetailID"] = strPK;
                    drSavingCardNO["fchrSCNO"] = drInputedSCNO["fchrSCNO"];
                    drSavingCardNO["flotAmount"] = drInputedSCNO["flotAmount"];
                    drSavingCardNO["fchrErrorInfo"] = drInputedSCNO["fchrErrorInfo"];
                    this.dtSavingCardNO.Rows.Add(drSavingCardNO);
                }
                else if (drInputedSCNO.RowState == DataRowState.Modified)
                {
                    // Only the card number and receipt id are copied for a modified row; InputSN
                    // already writes balance and error text straight into the card table when it
                    // edits an existing card.
                    DataRow[] dr = dtSavingCardNO.Select(string.Format("fchrID='{0}'", drInputedSCNO["fchrID"]));
                    if (dr.Length > 0)
                    {
                        dr[0]["fchrSCNO"] = drInputedSCNO["fchrSCNO"];
                        dr[0]["fchrReceiptID"] = drInputedSCNO["fchrReceiptID"];
                    }
                }
                else if (drInputedSCNO.RowState == DataRowState.Deleted)
                {
                    // A Deleted row's current values cannot be read, so the Original version of
                    // fchrID is used to find the card to delete.
                    DataRow[] dr = dtSavingCardNO.Select(string.Format("fchrID='{0}'",
                            drInputedSCNO["fchrID", DataRowVersion.Original]));
                    if (dr.Length > 0)
                    {
                        dr[0].Delete();
                    }
                }
            }
            // Accepting both tables makes the next call see only changes made after this point;
            // without it, rows still marked Added would be copied into the card table a second
            // time on the next Previous, Next or OK.
            this.dtSavingCardNO.AcceptChanges();
            this.dtInputedSCNO.AcceptChanges();

            // Re-read after the loop because the key may have just been generated for a row that
            // had none.
            this.strPKID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
            {
                //卡号输入校验
                double dblSCAmount = 0.0;

                //是否已经有卡号余额
                bool bHasSCAmount = false;

                // Every card now linked to this detail row must have empty error text and the same
                // balance; balances of 100, 100 and 50 fail at the third card. The first balance
                // found becomes the price written below, and with no linked cards the loop does
                // nothing and 0.0 is written.
                DataRow[] drs = this.dtSavingCardNO.Select("fchrReceiptDetailID = '" + this.strPKID + "'");
                for (int j = 0; j < drs.Length; j++)
                {
                    string strError = "";
                    strError = Tools.GetStringColumnValue(drs[j]["fchrErrorInfo"]);
                    if (strError != "")
                    {
                        RetailMessageBox.ShowWarning("卡号信息存在错误，请处理后再确认！");
                        return false;
                    }

                    double dblSCAmountBak = 0.0;
                    if (bHasSCAmount == false)
                    {
                        // The first card's balance becomes the reference value, and each later
                        // card is compared to it exactly, with no rounding tolerance.
                        dblSCAmount = Tools.GetDblColumnValue(drs[j]["flotAmount"]);
                        bHasSCAmount = true;
                    }
                    else
                    {
                        dblSCAmountBak = Tools.GetDblColumnValue(drs[j]["flotAmount"]);
                        if (dblSCAmountBak != dblSCAmount)
                        {
                            RetailMessageBox.ShowWarning("请输入当前余额相同的号码！");
                            return false;
                        }
                    }
                }
                // For retail voucher details only the quote price is set, and only when the row
                // has an empty promotion id or the table has no promotion column at all.
                if (this.strDetailPrimaryKey == "fchrRetailVouchDetailID")
                {
                    //修改报价，判断是不是促销商品
                    if (this.dtDetail.Columns.Contains("fchrPromotionID"))
                    {
                        //是非促销商品
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["fchrPromotionID"])))
                        {
                                //修改报价，同时修改报价和应收
                                Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotQuotePrice"] = dblSCAmount;
                        }
                    }
                    else
                    {
                        //修改报价，同时修改报价和应收
                        Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotQuotePrice"] = dblSCAmount;
                    }
                }
                // For any other detail table both the quote price and the money are set, money
                // being balance times quantity: a balance of 100 with quantity 3 gives 300.
                if (this.strDetailPrimaryKey != "fchrRetailVouchDetailID")
                {
                    //修改报价，同时修改成交价和实收
                    Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotQuotePrice"] = dblSCAmount;
                    Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotMoney"] = dblSCAmount * Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotQuantity"]);
                }
                // The caller-supplied handler recomputes the rest of the row's amounts from the
                // new quote price; without a handler only the fields set above change.
                if (this.ReCalcItemPriceHandler != null)
                {
                    this.ReCalcItemPriceHandler(this.intCurrentRowIndex);
                }
            }
            // Reaching this point means the cards were merged, checked and priced; callers raise
            // FinishClicked only on true.
            return true;
        }

        /// <summary>
        /// 判断是否可以连上webservice
        /// </summary>
        private bool IsConnecttion()
        {
            // Starts at false, and the catch below swallows any exception, such as a missing
            // address or a wrongly typed parameter, so every failure reports no connection.
            bool bIsConn = false;
            try
            {
                // The service URL is built from the WebServerAddress and WebServerPort system
                // parameters.
                string ws = string.Format("http://{0}:{1}/DataExchangeWSNew/WsCore.asmx", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));
                bool enableProxy = false;
                // Each proxy setting is optional; a null parameter keeps its default of false or
                // an empty string.
                if(SysPara.GetSysPara("EnableProxy") != null)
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
                // The URL and proxy settings are passed to the shared connection test, whose
                // answer becomes this method's result.
                bIsConn = Tools.TestWebConnnection(ws, enableProxy, proxyUser, proxyPwd, proxyDomain);
            }
            catch
            {
            }
            return bIsConn;
        }

        /// <summary>
        /// 执行清除
        /// </summary>
        public void DoClear()
        {
            // Asks for confirmation first; answering No leaves the list untouched.
            if (RetailMessageBox.ShowQuestion("将清空当前商品录入的所有储值卡卡号，是否继续？") == DialogResult.No)
            {
                return;
            }
            // Rows are only marked Deleted, walking backwards because deleting an Added row
            // removes it from the collection at once; rows already Deleted are skipped.
            // CheckInputSerialNos later replays the remaining deletions against the card table.
            for (int i = dtInputedSCNO.Rows.Count - 1; i >= 0; i--)
            {
                if (dtInputedSCNO.Rows[i].RowState != DataRowState.Deleted)
                {
                    dtInputedSCNO.Rows[i].Delete();
                }
            }
            // Clearing ends any edit in progress, so a pending ModifyInput falls back to
            // SingleInput.
            if (this.CurrentOperateType == OperateType.ModifyInput)
            {
                CurrentOperateType = OperateType.SingleInput;
            }
            // Refreshes the labels so the entered count drops with the cleared list.
            SetInfo();
        }

        /// <summary>
        /// 清除数据源中的数据
        /// </summary>
        public void ClearData()
        {
            // Unlike DoClear, this deletes straight from the card table and accepts after each
            // row, so the cards are removed for good without a later merge, and it covers the
            // cards of every detail row, not only the current one.
            for (int i = dtSavingCardNO.Rows.Count - 1; i >= 0; i--)
            {
                if (dtSavingCardNO.Rows[i].RowState != DataRowState.Deleted)
                {
                    dtSavingCardNO.Rows[i].Delete();
                }
                dtSavingCardNO.AcceptChanges();
            }
            for (int i = dtInputedSCNO.Rows.Count - 1; i >= 0; i--)
            {
                if (dtInputedSCNO.Rows[i].RowState != DataRowState.Deleted)
                {
                    dtInputedSCNO.Rows[i].Delete();
                }
            }
            // Accepting leaves the display table empty with no pending deletions for
            // CheckInputSerialNos to replay against the already cleared card table.
            dtInputedSCNO.AcceptChanges();
            if (this.CurrentOperateType == OperateType.ModifyInput)
            {
                CurrentOperateType = OperateType.SingleInput;
            }
            SetInfo();
        }

        /// <summary>
        /// 得到显示行索引
        /// </summary>
        /// <param name="fchrID"></param>
        /// <returns></returns>
        public int GetDisplayRowIndex(string fchrID)
        {
            // Searches the grid's rows rather than the data table, because the displayed order can
            // differ from the table order once the grid is sorted; returns -1 when no row has that
            // id.
            foreach (DataGridViewRow dRow in this.dgvSN.Rows)
            {
                if (Tools.GetStringColumnValue(dRow.Cells["fchrID"].Value) == fchrID)
                {
                    return dRow.Index;
                }
            }
            return -1;
        }

        #region Help
        /// <summary>
        /// 初始化界面
        /// </summary>
        private void Init()
        {
            // A new display table is created and bound on every call, so each move to another
            // detail row starts from a fresh list built only from the card table.
            this.dtInputedSCNO = CreateDataSource();

            this.dgvSN.DataSource = this.dtInputedSCNO;

            // Each early return below leaves the grid bound to the new empty table with nothing
            // loaded.
            if (this.dsDataSource == null)
            {
                RetailMessageBox.ShowWarning("没有要录入储值卡号的数据记录！");
                return;
            }

            // Both the detail table and the card table are found by the names held in
            // ApplicationConstraints.
            this.dtDetail = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            if (this.dtDetail == null || this.dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有要录入储值卡号的数据记录！");
                return;
            }

            if (this.intCurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的储值卡卡号记录！");
                return;
            }
            // The detail row's item id; InputSN and BatchInputSN compare each returned card's
            // fchrItemID against it.
            this.ItemID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail,
                this.intCurrentRowIndex)["fchrItemID"]);

            this.strPKID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
            //得到该商品录入的储值卡卡号记录
            this.dtSavingCardNO = dsDataSource.Tables[ApplicationConstraints.SavingCardNOTableName];
            // When the DataSet has no card table yet, one is created with the display table's
            // columns except fbitCheck and added to the DataSet, so the merge in
            // CheckInputSerialNos has a target.
            if (this.dtSavingCardNO == null)
            {
                this.dtSavingCardNO = new DataTable(ApplicationConstraints.SavingCardNOTableName);
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrID", typeof(Guid)));
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrReceiptID", typeof(Guid)));
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrReceiptDetailID", typeof(Guid)));
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrSCNO", typeof(String)));
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("flotAmount", typeof(double)));
                this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrErrorInfo", typeof(string)));
                dsDataSource.Tables.Add(dtSavingCardNO);
            }
            else
            {
                //老客户兼容升级
                if (!this.dtSavingCardNO.Columns.Contains("flotAmount"))
                {
                    // An existing table lacking the balance or error column gets it here, with
                    // defaults 0 and an empty string for rows added later, so the code below can
                    // address both columns.
                    this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("flotAmount", typeof(double)));
                    this.dtSavingCardNO.Columns["flotAmount"].DefaultValue = 0;
                }
                if (!this.dtSavingCardNO.Columns.Contains("fchrErrorInfo"))
                {
                    this.dtSavingCardNO.Columns.Add(new System.Data.DataColumn("fchrErrorInfo", typeof(string)));
                    this.dtSavingCardNO.Columns["fchrErrorInfo"].DefaultValue = "";
                }
                //加载数据源中原有数据
                if (Tools.GetDataTableRowCount(this.dtSavingCardNO) > 0)
                {
                    // With SaleBack set, balances are refreshed online once here and again just
                    // below; a failure at either point shows a warning and stops loading with the
                    // display table empty.
                    if (this.SaleBack == true)
                    {
                        string strError = "";
                        bool bGet = true;
                        bGet = this.OnLineUpdateCardAmount(ref this.dtSavingCardNO, ref strError);

                        if (bGet == false || strError != "")
                        {
                            RetailMessageBox.ShowWarning("原单退货时，在线取卡余额出错！");
                            return;
                        }
                    }
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null &&
                        Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        // Only cards whose fchrReceiptDetailID equals the current row's key are
                        // shown, sorted by card number. They are selected before the refresh, but
                        // the refresh writes into these same DataRow objects, so the new balances
                        // still appear.
                        DataRow[] drSelected = this.dtSavingCardNO.Select(
                            string.Format("fchrReceiptDetailID='{0}'", Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]), "fchrSCNO ASC");

                        string strError = "";
                        bool bGet = true; ;
                        bGet = this.OnLineUpdateCardAmount(ref this.dtSavingCardNO, ref strError);

                        if (bGet == false || strError != "")
                        {
                            RetailMessageBox.ShowWarning("在线取卡余额出错！");
                            return;
                        }
                        
                        if (dtInputedSCNO != null)
                        {
                            // Emptied first so the loop below does not add to rows from an earlier
                            // load.
                            dtInputedSCNO.Rows.Clear();
                        }

                        foreach (DataRow drTemp in drSelected)
                        {
                            InsertSerialNoToResultTable(drTemp);
                        }

                        // Accepting marks the loaded rows Unchanged, so CheckInputSerialNos does
                        // not copy them back into the card table as new cards.
                        this.dtInputedSCNO.AcceptChanges();
                    }
                    this.dgvSN.Columns["fchrID"].Visible = false;
                }
            }

            // This copy is what the Quit button restores. Init runs again on every Previous or
            // Next move, so Quit undoes only changes made since the most recent load.
            this.dtSavingCardNOOld = this.dtSavingCardNO.Copy();

            //初始化UButton中的文本内容
            this.txtSN.ControlValue = string.Empty;
            // The boxes are emptied on every load. Just below, quantityFromUnit is filled from the
            // row's flotquantity only while it still holds the Double.MinValue sentinel, so a
            // value set by the caller from unit data wins.
            this.txtStartSN.ControlValue = string.Empty;
            this.txtEndSN.ControlValue = string.Empty;

            //获取当前商品录入的储值卡卡号个数
            if (quantityFromUnit == Double.MinValue)
                quantityFromUnit = Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]);
        }

        /// <summary>
        /// 是否动态结算促销
        /// </summary>
        /// <param name="strPromotionID">促销ID</param>
        private bool IsDynamicPromotion(string strPromotionID)
        {
            if (string.IsNullOrEmpty(strPromotionID))
            {
                return false;
            }
               
            string strSql = string.Empty;

            strSql = "SELECT fbitIsDynamic FROM promotion WITH(NOLOCK) WHERE fchrPromotionID=@PromotionID";
               

            return Tools.GetBoolColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql, new SqlParameter("@PromotionID", strPromotionID)));
        }

        /// <summary>
        /// 在线更新储值卡的余额
        /// </summary>
        /// <param name="dtSavingCard">储值卡表</param>
        /// <param name="errorString">错误信息</param>
        /// <returns></returns>
        private bool OnLineUpdateCardAmount(ref DataTable dtSavingCard, ref string errorString)
        {
            DataTable dtCard = null;
            errorString = "";
            // A null or empty table, or a missing batch handler, skips the lookup and still
            // returns true with an empty error.
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                if (this.OnlineGetMultiCardInfoExHandler != null)
                {
                    // The handler receives the whole card table and the name of its card number
                    // column, and returns one result row per card it found.
                    dtCard = OnlineGetMultiCardInfoExHandler(dtSavingCard, "fchrSCNO", ref errorString);
                    if (errorString != "")
                    {
                        return false;
                    }
                    // An empty result counts as failure even when the handler reported no error
                    // text.
                    if (dtCard == null || dtCard.Rows.Count <= 0)
                    {
                        errorString = "在线取卡信息出错！";
                        return false;
                    }
                    //在线取卡
                    foreach (DataRow dr in dtCard.Rows)
                    {
                        // Result rows that carry fchrError are skipped, so those cards keep the
                        // balance they already had.
                        if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrError"])))
                        {
                            // Every card row whose number equals the result's fchrStoredCardCode
                            // gets that balance, so a number stored twice is updated twice.
                            DataRow[] drSC = dtSavingCard.Select("fchrSCNO='" + dr["fchrStoredCardCode"] + "'");
                            foreach (DataRow DRSC in drSC)
                            {
                                DRSC["flotAmount"] = Tools.GetStringColumnValue(dr["flotAmount"]);
                            }
                        }
                    }
                    // Accepting keeps the balance refresh from appearing as pending changes; it
                    // also accepts any other changes already pending in the card table.
                    dtSavingCard.AcceptChanges();
                }
            }
            return true;
        }

        /// <summary>
        /// 检查储值卡卡号是否符合要求
        /// </summary>
        /// <param name="strSerialNo">储值卡卡号</param>
        /// <returns>无效，false</returns>
        private bool CheckSerialNo(string strSerialNo)
        {
            if (string.IsNullOrEmpty(strSerialNo))
            {
                RetailMessageBox.ShowWarning("未输入储值卡卡号，请输入！");
                return false;
            }
            //单个录入时检查，录入数量不能大于商品的数量
            if (this.CurrentOperateType == OperateType.SingleInput
                && !this.blnCanQuantityChangeable)
            {
                if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null &&
                    Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted &&
                    Tools.GetDataTableRowCount(this.dtInputedSCNO) != Math.Abs(quantityFromUnit))
                {
                    RetailMessageBox.ShowWarning(string.Format("当前储值卡卡号总数与可输入个数不一致，可输入个数 {0}！", Math.Abs(quantityFromUnit)));
                    return false;
                }
            }
            //单个录入、修改时检查，有重复的时候，提示
            if (this.CurrentOperateType == OperateType.SingleInput || this.CurrentOperateType == OperateType.ModifyInput)
            {
                for (int i = 0; i < Tools.GetDataTableRowCount(this.dtInputedSCNO); i++)
                {
                    if (strSerialNo == Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtInputedSCNO, i)["fchrSCNO"]))
                    {
                        RetailMessageBox.ShowWarning(string.Format("卡号与第【{0}】行卡号重复！", this.GetDisplayRowIndex(Tools.GetStringColumnValue(Tools.GetIndexRow(dtInputedSCNO, i)["fchrID"])) + 1));
                        return false;
                    }
                }
            }
            //如果可以连线查储值卡卡号信息
            if (IsConnecttion())
            {
                //得到储值卡卡号表
                string error = "";
                DataTable dt = null;
                

                double intCount = this.quantityFromUnit;
                //负数正常销售
                if (intCount < 0)
                {
                    IsSaled = true;
                }
                else
                {
                    IsSaled = false;
                }

                if (this.OnLineGetMultiCardInfoHandler != null)
                {
                    dt = OnLineGetMultiCardInfoHandler(strSerialNo, ref error);
                    if (error != "")
                    {
                        RetailMessageBox.ShowWarning(error);
                        return false;
                    }
                    if (dt == null)
                    {
                        RetailMessageBox.ShowWarning("没有相关的储值卡记录！");
                        return false;
                    }
                    bool blnResult = true;
                    DataRow[] drs = dt.Select(string.Format("fchrSCNO='{0}'", strSerialNo));
                    if (drs.Length > 1 || drs.Length < 1)
                    {
                        RetailMessageBox.ShowWarning("没有相关的储值卡记录！");
                        blnResult = false;
                    }
                    else
                    {
                        //检验销售状态
                        if (Tools.GetBoolColumnValue(drs[0]["fbitSaled"]) != this.IsSaled)
                        {
                            RetailMessageBox.ShowWarning(string.Format("当前储值卡状态为{0}销售！", this.SaleStatus));
                            blnResult = false;
                            return blnResult;
                        }

                        if (Tools.GetStringColumnValue(drs[0]["fchrItemID"]) != this.ItemID.ToUpper())
                        {
                            RetailMessageBox.ShowWarning("储值卡号对应商品与当前商品行不一致！");
                            blnResult = false;
                            return blnResult;
                        }
                    }
                    return blnResult;
                }
            }
            else
            {
                RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                return false;
            }
            return true;
        }

        /// <summary>
        /// 获取储值卡卡号对应行索引
        /// </summary>
        /// <param name="fchrID">储值卡卡号唯一标识</param>
        /// <returns></returns>
        private int GetDataSourceRowIndex(string fchrID)
        {
            for (int i = 0; i < this.dtInputedSCNO.Rows.Count; i++)
            {
                if (this.dtInputedSCNO.Rows[i].RowState != DataRowState.Deleted)
                {
                    if (Tools.GetStringColumnValue(this.dtInputedSCNO.Rows[i]["fchrID"]) == fchrID)
                    {
                        return i;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// 设置提示信息
        /// </summary>
        private void SetInfo()
        {
            // Passes the current display row count as the entered count and the absolute value of
            // quantityFromUnit as the allowed count, using 0 entered when the display table does
            // not exist yet.
            if (this.dtInputedSCNO == null || this.dtInputedSCNO.Rows == null)
            {
                SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), 0, Math.Abs(quantityFromUnit));
            }
            else
            {
                SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), Tools.GetDataTableRowCount(this.dtInputedSCNO), Math.Abs(quantityFromUnit));
            }
        }

        /// <summary>
        /// 设置提示信息
        /// </summary>
        private void SetInfo(DataRow dr,double dblInputed, double dblCanInput)
        {
            // A non-null scalar means the item is flagged as a stored-value card item; only then
            // are the boxes enabled and the allowed count shown.
            object objItemInfo = GetItemSNInfo(dr);
            if (objItemInfo != null)
            {
                this.intSNLenth = Tools.GetIntColumnValue(objItemInfo);
                SetInfo(true, dr, dblInputed, dblCanInput);
            }
            else
            {
                SetInfo(false, dr, dblInputed, dblCanInput);
            }
        }

        private void SetInfo(bool bitCanInput, DataRow dr, double dblInputed, double dblCanInput)
        {
            // Control states are re-applied on every refresh, so a row whose item is not a card
            // item keeps all three boxes disabled.
            SetControlStatus(this.EnableOperateType, bitCanInput);
            //lblInfo
            if (bitCanInput == true)
            {
                // Both branches show the same row position and item text; only the allowed count
                // differs, shown as 0 for a non-card item. With 2 cards entered against a quantity
                // of 5 on the third of 8 rows, the position 3 and count 8 go into the resource
                // text and the count label reads 卡号个数: 2/5.
                this.lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281,
                    this.intCurrentRowIndex + 1, Tools.GetDataTableRowCount(this.dtDetail));
                // The item description comes from the shared helper and is formatted into the
                // resource string.
                this.lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                this.lblInfo3.Text = string.Format("卡号个数: {0}/{1}", Tools.GetIntColumnValue(dblInputed), Tools.GetIntColumnValue(dblCanInput));
            }
            else
            {
                this.lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281,
                    this.intCurrentRowIndex + 1, Tools.GetDataTableRowCount(this.dtDetail));
                this.lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                this.lblInfo3.Text = string.Format("卡号个数: {0}/{1}", Tools.GetIntColumnValue(dblInputed), Tools.GetIntColumnValue(0));
            }
        }

        /// <summary>
        /// 得到商品序列号信息
        /// </summary>
        /// <param name="dr">当前记录行</param>
        /// <returns>指定商品的序列号信息</returns>
        private object GetItemSNInfo(DataRow dr)
        {
            // The filter on fbitIsStoredCard = 1 means any item without that flag yields no row,
            // so ExecuteScalar returns null and callers treat the item as not taking card numbers.
            string strSql = "SELECT fbitIsStoredCard FROM Item WHERE fchrItemID=@ItemID AND fbitIsStoredCard =1";
            return SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql, new SqlParameter("@ItemID", dr["fchrItemID"]));
        }

        /// <summary>
        /// 将储值卡卡号信息插入表格
        /// </summary>
        /// <param name="dr">储值卡卡号信息</param>
        private void InsertSerialNoToResultTable(DataRow dr)
        {
            // Copies one card row into the display table for showing and editing; with SaleBack
            // set, the source card row itself is first re-pointed to the current detail row.
            DataRow drNew = this.dtInputedSCNO.NewRow();
            drNew["fchrID"] = dr["fchrID"];
            drNew["fchrReceiptID"] = dr["fchrReceiptID"];

            if (this.IsSaleBack == true)
            {
                dr["fchrReceiptDetailID"] = Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey];
            }

            drNew["fchrReceiptDetailID"] = dr["fchrReceiptDetailID"];
            drNew["flotAmount"] = dr["flotAmount"];
            drNew["fchrSCNO"] = dr["fchrSCNO"];
            // Init adds fchrErrorInfo to the card table when it is missing, so after Init this
            // copy of the error text takes place.
            if (this.dtSavingCardNO.Columns.Contains("fchrErrorInfo"))
            {
                drNew["fchrErrorInfo"] = dr["fchrErrorInfo"];
            }

            // fbitCheck is true only when the card's id equals its receipt id; the grid column
            // bound to it is hidden by the designer code.
            if (Tools.GetStringColumnValue(dr["fchrID"]) == Tools.GetStringColumnValue(dr["fchrReceiptID"]))
            {
                drNew["fbitCheck"] = 1;
            }
            else
            {
                drNew["fbitCheck"] = 0;
            }
            // Added as a new row; Init accepts changes after loading so these rows are not taken
            // for new cards.
            this.dtInputedSCNO.Rows.Add(drNew);
        }

        /// <summary>
        /// 创建UDataGridView的数据源
        /// </summary>
        private DataTable CreateDataSource()
        {
            // The columns match the card table plus fbitCheck, and their names match the grid
            // columns' DataPropertyName values so binding fills the grid.
            DataTable dt = new DataTable();
            DataColumn dc1 = new DataColumn("fchrID", typeof(Guid));
            DataColumn dc2 = new DataColumn("fchrReceiptID", typeof(Guid));
            DataColumn dc3 = new DataColumn("fchrReceiptDetailID", typeof(Guid));
            DataColumn dc4 = new DataColumn("fchrSCNO", typeof(string));
            DataColumn dc5 = new DataColumn("flotAmount", typeof(double));
            DataColumn dc6 = new DataColumn("fbitCheck", typeof(bool));
            DataColumn dc7 = new DataColumn("fchrErrorInfo", typeof(string));
            
            dt.Columns.Add(dc1);
            dt.Columns.Add(dc2);
            dt.Columns.Add(dc3);
            dt.Columns.Add(dc4);
            dt.Columns.Add(dc5);
            dt.Columns.Add(dc6);
            dt.Columns.Add(dc7);

            return dt;
        }

        /// <summary>
        /// 根据适用条件设置文本框和按钮的启用状态
        /// </summary>
        /// <param name="customOperateType">选中的录入方式</param>
        /// <param name="blnCanInputSerialNo">能够录入</param>
        private void SetControlStatus(OperateType customOperateType, bool blnCanInputSerialNo)
        {
            // OperateType is tested as bit flags: the single-number box is enabled when either
            // SingleInput or ModifyInput is allowed, the two range boxes when BatchInput is
            // allowed.
            if ((customOperateType & OperateType.SingleInput) == 0 &&
                (customOperateType & OperateType.ModifyInput) == 0)
            {
                //不选择当前状态，禁用按钮和文本框
                this.txtSN.Enabled = false;
            }
            else
            {
                this.txtSN.Enabled = true;
            }
            if ((customOperateType & OperateType.BatchInput) == 0)
            {
                this.txtStartSN.Enabled = false;
                this.txtEndSN.Enabled = false;
            }
            else
            {
                this.txtStartSN.Enabled = true;
                this.txtEndSN.Enabled = true;
            }

            //其他功能只可以查看，不可以修改
            if (blnCanInputSerialNo == false)
            {
                // A false flag overrides the mode checks above and disables all three boxes,
                // leaving the list viewable only.
                this.txtSN.Enabled = false;
                this.txtStartSN.Enabled = false;
                this.txtEndSN.Enabled = false;
            }
        }

        /// <summary>
        /// // 字符串是否是由纯英文或由英文与数字组合的字符串(检测是否有空格) 
        /// </summary>
        /// <param name="inputstring"></param>
        /// <returns></returns>
        public static bool IsNumbOrChart(string inputstring)
        {
            // Matches one or more ASCII letters or digits and nothing else; an empty string does
            // not match.
            Regex checkNumbOrChart = new Regex("^[a-zA-Z0-9]+$");
            return checkNumbOrChart.IsMatch(inputstring);
        }

        /// <summary>
        /// 返回输入的英文跟数字
        /// </summary>
        /// <param name="result"></param>
        /// <returns></returns>
        public string GetNumbOrChart(string result)
        {
            string Info = string.Empty;
            string serialno = result.ToString();
            // Keeps the ASCII letters and digits in their original order and drops every other
            // character, so " AB-12 3" becomes "AB123".
            for (int i = 0; i < serialno.Length; i++)
            {
                char onec = serialno[i];
                if (frmSavingCardNO.IsNumbOrChart(onec.ToString()) == true)
                {
                    Info += onec.ToString();
                }
            }
            return Info;
        }

        /// <summary>
        /// 单条录入判断
        /// </summary>
        /// <returns></returns>
        private bool InputSN()
        {
            // In ModifyInput, submitting the selected grid row's own number unchanged just clears
            // the box and succeeds without any lookup.
            try
            {
                //修改状态时，保持与之前的一致
                if (this.CurrentOperateType == OperateType.ModifyInput && this.dgvSN.CurrentRow != null && this.dgvSN.CurrentRow.Cells["fchrSCNO"].Value.ToString() == this.txtSN.ControlValue)
                {
                    this.txtSN.ControlValue = string.Empty;

                    return true;
                }
                //检查录入的序列号
                if (string.IsNullOrEmpty(this.txtSN.ControlValue.Trim()))
                {
                    RetailMessageBox.ShowWarning("未输入号码，请输入！");
                    return false;
                }

                // Non-alphanumeric characters are stripped before the duplicate and online checks,
                // so "1234 5678" is treated as "12345678".
                this.txtSN.ControlValue = GetNumbOrChart(this.txtSN.ControlValue);

                if (this.CurrentOperateType == OperateType.SingleInput || this.CurrentOperateType == OperateType.ModifyInput)
                {
                    // Rejects a number already saved in the card table under a different detail
                    // row; numbers in the current display list are not compared here.
                    DataRow[] arrDrs = this.dtSavingCardNO.Select("fchrReceiptDetailID<>'" + this.strPKID + "'");
                    for (int i = 0; i < arrDrs.Length; i++)
                    {
                        if (this.txtSN.ControlValue == Tools.GetStringColumnValue(arrDrs[i]["fchrSCNO"]))
                        {
                            RetailMessageBox.ShowWarning(string.Format("当前卡号【{0}】与其他储值卡商品行卡号重复！", this.txtSN.ControlValue));
                            return false;
                        }
                    }
                }
                //如果可以连线查储值卡卡号信息
                if (IsConnecttion())
                {
                    //得到储值卡卡号表
                    string error = "";
                    DataTable dt = null;
                    
                    // IsSaled follows the sign of the quantity: a negative quantity expects cards
                    // whose fbitSaled is true, any other quantity expects false.
                    double intCount = this.quantityFromUnit;

                    //负数正常销售
                    if (intCount < 0)
                    {
                        IsSaled = true;
                    }
                    else
                    {
                        IsSaled = false;
                    }
                        
                    // Without a lookup handler nothing is added, yet execution falls through to
                    // clear the box and return true.
                    if (this.OnLineGetMultiCardInfoHandler != null)
                    {

                        error = "";
                        // A non-empty error from the handler aborts with that message; a null
                        // table with no error aborts as having no matching record.
                        dt = OnLineGetMultiCardInfoHandler(this.txtSN.ControlValue, ref error);
                        if (error != "")
                        {
                            RetailMessageBox.ShowWarning(error);
                            return false;
                        }
                        if (dt == null)
                        {
                            RetailMessageBox.ShowWarning("无符合记录！");
                            return false;
                        }
                        // An empty result adds nothing and still reaches the success path below.
                        if (dt.Rows.Count > 0)
                        {
                            if (this.CurrentOperateType != OperateType.ModifyInput)
                            {
                                // A new row gets a fresh id and no receipt or detail link;
                                // CheckInputSerialNos fills the detail link when it merges the
                                // row.
                                DataRow drNewRow = this.dtInputedSCNO.NewRow();
                                drNewRow["fchrID"] = System.Guid.NewGuid().ToString("D");
                                drNewRow["fchrReceiptID"] = DBNull.Value;
                                drNewRow["fchrReceiptDetailID"] = DBNull.Value;
                                // Only the first result row is used, and its card code, not the
                                // typed text, becomes the stored number.
                                drNewRow["fchrSCNO"] = dt.Rows[0]["fchrStoredCardCode"];
                                drNewRow["flotAmount"] = dt.Rows[0]["flotAmount"];
                                drNewRow["fbitCheck"] = 0;
                                drNewRow["fchrErrorInfo"] = DBNull.Value;
                                // Problems are recorded on the row instead of rejecting the
                                // number, checked in order: service error, item mismatch, then
                                // sale state, keeping only the first that applies. Item ids are
                                // compared with braces removed and case ignored, so "{ab}" equals
                                // "AB". CheckInputSerialNos refuses to finish while any linked row
                                // has error text.
                                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dt.Rows[0]["fchrError"])))
                                {
                                    drNewRow["fchrErrorInfo"] = Tools.GetStringColumnValue(dt.Rows[0]["fchrError"]);
                                }
                                else if (Tools.GetStringColumnValue(dt.Rows[0]["fchrItemID"]).Replace("{", "").Replace("}", "").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                {
                                    drNewRow["fchrErrorInfo"] = "该储值卡卡号不属于当前商品！";
                                }
                                else if ((Tools.GetStringColumnValue(dt.Rows[0]["fbitSaled"]) == "0" || Tools.GetStringColumnValue(dt.Rows[0]["fbitSaled"]) == "1"))
                                {
                                    if (Tools.GetBoolColumnValue(dt.Rows[0]["fbitSaled"]) != this.IsSaled)
                                    {
                                        drNewRow["fchrErrorInfo"] = string.Format("当前储值卡状态为{0}销售！", this.SaleStatus);                                     
                                    }
                                }
                                this.dtInputedSCNO.Rows.Add(drNewRow);
                            }
                            else
                            {
                                // Modify edits the grid's current row in the display table, found
                                // by its fchrID; here the typed text is stored as the number,
                                // whereas add mode stores the service's card code.
                                this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrSCNO"] = this.txtSN.ControlValue;
                                // Balance and error updates run when the card table has
                                // fchrErrorInfo; the checks here go service error, sale state,
                                // then item mismatch, and a clean result clears any earlier error.
                                if (this.dtSavingCardNO.Columns.Contains("fchrErrorInfo"))
                                {
                                    this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["flotAmount"] = dt.Rows[0]["flotAmount"];
                                    if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dt.Rows[0]["fchrError"])))
                                    {
                                        this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = Tools.GetStringColumnValue(dt.Rows[0]["fchrError"]);
                                    }
                                    else if (Tools.GetBoolColumnValue(dt.Rows[0]["fbitSaled"]) != this.IsSaled)
                                    {
                                        this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = string.Format("当前储值卡状态为{0}销售！",this.SaleStatus);
                                        
                                    }
                                    else if (Tools.GetStringColumnValue(dt.Rows[0]["fchrItemID"]).Replace("{","").Replace("}","").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                    {
                                        
                                        this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = "该储值卡卡号不属于当前商品！";
                                    }
                                    else
                                    {
                                        this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = string.Empty;
                                    }
                                    if (this.GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value)) <= this.dtSavingCardNO.Rows.Count)
                                    {
                                        // The same card is also updated directly in the card table
                                        // by fchrID, so the saved row carries the new number,
                                        // balance and error before any merge. Checks stop at the
                                        // first error, and an fbitSaled other than "0" or "1"
                                        // leaves the earlier error text in place.
                                        for (int i = 0; i < dtSavingCardNO.Rows.Count; i++)
                                        {
                                            if (dtSavingCardNO.Rows[i].RowState != DataRowState.Deleted && Tools.GetStringColumnValue(dtSavingCardNO.Rows[i]["fchrID"]) == Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))
                                            {
                                                dtSavingCardNO.Rows[i]["fchrSCNO"] = dt.Rows[0]["fchrStoredCardCode"];
                                                dtSavingCardNO.Rows[i]["flotAmount"] = dt.Rows[0]["flotAmount"];
                                                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dt.Rows[0]["fchrError"])))
                                                {
                                                    dtSavingCardNO.Rows[i]["fchrErrorInfo"] = Tools.GetStringColumnValue(dt.Rows[0]["fchrError"]);
                                                    break;
                                                }
                                                if (Tools.GetStringColumnValue(dt.Rows[0]["fbitSaled"]) != "0" && Tools.GetStringColumnValue(dt.Rows[0]["fbitSaled"]) != "1")
                                                {
                                                    break;
                                                }
                                                if (Tools.GetBoolColumnValue(dt.Rows[0]["fbitSaled"]) != this.IsSaled)
                                                {
                                                    dtSavingCardNO.Rows[i]["fchrErrorInfo"] = string.Format("当前储值卡状态为{0}销售！", this.SaleStatus);                                             
                                                    break;
                                                }
                                                if (Tools.GetStringColumnValue(dt.Rows[0]["fchrItemID"]).Replace("{", "").Replace("}", "").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                {                                                              
                                                    dtSavingCardNO.Rows[i]["fchrErrorInfo"] = "该储值卡卡号不属于当前商品！";                                                 
                                                }
                                                else
                                                {
                                                    dtSavingCardNO.Rows[i]["fchrErrorInfo"] =string.Empty ;
                                                }
                                            }
                                        }
                                    }
                                }

                                // A finished edit returns the form to adding new numbers.
                                this.CurrentOperateType = OperateType.SingleInput;
                            }
                        }
                    }
                }
                else
                {
                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                    return false;
                }
                // Reached after an add, an edit, an empty result or a missing handler: the box is
                // emptied and the count label refreshed.
                this.txtSN.ControlValue = string.Empty;
                SetInfo();
                return true;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 批量录入判断
        /// </summary>
        /// <returns></returns>
        private bool BatchInputSN(bool isSave)
        {
            // Expands a start/end pair into a run of card numbers: the digit block where the two
            // differ is counted up, and the shared prefix and suffix are kept. From AB01X to AB05X
            // the block is the single digit at index 3, giving AB01X through AB05X.
            try
            {
                //检查开始和结束的储值卡卡号
                if (string.IsNullOrEmpty(txtStartSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning("未输入开始卡号，请输入！");
                    return false;
                }
                if (string.IsNullOrEmpty(txtEndSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning("未输入结束卡号，请输入！");
                    return false;
                }
                // The two numbers must have the same length and differ, because the block is
                // located by comparing them position by position.
                if (txtStartSN.ControlValue.Length != txtEndSN.ControlValue.Length)
                {
                    RetailMessageBox.ShowWarning("开始卡号长度与结束卡号长度不一致！");
                    return false;
                }
                else if (txtStartSN.ControlValue == txtEndSN.ControlValue)
                {
                    RetailMessageBox.ShowWarning("开始卡号与结束卡号相同！");
                    return false;
                }
                char[] arrStart = txtStartSN.ControlValue.ToCharArray();
                char[] arrEnd = txtEndSN.ControlValue.ToCharArray();
                int headIndex = 0, endIndex = 0;
                // headIndex becomes the first position where the two numbers differ.
                for (int i = 0; i < arrStart.Length; i++)
                {
                    if (arrStart[i] != arrEnd[i])
                    {
                        headIndex = i;
                        break;
                    }
                }
                // endIndex is the last position that differs or holds a digit in both numbers, so
                // equal trailing digits join the counted block: AB0100 to AB0300 counts 100
                // through 300, which is 201 numbers, not 1 through 3.
                for (int i = arrStart.Length - 1; i >= 0; i--)
                {
                    if (arrStart[i] != arrEnd[i] || (Tools.IsNumber(arrStart[i].ToString()) && Tools.IsNumber(arrEnd[i].ToString())))
                    {
                        endIndex = i;
                        break;
                    }
                }
                if (headIndex > endIndex)
                {
                    RetailMessageBox.ShowWarning("开始储值卡卡号，结束储值卡卡号输入格式不正确！");
                    return false;
                }
                // The block must be all digits in both numbers; A1B to A2C fails because its
                // block, running from index 1 to 2, is 1B.
                if (!Tools.IsNumber(txtStartSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1))
                    || !Tools.IsNumber(txtEndSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1)))
                {
                    RetailMessageBox.ShowWarning("开始储值卡卡号，结束储值卡卡号输入格式不正确！");
                    return false;
                }
                // The blocks are compared as integers, so leading zeros do not affect the order
                // and C0098 to C0102 is accepted.
                if (Tools.ConvertToInt(txtStartSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0) >
                    Tools.ConvertToInt(txtEndSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0))
                {
                    RetailMessageBox.ShowWarning("开始储值卡卡号大于结束储值卡卡号，输入格式不正确！");
                    return false;
                }
                //检查当前输入的储值卡卡号之和是否大于此商品可输入的区间数
                DataTable dtTemp = this.dtInputedSCNO.Copy();
                // With isSave false the range is counted against the allowed quantity and then
                // looked up; with isSave true the method stops after validation, empties both
                // boxes and returns true without adding anything.
                if (!isSave)
                {
                    // intCount starts at end minus start, one less than the count of numbers in
                    // the range, and drops by one for each number already listed; C0098 to C0102
                    // with C0100 listed gives 4 - 1 = 3.
                    int intCount = Tools.ConvertToInt(txtEndSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0) - Tools.ConvertToInt(txtStartSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0);
                    for (int index = Tools.ConvertToInt(txtStartSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0); index <= Tools.ConvertToInt(txtEndSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0); index++)
                    {
                        // The counter is padded with zeros to the block width, so 99 in a
                        // three-digit block becomes 099 and C0099 is rebuilt correctly.
                        string strSCNO = string.Format("{0}{1}{2}", txtStartSN.ControlValue.Substring(0, headIndex),
                            index.ToString(string.Format("{0}", new string('0', endIndex - headIndex + 1))), txtStartSN.ControlValue.Substring(endIndex + 1));
                        if (Tools.GetDataTableRowCount(dtTemp) != 0)
                        {
                            // Selecting with CurrentRows ignores deleted rows, and the loop below
                            // keeps only exact string matches of the built number.
                            DataRow[] drs = dtTemp.Select(string.Format("fchrSCNO='{0}'", strSCNO), "", DataViewRowState.CurrentRows);
                            //完全匹配
                            List<DataRow> lstCompleteMatch = new List<DataRow>();
                            foreach (DataRow dr in drs)
                            {
                                if (Tools.GetStringColumnValue(dr["fchrSCNO"]) == strSCNO)
                                {
                                    lstCompleteMatch.Add(dr);
                                }
                            }
                            drs = lstCompleteMatch.ToArray();

                            if (drs.Length > 0)
                            {
                                intCount--;
                            }
                        }
                    }
                    // Because intCount is one short of the new numbers, this passes only while
                    // listed plus new cards stay within the allowed count: 2 listed and 3 new
                    // against a quantity of 5 gives 2 + 2 = 4, which passes; a sixth card would
                    // fail.
                    if (Tools.GetDataTableRowCount(this.dtInputedSCNO) + intCount >= Math.Abs(quantityFromUnit))
                    {
                        RetailMessageBox.ShowWarning(string.Format("当前储值卡卡号总数超过可输入的个数{0}!", Math.Abs(quantityFromUnit)));
                        return false;
                    }
                }
                else
                {
                    this.txtStartSN.ControlValue = string.Empty;
                    this.txtEndSN.ControlValue = string.Empty;
                    return true;
                }
                // The range is walked again to collect the numbers not already listed, using the
                // same build and match rules as the count above.
                string strSerialNos = string.Empty;
                for (int index = Tools.ConvertToInt(txtStartSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0); index <= Tools.ConvertToInt(txtEndSN.ControlValue.Substring(headIndex, endIndex - headIndex + 1), 0); index++)
                {
                    string strSCNO = string.Format("{0}{1}{2}", txtStartSN.ControlValue.Substring(0, headIndex),
                        index.ToString(string.Format("{0}", new string('0', endIndex - headIndex + 1))), txtStartSN.ControlValue.Substring(endIndex + 1));
                    if (Tools.GetDataTableRowCount(dtTemp) != 0)
                    {
                        DataRow[] drs = dtTemp.Select(string.Format("fchrSCNO='{0}'", strSCNO), "", DataViewRowState.CurrentRows);
                        //完全匹配
                        List<DataRow> lstCompleteMatch = new List<DataRow>();
                        foreach (DataRow dr in drs)
                        {
                            if (Tools.GetStringColumnValue(dr["fchrSCNO"]) == strSCNO)
                            {
                                lstCompleteMatch.Add(dr);
                            }
                        }
                        drs = lstCompleteMatch.ToArray();

                        if (drs.Length > 0)
                        {
                            continue;
                        }
                    }
                    // New numbers are joined with a trailing # each, for example
                    // C0098#C0099#C0101#C0102#, and the last # is cut off below before the lookup.
                    strSerialNos = strSerialNos + strSCNO + "" + "#";
                }
                // If every number in the range is already listed, no lookup runs and the method
                // still succeeds.
                if (strSerialNos != null && strSerialNos != "")
                {
                    strSerialNos = strSerialNos.Substring(0, strSerialNos.Length - 1);
                    //如果可以连线查储值卡卡号信息
                    if (IsConnecttion())
                    {
                        //得到储值卡卡号表
                        string error = "";
                        DataTable dt = null;
                        double intCount = quantityFromUnit;
                        if (intCount < 0)
                        {
                            IsSaled = true;
                        }
                        else
                        {
                            IsSaled = false;
                        }
                        if (OnLineGetMultiCardInfoHandler != null)
                        {
                            error = "";
                            // All new numbers go to the handler in a single call; one display row
                            // is added per result row, in the handler's order, with its card code
                            // and balance.
                            dt = OnLineGetMultiCardInfoHandler(strSerialNos, ref error);
                            if (error != "")
                            {
                                RetailMessageBox.ShowWarning(error);
                                return false;
                            }
                            if (dt == null)
                            {
                                RetailMessageBox.ShowWarning("无符合记录！");
                                return false;
                            }
                            if (dt.Rows.Count > 0)
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    DataRow drNewRow = this.dtInputedSCNO.NewRow();
                                    drNewRow["fchrID"] = System.Guid.NewGuid().ToString("D");
                                    drNewRow["fchrReceiptID"] = DBNull.Value;
                                    drNewRow["fchrReceiptDetailID"] = DBNull.Value;
                                    drNewRow["fchrSCNO"] = dt.Rows[i]["fchrStoredCardCode"];
                                    drNewRow["flotAmount"] = dt.Rows[i]["flotAmount"];
                                    drNewRow["fbitCheck"] = 0;
                                    drNewRow["fchrErrorInfo"] = DBNull.Value;
                                    // Errors are recorded per row: a service error first;
                                    // otherwise sale state and then item mismatch, both checked
                                    // only when fbitSaled reads as "0" or "1".
                                    if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dt.Rows[i]["fchrError"])))
                                    {
                                        drNewRow["fchrErrorInfo"] = Tools.GetStringColumnValue(dt.Rows[i]["fchrError"]);
                                    }
                                    else
                                    {
                                        if ((Tools.GetStringColumnValue(dt.Rows[i]["fbitSaled"]) == "0" || Tools.GetStringColumnValue(dt.Rows[i]["fbitSaled"]) == "1"))
                                        {
                                            if (Tools.GetBoolColumnValue(dt.Rows[i]["fbitSaled"]) != this.IsSaled)
                                            {
                                                drNewRow["fchrErrorInfo"] = string.Format("当前储值卡状态为{0}销售！", this.SaleStatus);                                            
                                            }
                                            else if (Tools.GetStringColumnValue(dt.Rows[i]["fchrItemID"]).Replace("{", "").Replace("}", "").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                            {
                                                drNewRow["fchrErrorInfo"] = "该储值卡卡号不属于当前商品！";
                                            }
                                            
                                        }
                                    }
                                    this.dtInputedSCNO.Rows.Add(drNewRow);
                                }
                            }
                        }
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return false;
                    }
                }
                // Refreshes the count label; the callers empty the range boxes themselves.
                SetInfo();
                return true;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region 事件
        private void txtSN_KeyDown(object sender, gerenalEventAgrs e)
        {
            // Enter in the single-number box submits it; the result is ignored, so a rejected
            // number stays in the box for correction.
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Return)
            {
                InputSN();
            }
        }

        /// <summary>
        /// 移动到上一个记录
        /// </summary>
        private void btnPri_Click(object sender, System.EventArgs e)
        {
            // Before moving, the current row's cards are checked and merged. A failed check shows
            // a warning but does not stop the move, and the changes that were not merged are lost
            // when Init rebuilds the list for the new row.
            if (CheckInputSerialNos())
            {
                //触发窗体的关闭事件
                if (FinishClicked != null)
                {
                    FinishClicked(sender, e);
                }
            }
            
            // Walks back to the nearest earlier detail row whose item is a stored-value card item;
            // other rows are skipped, and if none is found the form stays on the current row.
            for (int index = intCurrentRowIndex - 1; index >= 0; index--)
            {
                DataRow dr = Tools.GetIndexRow(this.dtDetail, index);

                if (dr != null)
                {
                    object objItemInfo = GetItemSNInfo(dr);
                    if (objItemInfo != null)
                    {
                        this.intCurrentRowIndex = Tools.GetRowIndex(this.dtDetail, index);
                        //如果当前记录有被删除的记录，需补偿
                        DataRow[] deletedRows = this.dtDetail.Select(string.Empty, string.Empty, DataViewRowState.Deleted);
                        // The position from GetRowIndex is reduced by the total number of deleted
                        // detail rows anywhere in the table; with two deleted rows a position of 5
                        // becomes 3.
                        if (deletedRows.Length > 0)
                        {
                            intCurrentRowIndex -= deletedRows.Length;
                        }
                        this.intSNLenth = Tools.GetIntColumnValue(objItemInfo);
                        // Init reloads the cards for the new row and takes a fresh copy for Quit
                        // to restore.
                        this.Init();
                        if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null &&
                            Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                        {
                            SetInfo(true, dr, Tools.GetDataTableRowCount(this.dtInputedSCNO), Math.Abs(quantityFromUnit));
                        }
                        // The new position is pushed back to the owning grid through reflection so
                        // its current row follows the form.
                        this.ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty
                            , null, this.ctlGrid, new object[] { intCurrentRowIndex });
                        break;
                    }
                }
            }
            if (CurrentOperateType == OperateType.BatchInput)
            {
                txtStartSN.Focus();
            }
            else
            {
                txtSN.Focus();
            }

            // The check and FinishClicked run a second time after the move, now against the newly
            // loaded row.
            if (CheckInputSerialNos())
            {
                //触发窗体的关闭事件
                if (FinishClicked != null)
                {
                    FinishClicked(sender, e);
                }
            }
        }

        /// <summary>
        /// 移动到下一个记录
        /// </summary>
        private void btnNext_Click(object sender, System.EventArgs e)
        {
            // Same merge step as in the previous-row handler; a failed check does not stop the
            // move either.
            if (CheckInputSerialNos())
            {
                //触发窗体的关闭事件
                if (FinishClicked != null)
                {
                    FinishClicked(sender, e);
                }
            }

            // Searches forward to the last detail row for the next card item; unlike the
            // previous-row handler, no check runs after the move.
            for (int index = intCurrentRowIndex + 1; index <= Tools.GetDataTableRowCount(this.dtDetail) - 1; index++)
            {
                DataRow dr = Tools.GetIndexRow(this.dtDetail, index);
                object objItemInfo = GetItemSNInfo(dr);
                if (objItemInfo != null)
                {
                    this.intCurrentRowIndex = Tools.GetRowIndex(this.dtDetail, index);
                    //如果当前记录有被删除的记录，需补偿
                    DataRow[] deletedRows = this.dtDetail.Select(string.Empty, string.Empty, DataViewRowState.Deleted);
                    if (deletedRows.Length > 0)
                    {
                        intCurrentRowIndex -= deletedRows.Length;
                    }
                    this.intSNLenth = Tools.GetIntColumnValue(objItemInfo);
                    this.Init();
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null &&
                        Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        SetInfo(true, dr, Tools.GetDataTableRowCount(this.dtInputedSCNO), Math.Abs(quantityFromUnit));
                    }

                    this.ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty, null, this.ctlGrid, new object[] { intCurrentRowIndex });
                    break;
                }
            }

            if (CurrentOperateType == OperateType.BatchInput)
            {
                txtStartSN.Focus();
            }
            else
            {
                txtSN.Focus();
            }
        }

        /// <summary>
        /// 完成
        /// </summary>
        private void btnFinish_Click(object sender, System.EventArgs e)
        {
            // The form closes only when the check passes; otherwise it stays open with the warning
            // already shown.
            if (CheckInputSerialNos())
            {
                //触发窗体的关闭事件
                if (FinishClicked != null)
                {
                    FinishClicked(sender, e);
                }
                this.Close();
            }
        }

        /// <summary>
        /// 放弃
        /// </summary>
        private void btnQuit_Click(object sender, System.EventArgs e)
        {
            //触发窗体的关闭事件
            if (QuitClicked != null)
            {
                QuitClicked(sender, e);
            }
            // Quit empties the DataSet's card table and refills it from the copy taken by the last
            // Init, undoing merges and direct edits since then; the restored rows are added as new
            // rows.
            if (this.dtSavingCardNOOld != null)
            {
                this.dsDataSource.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Clear();
                for (int i = 0; i < this.dtSavingCardNOOld.Rows.Count; i++)
                {
                    this.dsDataSource.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Add(this.dtSavingCardNOOld.Rows[i].ItemArray);
                }
            }

            // Setting DialogResult to Cancel lets a modal caller tell Quit apart from OK.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// 列表中的按钮列
        /// </summary>
        /// <param name="e">事件参数</param>
        private void dgvSN_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            // A click on an empty grid or with no current row does nothing.
            if (dgvSN.Rows == null) return;
            if (dgvSN.Rows.Count.Equals(0)) return;
            if (dgvSN.CurrentRow == null) return;
            // Any click in the grid empties the single-number box first, dropping partly typed
            // text.
            this.txtSN.ControlValue = string.Empty;
            if (dgvSN.Columns[dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrDelete"))
            {
                //删除列
                if ((this.EnableOperateType & OperateType.Delete) != 0)
                {
                    // With deletion allowed, the delete image column marks the row Deleted in the
                    // display table; the card table follows at the next CheckInputSerialNos.
                    this.dtInputedSCNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(dgvSN.CurrentRow.Cells["fchrID"].Value))].Delete();
                    SetInfo();
                    //从编辑状态切换为录入状态
                    CurrentOperateType = OperateType.SingleInput;
                }
            }
            else if (dgvSN.Columns[dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrSCNO"))
            {
                //编辑列
                if ((this.EnableOperateType & OperateType.ModifyInput) != 0 &&
                    (CurrentOperateType == OperateType.SingleInput ||
                    CurrentOperateType == OperateType.ModifyInput))
                {
                    // Clicking a card number copies it into the box and switches to ModifyInput,
                    // so the next Enter edits that row instead of adding one.
                    this.txtSN.ControlValue = dgvSN.CurrentCell.Value.ToString();
                    //处于编辑状态
                    CurrentOperateType = OperateType.ModifyInput;
                }
            }
            else if (dgvSN.Columns[dgvSN.CurrentCell.ColumnIndex].Name.Equals("fbitCheck"))
            {
                if ((this.EnableOperateType & OperateType.CheckInput) != 0)
                {
                    //标记列
                    if (CurrentOperateType == OperateType.CheckInput)
                    {
                        dgvSN.CurrentCell.Value = !(Tools.GetBoolColumnValue(dgvSN.CurrentCell.Value));
                    }
                }
            }
        }

        /// <summary>
        /// 重绘表格行
        /// </summary>
        private void dgvSN_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            // Draws the 1-based row number right-aligned and vertically centred in the row header,
            // in the header's font and colour, inside a rectangle 4 pixels narrower than the
            // header.
            Rectangle rect = e.RowBounds;
            Point point = rect.Location;
            Rectangle rect1 = new Rectangle(point.X, e.RowBounds.Location.Y,
                dgvSN.RowHeadersWidth - 4, e.RowBounds.Height);

            TextRenderer.DrawText(e.Graphics,
                    (e.RowIndex + 1).ToString(), dgvSN.RowHeadersDefaultCellStyle.Font,
                    rect1,
                    this.dgvSN.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.Right |
                    TextFormatFlags.VerticalCenter);
        }

        private void btnClear_Click(object sender, System.EventArgs e)
        {
            // DoClear does the confirmation; ClearClicked is raised afterwards even when the user
            // answered No.
            DoClear();
            if (ClearClicked != null)
            {
                ClearClicked(sender, e);
            }
            // Focus returns to the box of the active mode so input can continue straight away.
            if (CurrentOperateType == OperateType.BatchInput)
            {
                txtStartSN.Focus();
            }
            else
            {
                txtSN.Focus();
            }
        }

        /// <summary>
        /// 提交录入的储值卡卡号，分单张和批量区分处理
        /// </summary>
        private void btnSubmitInput_Click(object sender, System.EventArgs e)
        {
            // Submitting does nothing in ModifyInput; in the other two modes the boxes are emptied
            // after the call whether or not the input was accepted.
            if (CurrentOperateType == OperateType.SingleInput)
            {
                this.InputSN();
                this.txtSN.ControlValue = string.Empty;
            }
            else if (CurrentOperateType == OperateType.BatchInput)
            {
                this.BatchInputSN(false);
                this.txtStartSN.ControlValue = string.Empty;
                this.txtEndSN.ControlValue = string.Empty;
            }
        }

        /// <summary>
        /// 批量录入的文本框触发回车事件触发
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtEndSN_TextKeyDown(object sender, gerenalEventAgrs e)
        {
            // Enter in the end box adds the range, then empties both boxes even when the range was
            // rejected.
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Return)
            {
                this.BatchInputSN(false);
                this.txtStartSN.ControlValue = string.Empty;
                this.txtEndSN.ControlValue = string.Empty;
            }
        }

        private void dgvSN_KeyDown(object sender, KeyEventArgs e)
        {
        }

        private void dgvSN_CellEnter(object sender, DataGridViewCellEventArgs e)
        {
            // While editing, moving to another grid cell loads that row's number into the box.
            if ((EnableOperateType & OperateType.ModifyInput) != 0 &&
                (CurrentOperateType == OperateType.ModifyInput))
            {
                this.txtSN.ControlValue = dgvSN.CurrentRow.Cells["fchrSCNO"].Value.ToString();
            }
        }

        private void tabInPut_Selected(Crownwood.DotNetMagic.Controls.TabControl sender, Crownwood.DotNetMagic.Controls.TabPage oldPage, Crownwood.DotNetMagic.Controls.TabPage newPage)
        {
            //需要切换页面
            if (oldPage != null && newPage != null)
            {
                oldPage.Visible = false;
                newPage.Visible = true;
                // The page's TabIndex picks the mode: 0 means single entry, any other value means
                // batch entry.
                if (newPage.TabIndex == 0)
                {
                    CurrentOperateType = OperateType.SingleInput;
                    this.txtSN.TextBox.Focus();
                }
                else
                {
                    CurrentOperateType = OperateType.BatchInput;
                    this.txtStartSN.TextBox.Focus();
                }

                // One Clear button at a time is kept on the visible page: it is removed from the
                // page being left, and a new one is created on the page being shown if that page
                // lacks one.
                if (oldPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    oldPage.Controls.RemoveByKey("btnClearForRetail");
                }

                if (!newPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    UButton button = new UButton();
                    button.Anchor = ((AnchorStyles)(AnchorStyles.Top | AnchorStyles.Right));
                    button.AutoSizeWithBackgroudImage = false;
                    button.BackColor = System.Drawing.Color.Transparent;
                    button.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
                    button.BackgroundImageLayout = ImageLayout.Stretch;
                    button.BorderColor = System.Drawing.SystemColors.ControlText;
                    button.BorderSize = 1F;
                    button.DialogResult = DialogResult.None;
                    button.DisabledBackgroundImage = null;
                    button.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
                    button.GroupName = "";
                    button.HightLightBackColor = System.Drawing.SystemColors.Control;
                    button.HightLightBackgroundImage = null;
                    button.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                    button.HightLightFont = new Font("宋体", 9F);
                    button.HightLightForeColor = System.Drawing.SystemColors.ControlText;
                    button.IsHightLight = false;
                    button.IsLinearGradientBack = false;
                    button.IsRoundCorner = false;
                    button.LinearGradientFrontColor = System.Drawing.Color.White;
                    button.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                    button.LinearGradientScale = 1F;
                    button.Location = new Point(480, 6);
                    button.MouseDownBackColor = System.Drawing.Color.Transparent;
                    button.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
                    button.MouseDownFont = new Font("宋体", 9F);
                    button.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
                    button.MouseEnterBackgroundImage = null;
                    button.Name = "btnClearForRetail";
                    button.Size = new Size(113, 37);
                    button.TabIndex = 10;
                    button.Text = "清空列表(&E)";
                    button.TextImagePadding = 0;
                    button.TextImageRelation = TextImageRelation.ImageBeforeText;
                    button.Title = "";
                    button.TitleFont = new Font("宋体", 9F);
                    button.ToolTips = "";
                    button.VKCode = 0;
                    // The created button is wired to the same clear handler that asks for
                    // confirmation and raises ClearClicked.
                    button.Click += new System.EventHandler(this.btnClear_Click);

                    newPage.Controls.Add(button);
                }
            }
        }
        #endregion

        /// <summary>
        /// 窗体加载
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmSavingCardNO_Load(object sender, EventArgs e)
        {
            // In embedded mode the navigation buttons, info box and footer are hidden, and the
            // form shrinks by the heights of the info box and footer, which still report their
            // sizes while hidden.
            if (this.blnNotDisplayButton)
            {
                this.btnPri.Visible = false;
                this.btnNext.Visible = false;
                this.panel1.Visible = false;
                this.groupBox4.Visible = false;

                this.groupBox2.Location = new Point(4, 0);
                this.groupBox2.Height = 387;
                this.Height -= (this.groupBox4.Height + this.panel1.Height);
            }

            // Both submit buttons are hidden, leaving Enter in the single-number box or the end
            // box as the way to submit input.
            this.btnSubInput1.Visible = false;
            this.btnSubInput2.Visible = false;

            // Init must run before SetInfo, because SetInfo reads the detail table and display
            // table that Init sets.
            this.Init();
            this.SetInfo();
        }

        /// <summary>
        /// 窗体首次显示在前台的时候
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmSavingCardNO_Shown(object sender, EventArgs e)
        {
            //默认的显示
            this.tabInPut.SelectedIndex = 0;
            // The designer code leaves the batch page selected while CurrentOperateType starts as
            // SingleInput; selecting page 0 just above makes the visible page match the mode
            // before focus goes to the single-number box.
            this.tabPage1.Select();
            this.txtSN.Focus();
        }
        #endregion
    }
}
