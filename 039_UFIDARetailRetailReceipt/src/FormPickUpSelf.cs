/*
 * Lets a cashier find e-commerce orders for store pickup, review their header and detail lines,
 * and hand one chosen order back to the caller. Orders come from the local database through
 * LoadECOrder when the system parameter OrderControlCalcItem is "2", and through
 * O2OOnlineHelper.DownLoadECOrders otherwise. Either way the result lands in the shared field ds
 * as tables "retailvouch" and "retailvouchdetail", linked by a DataRelation and bound to the two
 * grids through chained BindingSources. btnOK_Click reads ds for the selected row and may load
 * member data into formRetail through LoadVipConsumer. It then copies the order into OrderSelected
 * and closes with DialogResult.OK. The caller must set formRetail before the form loads.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Text;
using Infragistics.Win.UltraWinGrid;
using System.Drawing;
using System.Linq;
using System.Collections;
using System.ComponentModel;
using UFIDA.Retail.Discount;
using System.Runtime;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.NPos;

namespace UFIDA.Retail.RetailReceipt
{
    #region 门店自提
    /// <summary>
    /// 门店自提
    /// </summary>
    public partial class FormPickUpSelf : UFormBase
    {
        #region 全局变量

        /// <summary>
        /// Owning retail form; it must be assigned before Load runs, because FormPickUpSelf_Load
        /// reads formRetail.objMdlDisInfo and LoadVipConsumer writes member and discount data into
        /// it.
        /// </summary>
        public FormRetail formRetail;
      
        /// <summary>
        /// mainSource is bound to the "retailvouch" table; detailSource is chained to mainSource
        /// through the "ECOrderRelation" relation, so gridDetail shows only the lines of
        /// mainSource's current row.
        /// </summary>
        BindingSource mainSource = new BindingSource();
        BindingSource detailSource = new BindingSource();

        /// <summary>
        /// Stays null until btnOK_Click succeeds; then it holds a "Main" table with the one chosen
        /// order row and a "DTDetail" table with its lines.
        /// </summary>
        private DataSet orderSelected;
        /// <summary>
        /// 查询出来的订单信息
        /// </summary>
        public DataSet OrderSelected
        {
            get { return orderSelected; }
        }
        /// <summary>
        /// Result of the most recent query, replaced by each query; btnOK_Click looks up the
        /// selected order in it by the table names "retailvouch" and "retailvouchdetail".
        /// </summary>
        DataSet ds; 
        /// <summary>
        /// True when the sale in formRetail already had a member at load time; LoadVipConsumer then
        /// compares that member with the order's member instead of loading the order's member.
        /// </summary>
        private bool isVipExsits;
        #endregion 

        #region 构造函数

        /// <summary>
        /// 构造函数
        /// </summary>
        public FormPickUpSelf()
        {
            InitializeComponent();

            // Sets the shared item context to sales before any order is loaded.
            ItemData.CurReturnType = UFIDA.Retail.Discount.ReturnType.Sales;
            // Runs before ChangeDisplay and before Load, so the date range read in
            // FormPickUpSelf_Load is the default set here (last seven days up to today), not the
            // designer value.
            InitParams();
            // Adds one read-only detail column for each named free item found in UserDefine.
            InitRMUserDefine();
            // Widens the form and expands the grid panel; once it is expanded, the Panel2Collapsed
            // check in btnOK_Click passes.
            ChangeDisplay();
            
            //设置为整行选择
            this.gridMain.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            
            //DataGridView双击事件
            this.gridMain.CellDoubleClick += new DataGridViewCellEventHandler(gridMain_CellDoubleClick);
            
            //会员手机输入为数字事件
            this.txtMobileNo.TextBox.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
            // The initial automatic query needs formRetail, so it runs on Load rather than in the
            // constructor, where formRetail is not yet set.
            this.Load += new EventHandler(FormPickUpSelf_Load);
            gridMain.CellFormatting += gridMain_CellFormatting;
            gridDetail.CellFormatting += gridDetail_CellFormatting;
        }

        /// <summary>
        /// gridDetail的数据绑定完成后修改数字项展示格式
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void gridDetail_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            // Null values pass through unchanged; other values in the quantity and money columns
            // are converted with Tools.GetDblColumnValue and rendered with the system's quantity
            // or money format. The early return after the quantity column skips the money check,
            // which cannot match.
            if (e != null && e.Value != null && sender is UDataGridView)
            {
                UDataGridView grid = (UDataGridView)sender;
                object tempValue = e.Value;
                //Column id
                string id = grid.Columns[e.ColumnIndex].DataPropertyName;
                //小数列
                if (id == "flotQuantity")
                {
                    e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatQuantity()); ;
                    return;
                }
                if (id == "flotMoney")
                {
                    e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatMoney());
                }
            }
        }

        /// <summary>
        /// gridMain的数据绑定完成后修改数字项展示格式
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void gridMain_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            // Same formatting as gridDetail_CellFormatting, but on the header totals:
            // flotQuantitySum gets the quantity format, and both flotMoneySum and
            // flotGatheringMoney get the money format.
            if (e != null && e.Value != null && sender is UDataGridView)
            {
                UDataGridView grid = (UDataGridView)sender;
                object tempValue = e.Value;
                //Column id
                string id = grid.Columns[e.ColumnIndex].DataPropertyName;
                //小数列
                if (id == "flotQuantitySum")
                {
                    e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatQuantity()); ;
                    return;
                }
                if (id == "flotMoneySum" || id == "flotGatheringMoney")
                {
                    e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatMoney());
                }
            }
        }

        /// <summary>
        /// FormMain Load
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FormPickUpSelf_Load(object sender, EventArgs e)
        {
            // A non-empty VipConsumerID means the current sale already has a member, which changes
            // how LoadVipConsumer treats an order's member.
            if (!string.IsNullOrEmpty(formRetail.objMdlDisInfo.VipConsumerID))
            {
                this.isVipExsits = true;
            }

            // ControlValue has the form "start{##}end". Splitting with RemoveEmptyEntries turns
            // "A{##}B" into ["A", "B"], so datestrs[0] is the start and datestrs[1] the end.
            string[] datestrs = dateOrder.ControlValue.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
            // Only in local mode does the form query on open; in the download mode the user must
            // press Query.
            if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
            {
                LoadECOrder(txtTradeNo.ControlValue, datestrs[0], datestrs[1], txtMemberNo.ControlValue, txtName.ControlValue, txtMobileNo.ControlValue, refItem.RefID, txtPickupCode.ControlValue);
            }

        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote so the value stays inside a quoted SQL literal, e.g.
            // O'Neil becomes O''Neil; null is returned as null.
            return value == null ? null : value.Replace("'", "''");
        }

        //提货参数 订单状态在电商本地数据库，直接查询本地显示出来
        private DataSet LoadECOrder(string ecTradeCode, string ecTradeStart, string ecTradeEnd, string memberNo, string cusPerson, string mobileNo,string items , string pickupCode)
        {
            // The builder holds one SELECT with a {0} placeholder in place of the column list. The
            // fixed filters keep rows with fbitECOrder = 1, fintECState = 0, fbitNegative not set
            // and fchrECGatheringMode other than 2. The text is formatted twice below, once for
            // the order list and once for a subquery of voucher IDs, so both see the same filters.
            StringBuilder strBuilder = new StringBuilder();
            strBuilder.Append("SELECT {0} FROM RetailVouch INNER JOIN RetailVouchDetail ON RetailVouch.fchrRetailVouchID = RetailVouchDetail.fchrRetailVouchID " +
                                "LEFT JOIN eb_expressco WITH(NOLOCK) ON (RetailVouch.fintOID = eb_expressco.fintOID OR RetailVouch.fchrExpresscoID = eb_expressco.fchrExpresscoID) " +
                                "WHERE fbitECOrder = 1 AND fintECState = 0 AND ISNULL(fbitNegative,0)=0 AND ISNULL(fchrECGatheringMode,0) <> 2 ");
            string whereCondition = string.Empty;
            //提货开始
            if (!string.IsNullOrEmpty(ecTradeStart))
            {
                strBuilder.Append(" AND fdtmECTrade>='" + EscapeSqlValue(ecTradeStart) + "'");
            }
            //提货结束
            if (!string.IsNullOrEmpty(ecTradeEnd))
            {
                // Appending " 23:59:59" makes the end bound cover the whole end day; without it,
                // orders later than midnight on that day would be dropped.
                strBuilder.Append(" AND fdtmECTrade<='" + EscapeSqlValue(ecTradeEnd) + " 23:59:59'");
            }
            //收货人姓名
            if (!string.IsNullOrEmpty(cusPerson))
            {
                strBuilder.Append(" AND fchrcusperson='" + EscapeSqlValue(cusPerson) + "'");
            }
            //收货人手机
            if (!string.IsNullOrEmpty(mobileNo))
            {
                strBuilder.Append(" AND fchrMobileNo='" + EscapeSqlValue(mobileNo) + "'");
            }
            //商品
            if (!string.IsNullOrEmpty(items))
            {
                // Callers pass refItem.RefID here, so this filters on a single item ID, not a
                // name.
                strBuilder.Append(" AND  fchrItemID ='" + EscapeSqlValue(items) + "'");
            }
            //交易编码提货码
            if (!string.IsNullOrEmpty(ecTradeCode))
            {
                // A trade code and a pickup code are ORed together, so an order matches if either
                // one matches. With both given, the clause is " AND ( fchrECTradeCode='T1'  OR
                // fchrPickupCode='P1' )"; with only one, the OR is left out.
                whereCondition = " fchrECTradeCode='" + EscapeSqlValue(ecTradeCode) + "' ";
            }
            if (!string.IsNullOrEmpty(pickupCode))
            {
                if (whereCondition.Length > 0)
                {
                    whereCondition = whereCondition + " OR fchrPickupCode='" + EscapeSqlValue(pickupCode) + "' ";
                }
                else
                {
                    whereCondition = whereCondition + " fchrPickupCode='" + EscapeSqlValue(pickupCode) + "' ";
                }
            }
            if (whereCondition.Length > 0)
            {
                // The parentheses keep the OR from escaping the ANDed filters around it.
                strBuilder.Append(" AND (" + whereCondition + ")");
            }

            //买家账号
            if (!string.IsNullOrEmpty(memberNo))
            {
                strBuilder.Append(" AND fchrMemberNo='" + EscapeSqlValue(memberNo) + "'");
            }
            //订单明细
            string selectCommandText = string.Format("SELECT RetailVouchDetail.*,RetailVouch.fchrECOrderID,Item.fbitIsStoredCard,Item.fbitIsGiftToken,Item.fintBackRule,Item.fbitElecGift,Item.ftinItemModel as 商品模式" + 
                                    ",Item.fbitBatch as 是否批次管理,Item.fbitValidday as 是否有效期管理,Item.fbitSerialNo as 是否序列号管理,RetailVouchDetail.fchrItemID AS 存货id,RetailVouchDetail.flotQuotePrice AS 零售价,Item.fchrItemName AS 存货名称,Item.fchrUnitName AS 计量单位,Item.fchrItemCode AS 存货编码,RetailVouch.fchrDRPECOrderID FROM RetailVouchDetail INNER JOIN RetailVouch ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID " +
                                                  "INNER JOIN Item ON Item.fchrItemID = RetailVouchDetail.fchrItemID " +
                                                  "WHERE RetailVouchDetail.fchrRetailVouchID  IN ({0}) ORDER BY RetailVouchDetail.ftinOrder ", string.Format(strBuilder.ToString(), "DISTINCT RetailVouch.fchrRetailVouchID"));

            // Builds two statements in one batch. The first returns the distinct matching
            // RetailVouch rows with the express company name, newest first. The second returns
            // every detail line of those vouchers, found through an IN subquery over the same
            // filters and ordered by ftinOrder. The detail rows also carry item flags and the
            // aliased name, code and unit columns that gridDetail and btnOK_Click read.
            string sqlTotal = string.Format(strBuilder.ToString() + " ORDER BY fdtmECTrade DESC ;{1}", "DISTINCT RetailVouch.*,eb_expressco.fchrcExpressCoName ", selectCommandText);
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlTotal);
            // Anything other than exactly two result sets is reported as no orders found, and both
            // grids are cleared.
            if (ds == null || ds.Tables.Count != 2)
            {
                gridMain.DataSource = null;
                gridDetail.DataSource = null;
                RetailMessageBox.ShowExclamation("没有查询到可用的电商订单！");
            }
            else
            {
                // Names the result sets so that the relation below, the BindingSource and
                // btnOK_Click can find them by name.
                ds.Tables[0].TableName = "retailvouch";
                ds.Tables[1].TableName = "retailvouchdetail";
                if (ds.Tables["retailvouch"].Rows.Count == 0)
                {
                    gridMain.DataSource = null;
                    gridDetail.DataSource = null;
                    RetailMessageBox.ShowInformation("没有查询到可用的电商订单！");
                }
                else
                {
                    #region 设置主从
                    DataRelation rel = null;
                    // The relation key depends on SysPara.IsBackSystemU8SCM(): fchrECOrderID when
                    // it is true, fchrDRPECOrderID otherwise. The detail query selects both
                    // columns from RetailVouch, so the detail table has whichever key is used.
                    if (SysPara.IsBackSystemU8SCM())
                    {
                        rel = new DataRelation("ECOrderRelation", ds.Tables["retailvouch"].Columns["fchrECOrderID"], ds.Tables["retailvouchdetail"].Columns["fchrECOrderID"]);
                    }
                    else
                    {
                        rel = new DataRelation("ECOrderRelation", ds.Tables["retailvouch"].Columns["fchrDRPECOrderID"], ds.Tables["retailvouchdetail"].Columns["fchrDRPECOrderID"]);
                    }
                    ds.Relations.Add(rel);
                    // Order matters here. mainSource must point at the table before detailSource
                    // can resolve "ECOrderRelation" as a child member of mainSource.
                    mainSource.DataSource = ds;
                    mainSource.DataMember = "retailvouch";
                    detailSource.DataSource = mainSource;
                    detailSource.DataMember = "ECOrderRelation";

                    gridMain.DataSource = mainSource;
                    gridDetail.DataSource = detailSource;
                    #endregion
                }
            }
            // Returns the same DataSet that is stored in ds.
            return ds;
        }
        /// <summary>
        /// Lets through only digits and control characters such as Backspace; any other key is
        /// marked handled, so it never reaches the mobile-number box.
        /// </summary>
        void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsNumber(e.KeyChar) && !char.IsControl(e.KeyChar))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// gridMain选中行改成按下上下键就触发
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="keyData"></param>
        /// <returns></returns>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Up and Down move mainSource's current row wherever the focus is, and return true so
            // the keys go no further. Enter triggers a query and is then still passed to the base
            // handler.
            if (keyData == Keys.Up)
            {
                mainSource.MovePrevious();
                return true;
            }
            else if (keyData == Keys.Down)
            {
                mainSource.MoveNext();
                return true;
            }
            else if (keyData == Keys.Enter)
            {
                btnQuery.PerformClick();
            }

            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// 双击某行即确定
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void gridMain_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // A double-click on a header row takes the same path as the OK button, including all
            // its checks.
            btnOK.PerformClick();
        }
        /// <summary>
        /// 初始化用户自定义特征
        /// </summary>
        private void InitRMUHDefine()
        {
            //显示单据头的用户定义特征列 且支持文本输入      
            string totalSql = @"select fchrDicDbName,fchritem FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass='单据头' and fbitInputList=1;select fchrDicDbName,fchritem FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass='单据体' and fbitInputList=1";
                             
            // The batch returns two result sets: used header-level user-defined items, then used
            // body-level ones. For each row, a read-only column bound to fchrDicDbName and titled
            // with fchritem is added, to gridMain for the first set and to gridDetail for the
            // second.
            DataSet objdt = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, totalSql);
            string strColumnName = string.Empty;

            DataGridViewTextBoxColumn column = null;

            if (objdt != null)
            {
                //增加列头
                foreach (DataRow row in objdt.Tables[0].Rows)
                {
                    column = new DataGridViewTextBoxColumn();
                    strColumnName = Tools.GetStringColumnValue(row["fchrDicDbName"]);
                    column.DataPropertyName = strColumnName;
                    column.HeaderText = Tools.GetStringColumnValue(row["fchritem"]);
                    column.Name = strColumnName;
                    column.ReadOnly = true;
                    this.gridMain.Columns.Add(column);
                }

                foreach (DataRow row in objdt.Tables[1].Rows)
                {
                    column = new DataGridViewTextBoxColumn();
                    strColumnName = Tools.GetStringColumnValue(row["fchrDicDbName"]);
                    column.DataPropertyName = strColumnName;
                    column.HeaderText = Tools.GetStringColumnValue(row["fchritem"]);
                    column.Name = strColumnName;
                    column.ReadOnly = true;
                    this.gridDetail.Columns.Add(column);
                }
            }
        }
        /// <summary>
        /// 初始化用户自定义特征
        /// </summary>
        private void InitRMUserDefine()
        {
            string selSql = string.Empty;

            object objValue = null;

            string strColumnName = string.Empty;

            // Checks the ten free-item fields fchrFree1 to fchrFree10. ExecuteScalar keeps only
            // the first column of the first row, so each field gets at most one caption. For i =
            // 3, a non-empty fchrItemName for field "fchrFree3" adds a detail column bound to
            // fchrFree3 with that caption.
            for (int i = 1; i < 11; i++)
            {
                //自由项名称
                strColumnName = "fchrFree" + i;

                //去掉重复的自由项名称
                selSql = "select distinct fchrItemName as Display, fchrItemName as [Value] from UserDefine where fchrFieldName='" + strColumnName + "'";
                objValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, selSql);
                if (objValue != null && objValue != DBNull.Value)
                {
                    string strItemName = Tools.GetStringColumnValue(objValue);

                    if (!string.IsNullOrEmpty(strItemName))
                    {
                        DataGridViewTextBoxColumn column = new DataGridViewTextBoxColumn();
                        column.DataPropertyName = strColumnName;
                        column.HeaderText = strItemName;
                        column.Name = strColumnName;
                        column.ReadOnly = true;

                        //增加列头
                        this.gridDetail.Columns.Add(column);
                    }
                }
            }
        }
        #endregion

        #region 初始化控件参数设置
       
        private void InitParams()
        {
            // The value has the same "start{##}end" form the date control returns, in yyyy-MM-dd,
            // running from seven days before today to today.
            this.dateOrder.ControlValue = System.DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd") + "{##}" + System.DateTime.Now.ToString("yyyy-MM-dd");
        }
    
        #endregion
        #region 确定按钮
        /// <summary>
        /// 确定按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // The two guards stop the method before any lookup when the grid panel is collapsed or
            // no header row is selected.
            if (splitContainer1.Panel2Collapsed)
            {
                RetailMessageBox.ShowInformation("请先查询订单！");
                return;
            }
            if (this.gridMain.SelectedRows.Count == 0)
            {
                RetailMessageBox.ShowInformation("请先选择订单！");
                return;
            }
            DataGridViewRow dataRow = this.gridMain.SelectedRows[0];
            DataRow[] dataRows = null;

            int index;
            string filterCondition = string.Empty;
            // The filter key follows the same IsBackSystemU8SCM() choice as the relation. It is
            // read from the hidden grid columns named "fchrECOrderID" or "fchrRetailVouchID", and
            // the same filter is applied to both tables, so both must contain that column.
            if (SysPara.IsBackSystemU8SCM())
            {
                 filterCondition = "fchrECOrderID='" + EscapeSqlValue(Convert.ToString(dataRow.Cells["fchrECOrderID"].Value)) + "'";
            }
            else
            {
                filterCondition = "fchrRetailVouchID='" + EscapeSqlValue(Convert.ToString(dataRow.Cells["fchrRetailVouchID"].Value)) + "'";
            }
            dataRows = ds.Tables["retailvouch"].Select(filterCondition);//选中行的订单
            // The row's position in the table is used below to read the order's fields and to copy
            // that one row.
            index = ds.Tables["retailvouch"].Rows.IndexOf(dataRows[0]);//选中行的序号

            DataRow[] details = ds.Tables["retailvouchdetail"].Select(filterCondition);

            #region 没有明细数据
            // An order without detail lines is rejected before any member data is touched.
            if (details == null || details.Length == 0)
            {
                RetailMessageBox.ShowExclamation("数据不合法，订单缺少明细数据！");
                return;
            }
            #endregion
            #region 会员信息核对
            // Member matching runs only when the order has a wechat ID. A false result from
            // LoadVipConsumer aborts the OK path and leaves the dialog open.
            string wexinID = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fintWechatID"]);//微信号
            string mobilePhone = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fchrMobileNo"]);//交易手机
            string billDate = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fdtmECTrade"]);//交易时间
            string memberNo = string.Empty;
            if (!string.IsNullOrEmpty(wexinID))
            {
                if (!LoadVipConsumer(wexinID, mobilePhone, billDate))
                {
                    return;
                }
            }

            #endregion

            // Clone copies the table schema without rows; each ItemArray then copies a row's
            // values, so "Main" and "DTDetail" are independent of ds.
            orderSelected = new DataSet();
            DataTable dtMain = ds.Tables["retailvouch"].Clone();
            dtMain.TableName = "Main";
            dtMain.Rows.Add(ds.Tables["retailvouch"].Rows[index].ItemArray);
            DataTable dtDetail = ds.Tables["retailvouchdetail"].Clone();
            dtDetail.TableName = "DTDetail";

            IList<string> allItems = new List<string>();
            StringBuilder items = new StringBuilder();
            string itemid = string.Empty;
            string columns = string.Empty;
            string item = string.Empty;
            // Collects each item ID once, in first-seen order, while every detail line is copied.
            // Three lines with items a, b, a give allItems = [a, b].
            foreach (DataRow detailDr in details)
            {
                itemid = Tools.GetStringColumnValue(detailDr["存货id"]);
                if (!allItems.Contains(itemid))
                {
                    allItems.Add(itemid);
                }
                dtDetail.Rows.Add(detailDr.ItemArray);
            }
            // Produces a quoted, comma-separated list for the IN clause; for [a, b] the result is
            // 'a','b'.
            for (int i = 0; i < allItems.Count; i++)
            {
                if (i == 0)
                {
                    items.Append("'" + EscapeSqlValue(allItems[i]) + "'");
                }
                else
                {
                    items.Append(",'" + EscapeSqlValue(allItems[i]) + "'");
                }
            }

            // The variable itemid is reused to hold the SQL text that reads the current item flags
            // from the Item table.
            itemid = "select fbitBatch,fbitValidday,fbitSerialNo,fchrItemID,ftinItemModel,fbitIsGiftToken,fbitIsStoredCard from item with(nolock) where fchrItemID in (" + items + ")";
            DataTable dtvalid = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, itemid);
            // Adds the two flag columns when the clone lacks them, so the assignments in the loop
            // below have a target.
            if (!dtDetail.Columns.Contains("fbitIsGiftToken"))
                dtDetail.Columns.Add("fbitIsGiftToken", typeof(bool));

            if (!dtDetail.Columns.Contains("fbitIsStoredCard"))
                dtDetail.Columns.Add("fbitIsStoredCard", typeof(bool));
            // One Item row is expected for each distinct item ID. With 3 distinct IDs and only 2
            // rows returned, some item is missing from this store's Item table and the pickup is
            // refused.
            if (dtvalid.Rows.Count != allItems.Count)
            {
                RetailMessageBox.ShowExclamation("电商订单中存在本店没有的商品，无法完成该单的提货！");
                return;
            }
            Guid itemId;

            // Each line's item ID is parsed as a Guid and formatted with "D" (hyphenated form) for
            // the Select filter. The matched item flags then overwrite the aliased mode, batch,
            // expiry and serial columns and set the gift-token and stored-card flags.
            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {
                itemId = new Guid(Tools.GetStringColumnValue(dtDetail.Rows[i]["存货id"]));
                DataRow[] drs = dtvalid.Select("fchrItemID='" + itemId.ToString("D") + "'");
                if (drs != null && drs.Length > 0)
                {
                    dtDetail.Rows[i]["是否序列号管理"] = drs[0]["fbitSerialNo"];
                    dtDetail.Rows[i]["是否有效期管理"] = drs[0]["fbitValidday"];
                    dtDetail.Rows[i]["是否批次管理"] = drs[0]["fbitBatch"];
                    dtDetail.Rows[i]["商品模式"] = drs[0]["ftinItemModel"];
                    dtDetail.Rows[i]["fbitIsGiftToken"] = Tools.GetBoolColumnValue(drs[0]["fbitIsGiftToken"]);
                    dtDetail.Rows[i]["fbitIsStoredCard"] = Tools.GetBoolColumnValue(drs[0]["fbitIsStoredCard"]);
                }
                // For j = 1 to 10, adds the bool column "启用自由项j" if needed and sets it true when
                // the line's fchrfreej value is non-empty, false otherwise. Reading fchrfreej
                // requires those ten columns in the detail table.
                for (int j = 1; j <= 10; j++)
                {
                    columns = "启用自由项" + j.ToString();
                    item = "fchrfree" + j.ToString();
                    if (!dtDetail.Columns.Contains(columns))
                        dtDetail.Columns.Add(columns, typeof(bool));
                    if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dtDetail.Rows[i][item])))
                    {
                        dtDetail.Rows[i][columns] = true;
                    }
                    else
                    {
                        dtDetail.Rows[i][columns] = false;
                    }
                }
            
            }
            // The caller reads OrderSelected only after DialogResult.OK; closing here ends a modal
            // ShowDialog.
            orderSelected.Tables.Add(dtMain);
            orderSelected.Tables.Add(dtDetail);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        #endregion

        #region 单据切换

        private void ChangeDisplay()
        {
            // The larger fixed size makes room for the now-expanded grid panel; the buttons are
            // moved to match.
            this.Size = new Size(858, 401);
            this.btnQuery.Location = new Point(303, 16);
            this.btnOK.Location = new Point(390, 16);
            this.btnCancel.Location = new Point(477, 16);
            this.splitContainer1.Panel2Collapsed = false;
            this.splitContainer1.SplitterDistance = 382;
            // Centers the form horizontally on the primary screen and keeps its vertical position;
            // with a 1920-pixel working area the left edge is (1920 - 858) / 2 = 531.
            this.Location = new Point((Screen.PrimaryScreen.WorkingArea.Width - this.Width) / 2, this.Location.Y);
        }
        #endregion

        #region 查询
        /// <summary>
        /// btnQuery_Click图片点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnQuery_Click(object sender, EventArgs e)
        {
            // The date string is split exactly as in FormPickUpSelf_Load.
            string[] datestrs = dateOrder.ControlValue.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
            // In local mode the query goes through LoadECOrder and the download path below is
            // skipped.
            if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
            {
                LoadECOrder(txtTradeNo.ControlValue, datestrs[0], datestrs[1], txtMemberNo.ControlValue, txtName.ControlValue, txtMobileNo.ControlValue,refItem.RefID, txtPickupCode.ControlValue);
                return;
            }
            // The download path reads the boxes through Text, trimmed except for the name, and
            // passes the item's RefNo, where the local path uses ControlValue and RefID.
            O2OOrderQueryParams queryParams = default(O2OOrderQueryParams);
            queryParams.queryEnum = O2OOrderOperEnum.Download;
            queryParams.startDate = datestrs[0];
            queryParams.endDate = datestrs[1];
            queryParams.cusPerson = this.txtName.Text;
            queryParams.mobileNo = this.txtMobileNo.Text.Trim();
            queryParams.memberNo = this.txtMemberNo.Text.Trim();
            queryParams.tradeCode = this.txtTradeNo.Text.Trim();
            queryParams.items = this.refItem.RefNo;
            queryParams.pickupCode = this.txtPickupCode.Text.Trim();
            string errmsg = string.Empty;
            // errmsg is filled by reference and shown in place of the default message when no
            // usable result comes back.
            ds = O2OOnlineHelper.DownLoadECOrders(queryParams, ref errmsg);      
         
            if (ds == null || ds.Tables.Count != 2)
            {
               
                if (string.IsNullOrEmpty(errmsg))
                {
                    errmsg = "没有查询到可用的电商订单！";
                }
                gridMain.DataSource = null;
                gridDetail.DataSource = null;
                RetailMessageBox.ShowExclamation(errmsg);                
            }
            else
            {
                if (ds.Tables["retailvouch"].Rows.Count == 0)
                {                 
                    gridMain.DataSource = null;
                    gridDetail.DataSource = null;
                    RetailMessageBox.ShowInformation("没有查询到可用的电商订单！");
                    return;
                }
                // In the download path the relation always joins on fchrECOrderID, whatever
                // IsBackSystemU8SCM() returns.
                DataRelation rel = new DataRelation("ECOrderRelation", ds.Tables["retailvouch"].Columns["fchrECOrderID"], ds.Tables["retailvouchdetail"].Columns["fchrECOrderID"]);
                ds.Relations.Add(rel);
                // Only when ReceiveMethod is 1 and OrderControlCalcItem is 1 are downloaded orders
                // checked against local vouchers and removed from the result.
                if (Tools.GetIntSysPara("ReceiveMethod") == 1 && Tools.GetIntSysPara("OrderControlCalcItem") == 1)
                {
                    //提货查询过滤掉已使用的订单
                    string values = string.Empty;
                    if (SysPara.IsBackSystemU8SCM())
                    {
                        values = " fchrECOrderID IN (";
                    }
                    else
                    {
                        values = " fchrDRPECOrderID IN (";
                    }
                    // Builds an IN list over the downloaded orders; the trailing comma is cut off
                    // before the closing parenthesis, so keys X and Y give " fchrECOrderID IN
                    // ('X','Y')".
                    foreach (DataRow dr in ds.Tables["retailvouch"].Rows)
                    {
                        if (SysPara.IsBackSystemU8SCM())
                        {
                            values = values + "'" + EscapeSqlValue(Tools.GetStringColumnValue(dr["fchrECOrderID"])) + "',";
                        }
                        else
                        {
                            values = values + "'" + EscapeSqlValue(Tools.GetStringColumnValue(dr["fchrDRPECOrderID"])) + "',";
                        }
                    }


                    // Looks for local non-negative RetailVouch rows carrying any of those keys;
                    // only when some exist are rows removed from the downloaded result.
                    DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM RetailVouch WITH(NOLOCK) WHERE ISNULL(fbitNegative,0) = 0 AND " + values.Remove(values.Length - 1, 1) + ")");
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        if (SysPara.IsBackSystemU8SCM())
                        {
                            values = " fchrECOrderID IN (";
                        }
                        else
                        {
                            values = " fchrDRPECOrderID IN (";
                        }
                        foreach (var temp in ds.Tables["retailvouch"].Rows)
                        {

                            if (SysPara.IsBackSystemU8SCM())
                            {
                                values = values + "'" + EscapeSqlValue(Tools.GetStringColumnValue(((DataRow)temp)["fchrECOrderID"])) + "',";
                            }
                            else
                            {
                                values = values + "'" + EscapeSqlValue(Tools.GetStringColumnValue(((DataRow)temp)["fchrDRPECOrderID"])) + "',";
                            }
                        }
                        values = values.Remove(values.Length - 1, 1) + ")";
                        //主表
                        DataRow[] drs = ds.Tables["retailvouch"].Select(values);//找到已经存在零售单的电商订单行
                        for (int i = 0; i < drs.Length; i++)
                        {
                            ds.Tables["retailvouch"].Rows.Remove(drs[i]);
                        }
                        //从表
                        drs = ds.Tables["retailvouchdetail"].Select(values);
                        for (int i = 0; i < drs.Length; i++)
                        {
                            ds.Tables["retailvouchdetail"].Rows.Remove(drs[i]);
                        }
                        // AcceptChanges commits the removals, so the bound tables no longer hold
                        // those rows even as deleted ones.
                        ds.AcceptChanges();
                    }
                }
                mainSource.DataSource = ds;
                mainSource.DataMember = "retailvouch";
                detailSource.DataSource = mainSource;
                detailSource.DataMember = "ECOrderRelation";

                gridMain.DataSource = mainSource;
                gridDetail.DataSource = detailSource;
                // Sorts the bound header grid newest first by trade time, like the ORDER BY in the
                // local query.
                this.gridMain.Sort(this.gridMain.Columns["colECTradeTime"], ListSortDirection.Descending);
            }            
        }
        #endregion

        #region 取消按钮
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Setting DialogResult on a modal form closes it; the designer also makes this the
            // form's CancelButton, so Esc takes the same path.
            this.DialogResult = DialogResult.Cancel;
        }
        #endregion

        #region 加载VIP相关信息
        private bool LoadVipConsumer(string wechatMemberID, string mobilePhone, string billDate)
        {
            // Looks the member up in the local database by wechat ID. @StoreID is read from
            // StoreDefine to fill fbitOneStore, and flotPointBalance sums six point totals with
            // NULLs counted as 0.
            string strSql = string.Format(@" DECLARE @StoreID AS UNIQUEIDENTIFIER
	                                       SELECT @StoreID = fchrStoreDefineID FROM StoreDefine WITH(NOLOCK)
                                           SELECT dbo.VIPCardClass.fchrVIPCardClassName, dbo.VipConsumer.fchrvipconsumerid, dbo.VipConsumer.fchrVIPCardClassID,
		                                          dbo.VipConsumer.fnarconsumername, dbo.VipConsumer.fnarsex, dbo.VipConsumer.fdtmbirthday, dbo.VipConsumer.fnarcertificatetype,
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
		                                          dbo.VipConsumer.fchrVIPCusDefine24, dbo.VipConsumer.fchrVIPCusDefine25, dbo.VipConsumer.fchrVIPCusDefine26, 
                                                  dbo.VipConsumer.fchrVIPCusDefine27, dbo.VipConsumer.fchrVIPCusDefine28, dbo.VipConsumer.fchrVIPCusDefine29,
		                                          dbo.VipConsumer.fchrVIPCusDefine30, dbo.VipConsumer.fchrVIPCusDefine31, dbo.VipConsumer.fchrVIPCusDefine32,
		                                          dbo.VipConsumer.fchrVIPCusDefine33, dbo.VipConsumer.fchrVIPCusDefine34, dbo.VipConsumer.fchrVIPCusDefine35,
		                                          dbo.VipConsumer.fchrVIPCusDefine36, dbo.VipConsumer.fchrVIPCusDefine37, dbo.VipConsumer.fchrVIPCusDefine38,
		                                          dbo.VipConsumer.fchrVIPCusDefine39, dbo.VipConsumer.fchrVIPCusDefine40, dbo.VipConsumer.fchrVIPCusDefine41,
		                                          dbo.VipConsumer.fchrVIPCusDefine42, dbo.VipConsumer.fchrVIPCusDefine43, dbo.VipConsumer.fchrVIPCusDefine44, 
                                                  dbo.VipConsumer.fchrVIPCusDefine45, dbo.VipConsumer.fchrVIPCusDefine46, dbo.VipConsumer.fchrVIPCusDefine47,
		                                          dbo.VipConsumer.fchrVIPCusDefine48, dbo.VipConsumer.fchrVIPCusDefine49, dbo.VipConsumer.fchrVIPCusDefine50,
		                                          dbo.VipConsumer.fchrVIPCusDefine51, dbo.VipConsumer.fchrVIPCusDefine52, dbo.VipConsumer.fchrVIPCusDefine53,
		                                          dbo.VipConsumer.fchrVIPCusDefine54, dbo.VipConsumer.fchrVIPCusDefine55, dbo.VipConsumer.fchrVIPCusDefine56,
		                                          dbo.VipConsumer.fchrVIPCusDefine57, dbo.VipConsumer.fchrVIPCusDefine58, dbo.VipConsumer.fchrVIPCusDefine59, 
                                                  dbo.VipConsumer.fchrVIPCusDefine60,
                                                  dbo.VipConsumer.fchrvipcards AS fchrVipCode,
		                                         (IsNull(fintMinusTotal,0) +IsNull(VipConsumer.fintReturnTotal,0)+IsNull(flotInitialTotal,0)+IsNull(VipConsumer.fintTotal,0)+IsNull(fintInitTotal,0))+IsNull(fintPointPayTotal,0) as flotPointBalance,
                                                  dbo.VIPCardClass.fchrVIPCardTypeID,
		                                          dbo.vipcardtype.fdecvipdiscountrate, dbo.vipcardtype.fnarcardtypename,
                                                  dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fbitNoUsed,dbo.VIPCardClass.fintCard,
                                                  CASE WHEN ISNULL(fchrStoreID,'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF') != @StoreID THEN '否' ELSE '是' END AS fbitOneStore,dbo.VipConsumer.fchrvipcards,
                                                  dbo.VipConsumer.fintBirthdayYear,dbo.VipConsumer.fintBirthdayMonth,dbo.VipConsumer.fintBirthdayDay,dbo.VIPCardClass.fchrVIPPointPayRuleID,dbo.VIPCardClass.fchrAddPointRuleID
			                                FROM  dbo.VipConsumer 
                                                  LEFT JOIN dbo.VIPCardClass ON dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID 
                                                  LEFT JOIN dbo.vipcardtype ON dbo.VIPCardClass.fchrVIPCardTypeID = dbo.vipcardtype.fchrVipCardTypeID
                                           WHERE  dbo.VipConsumer.fintWechatID='{0}' ", EscapeSqlValue(wechatMemberID));
            DataTable dtVip = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            // A local match marks the member as offline and starts a fresh dsVipInfo before any
            // validity check.
            if (dtVip != null && dtVip.Rows.Count > 0)//在本地库找到了对应的会员
            {
                VipOperate.VipOnLine = false;
                VipOperate.dsVipInfo = new DataSet();
                bool noUsed = Tools.GetBoolColumnValue(dtVip.Rows[0]["fbitNoUsed"]);
                DateTime dt = DateTime.MinValue;
                DateTime endTime = DateTime.MaxValue;
                // A voided card, an end date before the bill date, or a stop date on or after the
                // bill date returns true without loading the member, so the order still goes
                // through without member data.
                if (noUsed)//作废
                    return true;
                string temp = Tools.GetStringColumnValue(dtVip.Rows[0]["fdtmEnd"]);
                if (temp.Length > 0 && DateTime.TryParse(temp, out endTime))//失效日期在单据日期之前，就表示无效了
                {
                    if (endTime.Date < DateTime.Parse(billDate).Date)
                        return true;
                }
                temp = Tools.GetStringColumnValue(dtVip.Rows[0]["fdtmStop"]);
                if (temp.Length > 0 && DateTime.TryParse(temp, out endTime))//停用日期
                {
                    if (endTime.Date >= DateTime.Parse(billDate).Date)
                        return true;
                }

                // With no member yet on the sale, the card number, IDs and birthday go into the
                // "VIP折扣" node, and the points balance, consumer ID and card class go into
                // objMdlDisInfo.
                if (!isVipExsits)//非修改模式就把会员信息加载进来
                {

                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipCode"]));
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipConsumerID"]));
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipCardClassID"]));
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthYear", Tools.GetStringColumnValue(dtVip.Rows[0]["fintBirthdayYear"]));
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthMonth", Tools.GetStringColumnValue(dtVip.Rows[0]["fintBirthdayMonth"]));
                    formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthDay", Tools.GetStringColumnValue(dtVip.Rows[0]["fintBirthdayDay"]));
                    formRetail.objMdlDisInfo.VipPoint = Tools.GetDblColumnValue(dtVip.Rows[0]["flotPointBalance"]);
                    formRetail.objMdlDisInfo.VipConsumerID = Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipConsumerID"]);
                    formRetail.objMdlDisInfo.VIPCardClassID = Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipCardClassID"]);
                }
                else
                {
                    // The compare ignores case. If a different member is already on the sale, only
                    // NoNeedToComputeVipPoint is set, and the existing member is kept.
                    if (string.Compare(formRetail.objMdlDisInfo.VipConsumerID, Tools.GetStringColumnValue(dtVip.Rows[0]["fchrVipConsumerID"]), true) != 0)//如果两条记录是不一样的则重新清空后重算积分
                    {
                        formRetail.ItemData.NoNeedToComputeVipPoint = true;
                    }
                }

            }
            else//没有在本地库中找到，就去线上库中找
            {
                // Without an online connection the message is shown and false aborts the OK path;
                // this is the only case where LoadVipConsumer returns false.
                if (!VIPOnlineOperater.IsConnecttion())
                {
                    RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                    return false;
                }
                else
                {
                    string message = string.Empty;
                    DataSet dsvip = new DataSet();
                    // Searches online by mobile number and wechat ID; the empty strings leave the
                    // other lookup keys unused.
                    int queryresult = VIPOnlineOperater.QueryVIPConsumer(mobilePhone, wechatMemberID, "", "", "", "", ref message, ref dsvip);//mobileNo,memberCard,chipCard,IDNumber,memberNo,password

                    // A failed online query is only logged; the pickup goes on without member
                    // data.
                    if (queryresult == -1)
                    {
                        Logger.WriteLine("LoadVipConsumer 在线查找会员失败：" + message);
                        return true;
                    }
                    // Member data is used only when exactly one member comes back; none or several
                    // fall through to return true.
                    if (dsvip.Tables[0].Rows.Count == 1)
                    {
                        bool noUsed = Tools.GetBoolColumnValue(dsvip.Tables[0].Rows[0]["fbitNoUsed"]);
                        DateTime dt = DateTime.MinValue;
                        DateTime endTime = DateTime.MaxValue;
                        if (noUsed)//作废
                            return true;
                        string temp = Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fdtmEnd"]);
                        if (temp.Length > 0 && DateTime.TryParse(temp, out endTime))//失效日期在单据日期之前，就表示无效了
                        {
                            if (endTime.Date < DateTime.Parse(billDate).Date)
                                return true;
                        }
                        temp = Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fdtmStop"]);
                        if (temp.Length > 0 && DateTime.TryParse(temp, out endTime))//停用日期
                        {
                            if (endTime.Date >= DateTime.Parse(billDate).Date)
                                return true;
                        }

                        if (!isVipExsits)//非修改模式就把会员信息加载进来
                        {
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipCode"]));
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipConsumerID"]));
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipCardClassID"]));
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthYear", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fintBirthdayYear"]));
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthMonth", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fintBirthdayMonth"]));
                            formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthDay", Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fintBirthdayDay"]));
                            formRetail.objMdlDisInfo.VipPoint = Tools.GetDblColumnValue(dsvip.Tables[0].Rows[0]["flotPointBalance"]);
                            formRetail.objMdlDisInfo.VipConsumerID = Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipConsumerID"]);
                            formRetail.objMdlDisInfo.VIPCardClassID = Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipCardClassID"]);
                            // Replaces VipOperate's member tables with a copy of the online row
                            // and marks the member as online.
                            VipOperate.dsVipInfo.Tables.Clear();
                            VipOperate.dsVipInfo.Tables.Add(dsvip.Tables[0].Copy());
                            VipOperate.VipOnLine = true;
                        }
                        else
                        {
                            if (string.Compare(formRetail.objMdlDisInfo.VipConsumerID, Tools.GetStringColumnValue(dsvip.Tables[0].Rows[0]["fchrVipConsumerID"]), true) != 0)//如果两条记录是不一样的则重新清空后重算积分
                            {
                                formRetail.ItemData.NoNeedToComputeVipPoint = true;
                            }
                        }
                    }
                }
            }

            // Reached whenever a lookup path ends without error, whether or not a member was
            // loaded.
            return true;
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container only when called from Dispose(), not from a
            // finalizer, then lets the base form release its own resources.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion
    }
    #endregion
}
