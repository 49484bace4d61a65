/*
 * Shows a caption label followed by a value label inside one user control, with properties that
 * pass text, font and color straight through to one label or the other. The constructor builds the
 * labels and tooltip in InitializeComponent, then ApplyUIText replaces their designer text with
 * resource strings. SetCaptionWidth measures the caption text and lays the value label out beside
 * it. The tooltip properties attach hover text to the caption label only. The components container
 * owns the tooltip, so disposing the control disposes it too.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 补录信息显示控件
    /// </summary>
    public class UControlLabelInfo : UserControl
    {
        public UControlLabelInfo()
        {
            // InitializeComponent must run first, because ApplyUIText writes to labText and
            // labValue, which are created there.
            InitializeComponent();
            ApplyUIText();
        }

        /// <summary>
        /// 标题
        /// </summary>
        public string Caption
        {
            get
            {
                return labText.Text;
            }
            set
            {
                labText.Text = value;
            }
        }

        /// <summary>
        /// 值
        /// </summary>
        public string Value
        {
            get
            {
                return labValue.Text;
            }
            set
            {
                labValue.Text = value;
            }
        }

        /// <summary>
        /// 标题字体
        /// </summary>
        public Font TextFont
        {
            // CaptionFont reads and writes this same caption label font, so setting either one
            // changes what both return.
            get { return labText.Font; }
            set { labText.Font = value; }
        }

        /// <summary>
        /// 值字体
        /// </summary>
        public Font ValueFont
        {
            get { return labValue.Font; }
            set { labValue.Font = value; }
        }

        /// <summary>
        /// 标题颜色
        /// </summary>
        public Color TextColor
        {
            // CaptionForeColor shares this caption label color. ValueColor and TextForeColor
            // likewise share the value label color.
            get { return labText.ForeColor; }
            set { labText.ForeColor = value; }
        }

        /// <summary>
        /// 值颜色
        /// </summary>
        public Color ValueColor
        {
            get { return labValue.ForeColor; }
            set { labValue.ForeColor = value; }
        }

        /// <summary>
        /// 设置标题宽度
        /// </summary>
        public void SetCaptionWidth(bool isAutoWidth)
        {
            // With false nothing changes, so both labels keep their designer size and position.
            if (isAutoWidth)
            {
                this.labText.AutoSize = true;
                Graphics g = this.CreateGraphics();
                // Worked example: in a 119-pixel-wide control, a caption measured at 66 pixels
                // leaves the value label 119 - 66 - 1 = 52 pixels wide.
                Size size = g.MeasureString(this.labText.Text, this.labText.Font).ToSize();
                this.labValue.Width = this.Width - size.Width - 1;
                // A value label lower than its text's line draws nothing under Mono.
                this.Height = System.Math.Max(this.Height, size.Height);
                this.labValue.Height = this.Height;
                // The value label starts 2 pixels right of the caption's right edge, on the
                // caption's top line, so the two read as one row.
                this.labValue.Left = this.labText.Right + 2;
                this.labValue.Top = this.labText.Top;
                // AutoSize is turned off so the width and height set above hold. AutoEllipsis then
                // cuts values that are too long with an ellipsis.
                this.labValue.AutoSize = false;
                this.labValue.AutoEllipsis = true;
            }
        }

        /// <summary>
        /// 标题位置
        /// </summary>
        /// <param name="alignment"></param>
        public void CaptionAlign(ContentAlignment alignment)
        {
            labText.TextAlign = alignment;
        }

        /// <summary>
        /// 值对齐位置
        /// </summary>
        /// <param name="alignment"></param>
        public void ValueAlign(ContentAlignment alignment)
        {
            labValue.TextAlign = alignment;
        }

        [DefaultValue("")]
        [Description("提示文本")]
        [Category("Appearance")]
        [Bindable(false)]
        public string ToolTips
        {
            get
            {
                // The tooltip is tied to the caption label alone, so hovering over the value label
                // shows nothing.
                return toolTip1.GetToolTip(this.labText);
            }
            set
            {
                // The old tooltip is thrown away and a new one is built inside components, so it
                // is released with the control. Any text set earlier on the old tooltip, including
                // the text from ControlValue, is dropped.
                toolTip1.Dispose();
                toolTip1 = null;

                toolTip1 = new ToolTip(components);
                toolTip1.SetToolTip(this.labText, value);
            }
        }

        /// <summary>
        /// 设置标题字体,标题颜色
        /// </summary>
        [Description("设置控件标题字体")]
        [Category("Appearance")]
        public Font CaptionFont
        {
            get
            {
                return labText.Font;
            }
            set
            {
                labText.Font = value;
            }
        }
        [Description("设置控件标题字体颜色")]
        [Category("Appearance")]
        public Color CaptionForeColor
        {
            get { return labText.ForeColor; }
            set { labText.ForeColor = value; }
        }

        /// <summary>
        /// 设置文本字体,文本字体颜色
        /// </summary>
        [Description("设置控件文本字体颜色")]
        [Category("Appearance")]
        public Color TextForeColor
        {
            get { return labValue.ForeColor; }
            set { labValue.ForeColor = value; }
        }

        [Description("控件值")]
        public string ControlValue
        {
            get { return labValue.Text; }
            set
            {
                labValue.Text = value;
                // Unlike Value, this also resets the caption's tooltip to caption and value joined
                // with no separator: a caption of 补录信息： and a value of 12.00 give 补录信息：12.00.
                toolTip1.SetToolTip(labText, labText.Text + labValue.Text);
            }
        }

        /// <summary>
        /// 应用界面文字。建议放在InitializeComponent后执行
        /// </summary>
        private void ApplyUIText()
        {
            // These resource strings replace the designer defaults 补录信息： and 0.00 at run time.
            this.labText.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlLabelInfo_labText_Text;
            this.labValue.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlLabelInfo_labValue_Text;
        }

        private System.ComponentModel.IContainer components;
        private Label labText;
        private Label labValue;
        private ToolTip toolTip1;

        #region 组件设计器生成的代码

        protected override void Dispose(bool disposing)
        {
            // components holds toolTip1, so this one call releases it. The two labels are released
            // by base.Dispose as child controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.labText = new System.Windows.Forms.Label();
            this.labValue = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // labText
            // 
            this.labText.AutoEllipsis = true;
            this.labText.Location = new System.Drawing.Point(0, 0);
            this.labText.Name = "labText";
            this.labText.Size = new System.Drawing.Size(66, 17);
            this.labText.TabIndex = 0;
            this.labText.Text = "补录信息：";
            this.labText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labValue
            // 
            this.labValue.AutoEllipsis = true;
            this.labValue.Location = new System.Drawing.Point(55, -1);
            this.labValue.Name = "labValue";
            this.labValue.Size = new System.Drawing.Size(65, 18);
            this.labValue.TabIndex = 1;
            this.labValue.Text = "0.00";
            this.labValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // UControlLabelInfo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.labValue);
            this.Controls.Add(this.labText);
            this.Name = "UControlLabelInfo";
            this.Size = new System.Drawing.Size(119, 14);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
