/*
 * Lets an operator purge old vouchers and sales targets up to a cutoff time, reset the whole
 * database after an optional backup, and pull item stock balances and open pre-order or
 * credit-sale vouchers from the remote server into the local database. The constructor applies
 * resource texts, disables initialization when a data service is configured, and fills the list
 * box through LoadData. The Load event then unchecks the cutoff picker and hides sections
 * according to store settings. Clearing walks the selected list rows and sends "SalesTarget" to a
 * stored procedure and every other type to SQLDest.ClearDatas. Downloads build an Agent from
 * AppConfig, fetch a DataSet and bulk copy it into local tables.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.DataExchange;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 功能：数据清理与初始化
    /// </summary>
    public class frmDataMgmt : System.Windows.Forms.Form, IDataWindow
    {
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// Result of LoadData. Its first table is the list box data source. It stays null when the
        /// query throws.
        /// </summary>
        DataSet _ds = null;
        private System.Windows.Forms.GroupBox gpClear;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button btn_ClearData;
        private System.Windows.Forms.GroupBox groupBoxInitialize;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button btn_SysInit;
        private System.Windows.Forms.Button btnExit;
        private System.Windows.Forms.ListBox listBoxData;
        private System.Windows.Forms.DateTimePicker dateTimePicker1;
        private System.Windows.Forms.CheckBox checkBoxAutoBackupDatabase;
        private System.Windows.Forms.Button btnDownloadItemStocks;
        private System.Windows.Forms.GroupBox gpPreRetailVouch;
        private System.Windows.Forms.Button btnDownloadPreRetailVouch;
        private System.Windows.Forms.GroupBox gpOweRetailvouch;
        private System.Windows.Forms.Button btnDownloadOweVouch;
        private System.Windows.Forms.Label label2;

        /// <summary>
        /// 构造函数
        /// </summary>
        public frmDataMgmt()
        {
            //
            // Windows 窗体设计器支持所必需的
            //
            InitializeComponent();
            // Runs after InitializeComponent so the resource texts overwrite the designer
            // defaults; in the reverse order the designer texts would remain.
            ApplyUIText();

            //当程序使用数据服务时，不能继续往下执行。
            if (UFIDA.Retail.Common.AppConfig.Instance.UseDataService)
            {
                // Only initialization is blocked here; clearing and the download buttons stay
                // usable.
                this.btn_SysInit.Enabled = false;
            }
            
            //将截止时间的控件设置为当日的最大时间
            this.dateTimePicker1.Value = DateTime.Now.Date.AddDays(1).AddSeconds(-1);
            // The same value is used as MaxDate, so no later day can be picked; Value already sits
            // inside the range, so the order of these two settings is harmless.
            this.dateTimePicker1.MaxDate = DateTime.Now.Date.AddDays(1).AddSeconds(-1);
            // Runs inside the constructor, so any query error or empty-list warning is shown
            // before the form appears.
            LoadData();
        }

        /// <summary>
        /// 清理所有资源
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                // The designer container may be null when no components were added to it.
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            // Called whether or not disposing is true, so the base form always releases its
            // handle.
            base.Dispose( disposing );
        }

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容
		/// </summary>
		private void InitializeComponent()
		{
            this.groupBoxInitialize = new System.Windows.Forms.GroupBox();
            this.btnDownloadItemStocks = new System.Windows.Forms.Button();
            this.checkBoxAutoBackupDatabase = new System.Windows.Forms.CheckBox();
            this.btn_SysInit = new System.Windows.Forms.Button();
            this.label5 = new System.Windows.Forms.Label();
            this.gpClear = new System.Windows.Forms.GroupBox();
            this.label2 = new System.Windows.Forms.Label();
            this.dateTimePicker1 = new System.Windows.Forms.DateTimePicker();
            this.btn_ClearData = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.listBoxData = new System.Windows.Forms.ListBox();
            this.btnExit = new System.Windows.Forms.Button();
            this.gpPreRetailVouch = new System.Windows.Forms.GroupBox();
            this.btnDownloadPreRetailVouch = new System.Windows.Forms.Button();
            this.gpOweRetailvouch = new System.Windows.Forms.GroupBox();
            this.btnDownloadOweVouch = new System.Windows.Forms.Button();
            this.groupBoxInitialize.SuspendLayout();
            this.gpClear.SuspendLayout();
            this.gpPreRetailVouch.SuspendLayout();
            this.gpOweRetailvouch.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxInitialize
            // 
            this.groupBoxInitialize.Controls.Add(this.btnDownloadItemStocks);
            this.groupBoxInitialize.Controls.Add(this.checkBoxAutoBackupDatabase);
            this.groupBoxInitialize.Controls.Add(this.btn_SysInit);
            this.groupBoxInitialize.Controls.Add(this.label5);
            this.groupBoxInitialize.Dock = System.Windows.Forms.DockStyle.Top;
            this.groupBoxInitialize.Location = new System.Drawing.Point(4, 360);
            this.groupBoxInitialize.Name = "groupBoxInitialize";
            this.groupBoxInitialize.Size = new System.Drawing.Size(428, 127);
            this.groupBoxInitialize.TabIndex = 1;
            this.groupBoxInitialize.TabStop = false;
            this.groupBoxInitialize.Text = "系统初始化";
            // 
            // btnDownloadItemStocks
            // 
            this.btnDownloadItemStocks.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnDownloadItemStocks.Location = new System.Drawing.Point(178, 88);
            this.btnDownloadItemStocks.Name = "btnDownloadItemStocks";
            this.btnDownloadItemStocks.Size = new System.Drawing.Size(120, 28);
            this.btnDownloadItemStocks.TabIndex = 3;
            this.btnDownloadItemStocks.Text = "下载店存余额(&R)";
            this.btnDownloadItemStocks.Visible = false;
            this.btnDownloadItemStocks.Click += new System.EventHandler(this.btnDownloadItemStocks_Click);
            // 
            // checkBoxAutoBackupDatabase
            // 
            this.checkBoxAutoBackupDatabase.AutoSize = true;
            this.checkBoxAutoBackupDatabase.Checked = true;
            this.checkBoxAutoBackupDatabase.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxAutoBackupDatabase.Location = new System.Drawing.Point(18, 95);
            this.checkBoxAutoBackupDatabase.Name = "checkBoxAutoBackupDatabase";
            this.checkBoxAutoBackupDatabase.Size = new System.Drawing.Size(132, 16);
            this.checkBoxAutoBackupDatabase.TabIndex = 2;
            this.checkBoxAutoBackupDatabase.Text = "初始化前备份数据库";
            this.checkBoxAutoBackupDatabase.UseVisualStyleBackColor = true;
            // 
            // btn_SysInit
            // 
            this.btn_SysInit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_SysInit.Location = new System.Drawing.Point(304, 88);
            this.btn_SysInit.Name = "btn_SysInit";
            this.btn_SysInit.Size = new System.Drawing.Size(114, 28);
            this.btn_SysInit.TabIndex = 1;
            this.btn_SysInit.Text = "初始化(&I)";
            this.btn_SysInit.Click += new System.EventHandler(this.btn_SysInit_Click);
            // 
            // label5
            // 
            this.label5.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label5.Location = new System.Drawing.Point(16, 24);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(402, 61);
            this.label5.TabIndex = 0;
            this.label5.Text = "系统初始化操作将系统恢复到安装时的状态。此操作将清除所有自安装起的全部数据更改。" +
                "此操作不可恢复，请慎重使用。";
            // 
            // gpClear
            // 
            this.gpClear.Controls.Add(this.label2);
            this.gpClear.Controls.Add(this.dateTimePicker1);
            this.gpClear.Controls.Add(this.btn_ClearData);
            this.gpClear.Controls.Add(this.label4);
            this.gpClear.Controls.Add(this.listBoxData);
            this.gpClear.Dock = System.Windows.Forms.DockStyle.Top;
            this.gpClear.Location = new System.Drawing.Point(4, 4);
            this.gpClear.Name = "gpClear";
            this.gpClear.Size = new System.Drawing.Size(428, 236);
            this.gpClear.TabIndex = 0;
            this.gpClear.TabStop = false;
            this.gpClear.Text = "数据清理";
            // 
            // label2
            // 
            this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.label2.Location = new System.Drawing.Point(6, 203);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(128, 16);
            this.label2.TabIndex = 4;
            this.label2.Text = "使用截止时间:";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // dateTimePicker1
            // 
            this.dateTimePicker1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.dateTimePicker1.CustomFormat = "yyyy-MM-dd HH:mm";
            this.dateTimePicker1.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dateTimePicker1.Location = new System.Drawing.Point(140, 198);
            this.dateTimePicker1.Name = "dateTimePicker1";
            this.dateTimePicker1.ShowCheckBox = true;
            this.dateTimePicker1.ShowUpDown = true;
            this.dateTimePicker1.Size = new System.Drawing.Size(160, 21);
            this.dateTimePicker1.TabIndex = 3;
            this.dateTimePicker1.Value = new System.DateTime(2010, 5, 25, 0, 0, 0, 0);
            // 
            // btn_ClearData
            // 
            this.btn_ClearData.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btn_ClearData.Location = new System.Drawing.Point(306, 194);
            this.btn_ClearData.Name = "btn_ClearData";
            this.btn_ClearData.Size = new System.Drawing.Size(112, 28);
            this.btn_ClearData.TabIndex = 1;
            this.btn_ClearData.Text = "开始清理(&D)";
            this.btn_ClearData.Click += new System.EventHandler(this.btn_ClearData_Click);
            // 
            // label4
            // 
            this.label4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label4.Location = new System.Drawing.Point(16, 27);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(402, 30);
            this.label4.TabIndex = 0;
            this.label4.Text = "数据清理将自动清除选定单据中的过时的数据。清除的数据不可恢复。";
            // 
            // listBoxData
            // 
            this.listBoxData.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.listBoxData.ItemHeight = 12;
            this.listBoxData.Location = new System.Drawing.Point(16, 68);
            this.listBoxData.Name = "listBoxData";
            this.listBoxData.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple;
            this.listBoxData.Size = new System.Drawing.Size(402, 112);
            this.listBoxData.TabIndex = 2;
            // 
            // btnExit
            // 
            this.btnExit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnExit.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnExit.Location = new System.Drawing.Point(325, 493);
            this.btnExit.Name = "btnExit";
            this.btnExit.Size = new System.Drawing.Size(97, 28);
            this.btnExit.TabIndex = 2;
            this.btnExit.Text = "关闭(&C)";
            // 
            // gpPreRetailVouch
            // 
            this.gpPreRetailVouch.Controls.Add(this.btnDownloadPreRetailVouch);
            this.gpPreRetailVouch.Dock = System.Windows.Forms.DockStyle.Top;
            this.gpPreRetailVouch.Location = new System.Drawing.Point(4, 240);
            this.gpPreRetailVouch.Name = "gpPreRetailVouch";
            this.gpPreRetailVouch.Size = new System.Drawing.Size(428, 60);
            this.gpPreRetailVouch.TabIndex = 3;
            this.gpPreRetailVouch.TabStop = false;
            this.gpPreRetailVouch.Text = "预订单据下载";
            // 
            // btnDownloadPreRetailVouch
            // 
            this.btnDownloadPreRetailVouch.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnDownloadPreRetailVouch.Location = new System.Drawing.Point(6, 26);
            this.btnDownloadPreRetailVouch.Name = "btnDownloadPreRetailVouch";
            this.btnDownloadPreRetailVouch.Size = new System.Drawing.Size(412, 28);
            this.btnDownloadPreRetailVouch.TabIndex = 4;
            this.btnDownloadPreRetailVouch.Text = "下载预订未交货单据(&P)";
            this.btnDownloadPreRetailVouch.Click += new System.EventHandler(this.btnDownloadPreRetailVouch_Click);
            // 
            // gpOweRetailvouch
            // 
            this.gpOweRetailvouch.Controls.Add(this.btnDownloadOweVouch);
            this.gpOweRetailvouch.Dock = System.Windows.Forms.DockStyle.Top;
            this.gpOweRetailvouch.Location = new System.Drawing.Point(4, 300);
            this.gpOweRetailvouch.Name = "gpOweRetailvouch";
            this.gpOweRetailvouch.Size = new System.Drawing.Size(428, 60);
            this.gpOweRetailvouch.TabIndex = 3;
            this.gpOweRetailvouch.TabStop = false;
            this.gpOweRetailvouch.Text = "未收款完毕的赊销单据下载";
            // 
            // btnDownloadOweVouch
            // 
            this.btnDownloadOweVouch.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnDownloadOweVouch.Location = new System.Drawing.Point(6, 26);
            this.btnDownloadOweVouch.Name = "btnDownloadOweVouch";
            this.btnDownloadOweVouch.Size = new System.Drawing.Size(412, 28);
            this.btnDownloadOweVouch.TabIndex = 5;
            this.btnDownloadOweVouch.Text = "下载未收款完毕赊销单据(&Q)";
            this.btnDownloadOweVouch.Click += new System.EventHandler(this.btnDownloadOweVouch_Click);
            // 
            // frmDataMgmt
            // 
            this.AcceptButton = this.btnExit;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(436, 528);
            this.Controls.Add(this.groupBoxInitialize);
            this.Controls.Add(this.gpOweRetailvouch);
            this.Controls.Add(this.gpPreRetailVouch);
            this.Controls.Add(this.btnExit);
            this.Controls.Add(this.gpClear);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmDataMgmt";
            this.Padding = new System.Windows.Forms.Padding(4);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "数据清理及初始化";
            this.Load += new System.EventHandler(this.frmDataMgmt_Load);
            this.groupBoxInitialize.ResumeLayout(false);
            this.groupBoxInitialize.PerformLayout();
            this.gpClear.ResumeLayout(false);
            this.gpPreRetailVouch.ResumeLayout(false);
            this.gpOweRetailvouch.ResumeLayout(false);
            this.ResumeLayout(false);
        }
		#endregion

        #region IDataWindow 成员

        /// <summary>
        /// Window title exposed to the IDataWindow host, taken from a resource string.
        /// </summary>
        public string Title
        {
            get { return UFIDA_Retail_Management.RES_STR_INFO_0097; }
        }

        public bool CanClose()
        {
            // Always true, so the host may close this window without asking it first.
            return true;
        }

        public string Description
        {
            get
            { 
               // No description is supplied to the host.
               return null;
            }
        }

        public Icon WindowIcon
        {
            get
            {
                // Uses the form's own icon as the window icon.
                return this.Icon;
            }
        }

        #endregion

        /// <summary>
        /// 加载数据
        /// </summary>
        private void LoadData()
        {
            // Lists only voucher types flagged fbitDatasClear=1, in fintClearOrder order. Column
            // 0, fchrVoucherName, is what the clear loop reads as the type key.
            string sqlQuery="select fchrVoucherName,fchrVoucherDecription from viewVoucherset where fbitDatasClear=1 order by fintClearOrder";
            string strConn = null;
            try
            {
                // Connection string comes from the "SysConn" system parameter.
                strConn = Tools.GetStringSysPara("SysConn");
                _ds = SqlAccess.ExecuteDataset(strConn, CommandType.Text, sqlQuery);
            }
            catch (Exception ex)
            {
                // On failure the error is logged and shown, but execution continues; _ds is still
                // null, so the warning below also appears.
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0020);
            }

            // With no rows the list stays unbound, and the SalesTarget entry is not added either.
            if (_ds == null || _ds.Tables.Count <= 0 || _ds.Tables[0].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0021);
                return;
            }

            //添加销售指标
            DataTable dt = _ds.Tables[0];
            // Adds a synthetic entry after the queried rows. Its name "SalesTarget" is the key
            // btn_ClearData_Click checks to route to ClearSalesTarget instead of SQLDest.
            DataRow dr = dt.NewRow();
            dr["fchrVoucherDecription"] = UFIDA_Retail_Management.RES_STR_INFO_0113;
            dr["fchrVoucherName"] = "SalesTarget";
            dt.Rows.Add(dr);
            
            // Binding the table makes each list item a DataRowView, which the clear loop casts to.
            listBoxData.DataSource = dt;

            // The description is shown to the user while the voucher name is the key used for
            // clearing.
            listBoxData.DisplayMember = "fchrVoucherDecription";
            listBoxData.ValueMember = "fchrVoucherName";
        }

        /// <summary>
        /// 开始清理数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btn_ClearData_Click(object sender, System.EventArgs e)
        {
            // Also reached when LoadData left the list unbound.
            if (listBoxData.SelectedItems.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0021);
                return;
            }

            // The user must answer OK; any other answer cancels without touching data.
            if (DialogResult.OK != RetailMessageBox.ShowConfirm(UFIDA_Retail_Management.RES_STR_INFO_0022))
            {
                return;
            }

            // Lets the closed confirmation dialog repaint away before the long-running clear
            // begins.
            Application.DoEvents();//刷新界面

            // Retention period in days. A negative value falls back to 60; zero is kept and gives
            // a cutoff at the end of today.
            int deadlineDays = Tools.GetIntSysPara("VoucherSaveDays");
            if (deadlineDays < 0)
            {
                deadlineDays = 60;
            }

            DateTime dtmEnd;
            // Load unchecks the picker, so the retention period applies unless the user ticks it.
            if (this.dateTimePicker1.Checked)
            {
                dtmEnd = this.dateTimePicker1.Value;
            }
            else
            {
                // With 60 days, midnight today minus 60 days plus one day minus one second gives
                // 23:59:59 on the day 60 days ago, so that whole day is included.
                dtmEnd = DateTime.Now.Date.AddDays(deadlineDays * -1).AddDays(1).AddSeconds(-1);
            }

            CursorHelper.SetCursorWaiting();
            // Each selected item is a DataRowView; drv[0] is fchrVoucherName.
            foreach (DataRowView drv in listBoxData.SelectedItems)
            {
                string dataID = drv[0] as string;
                // An empty type name stops the whole run; types already processed earlier in this
                // loop stay cleared.
                if (dataID == null || (dataID.Length == 0))
                {
                    CursorHelper.RestoreCursor();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0023);
                    return;
                }

                // The first exception ends the loop after logging and an error message; the
                // remaining selected types are not processed.
                try
                {
                    if (dataID == "SalesTarget")
                    {
                        ClearSalesTarget(dtmEnd);
                    }
                    else
                    {
                        ClearVoucher(dataID, dtmEnd);
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    CursorHelper.RestoreCursor();
                    RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0024);
                    return;
                }
            }

            // Reached only when every selected type finished without throwing.
            RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0025);
            CursorHelper.RestoreCursor();
        }
        /// <summary>
        /// 清除销售指标
        /// </summary>
        private void ClearSalesTarget(DateTime dtmEnd)
        {
            // The cutoff is formatted as yyyy-MM-dd HH:mm:ss inside the exec text. The statement
            // runs on SysPara.ConnectionString rather than the SysConn parameter.
            string sql = string.Format("exec procSalesTargetClear @EndDate= '{0}'", dtmEnd.ToString("yyyy-MM-dd HH:mm:ss"));
            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
        }
        /// <summary>
        /// 清除单据
        /// </summary>
        /// <param name="dataID">单据类型</param>
        /// <param name="dtmEnd">截止日期</param>
        private void ClearVoucher(string dataID, DateTime dtmEnd)
        {
            // SQLDest reports problems through this ref string instead of throwing.
            string msg = null;
            string strConn = Tools.GetStringSysPara("SysConn");
            SQLDest dest = new SQLDest(strConn);
            dest.ClearDatas(dataID, dtmEnd, ref msg);
            // A non-empty message is only shown as a warning; the caller's loop continues with the
            // next type.
            if (msg != null && msg.Length > 0)
            {
                RetailMessageBox.ShowWarning(msg);
            }
        }


        /// <summary>
        /// 系统初始化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btn_SysInit_Click(object sender, System.EventArgs e)
        {
            // Two confirmations surround the backup: this one before backing up, and the second
            // after a successful backup and before anything is cleared.
            if (DialogResult.OK != RetailMessageBox.ShowConfirm(UFIDA_Retail_Management.RES_STR_INFO_0026))
            {
                return;
            }
            // Returns true at once when the backup checkbox is unchecked.
            bool successBackup = BackupDatabase();
            if (!successBackup)
            {
                // A failed backup aborts before any data is cleared.
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0027);
                return;
            }

            if (DialogResult.OK != RetailMessageBox.ShowConfirm(UFIDA_Retail_Management.RES_STR_INFO_0028))
            {
                return;
            }

            // ClearData reports its own errors and returns nothing, so the restart below runs
            // whatever the outcome.
            ClearData();

            // Only an owner implementing IMainWindow is restarted; without one the form simply
            // stays open.
            if (this.Owner != null && this.Owner is IMainWindow)
            {
                (this.Owner as IMainWindow).Restart();
            }
        }

        /// <summary>
        /// Clears all data through SQLDest.ClearData, then writes DataStatus "0" and
        /// LastSysInitDateTime. bSuccess ends true only if both setting updates succeed, and only
        /// then is the completion message shown.
        /// </summary>
        private void ClearData()
        {
            CursorHelper.SetCursorWaiting();
            // Stays false if anything throws, which suppresses the success message in finally.
            bool bSuccess = false;
            string errorInformation = null;
            try
            {
                string strConn = Tools.GetStringSysPara("SysConn");
                SQLDest dest = new SQLDest(strConn);
                dest.ClearData();
                if (errorInformation == null || errorInformation.Length <= 0)
                {
                    // LastSysInitDateTime is written only after DataStatus was updated
                    // successfully.
                    bSuccess = Tools.UpdateSetting("DataStatus", "0");
                    if (bSuccess)    //最后一次初始化时间
                    {
                        // DateTime.ToString() uses the current culture format.
                        bSuccess = Tools.UpdateSetting("LastSysInitDateTime", DateTime.Now.ToString());
                    }
                }
                else
                {
                    throw new Exception(errorInformation);
                }
            }
            catch (Exception ex)
            {
                // Exceptions from clearing or from the setting updates are logged and reported
                // here; bSuccess remains false.
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0029);
            }
            finally
            {
                // The cursor is restored before the success box so the box is not shown with a
                // wait cursor.
                CursorHelper.RestoreCursor();
                if (bSuccess)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0030);
                }
            }

            // The cursor is restored a second time after finally has run.
            CursorHelper.RestoreCursor();
        }

        /// <summary>
        /// 初始化数据之前的数据备份处理
        /// 成功则返回True 
        /// 失败则返回False
        /// </summary>
        /// <returns></returns>
        private bool BackupDatabase()
        {
            //如果没有选择初始化前自动备份数据库，直接返回true，不进行任何操作，备份成功
            if (!this.checkBoxAutoBackupDatabase.Checked)
            {
                // With no backup requested, this counts as success and initialization may proceed.
                return true;
            }

            // The manager's boolean result passes straight through; false makes btn_SysInit_Click
            // abort.
            DatabaseBackupManager backupManager = new DatabaseBackupManager();
            //备份到指定的文件夹中
            bool sucessBackupup = backupManager.BackupDatabase(true);
            return sucessBackupup;
        }

        private void frmDataMgmt_Load(object sender, EventArgs e)
        {
            // Resets the cutoff to the end of today and unchecks it, so by default clearing uses
            // VoucherSaveDays rather than the picker.
            this.dateTimePicker1.Value = DateTime.Now.Date.AddDays(1).AddSeconds(-1);
            this.dateTimePicker1.Checked = false;

            if (!SysPara.IsPreSale())
            {
                // Hides the pre-order download group when pre-sale is off; the 60-pixel
                // adjustments match the height of each download group.
                gpPreRetailVouch.Visible = false;
                this.groupBoxInitialize.Top -= 60;
                this.Height -= 60;
            }
            if (!SysPara.GetBoolean("IsOweSale"))
            {
                // Hides the credit-sale download group and shrinks the form by that group's
                // height.
                gpOweRetailvouch.Visible = false;
                this.Height -= 60;
            }
            if (SysPara.IsOwnedStore())
            {
                // For owned stores the stock download is hidden and the initialization button
                // takes the clear button's horizontal position.
                btnDownloadItemStocks.Visible = false;
                this.btn_SysInit.Left = this.btn_ClearData.Left;
            }
        }

        private void btnDownloadItemStocks_Click(object sender, EventArgs e)
        {
            // A store id is required because the remote stock request is made per store.
            string StoreId = Tools.GetStringSysPara("StoreId");
            if (string.IsNullOrEmpty(StoreId))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0031);
                return;
            }
            // Downloads only into an empty ItemStocks table; a single existing row blocks the
            // download.
            string sql = "SELECT COUNT(1) FROM ItemStocks WITH(NOLOCK)";
            // COUNT returns an int, so the direct cast matches the scalar type.
            int count = (int)SqlAccess.ExecuteScalar(SysPara.GetString("SysConn"), CommandType.Text, sql);
            if (count > 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0032);
                return;
            }
            // Only a Yes answer proceeds; any other answer does nothing.
            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(UFIDA_Retail_Management.RES_STR_INFO_0033))
            {
                this.Cursor = Cursors.WaitCursor;
                Agent agent = GetAgent();
                string msg = string.Empty;
                // The agent reports errors through msg; an empty result is turned into a message
                // below, so the copy runs only with data and no error.
                DataSet ds = agent.GetBackItemStocks(StoreId, ref msg);
                if (string.IsNullOrEmpty(msg))
                {
                    if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                    {
                        msg = UFIDA_Retail_Management.RES_STR_INFO_0034;
                    }
                }
                if (string.IsNullOrEmpty(msg))
                {
                    try
                    {
                        // Bulk copies with no transaction; any exception text becomes the warning
                        // shown below.
                        SqlAccess.ExecuteSqlBulkCopy(null, SysPara.GetString("SysConn"), ds);
                    }
                    catch (Exception exc)
                    {
                        msg = exc.Message;
                    }
                }
                // The cursor is restored before any message box appears.
                this.Cursor = Cursors.Default;
                if (!string.IsNullOrEmpty(msg))
                {
                    RetailMessageBox.ShowWarning(msg);
                    return;
                }
                // Reports the number of rows in the first downloaded table.
                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_Management.RES_STR_INFO_0035, ds.Tables[0].Rows.Count.ToString()));
            }
        }

        /// <summary>
        /// Builds the remote Agent from AppConfig. Proxy settings are copied only when
        /// NetworkCredentialEnabled is true; otherwise they keep the Agent's own values.
        /// </summary>
        private Agent GetAgent()
        {
            Agent p = new Agent();
            AppConfig config = AppConfig.Instance;
            p.RemoteHost = config.RemoteServer;
            p.RegKey = config.RegKey;
            p.ID = config.UserId;
            if (config.NetworkCredentialEnabled)
            {
                p.EnableProxy = config.NetworkCredentialEnabled;
                p.ProxyDomain = config.NetworkCredentialDomain;
                p.ProxyUser = config.NetworkCredentialUserName;
                p.ProxyPwd = config.NetworkCredentialPassword;
            }
            return p;
        }

        /// <summary>
        /// 检查记录是否已存在
        /// </summary>
        /// <param name="row">数据行</param>
        /// <param name="tableName">表名</param>
        /// <param name="strKeyField">主键字段</param>
        /// <param name="tran">事务</param>
        /// <returns>存在,返回true;不存在返回false</returns>
        private bool IsExistsRow(DataRow row, string tableName, string strKeyField, IDbTransaction tran)
        {
            //先检查是否存在
            string field=string.Format(" {0}='{1}' ",strKeyField, Convert.ToString(row[strKeyField]).Replace("'", "''"));
            // Builds "key='value'" with single quotes doubled. Runs inside the caller's
            // transaction so the check sees rows on the same connection.
            string strQuery = string.Format("SELECT 1 FROM {0} WITH(NOLOCK) WHERE {1}",tableName,field);
            object val = SqlAccess.ExecuteScalar(tran, CommandType.Text, strQuery);
            // No row yields a null scalar, meaning absent; any returned value means the key
            // already exists.
            if (val == null)
            {
                return false;
            }
            return true;
        }

        private void btnDownloadPreRetailVouch_Click(object sender, EventArgs e)
        {
            // The type string selects both the remote query and the messages in
            // DownloadRetailVouch.
            DownloadRetailVouch("PRERETAILVOUCH");
        }

        private void btnDownloadOweVouch_Click(object sender, EventArgs e)
        {
            // Same path as pre-orders, only with the credit-sale type.
            DownloadRetailVouch("OWERETAILVOUCH");
        }

        /// <summary>
        /// vouchType 预订单|赊欠单
        /// </summary>
        /// <returns></returns>
        private void DownloadRetailVouch(string vouchType)
        {
            // Collects the fchrCode values of inserted header rows, comma-joined, for the final
            // message.
            string ids = "";
            string storeId = Tools.GetStringSysPara("StoreId");
            string accountId = Tools.GetStringSysPara("AccountId");
            string sql = "";
            // Without a store id the method warns for the two known types; any other type returns
            // silently.
            if (string.IsNullOrEmpty(storeId))
            {
                if(vouchType.ToUpper() == "PRERETAILVOUCH")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0036);
                    return;
                }
                else if (vouchType.ToUpper() == "OWERETAILVOUCH")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0037);
                }
                return;
            }

            string tip = string.Empty;
            // Any other type leaves the question text empty.
            if (vouchType.ToUpper() == "PRERETAILVOUCH")
            {
                tip = UFIDA_Retail_Management.RES_STR_INFO_0098;
            }
            else if (vouchType.ToUpper() == "OWERETAILVOUCH")
            {
                tip = UFIDA_Retail_Management.RES_STR_INFO_0099;
            }
            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(tip))
            {
                this.Cursor = Cursors.WaitCursor;
                Agent agent = GetAgent();
                string msg = string.Empty;
                IDbTransaction tran = null;
                DataSet ds = new DataSet();
                // Errors from the remote call land in msg; a null or empty result is handled by
                // the checks below.
                DataSet dsBack = agent.GetBackRetailVouch(accountId, storeId, vouchType, ref msg);

                // The 1=2 filter returns no rows, only the local column layout of the header and
                // detail tables, so the remote data is reshaped to local columns.
                sql = "SELECT * FROM RetailVouch WITH(NOLOCK) where 1=2;"
                             + "SELECT * FROM RetailVouchDetail WITH(NOLOCK) where 1=2";
                ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
                // Renamed so the lookup by remote table name below finds the matching local table.
                ds.Tables[0].TableName = "RETAILVOUCH";
                ds.Tables[1].TableName = "RETAILVOUCHDETAIL";
                if (dsBack != null && dsBack.Tables.Count > 0)
                {
                    foreach (DataTable sourceTable in dsBack.Tables)
                    {
                        DataTable targetTable = ds.Tables[sourceTable.TableName];
                        if (targetTable != null)
                        {
                            // MissingSchemaAction.Ignore drops remote columns the local table
                            // lacks; remote tables with no local counterpart are skipped.
                            targetTable.Merge(sourceTable, true, MissingSchemaAction.Ignore);
                        }
                    }
                    // Marks all merged rows as unchanged.
                    ds.AcceptChanges();
                }

                if (string.IsNullOrEmpty(msg))
                {
                    // With no header rows, a type-specific message stops the insert even if detail
                    // rows exist.
                    if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                    {
                        if (vouchType.ToUpper() == "PRERETAILVOUCH")
                        {
                            msg = UFIDA_Retail_Management.RES_STR_INFO_0038;
                        }
                        else if (vouchType.ToUpper() == "OWERETAILVOUCH")
                        {
                            msg = UFIDA_Retail_Management.RES_STR_INFO_0039;
                        }
                    }
                }
                if (string.IsNullOrEmpty(msg))
                {
                    try
                    {
                        using (SqlConnection con = new SqlConnection(SysPara.GetString("SysConn")))
                        {
                            try
                            {
                                // The connection is opened and the transaction begun inside the
                                // inner try, so failures here are rolled back and reported like
                                // copy errors.
                                SqlAccess.Open(con);
                                tran = SqlAccess.BeginTransaction(con);
                                
                                foreach (DataTable dt in ds.Tables)
                                {
                                    // The key column is chosen by table name: RETAILVOUCH uses
                                    // fchrRetailVouchID and any other table
                                    // fchrRetailVouchDetailID.
                                    string tableName = dt.TableName;
                                    //判断主键
                                    string primaryKey = (tableName.ToUpper() == "RETAILVOUCH") ? "fchrRetailVouchID" : "fchrRetailVouchDetailID";
                                    //先移除本地已存在的记录
                                    for (int i = dt.Rows.Count; i > 0; i--)
                                    {
                                        // Walking from the last row down keeps the indexes of
                                        // unchecked rows stable while rows are removed.
                                        DataRow row = dt.Rows[i - 1];
                                        // Each row costs one existence query inside the
                                        // transaction.
                                        if (IsExistsRow(row, tableName, primaryKey, tran))
                                        {
                                            dt.Rows.Remove(row);
                                        }
                                    }
                                }
                                
                                //上传
                                if (ds.Tables[0].Rows.Count > 0)
                                {
                                    // Copies only when header rows remain; if every header already
                                    // exists locally, new detail rows are not copied and ids stays
                                    // empty.
                                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.GetString("SysConn"), ds);
                                    //单号
                                    string[] strTemp = new string[ds.Tables[0].Rows.Count];
                                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                                    {
                                        // The voucher codes shown to the user come from the header
                                        // rows actually copied.
                                        strTemp[i] = ds.Tables[0].Rows[i]["fchrCode"].ToString();
                                    }
                                    ids = string.Join(",", strTemp);
                                }
                            }
                            catch (Exception exc)
                            {
                                // After rolling back, tran is set to null so finally does not try
                                // to commit.
                                if (tran != null)
                                {
                                    tran.Rollback();
                                    tran.Dispose(); tran = null;
                                }
                                msg = exc.Message;
                            }
                            finally
                            {
                                // Reached with a live transaction only when no exception occurred,
                                // so the copy is committed here.
                                if (tran != null)
                                {
                                    tran.Commit();
                                    tran.Dispose(); tran = null;
                                }
                                // The merged DataSet is released whether or not the copy
                                // succeeded.
                                ds.Dispose();
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        // Catches failures outside the inner try, such as building the connection
                        // or committing.
                        msg = exc.Message;
                    }
                }
                this.Cursor = Cursors.Default;
                if (!string.IsNullOrEmpty(msg))
                {
                    RetailMessageBox.ShowWarning(msg);
                    return;
                }
                // Empty ids means no new header row was inserted.
                if (string.IsNullOrEmpty(ids))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0040);
                    return;
                }
                // Lists the codes of the inserted vouchers.
                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_Management.RES_STR_INFO_0041, ids));
            }
        }

        #region 多国语处理

        /// <summary>
        /// 应用UI文字设置
        /// </summary>
        private void ApplyUIText()
        {
            // Replaces each designer caption with its resource string so the form follows the
            // configured language.
            this.groupBoxInitialize.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_groupBoxInitialize_Text;
            this.btnDownloadItemStocks.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btnDownloadItemStocks_Text;
            this.checkBoxAutoBackupDatabase.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_checkBoxAutoBackupDatabase_Text;
            this.btn_SysInit.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btn_SysInit_Text;
            this.label5.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_label5_Text;
            this.gpClear.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_gpClear_Text;
            this.label2.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_label2_Text;
            this.btn_ClearData.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btn_ClearData_Text;
            this.label4.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_label4_Text;
            this.btnExit.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btnExit_Text;
            this.gpPreRetailVouch.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_gpPreRetailVouch_Text;
            this.btnDownloadPreRetailVouch.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btnDownloadPreRetailVouch_Text;
            this.gpOweRetailvouch.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_gpOweRetailvouch_Text;
            this.btnDownloadOweVouch.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_btnDownloadOweVouch_Text;
            // The form caption is set last, together with the control texts above.
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmDataMgmt_Text;
        }
        #endregion
    }
}
