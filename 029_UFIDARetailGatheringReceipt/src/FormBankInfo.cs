/*
 * A modal dialog holding a bank name, a bank account and a bill number in three text fields of at
 * most 60 characters. The caller sets the properties to prefill the fields, shows the dialog, and
 * reads the values back when it returns OK. OK and Cancel only set DialogResult, and Escape
 * reaches Cancel through CancelButton. The form keeps no copy of the values outside its text
 * fields.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款行的银行信息：银行名称、银行账号、票据号（收款界面的【凭证】按钮打开，确定后写回当前行）
    /// </summary>
    public class FormBankInfo : UFormBase
    {
        private System.ComponentModel.IContainer components = null;
        private UTextInfo txtBankName;
        private UTextInfo txtBankCode;
        private UTextInfo txtBillNo;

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
            this.txtBankName = new UFIDA.Retail.Components.UTextInfo();
            this.txtBankCode = new UFIDA.Retail.Components.UTextInfo();
            this.txtBillNo = new UFIDA.Retail.Components.UTextInfo();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.txtBillNo);
            this.MainPanel.Controls.Add(this.txtBankCode);
            this.MainPanel.Controls.Add(this.txtBankName);
            this.MainPanel.Size = new System.Drawing.Size(448, 150);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(394, 0);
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
            this.BottomPanel.Location = new System.Drawing.Point(0, 178);
            this.BottomPanel.Size = new System.Drawing.Size(456, 57);
            // 
            // txtBankName
            // 
            this.txtBankName.Location = new System.Drawing.Point(40, 20);
            this.txtBankName.Name = "txtBankName";
            this.txtBankName.Size = new System.Drawing.Size(360, 30);
            this.txtBankName.TabIndex = 0;
            this.txtBankName.TextMaxLen = "60";
            // 
            // txtBankCode
            // 
            this.txtBankCode.Location = new System.Drawing.Point(40, 60);
            this.txtBankCode.Name = "txtBankCode";
            this.txtBankCode.Size = new System.Drawing.Size(360, 30);
            this.txtBankCode.TabIndex = 1;
            this.txtBankCode.TextMaxLen = "60";
            // 
            // txtBillNo
            // 
            this.txtBillNo.Location = new System.Drawing.Point(40, 100);
            this.txtBillNo.Name = "txtBillNo";
            this.txtBillNo.Size = new System.Drawing.Size(360, 30);
            this.txtBillNo.TabIndex = 2;
            this.txtBillNo.TextMaxLen = "60";
            // 
            // FormBankInfo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(456, 235);
            this.Name = "FormBankInfo";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Title and captions come from the resource strings after InitializeComponent, so they
        /// replace the fixed designer text.
        /// </summary>
        public FormBankInfo()
        {
            this.InitializeComponent();
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormBankInfo_Text;
            this.txtBankName.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormBankInfo_txtBankName_Caption;
            this.txtBankCode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormBankInfo_txtBankCode_Caption;
            this.txtBillNo.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormBankInfo_txtBillNo_Caption;
        }

        /// <summary>银行名称</summary>
        public string BankName
        {
            // Each property reads or writes its text field directly, so a value set before the
            // dialog is shown appears as the prefilled entry.
            get { return this.txtBankName.ControlValue; }
            set { this.txtBankName.ControlValue = value; }
        }

        /// <summary>银行账号</summary>
        public string BankCode
        {
            get { return this.txtBankCode.ControlValue; }
            set { this.txtBankCode.ControlValue = value; }
        }

        /// <summary>票据号</summary>
        public string BillNo
        {
            get { return this.txtBillNo.ControlValue; }
            set { this.txtBillNo.ControlValue = value; }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Setting DialogResult on a modal form closes it, and the caller reads the three
            // properties afterwards.
            this.DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
