/*
 * Shows a read-only caption and value pair as two labels: the caption fills a left column of fixed
 * width, and the value follows it on the same row. ResizeSelf does all the layout by measuring the
 * text with a Graphics from the control. It runs on every resize and whenever Caption or TextAlign
 * actually changes. Setting Caption or ControlValue rewrites the caption label's tooltip to the
 * caption followed by the value, so text set through ToolTips lasts only until the next such
 * change.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Components
{
    [ToolboxBitmap(typeof(Label))]
    public class ULabelInfo : UserControl, IAutoResize, IValueControl
    {
        private IContainer components;
        private Label lblCaption;
        private Label lblText;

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
            this.lblCaption = new Label();
            this.lblText = new Label();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.AutoSize = true;
            this.lblCaption.Location = new Point(48, 18);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new Size(65, 12);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "四个汉字：";
            // 
            // lblText
            // 
            this.lblText.AutoSize = true;
            this.lblText.Location = new Point(119, 18);
            this.lblText.Name = "lblText";
            this.lblText.Size = new Size(23, 12);
            this.lblText.TabIndex = 1;
            this.lblText.Text = "0.0";
            // 
            // ULabelInfo
            // 
            this.AutoScaleMode = AutoScaleMode.None;
            this.Controls.Add(this.lblText);
            this.Controls.Add(this.lblCaption);
            this.Name = "ULabelInfo";
            this.Size = new Size(210, 47);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// InitializeComponent must run first, because ApplyUIText writes resource strings into the
        /// labels it creates, replacing the designer's placeholder texts.
        /// </summary>
        public ULabelInfo()
        {
            this.InitializeComponent();
            this.ApplyUIText();
            this.CustomApplyUIText();
        }

        /// <summary>
        /// 设置控件标题字体
        /// </summary>
        [Description("设置控件标题字体")]
        [Category("Appearance")]
        public Font CaptionFont
        {
            get
            {
                return this.lblCaption.Font;
            }
            set
            {
                this.lblCaption.Font = value;
            }
        }

        /// <summary>
        /// 设置控件标题字体颜色
        /// </summary>
        [Description("设置控件标题字体颜色")]
        [Category("Appearance")]
        public Color CaptionForeColor
        {
            get
            {
                return this.lblCaption.ForeColor;
            }
            set
            {
                this.lblCaption.ForeColor = value;
            }
        }

        [Description("设置控件文本字体")]
        [Category("Appearance")]
        public Font TextFont
        {
            get
            {
                return lblText.Font;
            }
            set
            {
                lblText.Font = value;
            }
        }

        /// <summary>
        /// 设置控件文本字体颜色
        /// </summary>
        [Description("设置控件文本字体颜色")]
        [Category("Appearance")]
        public Color TextForeColor
        {
            get
            {
                return this.lblText.ForeColor;
            }
            set
            {
                this.lblText.ForeColor = value;
            }
        }

        /// <summary>
        /// 设置控件标题文本对齐方式
        /// </summary>
        [Description("设置控件标题文本对齐方式")]
        [Category("Appearance")]
        public ContentAlignment TextAlign
        {
            get
            {
                return this._TextAlign;
            }
            set
            {
                // Layout is redone only when the alignment really changes; assigning the current
                // value does nothing.
                if (!this._TextAlign.Equals(value))
                {
                    this._TextAlign = value;
                    this.ResizeSelf();
                }
            }
        }
        ContentAlignment _TextAlign = ContentAlignment.MiddleLeft;

        public string EnableControl
        {
            get
            {
                return this._EnableControl;
            }
            set
            {
                // If Tools.GetBoolColumnValue throws, the control is treated as disabled and the
                // previously stored string is kept, so the getter never returns the rejected text.
                bool tabstop = false;
              
                try
                {
                    tabstop = Tools.GetBoolColumnValue(value);
                    this._EnableControl = value;
                }
                catch
                {
                    tabstop = false;
                }
                this.TabStop = tabstop;
               
                if (tabstop)
                {
                    this.lblCaption.ForeColor = CaptionForeColor;
                    this.lblText.ForeColor = TextForeColor;
                }
                else
                {
                    // When the parsed flag is false, both labels are painted a fixed grey, and
                    // TabStop is turned off so Tab navigation skips the control.
                    this.lblCaption.ForeColor = Color.FromArgb(173, 173, 173);
                    this.lblText.ForeColor =Color.FromArgb(173, 173, 173);
                }
            }
        }
        string _EnableControl = "True";

        [Bindable(false), Description("提示文本"), DefaultValue("")]
        [Category("Appearance")]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(this.lblCaption);
            }
            set
            {
                toolTip1.SetToolTip(this.lblCaption, value);
            }
        }
        /// <summary>
        /// Used by ToolTips, Caption and ControlValue; all of them write the tooltip of the caption
        /// label only.
        /// </summary>
        ToolTip toolTip1 = new ToolTip();
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            this.ResizeSelf();
        }

        public void ResizeSelf()
        {
            //调整控件左侧标题的宽度
            Graphics gs = this.CreateGraphics();
            // The caption column is as wide as ControlResizer.U_ReferString in the caption font, so
            // controls sharing that font start their values at the same x.
            this.lblCaption.Width = Convert.ToInt32(gs.MeasureString(ControlResizer.U_ReferString, lblCaption.Font).Width);
            // When the caption is wider than the reference column or the whole control, AutoSize
            // is turned off so the label keeps the column width and takes the measured single-line
            // height; otherwise the label sizes itself.
            Size szCation = gs.MeasureString(this.Caption, lblCaption.Font).ToSize();
            //判断标题名的长度大于标题控件的长度，更改控件长度
            
            if (szCation.Width > this.lblCaption.Width || szCation.Width > this.Width)
            {
                this.lblCaption.AutoSize = false;
                this.lblCaption.Height = szCation.Height;
            }
            else
            {
                this.lblCaption.AutoSize = true;
            }
            // The value may use whatever width the caption leaves; a height of 0 in MaximumSize
            // means no height limit, so the value wraps onto more lines.
            this.lblText.MaximumSize = new Size((this.Width - szCation.Width), 0);
            Size szValue = gs.MeasureString(lblText.Text, lblText.Font).ToSize();
            // A value measuring 250 px against a 100 px limit gives ceil(2.5) = 3 lines, and with
            // AutoSize off the control becomes 3 × line height + 4 tall. A one-line value leaves
            // the height as it was.
            int line = (int)Math.Ceiling((double)szValue.Width / (double)(lblText.MaximumSize.Width));
            if (line > 1 && !this.AutoSize)//如果当前的值控件没有放得下，控件会自动换行
            {
                this.Height = line * szValue.Height + 4;
            }
            int addX = 0;
            int addY = 4;
            //判断控件显加在哪一边. addX和addY分别表示的是X方向和Y方向上的偏移量
            string lblTextAlign = _TextAlign.ToString();
            // Any alignment whose name contains Right right-aligns the caption inside its column:
            // with an 80 px column and a 50 px caption, addX = 80 - 50 - 1 = 29. A caption wider
            // than the column clamps to 0. The value always starts one pixel past the column.
            if (lblTextAlign.Contains("Right"))
            {
                addX = lblCaption.Width - szCation.Width-1;
                if (addX < 0)
                {
                    addX = 0;
                }
                lblCaption.Location = new Point(addX, addY);
                lblText.Location = new Point(lblCaption.Width + 1, addY);
            }
            else
            {
                // Every other alignment pins the caption to x = 1; the vertical offset is 4 for
                // Top, Middle and Bottom alike.
                lblCaption.Location = new Point(1, addY);
                lblText.Location = new Point(lblCaption.Width+1, addY);
            }
            gs.Dispose();
        }

        [Description("控件标题")]
        public string Caption
        {
            get
            {
                return this.lblCaption.Text;
            }
            set
            {
                if (!this.lblCaption.Text.Equals(value))
                {
                    this.lblCaption.Text = value;
                    this.toolTip1.SetToolTip(this.lblCaption, this.lblCaption.Text + this.lblText.Text);
                    this.ResizeSelf();
                }
            }
        }
        [Description("控件值")]
        public string ControlValue
        {
            get
            {
                return this.lblText.Text;
            }
            set
            {
                // Unlike Caption, this setter does not call ResizeSelf, so the height for a longer
                // value is recalculated only on the next resize, caption change or alignment
                // change.
                this.lblText.Text = value;
                this.toolTip1.SetToolTip(this.lblCaption, this.lblCaption.Text + this.lblText.Text);
            }
        }

        public void InitControl(XmlElement configNode)
        {
        }
        private void CustomApplyUIText()
        {
        }
        private void ApplyUIText()
        {
            // lblCaption
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ULabelInfo_lblCaption_Text;
            // lblText
            this.lblText.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ULabelInfo_lblText_Text;
        }
    }
}
