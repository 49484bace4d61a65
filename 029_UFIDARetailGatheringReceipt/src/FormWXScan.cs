/*
 * Modal dialog that takes a scanned payment code in one text box and returns it through AuthCode
 * when the user confirms. Pressing Enter in the box clicks OK. OK accepts any non-empty text by
 * setting DialogResult.OK. On empty input it stays open and shows a prompt chosen by ScanType.
 * Cancel sets DialogResult.Cancel, and the Escape key maps to it through CancelButton.
 */
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.GatheringReceipt
{
	public class FormWXScan : UFormBase
	{
		private System.ComponentModel.IContainer components = null;
        private UTextBox txtWXCode;
        private ULabelInfo label1;

        /// <summary>
        /// Selects the empty-input prompt: 0 asks for a WeChat payment code, 1 for an Alipay code,
        /// and any other value shows nothing.
        /// </summary>
        private int scanType=0;
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.txtWXCode = new UFIDA.Retail.Components.UTextBox();
            this.label1 = new UFIDA.Retail.Components.ULabelInfo();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.label1);
            this.MainPanel.Controls.Add(this.txtWXCode);
            this.MainPanel.Size = new System.Drawing.Size(548, 85);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(494, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 113);
            this.BottomPanel.Size = new System.Drawing.Size(556, 57);
            // 
            // txtWXCode
            // 
            this.txtWXCode.BackColor = System.Drawing.SystemColors.Window;
            this.txtWXCode.BorderColor = System.Drawing.Color.Silver;
            this.txtWXCode.BorderSize = 1;
            this.txtWXCode.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtWXCode.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtWXCode.Location = new System.Drawing.Point(122, 24);
            this.txtWXCode.Name = "txtWXCode";
            this.txtWXCode.Size = new System.Drawing.Size(363, 31);
            this.txtWXCode.TabIndex = 0;
            this.txtWXCode.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtWXCode_KeyDown);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Caption = "支付码";
            this.label1.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.label1.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.label1.ControlValue = "";
            this.label1.EnableControl = "True";
            this.label1.Location = new System.Drawing.Point(63, 27);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 28);
            this.label1.TabIndex = 1;
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.label1.TextFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label1.TextForeColor = System.Drawing.SystemColors.ControlText;
            this.label1.ToolTips = "支付码";
            // 
            // FormWXScan
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(556, 170);
            this.Name = "FormWXScan";
            this.Text = "FormWXScan";
            this.MainPanel.ResumeLayout(false);
            this.MainPanel.PerformLayout();
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        public int ScanType
        {
            get { return scanType; }
            set { scanType = value; }
        }

        /// <summary>
        /// 受权码
        /// </summary>
        public string AuthCode
        {
            get
            {
                return this.txtWXCode.TextBox.Text.Trim();
            }
        }

        public FormWXScan()
        {
            this.InitializeComponent();
            // Also hooks the inner TextBox's KeyDown, so Enter typed there reaches the same
            // handler.
            this.txtWXCode.TextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(txtWXCode_KeyDown);
        }

        private void txtWXCode_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                // Routes Enter through the OK button so the same empty-input check runs as for a
                // mouse click.
                this.btnOK.PerformClick();
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (txtWXCode.TextBox.TextLength>0)
            {
                this.DialogResult = DialogResult.OK;
            }
            else
            {
                if (scanType == 0)
                    RetailMessageBox.ShowInformation("请扫描微信支付码！");
                else if (scanType==1)
                    RetailMessageBox.ShowInformation("请扫描支付宝支付码！");
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
