/*
 * A captioned range input: a start box and an end box separated by a middle label, exposed
 * together as one string "start{##}end" through ControlValue and QueryValue. InitControl must run
 * first. It fills each box's default from the BeginControl/EndControl nodes and keeps the XML,
 * which each box's Leave handler reads again to validate by ValueList Type. Decimal and int
 * entries are checked against StartValue/EndValue and then formatted; year, month and day entries
 * are checked as integers and then range-tested. The resize handler lays out the parts, and
 * OnPaint draws the underlines that replace the boxes' hidden borders.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using System.Xml;
using DateTime = System.DateTime;

namespace UFIDA.Retail.Components
{
    /// <summary> 
    /// 开始值 - 结束值 
    /// </summary>
	public class ExTextBoxRang : UserControl, IValueControl, IQueryControl
    {
        private Label lblCaption;
        private Label lblMid;
        /// <summary>
        /// Exposed through Isclear, with a default of "1".
        /// </summary>
        private string sIsClear = "1";    //清空
        private ToolTip toolTip1;
        private string sMustInput = "";  //是否必须输入项
        /// <summary>
        /// Pattern handed to Tools.GetFormatText when a numeric entry is reformatted. It is
        /// replaced by the sibling Format node's Value in InitControl.
        /// </summary>
        private string m_nFormat = "0.00";
        private string _iMaxLen = ""; //最大长度   
        private string strTextAlign = "left";
        private TextBox startText;
        private TextBox endText;
        /// <summary>
        /// Set by InitControl. Both Leave handlers dereference it, so InitControl must be called
        /// before either box can lose focus.
        /// </summary>
        private XmlElement configNode = null;

        /// <summary>
        /// When true, pressing Return in either box sends a Tab, moving focus to the next tab stop
        /// (from startText that is endText, TabIndex 0 then 1).
        /// </summary>
        public bool IsEnterGoNextControl = true;
        #region 容器释放

        /// <summary>
        /// Disposing the components container also disposes toolTip1, which was created inside it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        #region 构造函数

        /// <summary>
        /// 构造函数
        /// </summary>
        public ExTextBoxRang()
        {
            // ApplyUIText replaces the designer caption and separator text with resource strings,
            // and SetStyle gives both boxes the form background.
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            SetStyle();
            // AutoSize is turned off so the fixed height from ApplicationConstraints takes effect
            // on the borderless boxes. The resize handler then derives the control's own height
            // from this box height.
            this.startText.AutoSize = false;
            this.startText.Height = ApplicationConstraints.DetailSubControlHeight;
            this.endText.AutoSize = false;
            this.endText.Height = ApplicationConstraints.DetailSubControlHeight;
        }

        #endregion

        #region InitializeComponent (Controls)

        /// <summary>
        /// Owns toolTip1 so that Dispose can release it.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// 设计器变量
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.lblMid = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.startText = new System.Windows.Forms.TextBox();
            this.endText = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(3, 4);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(46, 20);
            this.lblCaption.TabIndex = 5;
            this.lblCaption.Text = "下拉框";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblMid
            // 
            this.lblMid.AutoSize = true;
            this.lblMid.BackColor = System.Drawing.Color.Transparent;
            this.lblMid.Location = new System.Drawing.Point(158, 8);
            this.lblMid.Name = "lblMid";
            this.lblMid.Size = new System.Drawing.Size(11, 12);
            this.lblMid.TabIndex = 8;
            this.lblMid.Text = "-";
            // 
            // startText
            // 
            this.startText.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.startText.Location = new System.Drawing.Point(46, 4);
            this.startText.Name = "startText";
            this.startText.Size = new System.Drawing.Size(110, 14);
            this.startText.TabIndex = 0;
            this.startText.KeyDown += new KeyEventHandler(startText_KeyDown);
            this.startText.Leave += new System.EventHandler(this.startText_Leave);
            this.startText.KeyUp += new System.Windows.Forms.KeyEventHandler(this.startText_KeyUp);
            this.startText.Enter += new System.EventHandler(this.startText_Enter);
            // 
            // endText
            // 
            this.endText.AcceptsReturn = true;
            this.endText.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.endText.Location = new System.Drawing.Point(171, 4);
            this.endText.Name = "endText";
            this.endText.Size = new System.Drawing.Size(110, 14);
            this.endText.TabIndex = 1;
            this.endText.TextChanged += new System.EventHandler(this.endText_TextChanged);
            this.endText.KeyDown += new KeyEventHandler(endText_KeyDown);
            this.endText.Leave += new System.EventHandler(this.endText_Leave);
            this.endText.KeyUp += new System.Windows.Forms.KeyEventHandler(this.endText_KeyUp);
            this.endText.Enter += new System.EventHandler(this.endText_Enter);
            // 
            // ExTextBoxRang
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.endText);
            this.Controls.Add(this.startText);
            this.Controls.Add(this.lblMid);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExTextBoxRang";
            this.Size = new System.Drawing.Size(288, 24);
            this.SizeChanged += new System.EventHandler(this.ExTextBox_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        #region 改变大小
        //改变大小
        private void ExTextBox_Resize(object sender, EventArgs e)
        {
            // Lays everything out from the left edge: caption, start box, separator, end box, all
            // top-aligned at 0.
            ControlResizer.SetCaptionWidth(this, lblCaption, false);
            lblCaption.Top = 0;
            lblCaption.Left = 0;
            startText.Top = 0;
            endText.Top = 0;
            // Two pixels are added below the box so the underline drawn in OnPaint at y = box
            // height + 1 stays inside the control. Example: a 20-pixel box gives a 22-pixel
            // control.
            this.Height = startText.Height + 2;
            // The chained assignment centres both labels vertically in the new height.
            lblMid.Top = lblCaption.Top = (this.Height - lblCaption.Height) / 2;

            // The remaining width is split evenly, with integer division. Example: width 288,
            // caption 46, separator 11 gives 231 / 2 = 115 per box. The boxes then start at x=46,
            // the separator at 161 and endText at 172. If no width is left, both boxes collapse to
            // 0.
            if ((this.Width - lblCaption.Width - lblMid.Width) > 0)
            {
                endText.Width = startText.Width = (this.Width - lblCaption.Width - lblMid.Width) / 2;
            }
            else
            {
                endText.Width = startText.Width = 0;
            }
            startText.Left = lblCaption.Width + lblCaption.Left;
            lblMid.Left = startText.Width + startText.Left;
            endText.Left = lblMid.Width + lblMid.Left;
        }

        #endregion

        #region Properties

        //是否为必须输入项
        [Description("是否必须输入项")]
        [Bindable(false)]
        [DefaultValue("")]
        [Category("Appearance")]
        public string Mustinput
        {
            get { return ""; }
            set { sMustInput = value; }
        }

        /// <summary>
        /// 文本框的值
        /// </summary>
        [DefaultValue("")]
        [Category("Appearance")]
        [Bindable(false)]
        [Description("文本内容2")]
        public string MyText
        {
            get
            {
                // Read-only twin of the ControlValue getter. It returns "" only when both boxes
                // are empty; otherwise it joins them, so "10{##}" means only a start value was
                // entered.
                string myStart = startText.Text.ToString();
                string myEnd = endText.Text.ToString();
                if (myStart.Equals("") && myEnd.Equals(""))
                    return "";
                return startText.Text.ToString() + "{##}" + endText.Text.ToString(); ;
            }
        }


        /// <summary>
        /// 文本框的值
        /// </summary>
        [DefaultValue("")]
        [Bindable(false)]
        [Description("文本内容")]
        [Category("Appearance")]
        public string ControlValue
        {
            get
            {
                string myStart = startText.Text.ToString();
                string myEnd = endText.Text.ToString();
                if (myStart.Equals("") && myEnd.Equals(""))
                    return "";
                return startText.Text.ToString() + "{##}" + endText.Text.ToString(); ;
            }
            set
            {
                // An empty string clears both boxes. A non-empty value without "{##}" is ignored,
                // and the boxes keep their text.
                if (value.Equals(""))
                {
                    startText.Text = "";
                    endText.Text = "";
                    return;
                }
                if (value.Contains("{##}"))
                {
                    // RemoveEmptyEntries drops empty halves, so the position of the separator
                    // decides which box a single part belongs to. "{##}20" yields ["20"], and the
                    // IndexOf check sends it to the end box.
                    string[] vals = value.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
                    try
                    {
                        if (value.IndexOf("{##}") == 0)
                        {
                            startText.Text = "";
                            endText.Text = vals[0];
                        }
                        else
                        {
                            // "10{##}20" fills both boxes. For "10{##}" the array is ["10"], so
                            // vals[1] throws; the catch puts 10 in the start box and clears the
                            // end box.
                            startText.Text = vals[0];
                            endText.Text = vals[1];
                        }
                    }
                    catch
                    {
                        startText.Text = vals[0];
                        endText.Text = "";
                    }
                }
            }
        }

        /// <summary>
        /// 是否清空
        /// </summary>
        [Description("是否清空控件的值")]
        [Bindable(false)]
        [Category("Appearance")]
        [DefaultValue("1")]
        public string Isclear
        {
            get { return sIsClear; }
            set { sIsClear = value; }
        }

        /// <summary>
        /// 文本格式化
        /// </summary>
        public string Format
        {
            get { return m_nFormat; }
            set { m_nFormat = value; }
        }

        /// <summary>
        /// 
        /// </summary>
        [Bindable(false)]
        [Category("Appearance")]
        [Description("设置标题")]
        [DefaultValue("标　题")]
        public string Caption
        {
            get { return this.lblCaption.Text; }
            set
            {
                lblCaption.Text = value;
                // Both boxes are moved to the caption's right edge here; the resize handler later
                // sets the final positions.
                startText.Left = lblCaption.Width + lblCaption.Left;
                endText.Left = startText.Left;
                // The caption becomes the tooltip only when no tooltip exists yet, so an explicit
                // ToolTips value is not overwritten.
                if (toolTip1.GetToolTip(this) == "")
                {
                    toolTip1.SetToolTip(this, value);
                }
            }
        }

        [Category("Appearance")]
        [Bindable(false)]
        [Description("提示文本")]
        [DefaultValue("")]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(this);
            }
            set
            {
                toolTip1.SetToolTip(this, value);
            }
        }

        /// <summary>
        /// 输入最大长度
        /// </summary>
        public string TextMaxLen
        {
            get { return _iMaxLen; }
            set { _iMaxLen = value; }
        }

        /// <summary>
        /// 文本对齐方式
        /// </summary>
        public string TextAlign
        {
            get
            {
                return this.strTextAlign;
            }
            set
            {
                // Matching is case-insensitive. Any value other than right or center aligns left,
                // but the string is stored exactly as given.
                if (value.ToLower() == "right")
                {
                    this.strTextAlign = value;
                    this.startText.TextAlign = HorizontalAlignment.Right;
                    this.endText.TextAlign = HorizontalAlignment.Right;
                }
                else
                    if (value.ToLower() == "center")
                    {
                        this.strTextAlign = value;
                        this.startText.TextAlign = HorizontalAlignment.Center;
                        this.endText.TextAlign = HorizontalAlignment.Center;
                    }
                    else
                    {
                        this.strTextAlign = value;
                        this.startText.TextAlign = HorizontalAlignment.Left;
                        this.endText.TextAlign = HorizontalAlignment.Left;
                    }
            }
        }
        #endregion


        void startText_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                if (IsEnterGoNextControl)
                    SendKeys.Send("{Tab}");
            }
        }
        void endText_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                if (IsEnterGoNextControl)
                    SendKeys.Send("{Tab}");

            }
        }

        #region IValueControl 成员

        public void InitControl(XmlElement configNode)
        {
            // Both BeginControl and EndControl must exist, each with ValueList and DefaultValue
            // children, because these lookups are dereferenced without null checks.
            XmlNode bignode = configNode.SelectSingleNode("BeginControl");
            XmlNode endnode = configNode.SelectSingleNode("EndControl");
            XmlNode bignode1 = bignode.SelectSingleNode("ValueList");
            XmlNode endnode1 = endnode.SelectSingleNode("ValueList");

            XmlNode bqnDefaultValue = bignode.SelectSingleNode("DefaultValue");
            string bqDefaultValue = string.Empty;
            // The fallback default is the ValueList's Value attribute when present; otherwise the
            // range bound is used.
            if (bignode1.Attributes["Value"] != null)
            {
                bqDefaultValue = bignode1.Attributes["Value"].Value;
            }
            else
            {
                bqDefaultValue = bignode1.Attributes["StartValue"].Value;
            }
            this.SetDefaultValue(startText, bqnDefaultValue, bqDefaultValue);

            XmlNode enqnDefaultValue = endnode.SelectSingleNode("DefaultValue");
            string enDefaultValue = string.Empty;
            if (bignode1.Attributes["Value"] != null)
            {
                enDefaultValue = bignode1.Attributes["Value"].Value;
            }
            else
            {
                enDefaultValue = bignode1.Attributes["EndValue"].Value;
            }
            this.SetDefaultValue(endText, enqnDefaultValue, enDefaultValue);

            this.configNode = configNode;
            // Format is looked up as a sibling of the config node (under its parent), not inside
            // it.
            XmlNode format = configNode.ParentNode.SelectSingleNode("Format");
            if (format != null)
            {
                this.Format = format.Attributes["Value"].Value;
            }
        }


        private void SetDefaultValue(TextBox textBox, XmlNode xnDefaultValue, string defaultValue)
        {
            // Both the Type and DValue attributes must exist on the DefaultValue node.
            string type = xnDefaultValue.Attributes["Type"].Value;
            string dValue = xnDefaultValue.Attributes["DValue"].Value;
            // SQL type: DValue is run as a scalar query on SysPara.ConnectionString. A non-empty
            // result fills the box, while an empty result or any exception falls back to
            // defaultValue.
            if (type.Equals("SQL", StringComparison.InvariantCultureIgnoreCase))
            {
                try
                {
                    object value = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, dValue);
                    if (value.ToString().Length > 0)
                    {
                        textBox.Text = value.ToString();
                    }
                    else
                    {
                        textBox.Text = defaultValue;
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    textBox.Text = defaultValue;
                }
            }
            else
                if (type.Equals("Const", StringComparison.InvariantCultureIgnoreCase))
                {
                    // Const type puts DValue in the box literally. Any other Type leaves the box
                    // empty, and defaultValue is not used.
                    textBox.Text = dValue;
                }
                else
                {
                    textBox.Text = "";
                }
        }


        //格式化文本框

        private bool SetTextFormat(TextBox txt)
        {
            string sErr; bool bSucess;
            try
            {
                // The text is parsed as a double and re-rendered with the pattern
                // Tools.GetFormatText derives from m_nFormat. Int entries therefore take the same
                // pattern as decimals.
                txt.Text = Convert.ToDouble(txt.Text).ToString(Tools.GetFormatText(m_nFormat));
                bSucess = true;

            }
            catch
            {
                // If parsing fails, the user is warned, the box is cleared and refocused, and
                // false is returned. The Leave handlers ignore that result.
                sErr = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0181);
                RetailMessageBox.ShowWarning(sErr);
                txt.Text = "";
                txt.Focus();
                bSucess = false;
            }
            return bSucess;
        }


        /// <summary>
        /// 清空文本框
        /// </summary>
        public void Clear()
        {
            startText.Text = "";
            endText.Text = "";
        }


        /// <summary>
        /// 控件重绘
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            // The caption colour follows the start box's Enabled state only.
            if (this.startText.Enabled)
                this.lblCaption.ForeColor = Color.DarkBlue;
            else
                this.lblCaption.ForeColor = Color.Black;

            // The white window background is shown only while a box is focused and editable;
            // otherwise it takes the form colour.
            if (this.startText.Focused && !this.startText.ReadOnly)
            {
                this.startText.BackColor = SystemColors.Window;
            }
            else
            {
                this.startText.BackColor = Style.Instance.MainFormColor;
            }

            if (this.endText.Focused && !this.startText.ReadOnly)
            {
                this.endText.BackColor = SystemColors.Window;
            }
            else
            {
                this.endText.BackColor = Style.Instance.MainFormColor;
            }

            // The boxes have BorderStyle.None, so these lines draw an underline one pixel below
            // each box. The first line spans the start box's X plus endText's width, which equals
            // the start box width after a resize.
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), this.startText.Location.X, this.startText.Height + 1, this.startText.Location.X + this.endText.Width, this.startText.Height + 1);
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), this.endText.Location.X, this.endText.Height + 1, this.endText.Location.X + this.endText.Width, this.endText.Height + 1);
        }

        #endregion

        #region IQueryControl 成员

        public string QueryValue
        {
            // Queries read and write the same "start{##}end" format as ControlValue.
            get { return ControlValue; }
            set { ControlValue = value; }
        }

        #endregion

        private void startText_KeyUp(object sender, KeyEventArgs e)
        {
            // When Return has not already been handled, the box selects itself.
            if (e.KeyCode == Keys.Return && !e.Handled)
            {
                startText.Select();
            }
        }

        private void endText_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return && !e.Handled)
            {
                endText.Select();
            }
        }

        private void startText_Leave(object sender, EventArgs e)
        {
            // The background is reset first so the box looks unfocused even if validation returns
            // early.
            this.startText.BackColor = Style.Instance.MainFormColor;
            XmlNode beginNode = this.configNode.SelectSingleNode("BeginControl");
            XmlNode xnValueList = beginNode.SelectSingleNode("ValueList");
            // Empty input skips all validation, so a blank half of the range is always accepted.
            if (string.IsNullOrEmpty(this.startText.Text.Trim())) return;
            // The Type is lower-cased before matching. A Type not listed below gets no check and
            // no formatting.
            string valueType = xnValueList.Attributes["Type"].Value.ToLower();
            switch (valueType)
            {
                case "decimal":
                    // A value is formatted only after it passes the parse and range check.
                    if (!CheckTextValueDecimal(this.startText, xnValueList))
                        return;
                    SetTextFormat(this.startText);
                    break;
                case "int":
                    if (!CheckTextValueInt(this.startText, xnValueList))
                        return;
                    SetTextFormat(this.startText);
                    break;
                case "year":
                case "month":
                case "day":
                    // The text must parse as an integer before SetValueList range-tests it, so its
                    // Convert.ToInt32 calls cannot fail on format.
                    if (!CheckTextValue(this.startText, xnValueList))
                        return;
                    SetValueList(this.startText, xnValueList);
                    break;
            }
        }
        private void SetValueList(TextBox textBox, XmlNode xnValueList)
        {
            string type = xnValueList.Attributes["Type"].Value;
            // Despite its name, this method only range-tests the text against StartValue/EndValue
            // and changes no list.
            int yearBegin = Convert.ToInt32(xnValueList.Attributes["StartValue"].Value);
            int yearEnd = Convert.ToInt32(xnValueList.Attributes["EndValue"].Value);
            string text = textBox.Text.Trim().ToString();
            if (text.Length > 0)
            {
                // The check runs only when EndValue is below 3000. The message is chosen by the
                // bounds: StartValue above 1000, else EndValue 31, else EndValue 12. Example:
                // bounds 1–12 and text "13" gives message 0184 and puts focus back, but the text
                // is kept.
                if (yearEnd < 3000)
                {
                    if ((Convert.ToInt32(text) < yearBegin || Convert.ToInt32(text) > yearEnd))
                    {
                        if (yearBegin > 1000)
                        {
                            string err = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0182, yearBegin, yearEnd);
                            RetailMessageBox.ShowWarning(err);
                        }
                        else
                            if (yearEnd == 31)
                            {
                                string err = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0183, yearBegin, yearEnd);
                                RetailMessageBox.ShowWarning(err);
                            }
                            else
                                if (yearEnd == 12)
                                {
                                    string err = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0184, yearBegin, yearEnd);
                                    RetailMessageBox.ShowWarning(err);
                                }
                        // Focus returns even when none of the bound patterns matched and no
                        // message was shown.
                        textBox.Focus();
                    }
                }
            }
        }
        private bool CheckTextValue(TextBox textBox, XmlNode xnValueList)
        {
            string text = textBox.Text.Trim().ToString();

            // The bounds are parsed outside the try, so missing or non-numeric attributes throw
            // out of the method instead of being reported.
            int yearBegin = Convert.ToInt32(xnValueList.Attributes["StartValue"].Value);
            int yearEnd = Convert.ToInt32(xnValueList.Attributes["EndValue"].Value);
            try
            {
                if (text.Length > 0)
                {
                    int a = Convert.ToInt32(text);
                }
                else
                {
                    textBox.Text = "";
                }
            }
            catch
            {
                // The parse failure message is chosen with the same bound rules as SetValueList.
                string err;
                if (yearBegin > 1000)
                {
                    err = UFIDA_Retail_Components.RES_STR_INFO_0332;
                    RetailMessageBox.ShowWarning(err);
                }
                else
                    if (yearEnd == 31)
                    {
                        err = UFIDA_Retail_Components.RES_STR_INFO_0333;
                        RetailMessageBox.ShowWarning(err);
                    }
                    else
                        if (yearEnd == 12)
                        {
                            err = UFIDA_Retail_Components.RES_STR_INFO_0334;
                            RetailMessageBox.ShowWarning(err);
                        }
                        else
                        {
                            try
                            {
                                // For other bounds, text that still parses as a double (for
                                // example "2.5") shows no message but is rejected; only
                                // non-numeric text shows the caption (colons removed) plus message
                                // 0181.
                                double a = Convert.ToDouble(text);
                            }
                            catch
                            {
                                err = lblCaption.Text.Replace(":", "") + string.Format(UFIDA_Retail_Components.RES_STR_INFO_0181);
                                RetailMessageBox.ShowWarning(err);
                            }
                        }
                textBox.Focus();
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检查自定义编辑框的Decimal输入合法性
        /// </summary>
        /// <param name="textBox"></param>
        /// <param name="xnValueList"></param>
        /// <returns></returns>
        private bool CheckTextValueDecimal(TextBox textBox, XmlNode xnValueList)
        {
            string text = textBox.Text.Trim().ToString();

            // The integer bounds are widened to decimal for the comparison.
            int yearBegin = Convert.ToInt32(xnValueList.Attributes["StartValue"].Value);
            int yearEnd = Convert.ToInt32(xnValueList.Attributes["EndValue"].Value);
            try
            {
                if (text.Length > 0)
                {
                    decimal b = Convert.ToDecimal(text);
                }
                else
                {
                    textBox.Text = "";
                }
                // Example: bounds 0–100 and text "100.5" gives message 0185, and the box keeps its
                // text and focus. Text that is not a number throws and reaches the catch, which
                // shows message 0181.
                if ((Convert.ToDecimal(text) < Convert.ToDecimal(yearBegin) || Convert.ToDecimal(text) > Convert.ToDecimal(yearEnd)))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0185);

                    textBox.Focus();
                    return false;
                }
            }
            catch
            {
                string err;
                err = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0181);
                RetailMessageBox.ShowWarning(err);
                textBox.Focus();
                return false;

            }
            return true;
        }

        /// <summary>
        /// 检查自定义编辑框的Int输入合法性
        /// </summary>
        ///<param name="textbox"></param>
        /// <param name="xnValueList"></param>
        /// <returns></returns>
        private bool CheckTextValueInt(TextBox textBox, XmlNode xnValueList)
        {
            string text = textBox.Text.Trim().ToString();

            int yearBegin = Convert.ToInt32(xnValueList.Attributes["StartValue"].Value);
            int yearEnd = Convert.ToInt32(xnValueList.Attributes["EndValue"].Value);
            try
            {
                if (text.Length > 0)
                {
                    int b = Convert.ToInt32(text);
                }
                else
                {
                    textBox.Text = "";
                }
                // Example: text "2.5" makes Convert.ToInt32 throw, so the catch shows message
                // 0186. Text "150" with bounds 0–100 shows message 0185.
                if ((Convert.ToInt32(text) < Convert.ToInt32(yearBegin) || Convert.ToInt32(text) > Convert.ToInt32(yearEnd)))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0185);
                    textBox.Focus();
                    return false;
                }
            }
            catch
            {
                string err;
                err = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0186);
                RetailMessageBox.ShowWarning(err);
                textBox.Focus();
                return false;
            }
            return true;
        }


        private void endText_Leave(object sender, EventArgs e)
        {
            // Mirrors startText_Leave but validates against the EndControl's ValueList.
            this.endText.BackColor = Style.Instance.MainFormColor;
            XmlNode endNode = this.configNode.SelectSingleNode("EndControl");
            XmlNode xnValueList = endNode.SelectSingleNode("ValueList");
            if (string.IsNullOrEmpty(this.endText.Text.Trim())) return;
            string valueType = xnValueList.Attributes["Type"].Value.ToLower();
            switch (valueType)
            {
                case "decimal":
                    if (!CheckTextValueDecimal(this.endText, xnValueList))
                        return;
                    SetTextFormat(this.endText);
                    break;
                case "int":
                    if (!CheckTextValueInt(this.endText, xnValueList))
                        return;
                    SetTextFormat(this.endText);
                    break;
                case "year":
                case "month":
                case "day":
                    if (!CheckTextValue(this.endText, xnValueList))
                        return;
                    SetValueList(this.endText, xnValueList);
                    break;
            }
        }

        private void startText_Enter(object sender, EventArgs e)
        {
            // The white background while editing is reverted by the Leave handler.
            this.startText.BackColor = SystemColors.Window;
        }

        private void endText_Enter(object sender, EventArgs e)
        {
            this.endText.BackColor = SystemColors.Window;
        }
        private void CustomApplyUIText()
        {
        }
        private void ApplyUIText()
        {
            // Overrides the designer's placeholder texts, so the caption stays at this resource
            // text until Caption is set.
            lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExTextBoxRang_lblCaption_Text;
            lblMid.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExTextBoxRang_lblMid_Text;
        }


        /// <summary>
        /// 设置控件样式
        /// </summary>
        private void SetStyle()
        {
            // 设置背景色
            this.startText.BackColor = Style.Instance.MainFormColor;
            // Both boxes start with the form colour; Enter and OnPaint change it while a box is
            // being edited.
            this.endText.BackColor = Style.Instance.MainFormColor;
        }

        private void endText_TextChanged(object sender, EventArgs e)
        {

        }
    }
}
