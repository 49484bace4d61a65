/*
 * Implements a captioned WinForms text-entry control: a caption label beside a borderless inner
 * TextBox, whose events are re-raised as CustomEventHandler events carrying gerenalEventAgrs, plus
 * the plain ValueChanged, ExKeyDown and ExLeave events. Typed text is filtered by key, by
 * DenyChars and by AllowChars, checked as a date when TextDataType is "date", and reformatted
 * through Format. Unless the bNotInput flag marks a write as coming from code, a text change marks
 * the parent edit form as changed. Settings arrive through properties or through InitControl's
 * XmlElement attributes. With SupportSwipe on, entering the box opens a card reader polled by a
 * WinForms timer, and leaving the box or disposing the control closes it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
using System.IO;
using System.Text;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 自定义文本输入录入
    /// </summary>
    public class ExTextBox : UserControl, IFocusable, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IQueryControl, IResizableControl, IExpandControl
    {
        #region Variables Declaration
        private System.Windows.Forms.Label lblCaption;
        /// <summary>
        /// Read by SetTextFormat; while empty, text is never reformatted.
        /// </summary>
        private string m_nFormat = "";		//格式化字符串(如00.00等)
        private bool m_Locked = false;		//是否锁定
        /// <summary>
        /// Only stored and read back; setting it re-runs SetTextFormat but does not change how text
        /// is parsed.
        /// </summary>
        private bool m_bisNumber = false;	//是否是数值类型
        private bool bCausesValidation = false;	//是否验证事件
        /// <summary>
        /// Set to true around writes to TextBox.Text made by code, so that txt_TextChanged does not
        /// mark the parent form as changed; every setter that raises it lowers it again right after
        /// the write.
        /// </summary>
        private bool bNotInput = false;			//是否允许变动
        /// <summary>
        /// 是否清空
        /// </summary>
        private string sIsClear = "1";
        /// <summary>
        /// 是否必须输入
        /// </summary>
        private string sMustInput = "";

        /// <summary>
        /// 回车时是否跳到下一个控件
        /// </summary>
        public bool IsEnterGoNextControl = true;

        
        /// <summary>
        /// 背景颜色
        /// </summary>
        private Color myBackColor = System.Drawing.SystemColors.Control;
        //文本改变时间
        public event CustomEventHandler TextChanged;
        //文本进入时间
        public event CustomEventHandler TextEnter;
        //文本双击时间
        public event CustomEventHandler TextDoubleClick;
        //文本键盘按下事件
        public event CustomEventHandler TextKeyDown;
        //文本验证事件
        public event CustomEventHandler TextValidating;
        //文本离开事件
        public event CustomEventHandler TextLeave;
        //报表查询条件联动：值改变、按键、离开
        public event EventHandler ValueChanged;
        /// <summary>
        /// Raised with the TextBox's raw KeyEventArgs, before TextKeyDown and before any Enter or
        /// Tab handling.
        /// </summary>
        public event KeyEventHandler ExKeyDown;
        /// <summary>
        /// Raised on every leave, before TextLeave and before the Tag type check, so it also fires
        /// when that check fails.
        /// </summary>
        public event EventHandler ExLeave;
        /// <summary>
        /// Replaced by a fresh ToolTip in both the Caption and ToolTips setters, so at any time it
        /// holds only the last tip assigned.
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip1;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Combined once per instance from the configured root directory when the control is
        /// constructed.
        /// </summary>
        readonly string ReadCardInputRatePath = System.IO.Path.Combine(AppConfig.Instance.RootDirectory, @"Data\XML\Config\ReadCardInputRate.xml");
        
        private bool OnlyWriteByInPutRate = true;//是否仅仅处理扫描器的数据

        private string pressTempString = "";
        #endregion
        /// <summary>
        /// Public so that callers can reach the inner box directly; all event handlers are wired to
        /// it in InitializeComponent.
        /// </summary>
        public System.Windows.Forms.TextBox TextBox;
        /// <summary>
        /// Upper limit used by the TextMaxLen setter when the requested length is out of range.
        /// </summary>
        private int _iMaxLen = 256;
        /// <summary>
        /// Compared after trimming and ignoring case; only "date" changes behaviour, in IsDateType,
        /// SetTextFormat and ValidateText.
        /// </summary>
        private string _texttype = "text"; //docextrainfo 表里参照类型 默认值为 text
        /// <summary>
        /// Characters removed from the text by txt_TextChanged.
        /// </summary>
        private string _denyChars = string.Empty; //不允许输入的字符
        /// <summary>
        /// Applied to the timer only by StartTime; txt_Enter enables the timer without setting its
        /// Interval.
        /// </summary>
        int _timeInterval = 300;//读卡器
        /// <summary>
        /// Only stored and read back through MaxReadLength.
        /// </summary>
        int _maxReadLength = 3;//读取信息的长度


        /// <summary>
        /// ApplyUIText loads the localized caption. AutoSize is turned off first because a
        /// single-line TextBox ignores a Height assignment while AutoSize is on.
        /// </summary>
        public ExTextBox()
        {
            // 该调用是 Windows.Forms 窗体设计器所必需的。
            //
            InitializeComponent();
            ApplyUIText();
            this.CustomApplyUIText();
            this.TextBox.AutoSize = false;
            this.TextBox.Height = ApplicationConstraints.DetailSubControlHeight;

        }
        #region Properties
        #region 自动设置标签的范围
        /// <summary>
        /// Passed to ControlResizer on each resize, where it decides whether the caption label's
        /// width follows its text.
        /// </summary>
        private bool _bAutoCaptionWidth = false;
        #endregion

        #region 是否允许输入空格

        private bool _allowSpace = false;


        #endregion
        /// <summary>
        /// String-typed so that it can be set from configuration text. Input that does not convert,
        /// or that is 0 or less, or greater than _iMaxLen, sets the limit to 256. For example
        /// "abc", "0" and "500" each give 256, while "20" gives 20.
        /// </summary>
        public string TextMaxLen
        {
            get
            {
                return this.TextBox.MaxLength.ToString();
            }
            set
            {
                int m;
                try
                {
                    m = System.Convert.ToInt32(value);
                }
                catch
                {
                    m = 0;
                }
                if (m <= 0 || m > this._iMaxLen)
                {
                    this.TextBox.MaxLength = this._iMaxLen;
                    return;
                }
                this.TextBox.MaxLength = m;
            }
        }

        /// <summary>
        /// Any value is stored; a null value makes IsDateType throw when it trims the string.
        /// </summary>
        public string TextDataType
        {
            get
            {
                return _texttype;
            }
            set
            {

                _texttype = value;
            }
        }

        private bool IsDateType()
        {
            if (_texttype.Trim().ToLower() == "date")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The getter returns "True" or "False", and OnPaint compares against that exact text. The
        /// setter turns a value that Tools.GetBoolColumnValue rejects into false, which makes the
        /// box read-only and also removes the control from the tab order.
        /// </summary>
        public string EnableControl
        {
            get
            {
                return (!this.TextBox.ReadOnly).ToString();
            }
            set
            {
                bool enable = false;
                try
                {
                    enable = Tools.GetBoolColumnValue(value);
                }
                catch
                {
                    enable = false;
                }
                this.TextBox.ReadOnly = !enable;
                this.TabStop = enable;
            }
        }

        /// <summary>
        /// Uses a substring test on the literal "True,true,1", so any value found inside that text
        /// counts as true: "True", "true" and "1" do, and so do "", "ue" or ",". "TRUE" and "yes"
        /// give false.
        /// </summary>
        public string AutoTitleWidth
        {
            get
            {
                return _bAutoCaptionWidth.ToString();
            }
            set
            {
                if ("True,true,1".IndexOf(value) >= 0)
                {
                    this._bAutoCaptionWidth = true;
                }
                else
                {
                    _bAutoCaptionWidth = false;
                }
            }
        }

        public bool AutoCaptionWidth
        {
            get
            {
                return this._bAutoCaptionWidth;
            }
            set
            {
                this._bAutoCaptionWidth = value;

            }

        }
        #endregion


        /// <summary>
        /// 是否必须输入，1为必须输入
        /// </summary>
        [Description("是否必须输入项")]
        [DefaultValue("")]
        [Bindable(false)]
        [Category("Appearance")]
        public string Mustinput
        {
            // Returns a message built as the resource text, "_" and the caption, but only when
            // sMustInput is "1" and the text is exactly empty; otherwise it returns "". Text made
            // only of spaces counts as entered.
            get
            {
                if (sMustInput.Equals("1"))
                {
                    if (this.TextBox.Text.Equals(""))
                    {
                        return UFIDA_Retail_Components.RES_STR_INFO_0329 + "_" + this.Caption;
                    }
                    else
                    {
                        return "";
                    }
                }
                else
                {
                    return "";
                }
            }
            set
            {
                this.sMustInput = value;
            }
        }


        /// <summary>
        /// 是否清空
        /// </summary>
        [Description("是否清空控件的值")]
        [Category("Appearance")]
        [Bindable(false)]
        [DefaultValue("1")]
        public string Isclear
        {
            get
            {
                return this.sIsClear;
            }
            set
            {
                this.sIsClear = value;
            }
        }

        /// <summary>
        /// Converts an ImeMode name such as "Disable" through the enum's TypeDescriptor converter;
        /// txt_Enter and txt_Leave overwrite this setting for date-typed boxes.
        /// </summary>
        [Description("输入法模式")]
        [Category("Appearance")]
        public string TextImeMode
        {
            get
            {
                return this.TextBox.ImeMode.ToString();
            }
            set
            {
                this.TextBox.ImeMode =
                    (ImeMode)TypeDescriptor.GetConverter(typeof(ImeMode)).ConvertFrom(value);
            }
        }
        [Description("设置背景颜色")]
        [Category("Appearance")]
        [Bindable(false)]
        public System.Drawing.Color CaptionBackColor
        {
            get
            {
                return this.myBackColor;
            }
            set
            {
                // Both the field and the label are updated, so the getter reflects the label's
                // colour.
                this.myBackColor = value;
                this.lblCaption.BackColor = value;
            }
        }
        [DefaultValue("标　题")]
        [Category("Appearance")]
        [Bindable(false)]
        [Description("设置标题")]
        public string Caption
        {
            get
            {
                return this.lblCaption.Text;
            }
            set
            {
                // ResizeSelf runs right after the text changes, so the label width can follow the
                // new caption.
                this.lblCaption.Text = value;
                this.ResizeSelf();
                // Only the first caption becomes a tooltip on the UserControl itself, because
                // after that GetToolTip is no longer empty. The ToolTips setter replaces toolTip1
                // and so drops that tip; the next caption set then installs one again.
                if (this.toolTip1.GetToolTip(this) == "")
                {
                    toolTip1.Dispose();
                    toolTip1 = null;
                    toolTip1 = new ToolTip(this.components);
                    this.toolTip1.SetToolTip(this, value);
                }

            }
        }
        /// <summary>
        /// 文本为空时显示的提示文字
        /// </summary>
        public string BackText
        {
            get { return backText; }
            // The grey placeholder label is created once, on the first non-empty value. It is
            // placed in front of the TextBox, and a click on it forwards focus to the TextBox. A
            // null or empty value only hides the label and does not remove it.
            set
            {
                backText = value;
                if (!string.IsNullOrEmpty(value))
                {
                    if (this.lbBackText == null)
                    {
                        this.lbBackText = new Label();
                        this.lbBackText.TextAlign = ContentAlignment.MiddleRight;
                        this.lbBackText.ForeColor = System.Drawing.Color.Gray;
                        this.lbBackText.BackColor = this.TextBox.BackColor;
                        this.lbBackText.Click += new EventHandler(lbBackText_Click);
                        this.Controls.Add(this.lbBackText);
                    }
                    this.lbBackText.Text = this.BackText;
                    lbBackText.BringToFront();
                    this.SetBackText();
                }
                else
                {
                    if (lbBackText != null)
                    {
                        lbBackText.Visible = false;
                    }
                }
            }
        }
        /// <summary>
        /// Shows the placeholder only while the text is empty and lays it just inside the TextBox.
        /// With the designer's TextBox at (42,4) and size 124x14, the label lands at (45,6) with
        /// size 120x10. It is called on text change, on leave and when the TextBox's size changes.
        /// </summary>
        private void SetBackText()
        {
            // Nothing to lay out until BackText has created the label.
            if (this.lbBackText == null || this.BackText == null)
            {
                return;
            }
            this.lbBackText.Visible = string.IsNullOrEmpty(TextBox.Text);
            this.lbBackText.Top = this.TextBox.Top + 2;
            this.lbBackText.Left = this.TextBox.Left + 3;
            this.lbBackText.Width = this.TextBox.Width - 4;
            this.lbBackText.Height = this.TextBox.Height - 4;
        }
        [DefaultValue("")]
        [Bindable(false)]
        [Description("提示文本")]
        [Category("Appearance")]
        public string ToolTips
        {
            // Reads the tip attached to the TextBox, which differs from the one Caption attaches
            // to the UserControl.
            get
            {
                return toolTip1.GetToolTip(this.TextBox);
            }
            set
            {
                // The old ToolTip is disposed and a new one is created in the components
                // container, so Dispose still cleans it up.
                toolTip1.Dispose();
                toolTip1 = null;
                toolTip1 = new ToolTip(this.components);
                this.toolTip1.SetToolTip(this.TextBox, value);
            }
        }

        [DefaultValue(false)]
        [Category("Behavior")]
        [Bindable(false)]
        [Description("是否锁定")]
        public bool Lock
        {
            get
            {
                return m_Locked;
            }

            // Lock and ReadOnly move together. Both true and false set the border to FixedSingle,
            // replacing the designer's None, and unlike EnableControl the tab stop is left
            // unchanged.
            set
            {
                m_Locked = value;
                TextBox.ReadOnly = m_Locked;
                this.TextBox.BorderStyle = BorderStyle.FixedSingle;
            }
        }

        [Description("文本内容2")]
        [DefaultValue("")]
        [Bindable(false)]
        [Category("Appearance")]
        public string MyText
        {
            get
            {
                return this.TextBox.Text;
            }
        }

        [Description("文本内容")]
        [Category("Appearance")]
        [Bindable(false)]
        [DefaultValue("")]
        public string ControlValue
        {
            get
            {
                return this.TextBox.Text;
            }
            // Wrapped in bNotInput so that a load from code does not mark the form as changed. The
            // custom TextChanged and ValueChanged events are still raised.
            set
            {
                this.bNotInput = true;
                this.TextBox.Text = value;
                this.SetTextFormat();
                this.bNotInput = false;
            }
        }

        /// <summary>
        /// 启用或停用输入（查询条件联动）
        /// </summary>
        public void Enable(bool enable)
        {
            this.Enabled = enable;
        }

        [Description("文本的类型")]
        [DefaultValue(false)]
        [Bindable(false)]
        [Category("Appearance")]
        public bool isNumber
        {
            get
            {
                return m_bisNumber;
            }

            // SetTextFormat runs here without bNotInput, so a text rewrite it causes marks the
            // parent form as changed.
            set
            {
                m_bisNumber = value;
                this.SetTextFormat();
            }
        }

        public bool Validation
        {
            get { return bCausesValidation; }
            // Only pushed into TextBox.CausesValidation; the field starts false, but the inner box
            // keeps its own default until this setter runs.
            set
            {
                bCausesValidation = value;
                this.TextBox.CausesValidation = bCausesValidation;
            }
        }

        [Category("Appearance")]
        [Bindable(false)]
        [Description("数据公式化")]
        [DefaultValue("")]
        public string Format
        {
            get
            {
                return this.m_nFormat;
            }
            // bNotInput is held while the existing text is reformatted, so that applying a format
            // does not count as user input.
            set
            {
                this.m_nFormat = value;
                this.bNotInput = true;
                this.SetTextFormat();
                this.bNotInput = false;
            }
        }

        [Category("Appearance")]
        [DefaultValue("")]
        [Description("是否为密码")]
        [Bindable(false)]
        public string PasswordChar
        {
            get
            {
                return TextBox.PasswordChar.ToString();
            }
            // An empty value is ignored and only the first character is used; the getter returns
            // the TextBox's current PasswordChar as a string.
            set
            {
                if (value.Length > 0)
                {
                    TextBox.PasswordChar = value[0];
                }
            }
        }

        /// <summary>
        /// 是否允许空格
        /// </summary>
        public bool AllowSpace
        {
            get
            {
                return _allowSpace;
            }
            set
            {
                _allowSpace = value;
            }
        }

        /// <summary>
        /// 不允许输入的字符串
        /// </summary>
        public string DenyChars
        {
            get
            {
                return _denyChars;
            }
            set
            {
                _denyChars = value;
            }
        }

        /// <summary>
        /// 允许输入的字符(允许输入字符串)
        /// </summary>
        private string _allowChars = string.Empty;
        /// <summary>
        /// 允许输入的字符(允许输入字符串)
        /// </summary>
        public string AllowChars
        {
            get
            {
                return _allowChars;
            }
            set
            {
                _allowChars = value;
            }
        }



        private string strInincludedSQL = "";

        /// <summary>
        /// Only stored and read back.
        /// </summary>
        public string InincludedSQL
        {
            get { return strInincludedSQL; }
            set { strInincludedSQL = value; }
        }


        private string strTextAlign = "left";

        public string TextAlign
        {
            get { return strTextAlign; }
            // Matching ignores case: "right" and "center" select those alignments, and any other
            // value selects left. The value is stored exactly as given.
            set
            {
                if (value.ToLower() == "right")
                {
                    strTextAlign = value;
                    TextBox.TextAlign = HorizontalAlignment.Right;
                    return;
                }
                if (value.ToLower() == "center")
                {
                    strTextAlign = value;
                    TextBox.TextAlign = HorizontalAlignment.Center;
                    return;
                }
                strTextAlign = value;
                TextBox.TextAlign = HorizontalAlignment.Left;
            }
        }

        #region 刷卡/IC卡
        private bool blnSupportSwipe = false;

        /// <summary>
        /// 是否支持使用设备
        /// </summary>
        public bool SupportSwipe
        {

            get
            {
                return blnSupportSwipe;
            }
            // The reader is initialised only on the first switch to true; turning it off leaves
            // the timer and the reader instance in place.
            set
            {
                blnSupportSwipe = value;

                if (blnSupportSwipe && Icardcom == null)
                {
                    //初始化读卡设备
                    this.InitReadEquipment();
                }
            }
        }
        /// <summary>
        /// Copied into the timer only by StartTime.
        /// </summary>
        public int TimeInterval
        {
            get { return _timeInterval; }
            set { _timeInterval = value; }
        }

        public int MaxReadLength
        {
            get { return _maxReadLength; }
            set { _maxReadLength = value; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// 设置输出格式
        /// </summary>
        private void SetTextFormat()
        {
            if (this.m_nFormat != null && "" != m_nFormat)
            {
                if (TextBox.Text != null && TextBox.Text.Length > 0)
                {
                    try
                    {
                        if (_texttype.Trim().ToUpper().Equals("DATE"))
                        {
                            DateTime dt = Tools.GetDateTime(this.TextBox.Text);
                            this.TextBox.Text = dt.ToString(Tools.GetFormatText(this.m_nFormat));
                        }
                        else
                        {
                            if (Tools.IsNumeric(this.TextBox.Text))
                            {
                                this.TextBox.Text = Convert.ToDouble(this.TextBox.Text).ToString(Tools.GetFormatText(this.m_nFormat));
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }


                }
            }
        }

        private string backText;
        private Label lbBackText;

        /// <summary>
        /// Closes the reader first. isopenReadEquipment stays set, so the next txt_Enter reopens
        /// the device and overwrites the flag.
        /// </summary>
        private void txt_Leave(object sender, EventArgs e)
        {
            #region 关闭读卡设备
            if (SupportSwipe)
            {
                Tracer.WriteLine("关闭设备");
                if (isopenReadEquipment)
                {
                    timer.Enabled = false;
                    TimerTranFlag = false;
                }
                if (Icardcom != null)
                {
                    try
                    {
                        if (isopenReadEquipment)
                        {
                            Icardcom.CloseAllEuipment();
                        }
                    }
                    catch { }
                }
            }
            #endregion
            // Resets the white editing background that txt_Enter set.
            this.TextBox.BackColor = this.BackColor;
            SetBackText();
            if (this.IsDateType())
            {
                // Re-enables the IME that txt_Enter disabled for date input.
                TextBox.ImeMode = ImeMode.NoControl;
            }
            if (this.ExLeave != null)
            {
                this.ExLeave(this, e);
            }
            // Formatting and the Tag type check run only when a TextLeave handler is attached;
            // without one, the text stays as typed.
            if (this.TextLeave == null)
            {
                return;
            }
            // Tag is expected in the form "name:Type". Only a second part of exactly "Int32" or
            // "Double" is checked, and empty text skips the check.
            if (this.Tag != null && this.TextBox.Text != "")
            {
                // A Tag that is not a string makes this cast throw.
                string strtag = (string)this.Tag;
                string[] strings = strtag.Split(':');
                if (strings.Length >= 2)
                {
                    if (strings.GetValue(1).ToString() == "Int32")
                    {
                        try
                        {
                            // The converted value is discarded; the call only tests whether the
                            // conversion succeeds. For example, with Tag "qty:Int32", "1.5" fails
                            // and shows the warning.
                            System.Convert.ToInt32(this.TextBox.Text);
                        }
                        catch
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0179);
                            this.TextBox.Focus();
                            // On failure, focus returns to the box, and both formatting and
                            // TextLeave are skipped.
                            return;
                        }
                    }
                    else
                    {
                        if (strings.GetValue(1).ToString() == "Double")
                        {
                            try
                            {
                                System.Convert.ToDouble(this.TextBox.Text);
                            }
                            catch
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0179);
                                this.TextBox.Focus();
                                return;
                            }
                        }
                    }
                }
                this.SetTextFormat();

                this.TextLeave(this, new gerenalEventAgrs(this.Name,
                    this.GetType().ToString(), "TextLeave", e));
                return;
            }
            this.SetTextFormat();
            this.TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
        }

        private void txt_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            #region 防止其它输入法导致的 “符号”被输入
            // 撇号在SendKeys中1具有特殊的意义
            // 逗号和句号有些输入法会导致其输入成功
            if (e.KeyValue == 55 || e.KeyValue == 188 || e.KeyValue == 190 || e.KeyValue == 222)
            {
                // These four key values are swallowed before any event is raised, so subscribers
                // never see them.
                e.Handled = true;
                return;
            }
            #endregion
            // ExKeyDown always fires. If TextKeyDown has a handler, the method returns after it,
            // skipping Enter navigation, the Tab lock and base.OnKeyDown.
            if (this.ExKeyDown != null)
            {
                this.ExKeyDown(this, e);
            }
            if (this.TextKeyDown != null)
            {
                this.TextKeyDown(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(),
                                                            "TextKeyDown", e));
                return;
            }
            if (e.KeyCode == Keys.Return && IsEnterGoNextControl && ValidateText())
            {
                // The "+" prefix makes SendKeys send Shift+Tab, so Shift+Enter moves backward. The
                // format is applied after the keystroke is queued, while focus is still here.
                SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                this.SetTextFormat();
            }
            //如果没有验证通过，焦点锁在本控件上
            if (e.KeyCode == Keys.Tab && !ValidateText())
            {
                e.Handled = true;
            }

            // Raises the UserControl's own KeyDown with the TextBox's arguments.
            base.OnKeyDown(e);
        }
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);

        }

        /// <summary>
        /// The custom TextChanged fires first, even for changes made by code. The form is then
        /// marked changed unless bNotInput is set, the character filter runs, the placeholder is
        /// updated, and ValueChanged and the base event follow.
        /// </summary>
        private void txt_TextChanged(object sender, System.EventArgs e)
        {
            if (TextChanged != null)
            {
                TextChanged(this, new gerenalEventAgrs(this.Name,
                    this.GetType().ToString(), "TextChanged", e));
            }
            if (!this.bNotInput)
            {
                ParentFormChangeCondition();
            }
            //过滤不允许输入的字符
            if (!string.IsNullOrEmpty(DenyChars) || !string.IsNullOrEmpty(AllowChars))
            {
                StringBuilder sb = new StringBuilder();
                string strResult;
                foreach (char currentChar in TextBox.Text)
                {
                    bool isDenyChar = IsDenyChar(currentChar);
                    bool isAllowChar = IsAllowChar(currentChar);
                    if (isDenyChar) continue;
                    if (!isAllowChar) continue;
                    sb.Append(currentChar);
                }
                strResult = sb.ToString();
                if (strResult != TextBox.Text)
                {
                    // Writing the filtered text re-enters this handler; with bNotInput set, that
                    // nested pass does not mark the form, finds nothing left to remove, and raises
                    // TextChanged and ValueChanged once more.
                    this.bNotInput = true;
                    TextBox.Text = strResult;//用过滤后的字符串替换
                    // Moves the caret to the end, since replacing Text would otherwise reset the
                    // caret position.
                    TextBox.SelectionStart = TextBox.Text.Length;
                    this.bNotInput = false;
                }
            }
            this.SetBackText();
            if (ValueChanged != null)
            {
                ValueChanged(this, e);
            }
            // Raises the base Control TextChanged, which is separate from the CustomEventHandler
            // TextChanged declared here that hides it.
            base.OnTextChanged(e);
        }


        /// <summary>
        /// Linear scan; an empty AllowChars allows every character.
        /// </summary>
        private bool IsAllowChar(char currentChar)
        {
            if (String.IsNullOrEmpty(AllowChars)) return true;
            foreach (char allowChar in AllowChars)
            {
                if (currentChar == allowChar) return true;
            }
            return false;

        }

        /// <summary>
        /// Linear scan; an empty DenyChars denies nothing.
        /// </summary>
        private bool IsDenyChar(char currentChar)
        {
            foreach (char denyChar in this.DenyChars)
            {
                if (currentChar == denyChar) return true;
            }
            return false;
        }


        private void txt_DoubleClick(object sender, System.EventArgs e)
        {
            if (this.TextDoubleClick != null)
            {
                this.TextDoubleClick(this, new gerenalEventAgrs(this.Name,
                    this.GetType().ToString(), "TextDoubleClick", e));
            }
        }
        /// <summary>
        /// A null type and blank text both pass, and only the "DATE" type is checked. A date is
        /// valid when Tools.GetDateTime parses it to a value from 1753-01-01 to 9999-12-31; for
        /// example, a parse that yields 1700-01-01 fails the lower bound. Failure shows a warning,
        /// empties the box and returns false.
        /// </summary>
        private bool ValidateText()
        {
            if (_texttype == null)
            {
                return true;
            }
            if (TextBox.Text.Trim().Length > 0)
            {
                switch (_texttype.Trim().ToUpper())
                {
                    case "DATE":
                        {
                            bool isNumeric = false;
                            try
                            {
                                DateTime dt = Tools.GetDateTime(TextBox.Text);
                                isNumeric = true;
                                if (isNumeric && dt < Convert.ToDateTime("1753-1-1"))
                                {
                                    isNumeric = false;
                                }
                                if (isNumeric && dt > Convert.ToDateTime("9999-12-31"))
                                {
                                    isNumeric = false;
                                }
                                // Rewrites the text as yyyy-MM-dd before the range result is acted
                                // on. The write is not wrapped in bNotInput, so it marks the form
                                // as changed.
                                TextBox.Text = dt.ToString("yyyy-MM-dd");
                            }
                            catch
                            {
                                isNumeric = false;
                            }
                            if (!isNumeric)
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0180);
                                TextBox.Text = "";
                                return false;
                            }
                            break;
                        }
                }
            }
            return true;
        }
        /// <summary>
        /// Trimming happens before TextValidating, so subscribers see the trimmed text. Setting
        /// Cancel keeps focus in the box until ValidateText passes.
        /// </summary>
        private void txt_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!this.AllowSpace)
            {
                TextBox.Text = TextBox.Text.Trim();
            }
            if (this.TextValidating != null)
            {
                this.TextValidating(this, new gerenalEventAgrs(this.Name,
                    this.GetType().ToString(), "TextValidating", e));
            }
            bool isOk = ValidateText();
            if (!isOk)
            {
                e.Cancel = true;
            }

        }
        /// <summary>
        /// bNotInput keeps a clear from marking the form as changed. Isclear is not consulted.
        /// </summary>
        public void Clear()
        {
            this.bNotInput = true;
            TextBox.Text = "";
            this.bNotInput = false;
        }

        /// <summary>
        /// When SupportSwipe is on, the device is opened on every entry, and the timer starts only
        /// if opening succeeds.
        /// </summary>
        private void txt_Enter(object sender, System.EventArgs e)
        {
            #region 使用设备
            if (SupportSwipe)
            {
                Tracer.WriteLine("开始打开设备");
                //如果设备没有打开，打开设备，并设置
                isopenReadEquipment = Icardcom.OpenEquipment();
                Tracer.WriteLine("打开设备" + isopenReadEquipment);
                if (isopenReadEquipment)
                {
                    timer.Enabled = true;
                    TimerTranFlag = true;
                }
            }
            #endregion
            if (this.TextEnter != null)
            {
                this.TextEnter(this, new gerenalEventAgrs(this.Name,
                    this.GetType().ToString(), "TextEnter", e));
            }
            // Selecting all text on entry lets typing replace the old value.
            if (!TextBox.ReadOnly)
            {
                TextBox.SelectAll();
            }
            if (IsDateType())
            {
                // txt_Leave restores NoControl.
                TextBox.ImeMode = ImeMode.Disable;
            }
            if (TextBox.ReadOnly)
            {
                this.TextBox.BackColor = this.BackColor;
            }
            else
            {
                this.TextBox.BackColor = System.Drawing.SystemColors.Window;
            }
        }

        /// <summary>
        /// 绘制标题颜色和文本框下划线
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (this.EnableControl == "True")
            {
                this.lblCaption.ForeColor = System.Drawing.Color.DarkBlue;
            }
            else
            {
                this.lblCaption.ForeColor = System.Drawing.Color.Black;
            }
            e.Graphics.DrawLine(new Pen(System.Drawing.SystemColors.ControlText),
                this.TextBox.Location.X, this.TextBox.Height + 1,
                this.TextBox.Location.X + this.TextBox.Width, this.TextBox.Height + 1);
            // The background is set again here, so a repaint agrees with the focus and read-only
            // state.
            if (this.TextBox.Focused && !this.TextBox.ReadOnly)
            {
                this.TextBox.BackColor = System.Drawing.SystemColors.Window;
            }
            else
            {
                this.TextBox.BackColor = this.BackColor;
            }
        }

        /// <summary>
        /// Only a control named "fchrbatchcode" converts full-width input. The five-character block
        /// applies to every instance and runs after the conversion, so a full-width ampersand
        /// becomes "&amp;" and is then rejected.
        /// </summary>
        private void txt_KeyPress(object sender, KeyPressEventArgs e)
        {
            //批号输入时全角字符转为半角
            if (this.Name == "fchrbatchcode")
            {
                char[] chars = GetResult(e.KeyChar.ToString()).ToCharArray();
                if (chars.Length > 0)
                {
                    e.KeyChar = chars[0];
                }
            }
            //不允许输入的特殊字符
            if (e.KeyChar == '&' || e.KeyChar == '<' || e.KeyChar == '>' || e.KeyChar == '"' || e.KeyChar == '\'')
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// 全角字符转换为半角字符
        /// </summary>
        private string GetResult(string input)
        {
            char[] chars = input.ToCharArray();
            for (int index = 0; index < chars.Length; index++)
            {
                byte[] bytes = Encoding.Unicode.GetBytes(chars, index, 1);
                if (bytes.Length == 2 && bytes[1] == 255)
                {
                    // The byte cast truncates, so a low byte of 0xE0 or above wraps past 0xFF.
                    bytes[0] = (byte)(bytes[0] + 32);
                    bytes[1] = 0;
                    chars[index] = Encoding.Unicode.GetChars(bytes)[0];
                }
            }
            StringBuilder sb = new StringBuilder();
            sb.Append(chars);
            return sb.ToString();
        }
        #endregion

        /// <summary>
        /// The reader is closed only if it was opened, and any error from closing is swallowed so
        /// that disposal continues. The components container also disposes the tooltips created
        /// into it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (Icardcom != null)
                {
                    try
                    {
                        if (isopenReadEquipment)
                        {
                            Icardcom.CloseAllEuipment();
                        }
                    }
                    catch { }
                }
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.TextBox = new System.Windows.Forms.TextBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            //
            // lblCaption
            //
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 4);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 20);
            this.lblCaption.TabIndex = 1;
            this.lblCaption.Text = "标题";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // TextBox
            //
            this.TextBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.TextBox.Location = new System.Drawing.Point(42, 4);
            this.TextBox.Name = "TextBox";
            this.TextBox.Size = new System.Drawing.Size(124, 14);
            this.TextBox.TabIndex = 0;
            this.TextBox.DoubleClick += new System.EventHandler(this.txt_DoubleClick);
            this.TextBox.TextChanged += new System.EventHandler(this.txt_TextChanged);
            this.TextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
            this.TextBox.Leave += new System.EventHandler(this.txt_Leave);
            this.TextBox.KeyPress += new KeyPressEventHandler(txt_KeyPress);
            this.TextBox.Enter += new System.EventHandler(this.txt_Enter);
            this.TextBox.Validating += new System.ComponentModel.CancelEventHandler(this.txt_Validating);
            this.TextBox.SizeChanged += new System.EventHandler(this.TextBox_SizeChanged);
            //
            // ExTextBox
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.TextBox);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExTextBox";
            this.Size = new System.Drawing.Size(172, 25);
            this.Resize += new EventHandler(ExTextBox_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        #region IFocusable 成员
        /// <summary>
        /// The placeholder label covers the TextBox, so a click on it is forwarded as focus.
        /// </summary>
        private void lbBackText_Click(object sender, EventArgs e)
        {
            TextBox.Focus();
        }
        public void SetFocus()
        {

            TextBox.Focus();


        }
        #endregion
        #region 进行重写方法
        private void ExTextBox_Resize(object sender, EventArgs e)
        {
            this.ResizeSelf();
        }
        /// <summary>
        /// Called on Resize and from the Caption setter; the caption label and the TextBox are laid
        /// out by ControlResizer.
        /// </summary>
        private void ResizeSelf()
        {
            ControlResizer.Resize(this, this.lblCaption, this.TextBox, this.AutoCaptionWidth);
        }
        #endregion
        /// <summary>
        /// A null node leaves the control unchanged. Format is applied before the text is loaded,
        /// so the final value is not reformatted here. When TextMaxLen and TextMaxLength are both
        /// present, TextMaxLength wins because it is applied second.
        /// </summary>
        public void InitControl(XmlElement configNode)
        {
            if (configNode == null)
            {
                return;
            }
            if (configNode.Attributes["Format"] != null)
            {
                this.Format = configNode.Attributes["Format"].Value;
            }
            if (configNode.Attributes["TextMaxLen"] != null)
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLen"].Value;
            }
            if (configNode.Attributes["TextMaxLength"] != null)
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLength"].Value;
            }
            if (configNode.Attributes["Value"] != null)
            {
                // Written without bNotInput, so it marks the form as changed; the text is then
                // overwritten below by Tools.GetControlInitValue.
                this.TextBox.Text = configNode.Attributes["Value"].Value;
            }
            if (configNode.Attributes["TextImeMode"] != null)
            {
                this.TextBox.ImeMode =
                    (ImeMode)TypeDescriptor.GetConverter(typeof(ImeMode)).ConvertFrom(
                    configNode.Attributes["TextImeMode"].Value);
            }
            if (configNode.Attributes["BackText"] != null)
            {
                this.BackText = configNode.Attributes["BackText"].Value;
            }
            if (configNode.Attributes["AutoCaptionWidth"] != null)
            {
                // Convert.ToBoolean accepts only "true" or "false" in any letter case; a value
                // such as "1" throws.
                AutoCaptionWidth = Convert.ToBoolean(configNode.Attributes["AutoCaptionWidth"].Value);
            }
            if (configNode.Attributes["DenyChars"] != null)
            {
                DenyChars = configNode.Attributes["DenyChars"].Value;
            }
            if (configNode.Attributes["AllowChars"] != null)
            {
                AllowChars = configNode.Attributes["AllowChars"].Value;
            }
            if (configNode.Attributes["SupportSwipe"] != null)
            {
                this.SupportSwipe = Tools.GetBoolAttribute(configNode, "SupportSwipe", false);
            }
            // The initial value is loaded under bNotInput, so configuration does not mark the form
            // as changed.
            this.bNotInput = true;
            TextBox.Text = Tools.GetControlInitValue(configNode);
            this.bNotInput = false;
            //初始化读卡设备
            this.InitReadEquipment();
        }
        /// <summary>
        /// Arguments go straight to TextBox.Select.
        /// </summary>
        public void Select(int start, int length)
        {
            this.TextBox.Select(start, length);
        }

        public void SelectText()
        {
            this.TextBox.Select(0, this.TextBox.Text.Length);
        }
        #region IQueryControl 成员
        /// <summary>
        /// Routed through ControlValue, so query loads use bNotInput and Format.
        /// </summary>
        public string QueryValue
        {
            get
            {
                return this.ControlValue;
            }
            set
            {
                this.ControlValue = value;
            }
        }

        #endregion

        int conSpan = 1;
        /// <summary>
        /// Only stored and read back.
        /// </summary>
        public int ColSpan
        {
            get
            {
                return this.conSpan;
            }
            set
            {
                this.conSpan = value;
            }
        }

        /// <summary>
        /// Keeps the placeholder sized to the TextBox.
        /// </summary>
        private void TextBox_SizeChanged(object sender, EventArgs e)
        {
            this.SetBackText();
        }

        private void CustomApplyUIText()
        {
        }

        /// <summary>
        /// Called from the constructor and overwrites the designer's caption with the localized
        /// resource.
        /// </summary>
        private void ApplyUIText()
        {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExTextBox_lblCaption_Text;
        }

        #region 刷卡/IC卡
        /// <summary>
        /// Stays null until InitReadEquipment runs with SupportSwipe on; StartTime and txt_Leave
        /// dereference it.
        /// </summary>
        private System.Windows.Forms.Timer timer;
        private UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory cardcom;
        private UFIDA.Retail.ReadCardEquipment.IReadCardBase Icardcom;
        /// <summary>
        /// Set from OpenEquipment's result in txt_Enter and cleared by a slow, empty read in
        /// ReadCardByEquipment.
        /// </summary>
        bool isopenReadEquipment = false;//表示是否打开读卡设备
        /// <summary>
        /// Gates each tick: timer_Tick clears it before reading, and ReadCardByEquipment sets it
        /// again only while the device is open. A tick that arrives during a read or a dialog
        /// therefore starts no second read.
        /// </summary>
        bool TimerTranFlag = false;//计时器执行标志

        /// <summary>
        /// 初始化读卡设备
        /// </summary>
        private void InitReadEquipment()
        {
            try
            {
                if (this.SupportSwipe)
                {
                    this.timer = new System.Windows.Forms.Timer();
                    this.timer.Tick += new System.EventHandler(this.timer_Tick);
                    //读卡设备初始化设备类型，串口/USB和端口号。初始化串口或USB
                    cardcom = new UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory();
                    Icardcom = cardcom.GetInstance();
                }

            }
            catch { }
        }
        /// <summary>
        /// Returns early when the timer is already running, so TimeInterval is applied only to a
        /// stopped timer, and it is set after the timer is enabled.
        /// </summary>
        public void StartTime()
        {
            if (this.timer.Enabled)//如果设备启动，无需重启
            {
                return;
            }
            this.timer.Enabled = true;
            TimerTranFlag = true;
            this.timer.Interval = this.TimeInterval;//修改时间间隔
        }
        /// <summary>
        /// 计时器运行事件，查询是否可获取读卡数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void timer_Tick(object sender, EventArgs e)
        {
            if (TimerTranFlag)//退出使用，停止读
            {
                TimerTranFlag = false;
                ReadCardByEquipment();
            }
        }
        /// <summary>
        /// 调用API读取卡号，显示到卡号文本框上
        /// </summary>
        private void ReadCardByEquipment()
        {
            string cardNum = "";//表示卡上存储的卡号

            Tracer.WriteLine("读卡设备可读:" + isopenReadEquipment);

            if (isopenReadEquipment)//可以读
            {
                if (Icardcom != null)
                {
                    DateTime startdt = DateTime.Now;//调用读卡API之前的时间，用于判断读卡是否超时
                    
                    string track2 = "";//2磁道数据
                    Tracer.WriteLine("充值开始读卡:");
                    Icardcom.GetStoredCardNum(ref track2, ref cardNum);
                    Tracer.WriteLine("充值结束读卡,卡号:"+cardNum);
                    DateTime enddt = DateTime.Now;

                    if (string.IsNullOrEmpty(cardNum))//没有读出数据
                    {
                        // Minutes and seconds are subtracted field by field. For example, a start
                        // at 10:00:05 and an end at 10:00:09 give a seconds difference of 4, which
                        // exceeds 2 and counts as too slow.
                        int min = enddt.Minute - startdt.Minute;
                        int sencond = enddt.Second - startdt.Second;
                        if ((sencond > 2) || min > 1)//读取时间太长，可能是读卡设备没有设置好(设置了串口，无法取到数据)
                        {
                            // After this, the flag is still set again below. The next tick then
                            // clears it and finds the device closed, and no later tick reads until
                            // txt_Enter reopens the device.
                            isopenReadEquipment = false;

                            if (System.Windows.Forms.DialogResult.Yes == RetailMessageBox.ShowQuestion(this, "刷卡设备设置可能设为串口有问题，请用管理员身份登入进行重新设置！", MessageBoxDefaultButton.Button1))
                            {
                                // Only a Yes answer stops the timer; otherwise the timer keeps
                                // ticking but no longer reads.
                                timer.Enabled = false;
                            }
                        }
                    }
                    //如果卡号存在
                    if (!string.IsNullOrEmpty(cardNum))
                    {
                        if (cardNum != TextBox.Text)
                        {
                            //刷卡音响
                            Icardcom.Equipmentbeep(10);
                            // Not wrapped in bNotInput, so a card read marks the form as changed
                            // and raises TextChanged and ValueChanged.
                            this.TextBox.Text = cardNum;
                            //上面的if是为了避免，会员充值界面读卡设备ON，但该界面没关闭时，有会员刷卡，
                            //该界面会员卡号框为空，执行TextBox.Text = result;这句话，会触发TextBox_TextChanged事件，
                            //该文本框调用会员输入框事件，导致会员输入框改变并触发POS端TextBox.Text = cardnum;
                            SendKeys.Send("{ENTER}");
                            SendKeys.Send("{Tab}");
                        }
                    }
                }
                // Re-arms the next tick only while this block ran with the device open at entry.
                TimerTranFlag = true;
            }
        }
        #endregion
    }
}
