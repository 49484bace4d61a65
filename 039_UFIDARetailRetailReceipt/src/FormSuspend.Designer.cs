using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    partial class FormSuspend
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.TextBox txtInput;
        private UFIDA.Retail.Components.UButton btnOK1;
        private UFIDA.Retail.Components.UButton btnCancel1;
        private System.Windows.Forms.Label label1;
        private UFIDA.Retail.Components.UButton btnPrint;
        

        /// <summary>
        /// 构造函数
        /// </summary>
        public FormSuspend()
        {
            InitializeComponent();

            ApplyUIText();

            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0051;

            SetBtnStyle(ref btnOK1, "", "formBtn.png", "formBtn_a.png",
               Color.FromArgb(0x21, 0x6C, 0xAF));
            btnOK1.BackgroundImageLayout = ImageLayout.Stretch;
            btnOK1.BackColor = Color.Transparent;

            SetBtnStyle(ref btnCancel1, "", "formBtn.png", "formBtn_a.png",
               Color.FromArgb(0x21, 0x6C, 0xAF));
            btnCancel1.BackgroundImageLayout = ImageLayout.Stretch;
            btnCancel1.BackColor = Color.Transparent;

            int width = btnPrint.Width;
            SetBtnStyle(ref btnPrint, "", "formBtn.png", "formBtn_a.png",
               Color.FromArgb(0x21, 0x6C, 0xAF));
            btnPrint.Width = width;
            btnPrint.BackgroundImageLayout = ImageLayout.Stretch;
            btnPrint.BackColor = Color.Transparent;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void btnPrint_Click(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("RetailSuspendAllowPrint", true))
            {
                DialogResult = DialogResult.Yes;
                this.Close();
            }
            else
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0050);
            }
        }
       //根据图片文件名创建image对象
        public Image getImage(string ImageName)
        {
            System.IO.DirectoryInfo tmpDirInfo = new System.IO.DirectoryInfo(Application.StartupPath);
            string tmpFilePath = System.IO.Path.Combine(System.IO.Path.Combine(tmpDirInfo.Parent.FullName, "Images"), ImageName);
            Image img = new Bitmap(tmpFilePath);
            return img;
        }
       
        /// <summary>
        /// 根据各按钮的图片名称创建按钮图片并加载面板上
        /// </summary>
        private void SetBtnStyle(ref UButton btn, string imageName, string backImage,
            string mousedownImage, Color fontColor)
        {
            Image img;
            if (!imageName.Equals(""))
            {
                img = getImage(imageName);
                btn.Image = img;
            }
            if (!backImage.Equals(""))
            {
                img = getImage(backImage);
                btn.BackgroundImage = img;
                btn.Size = new Size(img.Width, img.Height);
            }
            if (!mousedownImage.Equals(""))
            {
                img = getImage(mousedownImage);
                btn.MouseDownBackgroundImage = img;
            }

            btn.ForeColor = fontColor;
        }
        #region 界面文字调整
        private void ApplyUIText()
        {
            btnCancel1.Text=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSuspend_btnCancel_Text;
            btnOK1.Text=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSuspend_btnOK_Text;
            label1.Text=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSuspend_label1_Text;
            btnPrint.Text=UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSuspend_btnPrint_Text;
        }
        #endregion

        /// <summary>
        /// 清理所有正在使用的资源。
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
            this.txtInput = new System.Windows.Forms.TextBox();
            this.btnCancel1 = new UFIDA.Retail.Components.UButton();
            this.btnOK1 = new UFIDA.Retail.Components.UButton();
            this.label1 = new System.Windows.Forms.Label();
            this.btnPrint = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.label1);
            this.MainPanel.Size = new System.Drawing.Size(366, 34);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(312, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(163, 72);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(58, 72);
            this.btnOK.Visible = false;
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnOK1);
            this.BottomPanel.Controls.Add(this.btnPrint);
            this.BottomPanel.Controls.Add(this.btnCancel1);
            this.BottomPanel.Location = new System.Drawing.Point(0, 62);
            this.BottomPanel.Size = new System.Drawing.Size(374, 59);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel1, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnPrint, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK1, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
            // 
            // txtInput
            // 
            this.txtInput.ImeMode = System.Windows.Forms.ImeMode.Alpha;
            this.txtInput.Location = new System.Drawing.Point(10, 10);
            this.txtInput.MaxLength = 120;
            this.txtInput.Name = "txtInput";
            this.txtInput.Size = new System.Drawing.Size(237, 21);
            this.txtInput.TabIndex = 1;
            // 
            // btnCancel1
            // 
            this.btnCancel1.AutoSizeWithBackgroudImage = false;
            this.btnCancel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnCancel1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.BorderSize = 1F;
            this.btnCancel1.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.GroupName = "";
            this.btnCancel1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.HightLightBackgroundImage = null;
            this.btnCancel1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.Image = null;
            this.btnCancel1.IsHightLight = false;
            this.btnCancel1.IsLinearGradientBack = false;
            this.btnCancel1.IsRoundCorner = false;
            this.btnCancel1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel1.LinearGradientScale = 1F;
            this.btnCancel1.Location = new System.Drawing.Point(283, 8);
            this.btnCancel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnCancel1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.MouseDownBackgroundImage = null;
            this.btnCancel1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnCancel1.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.MouseEnterBackgroundImage = null;
            this.btnCancel1.Name = "btnCancel1";
            this.btnCancel1.Size = new System.Drawing.Size(78, 37);
            this.btnCancel1.TabIndex = 2;
            this.btnCancel1.Text = "取消";
            this.btnCancel1.TextImagePadding = 0;
            this.btnCancel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel1.Title = "";
            this.btnCancel1.ToolTips = "";
            this.btnCancel1.VKCode = ((short)(0));
            this.btnCancel1.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK1
            // 
            this.btnOK1.AutoSizeWithBackgroudImage = false;
            this.btnOK1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnOK1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.BorderSize = 1F;
            this.btnOK1.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOK1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.GroupName = "";
            this.btnOK1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.HightLightBackgroundImage = null;
            this.btnOK1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.Image = null;
            this.btnOK1.IsHightLight = false;
            this.btnOK1.IsLinearGradientBack = false;
            this.btnOK1.IsRoundCorner = false;
            this.btnOK1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOK1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOK1.LinearGradientScale = 1F;
            this.btnOK1.Location = new System.Drawing.Point(12, 8);
            this.btnOK1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOK1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnOK1.MouseDownBackgroundImage = null;
            this.btnOK1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOK1.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnOK1.MouseEnterBackgroundImage = null;
            this.btnOK1.Name = "btnOK1";
            this.btnOK1.Size = new System.Drawing.Size(78, 37);
            this.btnOK1.TabIndex = 0;
            this.btnOK1.Text = "挂单";
            this.btnOK1.TextImagePadding = 0;
            this.btnOK1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOK1.Title = "";
            this.btnOK1.ToolTips = "";
            this.btnOK1.VKCode = ((short)(0));
            this.btnOK1.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(120, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(125, 12);
            this.label1.TabIndex = 6;
            this.label1.Text = "是否真的要挂起单据？";
            // 
            // btnPrint
            // 
            this.btnPrint.AutoSizeWithBackgroudImage = false;
            this.btnPrint.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnPrint.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPrint.BorderSize = 1F;
            this.btnPrint.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnPrint.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnPrint.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnPrint.GroupName = "";
            this.btnPrint.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnPrint.HightLightBackgroundImage = null;
            this.btnPrint.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnPrint.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnPrint.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnPrint.Image = null;
            this.btnPrint.IsHightLight = false;
            this.btnPrint.IsLinearGradientBack = false;
            this.btnPrint.IsRoundCorner = false;
            this.btnPrint.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnPrint.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnPrint.LinearGradientScale = 1F;
            this.btnPrint.Location = new System.Drawing.Point(120, 8);
            this.btnPrint.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnPrint.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnPrint.MouseDownBackgroundImage = null;
            this.btnPrint.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnPrint.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnPrint.MouseEnterBackgroundImage = null;
            this.btnPrint.Name = "btnPrint";
            this.btnPrint.Size = new System.Drawing.Size(129, 37);
            this.btnPrint.TabIndex = 1;
            this.btnPrint.Text = "挂单并打印";
            this.btnPrint.TextImagePadding = 0;
            this.btnPrint.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnPrint.Title = "";
            this.btnPrint.ToolTips = "";
            this.btnPrint.VKCode = ((short)(0));
            this.btnPrint.Click += new System.EventHandler(this.btnPrint_Click);
            // 
            // FormSuspend
            // 
            this.AcceptButton = this.btnOK1;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(374, 121);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormSuspend";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "FormSuspend";
            this.MainPanel.ResumeLayout(false);
            this.MainPanel.PerformLayout();
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
