/*
 * A two-choice radio control: a caption label followed by two URadioButtons, rb1 and rb2. Their
 * stored values and display texts come from one ControlText string of the form "values##texts".
 * The constructor builds the children, applies resource texts, routes both buttons' CheckChanged
 * into a single SelectChanged event, and then sets the default "1,0##是,否". Appearance setters push
 * font, colours and borders to the children, with rb1 serving as the source for the shared values.
 * ResizeSelf, called on resize and after text, caption, font or alignment changes, lays out the
 * caption, rb1 and rb2 from left to right. ControlValue reads and sets the selection by matching
 * the buttons' Value strings, and EnableControl turns a string flag into an enabled or disabled
 * state.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.Runtime.CompilerServices;
using System.Drawing.Design;

using UFIDA.Retail.Business.Common;



namespace UFIDA.Retail.Components 
{
    /// <summary>
    /// 单选控件(是否类)
    /// </summary>
    public class URadioInfo : System.Windows.Forms.UserControl, IAutoResize, IValueControl
    {
        /// <summary>
        /// Both radio buttons route here, and subscribers receive this control as sender rather
        /// than the inner button.
        /// </summary>
        private void OnSelectChanged(object sender, System.EventArgs e)
        {
            if (this._hSelectChanged != null)
                this._hSelectChanged(this, e);
        }
        private System.EventHandler _hSelectChanged;
        /// <summary>
        /// Synchronized accessors take a lock on this instance, so concurrent add and remove calls
        /// cannot lose a handler from the combined delegate.
        /// </summary>
        public event EventHandler SelectChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _hSelectChanged += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _hSelectChanged -= value;
            }
        }
        /// <summary>
        /// 控件标题文本显示位置
        /// </summary>
        private ContentAlignment _TextAlign = ContentAlignment.MiddleLeft;
        
        /// <summary>
        /// 提示信息
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip1 = new ToolTip();
        
        /// <summary>
        /// 是否是根据标题宽度自适应宽度
        /// </summary>
        private bool _bAutoCaptionWidth = false;

        /// <summary>
        /// 控件初始化
        /// </summary>
        public URadioInfo()
        {
            InitializeComponent();
            //apply resources
            this.ApplyUIText();
            // Resource texts go onto the buttons first, and then the ControlText assignment below
            // overwrites rb1 and rb2 texts with the parsed defaults.
            this.CustomApplyUIText();

            //add event
            rb1.CheckChanged += new EventHandler(OnSelectChanged);
            rb2.CheckChanged += new EventHandler(OnSelectChanged);
            // Because the setter skips values equal to the current Text, this default is parsed
            // and laid out only if Text differs from it at this point.
            ControlText = "1,0##是,否";
        }
        
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// 设置控件文本
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件文本(format:1,0##是,否)")]
        public string ControlText
        {
            get
            {
                return base.Text;
            }
            set
            {
                // Assigning the current value again does nothing: there is no reparse and no
                // relayout.
                if (!this.Text.Equals(value))
                {
                    base.Text = value;
                    // A null or empty value is stored, but the buttons keep their previous values
                    // and texts and no relayout happens.
                    if (!string.IsNullOrEmpty(value))
                    {
                        // The split is on every '#', and RemoveEmptyEntries makes "##" act as one
                        // separator. So "1,0##是,否" gives ["1,0", "是,否"], while "1,0" or "a#b#c"
                        // give a part count other than 2 and throw.
                        string[] tmpArr = base.Text.Split(new char[] { '#', '#' }, StringSplitOptions.RemoveEmptyEntries);
                        if (tmpArr.Length == 2)
                        {
                            string[] tmpValueArr = tmpArr[0].Split(new char[] { ',' });
                            // Only the first two comma entries are used. A single entry such as
                            // "1" is given to both buttons, so both carry the same Value.
                            if (tmpValueArr.Length > 1)
                            {
                                this.rb1.Value = tmpValueArr[0];
                                this.rb2.Value = tmpValueArr[1];
                            }
                            else
                            {
                                this.rb1.Value = tmpValueArr[0];
                                this.rb2.Value = tmpValueArr[0];
                            }
                            // Display texts follow the same rule: a lone text such as "是" labels
                            // both buttons.
                            string[] tmpTextArr = tmpArr[1].Split(new char[] { ',' });
                            if (tmpTextArr.Length > 1)
                            {
                                this.rb1.Text = tmpTextArr[0];
                                this.rb2.Text = tmpTextArr[1];
                            }
                            else
                            {
                                this.rb1.Text = tmpTextArr[0];
                                this.rb2.Text = tmpTextArr[0];
                            }
                        }
                        else
                        {
                            // By this point base.Text already holds the rejected string, so Text
                            // returns it even though the buttons were not updated.
                            throw new System.ArgumentException(UFIDA_Retail_Components.RES_STR_INFO_0372);
                        }
                        this.ResizeSelf();
                    }
                }
            }
        }

        /// <summary>
        /// 设置控件标题
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件标题")]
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
                    // The caption becomes the tooltip only while no tooltip is set. Once one
                    // exists, from here or from ToolTips, later caption changes leave it alone.
                    if (toolTip1.GetToolTip(lblCaption) == "")
                    {
                        toolTip1.SetToolTip(lblCaption, value);
                    }
                    this.ResizeSelf();
                }
            }
        }

        /// <summary>
        /// 设置控件提示文本
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("提示文本")]
        [System.ComponentModel.Bindable(false)]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(lblCaption);
            }
            set
            {
                toolTip1.SetToolTip(lblCaption, value);
            }
        }

        /// <summary>
        /// 设置控件字体
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件字体")]
        public override Font Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                // The font is pushed to the caption and both buttons, then a relayout follows
                // because the measured sizes change.
                if (!base.Font.Equals(value))
                {
                    base.Font = value;
                    this.rb1.Font = value;
                    this.rb2.Font = value;
                    this.lblCaption.Font = value;
                    this.ResizeSelf();
                }
            }
        }

        /// <summary>
        /// 设置控件字体颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件字体颜色")]
        public override Color ForeColor
        {
            get
            {
                return base.ForeColor;
            }
            set
            {
                // Colour does not affect sizes, so this only repaints. It also overwrites the grey
                // caption colour that EnableControl sets when disabled.
                if (!base.ForeColor.Equals(value))
                {
                    base.ForeColor = value;
                    this.lblCaption.ForeColor = value;
                    this.rb1.ForeColor = value;
                    this.rb2.ForeColor = value;
                    this.Invalidate();
                }
            }
        }


        /// <summary>
        /// 设置控件边框颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件边框颜色")]
        public Color BorderColor
        {
            get
            {
                return this.rb1.BorderColor;
            }
            set
            {
                // rb1 is the reference for comparison and reading; both buttons are always set
                // together, so their colours stay equal. The circle and point colour properties
                // below follow the same pattern.
                if (!this.rb1.BorderColor.Equals(value))
                {
                    this.rb1.BorderColor = value;
                    this.rb2.BorderColor = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// 设置控件圆点边框颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件圆点边框颜色")]
        public Color CircleBorderColor
        {
            get
            {
                return this.rb1.CircleBorderColor;
            }
            set
            {
                if (!this.rb1.CircleBorderColor.Equals(value))
                {
                    this.rb1.CircleBorderColor = value;
                    this.rb2.CircleBorderColor = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// 设置控件圆点背景颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件圆点背景颜色")]
        public Color CircleBackColor
        {
            get
            {
                return this.rb1.CircleBackColor;
            }
            set
            {
                if (!this.rb1.CircleBackColor.Equals(value))
                {
                    this.rb1.CircleBackColor = value;
                    this.rb2.CircleBackColor = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// 设置控件中心点颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件中心点颜色")]
        public Color CheckedPointColor
        {
            get
            {
                return this.rb1.CheckedPointColor;
            }
            set
            {
                if (!this.rb1.CheckedPointColor.Equals(value))
                {
                    this.rb1.CheckedPointColor = value;
                    this.rb2.CheckedPointColor = value;
                    this.Invalidate();
                }
            }
        }
        
        #region 自动调整自身宽度
        /// <summary>
        /// 是否是根据标题宽度自适应宽度
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("是否自动标题宽度")]
        public bool AutoCaptionWidth
        {
            get
            {
                return _bAutoCaptionWidth;
            }
            set
            {
                // This does not trigger a relayout; the flag is applied by the next ResizeSelf.
                _bAutoCaptionWidth = value;
            }
        }
        #region TextAlign属性
        /// <summary>
        /// 设置控件标题文本对齐方式
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件标题文本对齐方式")]
        public ContentAlignment TextAlign
        {
            get
            {
                return _TextAlign;
            }
            set
            {
                // The alignment moves the caption label itself, and with it both radio buttons; it
                // does not set the label's own TextAlign property.
                if (!this._TextAlign.Equals(value))
                {
                    this._TextAlign = value;
                    this.ResizeSelf();
                }
            }
        }
        #endregion

        #region Resize
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            ResizeSelf();
        }

        /// <summary>
        /// 内部函数,调整自身控件大小
        /// </summary>
        public void ResizeSelf()
        {
            Graphics g = this.CreateGraphics();
            Size size;
            Size tmpSize;
            int iLeft = 0;
            int iTop = 0;

            //Label的宽和高
            SizeF sizef = g.MeasureString(this.lblCaption.Text, this.lblCaption.Font);
            size = sizef.ToSize();

            // This centres the content vertically with 1 px downward. For example, a height of 35
            // and a text height of 14 give (35 - 14) / 2 + 1 = 11.
            iTop = (this.Height - size.Height) / 2 + 1;
            this.lblCaption.AutoSize = _bAutoCaptionWidth;
            // Without auto width, the caption width is the measured width of ControlResizer.U_ReferString,
            // so it does not depend on the caption's own text.
            if (!this.lblCaption.AutoSize)
            {
                lblCaption.Width = Convert.ToInt32(g.MeasureString(ControlResizer.U_ReferString, this.lblCaption.Font).Width);
            }
            // The label is made 3 px taller than the measured text.
            this.lblCaption.Height = size.Height + 3;
            String sTextAlign = this._TextAlign.ToString();
            // The test uses the enum's name, so TopLeft, MiddleLeft and BottomLeft all map to 1,
            // and the Top, Middle and Bottom variants of Right and Center map to the same offsets.
            if (sTextAlign.Contains("Left"))
            {
                iLeft = 1;
            }
            else if (sTextAlign.Contains("Right"))
            {
                // For example, a label width of 80 and a text width of 40 give 39 for right
                // alignment; the centre branch gives (80 - 40) / 2 + 1 = 21.
                iLeft = lblCaption.Width - size.Width - 1;
            }
            else
            {
                iLeft = (lblCaption.Width - size.Width) / 2 + 1;
            }
            lblCaption.Location = new Point(iLeft, iTop);

            //radioButton
            SizeF sizef1 = g.MeasureString(this.rb1.Text, this.rb1.Font);
            tmpSize = sizef1.ToSize();
            rb1.Height = tmpSize.Height;
            // The width is the circle, taken as a square of the text height, plus the text width
            // plus 3.
            rb1.Width = rb1.Height + tmpSize.Width + 3;

            // rb1 starts after the caption plus its left margin. For example, iLeft 1, caption
            // width 80 and margin 7 give 89.
            iLeft = iLeft + lblCaption.Width + this.rb1.Margin.Left + 1;
            this.rb1.Location = new System.Drawing.Point(iLeft, iTop);

            SizeF sizef2 = g.MeasureString(this.rb2.Text, this.rb2.Font);
            tmpSize = sizef2.ToSize();
            rb2.Height = tmpSize.Height;
            rb2.Width = rb2.Height + tmpSize.Width + 3;
            // rb2 follows rb1's width and both adjoining margins. For example, 89 + 40 + 7 + 7 + 1
            // = 144 for an rb1 that is 40 wide.
            iLeft = iLeft + rb1.Width + this.rb1.Margin.Right + this.rb2.Margin.Left + 1;
            this.rb2.Location = new System.Drawing.Point(iLeft, iTop);

            g.Dispose();
        }
        #endregion
        #endregion
        private string _EnableControl = "True";
        /// <summary>
        /// 判断是否可以输入
        /// </summary>
        public string EnableControl
        {
            get
            {
                return this._EnableControl;
            }
            set
            {
                // If GetBoolColumnValue throws, the stored string is left unchanged but the
                // control is still disabled, so the getter and the actual state can differ.
                bool bo_BoolValue = false;
                try
                {
                    bo_BoolValue = UFIDA.Retail.Common.Tools.GetBoolColumnValue(value);
                    this._EnableControl = value;
                }
                catch
                {
                    bo_BoolValue = false;
                }

                // TabStop tracks the enabled state, so a disabled control is skipped when tabbing.
                this.TabStop = bo_BoolValue;
                rb1.Enabled = bo_BoolValue;
                rb2.Enabled = bo_BoolValue;
                if (bo_BoolValue)
                {
                    // When enabled, the caption takes the control's ForeColor; when disabled, it
                    // takes a fixed grey.
                    this.lblCaption.ForeColor = this.ForeColor;
                }
                else
                {
                    this.lblCaption.ForeColor = Color.FromArgb(173, 173, 173);
                }
            }
        }

        public string ControlValue
        {
            get
            {
                if (rb1.Checked)
                {
                    return rb1.Value;
                }
                else if (rb2.Checked)
                {
                    return rb2.Value;
                }
                // An empty string means neither button is checked.
                return "";
            }
            set
            {
                // rb1 is tested first, so when both buttons share one Value, rb1 is always the one
                // checked. A value that matches neither button leaves the current selection
                // unchanged rather than clearing it.
                if (rb1.Value.Equals(value))
                {
                    rb1.Checked = true;
                }
                else if (rb2.Value.Equals(value))
                {
                    rb2.Checked = true;
                }
            }
        }

        public void InitControl(XmlElement configNode) { }
     

        private void CustomApplyUIText()
        {
        }

        #region ApplyUIText

        private void ApplyUIText()
        {
            // These resource texts are replaced by ControlText parsing for rb1 and rb2 whenever a
            // valid ControlText is set.
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_URadioInfo_lblCaption_Text;
            this.rb2.Text = UFIDA_Retail_Components.RES_STR_CONTROL_URadioInfo_rb2_Text;
            this.rb1.Text = UFIDA_Retail_Components.RES_STR_CONTROL_URadioInfo_rb1_Text;
        }

        #endregion


        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only the designer container is disposed here; the child controls are disposed by
                // the base class as members of Controls.
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region InitializeComponent

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblCaption = new System.Windows.Forms.Label();
            this.rb2 = new UFIDA.Retail.Components.URadioButton();
            this.rb1 = new UFIDA.Retail.Components.URadioButton();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.Font = new System.Drawing.Font("宋体", 10.5F);
            this.lblCaption.Location = new System.Drawing.Point(18, 14);
            this.lblCaption.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(42, 14);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "标题:";
            // 
            // rb2
            // 
            this.rb2.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(159)))), ((int)(((byte)(202)))));
            this.rb2.BorderSize = 1F;
            this.rb2.Checked = false;
            this.rb2.CheckedPointColor = System.Drawing.Color.FromArgb(((int)(((byte)(34)))), ((int)(((byte)(109)))), ((int)(((byte)(174)))));
            this.rb2.CircleBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(146)))), ((int)(((byte)(202)))), ((int)(((byte)(253)))));
            this.rb2.CircleBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(159)))), ((int)(((byte)(202)))));
            this.rb2.Font = new System.Drawing.Font("宋体", 10.5F);
            this.rb2.GroupName = "1";
            this.rb2.Location = new System.Drawing.Point(121, 2);
            this.rb2.Margin = new System.Windows.Forms.Padding(7);
            this.rb2.Name = "rb2";
            this.rb2.Size = new System.Drawing.Size(66, 28);
            this.rb2.TabIndex = 2;
            this.rb2.Text = "否";
            this.rb2.Value = "";
            // 
            // rb1
            // 
            this.rb1.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(159)))), ((int)(((byte)(202)))));
            this.rb1.BorderSize = 1F;
            this.rb1.Checked = false;
            this.rb1.CheckedPointColor = System.Drawing.Color.FromArgb(((int)(((byte)(34)))), ((int)(((byte)(109)))), ((int)(((byte)(174)))));
            this.rb1.CircleBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(146)))), ((int)(((byte)(202)))), ((int)(((byte)(253)))));
            this.rb1.CircleBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(159)))), ((int)(((byte)(202)))));
            this.rb1.Font = new System.Drawing.Font("宋体", 10.5F);
            this.rb1.GroupName = "1";
            this.rb1.Location = new System.Drawing.Point(56, 0);
            this.rb1.Margin = new System.Windows.Forms.Padding(7);
            this.rb1.Name = "rb1";
            this.rb1.Size = new System.Drawing.Size(76, 34);
            this.rb1.TabIndex = 1;
            this.rb1.Text = "是";
            this.rb1.Value = "";
            // 
            // URadioInfo
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.rb2);
            this.Controls.Add(this.rb1);
            this.Controls.Add(this.lblCaption);
            this.Font = new System.Drawing.Font("宋体", 12F);
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "URadioInfo";
            this.Size = new System.Drawing.Size(250, 35);
            this.ResumeLayout(false);

        }
        #endregion



        #endregion

        /// <summary>
        /// These are created in InitializeComponent, which the constructor calls before anything
        /// touches them.
        /// </summary>
        private Label lblCaption;
        private URadioButton rb1;
        private URadioButton rb2;
    }
}
