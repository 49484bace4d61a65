/*
 * Wraps a borderless TextBox in a UserControl that paints its own background and a single-color
 * border, and forwards Text, Font, Focused and BackColor to the inner box. ResizeSelf stretches
 * the inner box across the control and centers it vertically; it runs on load and on every resize.
 * When the inner box gains or loses focus, the control does a full Refresh so OnPaint can switch
 * between the normal and focused border colors.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    [ToolboxBitmap(typeof(TextBox))]
    public class UTextBox : UserControl, IAutoResize
    {
        private IContainer components;
        public TextBox TextBox;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.TextBox = new TextBox();
            this.SuspendLayout();
            // 
            // TextBox
            // 
            this.TextBox.BorderStyle = BorderStyle.None;
            this.TextBox.Font = new Font("宋体", 12F);
            this.TextBox.Location = new Point(36, 12);
            this.TextBox.Margin = new Padding(0);
            this.TextBox.Name = "TextBox";
            this.TextBox.Size = new Size(100, 19);
            this.TextBox.TabIndex = 0;
            this.TextBox.Click += new EventHandler(this.TextBox_Click);
            // 
            // UTextBox
            // 
            this.AutoScaleMode = AutoScaleMode.None;
            this.BackColor = SystemColors.Window;
            this.Controls.Add(this.TextBox);
            this.ForeColor = SystemColors.WindowText;
            this.Name = "UTextBox";
            this.Size = new Size(180, 35);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        public UTextBox()
        {
            InitializeComponent();
            // Without these repaints, the border would keep its color from before the focus
            // change, because nothing else invalidates the outer control on focus.
            this.TextBox.GotFocus += (sender, args) => { this.Refresh(); };
            this.TextBox.LostFocus += (sender, args) => { this.Refresh(); };
        }

        /// <summary>
        /// 设置控件文本
        /// </summary>
        [Description("设置控件文本"), Browsable(true),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
        EditorBrowsable(EditorBrowsableState.Always),
        Bindable(true), Category("Appearance")]
        public override string Text
        {
            get
            {
                return this.TextBox.Text;
            }
            set
            {
                this.TextBox.Text = value;
            }
        }

        /// <summary>
        /// 设置控件字体
        /// </summary>
        [Description("设置控件字体")]
        [Category("Appearance")]
        public override Font Font
        {
            get
            {
                return this.TextBox.Font;
            }
            set
            {
                // Changing the font does no layout; the inner box's height follows the new font
                // only at the next ResizeSelf.
                this.TextBox.Font = value;
            }
        }

        /// <summary>
        /// 设置控件背景色
        /// </summary>
        [Description("设置控件背景色")]
        [Category("Appearance")]
        public override Color BackColor
        {
            get
            {
                return base.BackColor;
            }

            set
            {
                base.BackColor = value;
                this.TextBox.BackColor = value;
            }
        }

        /// <summary>
        /// 设置控件边框颜色
        /// </summary>
        [Category("Appearance")]
        [Description("设置控件边框颜色")]
        public Color BorderColor
        {
            get
            {
                return this._BorderColor;
            }

            set
            {
                if (!this._BorderColor.Equals(value))
                {
                    this._BorderColor = value;
                    // Setting BorderColor also overwrites the focused color, so
                    // GotFocusBorderColor must be assigned after BorderColor to keep a separate
                    // focus color.
                    this._GotFocusBorderColor = value;
                    this.Invalidate();
                }
            }
        }
        Color _BorderColor = Color.Silver;
        /// <summary>
        /// 设置控件边框颜色
        /// </summary>
        [Description("设置控件边框颜色")]
        [Category("Appearance")]
        public Color GotFocusBorderColor
        {
            get
            {
                return this._GotFocusBorderColor;
            }

            set
            {
                if (!this._GotFocusBorderColor.Equals(value))
                {
                    this._GotFocusBorderColor = value;
                }
            }
        }
        Color _GotFocusBorderColor = Color.Silver;

        /// <summary>
        /// 设置控件边框宽度
        /// </summary>
        [Description("设置控件边框宽度")]
        [Category("Appearance")]
        public int BorderSize
        {
            get
            {
                return this._BorderSize;
            }
            set
            {
                // There is no Invalidate here, so a new width shows only at the next paint.
                if (!this._BorderSize.Equals(value))
                {
                    this._BorderSize = value;
                }
            }
        }
        int _BorderSize = 1;

        public override bool Focused
        {
            get
            {
                return this.TextBox.Focused;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Every paint sets both the inner box and the whole client area to white, or to a
            // fixed blue-grey when disabled, so a color set through BackColor is replaced at the
            // next paint.
            if (!this.Enabled)
            {
                this.TextBox.BackColor = Color.FromArgb(172, 187, 210);
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(172, 187, 210)))
                {
                    e.Graphics.FillRectangle(brush, this.ClientRectangle);
                }
            }
            else
            {
                this.TextBox.BackColor = Color.White;
                using (SolidBrush brush = new SolidBrush(Color.White))
                {
                    e.Graphics.FillRectangle(brush, this.ClientRectangle);
                }
            }
            if (this.BorderSize > 0)
            {
                // Focus is read from the inner box, which is the control that actually holds the
                // caret; when the control is disabled, a fixed grey overrides both configured
                // colors.
                Color c = TextBox.Focused ? this._GotFocusBorderColor : this.BorderColor;
                if (!this.Enabled)
                {
                    c = Color.FromArgb(173, 173, 173);
                }
                using (Pen pen = new Pen(c, this.BorderSize))
                {
                    // Width - 1 and Height - 1 keep the right and bottom edges inside the client
                    // area, because DrawRectangle covers one pixel beyond the size it is given.
                    e.Graphics.DrawRectangle(pen, 0, 0, this.Width - 1, this.Height - 1);
                }
            }
        }
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            this.ResizeSelf();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            this.ResizeSelf();
        }

        public void ResizeSelf()
        {
            // The inner box is one font line high and two pixels narrower than the control,
            // leaving a pixel on each side for the border. For a 180 × 35 control with a 16 px
            // line, it is 178 wide at x = 1 and y = (35 - 16) / 2 + 1 = 10.
            TextBox.Height = TextBox.Font.Height;
            TextBox.Width = Width - 2;
            TextBox.Location = new Point(1, (Height - TextBox.Height) / 2 + 1);
        }

        private void TextBox_Click(object sender, EventArgs e)
        {
        }
    }
}
