/*
 * Shows a captioned date field that switches between a read-only label with the formatted date and
 * a DateTimePicker used for editing. Entering the control or clicking the label brings up the
 * picker unless the control is locked or disabled. Leaving the picker or pressing Enter in it
 * hides it again. Each picker value change rewrites the label, marks the parent form as changed
 * and raises ValueChanged. String values pass through ControlValue, QueryValue and MyText, whose
 * output depends on the checked state, ReturnValueFormat and LastTime, while InitControl seeds the
 * date from an XML configuration element.
 */
using System;
using System.Reflection;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 日期拾取控件。
    /// </summary>
    /// 
    public class ExDatePicker : System.Windows.Forms.UserControl, IValueControl, IFormatable,
                               UFIDA.Retail.Interfaces.IResizableControl, UFIDA.Retail.Interfaces.IQueryControl
    {
        /// <summary>
        /// Backing store for Isclear; it is only stored and returned here.
        /// </summary>
        string sIsClear = "1";
        /// <summary>
        /// When "1", the clear button is shown whenever the label is showing, so the user can
        /// uncheck the date.
        /// </summary>
        string sIsCanNull = "0";
        /// <summary>
        /// 数据是否为空项
        /// </summary>
        string sMustInput = "";
        /// <summary>
        /// 日期格式
        /// </summary>
        string m_sDateFormat = "短日期";
        /// <summary>
        /// 标题
        /// </summary>
        public System.Windows.Forms.Label lblCaption;
        /// <summary>
        /// 文本是否锁定
        /// </summary>
        private bool m_Locked = false;
        /// <summary>
        /// Backing store for TextMaxLen, kept as the string it was given.
        /// </summary>
        string _iMaxLen = "";
        /// <summary>
        /// The editor itself, visible only while the user is editing; its Value, Checked and Format
        /// are the source of every string this control returns.
        /// </summary>
        private System.Windows.Forms.DateTimePicker dtpDate;
        /// <summary>
        /// Holds the control's own tooltip, which Caption fills only while it is still empty and
        /// ToolTips reads and writes.
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip1;
        /// <summary>
        /// Read-only display of the formatted date, shown whenever the picker is hidden; the
        /// underline drawn in OnPaint is aligned to it.
        /// </summary>
        private System.Windows.Forms.Label lblDate;
        /// <summary>
        /// Shows the full label text over lblDate, which can be cut short by AutoEllipsis; it is
        /// refreshed on every value change.
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip2;
        /// <summary>
        /// Unchecks the picker when clicked; it is shown only when IsCanNull is "1" and the label
        /// is the visible part.
        /// </summary>
        private System.Windows.Forms.Button btnClear;
        /// <summary>
        /// Backing store for ColSpan, the number of layout columns the control occupies; it
        /// defaults to 1.
        /// </summary>
        int conSpan = 1;

        /// <summary>
        /// An empty string means the value getters format with the picker's own format; otherwise
        /// its Tools.GetFormatText result picks one of the special branches in ControlValue and
        /// MyText.
        /// </summary>
        string returnValueFormat = "";

        /// <summary>
        /// 文本验证事件
        /// </summary>
        public event CustomEventHandler TextValidating;
        /// <summary>
        /// 焦点离开发生事件
        /// </summary>
        public event CustomEventHandler TextLeave;
        /// <summary>
        /// 值修改触发事件
        /// </summary>
        public event CustomEventHandler ValueChanged;
        /// <summary>
        /// 关闭日历触发事件
        /// </summary>
        public event CustomEventHandler CloseUp;
        /// <summary>
        /// 打开日历触发事件
        /// </summary>
        public event CustomEventHandler DropDown;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// 自动标题
        /// </summary>
        private Boolean _bAutoCaptionWidth = false;

        /// <summary>
        /// When true, OnPaint leaves the caption colour alone instead of tinting it by enabled
        /// state.
        /// </summary>
        private Boolean _IsTouchPanelStyle = false;

        public ExDatePicker()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            // Runs after InitializeComponent so that the resource texts replace the designer's
            // caption and label texts.
            ApplyUIText();
            CustomApplyUIText();

            // Replaces the designer-set value with the current time. Because the picker's
            // ValueChanged is already wired, this also fills the label when the time differs.
            this.dtpDate.Value = DateTime.Now;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Disposing the container also disposes both tooltips created with it.
            if (disposing)
            {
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
            this.dtpDate = new System.Windows.Forms.DateTimePicker();
            this.lblCaption = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.lblDate = new System.Windows.Forms.Label();
            this.toolTip2 = new System.Windows.Forms.ToolTip(this.components);
            this.btnClear = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // dtpDate
            // 
            this.dtpDate.Location = new System.Drawing.Point(201, 8);
            this.dtpDate.Name = "dtpDate";
            this.dtpDate.Size = new System.Drawing.Size(136, 21);
            this.dtpDate.TabIndex = 0;
            this.dtpDate.TabStop = false;
            this.dtpDate.Value = new System.DateTime(2009, 1, 6, 19, 5, 10, 0);
            this.dtpDate.Visible = false;
            this.dtpDate.ValueChanged += new System.EventHandler(this.dtpDate_ValueChanged);
            this.dtpDate.Leave += new System.EventHandler(this.dtpDate_Leave);
            this.dtpDate.DropDown += new System.EventHandler(this.dtpDate_DropDown);
            this.dtpDate.CloseUp += new System.EventHandler(this.dtpDate_CloseUp);
            this.dtpDate.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dtpDate_KeyDown);
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 8);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 20);
            this.lblCaption.TabIndex = 1;
            this.lblCaption.Text = "日期";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblDate
            // 
            this.lblDate.AutoEllipsis = true;
            this.lblDate.BackColor = System.Drawing.Color.Transparent;
            this.lblDate.Location = new System.Drawing.Point(59, 11);
            this.lblDate.Name = "lblDate";
            this.lblDate.Size = new System.Drawing.Size(136, 18);
            this.lblDate.TabIndex = 0;
            this.lblDate.Text = "label1";
            this.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblDate.Click += new System.EventHandler(this.lblDate_Click);
            // 
            // btnClear
            // 
            this.btnClear.FlatAppearance.BorderSize = 0;
            this.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClear.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.Control;
            this.btnClear.Image =UFIDA.Retail.Components.Properties.Resources.btnClear;
            this.btnClear.Location = new System.Drawing.Point(160, 11);
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(21, 18);
            this.btnClear.TabIndex = 4;
            this.btnClear.TabStop = false;
            this.btnClear.Visible = false;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // ExDatePicker
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.dtpDate);
            this.Controls.Add(this.lblDate);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExDatePicker";
            this.Size = new System.Drawing.Size(340, 40);
            this.Resize += new System.EventHandler(this.ExDatePicker_Resize);
            this.Enter += new System.EventHandler(this.ExDatePicker_Enter);
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Lays out the caption at the top-left with its width from ControlResizer. The label and
        /// picker start right after it and fill the rest of the width. For example, a control 340
        /// wide with an 80-wide caption gives both date widgets Left 80 and Width 260. The control
        /// height is then forced to the shared detail height.
        /// </summary>
        private void ExDatePicker_Resize(object sender, EventArgs e)
        {
            ControlResizer.SetCaptionWidth(this, lblCaption, AutoCaptionWidth);

            lblCaption.Top = 0;
            lblCaption.Left = 0;

            lblDate.Left = dtpDate.Left = lblCaption.Width;

            dtpDate.Top = 0;
            //显示的文字长度
            lblDate.Width = dtpDate.Width = this.Width - dtpDate.Left;
            lblDate.Height = ApplicationConstraints.DetailSubControlHeight;
            lblDate.Top = 0;
            this.Height = ApplicationConstraints.DetailControlHeight;
            dtpDate.Refresh();
        }

        /// <summary>
        /// Acts as a validation message rather than a flag. When set to "1" and ControlValue is
        /// empty, meaning the picker is unchecked, the getter returns the required-field resource
        /// text. In every other case it returns an empty string.
        /// </summary>
        [Bindable(false)]
        [Category("Appearance"), Description("是否必须输入项"), DefaultValue("")]
        public String Mustinput
        {
            get
            {
                if (sMustInput.Equals("1"))
                {
                    if (string.IsNullOrEmpty(ControlValue))
                        return UFIDA_Retail_Components.RES_STR_INFO_0329;
                    else
                        return "";
                }
                else
                    return "";
            }
            set
            {
                sMustInput = value;
            }
        }

        /// <summary>
        /// 设置文本是否锁定
        /// </summary>
        [DefaultValue(false)]
        [Category("Behavior")]
        [Bindable(false)]
        [Description("是否锁定")]
        public Boolean Lock
        {
            get
            {
                return m_Locked;
            }
            set
            {
                m_Locked = value;
                // Locking shows only the label. lblDate_Click and ExDatePicker_Enter also check
                // Lock, so a locked control never brings the picker back.
                if (m_Locked)
                {
                    dtpDate.Visible = false;
                    lblDate.Visible = true;
                }
                else
                {
                    dtpDate.Visible = true;
                    lblDate.Visible = false;
                }
            }
        }

        /// <summary>
        /// 文本内容,Mytext
        /// </summary>
        public string MyText
        {
            get
            {
                // An unchecked picker yields an empty string whatever the format settings are;
                // this mirrors ControlValue's getter branch for branch.
                if (dtpDate.Checked)
                {
                    // With no ReturnValueFormat, a custom picker format is reused, so the returned
                    // text matches what the label shows.
                    if (returnValueFormat == string.Empty)
                    {
                        if (dtpDate.Format == DateTimePickerFormat.Custom)
                        {
                            return dtpDate.Value.ToString(dtpDate.CustomFormat);
                        }
                        else
                        {
                            return dtpDate.Value.ToString();
                        }
                    }
                    else
                    {
                        string format = Tools.GetFormatText(returnValueFormat);
                        DateTime time = new DateTime();
                        if (format != null && format.Length > 0)
                        {

                            // Takes only the date part from the picker and the time of day from
                            // the current clock, then formats it with seconds.
                            if (format == "yyyy-MM-dd HH:mm:ss")
                            {
                                time = new DateTime(dtpDate.Value.Year, dtpDate.Value.Month, dtpDate.Value.Day,
                                    System.DateTime.Now.Hour, System.DateTime.Now.Minute, System.DateTime.Now.Second);
                                return time.ToString(format);
                            }
                            else if (format == "yyyy-MM-dd")
                            {
                                // With LastTime on, the result is the last second of the picked
                                // day. For example, any time on day D gives D at 23:59:59,
                                // formatted with the culture default instead of the requested
                                // pattern.
                                if (lastTime)
                                {
                                    return dtpDate.Value.Date.AddDays(1).AddSeconds(-1).ToString();
                                }
                                else
                                    return dtpDate.Value.ToString(format);
                            }
                            else
                            {
                                return dtpDate.Value.ToString();
                            }
                        }
                        else
                        {
                            return dtpDate.Value.ToString();
                        }
                    }
                }
                return string.Empty;
            }

        }

        /// <summary>
        /// 文本内容,ControlValue
        /// </summary>
        /// 
        [Description("文本内容")]
        [DefaultValue("")]
        [Bindable(false)]
        [Category("Appearance")]
        public string ControlValue
        {
            // Returns empty when the picker is unchecked. Otherwise the value is formatted by the
            // picker's custom format when ReturnValueFormat is empty, or by the special branches
            // below.
            get
            {
                if (dtpDate.Checked)
                {
                    if (returnValueFormat == string.Empty)
                    {
                        if (dtpDate.Format == DateTimePickerFormat.Custom)
                        {
                            return dtpDate.Value.ToString(dtpDate.CustomFormat);
                        }
                        else
                        {
                            return dtpDate.Value.ToString();
                        }
                    }
                    else
                    {
                        string format = Tools.GetFormatText(returnValueFormat);
                        DateTime time = new DateTime();
                        if (format != null && format.Length > 0)
                        {

                            // Combines the picked date with the current hour, minute and second,
                            // so two reads a second apart can differ.
                            if (format == "yyyy-MM-dd HH:mm:ss")
                            {
                                time = new DateTime(dtpDate.Value.Year, dtpDate.Value.Month, dtpDate.Value.Day,
                                    System.DateTime.Now.Hour, System.DateTime.Now.Minute, System.DateTime.Now.Second);
                                return time.ToString(format);
                            }
                            else if (format == "yyyy-MM-dd")
                            {
                                // For day-only results with LastTime on, the value is moved to
                                // 23:59:59 of the picked day and printed with DateTime.ToString().
                                if (lastTime)
                                {
                                    return dtpDate.Value.Date.AddDays(1).AddSeconds(-1).ToString();
                                }
                                else
                                    return dtpDate.Value.ToString(format);
                            }
                            else
                            {
                                return dtpDate.Value.ToString();
                            }
                        }
                        else
                        {
                            return dtpDate.Value.ToString();
                        }
                    }
                }
                return string.Empty;
            }
            set
            {
                if (value.Equals(""))//当不显示日期时，设置为值为空字符串，空串转换成日志为结果为1980-1-1 0:0:0，会造成显示错误
                {
                    this.Checked = "False";
                    return;
                }
                else
                {
                    // Checks the picker before assigning the value so the label formatting in
                    // dtpDate_ValueChanged sees a checked picker. Convert.ToDateTime throws on
                    // text it cannot parse.
                    this.Checked = "True";
                    dtpDate.Value = System.Convert.ToDateTime(value);
                    DateTime desDate;
                    desDate = System.Convert.ToDateTime(value);
                    // Calls the change handler directly because the picker raises ValueChanged
                    // only when its value really changes. This keeps the label, the form-changed
                    // flag and the ValueChanged event in step even when the same date is set
                    // again.
                    if (desDate.Date == dtpDate.Value.Date)
                    {
                        dtpDate_ValueChanged(null, null);
                    }
                }
            }
        }

        /// <summary>
        /// 当Return时，是否T清空控件值
        /// </summary>
        [Category("Appearance")]
        [Bindable(false)]
        [Description("是否清空控件的值")]
        [DefaultValue("1")]
        public string Isclear
        {
            // Stored and returned as given; this property does not act on the value.
            get
            {
                return sIsClear;
            }
            set
            {
                sIsClear = value;
            }
        }
        [Category("Appearance")]
        [DefaultValue("0")]
        [Bindable(false)]
        [Description("是否允许为空值")]
        public string IsCanNull
        {
            get
            {
                return sIsCanNull;
            }
            set
            {
                sIsCanNull = value;
                // Only "1" shows the button, placed at the right end of the label's current width.
                // Setting any other value leaves the button's visibility as it was.
                if (sIsCanNull == "1")
                {
                    btnClear.Top = 0;
                    btnClear.Left = lblDate.Width - btnClear.Width;
                    btnClear.Visible = true;
                }
            }
        }
        /// <summary>
        /// 标题
        /// </summary>
        /// 
        [DefaultValue("标　题")]
        [Category("Appearance")]
        [Bindable(false)]
        [Description("设置标题")]
        public string Caption
        {
            get
            {
                return lblCaption.Text;
            }
            // Setting the caption repeats the resize layout so the date widgets move to follow the
            // new caption width. The caption text also becomes the tooltip unless a tooltip is
            // already set.
            set
            {
                lblCaption.Text = value;
                ControlResizer.SetCaptionWidth(this, lblCaption, AutoCaptionWidth);

                lblCaption.Top = 0;
                lblCaption.Left = 0;

                lblDate.Left = dtpDate.Left = lblCaption.Width;

                dtpDate.Top = 0;

                //显示的文字长度
                lblDate.Width = dtpDate.Width = this.Width - dtpDate.Left;
                // Here the height follows the picker's own height, not the constant used in
                // ExDatePicker_Resize.
                this.Height = dtpDate.Height;
                if (this.toolTip1.GetToolTip(this) == "")
                {
                    this.toolTip1.SetToolTip(this, value);
                }
            }
        }

        [DefaultValue("")]
        [Description("提示文本")]
        [Category("Appearance")]
        [Bindable(false)]
        public string ToolTips
        {
            get
            {
                return this.toolTip1.GetToolTip(this);
            }
            set
            {
                this.toolTip1.SetToolTip(this, value);
            }
        }

        /// <summary>
        /// Format
        /// 指定日期时间是还是date，time或者自定义格式
        /// </summary>
        [Description("设置日期格式")]
        [Category("Appearance")]
        [DefaultValue("短日期")]
        [Bindable(false)]
        public string DateFormat
        {
            get
            {
                return m_sDateFormat;
            }
            set
            {
                // Stores the result of Tools.GetFormatText, which may be null. A null result
                // leaves the picker format unchanged, while DateFormat then returns null.
                m_sDateFormat = Tools.GetFormatText(value);
                if (m_sDateFormat != null)
                {
                    dtpDate.Format = DateTimePickerFormat.Custom;
                    dtpDate.CustomFormat = m_sDateFormat;
                    // Formats starting with "hh:mm" in any letter case are time-only, so the
                    // spinner replaces the calendar drop-down.
                    if (m_sDateFormat.ToLower().StartsWith("hh:mm"))
                        dtpDate.ShowUpDown = true;
                }
                // Reformats the label at once, because changing the format alone does not trigger
                // dtpDate_ValueChanged.
                if (dtpDate.Checked)
                {
                    if (dtpDate.Format == DateTimePickerFormat.Custom)
                    {
                        lblDate.Text = dtpDate.Value.ToString(dtpDate.CustomFormat);
                    }
                    else
                    {
                        lblDate.Text = dtpDate.Value.ToString();
                    }
                }
                else
                {
                    lblDate.Text = string.Empty;
                }
            }
        }
        public string TextMaxLen
        {
            get
            {
                return _iMaxLen;
            }
            set
            {
                _iMaxLen = value;
            }
        }
        /// <summary>
        /// Alias of DateFormat, so both names go through the same setter logic.
        /// </summary>
        public string Format
        {
            get
            {
                return this.DateFormat;
            }
            set
            {
                this.DateFormat = value;
            }
        }
        /// <summary>
        /// Reads the Type attribute of the element and sets the picker's value accordingly. The
        /// Value attribute and Tools.GetControlInitValue supply the argument for each type.
        /// </summary>
        public void InitControl(XmlElement el)
        {
            string valType = el.GetAttribute("Type");
            string strVal = Tools.GetControlInitValue(el);
            string strAttrVal = el.GetAttribute("Value");
            switch (valType.ToUpper())
            {
                // Runs the init value as a query on the SysConn connection and applies only a
                // single-row result. Optional Value, MinDate and MaxDate columns set the matching
                // picker properties, and any failure is silently ignored.
                case "SQL":
                    try
                    {
                        DataTable dt = SqlAccess.ExecuteDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, strVal).Tables[0];
                        if (dt.Rows.Count == 1)
                        {
                            if (dt.Columns.IndexOf("Value") != -1)
                            {
                                this.dtpDate.Value = DateTime.Parse(Tools.GetStringColumnValue(dt.Rows[0]["Value"]));
                            }
                            if (dt.Columns.IndexOf("MinDate") != -1)
                            {
                                this.dtpDate.MinDate = DateTime.Parse(Tools.GetStringColumnValue(dt.Rows[0]["MinDate"]));
                            }
                            if (dt.Columns.IndexOf("MaxDate") != -1)
                            {
                                this.dtpDate.MaxDate = DateTime.Parse(Tools.GetStringColumnValue(dt.Rows[0]["MaxDate"]));
                            }
                        }
                        dt.Clear();
                        dt.Dispose();
                    }
                    catch
                    { }
                    break;
                // Reads a system parameter named by the Value attribute and falls back to the
                // current time.
                case "SYSPARA":
                    DateTime dateTime = UFIDA.Retail.Common.SysPara.GetDateTime(strAttrVal, DateTime.Now);
                    this.dtpDate.Value = dateTime;
                    break;
                // Treats the Value attribute as a day of the current month and moves there by the
                // difference in days. For example, a value of 1 on day 15 gives an offset of -14.
                // Errors keep the previous value.
                case "MENOLOGY":
                    {
                        int CompareDay = 0;
                        try
                        {
                            CompareDay = Tools.GetIntColumnValue(strAttrVal) - System.DateTime.Now.Day;
                            this.dtpDate.Value = System.DateTime.Now.AddDays(CompareDay);
                        }
                        catch
                        { }
                        break;
                    }
                // Calls an external method configured on the element with this control and the
                // arguments object. A non-null result is parsed as a date, and a null result
                // leaves the value unchanged.
                case "METHOD":
                    ExternalMethodCallArgs arg = new ExternalMethodCallArgs();
                    arg.ConfigNode = el;
                    object obj = HandleEventHelper.CallMethod(el, new object[] { this, arg });
                    if (obj != null)
                    {
                        this.dtpDate.Value = DateTime.Parse(obj.ToString());
                    }
                    break;
                // Invokes a parameterless method on a new DateTimeHelper, named by the Value
                // attribute, through reflection. The result must be a DateTime; on failure the
                // exception message is shown to the user.
                case "FUNCTION":
                    DateTimeHelper funcObj = new DateTimeHelper();
                    try
                    {
                        this.dtpDate.Value = (DateTime)funcObj.GetType().InvokeMember(strAttrVal,
                            BindingFlags.InvokeMethod, null, funcObj, null);
                    }
                    catch (Exception Ex)
                    {
                        RetailMessageBox.ShowExclamation(Ex.Message);
                    }
                    break;

                default:
                    // Relative form "UNIT%offset". For example, "DAY%-7" is seven days before now
                    // and "MONTH%1" is one month ahead. Unknown units leave the value unchanged.
                    if (strVal.IndexOf("%") != -1)
                    {
                        string[] arrstrVal2 = strVal.Split(new char[] { '%' });
                        switch (arrstrVal2[0].ToUpper())
                        {
                            case "YEAR":
                                this.dtpDate.Value = System.DateTime.Now.AddYears(Convert.ToInt16(arrstrVal2[1]));
                                break;
                            case "MONTH":
                                this.dtpDate.Value = System.DateTime.Now.AddMonths(Convert.ToInt16(arrstrVal2[1]));
                                break;
                            case "DAY":
                                this.dtpDate.Value = System.DateTime.Now.AddDays(Convert.ToDouble(arrstrVal2[1]));
                                break;
                            case "HOUR":
                                this.dtpDate.Value = System.DateTime.Now.AddHours(Convert.ToDouble(arrstrVal2[1]));
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        // Empty text means now; any other text must parse as a date or
                        // DateTime.Parse throws.
                        this.dtpDate.Value = string.IsNullOrEmpty(strVal) ? System.DateTime.Now : DateTime.Parse(strVal);
                    }
                    break;
            }
        }
        /// <summary>
        /// Raises TextLeave first, then returns to display mode and shows the clear button when
        /// clearing is allowed.
        /// </summary>
        private void dtpDate_Leave(object sender, EventArgs e)
        {
            if (TextLeave != null)
            {
                TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
            }
            if (dtpDate.Visible)
                dtpDate.Visible = false;
            lblDate.Visible = true;
            if (sIsCanNull == "1")
            {
                btnClear.Visible = true;
            }
        }
        private void dtpDate_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (TextValidating != null)
            {
                TextValidating(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextValidating", e));
            }
        }
        /// <summary>
        /// Resets to the current time without changing the checked state.
        /// </summary>
        public void Clear()
        {
            dtpDate.Value = System.DateTime.Now;
        }

        #region "修改ParentForm状态"

        /// <summary>
        /// Flags the hosting edit form as modified; dtpDate_ValueChanged calls it on each value
        /// change.
        /// </summary>
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }

        #endregion

        public bool AutoCaptionWidth
        {
            get
            {
                return _bAutoCaptionWidth;
            }
            set
            {
                _bAutoCaptionWidth = value;
            }
        }
        public string AutoTitleWidth
        {
            get
            {
                return _bAutoCaptionWidth.ToString();
            }
            set
            {
                // Matches by substring within "True,true,1". So "True", "true" and "1" turn auto
                // width on, and so does an empty string, while "False" turns it off.
                if ("True,true,1".IndexOf(value) >= 0)
                    _bAutoCaptionWidth = true;
                else
                    _bAutoCaptionWidth = false;
            }
        }

        public string EnableControl
        {
            get
            {
                return dtpDate.Enabled.ToString();
            }
            set
            {
                // Any text Convert.ToBoolean rejects disables the picker. TabStop follows Enabled
                // so a disabled picker is skipped by Tab.
                bool bEnable = false;
                try
                {
                    bEnable = Convert.ToBoolean(value);
                }
                catch
                {
                    bEnable = false;
                }
                dtpDate.Enabled = bEnable;
                dtpDate.TabStop = dtpDate.Enabled;
            }
        }



        [Description("标识是否是触摸屏风格")]
        public bool IsTouchPanelStyle
        {
            get
            {
                return _IsTouchPanelStyle;
            }
            set
            {
                // Only stores the flag; the caption colour takes effect on the next paint.
                if (!_IsTouchPanelStyle.Equals(value))
                {
                    _IsTouchPanelStyle = value;
                }
            }
        }

        #region 1 修改焦点样式

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Outside touch style, the caption is dark blue while the picker is enabled and black
            // while it is disabled. The comparison uses the "True" text that bool.ToString
            // produces.
            if (!_IsTouchPanelStyle)
            {
                //焦点
                if (EnableControl == "True")
                {
                    this.lblCaption.ForeColor = Color.DarkBlue;
                }
                else
                    this.lblCaption.ForeColor = Color.Black;
            }

            // Draws a one-pixel line just below the label across its full width, so display mode
            // looks like an underlined field.
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), lblDate.Location.X, lblDate.Height + 1, lblDate.Location.X + lblDate.Width, lblDate.Height + 1);
        }

        /// <summary>
        /// 按下回车时切换可用状态
        /// </summary>
        private void dtpDate_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter ends editing like leaving the field does. Sending Tab then moves focus on to
            // the next control, which raises dtpDate_Leave and its TextLeave event.
            if (e.KeyCode == Keys.Return)
            {
                dtpDate.Visible = false;
                lblDate.Visible = true;
                //清空按钮
                if (sIsCanNull == "1")
                {
                    btnClear.Visible = true;
                }
                SendKeys.Send("{Tab}");
            }
        }

        /// <summary>
        /// 设置文本时在LABEL上显示
        /// </summary>
        private void dtpDate_ValueChanged(object sender, EventArgs e)
        {
            // The label is the display copy of the picker value: it shows the custom format text,
            // the default ToString text, or nothing when the picker is unchecked.
            if (dtpDate.Checked)
            {
                if (dtpDate.Format == DateTimePickerFormat.Custom)
                {
                    lblDate.Text = dtpDate.Value.ToString(dtpDate.CustomFormat);
                }
                else
                {
                    lblDate.Text = dtpDate.Value.ToString();
                }
            }
            else
            {
                lblDate.Text = string.Empty;
            }

            // Marks the form as changed before notifying listeners, so handlers of ValueChanged
            // already see the form as modified.
            ParentFormChangeCondition();

            if (this.ValueChanged != null)
            {
                this.ValueChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "ValueChanged", e));
            }
            // Clears old tooltips before setting the new text so only the current label text is
            // shown.
            toolTip2.RemoveAll();
            toolTip2.SetToolTip(lblDate, lblDate.Text);
        }
        #endregion
        /// <summary>
        /// 占用界面的列数
        /// </summary>
        public int ColSpan
        {
            // Backing for ColSpan, returned and stored unchanged.
            get
            {
                return conSpan;
            }
            set
            {
                conSpan = value;
            }
        }

        /// <summary>
        /// Forwards the picker's CloseUp as this control's CloseUp with its name and type attached;
        /// dtpDate_DropDown does the same for DropDown.
        /// </summary>
        private void dtpDate_CloseUp(object sender, EventArgs e)
        {
            if (this.CloseUp != null)
            {
                this.CloseUp(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "CloseUp", e));
            }
        }

        private void dtpDate_DropDown(object sender, EventArgs e)
        {
            if (this.DropDown != null)
            {
                this.DropDown(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DropDown", e));
            }
        }
        /// <summary>
        /// Query use shares ControlValue exactly, including its empty result for an unchecked
        /// picker.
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

        /// <summary>
        /// Unchecking makes ControlValue and MyText return an empty string.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            this.Checked = "False";
            this.lblDate.Text = "";
        }
        /// <summary>
        /// Switches to edit mode only when the control is not locked and the picker is enabled. The
        /// clear button is hidden while editing.
        /// </summary>
        private void lblDate_Click(object sender, EventArgs e)
        {
            if (!this.Lock && dtpDate.Enabled)
            {
                lblDate.Visible = false;
                dtpDate.Visible = true;
                btnClear.Visible = false;
                dtpDate.Focus();
            }
        }

        /// <summary>
        /// Same switch as lblDate_Click, so tabbing into the control opens the picker directly.
        /// </summary>
        private void ExDatePicker_Enter(object sender, EventArgs e)
        {
            if (!this.Lock && dtpDate.Enabled)
            {
                lblDate.Visible = false;
                dtpDate.Visible = true;
                btnClear.Visible = false;
                dtpDate.Focus();
            }
        }
        public string ShowCheckBox
        {
            get
            {
                return dtpDate.ShowCheckBox.ToString();
            }
            // Unparsable text hides the checkbox. Without the checkbox the user has no way to
            // uncheck the date except the clear button.
            set
            {
                bool bEnable = false;
                try
                {
                    bEnable = Convert.ToBoolean(value);
                }
                catch
                {
                    bEnable = false;
                }
                dtpDate.ShowCheckBox = bEnable;
            }
        }
        public string Checked
        {
            get
            {
                return dtpDate.Checked.ToString();
            }
            // Text that Convert.ToBoolean rejects unchecks the picker. Unchecking also empties the
            // label directly, without waiting for a ValueChanged event.
            set
            {
                bool bEnable = false;
                try
                {
                    bEnable = Convert.ToBoolean(value);
                }
                catch
                {
                    bEnable = false;
                }
                dtpDate.Checked = bEnable;
                if (!bEnable)
                {
                    this.lblDate.Text = string.Empty;
                }
            }
        }
        /// <summary>
        /// Stored as given; Tools.GetFormatText is applied to it only when ControlValue or MyText
        /// is read.
        /// </summary>
        public string ReturnValueFormat
        {
            get
            {
                return returnValueFormat;
            }
            set
            {
                returnValueFormat = value;
            }
        }

        /// <summary>
        /// When true, day-only return values, and the value at the time the flag is set, are moved
        /// to the last second of the day.
        /// </summary>
        bool lastTime = false;
        public string LastTime
        {
            get
            {
                return lastTime.ToString();
            }
            set
            {
                try
                {
                    lastTime = Convert.ToBoolean(value);
                    // Turning the flag on moves the current value to 23:59:59 of its day once.
                    // Later dates the user picks keep their time until the value is read through
                    // the "yyyy-MM-dd" branch.
                    if (lastTime)
                    {
                        dtpDate.Value = dtpDate.Value.Date.AddDays(1).AddSeconds(-1);
                    }
                }
                catch
                {
                    this.lastTime = false;
                }
            }
        }

        #region 应用界面文字显示RES文件

        void CustomApplyUIText()
        {
            
        }

        /// <summary>
        /// Loads the caption and label texts from the component resources, replacing the designer
        /// texts.
        /// </summary>
        private void ApplyUIText()
        {
            lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePicker_lblCaption_Text;
            lblDate.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePicker_lblDate_Text;
        }

        #endregion
    }

}
