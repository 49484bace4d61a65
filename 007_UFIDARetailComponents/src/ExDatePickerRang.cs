/*
 * Shows a caption with two date pickers that edit the begin and end of a query range, and passes
 * the range around as one string with the two ends joined by {##}. Each picker starts hidden
 * behind a label that shows its formatted value. Entering or clicking brings the picker forward,
 * leaving puts the label back, and ValueChanged keeps the label text current. DateFormat sets the
 * display pattern, and ReturnValueFormat, resolved through Tools.GetFormatText, decides how the
 * returned ends are widened and formatted. InitControl loads starting values from an XML config
 * node, and QueryValue simply forwards to ControlValue.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Common;
using System.Xml;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// ExDatePickerRang 的摘要说明。
    /// </summary>
    public class ExDatePickerRang : System.Windows.Forms.UserControl, IValueControl, IQueryControl
    {
   
        private System.Windows.Forms.Label lblCaption;
        private System.Windows.Forms.DateTimePicker dtpBeginDate;
        private System.Windows.Forms.Label lblMid;
        private System.Windows.Forms.DateTimePicker dtpEndDate;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label lblBeginDate;
        private System.Windows.Forms.Label lblEndDate;
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Backing value for Isclear, default "1"; it is stored and returned as given.
        /// </summary>
        private String sIsClear = "1";
        private String sMustInput = "";
        /// <summary>
        /// Backing value for DateFormat. The pickers get this pattern only when the DateFormat
        /// setter runs, so until then they keep their designer Format and the labels use plain
        /// ToString.
        /// </summary>
        private string m_sDateFormat = "yyyy-MM-dd HH:mm:ss";
        private string _iMaxLen = "";
        private string strInincludedSQL = "";

        /// <summary>
        /// When false, Return in the begin picker and Return or Tab in the end picker no longer
        /// move focus. The Tab handling in ProcessCmdKey does not read this flag.
        /// </summary>
        public bool IsEnterGoNextControl = true;
        /// <summary>
        /// Empty means ControlValue and MyText format both ends with DateFormat alone. Otherwise
        /// Tools.GetFormatText turns it into a target pattern, and that pattern picks the widening
        /// rules.
        /// </summary>
        string returnValueFormat = "";

        public ExDatePickerRang()
        {
            // ApplyUIText must come after InitializeComponent because it writes resource strings
            // into the labels created there, replacing the designer placeholder texts.
            InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
        }

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The container is released only on explicit disposal, and that also disposes the
            // tooltip registered with it.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码
        /// <summary> 
        /// 设计器支持所需的方法 ,不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.dtpBeginDate = new System.Windows.Forms.DateTimePicker();
            this.lblMid = new System.Windows.Forms.Label();
            this.dtpEndDate = new System.Windows.Forms.DateTimePicker();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.lblBeginDate = new System.Windows.Forms.Label();
            this.lblEndDate = new System.Windows.Forms.Label();
            this.SuspendLayout();

            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 8);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 20);
            this.lblCaption.TabIndex = 4;
            this.lblCaption.Text = "日期";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // dtpBeginDate
            // 
            this.dtpBeginDate.Location = new System.Drawing.Point(90, 8);
            this.dtpBeginDate.Name = "dtpBeginDate";
            this.dtpBeginDate.Size = new System.Drawing.Size(112, 21);
            this.dtpBeginDate.TabIndex = 0;

            this.dtpBeginDate.Visible = false;
            this.dtpBeginDate.ValueChanged += new EventHandler(dtpBeginDate_ValueChanged);
            this.dtpBeginDate.Leave += new EventHandler(dtpBeginDate_Leave);
            this.dtpBeginDate.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dtpBeginDate_KeyDown);
            // 
            // lblMid
            // 
            this.lblMid.BackColor = System.Drawing.Color.Transparent;
            this.lblMid.Location = new System.Drawing.Point(208, 12);
            this.lblMid.Name = "lblMid";
            this.lblMid.Size = new System.Drawing.Size(20, 18);
            this.lblMid.TabIndex = 6;
            this.lblMid.Text = "-";
            this.lblMid.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // dtpEndDate
            // 
            this.dtpEndDate.Location = new System.Drawing.Point(304, 8);
            this.dtpEndDate.Name = "dtpEndDate";
            this.dtpEndDate.Size = new System.Drawing.Size(112, 21);
            this.dtpEndDate.TabIndex = 1;

            this.dtpEndDate.Visible = false;
            this.dtpEndDate.ValueChanged += new EventHandler(dtpEndDate_ValueChanged);
            this.dtpEndDate.Leave += new EventHandler(dtpEndDate_Leave);
            this.dtpEndDate.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dtpEndDate_KeyDown);

            // 
            // lblBeginDate
            // 
            this.lblBeginDate.Location = new System.Drawing.Point(43, 12);
            this.lblBeginDate.Name = "lblBeginDate";
            this.lblBeginDate.Size = new System.Drawing.Size(41, 18);
            this.lblBeginDate.TabIndex = 0;
            this.lblBeginDate.Text = "label1";
            this.lblBeginDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;

            this.lblBeginDate.Click += new EventHandler(lblBeginDate_Click);
            // 
            // lblEndDate
            // 
            this.lblEndDate.Location = new System.Drawing.Point(232, 12);
            this.lblEndDate.Name = "lblEndDate";
            this.lblEndDate.Size = new System.Drawing.Size(51, 18);
            this.lblEndDate.TabIndex = 0;
            this.lblEndDate.Text = "label2";
            this.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;

            this.lblEndDate.Click += new EventHandler(lblEndDate_Click);
            // 
            // ExDatePickerRang
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblEndDate);
            this.Controls.Add(this.lblBeginDate);
            this.Controls.Add(this.dtpEndDate);
            this.Controls.Add(this.dtpBeginDate);
            this.Controls.Add(this.lblCaption);
            this.Controls.Add(this.lblMid);
            this.Name = "ExDatePickerRang";
            this.Size = new System.Drawing.Size(419, 43);
            this.Resize += new System.EventHandler(this.ExDatePicker_Resize);
            this.Enter += new EventHandler(ExDatePickerRang_Enter);

            this.ResumeLayout(false);
        }
        #endregion

        #region UserControl事件
        private void ExDatePicker_Resize(object sender, System.EventArgs e)
        {
            // Reflows the row on each resize: caption at the left, then the begin picker, the dash
            // label and the end picker, with the two pickers splitting the remaining width and
            // each value label laid exactly over its picker.
            ControlResizer.SetCaptionWidth(this, lblCaption, false);
            lblCaption.Top = 0;
            lblCaption.Left = 0;
            dtpBeginDate.Top = 0;
            dtpEndDate.Top = 0;
            // Height is forced to the picker height, so the control always stays one row tall
            // whatever size the designer gives it.
            this.Height = dtpBeginDate.Height;
            // Centres the caption and the dash vertically within that single row.
            lblMid.Top = this.lblCaption.Top = (this.Height - lblCaption.Height) / 2;

            // Example: with width 419, a 29-wide caption and a 20-wide dash, each picker gets
            // (419-29-20)/2 = 185, and integer division drops any odd pixel. If the caption and
            // dash fill the whole width, both pickers collapse to zero.
            if ((this.Width - lblCaption.Width - lblMid.Width) > 0)
            {
                dtpEndDate.Width = dtpBeginDate.Width = (this.Width - lblCaption.Width - lblMid.Width) / 2;
            }
            else
            {
                dtpEndDate.Width = dtpBeginDate.Width = 0;
            }

            // Left edges chain from the caption, so caption, begin picker, dash and end picker sit
            // edge to edge with no gaps.
            dtpBeginDate.Left = this.lblCaption.Width + this.lblCaption.Left;
            lblMid.Left = dtpBeginDate.Width + dtpBeginDate.Left;
            dtpEndDate.Left = lblMid.Width + lblMid.Left;

            // Each label must cover its picker exactly, because the two are swapped in and out at
            // the same spot.
            this.lblBeginDate.Top = this.dtpBeginDate.Top;
            this.lblBeginDate.Left = this.dtpBeginDate.Left;
            this.lblBeginDate.Width = this.dtpBeginDate.Width;

            this.lblEndDate.Top = this.dtpEndDate.Top;
            this.lblEndDate.Left = this.dtpEndDate.Left;
            this.lblEndDate.Width = this.dtpEndDate.Width;
        }

        #endregion

        #region 属性设置
        [Bindable(false), DefaultValue(""), Description("是否必须输入项"), Category("Appearance")]
        public String Mustinput
        {
            get
            {
                return "";
            }
            set { this.sMustInput = value; }
        }

        /// <summary>
        /// 获取或者设置文本内容2
        /// </summary>
        [Description("文本内容2"), Category("Appearance"), DefaultValue(""), Bindable(false)]
        public string MyText
        {
            get
            {
                // With no return format, both ends are formatted with DateFormat, or with the
                // culture default when DateFormat is empty.
                if (returnValueFormat == string.Empty)
                {
                    if (DateFormat == null || DateFormat == string.Empty)
                    {
                        return dtpBeginDate.Value.ToString() + "{##}" + dtpEndDate.Value.ToString();
                    }
                    else
                    {
                        return dtpBeginDate.Value.ToString(DateFormat) + "{##}" + dtpEndDate.Value.ToString(DateFormat);
                    }
                }
                // GetFormatText resolves the stored return format to a date pattern. A null or
                // empty result falls back to culture-default ToString for both ends.
                string formatText = UFIDA.Retail.Common.Tools.GetFormatText(returnValueFormat);
                if (formatText == null || formatText.Length <= 0)
                {
                    return dtpBeginDate.Value.ToString() + "{##}" + dtpEndDate.Value.ToString();
                }
                else
                {
                    // The target pattern prints seconds, so each end is widened from the precision
                    // the user could see (DateFormat) to full seconds.
                    if (formatText == "yyyy-MM-dd HH:mm:ss")
                    {
                        if (DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            return dtpBeginDate.Value.ToString(DateFormat) + "{##}" + dtpEndDate.Value.ToString(DateFormat);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            //以但前日期时分+ 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    this.dtpBeginDate.Value.Minute, 0);
                            // Example: with DateFormat showing minutes, a begin of 10:25 becomes
                            // 10:25:00 and an end of 10:25 with any seconds becomes 10:25:59.
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            this.dtpEndDate.Value.Minute, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH")
                        {
                            //以但前日期时+ 59分 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    0, 0);
                            // With hours shown, an end picker at 14 o'clock gives 14:59:59, and a
                            // begin at 14 gives 14:00:00.
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else//date, 定制补充时分秒
                        {
                            // Any other DateFormat, a date-only one included, is treated as whole
                            // days: begin at 00:00:00 and end at 23:59:59, whatever time the
                            // pickers hold.
                            DateTime beginDate = new DateTime(dtpBeginDate.Value.Year,
                                    dtpBeginDate.Value.Month,dtpBeginDate.Value.Day,
                                    0, 0, 0);
                            DateTime endDate = new DateTime(dtpEndDate.Value.Year,
                                            dtpEndDate.Value.Month, dtpEndDate.Value.Day,
                                            23, 59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }

                    }
                    else if (formatText == "yyyy-MM-dd HH:mm")
                    {
                        // The target stops at minutes, so formatting drops the seconds and the
                        // picker values are printed as they are.
                        if (DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            //以但前日期时分尔同为零返回;可以解决最高精度提取正确的记录
                            return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH")
                        {
                            //以但前日期时+ 59分 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    0, 0);
                            // The end keeps 59 seconds, but the minutes pattern prints only up to
                            // the 59th minute, for example 14:59.
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else//date, 定制补充时分秒
                        {
                            DateTime beginDate = new DateTime(dtpBeginDate.Value.Year,
                                    dtpBeginDate.Value.Month, dtpBeginDate.Value.Day,
                                    0, 0, 0);
                            DateTime endDate = new DateTime(dtpEndDate.Value.Year,
                                            dtpEndDate.Value.Month, dtpEndDate.Value.Day,
                                            23, 59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                    }
                    else if (formatText == "yyyy-MM-dd HH")
                    {
                        // The target stops at hours, so minute and second differences vanish in
                        // formatting and the raw picker values are printed.
                        if (DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            //以但前日期时为零返回;可以解决最高精度提取正确的记录
                            return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            //以但前日期时为零返回;可以解决最高精度提取正确的记录
                            return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                        }
                        else if (DateFormat == "yyyy-MM-dd HH")
                        {
                            return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                        }
                        else//date, 定制补充时分秒
                        {
                            // In the hours pattern these whole-day ends print as hour 00 and hour
                            // 23.
                            DateTime beginDate = new DateTime(dtpBeginDate.Value.Year,
                                    dtpBeginDate.Value.Month, dtpBeginDate.Value.Day,
                                    0, 0, 0);
                            DateTime endDate = new DateTime(dtpEndDate.Value.Year,
                                            dtpEndDate.Value.Month, dtpEndDate.Value.Day,
                                            23, 59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                    }
                    else if (formatText == "yyyy-MM-dd")
                    {
                        // A date-only target prints just the day, so no widening is needed
                        // whatever DateFormat shows.
                        return dtpBeginDate.Value.ToString(formatText) + "{##}" + dtpEndDate.Value.ToString(formatText);
                    }
                    else
                    {
                        // An unrecognised target pattern is ignored, and both ends use
                        // culture-default ToString.
                        return dtpBeginDate.Value.ToString() + "{##}" + dtpEndDate.Value.ToString(); ;
                    }
                }
            }            
        }

        /// <summary>
        /// 获取或者设置文本内容
        /// </summary>
        [Bindable(false), DefaultValue(""), Category("Appearance"),
        Description("文本内容")]
        public string ControlValue
        {
            get
            {
                // This getter follows the same branches as MyText, so both give the same string
                // only while the two stay alike.
                if (returnValueFormat == string.Empty)
                {
                    if (this.DateFormat == null || this.DateFormat == string.Empty)
                    {
                        return this.dtpBeginDate.Value.ToString() + "{##}" + this.dtpEndDate.Value.ToString();
                    }
                    else
                    {
                        return this.dtpBeginDate.Value.ToString(this.DateFormat) + "{##}" + this.dtpEndDate.Value.ToString(this.DateFormat);
                    }
                }
                // formatText and DateFormat are compared as exact strings. Patterns that differ
                // only in separators or case fall through to the date-only or default branches.
                string formatText =UFIDA.Retail.Common.Tools.GetFormatText(returnValueFormat);
                if (formatText == null || formatText.Length <= 0)
                {
                    return this.dtpBeginDate.Value.ToString() + "{##}" + this.dtpEndDate.Value.ToString();
                }
                else
                {
                    if (formatText == "yyyy-MM-dd HH:mm:ss")
                    {
                        // The display and target patterns match, so the values are printed without
                        // widening.
                        if (this.DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            return this.dtpBeginDate.Value.ToString(this.DateFormat) + "{##}" + this.dtpEndDate.Value.ToString(this.DateFormat);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            //以但前日期时分+ 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    this.dtpBeginDate.Value.Minute, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            this.dtpEndDate.Value.Minute, 59);
                            // Building the ends with new DateTime from date and time parts also
                            // drops any milliseconds the pickers hold.
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH")
                        {
                            //以但前日期时+ 59分 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    0, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else//date, 定制补充时分秒
                        {
                            // A date-only display gives a whole-day range, with the begin cut to
                            // midnight even if its picker holds a time.
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                    this.dtpBeginDate.Value.Month, this.dtpBeginDate.Value.Day,
                                    0, 0, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month, this.dtpEndDate.Value.Day,
                                            23, 59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        
                    }
                    else if (formatText == "yyyy-MM-dd HH:mm")
                    {
                        if (this.DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            //以但前日期时分尔同为零返回;可以解决最高精度提取正确的记录
                            return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH")
                        {
                            //以但前日期时+ 59分 59秒返回;可以解决最高精度提取正确的记录
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                                    this.dtpBeginDate.Value.Month,
                                                    this.dtpBeginDate.Value.Day,
                                                    this.dtpBeginDate.Value.Hour,
                                                    0, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month,
                                            this.dtpEndDate.Value.Day,
                                            this.dtpEndDate.Value.Hour,
                                            59, 59);
                            // An hour display printed in minutes shows begin as HH:00 and end as
                            // HH:59.
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                        else//date, 定制补充时分秒
                        {
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                    this.dtpBeginDate.Value.Month, this.dtpBeginDate.Value.Day,
                                    0, 0, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month, this.dtpEndDate.Value.Day,
                                            23, 59, 59);
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                    }
                    else if (formatText == "yyyy-MM-dd HH")
                    {
                        if (this.DateFormat == "yyyy-MM-dd HH:mm:ss")
                        {
                            //以但前日期时为零返回;可以解决最高精度提取正确的记录
                            return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH:mm")
                        {
                            //以但前日期时为零返回;可以解决最高精度提取正确的记录
                            return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                        }
                        else if (this.DateFormat == "yyyy-MM-dd HH")
                        {
                            return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                        }
                        else//date
                        {
                            DateTime beginDate = new DateTime(this.dtpBeginDate.Value.Year,
                                    this.dtpBeginDate.Value.Month, this.dtpBeginDate.Value.Day,  
                                    0, 0, 0);
                            DateTime endDate = new DateTime(this.dtpEndDate.Value.Year,
                                            this.dtpEndDate.Value.Month, this.dtpEndDate.Value.Day,
                                            23, 59, 59);
                            // Whole days printed in hours show as hour 00 for the begin and hour
                            // 23 for the end.
                            return beginDate.ToString(formatText) + "{##}" + endDate.ToString(formatText);
                        }
                    }
                    else if (formatText == "yyyy-MM-dd")
                    {
                        return this.dtpBeginDate.Value.ToString(formatText) + "{##}" + this.dtpEndDate.Value.ToString(formatText);
                    }
                    else
                    {
                        // Unmatched patterns give the same text as an empty formatText.
                        return this.dtpBeginDate.Value.ToString() + "{##}" + this.dtpEndDate.Value.ToString(); ;
                    }

                }
            }
            // Accepts an empty string, one date, or two dates joined by {##}. Each part is parsed
            // with Convert.ToDateTime under the current culture, which throws on text it cannot
            // read as a date.
            set
            {
                // Empty input sets only the begin picker to now; the end picker keeps its previous
                // value.
                if (value.Equals(""))
                {
                    //如果值为空，避免在dtpBeginDate.Value = System.Convert.ToDateTime(value);出现错误
                    this.dtpBeginDate.Value = System.DateTime.Now;
                }
                else if (value.Contains("{##}"))
                {
                    // RemoveEmptyEntries drops empty pieces, so when one side of {##} is empty
                    // only one element remains. Both sides must therefore hold a date before
                    // columVal[1] can be read.
                    string[] columVal = value.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
                    this.dtpBeginDate.Value = System.Convert.ToDateTime(columVal[0]);
                    this.dtpEndDate.Value = System.Convert.ToDateTime(columVal[1]);
                }
                else
                {
                    // A single date fills both ends. The end picker is set through its Text, using
                    // the begin value's default string form.
                    this.dtpBeginDate.Value = System.Convert.ToDateTime(value);
                    this.dtpEndDate.Text = this.dtpBeginDate.Value.ToString();
                }
            }
        }

        /// <summary>
        /// 是否清除标志
        /// </summary>
        [Bindable(false), Category("Appearance"), DefaultValue("1"),
        Description("是否清空控件的值")]
        public string Isclear
        {
            get { return sIsClear; }
            set { sIsClear = value; }
        }

        /// <summary>
        /// 设置标题
        /// </summary>
        [Description("设置标题"), Category("Appearance"), DefaultValue("标　题"), Bindable(false)]
        public string Caption
        {
            get
            {
                return lblCaption.Text;
            }

            // Setting the caption also sets the tooltip, but only while no tooltip exists, so a
            // ToolTips value set earlier is kept.
            set
            {
                lblCaption.Text = value;
                // These Left positions stay only until Resize next runs and lays every piece out
                // again.
                dtpBeginDate.Left = lblCaption.Width + lblCaption.Left;
                dtpEndDate.Left = dtpBeginDate.Left;
                if (toolTip1.GetToolTip(this) == "")
                {
                    toolTip1.SetToolTip(this, value);
                }
            }
        }

        /// <summary>
        /// 设置或获取提示文本
        /// </summary>
        [Bindable(false), DefaultValue(""), Description("提示文本"), Category("Appearance")]
        public String ToolTips
        {
            get { return this.toolTip1.GetToolTip(this); }
            set { this.toolTip1.SetToolTip(this, value); }
        }

        /// <summary>
        /// 设置或获取日期格式
        /// </summary>
        [Bindable(false), DefaultValue("yyyy-MM-dd HH:mm:ss"),
        Category("Appearance"), Description("设置日期格式")]
        public string DateFormat
        {
            get
            {
                return m_sDateFormat;
            }
            // Null or empty restores the default pattern. Every set switches both pickers to
            // Custom, so their display matches the pattern used for the labels and the returned
            // text.
            set
            {
                if (value == null || value.Length == 0)
                {
                    m_sDateFormat = "yyyy-MM-dd HH:mm:ss";
                }
                else
                {
                    m_sDateFormat = value;
                }

                this.dtpBeginDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
                this.dtpBeginDate.CustomFormat = m_sDateFormat;
                this.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
                this.dtpEndDate.CustomFormat = m_sDateFormat;
            }
        }

        //查询文本框最大长度
        public string TextMaxLen
        {
            set { _iMaxLen = value; }
            get { return _iMaxLen; }
        }

        public string InincludedSQL
        {
            set { strInincludedSQL = value; }
            get { return strInincludedSQL; }
        }
        #endregion

        /// <summary>
        /// Order matters here. A non-empty init value first sets a whole-month range, then any
        /// BeginDate and EndDate child nodes may override each end, and only then are the labels
        /// refreshed from the final values.
        /// </summary>
        public void InitControl(XmlElement configNode)
        {
            String value = Tools.GetControlInitValue(configNode);
            if (value != null && value != String.Empty)
            {                
                // DateTime.Parse throws if the init value is not a date. Example: a value in
                // February of a non-leap year sets the begin to the 1st at 00:00:00. The end is
                // the 1st of March at 23:59:59 less one day, which is the 28th at 23:59:59, so
                // every month length is handled.
                DateTime rptDate = DateTime.Parse(value);
                this.dtpBeginDate.Value = DateTime.Parse(rptDate.ToString("yyyy-MM-01 00:00:00"));
                this.dtpEndDate.Value = DateTime.Parse(rptDate.AddMonths(1).ToString("yyyy-MM-01 23:59:59")).AddDays(-1);
            }
            SetControlValue(this.dtpBeginDate, "BeginDate", configNode);
            SetControlValue(this.dtpEndDate, "EndDate", configNode);
            // The labels are written directly because the pickers raise ValueChanged only when the
            // value actually changes.
            if (dtpBeginDate.Format == DateTimePickerFormat.Custom)
            {
                lblBeginDate.Text = dtpBeginDate.Value.ToString(DateFormat);
                lblEndDate.Text = dtpEndDate.Value.ToString(DateFormat);
            }
            else
            {
                lblBeginDate.Text = dtpBeginDate.Value.ToString();
                lblEndDate.Text = dtpEndDate.Value.ToString();
            }
        }

        /// <summary>
        /// Reads the first descendant element with the given name. If no such element exists, the
        /// picker is left unchanged; if the element's configured value is null, the picker is set
        /// to now.
        /// </summary>
        private void SetControlValue(DateTimePicker dtpDate, string nodeName, XmlElement el)
        {
            XmlElement valueElement = el.GetElementsByTagName(nodeName)[0] as XmlElement;
            if (valueElement != null)
            {
                Object oRet = ControlHelper.GetValueFromConfigNode(valueElement);
                if (oRet != null)
                {
                    // Convert.ToDateTime throws if the configured value cannot be read as a date.
                    dtpDate.Value = Convert.ToDateTime(oRet);
                }
                else
                {
                    dtpDate.Value = System.DateTime.Now;
                }
            }
        }
        /// <summary>
        /// Both ends are reset to the current time, time of day included, and the labels follow
        /// through ValueChanged.
        /// </summary>
        public void Clear()
        {
            this.dtpBeginDate.Value = System.DateTime.Now;
            this.dtpEndDate.Value = System.DateTime.Now;
        }
        /// <summary>
        /// Sets the caption colour from EnableControl, whose getter returns bool.ToString, hence
        /// the comparison with "True". It then draws a line in ControlText just under each value
        /// label.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (EnableControl=="True")
            {
                lblCaption.ForeColor = System.Drawing.Color.DarkBlue;
            }
            else
            {
                lblCaption.ForeColor = System.Drawing.Color.Black;
            }

            // The line's Y is the label height plus one because Resize places the labels at top 0,
            // so the line falls just below the label text.
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), lblBeginDate.Location.X, lblBeginDate.Height + 1, lblBeginDate.Location.X + lblBeginDate.Width, lblBeginDate.Height + 1);
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), lblEndDate.Location.X, lblEndDate.Height + 1, lblEndDate.Location.X + lblEndDate.Width, lblEndDate.Height + 1);
        }
        #region IQueryControl 成员

        /// <summary>
        /// Query code reads and writes the same {##}-joined string as ControlValue, with the same
        /// parsing and widening.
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
     
        /// <summary>
        /// Return in the begin picker replaces the end label with its picker and focuses it, so the
        /// range is entered left to right.
        /// </summary>
        private void dtpBeginDate_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
                if (IsEnterGoNextControl)
                {
                    lblEndDate.Visible = false;
                    dtpEndDate.Visible = true;
                    dtpEndDate.Focus();
                }
        }

        private void dtpEndDate_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Return or Tab in the end picker queues two Tab keystrokes to whichever window is
            // active, so focus moves on once this handler has returned.
            if ((e.KeyCode == Keys.Return || e.KeyCode == Keys.Tab) && (IsEnterGoNextControl))
            {
                System.Windows.Forms.SendKeys.Send("{Tab}{Tab}");
            }
        }

        #region 代码自动生成事件
        /// <summary>
        /// The end picker is moved to the label's position before it is shown, so it appears
        /// exactly where the label was.
        /// </summary>
        private void lblEndDate_Click(object sender, EventArgs e)
        {
            if (dtpEndDate.Enabled)
            {
                dtpEndDate.Location = lblEndDate.Location;
                lblEndDate.Visible = false;
                dtpEndDate.Visible = true;
                dtpEndDate.Focus();
            }
        }

        private void lblBeginDate_Click(object sender, EventArgs e)
        {
            if (dtpBeginDate.Enabled)
            {
                // The label is hidden and the picker shown in the same place, then focused for
                // editing.
                lblBeginDate.Visible = false;
                dtpBeginDate.Visible = true;
                dtpBeginDate.Focus();
            }
        }
        #endregion

        private void dtpBeginDate_ValueChanged(object sender, EventArgs e)
        {
            // Keeps the begin label in step with the picker. An unchecked picker gets a blank
            // label, though its Value and ControlValue still report a date.
            if (dtpBeginDate.Checked)
            {
                if (dtpBeginDate.Format == System.Windows.Forms.DateTimePickerFormat.Custom)
                {
                    lblBeginDate.Text = dtpBeginDate.Value.ToString(DateFormat);
                }
                else
                {
                    lblBeginDate.Text = dtpBeginDate.Value.ToString();
                }
            }
            else
            {
                lblBeginDate.Text = string.Empty;
            }
        }

        private void dtpBeginDate_Leave(object sender, EventArgs e)
        {
            // Leaving always hands the spot back to the label, so at most the picker being edited
            // is visible.
            dtpBeginDate.Visible = false;
            lblBeginDate.Visible = true;
        }

        private void dtpEndDate_ValueChanged(object sender, EventArgs e)
        {
            // Same label update as for the begin picker, applied to the end picker and its label.
            if (dtpEndDate.Checked)
            {
                if (dtpEndDate.Format == System.Windows.Forms.DateTimePickerFormat.Custom)
                {
                    lblEndDate.Text = dtpEndDate.Value.ToString(DateFormat);
                }
                else
                {
                    lblEndDate.Text = dtpEndDate.Value.ToString();
                }
            }
            else
            {
                lblEndDate.Text = string.Empty;
            }
        }

        private void dtpEndDate_Leave(object sender, EventArgs e)
        {
            // Leaving the end picker always hides it and shows its label in its place again.
            dtpEndDate.Visible = false;
            lblEndDate.Visible = true;
        }

        private void ExDatePickerRang_Enter(object sender, EventArgs e)
        {
            // Focus entering the control lands on the begin picker when it is enabled; otherwise
            // both labels stay in view.
            if (dtpBeginDate.Enabled)
            {
                lblBeginDate.Visible = false;
                dtpBeginDate.Visible = true;
                dtpBeginDate.Focus();
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {            
            // Tab while the begin picker has focus is consumed here and moves focus to the end
            // picker. This check runs before KeyDown and whatever IsEnterGoNextControl is; all
            // other keys go to the base handling.
            if (keyData == Keys.Tab
                && this.dtpBeginDate.Focused)
            {
                lblEndDate.Visible = false;
                dtpEndDate.Visible = true;
                dtpEndDate.Focus();
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        #region IQueryControl 成员

        public string EnableControl
        {
            get
            {
                // The getter reports only the begin picker's state, as "True" or "False".
                return this.dtpBeginDate.Enabled.ToString();
            }
            set
            {
                // Convert.ToBoolean accepts "true" or "false" in any case; null gives false, and
                // any other text throws and is caught as false.
                bool b = false;
                try
                {
                    b=Convert.ToBoolean(value);
                }
                catch
                {
                    b = false;
                }
                this.dtpBeginDate.Enabled = b;
                // Disabled pickers also drop out of the tab order, so Tab skips them as well.
                this.dtpBeginDate.TabStop = dtpBeginDate.Enabled;
                this.dtpEndDate.Enabled = b;
                this.dtpEndDate.TabStop = dtpEndDate.Enabled;
            }
        }

        #endregion

        /// <summary>
        /// 设置或获取文本内容的返回格式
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

        private void CustomApplyUIText()
        {
        }

        /// <summary>
        /// Replaces designer texts with resource strings. The value labels' texts are overwritten
        /// again later by InitControl and ValueChanged.
        /// </summary>
        private void ApplyUIText()
        {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePickerRang_lblCaption_Text;
            this.lblMid.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePickerRang_lblMid_Text;
            this.lblBeginDate.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePickerRang_lblBeginDate_Text;
            this.lblEndDate.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDatePickerRang_lblEndDate_Text;
        }
    }
}
