/*
 * A borderless dialog base form that paints its own skinned header, side strips, bottom strip and
 * border. It clips the window to a polygon with stepped corners and keeps a white main panel laid
 * out between a top-right close button and an optional OK/Cancel strip. The constructor runs the
 * designer setup and then replaces the button captions with resource strings. OnResize re-lays out
 * through ResizeSelf and marks the corner region stale, and the next OnPaint rebuilds it once.
 * Load and FormClosed run the selected open or close animation on the window handle, hit-testing
 * lets the form be dragged by its client area, and Enter clicks whichever button control has
 * focus.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Design;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing.Imaging;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// The panels and buttons are public fields, so outside code can reach them directly.
    /// ResizeSelf overwrites MainPanel's size and position on every resize and on Load, so sizes
    /// set elsewhere do not last.
    /// </summary>
    public class UFormBase : Form, IAutoResize
    {
        #region 设计器生成的代码=================================

        /// <summary>
        /// InitializeComponent never assigns this container, so it stays null and Dispose skips it.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public System.Windows.Forms.Panel MainPanel;
        public UButton btnClose;
        public UButton btnCancel;
        public UButton btnOK;
        public System.Windows.Forms.Panel BottomPanel;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Wires the Paint, Click, Load, Shown, FormClosed and KeyPress handlers; the designer
        /// positions are replaced by ResizeSelf later. btnCancel carries DialogResult.Cancel, so
        /// clicking it closes a modal dialog with that result, while btnOK has None and sets no
        /// result on its own.
        /// </summary>
        private void InitializeComponent()
        {
            this.MainPanel = new System.Windows.Forms.Panel();
            this.BottomPanel = new System.Windows.Forms.Panel();
            this.btnCancel = new UButton();
            this.btnOK = new UButton();
            this.btnClose = new UButton();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.BackColor = System.Drawing.Color.White;
            this.MainPanel.Location = new System.Drawing.Point(0, 29);
            this.MainPanel.Name = "MainPanel";
            this.MainPanel.Size = new System.Drawing.Size(598, 260);
            this.MainPanel.TabIndex = 3;
            this.MainPanel.Paint += new System.Windows.Forms.PaintEventHandler(this.MainPanel_Paint);
            // 
            // BottomPanel
            // 
            this.BottomPanel.BackColor = System.Drawing.Color.Transparent;
            this.BottomPanel.Controls.Add(this.btnCancel);
            this.BottomPanel.Controls.Add(this.btnOK);
            this.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.BottomPanel.Location = new System.Drawing.Point(0, 289);
            this.BottomPanel.Name = "BottomPanel";
            this.BottomPanel.Size = new System.Drawing.Size(600, 71);
            this.BottomPanel.TabIndex = 4;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSizeWithBackgroudImage = true;
            this.btnCancel.BackColor = System.Drawing.Color.Transparent;
            this.btnCancel.BackgroundImage = Properties.Resources.formBtn;
            this.btnCancel.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.BorderSize = 1F;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.DisabledBackgroundImage = null;
            this.btnCancel.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnCancel.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnCancel.GroupName = "";
            this.btnCancel.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel.HightLightBackgroundImage = null;
            this.btnCancel.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnCancel.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.Image = null;
            this.btnCancel.IsHightLight = false;
            this.btnCancel.IsLinearGradientBack = true;
            this.btnCancel.IsRoundCorner = false;
            this.btnCancel.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel.LinearGradientScale = 1F;
            this.btnCancel.Location = new System.Drawing.Point(304, 16);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnCancel.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnCancel.MouseDownBackgroundImage = Properties.Resources.formBtn_a;
            this.btnCancel.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnCancel.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnCancel.MouseEnterBackgroundImage = null;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(78, 37);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextImagePadding = 0;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel.Title = "";
            this.btnCancel.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnCancel.ToolTips = "";
            this.btnCancel.VKCode = 0;
            // 
            // btnOK
            // 
            this.btnOK.AutoSizeWithBackgroudImage = true;
            this.btnOK.BackColor = System.Drawing.Color.Transparent;
            this.btnOK.BackgroundImage = Properties.Resources.formBtn;
            this.btnOK.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK.BorderSize = 1F;
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOK.DisabledBackgroundImage = null;
            this.btnOK.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnOK.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnOK.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnOK.GroupName = "";
            this.btnOK.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOK.HightLightBackgroundImage = null;
            this.btnOK.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnOK.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnOK.Image = null;
            this.btnOK.IsHightLight = false;
            this.btnOK.IsLinearGradientBack = true;
            this.btnOK.IsRoundCorner = false;
            this.btnOK.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOK.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOK.LinearGradientScale = 1F;
            this.btnOK.Location = new System.Drawing.Point(216, 16);
            this.btnOK.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOK.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnOK.MouseDownBackgroundImage = Properties.Resources.formBtn_a;
            this.btnOK.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnOK.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnOK.MouseEnterBackgroundImage = null;
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(78, 37);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextImagePadding = 0;
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOK.Title = "";
            this.btnOK.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnOK.ToolTips = "";
            this.btnOK.VKCode = 0;
            // 
            // btnClose
            // 
            this.btnClose.AutoSizeWithBackgroudImage = true;
            this.btnClose.BackColor = System.Drawing.Color.Transparent;
            this.btnClose.BackgroundImage = Properties.Resources.formClose;
            this.btnClose.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.BorderSize = 1F;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnClose.DisabledBackgroundImage = null;
            this.btnClose.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnClose.GroupName = "";
            this.btnClose.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnClose.HightLightBackgroundImage = null;
            this.btnClose.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnClose.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.Image = null;
            this.btnClose.IsHightLight = false;
            this.btnClose.IsLinearGradientBack = true;
            this.btnClose.IsRoundCorner = false;
            this.btnClose.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnClose.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnClose.LinearGradientScale = 1F;
            this.btnClose.Location = new System.Drawing.Point(536, 0);
            this.btnClose.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClose.MouseDownBackgroundImage = Properties.Resources.formClose_a;
            this.btnClose.MouseDownFont = new System.Drawing.Font("宋体", 9F);
            this.btnClose.MouseDownForeColor = System.Drawing.SystemColors.ControlText;
            this.btnClose.MouseEnterBackgroundImage = null;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(62, 28);
            this.btnClose.TabIndex = 10000;
            this.btnClose.TabStop = false;
            this.btnClose.TextImagePadding = 0;
            this.btnClose.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnClose.Title = "";
            this.btnClose.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnClose.ToolTips = "";
            this.btnClose.VKCode = 0;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // UFormBase
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = Properties.Resources.formRight_bg;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.ClientSize = new System.Drawing.Size(600, 360);
            this.Controls.Add(this.BottomPanel);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.MainPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.KeyPreview = true;
            this.Name = "UFormBase";
            this.Load += new System.EventHandler(this.UFormBase_Load);
            this.Shown += new System.EventHandler(this.UFormBase_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.UFormBase_FormClosed);
            this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.UFormBase_KeyPress);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region 变量定义=========================================
        /// <summary>
        /// Set on every resize and cleared by the first paint after it, so the window region is
        /// rebuilt once per size change rather than on every paint.
        /// </summary>
        bool needCutRegion = true;

        /// <summary>
        /// When this is empty, OnPaint draws Text as the header caption instead.
        /// </summary>
        String _mainCaption = "";

        Font _CaptionFont = new Font("宋体", 9, FontStyle.Bold, GraphicsUnit.Point);

        Color _CaptionForeColor = Color.FromArgb(33, 108, 175);

        /// <summary>
        /// Load and FormClosed start an animation only for the enum members they list; any other
        /// value shows or closes the form without one.
        /// </summary>
        FormOpenAnimator _FormOpenAnimator;

        FormCloseAnimator _FormCloseAnimator;

        /// <summary>
        /// Passed unchanged as the duration argument to every FormAnimator call.
        /// </summary>
        int _AnimatorTime = 200;

        Color _BorderColor = Color.Silver;

        bool _ShowOKCancelBtn = true;

        /// <summary>
        /// Width of the side strips left and right of MainPanel; both ResizeSelf and the side
        /// images in OnPaint use it.
        /// </summary>
        int _PanelMargin = 4;

        /// <summary>
        /// Still false when the constructor reads it, so the UserPaint styles are always enabled. A
        /// later change through IsLowRendering only affects OnPaint: the skin images, caption and
        /// stepped region are skipped and just the border is drawn.
        /// </summary>
        private bool lowRendering = false;

        /// <summary>
        /// Only 0 to 2 are accepted; the setter ignores any other value and keeps the previous
        /// mode.
        /// </summary>
        private int _KeyboardInputMode = 0; //默认为英文键盘

        #endregion

        #region 构造函数=========================================

        /// <summary>
        /// InitializeComponent must run first, because ApplyUIText writes into buttons that it
        /// creates.
        /// </summary>
        public UFormBase()
        {
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            this.DoubleBuffered = true;
            if (!lowRendering)
            {
                SetStyle(ControlStyles.UserPaint, true);
                SetStyle(ControlStyles.AllPaintingInWmPaint, true);
                SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            }
        }
        #endregion

        #region 属性定义=========================================

        public bool IsLowRendering
        {
            get { return lowRendering; }
            set { lowRendering = value; }
        }

        /// <summary>
        /// Also assigns Text, so the window text stays in step with the painted caption.
        /// </summary>
        [Description("窗体标题")]
        public String MainCaption
        {
            set
            {
                _mainCaption = value;
                this.Text = value;
            }
            get { return _mainCaption; }
        }

        [Description("标题字体")]
        public Font CaptionFont
        {
            set { _CaptionFont = value; }
            get { return _CaptionFont; }
        }

        [Description("标题字体颜色")]
        public Color CaptionForeColor
        {
            set { _CaptionForeColor = value; }
            get { return _CaptionForeColor; }
        }

        [Description("打开窗体动画")]
        public FormOpenAnimator FormOpenAnimator
        {
            set { _FormOpenAnimator = value; }
            get { return _FormOpenAnimator; }
        }

        [Description("关闭窗体动画")]
        public FormCloseAnimator FormCloseAnimator
        {
            set { _FormCloseAnimator = value; }
            get { return _FormCloseAnimator; }
        }

        [Description("动画时间")]
        public int AnimatorTime
        {
            set { _AnimatorTime = value; }
            get { return _AnimatorTime; }
        }

        /// <summary>
        /// 设置控件边框颜色
        /// </summary>
        [Description("设置控件边框颜色"), Category("Appearance")]
        public Color BorderColor
        {
            get
            {
                return _BorderColor;
            }
            // Nothing is invalidated here, so a new colour appears only on the next paint.
            set
            {
                if (!_BorderColor.Equals(value))
                {
                    _BorderColor = value;
                }
            }
        }

        [Category("Appearance"), Description("是否显示确定取消按钮")]
        public bool ShowOKCancelBtn
        {
            get
            {
                return _ShowOKCancelBtn;
            }
            // A change re-lays out at once: the bottom strip is shown or hidden and MainPanel is
            // resized.
            set
            {
                if (!_ShowOKCancelBtn.Equals(value))
                {
                    _ShowOKCancelBtn = value;
                    ResizeSelf();
                }
            }
        }

        [Category("Appearance"), Description("主面板边距")]
        public int PanelMargin
        {
            get
            {
                return _PanelMargin;
            }
            set
            {
                // Only values from 1 to Width-1 that differ from the current margin are taken. For
                // example, at Width 600, a value of 0 or 600 is silently ignored and no layout
                // happens.
                if (value > 0 && value < Width && !_PanelMargin.Equals(value))
                {
                    _PanelMargin = value;
                    ResizeSelf();
                }
            }
        }


        [Description("虚拟键盘输入模式:English = 0,Chinese = 1,Numeric = 2,")]
        public int KeyboardInputMode
        {
            get { return _KeyboardInputMode; }
            set
            {
                if (value >= 0 && value <= 2)
               { _KeyboardInputMode = value; }
            }
        }
        #endregion
        #region 屏蔽事件=======================================

        /// <summary>
        /// On WM_NCHITTEST the default result is read first; HTCLIENT (1) is rewritten to HTCAPTION
        /// (2). Any client point not covered by a child control then drags the window.
        /// Double-clicks on that caption area are swallowed so they do not maximize or restore the
        /// borderless form.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            const int WM_NCHITTEST = 0x84;

            const int WM_NCLBUTTONDBLCLK = 0xA3;

            switch (m.Msg)
            {
                case WM_NCHITTEST://命中测试  
                    {
                        DefWndProc(ref m);
                        if (m.Result.ToInt32() == (int)1) m.Result = (IntPtr)(int)2; //客户区按标题栏处理，可拖动窗体  

                    }
                    break;
                case WM_NCLBUTTONDBLCLK://屏蔽标题栏双击  
                    {
                    }
                    break;

                default:
                    {
                        base.WndProc(ref m);
                    }
                    break;
            }
        }

        #endregion

        #region 样式实现代码===================================
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            // Resetting the flag before building the region ensures the polygon is rebuilt only
            // once per resize.
            if (needCutRegion)
            {
                needCutRegion = false;
                if (!lowRendering)
                {
                    MakeRoundCorner();
                }
            }

            if (!lowRendering)
            {
                // Drawing the stretched strips with TileFlipXY wrapping keeps GDI+ from blending
                // transparent pixels into the scaled image edges.
                ImageAttributes imageAttr = new ImageAttributes();
                imageAttr.SetWrapMode(WrapMode.TileFlipXY);

                // The header band is one pixel taller than btnClose. It has 5-pixel caps at each
                // end and the tiled back image between them.
                Rectangle top_rect_left = new Rectangle(0, 0, 5, btnClose.Height + 1);
                e.Graphics.DrawImage(Properties.Resources.headLeft_bg, top_rect_left);

                Rectangle top_rect_right = new Rectangle(this.Width - 5, 0, 5, btnClose.Height + 1);
                e.Graphics.DrawImage(Properties.Resources.headRight_bg, top_rect_right);

                Rectangle top_rect_back = new Rectangle(5, 0, this.Width - 10, btnClose.Height + 1);
                e.Graphics.DrawImage(Properties.Resources.headBack_bg, top_rect_back, 0, 0, Properties.Resources.headBack_bg.Width, Properties.Resources.headBack_bg.Height, GraphicsUnit.Pixel, imageAttr);

                Rectangle main_rect_left = new Rectangle(0, MainPanel.Top, PanelMargin, MainPanel.Height);
                e.Graphics.DrawImage(Properties.Resources.formLeft_bg, main_rect_left, 0, 0, Properties.Resources.formLeft_bg.Width, Properties.Resources.formLeft_bg.Height, GraphicsUnit.Pixel, imageAttr);

                Rectangle main_rect_right = new Rectangle(this.Width - PanelMargin, MainPanel.Top, this.Width, MainPanel.Height);
                e.Graphics.DrawImage(Properties.Resources.formRight_bg, main_rect_right, 0, 0, Properties.Resources.formRight_bg.Width, Properties.Resources.formRight_bg.Height, GraphicsUnit.Pixel, imageAttr);

                Rectangle bot_rect_left = new Rectangle(0, BottomPanel.Top, 5, BottomPanel.Height);
                e.Graphics.DrawImage(Properties.Resources.botLeft_bg, bot_rect_left);

                Rectangle bot_rect_right = new Rectangle(this.Width - 5, BottomPanel.Top, 5, BottomPanel.Height);
                e.Graphics.DrawImage(Properties.Resources.botRight_bg, bot_rect_right);

                Rectangle bot_rect_back = new Rectangle(5, BottomPanel.Top, BottomPanel.Width - 10, BottomPanel.Height);
                e.Graphics.DrawImage(Properties.Resources.botback_bg, bot_rect_back, 0, 0, Properties.Resources.botback_bg.Width, Properties.Resources.botback_bg.Height, GraphicsUnit.Pixel, imageAttr);

                // The caption is drawn at (10, 8) inside the header, and nothing is drawn when
                // both MainCaption and Text are empty.
                String captionStr = MainCaption;
                if (string.IsNullOrEmpty(captionStr))
                    captionStr = this.Text;
                if (captionStr != "")
                {
                    SolidBrush brush = new SolidBrush(CaptionForeColor);
                    e.Graphics.DrawString(captionStr, CaptionFont, brush, 10, 8);
                    brush.Dispose();
                }
            }
            // The border is drawn even in low rendering. Width-1 and Height-1 keep the right and
            // bottom lines inside the client area, since DrawRectangle covers the far edge pixel.
            using (Pen p = new Pen(BorderColor))
            {
                e.Graphics.DrawRectangle(p, new Rectangle(0, 0, ClientRectangle.Width - 1, ClientRectangle.Height - 1));
            };
        }

        /// <summary>
        /// Keeps the child layout and the clipping region in step with the new size.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            needCutRegion = true;
            ResizeSelf();
        }

        /// <summary>
        /// Traces the outline clockwise, starting on the left edge at y=5, and cuts a stair-step
        /// notch about 5 pixels deep into each corner. At 600×360 the top edge runs from (5,0) to
        /// (595,0) and the right edge from (600,5) to (600,355). The region clips both painting and
        /// mouse hit-testing.
        /// </summary>
        private void MakeRoundCorner()
        {
            List<Point> pointList = new List<Point>();
            int width = Width;
            int height = Height;
            pointList.Add(new Point(0, 5)); 
            pointList.Add(new Point(1, 5)); 
            pointList.Add(new Point(1, 3));
            pointList.Add(new Point(2, 3));
            pointList.Add(new Point(2, 2));
            pointList.Add(new Point(3, 2));
            pointList.Add(new Point(3, 1));
            pointList.Add(new Point(5, 1));
            pointList.Add(new Point(5, 0));

            pointList.Add(new Point(width - 5, 0));
            pointList.Add(new Point(width - 5, 1));
            pointList.Add(new Point(width - 3, 1));
            pointList.Add(new Point(width - 3, 2));
            pointList.Add(new Point(width - 2, 2));
            pointList.Add(new Point(width - 2, 3));
            pointList.Add(new Point(width - 1, 3));
            pointList.Add(new Point(width - 1, 5));
            pointList.Add(new Point(width, 5));

            pointList.Add(new Point(width, height - 5));
            pointList.Add(new Point(width - 1, height - 5));
            pointList.Add(new Point(width - 1, height - 3));
            pointList.Add(new Point(width - 2, height - 3));
            pointList.Add(new Point(width - 2, height - 2));
            pointList.Add(new Point(width - 3, height - 2));
            pointList.Add(new Point(width - 3, height - 1));
            pointList.Add(new Point(width - 5, height - 1));
            pointList.Add(new Point(width - 5, height));

            pointList.Add(new Point(5, height));
            pointList.Add(new Point(5, height - 1));
            pointList.Add(new Point(3, height - 1));
            pointList.Add(new Point(3, height - 2));
            pointList.Add(new Point(2, height - 2));
            pointList.Add(new Point(2, height - 3));
            pointList.Add(new Point(1, height - 3));
            pointList.Add(new Point(1, height - 5));
            pointList.Add(new Point(0, height - 5));

            Point[] tmp = pointList.ToArray();
            GraphicsPath gp = new GraphicsPath();
            gp.AddPolygon(tmp);
            this.Region = new Region(gp);
        }

        #endregion

        #region 事件处理=======================================

        private void btnClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The animation runs first. ResizeSelf then places the close button, MainPanel and bottom
        /// strip for the size the form actually has once loaded.
        /// </summary>
        private void UFormBase_Load(object sender, EventArgs e)
        {
            switch (_FormOpenAnimator)
            {
                case FormOpenAnimator.LeftToRightOpen: FormAnimator.LeftToRightOpen(Handle, _AnimatorTime); break;
                case FormOpenAnimator.RightToLeftOpen: FormAnimator.RightToLeftOpen(Handle, _AnimatorTime); break;
                case FormOpenAnimator.UpToDownOpen: FormAnimator.UpToDownOpen(Handle, _AnimatorTime); break;
                case FormOpenAnimator.DownToUpOpen: FormAnimator.DownToUpOpen(Handle, _AnimatorTime); break;
                case FormOpenAnimator.DevelopOpen: FormAnimator.DevelopOpen(Handle, _AnimatorTime); break;
                case FormOpenAnimator.FadeOpen: FormAnimator.FadeOpen(Handle, _AnimatorTime); break;
            }
            ResizeSelf();
        }


        /// <summary>
        /// Runs after the form has closed, still using its handle for the close animation.
        /// </summary>
        private void UFormBase_FormClosed(object sender, FormClosedEventArgs e)
        {
            switch (_FormCloseAnimator)
            {
                case FormCloseAnimator.LeftToRightClose: FormAnimator.LeftToRightClose(Handle, _AnimatorTime); break;
                case FormCloseAnimator.RightToLeftClose: FormAnimator.RightToLeftClose(Handle, _AnimatorTime); break;
                case FormCloseAnimator.UpToDownClose: FormAnimator.UpToDownClose(Handle, _AnimatorTime); break;
                case FormCloseAnimator.DownToUpClose: FormAnimator.DownToUpClose(Handle, _AnimatorTime); break;
                case FormCloseAnimator.ConstrictionClose: FormAnimator.ConstrictionClose(Handle, _AnimatorTime); break;
                case FormCloseAnimator.FadeClose: FormAnimator.FadeClose(Handle, _AnimatorTime); break;
            }
        }

        private void UFormBase_Shown(object sender, EventArgs e)
        {

        }
        #endregion

        private void MainPanel_Paint(object sender, PaintEventArgs e)
        {

        }

        #region 响应回车按钮相关的代码

        //这段代码主要用于当页面上存在Panel、GroupBox等控件时，控件仍然可以响应用户按回车键

        //获取拥有输入焦点的控件
        private Control GetFocusedControl()
        {
            Control focusControl = null;
            // GetFocus returns the focused window handle. FromChildHandle maps it to the Control
            // that owns it, so focus inside a nested or composite control still resolves.
            IntPtr focusedHandle = Win32.GetFocus();
            if (focusedHandle != IntPtr.Zero)
                focusControl = Control.FromChildHandle(focusedHandle);
            return focusControl;
        }

        //回车时触发拥有输入焦点的按钮
        private void UFormBase_KeyPress(object sender, KeyPressEventArgs e)
        {
            // KeyPreview is set, so the form sees Enter before its children. The cast test passes
            // only for controls that implement IButtonControl, which then get PerformClick.
            if (e.KeyChar == '\r')
            {
                Control focusControl = GetFocusedControl();
                if (focusControl != null && (focusControl as IButtonControl is IButtonControl))
                {
                    ((IButtonControl)focusControl).PerformClick();
                }
            }
        }

        #endregion

        #region IAutoResize 成员

        /// <summary>
        /// Worked example with Height 360, Width 600, btnClose 28 high, BottomPanel 71 and margin
        /// 4. With the strip shown, MainPanel is 592×261 at (4, 29); with it hidden, the height
        /// becomes 360-28-6 = 326.
        /// </summary>
        public void ResizeSelf()
        {
            // Pins the close button to the top-right corner for any width.
            btnClose.Location = new Point(this.Width - btnClose.Width, 0);
            if (_ShowOKCancelBtn)
            {
                BottomPanel.Visible = true;
                MainPanel.Height = this.Height - btnClose.Height - BottomPanel.Height;
                MainPanel.Width = this.Width - (PanelMargin * 2);
                MainPanel.Location = new Point(PanelMargin, btnClose.Height + 1);
            }
            else
            {
                BottomPanel.Visible = false;
                MainPanel.Height = this.Height - btnClose.Height - 6;
                MainPanel.Width = this.Width - (PanelMargin * 2);
                MainPanel.Location = new Point(PanelMargin, btnClose.Height + 1);
            }
        }

        #endregion

        #region UI文本编辑，可重写CustomApplyUIText实现自定义控件

        /// <summary>
        /// An empty step that the constructor runs right after ApplyUIText.
        /// </summary>
        private void CustomApplyUIText()
        {
        }

        /// <summary>
        /// Replaces the designer captions of the Cancel and OK buttons with strings from the
        /// component's resource class.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UFormBase_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UFormBase_btnOK_Text;
        }
        #endregion
    }
}
