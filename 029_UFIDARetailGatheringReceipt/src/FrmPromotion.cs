/*
 * Read-only dialog describing one stored-value recharge promotion. The constructor takes the
 * promotion's ID, code, name and title, prints the code, name and title after their resource
 * captions, and loads that promotion's tier rows from RechargePloyDetail into the grid. OK is
 * hidden, so the close button, Cancel and Esc are the only exits and all end with
 * DialogResult.Cancel.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Promotion
{
    /// <summary>
    /// 储值卡充值活动的说明：活动编号、名称、标题和各档规则（充值金额区间、赠送金额、赠品张数）
    /// </summary>
    public class FrmPromotion : UFormBase
    {
        private System.ComponentModel.IContainer components = null;
        private Label label1;
        private Label label2;
        private Label label3;
        private DataGridView dgDetail;
        /// <summary>
        /// The columns bind by DataPropertyName to the query's column names with
        /// AutoGenerateColumns off, so a column renamed in the SELECT without changing its
        /// DataPropertyName shows blank.
        /// </summary>
        private DataGridViewTextBoxColumn Column_MinMoney;
        private DataGridViewTextBoxColumn Column_MaxMoney;
        private DataGridViewTextBoxColumn Column_GiveMoney;
        private DataGridViewTextBoxColumn Column_GiveNumber;
        private DataGridViewTextBoxColumn Column_DetailMoney;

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
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.dgDetail = new System.Windows.Forms.DataGridView();
            this.Column_MinMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column_MaxMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column_GiveMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column_GiveNumber = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Column_DetailMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.dgDetail)).BeginInit();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.label1);
            this.MainPanel.Controls.Add(this.label2);
            this.MainPanel.Controls.Add(this.label3);
            this.MainPanel.Controls.Add(this.dgDetail);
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
            this.btnOK.Visible = false;
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 358);
            this.BottomPanel.Size = new System.Drawing.Size(606, 57);
            // 
            // labels
            // 
            this.label1.Location = new System.Drawing.Point(10, 10);
            this.label1.Size = new System.Drawing.Size(578, 24);
            this.label2.Location = new System.Drawing.Point(10, 38);
            this.label2.Size = new System.Drawing.Size(578, 24);
            this.label3.Location = new System.Drawing.Point(10, 66);
            this.label3.Size = new System.Drawing.Size(578, 24);
            // 
            // dgDetail
            // 
            this.dgDetail.AllowUserToAddRows = false;
            this.dgDetail.AllowUserToDeleteRows = false;
            this.dgDetail.AutoGenerateColumns = false;
            this.dgDetail.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgDetail.BackgroundColor = System.Drawing.Color.White;
            this.dgDetail.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Column_MinMoney,
            this.Column_MaxMoney,
            this.Column_GiveMoney,
            this.Column_GiveNumber,
            this.Column_DetailMoney});
            this.dgDetail.Location = new System.Drawing.Point(10, 96);
            this.dgDetail.Name = "dgDetail";
            this.dgDetail.ReadOnly = true;
            this.dgDetail.RowHeadersVisible = false;
            this.dgDetail.Size = new System.Drawing.Size(578, 224);
            this.Column_MinMoney.DataPropertyName = "flotMinMoney";
            this.Column_MaxMoney.DataPropertyName = "flotMaxMoney";
            this.Column_GiveMoney.DataPropertyName = "flotGiveMoney";
            this.Column_GiveNumber.DataPropertyName = "fintGiveNumber";
            this.Column_DetailMoney.DataPropertyName = "flotDetailMoney";
            // 
            // FrmPromotion
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(606, 415);
            this.Name = "FrmPromotion";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            ((System.ComponentModel.ISupportInitialize)(this.dgDetail)).EndInit();
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        public FrmPromotion(string rechargePloyID, string rechargeCode, string rechargeName, string rechargeTitle)
        {
            this.InitializeComponent();
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Text;
            this.btnCancel.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_btnCancel_Text;
            // The captions are prefixes and the values are appended as given, so an empty or null
            // code shows the caption alone.
            this.label1.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_label1_Text + rechargeCode;
            this.label2.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_label2_Text + rechargeName;
            this.label3.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_label3_Text + rechargeTitle;
            this.Column_MinMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Column_MinMoney_HeaderText;
            this.Column_MaxMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Column_MaxMoney_HeaderText;
            this.Column_GiveMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Column_GiveMoney_HeaderText;
            this.Column_GiveNumber.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Column_GiveNumber_HeaderText;
            this.Column_DetailMoney.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FrmPromotion_Column_DetailMoney_HeaderText;
            // The promotion ID goes in as a parameter; ORDER BY flotMinMoney lists tiers from the
            // smallest recharge amount up, e.g. a tier from 100 before one from 500.
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT flotMinMoney,flotMaxMoney,flotGiveMoney,fintGiveNumber,flotDetailMoney FROM RechargePloyDetail WITH(NOLOCK) WHERE fchrRechargePloyID=@fchrRechargePloyID ORDER BY flotMinMoney",
                new SqlParameter("@fchrRechargePloyID", rechargePloyID));
            // If no dataset or table comes back, the grid stays empty and no error is shown.
            if (ds != null && ds.Tables.Count > 0)
            {
                this.dgDetail.DataSource = ds.Tables[0];
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
