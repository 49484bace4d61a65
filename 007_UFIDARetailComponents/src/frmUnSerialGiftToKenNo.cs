/*
 * Lets a user attach gift-token numbers to one line of a host document's detail table, typed one
 * at a time or given as a numeric range, and writes them back into a shared table inside the
 * host's DataSet. The constructor reaches the host grid's data set and current row through
 * reflection. Load then runs Init, which copies the current line's saved numbers into the working
 * table bound to dgvSN, and SetInfo, which refreshes the labels and enables the inputs. InputSN
 * and BatchInputSN look each number up through the OnlineGetMultiGiftToKenExHandler delegate and
 * add rows that carry any error text. CheckInputSerialNos, run by the confirm and navigation
 * buttons, merges the working rows' change states into the shared table and validates them, while
 * Quit restores the snapshot that Init took.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.ReadCardEquipment;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 无序列号对应礼券号录入界面
    /// </summary>
    public partial class frmUnSerialGiftToKenNo : Form
    {
        /// <summary>
        /// 联网获取无序列号对应礼券号触发事件
        /// </summary>
        /// <param name="dtSC">商品数据</param>
        /// <param name="error">返回错误信息</param>
        public delegate string OnLineGetMultiGiftToKenDelegateEx(DataTable dtSC, ref string error);
        /// <summary>
        /// 联网获取无序列号对应礼券号事件
        /// </summary>
        public OnLineGetMultiGiftToKenDelegateEx OnlineGetMultiGiftToKenExHandler;

        /// <summary>
        /// 重算金额
        /// </summary>
        /// <param name="RowIndex"></param>
        public delegate void ReCalcItemPrice(int RowIndex);
        /// <summary>
        /// Called once at the end of a successful CheckInputSerialNos with the current detail row
        /// index, after flotQuotePrice may have been rewritten. When it is left null, no
        /// recalculation happens.
        /// </summary>
        public ReCalcItemPrice ReCalcItemPriceHandler;

        #region 事件
        /// <summary>
        /// 完成操作
        /// </summary>
        public event EventHandler FinishClicked;

        /// <summary>
        /// 清除录入的所有礼券号
        /// </summary>
        public event EventHandler ClearClicked;

        /// <summary>
        /// 退出录入
        /// </summary>
        public event EventHandler QuitClicked;
        #endregion

        /// <summary>
        /// Gets or sets saleBack
        /// </summary>
        public bool SaleBack
        {
            // Read by Init, which refreshes face values from the database when this is set. Also
            // read by InsertSerialNoToResultTable, which then re-points each loaded shared row to
            // the current detail key.
            get
            {
                return isSaleBack;
            }

            set
            {
                isSaleBack = value;
            }
        }

        #region 变量
        public bool IsSN;

        #region 控件
        /// <summary>
        /// The host grid. Only its DataSource and CurrentRowIndex properties are used, read and
        /// written through reflection, so any control exposing those two members can be passed in.
        /// </summary>
        private Control ctlGrid;
        #endregion

        #region 数据源
        /// <summary>
        /// The host DataSet. The constructor accepts a grid bound either to a DataSet or to a
        /// DataTable that belongs to one.
        /// </summary>
        private DataSet dsDataSource;
        /// <summary>
        /// Host detail table, fetched in Init by ApplicationConstraints.DetailTableName.
        /// intCurrentRowIndex addresses a row in it through Tools.GetIndexRow.
        /// </summary>
        private DataTable dtDetail;

        /// <summary>
        /// Shared table of saved gift-token numbers for every detail line, tied to a line through
        /// fchrReceiptDetailID. Init creates it in the DataSet when it is absent.
        /// </summary>
        private DataTable dtUnSerialGiftToKenNo;
        /// <summary>
        /// Snapshot of the whole shared table, replaced at the end of each Init. btnQuit_Click
        /// copies it back, so Quit undoes only changes made since the last Init, that is since
        /// opening or since the last row switch.
        /// </summary>
        private DataTable dtUnSerialGiftToKenNoOld;

        /// <summary>
        /// Working table bound to dgvSN that holds only the current line's numbers. Its row states
        /// (Added, Modified, Deleted) are what CheckInputSerialNos merges into the shared table, so
        /// AcceptChanges on it must come only after that merge.
        /// </summary>
        private DataTable dtInputedGTNO;
        #endregion

        #region 数据缓冲
        /// <summary>
        /// Name of the detail column whose value links gift-token rows to a detail line.
        /// CheckInputSerialNos also compares it with fchrRetailVouchDetailID to decide whether to
        /// write flotQuotePrice.
        /// </summary>
        private string strDetailPrimaryKey;
        /// <summary>
        /// Filled from the GetItemSNInfo result whenever the current or navigated line qualifies.
        /// </summary>
        private int intSNLenth;
        #endregion

        #region 当前操作使用数据缓冲
        /// <summary>
        /// Position of the edited detail row. The constructor reads it from the host grid and the
        /// navigation buttons move it.
        /// </summary>
        private int intCurrentRowIndex;

        /// <summary>
        /// Current entry mode. Tab selection switches between SingleInput and BatchInput, clicking
        /// a number cell switches to ModifyInput, and a finished modify, a delete or a clear falls
        /// back to SingleInput.
        /// </summary>
        private OperateType CurrentOperateType = OperateType.SingleInput;
        /// <summary>
        /// Flags from the caller that gate each action. SetControlStatus tests the SingleInput,
        /// ModifyInput and BatchInput bits, and cell clicks test the Delete, ModifyInput and
        /// CheckInput bits.
        /// </summary>
        private OperateType EnableOperateType = OperateType.All;

        /// <summary>
        /// When false, the number of entered tokens must equal the absolute line quantity before
        /// confirming. When true, confirming instead writes the entered count into the line's
        /// flotQuantity.
        /// </summary>
        private bool blnCanQuantityChangeable;

        #endregion

        /// <summary>
        /// 出入库数量
        /// </summary>
        public double quantityFromUnit = double.MinValue;

        /// <summary>
        /// Item of the current detail row, set in Init. It is sent with every lookup request and
        /// compared with the fchrItemID that each lookup reply returns.
        /// </summary>
        private string ItemID = "";
        /// <summary>
        /// 文档明细标识
        /// </summary>
        private string strPKID = "";

        private bool isSaleBack;
        /// <summary>
        /// Expected sale state used when judging a lookup reply. InputSN and BatchInputSN set it to
        /// true when quantityFromUnit is positive, and CheckSerialNo sets it to true when the
        /// quantity is negative. It decides which fchrState values count as errors.
        /// </summary>
        private bool isSaled;

        /// <summary>
        /// Current price of the item at the bill date, taken from GetItemQuotePrice in Init. Every
        /// looked-up face value must match it in absolute value, so a price of 100 accepts amounts
        /// of both 100 and -100.
        /// </summary>
        private double QuotePrice;
        /// <summary>
        /// Prefix for the state warning in CheckSerialNo: it returns 已 when isSaled is false and 未
        /// when it is true.
        /// </summary>
        public string SaleStatus
        {
            get
            {
                if (this.isSaled == false)
                    return "已";
                return "未";
            }
        }
        #endregion

        /// <summary>
        /// When set before Load, the navigation buttons, info group box and bottom panel are hidden
        /// and the form shrinks by their heights.
        /// </summary>
        private bool blnNotDisplayButton;

        public bool NotDisplayButton
        {
            get { return blnNotDisplayButton; }
            set { blnNotDisplayButton = value; }
        }

        /// <summary>
        /// The getter just returns BackColor, and the setter discards its value.
        /// </summary>
        public System.Drawing.Color DisplayBackColor
        {
            get { return this.BackColor; }
            set { }
        }

        #region 构造函数
        /// <summary>
        /// Takes the host grid, the name of the detail key column, whether the line quantity may
        /// follow the entered count, and the allowed operations. No token data is loaded until Load
        /// runs Init.
        /// </summary>
        public frmUnSerialGiftToKenNo(Control ctlGrid, string strDetailPrimaryKey, bool blnCanQuantityChangeable, OperateType otEnableOperateType)
        {
            InitializeComponent();
            this.BackColor = Style.Instance.MainFormColor;

            #region 绑定数据源
            this.ctlGrid = ctlGrid;
            this.blnCanQuantityChangeable = blnCanQuantityChangeable;
            this.EnableOperateType = otEnableOperateType;

            // DataSource is read by reflection. The grid must be bound to a DataSet or to a
            // DataTable that has one; a table contributes its owning DataSet.
            object dataSource = ctlGrid.GetType().InvokeMember("DataSource", System.Reflection.BindingFlags.GetProperty, null, ctlGrid, null);

            if (dataSource is DataSet)
            {
                this.dsDataSource = dataSource as DataSet;
            }
            else
            {
                this.dsDataSource = (dataSource as DataTable).DataSet;
            }

            // The host's current row index becomes the row this form edits, converted from the
            // boxed value by Tools.GetIntColumnValue.
            intCurrentRowIndex = Tools.GetIntColumnValue(ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.GetProperty, null, ctlGrid, null));

            this.strDetailPrimaryKey = strDetailPrimaryKey;
            #endregion

            // IME input is disabled on all three number boxes.
            this.txtSN.TextBox.ImeMode = ImeMode.Disable;
            this.txtStartSN.TextBox.ImeMode = ImeMode.Disable;
            this.txtEndSN.TextBox.ImeMode = ImeMode.Disable;

            #region 设置默认权限
            // Enables the boxes from the allowed operations alone. SetInfo later narrows this once
            // it knows whether the item takes gift tokens.
            SetControlStatus(EnableOperateType, true);
            #endregion
        }
        #endregion

        /// <summary>
        /// 检查是否录入且录入完成
        /// </summary>
        /// <returns>校验方法成功：true；校验方法失败：false；</returns>
        public bool CheckInputSerialNos()
        {
            //此方法必须有，否则批量录入保存整个返回false,会影响实际库存业务逻辑
            bool blnBatchResult = true;
            // A range still typed into the batch boxes goes to BatchInputSN with isSave set to
            // true. That call validates the range format, then only clears the boxes and returns
            // true without entering any number. A badly formed range makes this method return
            // false before anything is merged.
            if (this.CurrentOperateType == OperateType.BatchInput)
            {
                if (txtEndSN.Enabled && !string.IsNullOrEmpty(txtEndSN.ControlValue))
                {
                    blnBatchResult = BatchInputSN(true);
                }
            }
            if (!blnBatchResult)
            {
                return false;
            }

            #region 检查录入是否已经完成
            // Example with blnCanQuantityChangeable false and quantityFromUnit -3: exactly three
            // working rows are required, and two or four rows show the warning. The message prints
            // the detail row's flotquantity rather than quantityFromUnit.
            if (!blnCanQuantityChangeable)
            {
                if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                {
                    if (Tools.GetDataTableRowCount(dtInputedGTNO) != Math.Abs(quantityFromUnit))
                    {
                        RetailMessageBox.ShowWarning(string.Format("当前礼券号总数与可输入数量不一致，可输入数量 {0}!", Math.Abs(Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]))));
                        return false;
                    }
                }
            }
            else
            {
                // With a changeable quantity, the line's flotQuantity simply becomes the entered
                // count; for example, 5 working rows set it to 5.
                int RowsCount = Tools.GetDataTableRowCount(dtInputedGTNO);
                DataRow drTemp = Tools.GetIndexRow(dtDetail, intCurrentRowIndex);
                drTemp["flotQuantity"] = RowsCount;
            }
            #endregion

            #region 合并数据
            // Merges by row state. Added rows become new shared rows, and Modified rows copy
            // fchrGTNO and fchrReceiptID onto the shared row with the same fchrID. Deleted rows
            // remove that shared row, which is found through the Original version because a
            // deleted row's current values can't be read.
            foreach (DataRow dr in dtInputedGTNO.Rows)
            {
                if (dr.RowState == DataRowState.Added)
                {
                    string strReceiptDetailID = string.Empty;

                    // A detail line without a key gets a new GUID string here so its tokens can
                    // reference it. The key is assigned for the first added row and reused for the
                    // rest.
                    if (Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)[strDetailPrimaryKey] == DBNull.Value)
                    {
                        strReceiptDetailID = Guid.NewGuid().ToString("D");
                        Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)[strDetailPrimaryKey] = strReceiptDetailID;
                    }
                    else
                    {
                        strReceiptDetailID = Tools.GetStringColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)[strDetailPrimaryKey]);
                    }

                    DataRow drNew = dtUnSerialGiftToKenNo.NewRow();
                    drNew["fchrID"] = dr["fchrID"];
                    drNew["fchrReceiptID"] = dr["fchrReceiptID"];
                    drNew["fchrReceiptDetailID"] = strReceiptDetailID;
                    drNew["fchrGTNO"] = dr["fchrGTNO"];
                    drNew["flotAmount"] = dr["flotAmount"];
                    drNew["fchrErrorInfo"] = dr["fchrErrorInfo"];
                    dtUnSerialGiftToKenNo.Rows.Add(drNew);
                }
                else if (dr.RowState == DataRowState.Modified)
                {
                    DataRow[] drSerialNoDetail = dtUnSerialGiftToKenNo.Select(string.Format("fchrID='{0}'", dr["fchrID"]));
                    if (drSerialNoDetail.Length > 0)
                    {
                        drSerialNoDetail[0]["fchrGTNO"] = dr["fchrGTNO"];
                        drSerialNoDetail[0]["fchrReceiptID"] = dr["fchrReceiptID"];
                    }
                }
                else if (dr.RowState == DataRowState.Deleted)
                {
                    DataRow[] drGiftTokenDetail = dtUnSerialGiftToKenNo.Select(string.Format("fchrID='{0}'", dr["fchrID", DataRowVersion.Original]));
                    if (drGiftTokenDetail.Length > 0)
                    {
                        drGiftTokenDetail[0].Delete();
                    }
                }
            }

            // Accepting on both tables turns every row Unchanged and drops deleted rows. Without
            // this, a second call (the navigation buttons can call this twice) would add the same
            // rows again.
            dtUnSerialGiftToKenNo.AcceptChanges();
            dtInputedGTNO.AcceptChanges();
            #endregion

            #region 检查是否合法
            string strErrorInfo;
            // Validation runs on the merged shared rows of this line, so a false return below
            // leaves the merge already committed.
            strPKID = Tools.GetStringColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)[strDetailPrimaryKey]);
            DataRow[] drErr = dtUnSerialGiftToKenNo.Select("fchrReceiptDetailID = '" + strPKID + "'");

            double decFirst = 0;
            bool isHasFirst = false;
            // Any row with error text blocks confirmation. The first row's flotAmount becomes the
            // reference, and each later row must equal it. The comparison of that reference with
            // QuotePrice sits in the else branch, so it runs only when the line has two or more
            // rows.
            foreach (DataRow drDetail in drErr)
            {
                strErrorInfo = "";
                strErrorInfo = Tools.GetStringColumnValue(drDetail["fchrErrorInfo"]);
                if (strErrorInfo != "")
                {
                    RetailMessageBox.ShowWarning("礼券号信息存在错误，请处理后再确认！");
                    return false;
                }
                double decdFlotAmount = 0;
                if (!isHasFirst)
                {
                    decFirst = Tools.GetDblColumnValue(drDetail["flotAmount"]);
                    isHasFirst = true;
                }
                else
                {
                    decdFlotAmount = Tools.GetDblColumnValue(drDetail["flotAmount"]);
                    if (decdFlotAmount != decFirst)
                    {
                        RetailMessageBox.ShowWarning("请输入初始面值相同的号码！");
                        return false;
                    }
                    if (Math.Abs(decFirst) != Math.Abs(QuotePrice))
                    {
                        RetailMessageBox.ShowWarning("当前礼券号面值与该礼券商品零售价不一致！");
                        return false;
                    }
                }
            }
            #endregion

            #region 数据绑定
            // Only for retail voucher details with no promotion id is the line's flotQuotePrice
            // overwritten with the looked-up price before the host recalculates.
            if (strDetailPrimaryKey == "fchrRetailVouchDetailID")
            {
                if (this.dtDetail.Columns.Contains("fchrPromotionID") && string.IsNullOrEmpty(Tools.GetStringColumnValue(Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["fchrPromotionID"])))
                {
                    Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)["flotQuotePrice"] = this.QuotePrice;
                }
            }

            if (ReCalcItemPriceHandler != null)
            {
                ReCalcItemPriceHandler(intCurrentRowIndex);
            }
            #endregion

            return true;
        }

        /// <summary>
        /// 测试Web服务连通否
        /// </summary>
        /// <returns></returns>
        private bool IsConnecttion()
        {
            bool Result = false;
            try
            {
                // Builds the web service address from the WebServerAddress and WebServerPort
                // parameters, then asks Tools.TestWebConnnection with the optional proxy settings.
                string WebUrl = string.Format("http://{0}:{1}/DataExchangeWSNew/WsCore.asmx", SysPara.GetSysPara("WebServerAddress"), SysPara.GetSysPara("WebServerPort"));

                bool EnableProxy = false;
                // EnableProxy must be stored as a bool and the proxy fields as strings. Any other
                // type throws into the empty catch, and the test then reports no connection.
                if (SysPara.GetSysPara("EnableProxy") != null)
                    EnableProxy = (bool)SysPara.GetSysPara("EnableProxy");
                string ProxyDomain = "";
                string ProxyUser = "";
                string ProxyPwd = "";

                #region 读取代理参数

                if (SysPara.GetSysPara("ProxyDomain") != null)
                    ProxyDomain = (string)SysPara.GetSysPara("ProxyDomain");
                if (SysPara.GetSysPara("ProxyUser") != null)
                    ProxyUser = (string)SysPara.GetSysPara("ProxyUser");
                if (SysPara.GetSysPara("ProxyPwd") != null)
                    ProxyPwd = (string)SysPara.GetSysPara("ProxyPwd"); 
                #endregion

                Result = Tools.TestWebConnnection(WebUrl, EnableProxy, ProxyUser, ProxyPwd, ProxyDomain);
            }
            catch
            { }
            return Result;
        }

        #region 清除录入的礼券数据
        /// <summary>
        /// 清除界面上已录入的数据
        /// </summary>
        public void DoClear()
        {
            // Nothing is touched unless the user answers yes.
            if (DialogResult.No == RetailMessageBox.ShowQuestion("将清空当前商品录入的所有礼券号，是否继续？"))
            {
                return;
            }

            // Rows are deleted, not removed. Added rows vanish at once, while loaded rows stay as
            // Deleted so the next CheckInputSerialNos also removes them from the shared table. The
            // loop runs backwards because deleting an Added row shrinks the collection.
            for (int i = dtInputedGTNO.Rows.Count - 1; i >= 0; i--)
            {
                if (dtInputedGTNO.Rows[i].RowState != DataRowState.Deleted)
                    dtInputedGTNO.Rows[i].Delete();
            }

            // A pending modify has no row left to edit, so the mode returns to single entry.
            if (this.CurrentOperateType == OperateType.ModifyInput)
            {
                this.CurrentOperateType = OperateType.SingleInput;
            }

            SetInfo();
        }

        /// <summary>
        /// 清除录入
        /// </summary>
        public void ClearData()
        {
            // Unlike DoClear, there is no prompt and no merge. Every shared row, for all detail
            // lines, is deleted and committed at once, and then the working table is emptied the
            // same way.
            for (int i = dtUnSerialGiftToKenNo.Rows.Count - 1; i >= 0; i--)
            {
                if (dtUnSerialGiftToKenNo.Rows[i].RowState != DataRowState.Deleted)
                    dtUnSerialGiftToKenNo.Rows[i].Delete();
                dtUnSerialGiftToKenNo.AcceptChanges();
            }

            for (int i = dtInputedGTNO.Rows.Count - 1; i >= 0; i--)
            {
                if (dtInputedGTNO.Rows[i].RowState != DataRowState.Deleted)
                    dtInputedGTNO.Rows[i].Delete();
            }
            dtInputedGTNO.AcceptChanges();

            if (this.CurrentOperateType == OperateType.ModifyInput)
            {
                this.CurrentOperateType = OperateType.SingleInput;
            }

            SetInfo();
        }
        #endregion

        #region 显示界面操作
        /// <summary>
        /// 获取显示的行索引
        /// </summary>
        /// <param name="fchrID">记录标识</param>
        /// <returns>返回行索引：成功；返回 -1 失败（表格中未显示该记录）</returns>
        public int GetDisplayRowIndex(string fchrID)
        {
            // Searches grid rows rather than table rows, so the result is the position the user
            // sees. CheckSerialNo adds 1 to it for its duplicate message.
            foreach (DataGridViewRow row in this.dgvSN.Rows)
            {
                if (Tools.GetStringColumnValue(row.Cells["fchrID"].Value) == fchrID)
                {
                    return row.Index;
                }
            }

            return -1;
        }
        #endregion

        #region 界面初始化
        private void Init()
        {
            // A fresh working table is bound before any check. If a check below fails, the grid is
            // left empty and the rest of Init is skipped.
            dtInputedGTNO = CreateDataSource();
            this.dgvSN.DataSource = this.dtInputedGTNO;

            if (this.dsDataSource == null)
            {
                RetailMessageBox.ShowWarning("没有要录入礼券号的数据记录！");
                return;
            }

            this.dtDetail = this.dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            if (this.dtDetail == null || this.dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有要录入礼券号的数据记录！");
                return;
            }

            // -1 means the host grid had no current row.
            if (this.intCurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的礼券号记录！");
                return;
            }
            // The price date is the BillDate entry in the DataSet's ExtendedProperties when
            // present; otherwise it comes from Tools.CreateBillDate.
            DateTime dt = new DateTime();
            //依据表头的日期判断是当前商品价格
            if (this.dsDataSource.ExtendedProperties.Contains("BillDate"))
                dt = (DateTime)this.dsDataSource.ExtendedProperties["BillDate"];
            else
                dt = Tools.CreateBillDate();


            ItemID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["fchrItemID"]);
            strPKID = Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]);
            // QuotePrice is fixed here for the line, and every face value looked up later is
            // compared with it.
            QuotePrice = GetItemQuotePrice(ItemID, dt.ToString("yyyy-MM-dd HH:mm:ss"));

            this.dtUnSerialGiftToKenNo = this.dsDataSource.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName];
            // When the host has never held gift tokens, the table is created with this schema and
            // added to the DataSet, so later confirmations have somewhere to write.
            if (this.dtUnSerialGiftToKenNo == null)
            {
                this.dtUnSerialGiftToKenNo = new DataTable(ApplicationConstraints.UnSerialGiftToKenNoTableName);
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrID", typeof(Guid)));
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrReceiptID", typeof(Guid)));
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(Guid)));
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrGTNO", typeof(string)));
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("flotAmount", typeof(double)));//面值
                this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrErrorInfo", typeof(string)));//错误信息
                this.dsDataSource.Tables.Add(this.dtUnSerialGiftToKenNo);
            }
            else
            {
                // An existing table may lack the face value and error columns. They are added with
                // defaults of 0 and empty text.
                if (!this.dtUnSerialGiftToKenNo.Columns.Contains("flotAmount"))
                {
                    this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("flotAmount", typeof(double)));
                    this.dtUnSerialGiftToKenNo.Columns["flotAmount"].DefaultValue = 0;
                }
                if (!this.dtUnSerialGiftToKenNo.Columns.Contains("fchrErrorInfo"))
                {
                    this.dtUnSerialGiftToKenNo.Columns.Add(new DataColumn("fchrErrorInfo", typeof(string)));
                    this.dtUnSerialGiftToKenNo.Columns["fchrErrorInfo"].DefaultValue = "";
                }
                if (Tools.GetDataTableRowCount(dtUnSerialGiftToKenNo) > 0)
                {
                    #region 退货业务，面值从数据库读取
                    // For sales returns, the face values of this line are refreshed from the
                    // current price.
                    if (this.SaleBack)
                        UpdateGiftAmount(ref this.dtUnSerialGiftToKenNo);
                    #endregion

                    #region 过滤数据
                    if (Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex) != null && Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        // This line's rows, sorted by number, are selected here and then copied
                        // into the working table one by one.
                        DataRow[] drGiftToKen = dtUnSerialGiftToKenNo.Select(string.Format("fchrReceiptDetailID='{0}'", Tools.GetIndexRow(dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey]), "fchrGTNO ASC");

                        #region RowFilter影响识别行的多余处理
                        // UpdateGiftAmount ends with AcceptChanges on the whole shared table,
                        // which commits any change still pending there.
                        UpdateGiftAmount(ref this.dtUnSerialGiftToKenNo);//重新刷新主表
                        if (dtInputedGTNO != null)
                        {
                            dtInputedGTNO.Rows.Clear();
                        }
                        #endregion

                        foreach (DataRow dr in drGiftToKen)
                        {
                            InsertSerialNoToResultTable(dr);
                        }

                        // Loaded rows are accepted so that they count as Unchanged. Otherwise the
                        // next merge would add them to the shared table again as Added rows.
                        this.dtInputedGTNO.AcceptChanges();
                    }
                    #endregion

                    this.dgvSN.Columns["fchrID"].Visible = false;
                }
            }

            #region 拷贝一份数据源,用于退出时恢复数据至之前状态
            // The copy holds the rows of every line, and Quit puts the whole table back from it.
            this.dtUnSerialGiftToKenNoOld = this.dtUnSerialGiftToKenNo.Copy();
            #endregion

            this.txtSN.ControlValue = string.Empty;
            this.txtStartSN.ControlValue = string.Empty;
            this.txtEndSN.ControlValue = string.Empty;

            // double.MinValue marks quantityFromUnit as not yet set, so only the first Init reads
            // flotquantity. Later Init calls for other lines keep that first value unless the
            // caller resets the public field.
            if (quantityFromUnit == double.MinValue)
            {
                quantityFromUnit = Tools.GetDblColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)["flotquantity"]);
            }
        }

        /// <summary>
        /// Rewrites flotAmount on this line's rows that carry no error, using the item's price at
        /// Tools.CreateBillDate rather than the bill date. The price passes through text into the
        /// double column, and rows with errors keep their amount. A null or empty table is left
        /// alone.
        /// </summary>
        private void UpdateGiftAmount(ref DataTable dtGiftToKen)
        {
            if (dtGiftToKen != null && dtGiftToKen.Rows.Count > 0)
            {
                DataRow[] dtrows = dtGiftToKen.Select(string.Format("fchrReceiptDetailID='{0}'", Tools.GetStringColumnValue(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey])));
                foreach (DataRow dr in dtrows)
                {
                    if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrErrorInfo"])))
                        dr["flotAmount"] = Tools.GetStringColumnValue(GetItemQuotePrice(ItemID, Tools.CreateBillDate().ToString("yyyy-MM-dd HH:mm:ss")));
                }
                // AcceptChanges covers the whole table, not only the rows updated above.
                dtGiftToKen.AcceptChanges();
            }
        }

        private double GetItemQuotePrice(string strItemID, string strReceiptDate)
        {
            double decPrice = 0;
            // The price comes from the database function f_GetCurrentPrice applied to the item's
            // flotQuotePrice and the given date. Quotes in both arguments are doubled before being
            // placed in the SQL text, and null arguments become empty strings.
            string strSql = string.Format("SELECT dbo.f_GetCurrentPrice(fchrItemID,flotQuotePrice,'{1}') FROM  Item WITH(NOLOCK) WHERE fchrItemID = '{0}';", (strItemID ?? string.Empty).Replace("'", "''"), (strReceiptDate ?? string.Empty).Replace("'", "''"));
            decPrice = Tools.GetDblColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, strSql));
            return decPrice;
        }

        /// <summary>
        /// 是否动态促销
        /// </summary>
        /// <param name="strPromotionID">促销方案标识</param>
        /// <returns></returns>
        private bool IsDynamicPromotion(string strPromotionID)
        {
            // An empty id means no promotion. Otherwise the promotion row's fbitIsDynamic flag is
            // read and converted with Tools.GetBoolColumnValue.
            if (string.IsNullOrEmpty(strPromotionID))
            {
                return false;
            }
            string strSql = string.Empty;

            strSql = "SELECT fbitIsDynamic FROM promotion WITH(NOLOCK) WHERE fchrPromotionID='" + strPromotionID.Replace("'", "''") + "'";

            return Tools.GetBoolColumnValue(SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, strSql));
        }
        /// <summary>
        /// 联网获取礼券号方法
        /// </summary>
        /// <param name="dtGiftToKen">礼券号码</param>
        /// <param name="errorString">错误信息</param>
        /// <returns>获取礼券信息</returns>
        private string OnlineGetMultiGiftToKenHandler(string dtGiftToKen, ref string errorString)
        {
            DataTable dt = new DataTable();
            DataColumn dcItemID = new DataColumn("fchrItemID", typeof(System.Guid));
            DataColumn dcGiftToKen = new DataColumn("fchrGiftTokenCode", typeof(string));
            DataColumn dcbitSN = new DataColumn("fbitSN", typeof(bool));
            dt.Columns.Add(dcItemID);
            dt.Columns.Add(dcGiftToKen);
            dt.Columns.Add(dcbitSN);
            // Input is one number or several numbers joined by '#'. For example, A001#A002 becomes
            // two request rows, each carrying the current ItemID and fbitSN set to false.
            string[] arrGiftToKen = dtGiftToKen.Split('#');
            foreach (string GiftToKenString in arrGiftToKen)
            {
                DataRow dr = dt.NewRow();
                dr["fchrItemID"] = ItemID;
                dr["fchrGiftTokenCode"] = GiftToKenString;
                dr["fbitSN"] = false;
                dt.Rows.Add(dr);
            }
            // The public delegate is invoked without a null check; every caller tests
            // OnlineGetMultiGiftToKenExHandler before coming here.
            return this.OnlineGetMultiGiftToKenExHandler(dt, ref errorString);
        }

        #region 检查序列号
        /// <summary>
        /// 检查序列号是否合法
        /// </summary>
        /// <param name="strSerialNo">序列号</param>
        /// <returns>校验成功：true；校验失败：false</returns>
        private bool CheckSerialNo(string strSerialNo)
        {
            if (string.IsNullOrEmpty(strSerialNo))
            {
                RetailMessageBox.ShowWarning("未输入礼券号，请输入！");
                return false;
            }

            // In single entry with a fixed quantity, the existing count must already equal the
            // absolute quantity before this check goes on.
            if (CurrentOperateType == OperateType.SingleInput)
            {
                if (!this.blnCanQuantityChangeable)
                {
                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        if (Tools.GetDataTableRowCount(dtInputedGTNO) != Math.Abs(quantityFromUnit))
                        {
                            RetailMessageBox.ShowWarning(string.Format("当前礼券号总数与可输入个数不一致吗，可输入个数 {0}！", Math.Abs(quantityFromUnit)));
                            return false;
                        }
                    }
                }
            }
            if (CurrentOperateType == OperateType.SingleInput || CurrentOperateType == OperateType.ModifyInput)
            {
                // Duplicates are checked only against the working table of the current line.
                for (int i = 0; i < Tools.GetDataTableRowCount(dtInputedGTNO); i++)
                {
                    if (strSerialNo == Tools.GetStringColumnValue(Tools.GetIndexRow(dtInputedGTNO, i)["fchrGTNO"]))
                    {
                        RetailMessageBox.ShowWarning(string.Format("礼券号与第【{0}】行礼券号重复！", GetDisplayRowIndex(Tools.GetStringColumnValue(Tools.GetIndexRow(dtInputedGTNO, i)["fchrID"])) + 1));
                        return false;
                    }
                }
            }
            #region 依据礼券号对于商品判断是何种礼券销售

            // All the checks below need the service, so without a connection the method returns
            // false.
            if (IsConnecttion() == true)
            {
                string strError = "";
                string OutputResult = null;
                double decOnLinePrice = this.quantityFromUnit;
                // Here a negative quantity sets isSaled to true.
                if (decOnLinePrice < 0)//退货
                    this.isSaled = true;
                else
                    this.isSaled = false;

                if (this.OnlineGetMultiGiftToKenExHandler != null)
                {
                    OutputResult = OnlineGetMultiGiftToKenHandler(strSerialNo, ref strError);

                    bool Result = true;
                    // Any error text returned through the ref parameter is shown and fails the
                    // check.
                    if (strError != "")
                    {
                        RetailMessageBox.ShowWarning(strError);
                        return false;
                    }

                    // A non-empty reply is parsed as XML whose root holds SN elements. Only
                    // elements whose fchrSN equals the entered number are checked, against
                    // fbitSaled and fchrItemID. An empty reply passes, and a reply with no SN
                    // elements fails.
                    if (!String.IsNullOrEmpty(OutputResult))
                    {
                        XmlDocument xmlDocument = new XmlDocument();
                        xmlDocument.LoadXml(OutputResult);
                        XmlNodeList SNs = xmlDocument.DocumentElement.SelectNodes("SN");
                        if (SNs.Count > 0)
                        {
                            foreach (XmlNode node in SNs)
                            {
                                if (node.Attributes["fchrSN"].Value.Trim() == strSerialNo)
                                {
                                    if (Tools.GetBoolColumnValue(node.Attributes["fbitSaled"].Value.Trim()) != isSaled)
                                    {
                                        RetailMessageBox.ShowWarning(string.Format("当前礼券号状态为{0}销售！", this.SaleStatus));
                                        Result = false;
                                        return Result;
                                    }
                                    // ItemID is upper-cased but the reply's fchrItemID is only
                                    // trimmed, so a match needs the reply id in upper case.
                                    if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim()) != this.ItemID.ToUpper())
                                    {
                                        RetailMessageBox.ShowWarning(string.Format("礼券号对应商品与当前商品行不一致！"));
                                        Result = false;
                                        return Result;
                                    }
                                }
                            }
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning("没有相关的礼券号记录！");
                            return false;
                        }
                    }
                    return Result;
                }
            }
            else
            {
                //弹出有网络才可用的信息框
                RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                return false;
            }

            // Reached only when the service is connected but no lookup delegate is set.
            return true;
            #endregion
        }
        #endregion


        /// <summary>
        /// 根据传入的记录标识返回数据集中行索引
        /// </summary>
        /// <param name="fchrID">记录标识</param>
        /// <returns>数据源行索引</returns>
        private int GetDataSourceRowIndex(string fchrID)
        {
            // Returns an index into Rows that counts deleted rows too, so callers use it directly
            // with dtInputedGTNO.Rows. Deleted rows themselves never match.
            for (int i = 0; i < dtInputedGTNO.Rows.Count; i++)
            {
                if (dtInputedGTNO.Rows[i].RowState != DataRowState.Deleted && Tools.GetStringColumnValue(dtInputedGTNO.Rows[i]["fchrID"]) == fchrID)
                {
                    return i;
                }
            }

            return -1;
        }

        #region 界面控件控制
        private void SetInfo()
        {
            // The total that can be entered is always the absolute quantity; for example, -4 shows
            // as 4.
            if (this.dtInputedGTNO == null || this.dtInputedGTNO.Rows == null)
            {
                SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), 0, Math.Abs(quantityFromUnit));
            }
            else
            {
                SetInfo(Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex), Tools.GetDataTableRowCount(dtInputedGTNO), Math.Abs(quantityFromUnit));
            }
        }

        /// <summary>
        /// 设置标签文本
        /// </summary>
        private void SetInfo(DataRow dr, double dblInputed, double dblCanInput)
        {
            // A non-null result from GetItemSNInfo means the item is a qualifying gift token.
            // Otherwise the inputs are disabled and the label shows 0 as the total.
            object objIsSN = GetItemSNInfo(dr);
            if (objIsSN != null)
            {
                intSNLenth = Tools.GetIntColumnValue(objIsSN);
                SetInfo(true, dr, dblInputed, dblCanInput);
            }
            else
            {
                SetInfo(false, dr, dblInputed, dblCanInput);
            }
        }

        private void SetInfo(bool bitCanInput, DataRow dr, double dblInputed, double dblCanInput)
        {
            // Control state is recomputed on every label refresh, so the item check is what
            // finally enables or disables the number boxes.
            SetControlStatus(EnableOperateType, bitCanInput);

            if (bitCanInput)
            {
                lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281, intCurrentRowIndex + 1, Tools.GetDataTableRowCount(dtDetail));
                lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                // Example: 2 rows entered against a quantity of -5 shows 2/5.
                // Tools.GetIntColumnValue turns the doubles into whole numbers for display.
                lblInfo3.Text = string.Format("礼券号个数: {0}/{1}", Tools.GetIntColumnValue(dblInputed), Tools.GetIntColumnValue(dblCanInput));
            }
            else
            {
                lblInfo.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0281, intCurrentRowIndex + 1, Tools.GetDataTableRowCount(dtDetail));
                lblInfo2.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0282, HandleEventHelper.GetItemInfo(dr));
                lblInfo3.Text = string.Format("礼券号个数: {0}/{1}", Tools.GetIntColumnValue(dblInputed), 0);
            }
        }
        #endregion

        /// <summary>
        /// 获取序列号类型
        /// </summary>
        /// <param name="dr">单据明细数据行</param>
        private object GetItemSNInfo(DataRow dr)
        {
            // The item qualifies only when its Item row has fbitIsGiftToken = 1 and fintBackRule =
            // 1. For any other item the query finds no row, and callers treat the null result as
            // not qualifying.
            string strSql = string.Format("SELECT fbitIsGiftToken FROM Item WHERE fchrItemID='{0}' AND fbitIsGiftToken =1 AND fintBackRule = 1", Convert.ToString(dr["fchrItemID"]).Replace("'", "''"));
            return SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
        }

        private void InsertSerialNoToResultTable(DataRow dr)
        {
            DataRow drNew = dtInputedGTNO.NewRow();
            drNew["fchrID"] = dr["fchrID"];
            drNew["fchrReceiptID"] = dr["fchrReceiptID"];
            // For sales returns, the shared row itself is re-pointed to the current detail key
            // before copying. This changes the shared table, not just the working copy.
            if (isSaleBack)
            {
                dr["fchrReceiptDetailID"] = Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex)[this.strDetailPrimaryKey];
            }
            drNew["fchrReceiptDetailID"] = dr["fchrReceiptDetailID"];
            drNew["flotAmount"] = dr["flotAmount"];
            drNew["fchrGTNO"] = dr["fchrGTNO"];
            // The error column is copied only when the shared table has it; Init adds the column
            // when it is missing.
            if (dtUnSerialGiftToKenNo.Columns.Contains("fchrErrorInfo"))
            {
                drNew["fchrErrorInfo"] = dr["fchrErrorInfo"];
            }
            // fbitCheck is set when the row's fchrID equals its fchrReceiptID and cleared
            // otherwise.
            if (Tools.GetStringColumnValue(dr["fchrID"]) == Tools.GetStringColumnValue(dr["fchrReceiptID"]))
                drNew["fbitCheck"] = 1;
            else
                drNew["fbitCheck"] = 0;
            dtInputedGTNO.Rows.Add(drNew);
        }

        /// <summary>
        /// 初始化数据源对象
        /// </summary>
        private DataTable CreateDataSource()
        {
            // Has the same columns as the shared table plus fbitCheck, so the merge can copy Added
            // rows field by field.
            DataTable dtSource = new DataTable();
            DataColumn dcfchrID = new DataColumn("fchrID", typeof(Guid));
            DataColumn dcfchrSourceVouchID = new DataColumn("fchrReceiptID", typeof(Guid));
            DataColumn dcfchrSourceVouchDetailID = new DataColumn("fchrReceiptDetailID", typeof(Guid));
            DataColumn dcfchrGTNO = new DataColumn("fchrGTNO", typeof(string));
            DataColumn dcAmount = new DataColumn("flotAmount", typeof(double));
            DataColumn dcfbitCheck = new DataColumn("fbitCheck", typeof(bool));
            DataColumn dcfchrErrorInfo = new DataColumn("fchrErrorInfo", typeof(string));

            dtSource.Columns.Add(dcfchrID);
            dtSource.Columns.Add(dcfchrSourceVouchID);
            dtSource.Columns.Add(dcfchrSourceVouchDetailID);
            dtSource.Columns.Add(dcfchrGTNO);
            dtSource.Columns.Add(dcAmount);
            dtSource.Columns.Add(dcfbitCheck);
            dtSource.Columns.Add(dcfchrErrorInfo);

            return dtSource;
        }

        private void SetControlStatus(OperateType customOperateType, bool blnCanInputSerialNo)
        {
            // OperateType is tested bitwise. txtSN opens when SingleInput or ModifyInput is
            // allowed, and the range boxes open when BatchInput is. blnCanInputSerialNo set to
            // false then closes all three regardless.
            if ((customOperateType & OperateType.SingleInput) == 0 && (customOperateType & OperateType.ModifyInput) == 0)
            {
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

            if (!blnCanInputSerialNo)
            {
                this.txtSN.Enabled = false;
                this.txtStartSN.Enabled = false;
                this.txtEndSN.Enabled = false;
            }
        }
        #endregion

        #region 数据操作
        /// <summary>
        /// 单项录入
        /// </summary>
        /// <returns>录入成功返回True,录入失败返回False</returns>
        private bool InputSN()
        {
            try
            {
                #region 前期检查
                // Confirming a modify with the number unchanged just clears the box and counts as
                // success, with no lookup.
                if (this.CurrentOperateType == OperateType.ModifyInput && this.dgvSN.CurrentRow != null && this.dgvSN.CurrentRow.Cells["fchrGTNO"].Value.ToString() == this.txtSN.ControlValue)
                {
                    this.txtSN.ControlValue = string.Empty;
                    return true;
                }

                // Whitespace-only input is rejected as empty, but the untrimmed text is what gets
                // looked up and stored.
                if (string.IsNullOrEmpty(txtSN.ControlValue.Trim()))
                {
                    RetailMessageBox.ShowWarning("未输入号码，请输入！");
                    return false;
                }

                if (this.CurrentOperateType == OperateType.SingleInput || this.CurrentOperateType == OperateType.ModifyInput)
                {
                    // Before any lookup, the input is compared with working rows whose detail key
                    // differs from the current line's.
                    DataRow[] drsNoThis = dtInputedGTNO.Select("fchrReceiptDetailID<>'" + this.strPKID + "'");
                    for (int i = 0; i < drsNoThis.Length; i++)
                    {
                        if (this.txtSN.ControlValue == Tools.GetStringColumnValue(drsNoThis[i]["fchrSCNO"]))
                        {
                            RetailMessageBox.ShowWarning(string.Format("当前号【{0}】与其他礼券号重复！", this.txtSN.ControlValue));
                            return false;
                        }
                    }
                }
                #endregion

                #region 正常录入
                string strError = "";
                string OutputResult = null;
                if (IsConnecttion() == true)
                {
                    // Unlike CheckSerialNo, here a positive quantity sets isSaled to true.
                    double decOnLinePrice = this.quantityFromUnit;
                    if (decOnLinePrice > 0)
                        this.isSaled = true;
                    else
                        this.isSaled = false;

                    // If no lookup delegate is set, nothing is added, yet the box is cleared and
                    // true is returned.
                    if (this.OnlineGetMultiGiftToKenExHandler != null)
                    {
                        OutputResult = OnlineGetMultiGiftToKenHandler(this.txtSN.ControlValue, ref strError);

                        // An empty reply means no match. A null reply adds nothing and still
                        // returns true.
                        if (OutputResult == "")
                        {
                            RetailMessageBox.ShowWarning("无符合记录！");
                            return false;
                        }

                        if (!String.IsNullOrEmpty(OutputResult))
                        {
                            #region 解析结果

                            XmlDocument xmlDocument = new XmlDocument();
                            xmlDocument.LoadXml(OutputResult);
                            XmlNodeList SNs = xmlDocument.DocumentElement.SelectNodes("SN");
                            if (SNs.Count > 0)
                            {
                                foreach (XmlNode node in SNs)
                                {
                                    // Outside modify mode, every SN element in the reply becomes a
                                    // new Added row with a fresh GUID as its fchrID. Rows are
                                    // added even when they carry error text; that text later
                                    // blocks confirmation in CheckInputSerialNos.
                                    if (CurrentOperateType != OperateType.ModifyInput)
                                    {
                                        DataRow drNew = dtInputedGTNO.NewRow();
                                        // A reply Err fills in only the number and the message,
                                        // leaving the face value empty.
                                        if (node.Attributes["Err"].Value.Trim() != "")
                                        {
                                            drNew["fchrID"] = Guid.NewGuid().ToString("D");//新建主键字段，虚拟一个id,方便附加面值和判断错误
                                            drNew["fchrGTNO"] = node.Attributes["fchrSN"].Value.Trim();
                                            drNew["fchrErrorInfo"] = node.Attributes["Err"].Value.Trim();
                                        }
                                        else
                                        {
                                            drNew["fchrID"] = Guid.NewGuid().ToString("D");//新建主键字段，虚拟一个id,方便附加面值和判断错误
                                            drNew["fchrReceiptID"] = DBNull.Value;
                                            drNew["fchrReceiptDetailID"] = DBNull.Value;
                                            drNew["fchrGTNO"] = node.Attributes["fchrSN"].Value.Trim();
                                            // Amount arrives as text and the double column
                                            // converts it.
                                            drNew["flotAmount"] = node.Attributes["Amount"].Value.Trim();
                                            drNew["fbitCheck"] = 0;
                                            drNew["fchrErrorInfo"] = DBNull.Value;

                                            // Checks run in this order: face value against
                                            // QuotePrice, then state, then item. When isSaled is
                                            // true, the states saled, used and unused are errors;
                                            // when false, unsaled and used are. Item ids are
                                            // compared without braces and in upper case, so {abc}
                                            // and ABC match.
                                            if (Math.Abs(Tools.GetDblColumnValue(node.Attributes["Amount"].Value)) != Math.Abs(QuotePrice))
                                            {
                                                drNew["fchrErrorInfo"] = "当前礼券号面值与该礼券商品零售价不一致！";
                                            }
                                            else
                                            {
                                                if (isSaled == true)
                                                {
                                                    if ((node.Attributes["fchrState"].Value.Trim() == "saled"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已销售！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "unused"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为未回收！");
                                                    }
                                                    else
                                                    {
                                                        if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim().Replace("{", "").Replace("}", "").ToUpper()) != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                        {
                                                            drNew["fchrErrorInfo"] = "该礼券号不属于当前商品！";
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if ((node.Attributes["fchrState"].Value.Trim() == "unsaled"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为未销售！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                    }
                                                    else
                                                    {
                                                        if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim().Replace("{", "").Replace("}", "").ToUpper()) != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                        {
                                                            drNew["fchrErrorInfo"] = "该礼券号不属于当前商品！";
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        dtInputedGTNO.Rows.Add(drNew);
                                    }
                                    else
                                    {
                                        // In modify mode, the working row behind the current grid
                                        // row takes the box text as its number. Its face value and
                                        // error text are then recomputed from the reply.
                                        dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrGTNO"] = this.txtSN.ControlValue;
                                        if (dtUnSerialGiftToKenNo.Columns.Contains("fchrErrorInfo"))
                                        {
                                            if (node.Attributes["Amount"] != null)
                                            {
                                                if (Math.Abs(Tools.GetDblColumnValue(node.Attributes["Amount"].Value)) != Math.Abs(QuotePrice))
                                                {
                                                    dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = "当前礼券号面值与该礼券商品零售价不一致！";
                                                }
                                                else
                                                {
                                                    dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["flotAmount"] = node.Attributes["Amount"].Value;
                                                }
                                            }
                                            else
                                            {
                                                dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["flotAmount"] = DBNull.Value;
                                            }

                                            // Error priority here is the reply Err, then an item
                                            // mismatch, otherwise empty text. A face value
                                            // mismatch written just before is replaced by this
                                            // step.
                                            if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(node.Attributes["Err"].Value.Trim())))
                                            {
                                                dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = Tools.GetStringColumnValue(node.Attributes["Err"].Value);
                                            }
                                            else if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim()).Replace("{", "").Replace("}", "").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                            {
                                                dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = "该礼券券号不属于当前商品！";
                                            }
                                            else
                                            {
                                                dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))]["fchrErrorInfo"] = string.Empty;
                                            }

                                            // The shared row with the same fchrID is updated the
                                            // same way, but the state check runs last there. Its
                                            // message, or empty text, replaces the error set just
                                            // before, unless a reply Err was present, in which
                                            // case break leaves the loop first.
                                            if (GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value)) <= this.dtUnSerialGiftToKenNo.Rows.Count)
                                            {
                                                for (int i = 0; i < this.dtUnSerialGiftToKenNo.Rows.Count; i++)
                                                {
                                                    if (dtUnSerialGiftToKenNo.Rows[i].RowState != DataRowState.Deleted && Tools.GetStringColumnValue(dtUnSerialGiftToKenNo.Rows[i]["fchrID"]) == Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))
                                                    {
                                                        dtUnSerialGiftToKenNo.Rows[i]["fchrGTNO"] = node.Attributes["fchrSN"].Value.Trim();

                                                        if (node.Attributes["Amount"] != null)
                                                        {
                                                            if (Math.Abs(Tools.GetDblColumnValue(node.Attributes["Amount"].Value)) != Math.Abs(QuotePrice))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = "当前礼券号面值与该礼券商品零售价不一致！";
                                                            }
                                                            else
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["flotAmount"] = node.Attributes["Amount"].Value;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            dtUnSerialGiftToKenNo.Rows[i]["flotAmount"] = DBNull.Value;
                                                        }

                                                        if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(node.Attributes["Err"].Value.Trim())))
                                                        {
                                                            dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = Tools.GetStringColumnValue(node.Attributes["Err"].Value);
                                                            break;
                                                        }
                                                        else if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim()).Replace("{", "").Replace("}", "").ToUpper() != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                        {
                                                            dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = "该礼券券号不属于当前商品！";
                                                        }
                                                        else
                                                        {
                                                            dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Empty;
                                                        }

                                                        if (isSaled == true)
                                                        {
                                                            if ((node.Attributes["fchrState"].Value.Trim() == "saled"))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Format("当前礼券号状态为已销售！");
                                                            }
                                                            else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                            }
                                                            else if ((node.Attributes["fchrState"].Value.Trim() == "unused"))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Format("当前礼券号状态为未回收！");
                                                            }
                                                            else
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Empty;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if ((node.Attributes["fchrState"].Value.Trim() == "unsaled"))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Format("当前礼券号状态为未销售！");
                                                            }
                                                            else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                            }
                                                            else
                                                            {
                                                                dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"] = string.Empty;
                                                            }
                                                        }
                                                    }
                                                    // Error text is copied into the working table by
                                                    // position i. This assumes both tables list rows in
                                                    // the same order and that the working table has at
                                                    // least as many rows.
                                                    dtInputedGTNO.Rows[i]["fchrErrorInfo"] = dtUnSerialGiftToKenNo.Rows[i]["fchrErrorInfo"];
                                                }
                                            }
                                        }
                                        // One modify completes the edit, and the mode returns to
                                        // single entry.
                                        CurrentOperateType = OperateType.SingleInput;
                                    }
                                }
                            }
                            #endregion
                        }
                    }
                }
                else
                {
                    //弹出有网络才可用的信息框
                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                    return false;
                }

                // On the success path the box is cleared and the count label refreshed.
                this.txtSN.ControlValue = string.Empty;

                SetInfo();
                #endregion

                return true;
            }
            catch (Exception exp)
            {
                throw exp;
            }
        }
        /// <summary>
        /// 批量录入
        /// </summary>
        /// <returns>录入成功返回True,录入失败返回False</returns>
        private bool BatchInputSN(bool isSave)
        {
            try
            {
                #region 前期检查
                if (string.IsNullOrEmpty(txtStartSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning("未输入开始礼券号，请输入！");
                    return false;
                }
                if (string.IsNullOrEmpty(txtEndSN.ControlValue))
                {
                    RetailMessageBox.ShowWarning("未输入结束礼券号，请输入！");
                    return false;
                }

                // Start and end must be the same length and must differ.
                if (txtStartSN.ControlValue.Length != txtEndSN.ControlValue.Length)
                {
                    RetailMessageBox.ShowWarning("开始礼券号长度与结束礼券号长度不一致！");
                    return false;
                }
                if (txtStartSN.ControlValue == txtEndSN.ControlValue)
                {
                    RetailMessageBox.ShowWarning("开始礼券号与结束礼券号相同！");
                    return false;
                }

                #region 格式校验
                // The numeric segment runs from the first position where the two numbers differ to
                // the rightmost position that either differs or holds digits in both. Example:
                // GT0010A and GT0025A first differ at index 4, and scanning from the right, index
                // 5 differs, so the segment runs 10..25 with prefix GT00 and suffix A.
                char[] chrStart = txtStartSN.ControlValue.ToCharArray();
                char[] chrEnd = txtEndSN.ControlValue.ToCharArray();
                int intTempStart = 0;
                int intTempEnd = 0;
                for (int i = 0; i < chrStart.Length; i++)
                {
                    if (chrStart[i] != chrEnd[i])
                    {
                        intTempStart = i;
                        break;
                    }
                }

                // Trailing digits count even when they are equal: A105 and A205 give the segment
                // 105..205.
                for (int i = chrStart.Length - 1; i >= 0; i--)
                {
                    if (chrStart[i] != chrEnd[i] || (Tools.IsNumber(chrStart[i].ToString()) && Tools.IsNumber(chrEnd[i].ToString())))
                    {
                        intTempEnd = i;
                        break;
                    }
                }

                if (intTempStart > intTempEnd)
                {
                    RetailMessageBox.ShowWarning("开始礼券号，结束礼券号输入格式不正确！");
                    return false;
                }

                // Both segments must be numeric, and the start value must not exceed the end
                // value.
                if (!Tools.IsNumber(txtStartSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1)) || !Tools.IsNumber(txtEndSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1)))
                {
                    RetailMessageBox.ShowWarning("开始礼券号，结束礼券号输入格式不正确！");
                    return false;
                }

                if (Tools.ConvertToInt(txtStartSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0) > Tools.ConvertToInt(txtEndSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0))
                {
                    RetailMessageBox.ShowWarning("开始礼券号礼大于结束礼券号，输入格式不正确！");
                    return false;
                }
                #endregion

                #region 判断录入的是否重复
                // Duplicates are checked against a copy of the working table, using current rows
                // only.
                DataTable dtSor = dtInputedGTNO.Copy();

                if (!isSave)
                {
                    // intStatic starts at end minus start, one less than the range size, and drops
                    // by one for each number already entered. With quantity 10 and 3 rows entered,
                    // range 1..7 gives 6, and 3+6=9 < 10 passes (10 rows after adding). Range 1..8
                    // gives 7, and 10 >= 10 is rejected.
                    int intStatic = Tools.ConvertToInt(txtEndSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0) - Tools.ConvertToInt(txtStartSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0);

                    for (int i = Tools.ConvertToInt(txtStartSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0); i <= Tools.ConvertToInt(txtEndSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0); i++)
                    {
                        // Each candidate is the prefix, then the counter padded with zeros to the
                        // segment width, then the suffix. With a segment width of 2, counter 7
                        // becomes 07.
                        string valSN = string.Format("{0}{1}{2}", txtStartSN.ControlValue.Substring(0, intTempStart), i.ToString(string.Format("{0}", new string('0', intTempEnd - intTempStart + 1))), txtStartSN.ControlValue.Substring(intTempEnd + 1));
                        if (Tools.GetDataTableRowCount(dtSor) != 0)
                        {
                            DataRow[] checkrows = dtSor.Select(string.Format("fchrGTNO='{0}'", valSN), string.Empty, System.Data.DataViewRowState.CurrentRows);
                            List<DataRow> lstValue = new List<DataRow>();
                            foreach (DataRow drow in checkrows)
                            {
                                // The match from Select is re-checked with exact string equality
                                // before it counts as a duplicate.
                                if (Tools.GetStringColumnValue(drow["fchrGTNO"]) == valSN)
                                {
                                    lstValue.Add(drow);
                                }
                            }
                            checkrows = lstValue.ToArray();
                            if (checkrows.Length > 0)
                            {
                                intStatic = intStatic-1;
                            }
                        }
                    }

                    if (Tools.GetDataTableRowCount(dtInputedGTNO)+ intStatic >= Math.Abs(quantityFromUnit))
                    {
                        RetailMessageBox.ShowWarning(string.Format("当前礼券号总数超过可输入的个数{0}!", Math.Abs(quantityFromUnit)));
                        return false;
                    }
                }
                else
                {
                    // On the save path from CheckInputSerialNos, a range that passed validation is
                    // discarded rather than entered.
                    txtStartSN.ControlValue = string.Empty;
                    txtEndSN.ControlValue = string.Empty;
                    return true;
                }
                #endregion
                #endregion

                #region 正常录入
                string tempSN = string.Empty;
                // Numbers already in the working table are skipped, and the rest are joined with
                // '#' for a single lookup.
                for (int i = Tools.ConvertToInt(txtStartSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0); i <= Tools.ConvertToInt(txtEndSN.ControlValue.Substring(intTempStart, intTempEnd - intTempStart + 1), 0); i++)
                {
                    string valSN = string.Format("{0}{1}{2}", txtStartSN.ControlValue.Substring(0, intTempStart), i.ToString(string.Format("{0}", new string('0', intTempEnd - intTempStart + 1))), txtStartSN.ControlValue.Substring(intTempEnd + 1));
                    if (Tools.GetDataTableRowCount(dtSor) != 0)
                    {
                        DataRow[] checkrows = dtSor.Select(string.Format("fchrGTNO='{0}'", valSN), string.Empty, System.Data.DataViewRowState.CurrentRows);
                        List<DataRow> lstValue = new List<DataRow>();
                        foreach (DataRow drow in checkrows)
                        {
                            if (Tools.GetStringColumnValue(drow["fchrGTNO"]) == valSN)
                            {
                                lstValue.Add(drow);
                            }
                        }
                        checkrows = lstValue.ToArray();
                        if (checkrows.Length > 0)
                        {
                            continue;
                        }
                    }
                    tempSN += valSN + "#";
                }

                #region 检查重复后的开始有效区间录入
                // If every number was a duplicate, no lookup is made and the method still
                // succeeds.
                if (tempSN != null && tempSN != "")
                {
                    string strError = "";
                    // Drops the trailing '#'.
                    tempSN = tempSN.Substring(0, tempSN.Length - 1);
                    string OutputResult = null;
                    if (IsConnecttion() == true)
                    {
                        double decOnLinePrice = this.quantityFromUnit;
                        if (decOnLinePrice > 0)
                            this.isSaled = true;
                        else
                            this.isSaled = false;

                        if (this.OnlineGetMultiGiftToKenExHandler != null)
                        {
                            OutputResult = OnlineGetMultiGiftToKenHandler(tempSN, ref strError);

                            if (strError != "")
                            {
                                RetailMessageBox.ShowWarning(strError);
                                return false;
                            }

                            // In batch mode a null reply counts as no match, and an empty reply
                            // adds nothing.
                            if (OutputResult == null)
                            {
                                RetailMessageBox.ShowWarning("无符合记录！");
                                return false;
                            }

                            if (!String.IsNullOrEmpty(OutputResult))
                            {
                                XmlDocument xmlDocument = new XmlDocument();
                                xmlDocument.LoadXml(OutputResult);
                                XmlNodeList SNs = xmlDocument.DocumentElement.SelectNodes("SN");
                                if (SNs.Count > 0)
                                {
                                    foreach (XmlNode node in SNs)
                                    {
                                        DataRow drNew = dtInputedGTNO.NewRow();
                                        // Rows with a reply Err get only the number and the
                                        // message, without a fchrID.
                                        if (node.Attributes["Err"].Value.Trim() != "")
                                        {
                                            drNew["fchrGTNO"] = node.Attributes["fchrSN"].Value.Trim();
                                            drNew["fchrErrorInfo"] = node.Attributes["Err"].Value.Trim();
                                        }
                                        else
                                        {
                                            drNew["fchrID"] = Guid.NewGuid().ToString("D");//新建主键字段，虚拟一个id,方便附加面值和判断错误
                                            drNew["fchrReceiptID"] = DBNull.Value;
                                            drNew["fchrReceiptDetailID"] = DBNull.Value;
                                            drNew["fchrGTNO"] = node.Attributes["fchrSN"].Value.Trim();
                                            drNew["flotAmount"] = node.Attributes["Amount"].Value.Trim();
                                            drNew["fbitCheck"] = 0;
                                            drNew["fchrErrorInfo"] = DBNull.Value;
                                            // Uses the same face value, state and item checks and
                                            // the same messages as single entry.
                                            if (Math.Abs(Tools.GetDblColumnValue(node.Attributes["Amount"].Value)) != Math.Abs(QuotePrice))
                                            {
                                                drNew["fchrErrorInfo"] = "当前礼券号面值与该礼券商品零售价不一致！";
                                            }
                                            else
                                            {
                                                if (isSaled == true)
                                                {
                                                    if ((node.Attributes["fchrState"].Value.Trim() == "saled"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已销售！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "unused"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为未回收！");
                                                    }
                                                    else
                                                    {
                                                        if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim().Replace("{", "").Replace("}", "").ToUpper()) != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                        {
                                                            drNew["fchrErrorInfo"] = "该礼券号不属于当前商品！";
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if ((node.Attributes["fchrState"].Value.Trim() == "unsaled"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为未销售！");
                                                    }
                                                    else if ((node.Attributes["fchrState"].Value.Trim() == "used"))
                                                    {
                                                        drNew["fchrErrorInfo"] = string.Format("当前礼券号状态为已回收！");
                                                    }
                                                    else
                                                    {
                                                        if (Tools.GetStringColumnValue(node.Attributes["fchrItemID"].Value.Trim().Replace("{", "").Replace("}", "").ToUpper()) != this.ItemID.Replace("{", "").Replace("}", "").ToUpper())
                                                        {
                                                            drNew["fchrErrorInfo"] = "该礼券号不属于当前商品！";
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        dtInputedGTNO.Rows.Add(drNew);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        //弹出有网络才可用的信息框
                        RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                        return false;
                    }
                }
                 
                #endregion
                // The labels refresh whether or not any rows were added.
                SetInfo();
                #endregion

                return true;
            }
            catch (Exception exp)
            {
                throw exp;
            }
        }
        #endregion

        #region 事件处理
        /// <summary>
        /// 录入框回车按键处理 单款
        /// </summary>
        private void txtSN_KeyDown(object sender, gerenalEventAgrs e)
        {
            // Enter in the single box runs InputSN, which handles both new entry and modify
            // according to CurrentOperateType.
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Enter)
            {
                InputSN();
            }
        }

        /// <summary>
        /// 获取上一个含序列号的商品行
        /// </summary>
        private void btnPri_Click(object sender, EventArgs e)
        {
            // The current line is checked and merged before moving. Navigation goes ahead even if
            // the check fails; a failure only skips FinishClicked.
            if (this.CheckInputSerialNos())
            {
                if (this.FinishClicked != null)
                {
                    this.FinishClicked(sender, e);
                }
            }

            // Walks backwards to the nearest earlier line whose item qualifies in GetItemSNInfo.
            // If there is none, the current line stays.
            for (int i = intCurrentRowIndex - 1; i >= 0; i--)
            {
                DataRow dr = Tools.GetIndexRow(dtDetail, i);
                if (dr != null)
                {
                    object objSNMange = GetItemSNInfo(dr);
                    if (objSNMange != null)
                    {
                        // The new index is Tools.GetRowIndex minus the number of deleted detail
                        // rows.
                        intCurrentRowIndex = Tools.GetRowIndex(dtDetail, i);
                        DataRow[] dtrows = dtDetail.Select(string.Empty, string.Empty, System.Data.DataViewRowState.Deleted);
                        if (dtrows.Length > 0)
                        {
                            intCurrentRowIndex -= dtrows.Length;
                        }

                        intSNLenth = Tools.GetIntColumnValue(objSNMange);

                        // Init reloads the working table, the price and the snapshot for the new
                        // line.
                        Init();

                        if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                        {
                            SetInfo(true, dr, Tools.GetDataTableRowCount(dtInputedGTNO), Math.Abs(quantityFromUnit));
                        }

                        // The host grid's current row is moved by reflection to match.
                        ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty, null, ctlGrid, new object[] { intCurrentRowIndex });

                        break;
                    }
                }
            }
            if (this.CurrentOperateType == OperateType.BatchInput)
                this.txtStartSN.Focus();
            else
                this.txtSN.Focus();

            // A second check runs on the newly selected line after the move. With a fixed quantity
            // and no tokens yet, it can show the count warning at once.
            if (this.CheckInputSerialNos())
            {
                if (this.FinishClicked != null)
                {
                    this.FinishClicked(sender, e);
                }
            }
        }

        /// <summary>
        /// 获取下一个含序列号的商品行
        /// </summary>
        private void btnNext_Click(object sender, EventArgs e)
        {
            // Same check-then-move as btnPri_Click but going forward, and with no second check
            // afterwards.
            if (this.CheckInputSerialNos())
            {
                if (this.FinishClicked != null)
                {
                    this.FinishClicked(sender, e);
                }
            }

            // Rows are taken through Tools.GetIndexRow from the next position up to
            // GetDataTableRowCount - 1.
            for (int i = intCurrentRowIndex + 1; i <= Tools.GetDataTableRowCount(dtDetail) - 1; i++)
            {
                DataRow dr = Tools.GetIndexRow(dtDetail, i);
                object objSNMange = GetItemSNInfo(dr);
                if (objSNMange != null)
                {
                    intCurrentRowIndex = Tools.GetRowIndex(dtDetail, i);
                    DataRow[] dtrows = dtDetail.Select(string.Empty, string.Empty, System.Data.DataViewRowState.Deleted);
                    if (dtrows.Length > 0)
                    {
                        intCurrentRowIndex -= dtrows.Length;
                    }

                    intSNLenth = Tools.GetIntColumnValue(objSNMange);
                    Init();

                    if (Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex) != null && Tools.GetIndexRow(this.dtDetail, this.intCurrentRowIndex).RowState != DataRowState.Deleted)
                    {
                        SetInfo(true, dr, Tools.GetDataTableRowCount(dtInputedGTNO), Math.Abs(quantityFromUnit));
                    }

                    ctlGrid.GetType().InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.SetProperty, null, ctlGrid, new object[] { intCurrentRowIndex });

                    break;
                }
            }
            if (this.CurrentOperateType == OperateType.BatchInput)
                this.txtStartSN.Focus();
            else
                this.txtSN.Focus();
        }

        /// <summary>
        /// 结束录入，关闭窗口
        /// </summary>
        private void btnFinish_Click(object sender, EventArgs e)
        {
            // Also wired to the bottom panel's Click. The form closes only when the check passes;
            // otherwise it stays open after the warning.
            if (this.CheckInputSerialNos())
            {
                if (this.FinishClicked != null)
                {
                    this.FinishClicked(sender, e);
                }

                this.Close();
            }
        }

        /// <summary>
        /// 退出
        /// </summary>
        private void btnQuit_Click(object sender, EventArgs e)
        {
            // QuitClicked is raised before the restore.
            if (this.QuitClicked != null)
            {
                this.QuitClicked(sender, e);
            }

            // The DataSet's shared table is emptied and refilled from the snapshot. Refilled rows
            // are in the Added state rather than their earlier states.
            if (this.dtUnSerialGiftToKenNoOld != null)
            {
                this.dsDataSource.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Clear();
                for (int i = 0; i < this.dtUnSerialGiftToKenNoOld.Rows.Count; i++)
                {
                    this.dsDataSource.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName]
                        .Rows.Add(this.dtUnSerialGiftToKenNoOld.Rows[i].ItemArray);
                }
            }

            // Cancel tells a modal caller that entry was abandoned.
            this.DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// 填充值
        /// </summary>
        private void dgvSN_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            if (this.dgvSN.Rows == null)
            {
                return;
            }

            if (this.dgvSN.Rows.Count.Equals(0))
            {
                return;
            }

            if (this.dgvSN.CurrentRow == null)
            {
                return;
            }

            // Any click on a row first clears the single box.
            this.txtSN.ControlValue = string.Empty;

            if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrDelete"))//删除明细
            {
                // Delete needs the Delete flag. The row is only marked deleted, so the next merge
                // removes it from the shared table.
                if ((this.EnableOperateType & OperateType.Delete) != 0)
                {
                    dtInputedGTNO.Rows[GetDataSourceRowIndex(Tools.GetStringColumnValue(this.dgvSN.CurrentRow.Cells["fchrID"].Value))].Delete();

                    SetInfo();
                    this.CurrentOperateType = OperateType.SingleInput;
                }
            }
            else if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fchrGTNO"))//修改
            {
                // With modify allowed, clicking the number cell loads the number into txtSN and
                // switches to ModifyInput; the next Enter replaces that row's number.
                if ((this.EnableOperateType & OperateType.ModifyInput) != 0)
                {
                    if (this.CurrentOperateType == OperateType.SingleInput || this.CurrentOperateType == OperateType.ModifyInput)
                    {
                        this.txtSN.ControlValue = this.dgvSN.CurrentCell.Value.ToString();
                        this.CurrentOperateType = OperateType.ModifyInput;
                    }
                }
            }
            else if (this.dgvSN.Columns[this.dgvSN.CurrentCell.ColumnIndex].Name.Equals("fbitCheck"))//检验
            {
                // fbitCheck toggles only in CheckInput mode, and the designer hides that column.
                if ((this.EnableOperateType & OperateType.CheckInput) != 0)
                {
                    if (this.CurrentOperateType == OperateType.CheckInput)
                    {
                        this.dgvSN.CurrentCell.Value = !Tools.GetBoolColumnValue(this.dgvSN.CurrentCell.Value);
                    }
                }
            }
        }

        private void dgvSN_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            // Draws 1-based row numbers right-aligned in the row header, 4 pixels in from its
            // right edge.
            Rectangle rectangle = new Rectangle(e.RowBounds.Location.X, e.RowBounds.Location.Y, dgvSN.RowHeadersWidth - 4, e.RowBounds.Height);
            TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(), dgvSN.RowHeadersDefaultCellStyle.Font,
                rectangle, dgvSN.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.Right | TextFormatFlags.VerticalCenter);
        }

        /// <summary>
        /// 清除
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            // ClearClicked is raised even when the user declines the prompt in DoClear.
            DoClear();

            if (ClearClicked != null)
                ClearClicked(sender, e);
            
            if (this.CurrentOperateType == OperateType.BatchInput)
                this.txtStartSN.Focus();
            else
                this.txtSN.Focus();
        }

        /// <summary>
        /// 提交 
        /// </summary>
        private void btnSubmitInput_Click(object sender, EventArgs e)
        {
            // Shared by both submit buttons, which Load hides. In ModifyInput mode a click does
            // nothing.
            if (this.CurrentOperateType == OperateType.SingleInput)
            {
                this.InputSN();
                this.txtSN.ControlValue = String.Empty;
            }
            else if (this.CurrentOperateType == OperateType.BatchInput)
            {
                // The boxes are cleared whatever BatchInputSN returned.
                this.BatchInputSN(false);
                this.txtStartSN.ControlValue = string.Empty;
                this.txtEndSN.ControlValue = string.Empty;
            }            
        }

        /// <summary>
        /// 结束礼券号录入框回车按键处理 批量
        /// </summary>
        private void txtEndSN_TextKeyDown(object sender, gerenalEventAgrs e)
        {
            // Enter in the end box submits the range, and both boxes are cleared whether it
            // succeeded or not.
            if ((e.SourceArgs as KeyEventArgs).KeyCode == Keys.Enter)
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
            // While in modify mode, moving to another row loads that row's number into txtSN,
            // which retargets the edit.
            if ((this.EnableOperateType & OperateType.ModifyInput) != 0)
            {
                if (this.CurrentOperateType == OperateType.ModifyInput)
                {
                    this.txtSN.ControlValue = this.dgvSN.CurrentRow.Cells["fchrGTNO"].Value.ToString();
                }
            }
        }
        #endregion

        #region Crownwood基础控件方法
        private void tabInPut_Selected(Crownwood.DotNetMagic.Controls.TabControl sender, Crownwood.DotNetMagic.Controls.TabPage oldPage, Crownwood.DotNetMagic.Controls.TabPage newPage)
        {
            // Acts only when both pages are known; page visibility is swapped by hand.
            if (oldPage != null && newPage != null)
            {
                oldPage.Visible = false;
                newPage.Visible = true;

                // The page's TabIndex picks the mode: 0 means single entry, and any other value
                // means batch.
                if (newPage.TabIndex == 0)
                {
                    CurrentOperateType = OperateType.SingleInput;
                    txtSN.TextBox.Focus();
                }
                else
                {
                    CurrentOperateType = OperateType.BatchInput;
                    txtStartSN.TextBox.Focus();

                }

                if (oldPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    oldPage.Controls.RemoveByKey("oldPage.Controls");
                }
                // Each page gets one clear button named btnClearForRetail, created on its first
                // selection and wired to btnClear_Click.
                if (!newPage.Controls.ContainsKey("btnClearForRetail"))
                {
                    UButton btnClearNull = new UButton();
                    // btnClearNull
                    // 
                    btnClearNull.Anchor = AnchorStyles.Top | AnchorStyles.Right;
                    btnClearNull.AutoSizeWithBackgroudImage = false;
                    btnClearNull.BackColor = System.Drawing.Color.Transparent;
                    btnClearNull.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn;
                    btnClearNull.BackgroundImageLayout = ImageLayout.Stretch;
                    btnClearNull.BorderColor = System.Drawing.SystemColors.ControlText;
                    btnClearNull.BorderSize = 1F;
                    btnClearNull.DialogResult = DialogResult.None;
                    btnClearNull.DisabledBackgroundImage = null;
                    btnClearNull.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
                    btnClearNull.GroupName = "";
                    btnClearNull.HightLightBackColor = System.Drawing.SystemColors.Control;
                    btnClearNull.HightLightBackgroundImage = null;
                    btnClearNull.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
                    btnClearNull.HightLightFont = new System.Drawing.Font("宋体", 9F);
                    btnClearNull.HightLightForeColor = System.Drawing.SystemColors.ControlText;
                    btnClearNull.IsHightLight = false;
                    btnClearNull.IsLinearGradientBack = false;
                    btnClearNull.IsRoundCorner = false;
                    btnClearNull.LinearGradientFrontColor = System.Drawing.Color.White;
                    btnClearNull.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
                    btnClearNull.LinearGradientScale = 1F;
                    btnClearNull.Location = new System.Drawing.Point(480, 6);
                    btnClearNull.MouseDownBackColor = System.Drawing.Color.Transparent;
                    btnClearNull.MouseDownBackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtn_a;
                    btnClearNull.MouseDownFont = new System.Drawing.Font("宋体", 9F);
                    btnClearNull.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
                    btnClearNull.MouseEnterBackgroundImage = null;
                    btnClearNull.Name = "btnClearForRetail";
                    btnClearNull.Size = new System.Drawing.Size(113, 37);
                    btnClearNull.TabIndex = 10;
                    btnClearNull.Text = "清空列表(&E)";
                    btnClearNull.TextImagePadding = 0;
                    btnClearNull.TextImageRelation = TextImageRelation.ImageBeforeText;
                    btnClearNull.Title = "";
                    btnClearNull.TitleFont = new System.Drawing.Font("宋体", 9F);
                    btnClearNull.ToolTips = "";
                    btnClearNull.VKCode = 0;
                    btnClearNull.Click += new System.EventHandler(this.btnClear_Click);

                    newPage.Controls.Add(btnClearNull);
                }
            }
        }
        #endregion

        #region 窗体操作
        private void frmUnSerialGiftToKenNo_Load(object sender, EventArgs e)
        {
            // Hides the navigation and confirm areas and shrinks the form by the heights of the
            // info box and the bottom panel.
            if (this.blnNotDisplayButton)
            {
                this.btnPri.Visible = false;
                this.btnNext.Visible = false;
                this.panel1.Visible = false;
                this.groupBox4.Visible = false;

                this.groupBox2.Location = new System.Drawing.Point(4, 0);
                this.groupBox2.Height = 387;
                this.Height = this.Height - this.groupBox4.Height - this.panel1.Height;
            }
            // With the submit buttons hidden, numbers are entered with Enter in txtSN or txtEndSN.
            btnSubInput1.Visible = false;
            btnSubInput2.Visible = false;

            // Init must run before SetInfo, which reads dtDetail and the working table that Init
            // prepares.
            Init();
            SetInfo();
        }

        private void frmUnSerialGiftToKenNo_Shown(object sender, EventArgs e)
        {
            // Setting index 1 and then 0 steps through both pages, so the SelectionChanged handler
            // can set up each one before the single-entry page ends up current.
            tabInPut.SelectedIndex = 1;
            tabInPut.SelectedIndex = 0;
            tabPage1.Select();
            this.txtSN.Focus();
        }
        #endregion
    }
}
