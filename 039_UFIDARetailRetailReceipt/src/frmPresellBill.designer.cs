namespace UFIDA.Retail.RetailReceipt
{
    partial class frmPresellBill
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 释放所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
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
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPresellBill));
            this.txtPlanShipmentDate = new UFIDA.Retail.Components.ExDatePicker();
            this.btnCancel = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.btnOK = new UFIDA.Retail.RetailReceipt.Styles.ButtonNormal();
            this.lblLine = new System.Windows.Forms.Label();
            this.txtConsumerName = new UFIDA.Retail.Components.ExTextBox();
            this.SuspendLayout();
            // 
            // txtPlanShipmentDate
            // 
            this.txtPlanShipmentDate.AutoCaptionWidth = false;
            this.txtPlanShipmentDate.AutoTitleWidth = "False";
            this.txtPlanShipmentDate.BackColor = System.Drawing.Color.WhiteSmoke;
            this.txtPlanShipmentDate.Caption = "希望交货日期";
            this.txtPlanShipmentDate.Checked = "True";
            this.txtPlanShipmentDate.ColSpan = 1;
            this.txtPlanShipmentDate.ControlValue = "2008-10-31 16:01:03";
            this.txtPlanShipmentDate.DateFormat = "";
            this.txtPlanShipmentDate.EnableControl = "True";
            this.txtPlanShipmentDate.Format = "";
            this.txtPlanShipmentDate.Location = new System.Drawing.Point(24, 19);
            this.txtPlanShipmentDate.Name = "txtPlanShipmentDate";
            this.txtPlanShipmentDate.QueryValue = "2008-10-31 16:01:03";
            this.txtPlanShipmentDate.ReturnValueFormat = "";
            this.txtPlanShipmentDate.ShowCheckBox = "False";
            this.txtPlanShipmentDate.Size = new System.Drawing.Size(281, 21);
            this.txtPlanShipmentDate.TabIndex = 0;
            this.txtPlanShipmentDate.TextMaxLen = "";
            this.txtPlanShipmentDate.ToolTips = "补单日期";
            // 
            // btnCancel
            // 
            this.btnCancel.AntiAlias = true;
            this.btnCancel.Checked = false;
            this.btnCancel.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnCancel.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnCancel.DefaultStartColor = System.Drawing.Color.White;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Font = new System.Drawing.Font("宋体", 9F);
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnCancel.Location = new System.Drawing.Point(200, 115);
            this.btnCancel.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnCancel.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnCancel.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnCancel.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnCancel.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.ShowFocusRectangle = true;
            this.btnCancel.Size = new System.Drawing.Size(80, 28);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnCancel.VKCode = ((short)(0));
            // 
            // btnOK
            // 
            this.btnOK.AntiAlias = true;
            this.btnOK.Checked = false;
            this.btnOK.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnOK.DefaultEndColor = System.Drawing.Color.AliceBlue;
            this.btnOK.DefaultStartColor = System.Drawing.Color.White;
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Font = new System.Drawing.Font("宋体", 9F);
            this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnOK.Location = new System.Drawing.Point(87, 115);
            this.btnOK.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnOK.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnOK.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnOK.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnOK.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnOK.Name = "btnOK";
            this.btnOK.ShowFocusRectangle = true;
            this.btnOK.Size = new System.Drawing.Size(80, 28);
            this.btnOK.TabIndex = 3;
            this.btnOK.Text = "确认(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnOK.VKCode = ((short)(0));
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(-3, 101);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(350, 2);
            this.lblLine.TabIndex = 25;
            // 
            // txtConsumerName
            // 
            this.txtConsumerName.AllowChars = "";
            this.txtConsumerName.AllowSpace = false;
            this.txtConsumerName.AutoCaptionWidth = false;
            this.txtConsumerName.AutoTitleWidth = "False";
            this.txtConsumerName.BackColor = System.Drawing.Color.WhiteSmoke;
            this.txtConsumerName.BackText = null;
            this.txtConsumerName.Caption = "备注";
            this.txtConsumerName.ColSpan = 1;
            this.txtConsumerName.DenyChars = null;
            this.txtConsumerName.EnableControl = "True";
            this.txtConsumerName.InincludedSQL = "";
            this.txtConsumerName.Location = new System.Drawing.Point(22, 56);
            this.txtConsumerName.Name = "txtConsumerName";
            this.txtConsumerName.PasswordChar = "\0";
            this.txtConsumerName.QueryValue = "";
            this.txtConsumerName.Size = new System.Drawing.Size(286, 21);
            this.txtConsumerName.TabIndex = 2;
            this.txtConsumerName.TextAlign = "left";
            this.txtConsumerName.TextDataType = "text";
            this.txtConsumerName.TextImeMode = "NoControl";
            this.txtConsumerName.TextMaxLen = "100";
            this.txtConsumerName.ToolTips = "备注信息";
            this.txtConsumerName.Validation = false;
            this.txtConsumerName.Load += new System.EventHandler(this.txtConsumerName_Load);
            // 
            // frmPresellBill
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(346, 151);
            this.Controls.Add(this.txtConsumerName);
            this.Controls.Add(this.txtPlanShipmentDate);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.lblLine);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmPresellBill";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "预订销售";
            this.Load += new System.EventHandler(this.frmPresellBill_Load);
            this.ResumeLayout(false);

        }
        #endregion

        private UFIDA.Retail.Components.ExDatePicker txtPlanShipmentDate;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnCancel;
        private UFIDA.Retail.RetailReceipt.Styles.ButtonNormal btnOK;
        private System.Windows.Forms.Label lblLine;
        private UFIDA.Retail.Components.ExTextBox txtConsumerName;

    }
}
