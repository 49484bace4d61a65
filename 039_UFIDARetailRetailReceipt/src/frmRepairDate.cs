/*
 * Dialog that lets the user enter a repair (back-dated) bill date and validates it before
 * returning it. The date field starts at Tools.CreateBillDate, which is read again on Load. OK
 * runs three checks: the operating date must be later than the close-off date, the entered date is
 * compared with that default, and BusinessHelper checks it against the original setout date.
 * RepairBillDate is set only when the checks pass and DialogResult is OK; Cancel just closes.
 */
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt {
    /// <summary>
    /// 文件功能描述 : 补扫单设置补扫单日期
    /// </summary>
    public class frmRepairDate : Components.UFormBase
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        private UFIDA.Retail.Components.ExDatePicker txtRepairDate;
        /// <summary>
        /// Holds its default value unless OK succeeded, so callers should check DialogResult first.
        /// </summary>
        private System.DateTime repairBillDate;
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if( components != null )
                    components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.txtRepairDate = new UFIDA.Retail.Components.ExDatePicker();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.txtRepairDate);
            this.MainPanel.Size = new System.Drawing.Size(366, 72);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(312, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(178, 8);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(74, 8);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 100);
            this.BottomPanel.Size = new System.Drawing.Size(374, 57);
            // 
            // txtRepairDate
            // 
            this.txtRepairDate.AutoCaptionWidth = true;
            this.txtRepairDate.AutoTitleWidth = "True";
            this.txtRepairDate.BackColor = System.Drawing.Color.Transparent;
            this.txtRepairDate.Caption = "补单日期";
            this.txtRepairDate.Checked = "True";
            this.txtRepairDate.ColSpan = 1;
            this.txtRepairDate.ControlValue = "2008-10-31 16:01:03";
            this.txtRepairDate.DateFormat = "";
            this.txtRepairDate.EnableControl = "True";
            this.txtRepairDate.Font = new System.Drawing.Font("宋体", 10.5F);
            this.txtRepairDate.ForeColor = System.Drawing.Color.FromArgb(((int) (((byte) (87)))), ((int) (((byte) (86)))), ((int) (((byte) (86)))));
            this.txtRepairDate.Format = "";
            this.txtRepairDate.IsTouchPanelStyle = false;
            this.txtRepairDate.Location = new System.Drawing.Point(8, 28);
            this.txtRepairDate.Name = "txtRepairDate";
            this.txtRepairDate.QueryValue = "2008-10-31 16:01:03";
            this.txtRepairDate.ReturnValueFormat = "";
            this.txtRepairDate.ShowCheckBox = "False";
            this.txtRepairDate.Size = new System.Drawing.Size(350, 21);
            this.txtRepairDate.TabIndex = 22;
            this.txtRepairDate.TextMaxLen = "";
            this.txtRepairDate.ToolTips = "补单日期";
            // 
            // frmRepairDate
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(374, 157);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmRepairDate";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "输入补单日期";
            this.Load += new System.EventHandler(this.frmRepairDate_Load);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// 差异单日期
        /// </summary>
        private DateTime difBillDate = Tools.CreateBillDate();
        
        /// <summary>
        /// 构造
        /// </summary>
        public frmRepairDate()
        {
            InitializeComponent();
            this.ApplyUIText();
            // The date picker is given the date-time format after ApplyUIText, replacing the
            // designer's empty format.
            this.txtRepairDate.Format = SysPara.FormatDateTime();
        }        

        private void btnOK_Click(object sender, EventArgs e)
        {
            // The raw control text is validated; it is parsed to a DateTime only after it passes.
            if (BillDateOrCloseOffDateCompare(this.txtRepairDate.ControlValue))
            {
                repairBillDate = Tools.GetDateTime(this.txtRepairDate.ControlValue);
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
        }
        /// <summary>
        /// 补单日期
        /// </summary>
        public DateTime RepairBillDate 
        {
            get { return repairBillDate; }
        }
       
        /// <summary>
        /// 比较补单日与日结日期大小以及单据同原备单日期
        /// </summary>
        /// <param name="billDate">补单日期</param>
        /// <returns>如果补单日大于日结日且大于等于原备单日期返回true，否者返回false</returns>
        private bool BillDateOrCloseOffDateCompare(string billDate) {
            bool rtflag = false;
            //比较差异单跟日结开始日期大小
            DateTime tmpDate = BusinessHelper.GetOperateDate();
            DateTime curBillDate;
            // Both dates are cut to their date part, so only the day counts. An operating date on
            // the close-off day itself fails, with BD0001.
            curBillDate = Tools.GetDateTime(tmpDate.ToString(SysPara.FormatDate()));
            DateTime dtCloseOffDate = Tools.GetDateTime(SysPara.GetDateTime("CloseOffDate").ToString(SysPara.FormatDate()));
            if (curBillDate.CompareTo(dtCloseOffDate) == 1) {
                rtflag = true;
            } else {
                ItemData.MessageBox("补单", "BD0001", dtCloseOffDate.ToString(SysPara.FormatDate()));
                return rtflag;
            }
            //比较补单日期和差异单日期大小
            curBillDate = Tools.GetDateTime(billDate);
            // Entering a time after the default bill date shows BD0007 with that default.
            if (difBillDate.CompareTo(curBillDate) == -1) {
                rtflag = false;
              
            }
            if (!rtflag) {
                ItemData.MessageBox("补单", "BD0007", this.difBillDate.ToString());
            }

            //比较补单日期和原备货单日期大小
            rtflag = BusinessHelper.BillDateCompareToCheckSetoutDate(billDate, ref dtCloseOffDate);
            if (!rtflag) {
                ItemData.MessageBox("补单", "BD0010", dtCloseOffDate.ToString(SysPara.FormatDateTime()));
            }
            return rtflag;
        }


        private void frmRepairDate_Load(object sender, EventArgs e)
        {
            //差异单日期
            difBillDate = Tools.CreateBillDate();
            // The control text comes from DateTime.ToString with the current culture, not the
            // date-time format set in the constructor.
            this.txtRepairDate.ControlValue = difBillDate.ToString();
            txtRepairDate.Select();
            txtRepairDate.Focus();
        }

        #region UI多语言支持
        /// <summary>
        /// 对界面上的文本控件应用多语言资源
        /// </summary>
        private void ApplyUIText() {
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRepairDate_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRepairDate_btnOK_Text;
            this.txtRepairDate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRepairDate_txtRepairDate_Caption;
            this.txtRepairDate.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRepairDate_txtRepairDate_ToolTips;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmRepairDate_Text;
        }
        #endregion


        private void btnCancel_Click(object sender, EventArgs e)
        {
            // This closes without setting DialogResult, which stays None unless something else
            // sets it.
            this.Close();
        }
    }
}
