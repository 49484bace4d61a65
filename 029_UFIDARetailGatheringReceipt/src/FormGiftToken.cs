/*
 * Lets the cashier pay with gift tokens for one gift-token settle style. SetSettleByItem must run
 * first: it loads the in-use token items linked to SettleID into tokenTable, restores the
 * quantities already chosen for this style from the DataGiftToken input, and creates the
 * dtDataCode code table when the caller passed none. The cashier then types quantities into the
 * grid or adds token codes with btnAdd, and every change recomputes that row's money as quantity
 * times quote price. After OK, DataGiftToken returns only the rows with a positive quantity, while
 * dtDataCode keeps every code that was added.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 礼券收款：列出该礼券结算方式可收的礼券（SettleGiftToken，面值为参考售价），收银员输入各礼券的张数；
    /// 回收券号的礼券（fintBackRule=1）逐张输入券号，张数即券号个数。
    /// 确定后 DataGiftToken 为本结算方式用到的礼券（金额=张数×面值），dtDataCode 为券号。
    /// </summary>
    public class FormGiftToken : UFormBase
    {
        private System.ComponentModel.IContainer components = null;
        private DataGridView dgGiftToken;
        private UTextInfo txtGiftTokenCode;
        private UButton btnAdd;

        private DataGridViewTextBoxColumn fchrItemID;
        private DataGridViewTextBoxColumn fchrItemName;
        private DataGridViewTextBoxColumn fchrSpec;
        private DataGridViewTextBoxColumn flotQuotePrice;
        private DataGridViewTextBoxColumn flotQuantity;
        private DataGridViewTextBoxColumn flotMoney;

        /// <summary>礼券券号（GiftTokenCodeData）</summary>
        public DataTable dtDataCode;
        /// <summary>会员优惠范围明细</summary>
        public DataTable dtDetailScopes;

        private string vipConsumerID = string.Empty;
        private string settleID = string.Empty;
        private string retailVouchID = string.Empty;
        private string wechatID = string.Empty;
        private DataTable itemData;
        private double totalOweMoney;
        private FormPay formPay;
        /// <summary>
        /// This is the table handed in through DataGiftToken; the only part of it read here is its
        /// ExtendedProperties entry keyed by SettleID.
        /// </summary>
        private DataTable dataGiftToken;
        /// <summary>
        /// The grid's data source, with one row per token item carrying its quantity and money; it
        /// stays null until SetSettleByItem loads it.
        /// </summary>
        private DataTable tokenTable;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.dgGiftToken = new System.Windows.Forms.DataGridView();
            this.fchrItemID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrItemName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fchrSpec = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotQuotePrice = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotQuantity = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.txtGiftTokenCode = new UFIDA.Retail.Components.UTextInfo();
            this.btnAdd = new UFIDA.Retail.Components.UButton();
            ((System.ComponentModel.ISupportInitialize)(this.dgGiftToken)).BeginInit();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.dgGiftToken);
            this.MainPanel.Controls.Add(this.txtGiftTokenCode);
            this.MainPanel.Controls.Add(this.btnAdd);
            this.MainPanel.Size = new System.Drawing.Size(598, 330);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(544, 0);
            this.btnClose.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 358);
            this.BottomPanel.Size = new System.Drawing.Size(606, 57);
            // 
            // txtGiftTokenCode
            // 
            this.txtGiftTokenCode.Location = new System.Drawing.Point(10, 10);
            this.txtGiftTokenCode.Name = "txtGiftTokenCode";
            this.txtGiftTokenCode.Size = new System.Drawing.Size(440, 30);
            this.txtGiftTokenCode.TabIndex = 0;
            this.txtGiftTokenCode.TextMaxLen = "60";
            // 
            // btnAdd
            // 
            this.btnAdd.Location = new System.Drawing.Point(460, 8);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(120, 34);
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // dgGiftToken
            // 
            this.dgGiftToken.AllowUserToAddRows = false;
            this.dgGiftToken.AllowUserToDeleteRows = false;
            this.dgGiftToken.AutoGenerateColumns = false;
            this.dgGiftToken.BackgroundColor = System.Drawing.Color.White;
            this.dgGiftToken.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.fchrItemID,
            this.fchrItemName,
            this.fchrSpec,
            this.flotQuotePrice,
            this.flotQuantity,
            this.flotMoney});
            this.dgGiftToken.Location = new System.Drawing.Point(10, 50);
            this.dgGiftToken.Name = "dgGiftToken";
            this.dgGiftToken.RowHeadersVisible = false;
            this.dgGiftToken.Size = new System.Drawing.Size(578, 270);
            this.dgGiftToken.TabIndex = 2;
            this.dgGiftToken.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgGiftToken_CellEndEdit);
            // 
            // columns
            // 
            this.fchrItemID.DataPropertyName = "fchrItemID";
            this.fchrItemID.Name = "fchrItemID";
            this.fchrItemID.Visible = false;
            this.fchrItemName.DataPropertyName = "fchrItemName";
            this.fchrItemName.Name = "fchrItemName";
            this.fchrItemName.ReadOnly = true;
            this.fchrItemName.Width = 180;
            this.fchrSpec.DataPropertyName = "fchrSpec";
            this.fchrSpec.Name = "fchrSpec";
            this.fchrSpec.ReadOnly = true;
            this.flotQuotePrice.DataPropertyName = "flotQuotePrice";
            this.flotQuotePrice.Name = "flotQuotePrice";
            this.flotQuotePrice.ReadOnly = true;
            this.flotQuantity.DataPropertyName = "flotQuantity";
            this.flotQuantity.Name = "flotQuantity";
            this.flotMoney.DataPropertyName = "flotMoney";
            this.flotMoney.Name = "flotMoney";
            this.flotMoney.ReadOnly = true;
            // 
            // FormGiftToken
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(606, 415);
            this.Name = "FormGiftToken";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            ((System.ComponentModel.ISupportInitialize)(this.dgGiftToken)).EndInit();
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Texts come from resources, and both money columns use the system money format. The
        /// KeyDown handler is attached to the inner text box of the code field.
        /// </summary>
        public FormGiftToken()
        {
            this.InitializeComponent();
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_Text;
            this.btnAdd.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_btnAdd_Text;
            this.btnOK.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_btnOK_Text;
            this.btnCancel.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_btnCancel_Text;
            this.txtGiftTokenCode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_fchrGiftTokenCode_HeaderText;
            this.fchrItemName.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_fchrItemName_HeaderText;
            this.fchrSpec.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_fchrSpec_HeaderText;
            this.flotQuotePrice.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_flotQuotePrice_HeaderText;
            this.flotQuantity.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_flotQuantity_HeaderText;
            this.flotMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormGiftToken_flotMoney_HeaderText;
            this.flotQuotePrice.DefaultCellStyle.Format = SysPara.FormatMoney();
            this.flotMoney.DefaultCellStyle.Format = SysPara.FormatMoney();
            this.txtGiftTokenCode.TextBox.TextBox.KeyDown += new KeyEventHandler(this.txtGiftTokenCode_KeyDown);
        }

        #region 属性

        public string VipConsumerID
        {
            get { return this.vipConsumerID; }
            set { this.vipConsumerID = value; }
        }

        /// <summary>礼券结算方式ID</summary>
        public string SettleID
        {
            get { return this.settleID; }
            set { this.settleID = value; }
        }

        public string RetailVouchID
        {
            get { return this.retailVouchID; }
            set { this.retailVouchID = value; }
        }

        /// <summary>零售单的商品行</summary>
        public DataTable ItemData
        {
            get { return this.itemData; }
            set { this.itemData = value; }
        }

        public string WechatID
        {
            get { return this.wechatID; }
            set { this.wechatID = value; }
        }

        /// <summary>应收金额</summary>
        public double TotalOweMoney
        {
            get { return this.totalOweMoney; }
            set { this.totalOweMoney = value; }
        }

        public FormPay FormPay
        {
            get { return this.formPay; }
            set { this.formPay = value; }
        }

        /// <summary>
        /// 传入：收款表格的数据（各结算方式已选的礼券在其扩展属性中，以结算方式ID为键）；
        /// 确定后：本结算方式用到的礼券
        /// </summary>
        public DataTable DataGiftToken
        {
            // After OK this returns the filtered selection; otherwise it returns the untouched
            // input, so a cancelled dialog hands back what the caller gave.
            get
            {
                if (this.DialogResult == DialogResult.OK)
                {
                    return this.DataGiftTokenNew;
                }
                return this.dataGiftToken;
            }
            set { this.dataGiftToken = value; }
        }

        /// <summary>本结算方式用到的礼券（张数大于0的行）</summary>
        public DataTable DataGiftTokenNew
        {
            get
            {
                // This is null until SetSettleByItem has run, or when its query gave no table.
                if (this.tokenTable == null)
                {
                    return null;
                }
                // A new table is built on every read. Clone copies only the columns, and ImportRow
                // copies each row whose quantity is positive, so rows left at 0 are dropped and
                // editing the result does not touch the grid.
                DataTable dt = this.tokenTable.Clone();
                foreach (DataRow row in this.tokenTable.Select("flotQuantity>0"))
                {
                    dt.ImportRow(row);
                }
                return dt;
            }
        }

        #endregion

        /// <summary>
        /// 取在用的礼券商品，带出本结算方式已选的张数；没有礼券商品时提示并返回 false
        /// </summary>
        public bool SetSettleByItem()
        {
            // Each item starts with quantity 0 and money 0.00. ISNULL turns a missing back rule,
            // price or serial setting into 0, and ordering by item code fixes the grid order.
            string strSql = "SELECT I.fchrItemID,I.fchrItemName,I.fchrSpec,ISNULL(I.fintBackRule,0) AS fintBackRule,0 AS flotQuantity,"
                + "ISNULL(I.flotQuotePrice,0) AS flotQuotePrice,0.00 AS flotMoney,ISNULL(I.fbitSerialNo,0) AS fbitSerialNo,ISNULL(I.fintSerialNoLen,0) AS fintSerialNoLen "
                + "FROM Item I WITH(NOLOCK) INNER JOIN SettleGiftToken SGT WITH(NOLOCK) ON I.fchrItemID=SGT.fchrItemID "
                + "WHERE SGT.fchrSettleID=@fchrSettleID AND ISNULL(I.fbitNoUsed,0)=0 ORDER BY I.fchrItemCode";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql, new SqlParameter("@fchrSettleID", this.settleID));
            // A missing dataset and a missing table both become null, so both fall into the empty
            // check below.
            this.tokenTable = ds == null || ds.Tables.Count == 0 ? null : ds.Tables[0];
            if (this.tokenTable == null || this.tokenTable.Rows.Count == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                return false;
            }
            // The settle ID column's default only applies to rows added later, so each existing
            // row also gets the ID in the loop below.
            this.tokenTable.Columns.Add("fchrSettleID", typeof(string)).DefaultValue = this.settleID;
            // ReadOnly is cleared on every column so that the assignments to quantity, money and
            // settle ID, here and in the grid, are allowed.
            foreach (DataColumn column in this.tokenTable.Columns)
            {
                column.ReadOnly = false;
            }
            DataTable chosen = null;
            // Earlier choices for this style are kept in the input table's ExtendedProperties
            // under the settle ID. A missing key, or a value that is not a DataTable, leaves
            // chosen null and every quantity at 0.
            if (this.dataGiftToken != null && this.dataGiftToken.ExtendedProperties.Contains(this.settleID))
            {
                chosen = this.dataGiftToken.ExtendedProperties[this.settleID] as DataTable;
            }
            foreach (DataRow row in this.tokenTable.Rows)
            {
                row["fchrSettleID"] = this.settleID;
                if (chosen != null && chosen.Columns.Contains("fchrItemID") && chosen.Columns.Contains("flotQuantity"))
                {
                    // Single quotes in the item ID are doubled so they cannot break the filter.
                    // When several old rows match, the last one's quantity wins.
                    foreach (DataRow old in chosen.Select("fchrItemID='" + Tools.GetStringColumnValue(row["fchrItemID"]).Replace("'", "''") + "'"))
                    {
                        row["flotQuantity"] = Tools.GetDblColumnValue(old["flotQuantity"]);
                    }
                }
                // Money is recomputed for every row, restored or not; for example, 2 tokens at
                // 50.00 give 100.00.
                this.CalcMoney(row);
            }
            // The code table is created only when the caller supplied none, so a passed-in table
            // keeps its earlier codes. Its columns are the ones btnAdd fills.
            if (this.dtDataCode == null)
            {
                this.dtDataCode = new DataTable("GiftTokenCodeData");
                this.dtDataCode.Columns.Add("fchrGiftTokenID", typeof(string));
                this.dtDataCode.Columns.Add("fchrItemID", typeof(string));
                this.dtDataCode.Columns.Add("fchrGiftTokenCode", typeof(string));
                this.dtDataCode.Columns.Add("fchrSettleID", typeof(string));
                this.dtDataCode.Columns.Add("fchrGatheringVouchGiftTokenDetailID", typeof(string));
                this.dtDataCode.Columns.Add("fbitSN", typeof(string));
                this.dtDataCode.Columns.Add("fchrFailed", typeof(string));
            }
            // Binding is done last, after all quantities and money are set.
            this.dgGiftToken.DataSource = this.tokenTable;
            return true;
        }

        private void CalcMoney(DataRow row)
        {
            // The product is rounded to the MoneyDecimalDigits system setting using Math.Round's
            // default to-even midpoint rule. For example, 3 × 33.333 with 2 digits is 99.999,
            // which rounds to 100.00.
            row["flotMoney"] = Math.Round(Tools.GetDblColumnValue(row["flotQuantity"]) * Tools.GetDblColumnValue(row["flotQuotePrice"]), Tools.GetIntSysPara("MoneyDecimalDigits"));
        }

        private void dgGiftToken_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            // Edits outside the quantity column, and negative row indexes, are ignored.
            if (e.RowIndex < 0 || this.dgGiftToken.Columns[e.ColumnIndex].Name != "flotQuantity")
            {
                return;
            }
            // The grid is bound to tokenTable, so the row behind the cell is reached through its
            // DataRowView.
            DataRow row = ((DataRowView)this.dgGiftToken.Rows[e.RowIndex].DataBoundItem).Row;
            // Tokens whose codes are taken back are counted from their codes, not typed.
            if (Tools.GetIntColumnValue(row["fintBackRule"]) == (int)SerialNoReturnType.Return)
            {
                // The typed value is replaced by the number of dtDataCode rows with this settle ID
                // and item ID; for example, two added codes turn a typed 5 back into 2.
                row["flotQuantity"] = this.dtDataCode.Select(string.Format("fchrSettleID='{0}' AND fchrItemID='{1}'",
                    this.settleID.Replace("'", "''"), Tools.GetStringColumnValue(row["fchrItemID"]).Replace("'", "''"))).Length;
            }
            else if (Tools.GetDblColumnValue(row["flotQuantity"]) < 0)
            {
                // A negative count for any other token is set back to 0.
                row["flotQuantity"] = 0;
            }
            this.CalcMoney(row);
        }

        private void txtGiftTokenCode_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the code box acts like the add button, so codes can be entered one after
            // another without leaving the box.
            if (e.KeyCode == Keys.Enter)
            {
                this.btnAdd.PerformClick();
            }
        }

        /// <summary>
        /// 按券号找到未使用的礼券，记下券号并给对应礼券加一张
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            // The inner text box is read directly and trimmed; an empty code does nothing.
            string code = this.txtGiftTokenCode.TextBox.TextBox.Text.Trim();
            if (code.Length == 0)
            {
                return;
            }
            // A code that is already in dtDataCode is refused, whatever settle style it was added
            // for.
            if (this.dtDataCode.Select("fchrGiftTokenCode='" + code.Replace("'", "''") + "'").Length > 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0145);
                return;
            }
            // Only tokens whose state is 0 or null are found, and only the first match is used.
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrGiftTokenID,fchrItemID FROM GiftToken WITH(NOLOCK) WHERE fchrGiftTokenCode=@fchrGiftTokenCode AND ISNULL(fintState,0)=0",
                new SqlParameter("@fchrGiftTokenCode", code));
            DataRow[] itemRows = null;
            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                itemRows = this.tokenTable.Select("fchrItemID='" + Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrItemID"]).Replace("'", "''") + "'");
            }
            // An unknown or used code, and a token whose item is not one of this style's items in
            // tokenTable, both get the same message.
            if (itemRows == null || itemRows.Length == 0)
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0011);
                return;
            }
            // Each code row gets a new GUID as its detail ID, "1" in fbitSN and an empty
            // fchrFailed.
            DataRow codeRow = this.dtDataCode.NewRow();
            codeRow["fchrGiftTokenID"] = ds.Tables[0].Rows[0]["fchrGiftTokenID"];
            codeRow["fchrItemID"] = ds.Tables[0].Rows[0]["fchrItemID"];
            codeRow["fchrGiftTokenCode"] = code;
            codeRow["fchrSettleID"] = this.settleID;
            codeRow["fchrGatheringVouchGiftTokenDetailID"] = Guid.NewGuid().ToString();
            codeRow["fbitSN"] = "1";
            codeRow["fchrFailed"] = "";
            this.dtDataCode.Rows.Add(codeRow);
            // The matching item gains one token and its money is recomputed; for example, quantity
            // 1 at 20.00 becomes 2 and 40.00. The box is then cleared for the next code.
            itemRows[0]["flotQuantity"] = Tools.GetDblColumnValue(itemRows[0]["flotQuantity"]) + 1;
            this.CalcMoney(itemRows[0]);
            this.txtGiftTokenCode.TextBox.TextBox.Text = "";
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // EndEdit commits a quantity that is still being typed and raises CellEndEdit, so its
            // checks and money update run before the caller reads the result.
            this.dgGiftToken.EndEdit();
            this.DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Cancel, Escape and the close button all end here, so DataGiftToken returns the input
            // table, while dtDataCode still holds any codes added in this dialog.
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
