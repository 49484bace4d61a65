using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 欢迎界面
    /// </summary>
    public class FrmWelcome :Form
    {
        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label lblCopyright;
        private System.Windows.Forms.Label labHotFix;
        private System.Windows.Forms.Label labLoadInfo;
        private System.Windows.Forms.Label label1;

        public FrmWelcome()
        {
            InitializeComponent();
            ApplyUIText();
        }

        /// <summary>
        /// 设置安装信息
        /// </summary>
        private void SetInstallInfo()
        {
            string hotFixes = Tools.GetHotFixesString();
            // This overwrites the resource text ApplyUIText has just put on this label, so the
            // version label always ends as "V" plus the product version.
            lblVersion.Text = "V" + UFIDA.Retail.Common.ProductInformation.Version;
            // An empty hot-fix string hides the label explicitly; the designer also starts it
            // hidden.
            if (hotFixes.Length > 0)
            {
                labHotFix.Text = string.Format("[{0}]", hotFixes);
            }
            else
            {
                labHotFix.Visible = false;
            }
            lblCopyright.Text = string.Format("{0} {1}", ProductInformation.Copyright, ProductInformation.Company);

        }
        private void InitializeComponent()
        {
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblCopyright = new System.Windows.Forms.Label();
            this.labHotFix = new System.Windows.Forms.Label();
            this.labLoadInfo = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblVersion
            // 
            this.lblVersion.BackColor = System.Drawing.Color.Transparent;
            this.lblVersion.Font = new System.Drawing.Font("Arial", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVersion.ForeColor = System.Drawing.Color.White;
            this.lblVersion.Location = new System.Drawing.Point(324, 78);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(96, 16);
            this.lblVersion.TabIndex = 2;
            this.lblVersion.Text = "版本：V8.90";
            // 
            // lblCopyright
            // 
            this.lblCopyright.BackColor = System.Drawing.Color.Transparent;
            this.lblCopyright.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(55)))), ((int)(((byte)(63)))), ((int)(((byte)(66)))));
            this.lblCopyright.Location = new System.Drawing.Point(157, 212);
            this.lblCopyright.Name = "lblCopyright";
            this.lblCopyright.Size = new System.Drawing.Size(332, 29);
            this.lblCopyright.TabIndex = 3;
            this.lblCopyright.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labHotFix
            // 
            this.labHotFix.BackColor = System.Drawing.Color.Transparent;
            this.labHotFix.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labHotFix.ForeColor = System.Drawing.Color.White;
            this.labHotFix.Location = new System.Drawing.Point(81, 140);
            this.labHotFix.Name = "labHotFix";
            this.labHotFix.Size = new System.Drawing.Size(364, 16);
            this.labHotFix.TabIndex = 4;
            this.labHotFix.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.labHotFix.Visible = false;
            // 
            // labLoadInfo
            // 
            this.labLoadInfo.BackColor = System.Drawing.Color.Transparent;
            this.labLoadInfo.Location = new System.Drawing.Point(8, 428);
            this.labLoadInfo.Name = "labLoadInfo";
            this.labLoadInfo.Size = new System.Drawing.Size(276, 20);
            this.labLoadInfo.TabIndex = 5;
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(55)))), ((int)(((byte)(63)))), ((int)(((byte)(66)))));
            this.label1.Location = new System.Drawing.Point(31, 156);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(464, 47);
            this.label1.TabIndex = 6;
            this.label1.Text = "警告：本产品受版权法及国际公约保护，若未经合法授权而擅自复制本软件的全部或部分，将承担严厉的法律责任。";
            // 
            // FrmWelcome
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.Loading_cn;
            this.ClientSize = new System.Drawing.Size(522, 260);
            this.ControlBox = false;
            this.Controls.Add(this.label1);
            this.Controls.Add(this.labLoadInfo);
            this.Controls.Add(this.labHotFix);
            this.Controls.Add(this.lblCopyright);
            this.Controls.Add(this.lblVersion);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FrmWelcome";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FrmWelcome_Load);
            this.ResumeLayout(false);

        }
        public void ApplyUIText()
        {
            this.lblVersion.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmWelcome_lblVersion_Text;
            label1.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FrmWelcome_label1_Text;
            this.SetInstallInfo();
            LoadPic();
        }

        private void FrmWelcome_Load(object sender, EventArgs e)
        {
            // The region is inset from the form's size: for the 522x260 borderless form this gives
            // x 10, y 5, width 502 and height 240, rounded with radius 16 on all corners.
            Rectangle rectangle = new Rectangle(10, 5, Size.Width - 20, Size.Height - 20);
            RegionHelper.CreateRegion(this, rectangle, 16, RoundStyle.All);
            LoadPic();
        }
        private void LoadPic()
        {
            System.ComponentModel.ComponentResourceManager myResources = new System.ComponentModel.ComponentResourceManager(typeof(FrmWelcome));
            // The match is exact and case-sensitive, so any value other than "en-US" gets the
            // Chinese image from Properties.Resources.
            if (SysPara.GetString("UICultureName") == "en-US")
            {
                BackgroundImage = ((System.Drawing.Image)(myResources.GetObject("loading")));
            }
            else
            {
                BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.Loading_cn;
            }
        }
    } 
}
