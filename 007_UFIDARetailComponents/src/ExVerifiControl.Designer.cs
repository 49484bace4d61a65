using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components {
	public class ExVerifiControl : System.Windows.Forms.UserControl, IFocusable, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IResizableControl {
		private System.Windows.Forms.Button btnSelect;
		private System.Windows.Forms.Label lblCaption;
		private System.Windows.Forms.Label lblBackCap;
		private System.Windows.Forms.TextBox txt;
		private bool ignoreTextChange;
		private bool isSendOver;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Timer timer1;

		public event CustomEventHandler onClick;

		public event CustomEventHandler TextLeave;

		public bool IgnoreTextChange {
			get { return ignoreTextChange; }
			set { ignoreTextChange = value; }
		}

		public bool IsSendOver {
			get { return isSendOver; }
			set { isSendOver = value; }
		}

		public System.Windows.Forms.Button SelectButton {
			get { return btnSelect; }
		}

		protected override void OnKeyDown(KeyEventArgs e) {
			base.OnKeyDown(e);
		}

		public ExVerifiControl() {
			InitializeComponent();
			this.ApplyUIText();
			this.CustomApplyUIText();
			ignoreTextChange = false;
			txt.ReadOnlyChanged += new System.EventHandler(this.txt_ReadOnlyChanged);
			txt.AutoSize = false;
			txt.Height = UFIDA.Retail.Common.ApplicationConstraints.DetailSubControlHeight;
		}

		private void txt_ReadOnlyChanged(object sender, System.EventArgs e) {
			if (txt.ReadOnly) {
				txt.BackColor = BackColor;
			}
			else {
				txt.BackColor = System.Drawing.SystemColors.Window;
			}
			txt.Invalidate();
		}

		protected override void OnGotFocus(EventArgs e) {
			base.OnGotFocus(e);
			this.txt.Focus();
		}
		#region 格式化控件数据
	
		//数据类型
		private string _formatType;

		public string FormatType {
			get { return _formatType; }
			set { _formatType = value; }
		}

		//格式类型
		private string _format;

		public string Format {
			get { return _format; }
			set { _format = value; }
		}

		//客户化控件可用
		public string EnableControl {
			get {
				return (!txt.ReadOnly).ToString();
			}
			set {
				bool objValue = false;
				try
				{
					objValue = UFIDA.Retail.Common.Tools.GetBoolColumnValue(value);
				} catch {
					objValue = false;
				}
				txt.ReadOnly = !objValue;
				btnSelect.Enabled = objValue;

				this.TabStop = objValue;
				if (!objValue) ShowIcon = false;
				else
					ShowIcon = true;
				this.Refresh();
			}
		}

		#endregion
		#region 接口属性

		//强制输入
		private string sMustInput = "";
		[DefaultValue("")]
		[Bindable(false)]
		[Category("Appearance")]
		[Description("是否必须输入项")]
		public string Mustinput {
			get {
				if (sMustInput.Equals("1")) {
					if (txt.Text.Equals("")) return UFIDA_Retail_Components.RES_STR_INFO_0335 + lblCaption.Text;
					else
						return "";
				}
				else
					return "";
			}
			set { sMustInput = value; }
		}

		//操作符
		private string strOperator = "";

		public string Operator {
			set { strOperator = value; }
			get { return strOperator; }
		}

		//反向条件
		private string strLMark = "";

		public string LMark {
			set { strLMark = value; }
			get { return strLMark; }
		}

		//是否显示选择的图标
		private bool _showIcon = true;
		[Bindable(false)]
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("是否显示选择的图标")]
		public bool ShowIcon {
			get { return _showIcon; }
			set {
				this._showIcon = value;
				btnSelect.Visible = value;
				btnSelect.Width = value ? 74 : 0;
				ResizeSelf();
			}
		}

		//是否显示下划线
		private bool m_showLine = true;
		[Bindable(false)]
		[Category("Appearance")]
		[DefaultValue(true)]
		[Description("是否显示下划线")]
		public bool ShowLine {
			get { return m_showLine; }
			set { m_showLine = value; }
		}
		private string sIsClear="1";
		[Bindable(false)]
		[Category("Appearance")]
		[DefaultValue("1")]
		[Description("是否清空控件的值")]
		public string Isclear
		{
			get { return sIsClear; }
			set {sIsClear=value; }
		}
		[Bindable(false)]
		[Category("Appearance")]
		[DefaultValue("标　题")]
		[Description("设置标题")]
		public String Caption {
			get { return lblCaption.Text; }
			set {
				lblCaption.Text = value;
				if (this.toolTip1.GetToolTip(this) == "")
				{
					this.toolTip1.SetToolTip(this, value);
				}
				ResizeSelf();
			}
		}
		[Bindable(false)]
		[Category("Appearance")]
		[DefaultValue("")]
		[Description("提示文本")]
		public String ToolTips
		{
			get { 
				  return this.toolTip1.GetToolTip(this);				  
			}
			set { 
				  this.toolTip1.SetToolTip(this, value);
			     }
		}

		#endregion

		private string m_parentCondition = string.Empty;
		public string ParentCondition {
			get { return m_parentCondition; }
			set { m_parentCondition = value; }
		}

		public string ControlValue {
			get { return TextBox.Text; }
			set { TextBox.Text = value; }
		}

		private bool autoTrim = true;

		public bool AutoTrim {
			get { return autoTrim; }
			set { autoTrim = value; }
		}
		
		//验证码
		private string m_sVerificationCode = "";
		[DefaultValue("验证码")]
		[Category("Appearance")]
		[Bindable(false)]
		[Description("随机生成的验证码")]
		public string VerificationCode
		{
			get { return m_sVerificationCode; }
			set { m_sVerificationCode = value; }
		}
		//电话
		private string m_sVerifiPhone = "";
		[DefaultValue("手机号")]
		[Category("Appearance")]
        [Bindable(false)]
		[Description("接收验证码的手机号")]
		public string VerifiPhone
		{
			get { return m_sVerifiPhone; }
			set { m_sVerifiPhone = value; }
		}
		//输入一个空时显示的文字
		public string BackText {
			get {
				string bt = "";
				if (txt.Text == "") {
					if (lblBackCap.Text != "") {
						bt = lblBackCap.Text;
					}
				}
				else {
					bt = txt.Text;
				}
				return bt;
			}
			set {
				lblBackCap.Text = value;
				if (txt.Controls.IndexOf(lblBackCap) == -1) {
					txt.Controls.Add(this.lblBackCap);
				}
				SetBackTextLocation();
			}
		}

		private void SetBackTextLocation() {
			this.lblBackCap.Location = new System.Drawing.Point(4, 2);
			this.lblBackCap.Width = txt.Width - 6;
			this.lblBackCap.Height = txt.Height - 3;
		}

		public TextBox TextBox {
			get { return txt; }
		}

		//修改的SQL语句

		private string strInincludedSQL = "";

		public string InincludedSQL {
			set { strInincludedSQL=value;}
			get { return strInincludedSQL;}
		}

		//标题宽度是否自动调整

		private bool _bAutoCaptionWidth;
		public bool AutoCaptionWidth {
			get { return _bAutoCaptionWidth; }
			set { _bAutoCaptionWidth = value; }
		}

		//最大长度

		private int _iMaxLen = 256;

		public string TextMaxLen {
			get { return this.txt.MaxLength.ToString(); }
			set {
				int i = 0;
				try {
					i = Convert.ToInt32(value);
				}
				catch {
					i = 0;
				}
				if (i <= 0 || i > _iMaxLen) {
					this.txt.MaxLength = _iMaxLen;
				}
				else {
					this.txt.MaxLength = i;
				}
			}
		}
		//兼容多种业务模式
		private bool _allowExclude = false;
		public bool AllowExclude
		{
			get { return _allowExclude; }
			set { _allowExclude = value; }
		}

		private bool _isExclude = false;
		public bool IsExclude
		{
			get { return _isExclude; }
			set { _isExclude = value; }
		}

		private bool _allowNull = false;
		public bool AllowNull
		{
			get { return _allowNull; }
			set { _allowNull = value; }
		}

		string _ClearTextWhenLeave = "true";
		public string ClearTextWhenLeave{
			get { return _ClearTextWhenLeave; }
			set { _ClearTextWhenLeave = value; }
		}

		#region 格式化文字的函数

		/// <summary>
		/// 格式化文字
		/// </summary>
		private void FormatText() {
			DateTime dt;
			decimal de;
			if (FormatType == null) return;
			else
				switch (FormatType.ToLower()) {
					case "datetime":
						try {
							dt = Convert.ToDateTime(txt.Text);
							txt.Text = dt.ToString(UFIDA.Retail.Common.SysPara.FormatDateTime());
						}
						catch {
						}
						break;
					case "date":
						try {
							dt = Convert.ToDateTime(txt.Text);
							txt.Text = dt.ToString(UFIDA.Retail.Common.SysPara.FormatDate());
						}
						catch {
						}
						break;
					case "decimal":
						try {
							de = Convert.ToDecimal(txt.Text);
							txt.Text = de.ToString(UFIDA.Retail.Common.Tools.GetFormatText(Format));
						}
						catch {
						}
						break;
				}
		}

		#endregion

		#region 文本框事件

		private void txt_KeyDown(object sender, KeyEventArgs e) {
			if (e.KeyValue == 55 || e.KeyValue == 188 || e.KeyValue == 190 || e.KeyValue == 222) {
				e.Handled = true;
				return;
			}
			if (e.KeyCode != Keys.Return) {
				OnKeyDown(e);
			}
		}
		#endregion

		/// <summary>
		/// 清空控件
		/// </summary>
		public void Clear() {
			VerificationCode = string.Empty;
			VerifiPhone = string.Empty;
		}
		/// <summary>
		/// 重设控件
		/// </summary>
		public void Reset() {
			Clear();
			BackText = string.Empty;
			ParentCondition = string.Empty;
		}
		/// <summary>
		/// 选择所有文字
		/// </summary>
		public void SelectAll() {
			txt.SelectAll();
		}
		
		/// <summary>
		/// 重绘
		/// </summary>
		protected override void OnPaint(PaintEventArgs e) {
			// 画标题
			base.OnPaint(e);
			if (EnableControl == "True")
				lblCaption.ForeColor = Color.DarkBlue;
			else
				lblCaption.ForeColor = Color.Black;
			if (ShowLine)
				// 画文本框下边的线
				e.Graphics.DrawLine(new Pen(System.Drawing.SystemColors.ControlText), txt.Location.X, txt.Height + 1, Width, txt.Height + 1);
            if (!AllowNull)
            {
                this.lblBackCap.ForeColor = Color.Red;
            }
            if (this.IsExclude)
            {
                this.txt.BackColor = Color.Yellow;
            }
            else if (this.txt.Focused)
            {
                this.txt.BackColor = SystemColors.Window;
            }
            else
            { this.txt.BackColor = this.BackColor; }
		}

		/// <summary>
		/// 离开文本框时写入数据到输入控件
		/// </summary>
		private void txt_Leave(object sender, EventArgs e) {
			if (this.IsExclude)
			{
				this.txt.BackColor = Color.Yellow;
			}
			else
			{
				this.txt.BackColor = this.BackColor;
			}
			 this.ImeMode = System.Windows.Forms.ImeMode.NoControl;
			if (TextLeave != null) TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", sender));
		}    
		#region 清空
		private void ClearText() {
			ignoreTextChange = false;
			this.txt.Text = "";
			this.ignoreTextChange = false;
		}
		#endregion

		/// <summary>
		/// 禁止输入
		/// </summary>
		private void txt_KeyPress(object sender, KeyPressEventArgs e) {
			if (e.KeyChar == '&') {
				e.Handled = true;
			}
			if (e.KeyChar == '<') {
				e.Handled = true;
			}
			if (e.KeyChar == '>') {
				e.Handled = true;
			}
			if (e.KeyChar == '"') {
				e.Handled = true;
			}
			if (e.KeyChar == '\'') {
				e.Handled = true;
			}
		}

		private System.Xml.XmlElement m_oGetValueElement;

		/// <summary>
		/// 获取查询参数
		/// </summary>
		/// <returns></returns>
		private string GetConditionExpress(String strConditionName, ref string ErrDesc) {
			if (m_oGetValueElement == null) return "";

			if (m_oGetValueElement.ChildNodes.Count < 1) return "";

			System.Xml.XmlElement xeCurr;
			//mit要求的and/or的类型从xml节点名称获取（更改将所有and/or节点名都不同）
			xeCurr = m_oGetValueElement.SelectSingleNode(strConditionName) as System.Xml.XmlElement;
			String strExpress;
			strExpress = "";
			if (xeCurr != null) {
				String strName, strProperty, Express, JudgeDesc, Judge, JudgeExpress;
				strName = xeCurr.GetAttribute("Name");
				strProperty = xeCurr.GetAttribute("Property");
				Express = xeCurr.GetAttribute("Express");
				JudgeDesc = xeCurr.GetAttribute("判断语句");
				Judge = xeCurr.GetAttribute("判断"); JudgeExpress = UFIDA.Retail.Common.Tools.GetStringAttribute(xeCurr, "判断表达式");

				String objValue = GetSingleExpress(strName, strProperty, Express, JudgeDesc, JudgeExpress, Judge, ref ErrDesc);
                if (ErrDesc != "")
                    return "";

				if (objValue != "")
					strExpress += " And " + objValue;
			}

			if (strExpress != "")
				return strExpress.Substring(4);
			else
				return "";
		}

		private string GetSingleExpress(string controlName, string propertyName, string express, string JudgeDesc, string JudgeExpress, string sJudge, ref string ErrDesc) {
			if (controlName == "")
				return "";

			if (propertyName == "")
				propertyName = "ControlValue";

            Control oControl = FindControl(controlName);

			if (oControl == null) return "";

			String objValue = oControl.GetType().InvokeMember(propertyName, System.Reflection.BindingFlags.GetProperty, null, oControl, null).ToString();

			if (sJudge == "是" | sJudge == "T" | sJudge == "1") {
				if (objValue == "") {
					ErrDesc = JudgeDesc;
					return "";
				}
				if (JudgeExpress != "") {
					JudgeExpress = JudgeExpress.Replace("ControlValue", objValue);
					//非法计算直接抛出
					bool bJudge = bool.Parse(Tools.NavigateExpress(JudgeExpress).ToString());
					if (!bJudge) {
						ErrDesc = JudgeDesc;
						return "";
					}

				}

			}

			if (express == "")
				return "";

			return express.Replace("#ConstValue#", objValue.Replace("'", "''"));
		}

        private Control FindControl(string controlName)
        {
            foreach (Control ctrl in this.ParentForm.Controls)
            {
                if (ctrl.Name == controlName) { return ctrl; }
                else if (ctrl is Panel)
                {
                    foreach (Control item in ctrl.Controls)
                    {
                        if (item.Name == controlName ) { return item; }
                    }
                }

            }
            return null;

        }

		private void ParentFormChangeCondition() {
			ControlHelper.SetEditFormChanged(this);
		}

		#region 文本框事件

		/// <summary>
		/// 文本改变时设置控件数据已改变
		/// </summary>
		private void txt_TextChanged(object sender, EventArgs e) {
			if (txt.Text == string.Empty) { lblBackCap.Visible = true; }
			else { lblBackCap.Visible = false; }

			FormatText();
			if (ignoreTextChange) return;
			ParentFormChangeCondition();
		}
		#endregion

		private void RefControl_Resize(object sender, EventArgs e) {
			ResizeSelf();
		}

		/// <summary>
		/// 调整
		/// </summary>
		private void ResizeSelf() {
			if (!this.ShowIcon) {
				ControlResizer.Resize(this, this.lblCaption, this.txt, this.AutoCaptionWidth);
				SetBackTextLocation();
				return;
			}
			ControlResizer.SetCaptionWidth(this, this.lblCaption, this.AutoCaptionWidth);
			lblCaption.Top = 0;
			lblCaption.Left = 0;

			btnSelect.Top = 0;
			btnSelect.Left = Width - btnSelect.Width;

			txt.Top = 0;
			txt.Left = lblCaption.Width;
			txt.Width = Width - lblCaption.Width - btnSelect.Width;
			txt.Height = UFIDA.Retail.Common.ApplicationConstraints.DetailSubControlHeight;
		}

		private void btnSelect_Click(object sender, EventArgs e) {
			if (onClick != null) onClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "onClick", e));
			if (this.IsSendOver == true) {
                SelectButton.Enabled = false;
                txt.ReadOnly = false;
                timer1.Start();

                txt.Focus();
			}
		}

		private void lblBackCap_GotFocus(object sender, EventArgs e) {
			txt.Focus();
		}

		public void Focus() {
			txt.Focus();
		}

		public void InitControl(System.Xml.XmlNode configNode) {
			this.InitControl(configNode as System.Xml.XmlElement);
			this.InitControlValue();
		}

		public void InitControl(System.Xml.XmlElement configNode) {
			if (configNode == null) { return; }
			string ElementType = configNode.GetAttribute("Type");

			if (configNode.Attributes["Format"] != null)
				this.Format = configNode.Attributes["Format"].Value;

			if (configNode.Attributes["TextMaxLen"] != null)
				this.TextMaxLen = configNode.Attributes["TextMaxLen"].Value;                
			foreach (System.Xml.XmlElement node in configNode.ChildNodes) {
				switch (node.Name) {
					case "ShowIcon":
                        string value;
                            value = node.GetAttribute("Value");
                            if (value != null && value.ToUpper().Equals("FALSE"))
                                {
                                    this.btnSelect.Width = 0;
                                    this.btnSelect.Visible = false;
                                
                            }
						break;
                    case "VerificationCode":
                        VerificationCode = Tools.GetControlInitValue(node);
                        break;
                    case "VerifiPhone":
                        VerifiPhone = Tools.GetControlInitValue(node);
                        break;
					case "GetValue":
						this.m_oGetValueElement = node;
						break;
					case "FormatType":
						this.FormatType = Tools.GetControlInitValue(node);
						break;
					case "Format":
						this.Format = Tools.GetControlInitValue(node);
						break;
					case "AutoCaptionWidth":
						this.AutoCaptionWidth = Convert.ToBoolean(Tools.GetControlInitValue(node));
						break;
					case "TextMaxLen":
						this.TextMaxLen = Tools.GetControlInitValue(node);
						break;
					case "AllowNull":
						this.AllowNull = Convert.ToBoolean(Tools.GetControlInitValue(node));
						break;
					case "CustomEnableControl":
						// 客户化控件可用
						String sSysPara, sSysParaName, strType;
						Boolean bSysPara = true;
						sSysPara = node.GetAttribute("Value");   //系统参数值和节点的值比较一致，设置此控件可用。
						sSysParaName = node.GetAttribute("Name");
						strType = node.GetAttribute("Type"); //如果节点类型为空，默认系统参数
						switch (strType) {
							case "SysPara":
								if (sSysPara != null && sSysPara.Length > 0)
									if (Tools.GetStringSysPara(sSysParaName).ToLower() == sSysPara.ToLower())
										bSysPara = true;
									else
										bSysPara = false;
								break;
							case "SysParaLogic":
								if (SysPara.ExecuteParamLogic(sSysParaName))
									bSysPara = true;
								else
									bSysPara = false;

								break;
						}
						this.EnableControl = bSysPara.ToString();
						break;
				}
			}
			this.InitControlValue();

		}

		public void SetFocus() {
			txt.Focus();
		}

		private void txt_Enter(object sender, EventArgs e) {
			this.txt.ImeMode = ImeMode.KatakanaHalf;
			if (!this.txt.ReadOnly)
			{
				if (this.IsExclude)
				{
					this.txt.BackColor = Color.Yellow;
				}
				else
				{
					this.txt.BackColor = System.Drawing.SystemColors.Window;
				}
			}
		}
		/// <summary>
		/// 因为后台查询明细方式的修改，需要前台能计算出查询时该明细占几行，这是针对于grid的控件需要的属性。
		/// 此属性定义只有解决说明中的实现方式一才使用
		/// </summary>
		private int conSpan = 1;
		public int ColSpan {
			get { return conSpan; }
			set { conSpan = value; }
		}


		#region 初始化
		// 重写的详细页面的控件的一些特有属性
		public void InitControlValue() {
            VerificationCode = "";
            VerifiPhone = "";


		}
		#endregion

		private void CustomApplyUIText() {
		}

		private void ApplyUIText() {
			this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_RefControl_lblCaption_Text;
		}

        public int second = 60;
        bool _fillControlOnTextLeave = true;
        public bool FillControlOnTextLeave {
            get {
                return _fillControlOnTextLeave;
            }
            set {
                _fillControlOnTextLeave = value;
            }
        }
        #region 倒计时
        private void timer1_Tick(object sender, EventArgs e)
        {
            second--;
            SelectButton.Text = second.ToString();
            if (second <= 0)
            {
                timer1.Stop();
                SelectButton.Enabled = true;
                SelectButton.Text = "发送";
                second = 60;
            }
        }
        #endregion

		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent() {
			this.components = new System.ComponentModel.Container();
			this.lblCaption = new System.Windows.Forms.Label();
			this.lblBackCap = new System.Windows.Forms.Label();
			this.txt = new System.Windows.Forms.TextBox();
			this.btnSelect = new System.Windows.Forms.Button();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.SuspendLayout();
			// 
			// lblCaption
			// 
			this.lblCaption.BackColor = System.Drawing.Color.Transparent;
			this.lblCaption.Location = new System.Drawing.Point(8, 5);
			this.lblCaption.Name = "lblCaption";
			this.lblCaption.Size = new System.Drawing.Size(29, 18);
			this.lblCaption.TabIndex = 0;
			this.lblCaption.Text = "标题";
			this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblBackCap
			// 
			this.lblBackCap.BackColor = System.Drawing.Color.Transparent;
			this.lblBackCap.Cursor = System.Windows.Forms.Cursors.IBeam;
			this.lblBackCap.ForeColor = System.Drawing.Color.Gray;
			this.lblBackCap.Location = new System.Drawing.Point(0, 0);
			this.lblBackCap.Name = "lblBackCap";
			this.lblBackCap.Size = new System.Drawing.Size(100, 23);
			this.lblBackCap.TabIndex = 0;
			this.lblBackCap.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.lblBackCap.Click += new System.EventHandler(this.lblBackCap_GotFocus);
			this.lblBackCap.GotFocus += new System.EventHandler(this.lblBackCap_GotFocus);
			// 
			// txt
			// 
			this.txt.BackColor = System.Drawing.SystemColors.Window;
			this.txt.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.txt.Location = new System.Drawing.Point(66, 4);
			this.txt.Name = "txt";
			this.txt.ReadOnly = true;
			this.txt.Size = new System.Drawing.Size(117, 14);
			this.txt.TabIndex = 1;
			this.txt.TextChanged += new System.EventHandler(this.txt_TextChanged);
			this.txt.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
			this.txt.Leave += new System.EventHandler(this.txt_Leave);
			this.txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txt_KeyPress);
			this.txt.Enter += new System.EventHandler(this.txt_Enter);
			// 
			// btnSelect
			// 
			this.btnSelect.FlatAppearance.BorderSize = 0;
			this.btnSelect.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
			this.btnSelect.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.btnSelect.ForeColor = System.Drawing.SystemColors.ControlText;
			this.btnSelect.Location = new System.Drawing.Point(186, 0);
			this.btnSelect.Name = "btnSelect";
			this.btnSelect.Size = new System.Drawing.Size(79, 20);
			this.btnSelect.TabIndex = 2;
			this.btnSelect.TabStop = false;
			this.btnSelect.Text = "发送验证码";
			this.btnSelect.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			this.btnSelect.Click += new System.EventHandler(this.btnSelect_Click);
			// 
			// timer1
			// 
			this.timer1.Interval = 1000;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// ExVerifiControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.txt);
			this.Controls.Add(this.btnSelect);
			this.Controls.Add(this.lblCaption);
			this.Name = "ExVerifiControl";
			this.Size = new System.Drawing.Size(268, 23);
			this.Resize += new System.EventHandler(this.RefControl_Resize);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
