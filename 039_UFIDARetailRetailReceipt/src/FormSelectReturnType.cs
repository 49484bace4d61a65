/*
 * Shows a modal choice of return mode for a retail receipt and hands the pick back through the
 * public returnType field together with DialogResult. The constructor builds the controls and
 * swaps in localized captions. It hides the online-order button unless both the back-end system
 * check and the PickUpSelf parameter pass, then skins every button with images loaded from an
 * Images folder. Each choice button, clicked or given Enter, sets returnType from the sending
 * button's Name, sets DialogResult.OK and closes. Cancel sets DialogResult.Cancel and leaves
 * returnType at NoneBack, and arrow keys on the form move focus as Tab does.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Drawing;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Summary description for FormSelectReturnType.
    /// </summary>
    public class FormSelectReturnType : UFIDA.Retail.Components.UFormBase
    {
        private bool bCanClose = false;
        private bool mustReferReturn = false;

        public UFIDA.Retail.Discount.ReturnType returnType;

        private System.Windows.Forms.Panel pnlValidPassword;
        private UFIDA.Retail.Components.UButton btnCancel1;
        private UFIDA.Retail.Components.UButton btnNormal;
        private UFIDA.Retail.Components.UButton btnMustRefer;
        private UFIDA.Retail.Components.UButton btnECOrder;
        
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        public FormSelectReturnType()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer
            // captions; calling it earlier would reach buttons that are still null.
            ApplyUIText();

            //退货类型隐藏处理
            if (!Common.SysPara.IsBackSystemU8SCM() || !Common.Tools.GetBoolSysPara("PickUpSelf"))
            {
                // With the online-order button hidden, the panel and form shrink, and cancel moves
                // to x 276, close to the 272 slot the hidden button used, so no gap is left in the
                // row.
                pnlValidPassword.Width = 364;
                Width = 383;
                btnECOrder.Visible = false;
                btnCancel1.Location = new System.Drawing.Point(276, 7);
            }

            btnMustRefer.Focus();
            // This is the value the caller reads when the dialog is cancelled, since neither
            // cancel path assigns returnType.
            returnType = Discount.ReturnType.NoneBack;

            // Only the background and pressed images are set, because the empty first argument
            // makes SetBtnStyle skip the foreground image. A missing image file throws here,
            // inside the constructor.
            SetBtnStyle(ref btnCancel1, "",
                "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            btnCancel1.BackgroundImageLayout = ImageLayout.Stretch;
            btnCancel1.BackColor = Color.Transparent;

            SetBtnStyle(ref btnNormal, "",
               "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            btnNormal.BackgroundImageLayout = ImageLayout.Stretch;
            btnNormal.BackColor = Color.Transparent;

            SetBtnStyle(ref btnMustRefer, "",
               "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            btnMustRefer.BackgroundImageLayout = ImageLayout.Stretch;
            btnMustRefer.BackColor = Color.Transparent;

            SetBtnStyle(ref btnECOrder, "",
              "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            btnECOrder.BackgroundImageLayout = ImageLayout.Stretch;
            btnECOrder.BackColor = Color.Transparent;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.pnlValidPassword = new System.Windows.Forms.Panel();
            this.btnCancel1 = new UFIDA.Retail.Components.UButton();
            this.btnNormal = new UFIDA.Retail.Components.UButton();
            this.btnMustRefer = new UFIDA.Retail.Components.UButton();
            this.btnECOrder = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.pnlValidPassword.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.pnlValidPassword);
            this.MainPanel.Padding = new System.Windows.Forms.Padding(3);
            this.MainPanel.Size = new System.Drawing.Size(520, 116);
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(466, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(188, 152);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(83, 152);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 142);
            // 
            // pnlValidPassword
            // 
            this.pnlValidPassword.Controls.Add(this.btnCancel1);
            this.pnlValidPassword.Controls.Add(this.btnECOrder);
            this.pnlValidPassword.Controls.Add(this.btnNormal);
            this.pnlValidPassword.Controls.Add(this.btnMustRefer);
            this.pnlValidPassword.Location = new System.Drawing.Point(6, 24);
            this.pnlValidPassword.Name = "pnlValidPassword";
            this.pnlValidPassword.Padding = new System.Windows.Forms.Padding(4);
            this.pnlValidPassword.Size = new System.Drawing.Size(510, 69);
            this.pnlValidPassword.TabIndex = 5;
            // 
            // btnCancel1
            // 
            this.btnCancel1.AutoSizeWithBackgroudImage = false;
            this.btnCancel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnCancel1.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.BorderSize = 1;
            this.btnCancel1.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel1.DisabledBackgroundImage = null;
            this.btnCancel1.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.GroupName = "";
            this.btnCancel1.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.HightLightBackgroundImage = null;
            this.btnCancel1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel1.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.Image = null;
            this.btnCancel1.IsHightLight = false;
            this.btnCancel1.IsLinearGradientBack = false;
            this.btnCancel1.IsRoundCorner = false;
            this.btnCancel1.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel1.LinearGradientScale = 1F;
            this.btnCancel1.Location = new System.Drawing.Point(417, 7);
            this.btnCancel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnCancel1.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel1.MouseDownBackgroundImage = null;
            this.btnCancel1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel1.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel1.MouseEnterBackgroundImage = null;
            this.btnCancel1.Name = "btnCancel1";
            this.btnCancel1.Size = new System.Drawing.Size(80, 39);
            this.btnCancel1.TabIndex = 2;
            this.btnCancel1.Text = "取消(&C)";
            this.btnCancel1.TextImagePadding = 0;
            this.btnCancel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel1.TextWrap = true;
            this.btnCancel1.Title = "";
            this.btnCancel1.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnCancel1.ToolTips = "";
            this.btnCancel1.VKCode = ((short)(0));
            this.btnCancel1.Click += new System.EventHandler(this.btnCancel_Click);
            this.btnCancel1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.btnCancel_KeyDown);
            // 
            // btnNormal
            // 
            this.btnNormal.AutoSize = true;
            this.btnNormal.AutoSizeWithBackgroudImage = false;
            this.btnNormal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnNormal.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNormal.BorderSize = 1;
            this.btnNormal.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnNormal.DisabledBackgroundImage = null;
            this.btnNormal.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnNormal.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnNormal.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnNormal.GroupName = "";
            this.btnNormal.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnNormal.HightLightBackgroundImage = null;
            this.btnNormal.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnNormal.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnNormal.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnNormal.Image = null;
            this.btnNormal.IsHightLight = false;
            this.btnNormal.IsLinearGradientBack = false;
            this.btnNormal.IsRoundCorner = false;
            this.btnNormal.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnNormal.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnNormal.LinearGradientScale = 1F;
            this.btnNormal.Location = new System.Drawing.Point(136, 7);
            this.btnNormal.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnNormal.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnNormal.MouseDownBackgroundImage = null;
            this.btnNormal.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnNormal.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnNormal.MouseEnterBackgroundImage = null;
            this.btnNormal.Name = "btnNormal";
            this.btnNormal.Size = new System.Drawing.Size(111, 39);
            this.btnNormal.TabIndex = 1;
            this.btnNormal.Text = "非原单退货(&F)";
            this.btnNormal.TextImagePadding = 0;
            this.btnNormal.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnNormal.TextWrap = true;
            this.btnNormal.Title = "";
            this.btnNormal.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnNormal.ToolTips = "";
            this.btnNormal.VKCode = ((short)(0));
            this.btnNormal.Click += new System.EventHandler(this.btnOK_Click);
            this.btnNormal.KeyDown += new System.Windows.Forms.KeyEventHandler(this.btnOk_KeyDown);
            // 
            // btnMustRefer
            // 
            this.btnMustRefer.AutoSizeWithBackgroudImage = false;
            this.btnMustRefer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnMustRefer.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnMustRefer.BorderSize = 1;
            this.btnMustRefer.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnMustRefer.DisabledBackgroundImage = null;
            this.btnMustRefer.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnMustRefer.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnMustRefer.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnMustRefer.GroupName = "";
            this.btnMustRefer.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnMustRefer.HightLightBackgroundImage = null;
            this.btnMustRefer.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnMustRefer.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnMustRefer.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnMustRefer.Image = null;
            this.btnMustRefer.IsHightLight = false;
            this.btnMustRefer.IsLinearGradientBack = false;
            this.btnMustRefer.IsRoundCorner = false;
            this.btnMustRefer.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnMustRefer.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnMustRefer.LinearGradientScale = 1F;
            this.btnMustRefer.Location = new System.Drawing.Point(8, 7);
            this.btnMustRefer.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnMustRefer.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnMustRefer.MouseDownBackgroundImage = null;
            this.btnMustRefer.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnMustRefer.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnMustRefer.MouseEnterBackgroundImage = null;
            this.btnMustRefer.Name = "btnMustRefer";
            this.btnMustRefer.Size = new System.Drawing.Size(103, 39);
            this.btnMustRefer.TabIndex = 0;
            this.btnMustRefer.Text = "原单退货(&Y)";
            this.btnMustRefer.TextImagePadding = 0;
            this.btnMustRefer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnMustRefer.TextWrap = true;
            this.btnMustRefer.Title = "";
            this.btnMustRefer.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnMustRefer.ToolTips = "";
            this.btnMustRefer.VKCode = ((short)(0));
            this.btnMustRefer.Click += new System.EventHandler(this.btnOK_Click);
            this.btnMustRefer.KeyDown += new System.Windows.Forms.KeyEventHandler(this.btnOk_KeyDown);
            // 
            // btnECOrder
            // 
            this.btnECOrder.AutoSize = true;
            this.btnECOrder.AutoSizeWithBackgroudImage = false;
            this.btnECOrder.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnECOrder.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnECOrder.BorderSize = 1;
            this.btnECOrder.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnECOrder.DisabledBackgroundImage = null;
            this.btnECOrder.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnECOrder.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnECOrder.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnECOrder.GroupName = "";
            this.btnECOrder.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnECOrder.HightLightBackgroundImage = null;
            this.btnECOrder.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnECOrder.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnECOrder.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnECOrder.Image = null;
            this.btnECOrder.IsHightLight = false;
            this.btnECOrder.IsLinearGradientBack = false;
            this.btnECOrder.IsRoundCorner = false;
            this.btnECOrder.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnECOrder.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnECOrder.LinearGradientScale = 1F;
            this.btnECOrder.Location = new System.Drawing.Point(272, 7);
            this.btnECOrder.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnECOrder.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnECOrder.MouseDownBackgroundImage = null;
            this.btnECOrder.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnECOrder.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnECOrder.MouseEnterBackgroundImage = null;
            this.btnECOrder.Name = "btnECOrder";
            this.btnECOrder.Size = new System.Drawing.Size(120, 39);
            this.btnECOrder.TabIndex = 1;
            this.btnECOrder.Text = "线上订单退货(&X)";
            this.btnECOrder.TextImagePadding = 0;
            this.btnECOrder.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnECOrder.TextWrap = true;
            this.btnECOrder.Title = "";
            this.btnECOrder.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnECOrder.ToolTips = "";
            this.btnECOrder.VKCode = ((short)(0));
            this.btnECOrder.Click += new System.EventHandler(this.btnECOrder_Click);
            this.btnECOrder.KeyDown += new System.Windows.Forms.KeyEventHandler(this.btnECOrder_KeyDown);
            // 
            // FormSelectReturnType
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(528, 150);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormSelectReturnType";
            this.ShowInTaskbar = false;
            this.ShowOKCancelBtn = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "选择退货模式";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.frmLocked_Closing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FormSelectReturnType_KeyDown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.pnlValidPassword.ResumeLayout(false);
            this.pnlValidPassword.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        private void frmLocked_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
        }

        #region 事件处理
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Also reached from btnCancel1 by Enter. btnClose is the form's CancelButton and
            // carries DialogResult.Cancel, so Esc yields Cancel without going through this
            // handler.
            DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // Shared by btnNormal and btnMustRefer, and the Name string, not the instance, picks
            // the result, so renaming a button changes the mapping. A sender that is not a UButton
            // leaves btn null and the next line throws.
            UFIDA.Retail.Components.UButton btn = sender as UFIDA.Retail.Components.UButton;
            if (btn.Name.Equals("btnNormal"))
            {
                // A sender named btnNormal maps to MustRefer, while btnMustRefer, and any other
                // sender, falls through to NoneBack.
                returnType = Discount.ReturnType.MustRefer;

            }
            else
            {
                returnType = Discount.ReturnType.NoneBack;
            }

            DialogResult = DialogResult.OK;
            this.Close();
        }
        #endregion

        private void btnOk_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter calls the click handler directly with the focused button as sender, so the
            // Name check there still sees the right button.
            if (e.KeyCode == Keys.Enter)
            {
                this.btnOK_Click(sender, e);
            }
        }

        private void btnCancel_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                this.btnCancel_Click(sender, e);
            }
        }

        private void FormSelectReturnType_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Up || e.KeyCode == Keys.Down || e.KeyCode == Keys.Left || e.KeyCode == Keys.Right)
            {
                // Every arrow key becomes Tab, stepping focus forward through the buttons by
                // TabIndex; Up and Left do not move backwards.
                SendKeys.Send("{Tab}");
            }
        }

        /// <summary>
        /// Loads each non-empty image name through getImage and assigns it, and an empty name
        /// leaves that image as it was. A null name would throw on Equals, and the font colour is
        /// applied in every case.
        /// </summary>
        private void SetBtnStyle(ref UFIDA.Retail.Components.UButton  btn, string imageName, 
            string backImage, string mousedownImage, Color fontColor)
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
            }

            if (!mousedownImage.Equals(""))
            {
                img = getImage(mousedownImage);
                btn.MouseDownBackgroundImage = img;
                
            }
            btn.ForeColor = fontColor;
        }

        /// <summary>
        /// 功能模块使用的方法--获取图片
        /// </summary>
        public Image getImage(string ImageName)
        {
            DirectoryInfo absDirectory = new DirectoryInfo(System.Windows.Forms.Application.StartupPath);
            // Resolves against the parent of the startup directory, so startup folder App\bin with
            // name formBtn.png gives App\Images\formBtn.png.
            string imgPath = System.IO.Path.Combine(System.IO.Path.Combine(absDirectory.Parent.FullName, "Images"), ImageName);
            // A new Bitmap is built on every call, so each button gets its own image objects; a
            // missing or unreadable file throws.
            Image image = new Bitmap(imgPath);
            return image;
        }

        private void ApplyUIText()
        {
            // btnECOrder is not set here, so it keeps its designer caption.
            btnCancel1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSelectReturnType_btnCancel1_Text;
            btnNormal.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSelectReturnType_btnNormal_Text;
            btnMustRefer.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSelectReturnType_btnMustRefer_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormSelectReturnType_Text;
           
        }

        private void btnECOrder_Click(object sender, EventArgs e)
        {
            UFIDA.Retail.Components.UButton btn = sender as UFIDA.Retail.Components.UButton;
            // Only btnECOrder is wired to this handler, so the else branch, which stores the
            // enum's default value, is reached only if another control is attached to it.
            if (btn.Name.Equals("btnECOrder"))
            {
                returnType = Discount.ReturnType.ECOrder;
            }
            else
            {
                returnType = default(Discount.ReturnType);
            }
            
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btnECOrder_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                this.btnECOrder_Click(sender, e);
            }
        }
    }
}
