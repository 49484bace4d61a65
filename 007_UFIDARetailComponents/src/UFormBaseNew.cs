/*
 * A borderless WinForms dialog base that paints its own skinned frame from resource images: a
 * title strip, side strips, a bottom strip, the caption text and a one-pixel border. It also clips
 * the window to a stepped rounded-corner region and lays out a content panel, a close button and
 * an optional OK/Cancel bottom panel. Layout lives in ResizeSelf, which runs on resize, on load,
 * and when ShowOKCancelBtn or PanelMargin changes. OnPaint rebuilds the corner region only after a
 * resize has set needCutRegion. WndProc makes the background drag the window, Load and FormClosed
 * play optional animations, and Enter clicks a focused button.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using UFIDA.Retail.Components.Properties;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Derived forms put their content in MainPanel; btnOK and btnCancel are protected so
    /// subclasses can handle them, and both start with DialogResult.None, so clicking them does not
    /// close the dialog on its own.
    /// </summary>
    public class UFormBaseNew : System.Windows.Forms.Form, IAutoResize
    {
        #region 设计器

        private System.ComponentModel.IContainer components = null;
        public System.Windows.Forms.Panel MainPanel;
        public UButton btnClose;
        public System.Windows.Forms.Panel BottomPanel;
        protected UButton btnCancel;
        protected UButton btnOK;

        /// <summary>
        /// Disposes the designer container only when called from Dispose() rather than the
        /// finalizer, then lets Form release the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Design-time layout of a 600x360 client area, with MainPanel starting at y=29 just below
        /// the 28-pixel close button and BottomPanel 71 pixels high. ResizeSelf overwrites these
        /// positions at load, and ApplyUIText replaces the button texts in the constructor.
        /// </summary>
        private void InitializeComponent()
        {
            this.MainPanel = new System.Windows.Forms.Panel();
            this.BottomPanel = new System.Windows.Forms.Panel();
            this.btnCancel = new UButton();
            this.btnClose = new UButton();
            this.btnOK = new UButton();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.BackColor = Color.White;
            this.MainPanel.Location = new Point(0, 29);
            this.MainPanel.Name = "MainPanel";
            this.MainPanel.Size = new Size(598, 260);
            this.MainPanel.TabIndex = 3;
            this.MainPanel.Paint += new PaintEventHandler(this.MainPanel_Paint);
            // 
            // BottomPanel
            // 
            this.BottomPanel.BackColor = Color.Transparent;
            this.BottomPanel.Controls.Add(this.btnOK);
            this.BottomPanel.Controls.Add(this.btnCancel);
            this.BottomPanel.Dock = DockStyle.Bottom;
            this.BottomPanel.Location = new Point(0, 289);
            this.BottomPanel.Name = "BottomPanel";
            this.BottomPanel.Size = new Size(600, 71);
            this.BottomPanel.TabIndex = 4;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSizeWithBackgroudImage = false;
            this.btnCancel.BackColor = Color.FromArgb(233, 248, 249);
            this.btnCancel.BorderColor = Color.FromArgb(96, 195, 235);
            this.btnCancel.BorderSize = 1F;
            this.btnCancel.DialogResult = DialogResult.None;
            this.btnCancel.DisableBackColor = SystemColors.Control;
            this.btnCancel.DisableBorderColor = SystemColors.Control;
            this.btnCancel.DisabledBackgroundImage = null;
            this.btnCancel.DisabledForeColor = Color.FromArgb(173, 173, 173);
            this.btnCancel.DisableForeColor = SystemColors.ControlText;
            this.btnCancel.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnCancel.ForeColor = Color.FromArgb(132, 209, 238);
            this.btnCancel.GroupName = "";
            this.btnCancel.HightLightBackColor = SystemColors.Control;
            this.btnCancel.HightLightBackgroundImage = null;
            this.btnCancel.HightLightBorderColor = SystemColors.ControlText;
            this.btnCancel.HightLightFont = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnCancel.HightLightForeColor = Color.FromArgb(132, 209, 238);
            this.btnCancel.Image = null;
            this.btnCancel.IsHightLight = false;
            this.btnCancel.IsLinearGradientBack = true;
            this.btnCancel.IsRoundCorner = true;
            this.btnCancel.LinearGradientFrontColor = Color.White;
            this.btnCancel.LinearGradientMode = LinearGradientMode.Vertical;
            this.btnCancel.LinearGradientScale = 1F;
            this.btnCancel.Location = new Point(304, 16);
            this.btnCancel.Margin = new Padding(4, 3, 4, 3);
            this.btnCancel.MouseDownBackColor = Color.FromArgb(216, 229, 242);
            this.btnCancel.MouseDownBackgroundImage = null;
            this.btnCancel.MouseDownBorderColor = Color.FromArgb(233, 248, 249);
            this.btnCancel.MouseDownFont = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnCancel.MouseDownForeColor = Color.FromArgb(102, 108, 116);
            this.btnCancel.MouseEnterBackgroundImage = null;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(80, 40);
            this.btnCancel.TabIndex = 10;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextImagePadding = 0;
            this.btnCancel.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnCancel.TextWrap = true;
            this.btnCancel.Title = "";
            this.btnCancel.TitleFont = new Font("微软雅黑", 9F);
            this.btnCancel.ToolTips = "";
            this.btnCancel.VKCode = 0;
            // 
            // btnClose
            // 
            this.btnClose.AutoSizeWithBackgroudImage = true;
            this.btnClose.BackColor = Color.Transparent;
            this.btnClose.BackgroundImage = Resources.formClose;
            this.btnClose.BorderColor = SystemColors.ControlText;
            this.btnClose.BorderSize = 1F;
            this.btnClose.DialogResult = DialogResult.None;
            this.btnClose.DisableBackColor = SystemColors.Control;
            this.btnClose.DisableBorderColor = SystemColors.Control;
            this.btnClose.DisabledBackgroundImage = null;
            this.btnClose.DisabledForeColor = Color.FromArgb(173, 173, 173);
            this.btnClose.DisableForeColor = SystemColors.ControlText;
            this.btnClose.GroupName = "";
            this.btnClose.HightLightBackColor = SystemColors.Control;
            this.btnClose.HightLightBackgroundImage = null;
            this.btnClose.HightLightBorderColor = SystemColors.ControlText;
            this.btnClose.HightLightFont = new Font("宋体", 9F);
            this.btnClose.HightLightForeColor = SystemColors.ControlText;
            this.btnClose.Image = null;
            this.btnClose.IsHightLight = false;
            this.btnClose.IsLinearGradientBack = true;
            this.btnClose.IsRoundCorner = false;
            this.btnClose.LinearGradientFrontColor = Color.White;
            this.btnClose.LinearGradientMode = LinearGradientMode.Vertical;
            this.btnClose.LinearGradientScale = 1F;
            this.btnClose.Location = new Point(536, 0);
            this.btnClose.MouseDownBackColor = Color.Transparent;
            this.btnClose.MouseDownBackgroundImage = Resources.formClose_a;
            this.btnClose.MouseDownBorderColor = SystemColors.Control;
            this.btnClose.MouseDownFont = new Font("宋体", 9F);
            this.btnClose.MouseDownForeColor = SystemColors.ControlText;
            this.btnClose.MouseEnterBackgroundImage = null;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new Size(62, 28);
            this.btnClose.TabIndex = 10000;
            this.btnClose.TabStop = false;
            this.btnClose.TextImagePadding = 0;
            this.btnClose.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnClose.TextWrap = true;
            this.btnClose.Title = "";
            this.btnClose.TitleFont = new Font("宋体", 9F);
            this.btnClose.ToolTips = "";
            this.btnClose.VKCode = 0;
            this.btnClose.Click += new EventHandler(this.btnClose_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoSizeWithBackgroudImage = false;
            this.btnOK.BackColor = Color.FromArgb(233, 248, 249);
            this.btnOK.BorderColor = Color.FromArgb(96, 195, 235);
            this.btnOK.BorderSize = 1F;
            this.btnOK.DialogResult = DialogResult.None;
            this.btnOK.DisableBackColor = SystemColors.Control;
            this.btnOK.DisableBorderColor = SystemColors.Control;
            this.btnOK.DisabledBackgroundImage = null;
            this.btnOK.DisabledForeColor = Color.FromArgb(173, 173, 173);
            this.btnOK.DisableForeColor = SystemColors.ControlText;
            this.btnOK.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnOK.ForeColor = Color.FromArgb(132, 209, 238);
            this.btnOK.GroupName = "";
            this.btnOK.HightLightBackColor = SystemColors.Control;
            this.btnOK.HightLightBackgroundImage = null;
            this.btnOK.HightLightBorderColor = SystemColors.ControlText;
            this.btnOK.HightLightFont = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnOK.HightLightForeColor = Color.FromArgb(132, 209, 238);
            this.btnOK.Image = null;
            this.btnOK.IsHightLight = false;
            this.btnOK.IsLinearGradientBack = true;
            this.btnOK.IsRoundCorner = true;
            this.btnOK.LinearGradientFrontColor = Color.White;
            this.btnOK.LinearGradientMode = LinearGradientMode.Vertical;
            this.btnOK.LinearGradientScale = 1F;
            this.btnOK.Location = new Point(216, 16);
            this.btnOK.Margin = new Padding(4, 3, 4, 3);
            this.btnOK.MouseDownBackColor = Color.FromArgb(216, 229, 242);
            this.btnOK.MouseDownBackgroundImage = null;
            this.btnOK.MouseDownBorderColor = Color.FromArgb(233, 248, 249);
            this.btnOK.MouseDownFont = new Font("微软雅黑", 10.5F, FontStyle.Bold);
            this.btnOK.MouseDownForeColor = Color.FromArgb(102, 108, 116);
            this.btnOK.MouseEnterBackgroundImage = null;
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new Size(80, 40);
            this.btnOK.TabIndex = 11;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextImagePadding = 0;
            this.btnOK.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnOK.TextWrap = true;
            this.btnOK.Title = "";
            this.btnOK.TitleFont = new Font("微软雅黑", 9F);
            this.btnOK.ToolTips = "";
            this.btnOK.VKCode = 0;
            // 
            // UFormBaseNew
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackgroundImage = Resources.formRight_bg;
            this.BackgroundImageLayout = ImageLayout.None;
            this.ClientSize = new Size(600, 360);
            this.Controls.Add(this.BottomPanel);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.MainPanel);
            this.FormBorderStyle = FormBorderStyle.None;
            this.KeyPreview = true;
            this.Name = "UFormBase";
            this.Load += new EventHandler(this.UFormBase_Load);
            this.Shown += new EventHandler(this.UFormBase_Shown);
            this.FormClosed += new FormClosedEventHandler(this.UFormBase_FormClosed);
            this.KeyPress += new KeyPressEventHandler(this.UFormBase_KeyPress);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region 字段属性
        /// <summary>
        /// The constructor reads this before any caller can set it, so the paint styles are always
        /// applied; later changes only affect OnPaint, which then skips the rounded region and skin
        /// images but still draws the border.
        /// </summary>
        private bool lowRendering;

        /// <summary>
        /// 是否低效果绘制
        /// </summary>
        public bool IsLowRendering
        {
            get { return lowRendering; }
            set { lowRendering = value; }
        }

        /// <summary>
        /// Starts true so the first paint builds the corner region; OnResize sets it again and
        /// OnPaint clears it, so the region is rebuilt once per size change rather than on every
        /// paint.
        /// </summary>
        private bool needCutRegion = true;
        
        /// <summary>
        /// Empty by default, in which case OnPaint falls back to the form's Text.
        /// </summary>
        private string _mainCaption = "";

        private Font _CaptionFont = new Font("宋体", 9F,
            (FontStyle)(FontStyle.Bold),
             GraphicsUnit.Point);
        private Color _CaptionForeColor = Color.FromArgb(33, 108, 175);
        /// <summary>
        /// 动画时间
        /// </summary>
        private int _AnimatorTime = 200;
        /// <summary>
        /// 边框颜色
        /// </summary>
        private Color _BorderColor = Color.Silver;
        private bool _ShowOKCancelBtn = true;
        /// <summary>
        /// Pixel width of the left and right skin strips, and also MainPanel's horizontal inset, so
        /// the panel never covers the painted edges.
        /// </summary>
        private int _PanelMargin = 4;
        /// <summary>
        /// Stored only; the property setter keeps it within 0 to 2.
        /// </summary>
        private int _KeyboardInputMode;

        #endregion


        #region 构造函数

        /// <summary>
        /// 构造函数
        /// </summary>
        public UFormBaseNew()
        {
            // Must come first, since ApplyUIText writes into buttons that InitializeComponent
            // creates.
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            this.DoubleBuffered = true;
            if (!lowRendering)
            {
                this.SetStyle(ControlStyles.UserPaint, true);
                this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
                this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            }
        }
        #endregion


        #region 公开属性

        /// <summary>
        /// 窗体Title
        /// </summary>
        [System.ComponentModel.Description("窗体标题")]
        public string MainCaption
        {
            get
            {
                return _mainCaption;
            }
            set
            {
                _mainCaption = value;
                // Mirrors the caption into Text so the window title outside the custom paint
                // matches what OnPaint draws.
                this.Text = value;
            }
        }
        /// <summary>
        /// 窗体标题字体
        /// </summary>
        [System.ComponentModel.Description("标题字体")]
        public Font CaptionFont
        {
            get
            {
                return _CaptionFont;
            }
            set
            {
                // No Invalidate is called, so a new font or color appears on the next repaint.
                _CaptionFont = value;
            }
        }
        /// <summary>
        /// 窗体标题字体颜色
        /// </summary>
        [System.ComponentModel.Description("标题字体颜色")]
        public Color CaptionForeColor
        {
            get
            {
                return _CaptionForeColor;
            }
            set
            {
                _CaptionForeColor = value;
            }
        }

        private FormOpenAnimator _FormOpenAnimator;

        [System.ComponentModel.Description("打开窗体动画")]
        public FormOpenAnimator FormOpenAnimator
        {
            get { return _FormOpenAnimator; }
            set { _FormOpenAnimator = value; }
        }

        private FormCloseAnimator _FormCloseAnimator;

        [System.ComponentModel.Description("关闭窗体动画")]
        public FormCloseAnimator FormCloseAnimator
        {
            get { return _FormCloseAnimator; }
            set { _FormCloseAnimator = value; }
        }

        [System.ComponentModel.Description("动画时间")]
        public int AnimatorTime
        {
            get { return _AnimatorTime; }
            set { _AnimatorTime = value; }
        }

        [System.ComponentModel.Category("Appearance"),
        System.ComponentModel.Description("设置控件边框颜色")]
        public Color BorderColor
        {
            get
            {
                return _BorderColor;
            }
            set
            {
                // Like the caption settings, a change is picked up only at the next paint.
                if (!_BorderColor.Equals(value))
                {
                    _BorderColor = value;
                }
            }
        }

        [System.ComponentModel.Category("Appearance"),
         System.ComponentModel.Description("是否显示确定取消按钮")]
        public bool ShowOKCancelBtn
        {
            get
            {
                return _ShowOKCancelBtn;
            }
            set
            {
                if (!_ShowOKCancelBtn.Equals(value))
                {
                    _ShowOKCancelBtn = value;
                    // Relayout right away so MainPanel grows into or gives back the space of the
                    // bottom panel.
                    ResizeSelf();
                }
            }
        }

        /// <summary>
        /// 获取或设置面板上下左右的间距
        /// </summary>
        [System.ComponentModel.Category("Appearance"),
         System.ComponentModel.Description("主面板边距")]
        public int PanelMargin
        {
            get
            {
                return _PanelMargin;
            }
            set
            {
                // Rejects zero, negatives and values not below Width. For example, with Width 600
                // a value of 600 is ignored, while 10 is accepted and ResizeSelf makes MainPanel
                // 580 wide at x=10.
                if (value > 0 && value < this.Width && !_PanelMargin.Equals(value))
                {
                    _PanelMargin = value;
                    ResizeSelf();
                }
            }
        }

        /// <summary>
        /// 虚拟键盘输入模式
        /// </summary>
        [System.ComponentModel.Description("虚拟键盘输入模式:English = 0,Chinese = 1,Numeric = 2,"), ]
        public int KeyboardInputMode
        {
            get { return _KeyboardInputMode; }
            // Out-of-range values are silently ignored and the previous mode is kept.
            set { if (value >= 0 && value <= 2) _KeyboardInputMode = value; }
        }
        #endregion

        #region 事件扩展

        protected override void WndProc(ref Message m)
        {
            switch (m.Msg)
            {
                // The default window procedure works out the hit area first; a plain client hit is
                // then reported as caption so Windows drags the form from any background spot.
                // Child controls are separate windows and get their own hit tests, so they still
                // receive clicks.
                case Win32.WM_NCHITTEST:
                    this.DefWndProc(ref m);
                    if (m.Result.ToInt32() == Win32.HTCLIENT)
                    {
                        m.Result = new IntPtr(Win32.HTCAPTION);
                    }
                    break;
                // Swallowing this stops the default caption double-click action, which would
                // otherwise fire anywhere on the background because client points report as
                // caption.
                case Win32.WM_NCLBUTTONDBLCLK:
                    break;
                default:
                    base.WndProc(ref m);
                    break;
            }
        }



        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // 放大则考虑重绘圆角
            if (needCutRegion)
            {
                // Cleared before drawing so later paints reuse the region until the next resize.
                needCutRegion = false;
                if (!lowRendering)
                {
                    MakeRoundCorner();
                }
            }
            if (!lowRendering)
            {
                //绘制窗体边框
                ImageAttributes att = new ImageAttributes();
                // TileFlipXY stops stretched strips from getting faded edges where GDI+ samples
                // beyond the image bounds.
                att.SetWrapMode(WrapMode.TileFlipXY);
                // The header height follows the close button (28 + 1 = 29 with designer sizes),
                // with 5-pixel end caps and a middle image stretched over Width - 10.
                Rectangle leftUpBorderBlockRect = new Rectangle(0, 0, 5, btnClose.Height + 1);
                //绘制上左横block
                e.Graphics.DrawImage(Resources.headLeft_bg, leftUpBorderBlockRect);
                //绘制上右横block
                Rectangle rightUpBorderBlockRect = new Rectangle(this.Width - 5, 0, 5, btnClose.Height + 1);
                e.Graphics.DrawImage(Resources.headRight_bg, rightUpBorderBlockRect);
                //绘制上中背景block
                Rectangle middleUpBorderBlockRect = new Rectangle(5, 0, this.Width - 10, btnClose.Height + 1);
                e.Graphics.DrawImage(Resources.headBack_bg, middleUpBorderBlockRect, 0, 0, Resources.headBack_bg.Width, Resources.headBack_bg.Height, GraphicsUnit.Pixel, att);


                //绘制左边竖block
                Rectangle leftBorderBlockRect = new Rectangle(0, MainPanel.Top, PanelMargin, MainPanel.Height);
                // The side strips cover only MainPanel's vertical span and are PanelMargin wide,
                // matching the gap ResizeSelf leaves beside the panel.
                e.Graphics.DrawImage(Resources.formLeft_bg, leftBorderBlockRect, 0, 0, Resources.formLeft_bg.Width, Resources.formLeft_bg.Height, GraphicsUnit.Pixel, att);
                //绘制右边竖block
                Rectangle rightBorderBlockRect = new Rectangle(this.Width - PanelMargin, MainPanel.Top, this.Width, MainPanel.Height);
                e.Graphics.DrawImage(Resources.formRight_bg, rightBorderBlockRect, 0, 0, Resources.formRight_bg.Width, Resources.formRight_bg.Height, GraphicsUnit.Pixel, att);

                //绘制下左横block
                Rectangle leftDownBorderBlockRect = new Rectangle(0, BottomPanel.Top, 5, BottomPanel.Height);
                // The bottom strips reuse BottomPanel's bounds, so they still paint that area when
                // the panel is hidden.
                e.Graphics.DrawImage(Resources.botLeft_bg, leftDownBorderBlockRect);
                //绘制下右横block
                Rectangle rightDownBorderBlockRect = new Rectangle(this.Width - 5, BottomPanel.Top, 5, BottomPanel.Height);
                e.Graphics.DrawImage(Resources.botRight_bg, rightDownBorderBlockRect);
                //绘制下中背景block
                Rectangle middleDownBorderBlockRect = new Rectangle(5, BottomPanel.Top, BottomPanel.Width - 10, BottomPanel.Height);
                e.Graphics.DrawImage(Resources.botback_bg, middleDownBorderBlockRect, 0, 0, Resources.botback_bg.Width, Resources.botback_bg.Height, GraphicsUnit.Pixel, att);

                //绘制窗体标题
                string mainCaption = MainCaption;
                // If both MainCaption and Text are empty, no caption is drawn; otherwise it is
                // placed at a fixed offset of (10, 8) inside the header.
                if (string.IsNullOrEmpty(mainCaption))
                {
                    mainCaption = this.Text;
                }
                if (mainCaption != "")
                {
                    System.Drawing.SolidBrush brush = new System.Drawing.SolidBrush(CaptionForeColor);
                    e.Graphics.DrawString(mainCaption, this.CaptionFont, brush, 10F, 8F);
                    brush.Dispose();
                }
            }
            // Drawn in both rendering modes. The -1 is needed because DrawRectangle covers width +
            // 1 pixels, so without it the right and bottom lines would fall outside the client
            // area.
            using (Pen p = new Pen(BorderColor, 1))
            {
                e.Graphics.DrawRectangle(p, new Rectangle(0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1));
            }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // 重新启用圆角绘制
            needCutRegion = true;
            // Relayout on every size change; the corner region waits for the next paint.
            ResizeSelf();
        }

        /// <summary>
        /// 制作圆角
        /// </summary>
        private void MakeRoundCorner()
        {
            // Builds a polygon along the window outline with a small staircase at each corner. The
            // top-left corner, for example, steps (0,5) to (1,5), (1,3), (2,3), (2,2), (3,2),
            // (3,1), (5,1) and (5,0), cutting a 5-pixel rounded notch. Width and Height are used
            // because the form has no border, so window and client sizes match.
            List<Point> pointLst = new List<Point>();
            int width = this.Width;
            int height = this.Height;
            // 左上角相对点
            pointLst.Add(new Point(0, 5));
            pointLst.Add(new Point(1, 5));
            pointLst.Add(new Point(1, 3));
            pointLst.Add(new Point(2, 3));
            pointLst.Add(new Point(2, 2));
            pointLst.Add(new Point(3, 2));
            pointLst.Add(new Point(3, 1));
            pointLst.Add(new Point(5, 1));
            pointLst.Add(new Point(5, 0));
            // 右上角相对点
            pointLst.Add(new Point(width - 5, 0));
            pointLst.Add(new Point(width - 5, 1));
            pointLst.Add(new Point(width - 3, 1));
            pointLst.Add(new Point(width - 3, 2));
            pointLst.Add(new Point(width - 2, 2));
            pointLst.Add(new Point(width - 2, 3));
            pointLst.Add(new Point(width - 1, 3));
            pointLst.Add(new Point(width - 1, 5));
            pointLst.Add(new Point(width, 5));
            // 右下角相对点
            pointLst.Add(new Point(width, height - 5));
            pointLst.Add(new Point(width - 1, height - 5));
            pointLst.Add(new Point(width - 1, height - 3));
            pointLst.Add(new Point(width - 2, height - 3));
            pointLst.Add(new Point(width - 2, height - 2));
            pointLst.Add(new Point(width - 3, height - 2));
            pointLst.Add(new Point(width - 3, height - 1));
            pointLst.Add(new Point(width - 5, height - 1));
            pointLst.Add(new Point(width - 5, height));
            // 左下角相对点
            pointLst.Add(new Point(5, height));
            pointLst.Add(new Point(5, height - 1));
            pointLst.Add(new Point(3, height - 1));
            pointLst.Add(new Point(3, height - 2));
            pointLst.Add(new Point(2, height - 2));
            pointLst.Add(new Point(2, height - 3));
            pointLst.Add(new Point(1, height - 3));
            pointLst.Add(new Point(1, height - 5));
            pointLst.Add(new Point(0, height - 5));


            Point[] points = pointLst.ToArray();

            GraphicsPath path = new GraphicsPath();
            path.AddPolygon(points);
            // Pixels outside this region are neither drawn nor hit-tested, which gives the rounded
            // look.
            this.Region = new Region(path);
        }
        #endregion

        #region 事件
        private void btnClose_Click(object sender, EventArgs e)
        {
            // Closing raises FormClosed, which plays any chosen close animation.
            Close();
        }



        private void UFormBase_Load(object sender, EventArgs e)
        {
            // Runs on the window handle before the form is first shown, lasting AnimatorTime
            // milliseconds; any other value plays nothing.
            switch (_FormOpenAnimator)
            {
                case FormOpenAnimator.LeftToRightOpen:
                    FormAnimator.LeftToRightOpen(this.Handle, _AnimatorTime);
                    break;
                case FormOpenAnimator.RightToLeftOpen:
                    FormAnimator.RightToLeftOpen(this.Handle, _AnimatorTime);
                    break;
                case FormOpenAnimator.UpToDownOpen:
                    FormAnimator.UpToDownOpen(this.Handle, _AnimatorTime);
                    break;
                case FormOpenAnimator.DownToUpOpen:
                    FormAnimator.DownToUpOpen(this.Handle, _AnimatorTime);
                    break;
                case FormOpenAnimator.DevelopOpen:
                    FormAnimator.DevelopOpen(this.Handle, _AnimatorTime);
                    break;
                case FormOpenAnimator.FadeOpen:
                    FormAnimator.FadeOpen(this.Handle, _AnimatorTime);
                    break;
                default:
                    break;
            }
            // Applies the layout to the final size, which may differ from the designer size once a
            // derived form has been set up.
            ResizeSelf();
        }

        private void UFormBase_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Mirrors the open animations, using the same duration.
            switch (_FormCloseAnimator)
            {
                case FormCloseAnimator.LeftToRightClose:
                    FormAnimator.LeftToRightClose(this.Handle, _AnimatorTime);
                    break;
                case FormCloseAnimator.RightToLeftClose:
                    FormAnimator.RightToLeftClose(this.Handle, _AnimatorTime);
                    break;
                case FormCloseAnimator.UpToDownClose:
                    FormAnimator.UpToDownClose(this.Handle, _AnimatorTime);
                    break;
                case FormCloseAnimator.DownToUpClose:
                    FormAnimator.DownToUpClose(this.Handle, _AnimatorTime);
                    break;
                case FormCloseAnimator.ConstrictionClose:
                    FormAnimator.ConstrictionClose(Handle, _AnimatorTime);
                    break;
                case FormCloseAnimator.FadeClose:
                    FormAnimator.FadeClose(Handle, _AnimatorTime);
                    break;
                default:
                    break;
            }
        }

        private void UFormBase_Shown(object sender, EventArgs e)
        {
        }

        private void MainPanel_Paint(object sender, PaintEventArgs e)
        {
        }
        /// <summary>
        /// GetFocus returns the focused window of the calling thread; FromChildHandle maps it to
        /// the owning .NET control. The result is null when nothing has focus or the handle is not
        /// owned by a .NET control.
        /// </summary>
        private Control GetFocusedControl()
        {
            Control focusedControl = null;

            IntPtr focusedHandle = Win32.GetFocus();
            if (focusedHandle != IntPtr.Zero)
                focusedControl = Control.FromChildHandle(focusedHandle);

            return focusedControl;
        }

        private void UFormBase_KeyPress(object sender, KeyPressEventArgs e)
        {
            // KeyPreview is on, so the form sees Enter before the focused control and clicks it
            // only if it is a button-like control; other controls are left alone.
            if (e.KeyChar == (char)'\r')
            {
                Control c = GetFocusedControl();
                if ((c != null) && (c is IButtonControl)) (c as IButtonControl).PerformClick();
            }
        }
        #endregion

        /// <summary>
        /// The close button is pinned to the top-right corner and MainPanel sits at (PanelMargin,
        /// btnClose.Height + 1). At 600x360 with a 28-pixel close button, a 71-pixel bottom panel
        /// and margin 4, MainPanel becomes 592x261 at (4,29). With the buttons hidden it becomes
        /// 592x326, leaving 6 pixels for the bottom edge.
        /// </summary>
        public void ResizeSelf()
        {
            btnClose.Location = new System.Drawing.Point(this.Width - btnClose.Width, 0);
            if (_ShowOKCancelBtn)
            {
                BottomPanel.Visible = true;
                MainPanel.Height = this.Height - btnClose.Height - BottomPanel.Height;
                MainPanel.Width = this.Width - PanelMargin * 2;
                MainPanel.Location = new System.Drawing.Point(PanelMargin, btnClose.Height + 1);
            }
            else
            {
                BottomPanel.Visible = false;
                MainPanel.Height = this.Height - btnClose.Height - 6;
                MainPanel.Width = this.Width - PanelMargin * 2;
                MainPanel.Location = new System.Drawing.Point(PanelMargin, btnClose.Height + 1);
            }
        }

        private void CustomApplyUIText()
        {
        }
        /// <summary>
        /// Replaces the designer texts with strings from the resource class, so the button captions
        /// follow the resource language.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UFormBase_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UFormBase_btnOK_Text;
        }
    }
}
