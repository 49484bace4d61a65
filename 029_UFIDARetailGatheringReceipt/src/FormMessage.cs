/*
 * Shows the cashier the amount due, the amount received and the change after a payment, in large
 * bold labels. The caller sets the three amount properties and then shows the form; each setter
 * stores its value and writes it into its label with the system money format. Every way out sets
 * DialogResult to OK, since Cancel is hidden: the OK button, the close button, Enter, Escape and
 * Space.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款完成后给收银员看的结果：应收、实收与找零金额（任一键或确定关闭）
    /// </summary>
    public class FormMessage : UFormBase
    {
        private System.ComponentModel.IContainer components = null;
        private Label labOwnMoneyText;
        private Label labOwnMoneyValue;
        private Label labRealMoneyText;
        private Label labRealMoneyValue;
        private Label labEffectMoneyText;
        private Label labEffectMoneyValue;

        private FormPay frmPay;
        private double totalOweMoney;
        private double totalRealMoney;
        private double totalEffectMoney;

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
            this.labOwnMoneyText = new System.Windows.Forms.Label();
            this.labOwnMoneyValue = new System.Windows.Forms.Label();
            this.labRealMoneyText = new System.Windows.Forms.Label();
            this.labRealMoneyValue = new System.Windows.Forms.Label();
            this.labEffectMoneyText = new System.Windows.Forms.Label();
            this.labEffectMoneyValue = new System.Windows.Forms.Label();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.labOwnMoneyText);
            this.MainPanel.Controls.Add(this.labOwnMoneyValue);
            this.MainPanel.Controls.Add(this.labRealMoneyText);
            this.MainPanel.Controls.Add(this.labRealMoneyValue);
            this.MainPanel.Controls.Add(this.labEffectMoneyText);
            this.MainPanel.Controls.Add(this.labEffectMoneyValue);
            this.MainPanel.Size = new System.Drawing.Size(448, 170);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(394, 0);
            this.btnClose.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 198);
            this.BottomPanel.Size = new System.Drawing.Size(456, 57);
            // 
            // labels
            // 
            Font captionFont = new Font("微软雅黑", 14F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            Font valueFont = new Font("微软雅黑", 20F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(134)));
            Label[] captions = { this.labOwnMoneyText, this.labRealMoneyText, this.labEffectMoneyText };
            Label[] values = { this.labOwnMoneyValue, this.labRealMoneyValue, this.labEffectMoneyValue };
            for (int i = 0; i < captions.Length; i++)
            {
                captions[i].Font = captionFont;
                captions[i].Location = new System.Drawing.Point(40, 20 + i * 50);
                captions[i].Size = new System.Drawing.Size(120, 40);
                captions[i].TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                values[i].Font = valueFont;
                values[i].Location = new System.Drawing.Point(170, 20 + i * 50);
                values[i].Size = new System.Drawing.Size(240, 40);
                values[i].TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            }
            this.labOwnMoneyValue.Name = "labOwnMoneyValue";
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.ForeColor = System.Drawing.Color.FromArgb(254, 151, 17);
            // 
            // FormMessage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AcceptButton = this.btnOK;
            this.ClientSize = new System.Drawing.Size(456, 255);
            this.KeyPreview = true;
            this.Name = "FormMessage";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FormMessage_KeyDown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// The title and captions reuse the payment screen's resource strings, so both screens show
        /// the same wording.
        /// </summary>
        public FormMessage()
        {
            this.InitializeComponent();
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_Text;
            this.labOwnMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labOwnMoneyText_Text;
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labRealMoneyText_Text;
            this.labEffectMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPay_labEffectMoneyText_Text;
        }

        /// <summary>收款界面</summary>
        public FormPay FrmPay
        {
            get { return this.frmPay; }
            set { this.frmPay = value; }
        }

        /// <summary>应收金额</summary>
        public double TotalOweMoney
        {
            get { return this.totalOweMoney; }
            set
            {
                this.totalOweMoney = value;
                // The label only changes when this property is set, so a value set before the form
                // is shown appears at once; for example, 12.5 shows as 12.50 with a two-decimal
                // money format.
                this.labOwnMoneyValue.Text = value.ToString(SysPara.FormatMoney());
            }
        }

        /// <summary>实收金额</summary>
        public double TotalRealMoney
        {
            get { return this.totalRealMoney; }
            set
            {
                this.totalRealMoney = value;
                this.labRealMoneyValue.Text = value.ToString(SysPara.FormatMoney());
            }
        }

        /// <summary>找零金额</summary>
        public double TotalEffectMoney
        {
            get { return this.totalEffectMoney; }
            set
            {
                this.totalEffectMoney = value;
                this.labEffectMoneyValue.Text = value.ToString(SysPara.FormatMoney());
            }
        }

        private void FormMessage_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter, Escape and Space all close the message, so the cashier goes on with any of them.
            if (e.KeyCode == Keys.Enter || e.KeyCode == Keys.Escape || e.KeyCode == Keys.Space)
            {
                // KeyPreview lets the form see these keys before the focused control does, and
                // each one goes through the OK handler.
                this.btnOK_Click(sender, e);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // The result is always OK, so the caller cannot tell how the message was dismissed.
            this.DialogResult = DialogResult.OK;
        }
    }
}
