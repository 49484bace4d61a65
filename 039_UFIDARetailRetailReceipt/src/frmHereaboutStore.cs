using System;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 周边店存：当前商品行的商品在周边门店的库存，联网向总部查询（StoreStocks）。
    /// </summary>
    public class frmHereaboutStore : Form
    {
        private Label lbDisplay;
        private DataGridView dgvStocks;
        private DataGridViewTextBoxColumn fchrOrgCode;
        private DataGridViewTextBoxColumn fchrOrgName;
        private DataGridViewTextBoxColumn fchrStoreCode;
        private DataGridViewTextBoxColumn fchrStoreName;
        private DataGridViewTextBoxColumn flotStocksQuantity;
        private Button btnCancel;
        private FormRetail formRetail;

        public frmHereaboutStore()
        {
            InitializeComponent();
            ApplyUIText();
        }

        /// <summary>
        /// 开单窗口（取当前商品行）
        /// </summary>
        public FormRetail FormRetail
        {
            get { return formRetail; }
            set { formRetail = value; }
        }

        private void frmHereaboutStore_Load(object sender, EventArgs e)
        {
            if (formRetail == null)
            {
                return;
            }
            DataRow row = formRetail.ItemData.Rows[formRetail.RowIndex];
            lbDisplay.Text = string.Format("{0} {1}", Tools.GetStringColumnValue(row["fchrItemCode"]), Tools.GetStringColumnValue(row["fchrItemName"]));
            if (!VIPOnlineOperater.IsConnecttion())
            {
                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                return;
            }
            StringBuilder query = new StringBuilder("<data><Filter>");
            AppendFilter(query, "fchrStoreID", Tools.GetStringSysPara("StoreId"));
            AppendFilter(query, "fchrAccountID", Tools.GetStringSysPara("AccountId"));
            AppendFilter(query, "fchrItemID", Tools.GetStringColumnValue(row["fchrItemID"]));
            AppendFilter(query, "fintQuantityIsZero", "0");
            query.Append("</Filter></data>");
            Cursor = Cursors.WaitCursor;
            try
            {
                string result = new WSOnline().GetResult("StoreStocks", DESCryptoServiceHelper.Encrypt(query.ToString()));
                string error = string.IsNullOrEmpty(result) ? string.Empty : BusinessHelper.HaveError(result);
                if (error.Length > 0)
                {
                    RetailMessageBox.ShowExclamation(error);
                    return;
                }
                DataSet ds = string.IsNullOrEmpty(result) ? null : NetworkUtility.DecodeDataSet(result);
                if (ds != null && ds.Tables.Count > 0)
                {
                    dgvStocks.DataSource = ds.Tables[0];
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[frmHereaboutStore]" + ex);
                RetailMessageBox.ShowExclamation(WSOnlineAgent.ExceptionMsg);
            }
            finally
            {
                Cursor = Cursors.Default;
            }
        }

        private static void AppendFilter(StringBuilder query, string field, string value)
        {
            query.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>",
                field, System.Security.SecurityElement.Escape(value));
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void ApplyUIText()
        {
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_Text;
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_btnCancel_Text;
            this.lbDisplay.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_lbDisplay_Text;
            this.fchrOrgCode.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_fchrOrgCode_HeaderText;
            this.fchrOrgName.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_fchrOrgName_HeaderText;
            this.fchrStoreCode.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_fchrStoreCode_HeaderText;
            this.fchrStoreName.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_fchrStoreName_HeaderText;
            this.flotStocksQuantity.HeaderText = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmHereaboutStore_flotStocksQuantity_HeaderText;
        }

        private void InitializeComponent()
        {
            this.lbDisplay = new Label();
            this.dgvStocks = new DataGridView();
            this.fchrOrgCode = new DataGridViewTextBoxColumn();
            this.fchrOrgName = new DataGridViewTextBoxColumn();
            this.fchrStoreCode = new DataGridViewTextBoxColumn();
            this.fchrStoreName = new DataGridViewTextBoxColumn();
            this.flotStocksQuantity = new DataGridViewTextBoxColumn();
            this.btnCancel = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.dgvStocks)).BeginInit();
            this.SuspendLayout();

            this.lbDisplay.Dock = DockStyle.Top;
            this.lbDisplay.Height = 28;
            this.lbDisplay.TextAlign = ContentAlignment.MiddleLeft;
            this.lbDisplay.Name = "lbDisplay";

            this.fchrOrgCode.DataPropertyName = "fchrOrgCode";
            this.fchrOrgCode.Name = "fchrOrgCode";
            this.fchrOrgName.DataPropertyName = "fchrOrgName";
            this.fchrOrgName.Name = "fchrOrgName";
            this.fchrStoreCode.DataPropertyName = "fchrStoreCode";
            this.fchrStoreCode.Name = "fchrStoreCode";
            this.fchrStoreName.DataPropertyName = "fchrStoreName";
            this.fchrStoreName.Name = "fchrStoreName";
            this.fchrStoreName.Width = 160;
            this.flotStocksQuantity.DataPropertyName = "flotQuantity";
            this.flotStocksQuantity.Name = "flotStocksQuantity";
            this.flotStocksQuantity.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
            this.dgvStocks.AllowUserToAddRows = false;
            this.dgvStocks.AllowUserToDeleteRows = false;
            this.dgvStocks.AutoGenerateColumns = false;
            this.dgvStocks.BackgroundColor = Color.White;
            this.dgvStocks.Columns.AddRange(new DataGridViewColumn[] { fchrOrgCode, fchrOrgName, fchrStoreCode, fchrStoreName, flotStocksQuantity });
            this.dgvStocks.Dock = DockStyle.Fill;
            this.dgvStocks.ReadOnly = true;
            this.dgvStocks.RowHeadersVisible = false;
            this.dgvStocks.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvStocks.Name = "dgvStocks";

            this.btnCancel.Dock = DockStyle.Bottom;
            this.btnCancel.Height = 32;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);

            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(560, 360);
            this.Controls.Add(this.dgvStocks);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lbDisplay);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmHereaboutStore";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Load += new EventHandler(this.frmHereaboutStore_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dgvStocks)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
