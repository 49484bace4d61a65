/*
 * Provides a captioned date-range input made of two borderless text boxes separated by a dash,
 * exchanging the range as one string of the form start{##}end. The ControlValue getter fills an
 * empty side with 1900-01-01 or 9999-12-31, the setter splits such a string back into the boxes,
 * and QueryValue exposes the same text. InitControl can fill either box from an SQL scalar query
 * named in XML. Leaving a box rewrites its text as yyyy-MM-dd, or warns and clears it. Resizing
 * lays out caption, boxes and dash in one row, and painting draws the underlines and the focus
 * colouring.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components {
	public class ExDateRange : System.Windows.Forms.UserControl, IValueControl, UFIDA.Retail.Interfaces.IQueryControl {
		private System.Windows.Forms.Label lblCaption;
		private System.Windows.Forms.Label lblMid;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.TextBox startText;
		private System.Windows.Forms.TextBox endText;
		private string sIsClear = "1";
		private string sMustInput = "";
		private string _iMaxLen = "";
		/// <summary>
		/// When true, Enter in either box sends Tab; as a public field, callers can switch it off.
		/// </summary>
		public bool IsEnterGoNextControl = true;
		private System.Xml.XmlElement configNode;
		/// <summary>
		/// Hold the results of the InitControl queries, exposed as StartDate and EndDate; typing in
		/// the boxes does not update them.
		/// </summary>
		private string startDate;
		private string endDate;
		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components;

		public ExDateRange() {
			//该调用是 Windows.Forms 窗体设计器所必需的。
			InitializeComponent();
			// Replaces the designer placeholder texts of the caption and dash labels with resource
			// strings.
			ApplyUIText();
			CustomApplyUIText();
			// AutoSize is turned off first; otherwise a single-line TextBox keeps its font-based
			// height and ignores the assigned height.
			startText.AutoSize = false; 
			startText.Height = ApplicationConstraints.DetailSubControlHeight; 
			endText.AutoSize = false; 
			endText.Height = ApplicationConstraints.DetailSubControlHeight;
		}

		/// <summary> 
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region 组件设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent() {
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
			this.startText.KeyDown += new System.Windows.Forms.KeyEventHandler(this.startText_KeyDown);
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
			this.endText.KeyDown += new System.Windows.Forms.KeyEventHandler(this.endText_KeyDown);
			this.endText.Leave += new System.EventHandler(this.endText_Leave);
			this.endText.KeyUp += new System.Windows.Forms.KeyEventHandler(this.endText_KeyUp);
			this.endText.Enter += new System.EventHandler(this.endText_Enter);
			// 
			// ExDateRange
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.endText);
			this.Controls.Add(this.startText);
			this.Controls.Add(this.lblMid);
			this.Controls.Add(this.lblCaption);
			this.Name = "ExDateRange";
			this.Size = new System.Drawing.Size(288, 24);
			this.SizeChanged += new System.EventHandler(this.ExDateRange_Resize);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		#region  属性
		private void ExDateRange_Resize(object sender, System.EventArgs e) {
			// The layout below reads lblCaption.Width after this call.
			ControlResizer.SetCaptionWidth(this, this.lblCaption, false);
			this.lblCaption.Top = 0;
			this.lblCaption.Left = 0;
			this.startText.Top = 0;
			this.endText.Top = 0;
			// Height is pinned to the shared detail-control height. Caption and dash are then
			// centred vertically, while both boxes stay at the top.
			this.Height = ApplicationConstraints.DetailControlHeight;
			this.lblMid.Top = this.lblCaption.Top = (this.Height - lblCaption.Height) / 2;

			// The space left after caption and dash is split evenly. For example, width 288 with a
			// 46-pixel caption and an 11-pixel dash leaves 231, so each box gets 115 (integer
			// division). If no space is left, both boxes get width 0.
			if (this.Width - lblCaption.Width - lblMid.Width > 0) {
				this.endText.Width = this.startText.Width = (this.Width - lblCaption.Width - lblMid.Width) / 2;
			}
			else {
				this.endText.Width = this.startText.Width = 0;
			}
			// Boxes and dash are chained left to right; with the widths above, start is at 46, the
			// dash at 161 and end at 172.
			this.startText.Left = this.lblCaption.Width + lblCaption.Left;
			this.lblMid.Left = this.startText.Width + startText.Left;
			this.endText.Left = lblMid.Width + lblMid.Left;

		}

		/// <summary>
		/// 是否必须输入项
		/// </summary>
		[System.ComponentModel.Description("是否必须输入项"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
		public string Mustinput {
			get {
				return "";
			}
			set {
				this.sMustInput = value;
			}
		}

		/// <summary>
		/// 文本内容2
		/// </summary>
		[System.ComponentModel.Description("文本内容2"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
		public string MyText {
			// Builds the same string as ControlValue.
			get {
				string start = this.startText.Text.ToString();
				string end = this.endText.Text.ToString();
				if (start.Equals("") && end.Equals("")) {
					return "";
				}
				else if (start.Equals("") && !end.Equals("")) {
					return "1900-01-01" + "{##}" + this.endText.Text.ToString();
				}
				else if (!start.Equals("") && end.Equals("")) {
					return this.startText.Text.ToString() + "{##}" + "9999-12-31";
				}
				else {
					return this.startText.Text.ToString() + "{##}" + this.endText.Text.ToString();
				}
			}
		}

		/// <summary>
		/// 文本内容
		/// </summary>
		[System.ComponentModel.Description("文本内容"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
		public string ControlValue {
			get {
				string start = this.startText.Text.ToString();
				string end = this.endText.Text.ToString();
				// Both boxes empty gives an empty string. One empty side is replaced by a bound,
				// so only end X gives 1900-01-01{##}X. The test is on untrimmed text, so a box
				// holding only spaces counts as filled.
				if (start.Equals("") && end.Equals("")) {
					return "";
				}
				else if (start.Equals("") && !end.Equals("")) {
					return "1900-01-01" + "{##}" + this.endText.Text.ToString();
				}
				else if (!start.Equals("") && end.Equals("")) {
					return this.startText.Text.ToString() + "{##}" + "9999-12-31";
				}
				else {
					return this.startText.Text.ToString() + "{##}" + this.endText.Text.ToString();
				}
			}
			set {
				// Value must not be null. Empty text clears both boxes, while text without the
				// {##} separator is ignored and leaves the boxes unchanged.
				if (value.Equals("")) {
                    this.startText.Text = "";
                    this.endText.Text = "";
                    return;
                }
                if (!value.Contains("{##}"))
                    return;
                // Empty parts are dropped, so the array index alone does not tell which side a
                // part came from; the separator's position decides that below.
                string[] valueStrings = value.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);
                
                try {
                    // A leading separator, as in {##}X, means only the end was given: start is
                    // cleared and the sole part goes to end.
                    if (value.IndexOf("{##}") == 0) {
                        this.startText.Text = "";
                        this.endText.Text = valueStrings[0];
                    }
                    else {
                        this.startText.Text = valueStrings[0];
                        // For A{##}B both sides are set. For A{##} the array holds only A, reading
                        // index 1 throws, and the catch puts A in start and clears end.
                        this.endText.Text = valueStrings[1];
                    }
                }
                catch
                {
                    this.startText.Text =  valueStrings[0];
                    this.endText.Text = "";
                }                            
			}
		}

		/// <summary>
		/// 是否清空控件的值
		/// </summary>
		[System.ComponentModel.Description("是否清空控件的值"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("1")]
		public string Isclear {
			get {
				return sIsClear;
			}
			set {
				this.sIsClear = value;
			}
		}

		/// <summary>
		/// 设置标题
		/// </summary>
		[System.ComponentModel.Description("设置标题"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("标　题")]
		public string Caption {
			get {
				return this.lblCaption.Text;
			}
			set {
				// Moves both boxes to the caption's right edge until the next resize lays them out
				// again. The caption also becomes the tool tip if none is set yet.
				this.lblCaption.Text = value;
				this.startText.Left = this.lblCaption.Width + this.lblCaption.Left;
				this.endText.Left = this.startText.Left;
				if (this.toolTip1.GetToolTip(this) == "") this.toolTip1.SetToolTip(this, value);
			}
		}

		/// <summary>
		/// 提示文本
		/// </summary>
		[System.ComponentModel.Description("提示文本"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
		public string ToolTips {
			get {
				return this.toolTip1.GetToolTip(this);
			}
			set {
				this.toolTip1.SetToolTip(this, value);
			}
		}

		public string TextMaxLen {
			get {
				return this._iMaxLen;
			}
			set {
				this._iMaxLen = value;
			}
		}

		private void startText_KeyDown(object sender, KeyEventArgs e) {
			if (e.KeyCode == System.Windows.Forms.Keys.Return) {
				// Enter moves on through SendKeys only when IsEnterGoNextControl is true.
				if (this.IsEnterGoNextControl) SendKeys.Send("{Tab}");
			}
		}

		private void endText_KeyDown(object sender, KeyEventArgs e) {
			if (e.KeyCode == System.Windows.Forms.Keys.Return) {
				if (this.IsEnterGoNextControl) SendKeys.Send("{Tab}");
			}
		}
		#endregion

		#region   方法
		public void InitControl(System.Xml.XmlElement configNode) {
			// Expects BeginDate and EndDate child elements, each with Type and Value attributes; a
			// missing element or attribute throws here, outside the try blocks.
			System.Xml.XmlNode startNode = configNode.SelectSingleNode("BeginDate");
			string startValueType = startNode.Attributes["Type"].Value.ToString();
			string startValue = startNode.Attributes["Value"].Value.ToString();
				
			System.Xml.XmlNode endNode = configNode.SelectSingleNode("EndDate");
			string endValueType = endNode.Attributes["Type"].Value.ToString();
			string endValue = endNode.Attributes["Value"].Value.ToString();

			// Only Type SQL, in any case, is handled. Value is run as a text command on the
			// connection from the SysConn system parameter, and its scalar result becomes
			// StartDate and the start text. Any failure, including a null result, is swallowed and
			// leaves the box as it was.
			if (startValueType.ToUpper() == "SQL") {
				try {
					StartDate = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(UFIDA.Retail.Common.Tools.GetStringSysPara("SysConn"), CommandType.Text, startValue).ToString();
					startText.Text = this.StartDate;
				}
				catch {
				}
			}

			// The end date follows the same rule independently, so one side can be filled while
			// the other fails.
			if (endValueType.ToUpper() == "SQL") {
				try {
					EndDate = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(UFIDA.Retail.Common.Tools.GetStringSysPara("SysConn"), CommandType.Text, endValue).ToString();
					endText.Text = this.EndDate;
				}
				catch {
				}
			}
			
		}

		public void Clear() {
			// Empties both boxes; StartDate and EndDate keep their values.
			this.startText.Text = "";
			this.endText.Text = "";
		}

		protected override void OnPaint(System.Windows.Forms.PaintEventArgs e) {
			base.OnPaint(e);

			// The caption turns dark blue while the end box is enabled and black when it is not.
			if (this.endText.Enabled) {
				this.lblCaption.ForeColor = System.Drawing.Color.DarkBlue;
			}
			else {
				this.lblCaption.ForeColor = System.Drawing.Color.Black;
			}
			// Each box gets a line at y = its height + 1, which places the line just under the box
			// because Resize puts both boxes at Top 0.
			e.Graphics.DrawLine
			(
				new System.Drawing.Pen(System.Drawing.SystemColors.ControlText),
				this.startText.Location.X,
				this.startText.Height + 1,
				this.startText.Location.X + this.startText.Width,
				this.startText.Height + 1
			);
			e.Graphics.DrawLine
			(
				new System.Drawing.Pen(System.Drawing.SystemColors.ControlText),
				this.endText.Location.X,
				this.endText.Height + 1,
				this.endText.Location.X + this.endText.Width,
				this.endText.Height + 1
			);

			// Both boxes use the window colour only while the start box has focus and is editable;
			// otherwise they take the control's background.
			if (this.startText.Focused && !this.startText.ReadOnly) {
				this.startText.BackColor = System.Drawing.SystemColors.Window;
				this.endText.BackColor = System.Drawing.SystemColors.Window;
			}
			else {
				this.startText.BackColor = this.BackColor;
				this.endText.BackColor = this.BackColor;
			}
		}

        public string QueryValue
        {
            get 
            {
                // Query screens use the same start{##}end text as ControlValue, with default
                // bounds filled in.
                return this.ControlValue;
            }
            set
            {
                this.ControlValue = value;
            }
        }

        public string StartDate
        {
            get
            {
                return startDate;
            }
            set
            {
                startDate = value;
            }
        }

        public string EndDate
        {
            get
            {
                return endDate;
            }
            set
            {
                endDate = value;
            }
        }

		#endregion

		private void startText_KeyUp(object sender, KeyEventArgs e) {
			// After an unhandled Enter, the start box selects itself again.
			if ((e.KeyCode == Keys.Return) && (e.Handled == false)) {
				this.startText.Select();
			}
		}

		private void endText_KeyUp(object sender, KeyEventArgs e) {
			if ((e.KeyCode == Keys.Return) && (e.Handled == false)) {
				this.endText.Select();
			}
		}
		#region 单据条件格式化

		private void startText_Leave(object sender, EventArgs e) {
			// Leaving resets the background, then returns early on blank text, so a blank box
			// keeps the IME mode set on entry.
			this.startText.BackColor = BackColor;
			if (string.IsNullOrEmpty(startText.Text.Trim())) return;
			this.startText.ImeMode = ImeMode.NoControl;
			// SetTextFormat applies the configured display format first. CheckTextValue then
			// parses again and rewrites the text, so the yyyy-MM-dd form is what remains when
			// parsing succeeds.
			SetTextFormat(this.startText);
			CheckTextValue(this.startText);
		}

		private void startText_Enter(object sender, EventArgs e) {
			if (this.startText.ReadOnly == false) {
				startText.SelectAll();
				this.startText.BackColor = SystemColors.Window;
			}
			// Alpha IME mode is set on entry whether or not the box is read-only.
			this.startText.ImeMode = ImeMode.Alpha;
		}

		private void endText_Enter(object sender, EventArgs e) {
			if (this.endText.ReadOnly == false) {
				endText.SelectAll();
				this.endText.BackColor = SystemColors.Window;
			}
			this.endText.ImeMode = ImeMode.Alpha;
		}

		private void endText_Leave(object sender, EventArgs e) {
			this.endText.BackColor = BackColor;
			if (string.IsNullOrEmpty(endText.Text.Trim())) return;
			this.endText.ImeMode = ImeMode.NoControl;
			SetTextFormat(this.endText);
			CheckTextValue(this.endText);
		}

		private void SetTextFormat(TextBox txt) {
			if (txt.Text.Trim().Length <= 0) return;
			try {
				// Parsing or formatting errors are swallowed here; CheckTextValue reports invalid
				// text afterwards.
				DateTime objTime = UFIDA.Retail.Common.Tools.GetDateTime(txt.Text);
				txt.Text = objTime.ToString(UFIDA.Retail.Common.Tools.GetFormatText("D"));
			}
			catch (Exception) {
			}
		}

		private bool CheckTextValue(TextBox textBox) {
			string curStr = textBox.Text.Trim().ToString();
			try {
				//格式转换
				DateTime objTime = UFIDA.Retail.Common.Tools.GetDateTime(textBox.Text);
				// On success the text becomes yyyy-MM-dd and true is returned. On failure a
				// warning is shown, the box is emptied and focused again, and false is returned.
				textBox.Text = objTime.ToString("yyyy-MM-dd");
			}
			catch {
				//失败报错
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0175);
				textBox.Text = "";
				textBox.Focus();
				return false;
			}
			return true;
		}
		#endregion
		#region 自定义框架UI
		private void CustomApplyUIText() {
        }

		private void ApplyUIText() {
			this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDateRange_lblCaption_Text;
			this.lblMid.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExDateRange_lblMid_Text;
		}
		#endregion

		
	}
}
