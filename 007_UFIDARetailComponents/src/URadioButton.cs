/*
 * Draws a custom radio button: a gradient-filled circle with the control's text beside it, both
 * centred in the client area, plus a filled dot when checked. A left mouse-down clears Checked and
 * the mouse-up sets it again. When GroupName is not empty, the mouse-up also unchecks the other
 * URadioButtons with that group name in the same control collection. On hover, a frame is painted
 * straight onto the parent's surface, and on leave it is painted over in the parent's back colour.
 * The mouse handlers write _MouseBehavior before touching Checked, and that field decides whether
 * a Checked change raises CheckChanged.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System;
using System.ComponentModel;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// URadioButton - 自定义单选按钮
    /// </summary>
    [ToolboxBitmap(typeof(System.Windows.Forms.RadioButton))]
    public class URadioButton : System.Windows.Forms.UserControl
    {
        #region Events

        /// <summary>
        /// Raised from the Checked setter only when the value really changes and _MouseBehavior is
        /// Normal at that moment. During a click, that holds for this button's first left mouse-up
        /// and for grouped siblings as they are unchecked.
        /// </summary>
        public event EventHandler CheckChanged;

        #endregion

        #region Fileds

        /// <summary>
        /// Cleared on the first left mouse-up, which then raises CheckChanged for that first check.
        /// It is also cleared on every URadioButton in the collection whenever a grouped button is
        /// released.
        /// </summary>
        private bool isFirstChecked = true;           //用于判断Checked是不是第一次被选中
        /// <summary>
        /// The group loop in OnMouseUp leaves this Normal on every URadioButton in the collection.
        /// Code-driven Checked changes on those buttons then raise the event until their next
        /// mouse-down.
        /// </summary>
        private MouseBehavior _MouseBehavior;         //用于判断选中的过程在MouseUp阶段的鼠标行为
        /// <summary>
        /// Stored and returned as is; nothing here reads it for drawing or grouping.
        /// </summary>
        private string _Value = "";                   //按钮的值
        private float _BorderSize = 1f;               //边框尺寸
        private Color _BorderColor = Color.FromArgb(126, 159, 202);   //边框颜色
        private Color _CircleBorderColor = Color.FromArgb(126, 159, 202);   //圆点边框颜色
        private Color _CircleBackColor = Color.FromArgb(146, 202, 253);   //圆点背景颜色
        private Color _CheckedPointColor = Color.FromArgb(34, 109, 174);    //中心点颜色
        private bool _Checked = false;                //默认未选中
        /// <summary>
        /// Grouping is matched exactly with ==, and an empty name turns it off.
        /// </summary>
        private string _GroupName = "";               //用于设置控件组名，一个组的URadioButton单选按钮将会是互斥的选中状态（即某一个被选中，其他被设为未选中）

        #endregion

        #region Constructor

        public URadioButton()
        {
            InitializeComponent();
        }

        #endregion

        #region Properties

        [Browsable(true)]
        [EditorBrowsable(EditorBrowsableState.Always)]
        [Bindable(true)]
        [Category("Appearance")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
        Description("设置控件文本")]
        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                if (!base.Text.Equals(value))
                {
                    base.Text = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("设置控件值")]
        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }

        [Category("Appearance"),
        DefaultValue(1),
        Description("设置控件边框尺寸")]
        public float BorderSize
        {
            get
            {
                return _BorderSize;
            }
            set
            {
                // The setter only repaints the client area. The border itself is drawn by the
                // mouse enter and leave handlers, which skip it when BorderSize is 0 or below.
                if (!_BorderSize.Equals(value))
                {
                    _BorderSize = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("设置控件边框颜色")]
        public Color BorderColor
        {
            get
            {
                return _BorderColor;
            }
            set
            {
                if (!_BorderColor.Equals(value))
                {
                    _BorderColor = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("设置控件圆点边框颜色")]
        public Color CircleBorderColor
        {
            get
            {
                return _CircleBorderColor;
            }
            set
            {
                if (!_CircleBorderColor.Equals(value))
                {
                    _CircleBorderColor = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("设置控件圆点背景颜色")]
        public Color CircleBackColor
        {
            get
            {
                return _CircleBackColor;
            }
            set
            {
                if (!_CircleBackColor.Equals(value))
                {
                    _CircleBackColor = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("设置控件中心点颜色")]
        public Color CheckedPointColor
        {
            get
            {
                return _CheckedPointColor;
            }
            set
            {
                if (!_CheckedPointColor.Equals(value))
                {
                    _CheckedPointColor = value;
                    this.Invalidate();
                }
            }
        }

        [Category("Behavior")]
        [Description("设置控件是否选中")]
        public bool Checked
        {
            get
            {
                return _Checked;
            }
            set
            {
                if (!_Checked.Equals(value))
                {
                    _Checked = value;
                    this.Invalidate();
                    // A change made inside a mouse handler stays silent unless that handler has
                    // first switched the behaviour to Normal.
                    if (_MouseBehavior.Equals(MouseBehavior.Normal))
                    {
                        OnCheckChanged(new EventArgs());
                    }
                }
            }
        }

        [Category("Behavior"),
        Description("设置控件组名")]
        public string GroupName
        {
            get
            {
                return _GroupName;
            }
            set
            {
                _GroupName = value;
            }
        }

        #endregion

        #region Overrides

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;

            Size size = e.Graphics.MeasureString(this.Text, this.Font).ToSize();
            // Centres a block of width size.Width + size.Height, because the circle is size.Height
            // - 2 wide and the text starts 2 pixels after it. With a 100x54 client and 40x16 text,
            // x = (100 - 40 - 16 - 2) / 2 + 1 = 22 and y = (54 - 16) / 2 + 1 = 20.
            int x = (this.ClientRectangle.Width - size.Width - size.Height - 2) / 2 + 1;
            int y = (this.ClientRectangle.Height - size.Height) / 2 + 1;

            using (Brush textBrush = new SolidBrush(this.ForeColor))
            {
                // The circle is a square of the text height minus 2, so it scales with Font. In
                // the example the circle is (22, 20, 14, 14) and the text is drawn at x = 22 + 2 +
                // 14 = 38.
                Rectangle backRect = new Rectangle(x, y, size.Height - 2, size.Height - 2);
                using (Brush backBrush = new LinearGradientBrush(backRect, Color.White, CircleBackColor, LinearGradientMode.Vertical))
                {
                    e.Graphics.FillEllipse(backBrush, backRect);
                }
                e.Graphics.DrawEllipse(new Pen(CircleBorderColor), backRect);
                e.Graphics.DrawString(this.Text, this.Font, textBrush, x + 2 + backRect.Width, y);
                if (_Checked)
                {
                    // Shrinks the circle on each side by a quarter of the text height plus 1. For
                    // height 16, inflate is -5, so the 14-pixel circle becomes a 4-pixel dot at
                    // (27, 25).
                    int inflate = -((size.Height / 4) + 1);
                    using (Brush innerPointBrush = new SolidBrush(CheckedPointColor))
                    {
                        backRect.Inflate(inflate, inflate);
                        e.Graphics.FillEllipse(innerPointBrush, backRect);
                    }
                }
            }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // The layout in OnPaint depends on ClientRectangle, so a resize must repaint to keep
            // everything centred.
            this.Invalidate();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            //控件拥有边框
            if (BorderSize > 0)
            {
                //放在Parent上画
                Graphics p = null;
                // The frame is drawn through CreateGraphics rather than in OnPaint, so any repaint
                // of the parent wipes it. It reaches Margin.Left past the control's left edge and
                // Margin.Right past its right edge, and spans the parent's height less one pixel
                // top and bottom.
                if (this.Parent != null)
                {
                    p = this.Parent.CreateGraphics();
                    p.DrawRectangle(new Pen(this.BorderColor, this.BorderSize), this.Location.X - this.Margin.Left, 1, this.ClientRectangle.Width + this.Margin.Right + this.Margin.Left, this.Parent.Height - 2);
                }
                else
                {
                    p = this.ParentForm.CreateGraphics();
                    p.DrawRectangle(new Pen(BorderColor, BorderSize), this.Location.X - this.Margin.Left, this.Location.Y - this.Margin.Top - 1, this.ClientRectangle.Width + this.Margin.Right + this.Margin.Left, this.ClientRectangle.Height + this.Margin.Top + this.Margin.Bottom + 1);//在父面板上画边框
                }
                p.Dispose();
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            //控件拥有边框
            if (BorderSize > 0)
            {
                //放在Parent上画
                Graphics p = null;
                Color parentBackColor;
                if (this.Parent != null)
                {
                    p = this.Parent.CreateGraphics();
                    // Erases the hover frame by redrawing the OnMouseEnter rectangle in the
                    // background colour. The two rectangles must stay identical, or part of the
                    // frame is left behind.
                    parentBackColor = this.Parent.BackColor;
                    p.DrawRectangle(new Pen(parentBackColor, BorderSize), this.Location.X - this.Margin.Left, 1, this.ClientRectangle.Width + this.Margin.Right + this.Margin.Left, this.Parent.Height - 2);
                }
                else
                {
                    p = this.ParentForm.CreateGraphics();
                    parentBackColor = this.ParentForm.BackColor;
                    p.DrawRectangle(new Pen(parentBackColor, BorderSize), this.Location.X - this.Margin.Left, this.Location.Y - this.Margin.Top - 1, this.ClientRectangle.Width + this.Margin.Right + this.Margin.Left, this.ClientRectangle.Height + this.Margin.Top + this.Margin.Bottom + 1);//在父面板上画边框
                }
                p.Dispose();
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (e.Button == MouseButtons.Left)
            {
                // The behaviour is set first so this temporary uncheck raises no event. A click on
                // an already checked button therefore clears it here and checks it again on
                // mouse-up.
                _MouseBehavior = MouseBehavior.MouseDown;
                this.Checked = false;
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.Button == MouseButtons.Left)
            {
                _MouseBehavior = MouseBehavior.MouseUp;
                //适用于第一次checked
                if (isFirstChecked)
                {
                    // Only on the very first release does the behaviour become Normal, so the
                    // following Checked = true raises CheckChanged. On later releases it stays
                    // MouseUp, and this button's own check stays silent.
                    isFirstChecked = false;
                    _MouseBehavior = MouseBehavior.Normal;
                }
                this.Checked = true;
                //如果一个父控件中有一组使用相同组名设置的单选按钮，仅可选择一个，其他按钮将不能选中
                if (GroupName != "")
                {
                    // Siblings are taken from the direct parent's Controls, or from the form's
                    // when there is no parent. Buttons nested in other containers are not reached.
                    Control.ControlCollection controls = null;
                    if (this.Parent != null)
                    {
                        controls = this.Parent.Controls;
                    }
                    else if (this.FindForm() != null)
                    {
                        controls = this.FindForm().Controls;
                    }
                    if (controls != null)
                    {
                        foreach (Control control in controls)
                        {
                            if (control is URadioButton)
                            {
                                URadioButton other = (URadioButton)control;
                                // Applied to every URadioButton in the collection, including this
                                // one and buttons in other groups.
                                other._MouseBehavior = MouseBehavior.Normal;
                                other.isFirstChecked = false;
                                //排除自身和相同组名的RadioButton
                                if ((!this.Equals(other)) && (other.GroupName == this.GroupName))
                                {
                                    // this.Checked is true here, so every same-group sibling is
                                    // set to false. Only siblings that were checked actually
                                    // change and raise CheckChanged.
                                    other.Checked = !this.Checked;//使之与当前选项相反，此时会发生CheckedChange事件，为HandleEvent=Yes功能提供依据
                                }
                            }
                        }
                    }
                }
            }
        }

        protected virtual void OnCheckChanged(System.EventArgs args)
        {
            if (CheckChanged != null)
            {
                CheckChanged(this, args);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region UFIDA Generated Code
        // Required designer variable.
        private System.ComponentModel.IContainer components;
        #endregion

        #region UFIDA Generated Code
        /// <summary>
        /// The 1-pixel Margin feeds the hover frame rectangles, and the 12-point font sets the
        /// circle size in OnPaint.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // URadioButton
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Font = new System.Drawing.Font("宋体", 12F);
            this.Margin = new System.Windows.Forms.Padding(1);
            this.Name = "URadioButton";
            this.Size = new System.Drawing.Size(100, 54);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
