/*
 * A numeric input control that pairs a caption label with a UTextBox, and checks and formats the
 * typed value against MinValue, MaxValue and Format in SetTextFormat. SetTextFormat runs on the
 * Enter key, on Validating, in Clear, when ControlValue or Format is set, and at the end of
 * InitControl. A refused value (not a number, above MaxValue or below MinValue) shows a warning,
 * selects all the text and returns false. That false cancels Validating and stops Enter from
 * moving focus. Layout is redone by ResizeSelf on Load, on Resize, when Caption is set and when
 * IsTouchPanelStyle changes. Events of the inner box are raised again as custom events that carry
 * the control's name, its type and the event name.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using System.Drawing.Design;
using System.Xml;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// The public TextBox field is the UTextBox itself. Its inner TextBox property is the WinForms
    /// box whose events the constructor wires and whose ReadOnly, MaxLength and selection the
    /// members set.
    /// </summary>
    public class UNumbericText : UserControl, IFocusable, IValueControl, IFormatable, IResizableControl, IQueryControl
    {
        #region 控件
        private System.Windows.Forms.Label lblCaption;
        public UTextBox TextBox;
        /// <summary>
        /// The tooltip is created on the components container, so Dispose releases it together with
        /// the container.
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip1;
        private System.ComponentModel.IContainer components;
        #endregion
        #region 事件
        /// <summary>
        /// 自定义的文本Leave事件
        /// </summary>
        public event CustomEventHandler TextLeave;
        /// <summary>
        /// 自定义的文本Enter事件
        /// </summary>
        public event CustomEventHandler TextEnter;
        /// <summary>
        /// 自定义的文本双击
        /// </summary>
        public event CustomEventHandler TextDoubleClick;
        /// <summary>
        /// 自定义的TextChanged事件
        /// </summary>
        public event CustomEventHandler TextChanged;
        #endregion
        #region 变量定义
        /// <summary>
        /// 设置为只读时的背景色
        /// </summary>
        private Color myBackColor = SystemColors.Control;
        /// <summary>
        /// 是否允许清空控件的值
        /// </summary>
        private string sIsClear = "1";
        /// <summary>
        /// 报表中传过来的公式化
        /// </summary>
        private string m_nFormat = "0.00";
        /// <summary>
        /// 是否必须输入项
        /// </summary>
        private string sMustInput = "";
        /// <summary>
        /// 最大值
        /// </summary>
        private double _maxValue = double.MaxValue;
        /// <summary>
        /// 最小值
        /// </summary>
        private double _minValue = double.MinValue;
        /// <summary>
        /// 判断当前控件是否为锁定状态
        /// </summary>
        private bool m_Locked = false;
        /// <summary>
        /// 使能控件
        /// </summary>
        private string _EnableControl = "True";
        /// <summary>
        /// 判断标题是否随内容的改变自动调整宽度
        /// </summary>
        private bool _bAutoCaptionWidth = false;

        /// <summary>
        /// Defaults to touch style, where ResizeSelf does its own layout. Setting it false switches
        /// layout to ControlResizer.Resize and turns on the underline and colors painted in
        /// OnPaint.
        /// </summary>
        private bool _IsTouchPanelStyle = true;
        #endregion

        /// <summary>
        /// 构造函数
        /// </summary>
        public UNumbericText()
        {
            // ApplyUIText runs after InitializeComponent, so the resource caption replaces the
            // designer text.
            InitializeComponent();
            ApplyUIText();

            // Handlers go on the inner WinForms box, so key, focus and validation work follows
            // that box, not this UserControl.
            this.TextBox.TextBox.KeyDown += new KeyEventHandler(txt_KeyDown);
            this.TextBox.TextBox.Validated += new EventHandler(txt_Validated);
            this.TextBox.TextBox.Enter += new EventHandler(txt_Enter);
            this.TextBox.TextBox.DoubleClick += new EventHandler(txt_DoubleClick);
            this.TextBox.TextBox.Leave += new EventHandler(txt_Leave);
            this.TextBox.TextBox.Validating += new CancelEventHandler(txt_Validating);
            this.TextBox.TextBox.TextChanged += new EventHandler(txt_TextChanged);
        }
        /// <summary>
        /// 可指定标题是否自动适应宽度的构造函数
        /// </summary>
        /// <param name="autoCaptionWidth">是否设置标题宽度</param>
        public UNumbericText(bool autoCaptionWidth)
            : this()
        {
            // The AutoCaptionWidth setter does not lay out; the ResizeSelf run from the Load
            // handler applies the value.
            this.AutoCaptionWidth = autoCaptionWidth;
        }

        /// <summary>
        /// 释放资源
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 初始化界面控件
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.TextBox = new UTextBox();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblCaption.Location = new System.Drawing.Point(4, 4);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(45, 20);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "标题";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // TextBox
            // 
            this.TextBox.BackColor = System.Drawing.Color.White;
            this.TextBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.TextBox.BorderColor = System.Drawing.Color.FromArgb(229, 229, 229);
            this.TextBox.BorderSize = 1;
            this.TextBox.ForeColor = System.Drawing.SystemColors.WindowText;
            this.TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(229, 229, 229);
            this.TextBox.Location = new System.Drawing.Point(47, 6);
            this.TextBox.Name = "TextBox";
            this.TextBox.Size = new System.Drawing.Size(137, 18);
            this.TextBox.TabIndex = 1;
            // 
            // UNumbericText
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.TextBox);
            this.Controls.Add(this.lblCaption);
            this.Name = "UNumbericText";
            this.Size = new System.Drawing.Size(191, 37);
            this.Load += new System.EventHandler(this.UNumbericText_Load);
            this.Resize += new System.EventHandler(this.ExNumericText_Resize);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// 初始化控件的属性
        /// </summary>
        /// <param name="configNode"></param>
        public void InitControl(XmlElement configNode)
        {
            // A null node leaves every property unchanged.
            if (configNode == null)
            {
                return;
            }
            // The Format setter runs SetTextFormat at once, against whatever MaxValue, MinValue
            // and AllowNull hold at that moment; the call at the end repeats the check with the
            // limits loaded below.
            if (configNode.Attributes["Format"] != null)
            {
                this.Format = Tools.GetFormatText(configNode.Attributes["Format"].Value);
            }
            if (configNode.Attributes["TextMaxLength"] != null)
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLength"].Value;
            }

            if (configNode.Attributes["MaxValue"] != null)
            {
                try
                {
                    this.MaxValue = Convert.ToDouble(configNode.Attributes["MaxValue"].Value);
                }
                catch
                {
                    this.MaxValue = double.MaxValue;
                }
            }
            if (configNode.Attributes["MinValue"] != null)
            {
                try
                {
                    this.MinValue = Convert.ToDouble(configNode.Attributes["MinValue"].Value);
                }
                catch
                {
                    this.MinValue = double.MinValue;
                }
            }
            // Convert.ToBoolean accepts only "True" or "False", ignoring case and surrounding
            // spaces; other text throws out of InitControl, since nothing here catches it.
            if (configNode.Attributes["AllowNull"] != null)
            {
                this.AllowNull = Convert.ToBoolean(configNode.Attributes["AllowNull"].Value);
            }
            if (configNode.Attributes["Value"] != null)
            {
                this.TextBox.Text = configNode.Attributes["Value"].Value;
            }
            // When both Value and DefaultValue are given, DefaultValue wins because it is assigned
            // last.
            if (configNode.Attributes["DefaultValue"] != null)
            {
                this.TextBox.Text = configNode.Attributes["DefaultValue"].Value;
            }
            if (configNode.Attributes["MustInput"] != null)
            {
                this.Mustinput = configNode.Attributes["MustInput"].Value;
            }
            if (configNode.Attributes["AutoCaptionWidth"] != null)
            {
                this.AutoCaptionWidth = Convert.ToBoolean(configNode.Attributes["AutoCaptionWidth"].Value);
            }
            // Final check and format with all attributes applied; a refused value shows its
            // warning here and the result is ignored.
            this.SetTextFormat();
        }
        #region 公共属性
        /// <summary>
        /// 最大值
        /// </summary>
        public double MaxValue
        {
            // The limits are not checked against each other or against the current text; they take
            // effect at the next SetTextFormat.
            get { return _maxValue; }
            set { _maxValue = value; }
        }
        /// <summary>
        /// 最小值
        /// </summary>
        public double MinValue
        {
            get { return _minValue; }
            set { _minValue = value; }
        }

        #endregion
        #region 公共函数
        /// <summary>
        /// 判断文本串是否为数字
        /// </summary>
        /// <param name="str">待判断的文本串</param>
        /// <returns>是返回true,否则返回false</returns>
        private bool IsNumber(string str)
        {
            if (str.Length == 0)
            {
                return false;
            }
            try
            {
                double d = Convert.ToDouble(str);
                return true;
            }
            catch
            {
                return false;
            }
        }
        #endregion

        private void ExNumericText_Resize(object sender, EventArgs e)
        {
            ResizeSelf();
        }

        /// <summary>
        /// Runs from Load, Resize, the Caption setter and a change of IsTouchPanelStyle.
        /// </summary>
        void ResizeSelf()
        {
            // Touch style: unless AutoCaptionWidth is set, the caption width is fixed by measuring
            // ControlResizer.U_ReferString. The box fills the rest: with Width 191 and a caption 45 wide,
            // the box is 145 wide at x 46.
            if (_IsTouchPanelStyle)
            {
                // The Graphics object is used only to measure text and is disposed at the end of
                // this branch.
                Graphics g = this.CreateGraphics();
                lblCaption.AutoSize = AutoCaptionWidth;
                if (!AutoCaptionWidth)
                {
                    lblCaption.Width = Convert.ToInt32(g.MeasureString(ControlResizer.U_ReferString, lblCaption.Font).Width);
                }
                // The caption's own text is measured even when its width is fixed; only the height
                // is used, for the label height and the vertical centering below.
                Size capSize = g.MeasureString(Caption, lblCaption.Font).ToSize();
                // A caption lower than its text's line draws nothing under Mono: it is that high.
                lblCaption.Height = capSize.Height;
                // A caption of zero width hides the label and gives the box the full width at x 0.
                if (lblCaption.Width == 0)
                {
                    TextBox.Width = this.Width;
                }
                else
                {
                    TextBox.Width = this.Width - lblCaption.Width - 1;
                }
                TextBox.Height = this.Height;

                int xx = 0;
                // Centers the caption vertically with integer division: Height 37 and a text
                // height of 18 give (37 - 18) / 2 + 1 = 10, and the label is placed at y 9.
                int yy = (this.Height - capSize.Height) / 2 + 1;

                if (lblCaption.Width == 0)
                {
                    lblCaption.Visible = false;
                    TextBox.Visible = true;
                    TextBox.Location = new Point(0, 0);
                }
                else
                {
                    lblCaption.Visible = true;
                    TextBox.Visible = true;

                    lblCaption.Location = new Point(xx, yy - 1);
                    TextBox.Location = new Point(lblCaption.Width + 1, 0);
                }
                g.Dispose();
            }
            else
            {
                // Outside touch style, sizing and placing both parts is left entirely to
                // ControlResizer.Resize.
                ControlResizer.Resize(this, lblCaption, TextBox, AutoCaptionWidth);
            }
        }

        #region 公共属性
        /// <summary>
        /// 文本框是否为必须输入项
        /// </summary>
        [DefaultValue("")]
        [Description("是否必须输入项")]
        [Bindable(false)]
        [Category("Appearance")]
        public string Mustinput
        {
            get
            {
                // The getter returns a message, not the flag. With the flag "1" and text "0.00" it
                // returns the message; decimal.Parse throws on empty text, which SetTextFormat
                // leaves only when AllowNull is set. The setter stores the raw flag.
                if (this.sMustInput.Equals("1"))
                {
                    if (decimal.Parse(TextBox.Text).Equals(0m))
                    {
                        return "此控件必须输入,不能为零.";
                    }
                    return "";
                }
                return "";
            }
            set
            {
                this.sMustInput = value;
            }
        }
        /// <summary>
        /// 设置文本的颜色
        /// </summary>
        [Description("设置文本颜色")]
        [Category("Appearance")]
        [Bindable(false)]
        public Color TextColor
        {
            get
            {
                return TextBox.ForeColor;
            }
            set
            {
                TextBox.ForeColor = value;
            }
        }

        /// <summary>
        /// 设置控件的背景颜色
        /// </summary>
        [Bindable(false)]
        [Category("Appearance")]
        [Description("设置背景颜色")]
        public Color TextBackColor
        {
            get
            {
                return TextBox.BackColor;
            }
            set
            {
                TextBox.BackColor = value;
            }
        }

        /// <summary>
        /// 设置文本框的边框颜色
        /// </summary>
        [Bindable(false)]
        [Category("Appearance")]
        [Description("设置文本框边框颜色")]
        public System.Drawing.Color TextBorderColor
        {
            get { return this.TextBox.BorderColor; }
            set
            {
                this.TextBox.BorderColor = value;
            }
        }

        [Bindable(false)]
        [Category("Appearance")]
        [Description("设置文本框焦点边框颜色")]
        public System.Drawing.Color TextGotFocusBorderColor
        {
            get { return this.TextBox.GotFocusBorderColor; }
            set
            {
                this.TextBox.GotFocusBorderColor = value;
            }
        }

        /// <summary>
        /// 判断当前控件的值是否可以被清除  1:可以被清除; 0:不可以被清除
        /// </summary>
        [DefaultValue("1")]
        [Category("Appearance")]
        [Bindable(false)]
        [Description("是否清空控件的值")]
        public string Isclear
        {
            get
            {
                return sIsClear;
            }
            set
            {
                sIsClear = value;
            }
        }
        //可以设置控件的标题内容
        [Category("Appearance")]
        [DefaultValue("标　题")]
        [Bindable(false)]
        [Description("设置标题")]
        public string Caption
        {
            get
            {
                return lblCaption.Text;
            }
            set
            {
                lblCaption.Text = value;
                // The tooltip is set only while none exists, so later caption changes keep the
                // first caption as tooltip unless ToolTips overwrites it.
                if (this.toolTip1.GetToolTip(this.lblCaption) == "")
                    this.toolTip1.SetToolTip(this.lblCaption, value);
                // Relayout so the label height and centering follow the new text.
                ResizeSelf();
            }
        }
        /// <summary>
        /// Caption控件的提示属性
        /// </summary>
        [Category("Appearance")]
        [Bindable(false)]
        [Description("提示文本")]
        [DefaultValue("")]
        public string ToolTips
        {
            get
            {
                return this.toolTip1.GetToolTip(this.lblCaption);
            }
            set
            {
                this.toolTip1.SetToolTip(this.lblCaption, value);
            }
        }
        /// <summary>
        /// 设置控件是否为锁定状态
        /// </summary>
        [Category("Behavior")]
        [Description("是否锁定")]
        [DefaultValue(false)]
        [Bindable(false)]
        public bool Lock
        {
            get
            {
                return m_Locked;
            }
            set
            {
                // Locking makes the box read-only and gives it the Window color; unlocking does
                // not restore the color. The border is set to None in both cases. Lock2 shares
                // m_Locked but leaves the color alone.
                m_Locked = value;
                this.TextBox.TextBox.ReadOnly = m_Locked;
                if (m_Locked)
                {
                    this.TextBox.BackColor = SystemColors.Window;
                }
                this.TextBox.BorderStyle = BorderStyle.None;
            }
        }
        /// <summary>
        /// 设置控件是否为锁定状态
        /// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        [Bindable(false)]
        [Description("是否锁定")]
        public bool Lock2
        {
            get
            {
                return m_Locked;
            }
            set
            {
                m_Locked = value;
                this.TextBox.TextBox.ReadOnly = m_Locked;
                this.TextBox.BorderStyle = BorderStyle.None;
            }
        }
        /// <summary>
        /// 控件的文本值
        /// </summary>
        [Bindable(false)]
        [DefaultValue("")]
        [Category("Appearance")]
        [Description("文本内容")]
        public string ControlValue
        {
            get
            {
                return TextBox.Text;
            }
            set
            {
                // Setting the value runs the full check, so a bad or out-of-range value shows a
                // warning and is kept as given, selected, instead of being formatted.
                TextBox.Text = value;
                SetTextFormat();
            }
        }
        /// <summary>
        /// 获取控件的文本
        /// </summary>
        [Category("Appearance")]
        [Bindable(false)]
        [Description("文本内容2")]
        [DefaultValue("")]
        public string MyText
        {
            get
            {
                return TextBox.Text;
            }
        }
        /// <summary>
        /// 数值的显示格式
        /// </summary>
        [Description("数据公式化")]
        [Bindable(false)]
        [Category("Appearance")]
        [DefaultValue(2)]
        public string Format
        {
            get
            {
                return m_nFormat;
            }
            set
            {
                // A new format reformats the current text at once, with the same checks and
                // warnings.
                m_nFormat = value; SetTextFormat();
            }
        }
        /// <summary>
        /// 是否使用触摸屏风格
        /// </summary>
        [Description("标识参照是否使用触摸屏风格")]
        public bool IsTouchPanelStyle
        {
            get
            {
                return _IsTouchPanelStyle;
            }
            set
            {
                // Acts only on an actual change: touch style gets a one-pixel border, other styles
                // none, then the layout is redone.
                if (!_IsTouchPanelStyle.Equals(value))
                {
                    _IsTouchPanelStyle = value;
                    if (_IsTouchPanelStyle)
                    {
                        TextBox.BorderSize = 1;
                    }
                    else
                    {
                        TextBox.BorderSize = 0;
                    }
                    ResizeSelf();
                }
            }
        }
        #endregion

        /// <summary>
        /// False by default, so SetTextFormat turns empty text into "0".
        /// </summary>
        bool _allowNull;
        /// <summary>
        /// 是否允许空值
        /// </summary>
        public bool AllowNull
        {
            get { return _allowNull; }
            set { _allowNull = value; }
        }
        /// <summary>
        /// 设置EditText控件的值的格式
        /// </summary>
        private bool SetTextFormat()
        {
            // Empty text with AllowNull stays empty and passes, skipping the limit checks.
            if (this.TextBox.Text == "" && AllowNull)
            {
                return true;
            }
            // Without AllowNull, empty becomes "0" and is then checked like typed input; with
            // MinValue 1 this gives the below-minimum warning.
            if (this.TextBox.Text == "")
            {
                this.TextBox.Text = "0";
            }

            // On bad input the warning is shown and all text is selected. Returning false lets
            // txt_Validating cancel, so focus cannot leave; no Focus() here, which under Mono would
            // validate the box again and bring the warning back without end.
            if (TextBox.Text != "" && !IsNumber(TextBox.Text))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0176);
                this.TextBox.TextBox.SelectionStart = 0;
                this.TextBox.TextBox.SelectionLength = TextBox.Text.Length;
                return false;
            }
            // Cannot throw here: IsNumber already ran the same conversion on the same text.
            double value = Convert.ToDouble(TextBox.Text);//控件中的值

            string strInfo;

            // Bounds are inclusive. With MaxValue 100, "100" passes, while "150" shows
            // RES_STR_INFO_0177 filled with "100", selects the text and returns false.
            if (value > MaxValue)
            {
                strInfo = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0177, MaxValue.ToString());
                RetailMessageBox.ShowWarning(strInfo);
                this.TextBox.TextBox.SelectionStart = 0;
                this.TextBox.TextBox.SelectionLength = TextBox.Text.Length;
                return false;
            }
            if (value < MinValue)
            {
                strInfo = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0178, MinValue.ToString());
                RetailMessageBox.ShowWarning(strInfo);
                this.TextBox.TextBox.SelectionStart = 0;
                this.TextBox.TextBox.SelectionLength = TextBox.Text.Length;
                return false;
            }
            if (Format != null)
            {
                // Only a value that passed every check is rewritten, through Tools.GetFormatText
                // applied to Format.
                TextBox.Text = value.ToString(Tools.GetFormatText(Format));
            }

            return true;
        }
        /// <summary>
        /// 离开文本框时恢复输入法状态，非触摸屏风格时恢复背景色
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_Leave(object sender, EventArgs e)
        {
            // Releases the IME mode set in txt_Enter. Outside touch style it puts back the
            // control's BackColor, undoing the Window color given on entry.
            TextBox.TextBox.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            if (!IsTouchPanelStyle)
            {
                this.TextBox.BackColor = BackColor;
            }
        }

        /// <summary>
        /// 添加键盘事件处理
        /// Enter-->Tab
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter checks and formats the value first: a refused value is told once and keeps
            // focus, with no TextLeave and no Tab. Otherwise it raises TextLeave, then queues Tab
            // (Shift+Enter queues Shift+Tab) to move focus.
            if (e.KeyCode == Keys.Return)
            {
                e.Handled = true;
                if (!this.SetTextFormat())
                {
                    return;
                }
                if (TextLeave != null)
                {
                    TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
                }
                SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                return;
            }
            // Other keys go to base.OnKeyDown with the inner box's arguments, which raises this
            // control's own KeyDown.
            base.OnKeyDown(e);
        }
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }
        private void txt_TextChanged(object sender, EventArgs e)
        {
            // Every change of the inner box's text goes to ControlHelper.SetEditFormChanged before
            // the custom event. That event hides the inherited Control.TextChanged, so code
            // holding this control as a Control subscribes to the base event instead.
            ParentFormChangeCondition();
            if (TextChanged != null)
            {
                TextChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextChanged", e));
            }

        }
        /// <summary>
        /// 双击时全选文本并触发外部的双击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_DoubleClick(object sender, EventArgs e)
        {
            // The whole text is selected before TextDoubleClick is raised, so handlers see it
            // selected.
            TextBox.TextBox.SelectionStart = 0;
            TextBox.TextBox.SelectionLength = TextBox.Text.Length;
            if (TextDoubleClick != null)
            {
                TextDoubleClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextDoubleClick", e));
            }
        }
        /// <summary>
        /// 单击到其他控件时产生Validating的事件，进行数据合法性验证
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_Validating(object sender, CancelEventArgs e)
        {
            // Cancelling keeps focus in the box; SetTextFormat shows its warning again on each
            // attempt to leave with a refused value.
            if (!this.SetTextFormat())
            {
                e.Cancel = true;
            }
        }
        /// <summary>
        /// 清空文本框
        /// </summary>
        public void Clear()
        {
            // Clearing runs the check, so without AllowNull the box ends up holding a formatted
            // zero, or a below-minimum warning when MinValue is above zero.
            TextBox.Text = "";
            this.SetTextFormat();
        }

        private void txt_Validated(object sender, EventArgs e)
        {
            // Validated follows only a Validating that was not cancelled, so TextLeave here means
            // the value was accepted. After Enter, txt_KeyDown has already raised TextLeave, and
            // the Tab move can raise it again here.
            if (this.TextLeave != null)
            {
                TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
            }
        }

        /// <summary>
        /// 设置控件的可服务属性
        /// </summary>
        public string EnableControl
        {
            get
            {
                return this._EnableControl;
            }
            set
            {
                // The text is turned into a flag by Tools.GetBoolColumnValue. If that throws, the
                // control is disabled and the stored string keeps its previous value. The flag
                // drives TabStop, the box's Enabled state and a gray or normal caption color.
                bool bV = false;
                try
                {
                    bV = Tools.GetBoolColumnValue(value);
                    this._EnableControl = value;
                }
                catch
                {
                    bV = false;
                }
                this.TabStop = bV;
                this.TextBox.Enabled = bV;
                if (bV)
                {
                    lblCaption.ForeColor = ForeColor;
                }
                else
                {
                    lblCaption.ForeColor = Color.FromArgb(0xAD, 0xAD, 0xAD);
                }
            }
        }
        /// <summary>
        /// 标题文本是否自动适应宽度
        /// </summary>
        public bool AutoCaptionWidth
        {
            get
            {
                return this._bAutoCaptionWidth;
            }
            set
            {
                // Only stored; it takes effect at the next ResizeSelf.
                this._bAutoCaptionWidth = value;
            }
        }

        private int _iMaxLen = 22;
        public string TextMaxLen
        {
            get
            {
                return this.TextBox.TextBox.MaxLength.ToString();
            }
            set
            {
                // Length is capped at 22: "30", "0", "-1" and "abc" all give 22, while "10" gives
                // 10. The getter reports the box's real MaxLength, not the string last set.
                int iLength = 0;
                try
                {
                    iLength = Convert.ToInt32(value);
                }
                catch { iLength = 0; }
                if (iLength <= 0 || iLength > this._iMaxLen)
                {
                    this.TextBox.TextBox.MaxLength = this._iMaxLen;
                }
                else
                {
                    this.TextBox.TextBox.MaxLength = iLength;
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Outside touch style each paint sets the caption color from ReadOnly, overriding the
            // gray set by EnableControl. It draws a line one pixel below the box's height across
            // the box's width, and picks the box background by focus.
            if (!IsTouchPanelStyle)
            {
                if (TextBox.TextBox.ReadOnly == false)
                {
                    lblCaption.ForeColor = Color.DarkBlue;
                }
                else
                {
                    lblCaption.ForeColor = Color.Black;
                }

                Pen cPen = new Pen(SystemColors.ControlText);
                e.Graphics.DrawLine(cPen, TextBox.Location.X, TextBox.Height + 1, TextBox.Location.X + TextBox.Width, TextBox.Height + 1);

                if (TextBox.Focused && TextBox.TextBox.ReadOnly == false)
                {
                    TextBox.BackColor = SystemColors.Window;
                }
                else
                {
                    TextBox.BackColor = BackColor;
                }
            }
        }

        private void txt_Enter(object sender, EventArgs e)
        {
            // Entering selects all the text, raises TextEnter and sets the UTextBox IME mode to
            // Alpha. Outside touch style a read-only box keeps the control's BackColor and an
            // editable one gets the Window color.
            TextBox.TextBox.SelectionStart = 0;
            TextBox.TextBox.SelectionLength = TextBox.Text.Length;
            if (TextEnter != null)
            {
                TextEnter(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextEnter", e));
            }
            TextBox.ImeMode = System.Windows.Forms.ImeMode.Alpha;

            if (!IsTouchPanelStyle)
            {
                if (TextBox.TextBox.ReadOnly)
                {
                    TextBox.BackColor = BackColor;
                }
                else
                {
                    TextBox.BackColor = SystemColors.Window;
                }
            }
        }

        /// <summary>
        /// 设置焦点
        /// </summary>
        public void SetFocus()
        {
            // Focuses the inner box and selects all its text, as txt_Enter also does.
            TextBox.TextBox.Focus();
            TextBox.TextBox.SelectAll();
        }

        int conSpan = 1;
        public int ColSpan
        {
            get
            {
                // Only stored here; nothing in this control reads it.
                return conSpan;
            }
            set
            {
                conSpan = value;
            }
        }

        public string QueryValue
        {
            get
            {
                // Goes through ControlValue, so a query value is checked and formatted like any
                // other set value.
                return this.ControlValue;
            }
            set
            {
                this.ControlValue = value;
            }
        }

        private void UNumbericText_Load(object sender, EventArgs e)
        {
            // Lays out once the control is loaded, applying any AutoCaptionWidth or style set
            // before then.
            this.ResizeSelf();
        }

        /// <summary>
        /// 自定义应用消息资源方法
        /// </summary>
        private void CustomApplyUIText()
        {

        }
        /// <summary>
		/// 应用消息资源
		/// </summary>
		private void ApplyUIText()
        {
            // Replaces the designer caption; Caption and InitControl may overwrite it later.
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UNumbericText_lblCaption_Text;
        }
    }
}
