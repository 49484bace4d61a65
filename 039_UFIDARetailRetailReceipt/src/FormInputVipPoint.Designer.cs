using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// FormInputVipPoint窗体类。
    /// 录入会员积分的窗体
    /// </summary>
    public partial class FormInputVipPoint : UFIDA.Retail.Components.UFormBase
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.Label lblInfo;
        private UFIDA.Retail.Components.UNumbericText numMoney;
        private UFIDA.Retail.Components.UNumbericText numPoint;

        /// <summary>
        /// 资源释放
        /// </summary>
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
            this.numMoney = new UFIDA.Retail.Components.UNumbericText();
            this.numPoint = new UFIDA.Retail.Components.UNumbericText();
            this.lblInfo = new System.Windows.Forms.Label();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(238, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(168, 8);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(60, 8);
            this.btnOK.TabIndex = 3;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.lblInfo);
            this.MainPanel.Controls.Add(this.numPoint);
            this.MainPanel.Controls.Add(this.numMoney);
            this.MainPanel.Size = new System.Drawing.Size(292, 165);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 193);
            this.BottomPanel.Size = new System.Drawing.Size(300, 57);
            // 
            // numMoney
            // 
            this.numMoney.AllowNull = false;
            this.numMoney.AutoCaptionWidth = false;
            this.numMoney.BackColor = System.Drawing.Color.Transparent;
            this.numMoney.Caption = "抵款金额";
            this.numMoney.ColSpan = 1;
            this.numMoney.ControlValue = "0.00";
            this.numMoney.EnableControl = "True";
            this.numMoney.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.numMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.numMoney.Format = "0.00";
            this.numMoney.IsTouchPanelStyle = true;
            this.numMoney.Location = new System.Drawing.Point(9, 83);
            this.numMoney.MaxValue = 2147483647;
            this.numMoney.MinValue = -2147483648;
            this.numMoney.Name = "numMoney";
            this.numMoney.QueryValue = "0.00";
            this.numMoney.Size = new System.Drawing.Size(261, 35);
            this.numMoney.TabIndex = 2;
            this.numMoney.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(236)))), ((int)(((byte)(241)))), ((int)(((byte)(245)))));
            this.numMoney.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.numMoney.TextColor = System.Drawing.SystemColors.WindowText;
            this.numMoney.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.numMoney.TextMaxLen = "22";
            this.numMoney.ToolTips = "抵款金额";
            // 
            // numPoint
            // 
            this.numPoint.AllowNull = false;
            this.numPoint.AutoCaptionWidth = false;
            this.numPoint.BackColor = System.Drawing.Color.Transparent;
            this.numPoint.Caption = "抵款积分";
            this.numPoint.ColSpan = 1;
            this.numPoint.ControlValue = "0.00";
            this.numPoint.EnableControl = "True";
            this.numPoint.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.numPoint.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.numPoint.Format = "0.00";
            this.numPoint.IsTouchPanelStyle = true;
            this.numPoint.Location = new System.Drawing.Point(9, 40);
            this.numPoint.MaxValue = 2147483647;
            this.numPoint.MinValue = -2147483648;
            this.numPoint.Name = "numPoint";
            this.numPoint.QueryValue = "0.00";
            this.numPoint.Size = new System.Drawing.Size(261, 35);
            this.numPoint.TabIndex = 1;
            this.numPoint.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(236)))), ((int)(((byte)(241)))), ((int)(((byte)(245)))));
            this.numPoint.TextBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.numPoint.TextColor = System.Drawing.SystemColors.WindowText;
            this.numPoint.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.numPoint.TextMaxLen = "22";
            this.numPoint.ToolTips = "抵款积分";
            this.numPoint.TextLeave += new UFIDA.Retail.Components.CustomEventHandler(this.numPoint_TextLeave);
            // 
            // lblInfo
            // 
            this.lblInfo.AutoEllipsis = true;
            this.lblInfo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblInfo.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.lblInfo.Location = new System.Drawing.Point(7, 14);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(277, 23);
            this.lblInfo.TabIndex = 6;
            // 
            // FormInputVipPoint
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(300, 250);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormInputVipPoint";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "积分抵款";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FormInputVipPoint_FormClosed);
            this.Shown += new System.EventHandler(this.FormInputVipPoint_Shown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
