/*
 * Shows a modal dialog that collects one value, either typed into a text box or picked through a
 * reference control. Callers set the properties and then call InitInputForm or InitReferenceForm,
 * or they pass an XML string in Tag that the Load handler parses before calling InitInputForm. OK
 * runs CheckValue, reformats the text, stores it in Value and Tag, and sets DialogResult; the
 * discount card title also needs an online check. The Title string steers captions, validation
 * messages, keyboard mode and focus. It also decides whether a digital scale, attached only while
 * the form is active, writes weights into the text box.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
	public class frmInputBox : UFormBase
    {
        private UFIDA.Retail.Components.UTextBox txtInput;
        private UFIDA.Retail.Components.URefControl refControl;
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// The title drives most branches: the caption tooltip, the keyboard layout in Form_Shown,
        /// which control gets focus, the discount-card path in CheckValue and btnOK_Click, and
        /// whether ActiveDigitalScale attaches the scale (only for "数量").
        /// </summary>
        private string m_sTitle = "数量";
		/// <summary>
		/// "n" turns on numeric handling: right alignment, parsing and formatting in SetFormat, and
		/// the sign and range checks in CheckValue. SetFormat and SetControlAlign lower-case it
		/// first, while CheckValue compares it as written.
		/// </summary>
		private string m_sDataType = "n";
		/// <summary>
		/// btnOK_Click compares Value with this and returns Cancel when they are equal. Both Init
		/// methods show its text as the starting value, so it must not be null.
		/// </summary>
		private object m_objOldValue = "";
		private object m_objValue = "";
		private string m_sFormat = "";
		
		/// <summary>
		/// Passed to refControl.PageNumber in InitReferenceForm.
		/// </summary>
		private string m_sPageNumber = "50";
		private string m_sTemplateID = "";
		private string m_sRefName = "";
		private string m_sRefNo = "";
		private string m_sRefID = "";

		/// <summary>
		/// The bounds default to the full double range, so CheckValue rejects nothing on range
		/// until a caller or the Tag XML sets them.
		/// </summary>
		private double m_nMaxValue = double.MaxValue;
		private double m_nMinValue = double.MinValue;

        #region 促销关联促销编码

        /// <summary>
        /// May hold several IDs separated by commas. When it is non-empty, CheckValue applies the
        /// range check only if PromotionConditionDStep has matching step rows.
        /// </summary>
        string m_PromotionPloyDetailID = "";

        #endregion
        #region 折扣卡卡号参数
        private string m_sDiscountCardCode = "";
        private string m_sDiscountCardName = "";
        private string m_sDiscountCardNo = "";
        #endregion

		#region 小键盘有关参数
        /// <summary>
        /// Scale events are passed to the UI thread through this delegate, which is created on the
        /// first reading.
        /// </summary>
        delegate void DigitalScaleDataChangeDelegate(UFIDA.Retail.NPos.DigitalScale.DigitalScaleEventArgs e);
        DigitalScaleDataChangeDelegate DigitalScaleDataChangeHandler;
        public IDigitalScale digitalScale = null;
        /// <summary>
        /// True for typed input; InitReferenceForm clears it so btnOK_Click takes the reference
        /// branch.
        /// </summary>
        private bool isInput = true;
        /// <summary>
        /// Set from the Tag XML; when it is "1", scale readings are ignored.
        /// </summary>
        private string saleType = "0";
		#endregion
		
		public frmInputBox()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            ApplyUIText();
            this.Shown += Form_Shown;
            this.FormClosed += Form_FormClosed;
            // The factory result may be null; ActiveDigitalScale and DeactiveDigitalScale check
            // for that before use.
            this.digitalScale = DigitalScaleFactory.GetInstanceByType();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.txtInput = new UFIDA.Retail.Components.UTextBox();
            this.refControl = new UFIDA.Retail.Components.URefControl();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(272, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(180, 8);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(75, 8);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 130);
            this.BottomPanel.Size = new System.Drawing.Size(334, 57);
            // 
            // txtInput
            // 
            this.txtInput.BackColor = System.Drawing.SystemColors.Window;
            this.txtInput.BorderColor = System.Drawing.Color.Silver;
            this.txtInput.BorderSize = 1;
            this.txtInput.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtInput.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtInput.ImeMode = System.Windows.Forms.ImeMode.Alpha;
            this.txtInput.Location = new System.Drawing.Point(16, 28);
            this.txtInput.Name = "txtInput";
            this.txtInput.Size = new System.Drawing.Size(282, 33);
            this.txtInput.TabIndex = 0;
            this.txtInput.GotFocus += new System.EventHandler(this.txtInput_GotFocus);
            // 
            // refControl
            // 
            this.refControl.AllowExclude = false;
            this.refControl.AllowNull = false;
            this.refControl.AlwaysShowSelForm = false;
            this.refControl.AutoCaptionWidth = true;
            this.refControl.AutoTrim = true;
            this.refControl.BackText = "";
            this.refControl.Caption = "标题";
            this.refControl.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.refControl.ClearTextWhenLeave = "true";
            this.refControl.ColSpan = 1;
            this.refControl.ControlValue = "";
            this.refControl.CustomDataGridDoubleClick = false;
            this.refControl.CustomSQL = null;
            this.refControl.CustomWhereCondition = null;
            this.refControl.EnableControl = "True";
            this.refControl.FillControlOnTextLeave = true;
            this.refControl.FocusOnFilter = false;
            this.refControl.Font = new System.Drawing.Font("宋体", 10.5F);
            this.refControl.Format = null;
            this.refControl.FormatType = null;
            this.refControl.IgnoreTextChange = false;
            this.refControl.InincludedSQL = "";
            this.refControl.InitControlValueSQL = null;
            this.refControl.IsExclude = false;
            this.refControl.IsGetNameByID = false;
            this.refControl.IsShowType = false;
            this.refControl.IsTouchPanelStyle = true;
            this.refControl.LMark = "";
            this.refControl.Location = new System.Drawing.Point(8, 28);
            this.refControl.MaxSelectCount = 2147483647;
            this.refControl.MultiSelect = 0;
            this.refControl.Name = "refControl";
            this.refControl.Operator = "";
            this.refControl.PageNumber = null;
            this.refControl.ParentCondition = "";
            this.refControl.ParserParentCondition = "";
            this.refControl.QueryValue = "{##}{##}";
            this.refControl.RefElementHeight = 60;
            this.refControl.RefElementWidth = 80;
            this.refControl.RefID = "";
            this.refControl.RefName = "";
            this.refControl.RefNo = "";
            this.refControl.ResultXMl = "";
            this.refControl.RMark = "";
            this.refControl.SelectedDataSet = null;
            this.refControl.SelectedPanelHeight = 100;
            this.refControl.SelectedPanelVisible = false;
            this.refControl.SelectForm = null;
            this.refControl.SelectFormHeight = 480;
            this.refControl.SelectFormWidth = 640;
            this.refControl.ShowBtnClear = true;
            this.refControl.ShowFilterCondition = true;
            this.refControl.Size = new System.Drawing.Size(297, 33);
            this.refControl.TabIndex = 0;
            this.refControl.TempalteID = "";
            this.refControl.TextMaxLen = "256";
            this.refControl.ToolTips = "标题";
            this.refControl.TypeTemplateID = "";
            this.refControl.UseTextValue = false;
            this.refControl.FillControl += new UFIDA.Retail.Components.CustomEventHandler(this.refControl_FillControl);
            this.refControl.GotFocus += new System.EventHandler(this.txtInput_GotFocus);
            // 
            // frmInputBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(334, 187);
            this.MainPanel.Controls.Add(this.refControl);
            this.MainPanel.Controls.Add(this.txtInput);
            this.MainPanel.Size = new System.Drawing.Size(326, 102);
            this.Name = "frmInputBox";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "frmInputBox";
            this.Deactivate += new System.EventHandler(this.frmInputBox_Deactivate);
            this.Load += new System.EventHandler(this.frmInputBox_Load);
            this.Activated += new System.EventHandler(this.frmInputBox_Activated);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

		public string TemplateID
		{
			get{return m_sTemplateID;}
			set{m_sTemplateID = value;}
		}

		public string PageNumber
		{
			get{return m_sPageNumber;}
			set{m_sPageNumber = value;}
		}

		public string RefName
		{
			get{return m_sRefName;}
			set{m_sRefName = value;}
		}

		public string RefNo
		{
			get{return m_sRefNo;}
			set{m_sRefNo = value;}
		}

		public string RefID
		{
			get{return m_sRefID;}
			set{m_sRefID = value;}
		}
 
		public double MaxValue
		{
			get{return m_nMaxValue;}
			set{m_nMaxValue = value;}
		}

		public double MinValue
		{
			get{return m_nMinValue;}
			set{m_nMinValue = value;}
		}
	
		public object OldValue
		{
			get{return m_objOldValue;}
			set{m_objOldValue = value;}
		}
 
		public string DataType
		{
			get{return m_sDataType;}
			set{m_sDataType = value;}
		}
 
		public string format
		{
			get{return m_sFormat;}
			set{m_sFormat = value;}
		}

		public string Title
		{
			get{return m_sTitle;}
			set{m_sTitle = value;}
		}
 
		public object Value
		{
			get{return m_objValue;}
			set{m_objValue = value;}
		}

        /// <summary>
        /// 促销关联促销编码
        /// </summary>
        public string PromotionPloyDetailID
        {
            get { return m_PromotionPloyDetailID; }
            set { m_PromotionPloyDetailID = value; }
        }

        /// <summary>
        /// 折扣卡编码
        /// </summary>
        public string DiscountCardCode
        {
            get { return m_sDiscountCardCode; }
            set { m_sDiscountCardCode = value; }
        }
        /// <summary>
        /// 折扣卡名称
        /// </summary>
        public string DiscountCardName
        {
            get { return m_sDiscountCardName; }
            set { m_sDiscountCardName = value; }
        }
        /// <summary>
        /// 折扣卡卡号
        /// </summary>
        public string DiscountCardNo
        {
            get { return m_sDiscountCardNo; }
            set { m_sDiscountCardNo = value; }
        }

		//设置可弹出的参照界面
		public void InitReferenceForm()
		{			
			// Hides and disables the text box and clears AcceptButton, so Enter no longer clicks
			// OK while the reference control is in use.
			txtInput.Visible = false;
			txtInput.TabStop = false;
			txtInput.Enabled = false;
			this.AcceptButton = null;
			
			this.refControl.TempalteID = m_sTemplateID;
			this.refControl.PageNumber = m_sPageNumber;
            this.refControl.Caption = m_sTitle + "：";
			// Clears any earlier selection, so OK is refused until refControl_FillControl supplies
			// a new RefID.
			m_sRefName = "";
			m_sRefNo = "";
			m_sRefID = "";
			
            // A title with a known tooltip resource shows that text in the window caption through
            // the RES_STR_INFO_0081 format; any other title is shown as it is.
            string toolTips = "";
            if (m_sTitle == "零售价") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuotePrice_ToolTips;
            } else if (m_sTitle == "组合数") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0336;
            } else if (m_sTitle == "数量") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0347;
            } else if (m_sTitle == "折扣卡卡号") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0376;
            }
            if (toolTips.Equals(""))
                this.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0081, m_sTitle);
            else
                this.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0081, toolTips);
            refControl.Text = m_objOldValue.ToString();
			RetailTools.SetRefControlType(ref this.refControl);
            isInput = false;
		}

        public System.Drawing.Image getImage(string ImageName)
        {
            System.IO.DirectoryInfo currentDir = new System.IO.DirectoryInfo(System.Windows.Forms.Application.StartupPath);
            string ImgPath = System.IO.Path.Combine(System.IO.Path.Combine(currentDir.Parent.FullName, "Images"), ImageName);
            System.Drawing.Image currentImage = new System.Drawing.Bitmap(ImgPath);
            return currentImage;
        }


		//设置可输入的界面
		public void InitInputForm()
		{
			//参照
			refControl.Visible = false;
			refControl.TabStop = false;
			refControl.Enabled = false;

			//输入框
			txtInput.Visible = true;
			txtInput.TabStop = true;
			txtInput.Enabled = true;
			
            // Same title-to-caption mapping as InitReferenceForm; a new title has to be added in
            // both places to get its own caption.
            string toolTips = "";
            if (m_sTitle == "零售价") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuotePrice_ToolTips;
            } else if (m_sTitle == "组合数") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0336;
            } else if (m_sTitle == "数量") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0347;
            } else if (m_sTitle == "折扣卡卡号") {
                toolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0376;
            }
            if (toolTips.Equals(""))
                this.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0081, m_sTitle);
            else
                this.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0081, toolTips);
			txtInput.Text = m_objOldValue.ToString();

			// Alignment is set before SetFormat so a numeric old value appears right-aligned and
			// already formatted; for example, 3 with format "0.00" becomes "3.00".
			SetControlAlign();
			SetFormat();

			// Enter now clicks OK, which runs validation.
			this.AcceptButton = this.btnOK;
		}

		//根据数据类型，设置显示格式
		private void SetFormat()
		{
			// Only numeric data is formatted. Text that does not parse shows a warning and is left
			// unchanged.
			if(m_sDataType.ToLower() != "n")
				return;

			double aDouble = 0;
			try
			{
				aDouble = double.Parse(txtInput.Text);
			}
			catch (Exception e)
			{
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0082 + e.Message);
				return;
			}
			
			// With no format string the parsed number is not written back, so the text keeps
			// exactly what was typed.
			if(m_sFormat == null || m_sFormat == "")
				return;

			try
			{
				// m_sFormat is spliced into a composite format, so "0.00" gives "{0:0.00}" and 2.5
				// becomes "2.50". A format string that throws leaves the text as it was.
				txtInput.Text = string.Format("{0:" + m_sFormat +"}", aDouble);
			}
			catch 
			{
				return;
			}
		}

		//根据数据类型，设置控件的显示属性
		private void SetControlAlign()
		{
			switch(m_sDataType.ToLower())
			{
				case "n":
					txtInput.TextBox.TextAlign = HorizontalAlignment.Right;
					break;
				default:
					txtInput.TextBox.TextAlign = HorizontalAlignment.Left;
					break;
			}
		}

		//检查值是否合法
		private bool CheckValue()
		{
			string sValue = txtInput.Text;
			// Empty text is rejected, with one message for the discount card title and a general
			// one otherwise. The text is then selected so the next keystroke replaces it.
			if(sValue == "")
			{
                if (m_sTitle == "折扣卡卡号")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0377);
                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0083);
                }

				txtInput.TextBox.SelectionLength = txtInput.Text.Length;
				txtInput.TextBox.SelectionStart = 0;
				return false;
			}

			// Non-numeric data types pass with any non-empty text.
			if(m_sDataType != "n")
				return true;

			if(IsNumber(sValue))
			{
				//判断数字是否大于等于0，但在零售开发后期已经修改为支持负数。按照我们推广实施的经验以及老外版的要求，不支持负数
				if(Tools.GetDblColumnValue(sValue) < 0)
				{
                    // A negative number is rejected and the text box is refilled with its
                    // negation, so "-2" becomes 2 and a second OK can accept it.
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0084);
					sValue = Tools.GetStringColumnValue(0 - Tools.GetDblColumnValue(sValue));
					txtInput.Text = sValue;
					txtInput.TextBox.SelectionLength = txtInput.Text.Length;
					txtInput.TextBox.SelectionStart = 0;

					return false;
				}

                if (!this.PromotionPloyDetailID.Equals(""))
                {
                    // The comma-separated IDs become a quoted SQL list after single quotes are
                    // doubled, so "A,B" turns into 'A','B'. The range check runs only when the
                    // returned count is not "0", so a promotion without step rows accepts any
                    // non-negative number.
                    string sqlExists = string.Format("select count(*) FROM  PromotionConditionDStep WHERE fchrPPDetailID IN({0}) AND ((flotStepMoney IS NOT NULL OR flotStepMoney<>0) OR (flotStepQuantity IS NOT NULL OR flotStepQuantity<>0))", "'" + this.PromotionPloyDetailID.Replace("'", "''").Replace(",", "','") + "'");
                    object dataExists = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlExists);
                    if (dataExists != null && !dataExists.ToString().Equals("0"))
                    {
                        if (Tools.GetDblColumnValue(sValue) < m_nMinValue || Tools.GetDblColumnValue(sValue) > m_nMaxValue)
                        {
                            RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0085, m_nMinValue.ToString(), m_nMaxValue.ToString()));
                            txtInput.TextBox.SelectionLength = txtInput.Text.Length;
                            txtInput.TextBox.SelectionStart = 0;
                            return false;
                        }
                    }
                }
                else
                {
                    // Without a promotion the range is always enforced, and both ends are
                    // inclusive: with MinValue 1 and MaxValue 10, 10 passes and 10.5 is rejected.
                    if (Tools.GetDblColumnValue(sValue) < m_nMinValue || Tools.GetDblColumnValue(sValue) > m_nMaxValue)
                    {
                        RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0085, m_nMinValue.ToString(), m_nMaxValue.ToString()));
                        txtInput.TextBox.SelectionLength = txtInput.Text.Length;
                        txtInput.TextBox.SelectionStart = 0;
                        return false;
                    }
                }
			}
			else
			{
                // Text that does not parse as a double is rejected with the same message as empty
                // input.
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0083);
				txtInput.TextBox.SelectionLength = txtInput.Text.Length;
				txtInput.TextBox.SelectionStart = 0;
				return false;
			}

			return true;
		}

		//判断输入是否合法
		private bool IsNumber(string str)
		{
			if(str.Length == 0)
				return false;

			try
			{
				// double.Parse uses the current culture, so decimal and group separators follow
				// the system settings.
				double.Parse(str);
			}
			catch
			{
				return false;
			}
			return true;
		}
        #region 在线联合检验折扣卡

        /// <summary>
        /// DiscountCardQuery reports failure through msg. Any non-empty message is shown and makes
        /// the check fail, which keeps the dialog open.
        /// </summary>
        private bool OnLineCheckDiscountCardNo()
        {
            string msg = "";
            //在线联合检验折扣卡
            DiscountCardOnLineHelper discountCardOnLineHelper = new DiscountCardOnLineHelper();
            discountCardOnLineHelper.DiscountCardQuery(this.DiscountCardCode, this.DiscountCardName, this.DiscountCardNo, out msg);
            if (!string.IsNullOrEmpty(msg))
            {
                //弹出验证提示
                RetailMessageBox.ShowWarning(msg);
                return false;
            }
            return true;
        }
        #endregion

		#region 事件处理

		//初始化窗口
		private void frmInputBox_Load(object sender, System.EventArgs e)
		{
			int X,Y;
			// Centers the form on the primary screen: a 1024-pixel-wide screen and a
			// 340-pixel-wide form give X = 342.
			Rectangle rec = Screen.PrimaryScreen.Bounds;
			X = rec.Width;
			Y = Screen.PrimaryScreen.Bounds.Height;
			X = (X - this.Width) / 2;
			Y = (Y - this.Height) / 2;
			this.Location = new System.Drawing.Point(X,Y);

			// When Tag carries XML, the attributes of its root element configure the dialog. Title
			// and DataType are required. Discount card titles also need DiscountCardCode and
			// DiscountCardName, and other titles need OldValue, Format, MaxValue and MinValue. If
			// a required attribute is missing, the indexer returns null and reading .Value throws.
			if (this.Tag != null)
			{
				string sXmlData = (string)this.Tag;
				if (sXmlData != "")
				{
					XmlDocument xmlDoc = new XmlDocument();
					// With no resolver, the parser fetches no external DTDs or entities.
					xmlDoc.XmlResolver = null;
					xmlDoc.LoadXml(sXmlData);
					XmlNode tempXmlNode = xmlDoc.DocumentElement;
					this.Title = tempXmlNode.Attributes["Title"].Value;
					this.DataType = tempXmlNode.Attributes["DataType"].Value;
                    if (this.Title == "折扣卡卡号")
                    {
                        this.DiscountCardCode = Tools.GetStringColumnValue(tempXmlNode.Attributes["DiscountCardCode"].Value);
                        this.DiscountCardName = Tools.GetStringColumnValue(tempXmlNode.Attributes["DiscountCardName"].Value);
                    }
                    else
                    {
                        this.OldValue = Tools.GetDblColumnValue(tempXmlNode.Attributes["OldValue"].Value);
                        format = tempXmlNode.Attributes["Format"].Value;
                        this.MaxValue = Tools.GetDblColumnValue(tempXmlNode.Attributes["MaxValue"].Value);
                        this.MinValue = Tools.GetDblColumnValue(tempXmlNode.Attributes["MinValue"].Value);
                        if (tempXmlNode.Attributes["PromotionPloyDetailID"] != null)
                        {
                            this.PromotionPloyDetailID = Tools.GetStringColumnValue(tempXmlNode.Attributes["PromotionPloyDetailID"].Value);
                        }
                    }
					XmlAttribute ThisSaletype = tempXmlNode.Attributes["SaleType"] ;
					if (ThisSaletype != null) 
					{
						saleType = Tools.GetStringColumnValue(ThisSaletype.Value) ;
					}  
					// Tag is emptied so the XML is not parsed again and Tag is free to carry the
					// result back after OK.
					this.Tag = "";
					this.InitInputForm();
				}
			}
		}
		
		//按回车
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			// In input mode the text must pass CheckValue and is reformatted before it becomes
			// Value.
			if(isInput)
			{
				if(!CheckValue())
					return;
				else
				{
					SetFormat();
					this.m_objValue = txtInput.Text;
                    if (this.Title == "折扣卡卡号")
                    {
                        // The trimmed number goes to the online check. On failure the handler
                        // returns and the dialog stays open.
                        this.DiscountCardNo = this.m_objValue.ToString().Trim();
                        if (OnLineCheckDiscountCardNo())
                        {
                            this.DialogResult = DialogResult.OK;
                        }
                        else
                        {
                            return;
                        }
                    }
                    else
                    {
                        // An unchanged value closes with Cancel, the same result the cancel button
                        // gives.
                        if (this.m_objValue.Equals(this.m_objOldValue))
                            this.DialogResult = DialogResult.Cancel;
                        else
                            this.DialogResult = DialogResult.OK;
                    }
				}
			}
			else
			{
				// In reference mode a selection is required; only refControl_FillControl sets
				// RefID.
				if(this.m_sRefID == "")
				{
                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0086, m_sTitle));
					return;
				}
				this.DialogResult = DialogResult.OK;
			}
			// The result is also left in Tag as text.
			this.Tag = this.Value.ToString();
			this.Close();
		}

		private void txtInput_GotFocus(object sender, System.EventArgs e)
		{
			// Selecting all the text lets the next keystroke replace it. The reference control's
			// GotFocus is wired here too, but it still selects the text box.
			txtInput.TextBox.SelectionLength = txtInput.Text.Length;
			txtInput.TextBox.SelectionStart = 0;
		}

		//按取消
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}

		private void refControl_FillControl(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
		{
			m_sRefID = refControl.RefID;
			m_sRefNo = refControl.RefNo;
			m_sRefName = refControl.RefName;
		}

        private void Form_Shown(object sender, System.EventArgs e)
        {
            // On touch-panel systems a soft keyboard opens. For "数量" it uses numeric mode and sits
            // below the form when the working area is at most 800 pixels wide, or to its right
            // otherwise. Every other title gets English mode below the form. The handle registered
            // here is removed in Form_FormClosed.
            if (UFIDA.Retail.Common.SysPara.GetBoolean("IsTouchPanel"))
            {
                //启用软键盘
                if (m_sTitle == "数量")
                {
                    if (Screen.PrimaryScreen.WorkingArea.Width <= 800)
                    {
                        Point langIconLoc = this.Location;
                        KeyboardControl.OpenKeyboard(langIconLoc.X, this.Location.Y + this.Height, true, InputMode.Numeric, UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                    }
                    else
                    {
                        Point langIconLoc = this.Location;
                        KeyboardControl.OpenKeyboard(langIconLoc.X + this.Width, this.Location.Y, true, InputMode.Numeric, UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                    }
                }
                else
                {
                    Point langIconLoc = this.Location;
                    KeyboardControl.OpenKeyboard(langIconLoc.X, this.Location.Y + this.Height, true, InputMode.English, UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                KeyboardControl.AddParentHandle(this.Handle);
            }
            this.Activate();

            // These four titles use the text box; any other title focuses refControl.
            if (m_sTitle == "数量" || m_sTitle == "零售价" || m_sTitle == "组合数" || m_sTitle == "折扣卡卡号")
            {
                txtInput.Focus();
            }
            else
            {
                this.refControl.Focus();
            }
        }


        private void Form_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            if (UFIDA.Retail.Common.SysPara.GetBoolean("IsTouchPanel"))
                KeyboardControl.RemoveParentHandle(this.Handle);
            // Detaches the scale handler even if Deactivate already did; removing a handler that
            // is not attached does nothing.
            this.DeactiveDigitalScale();
        }

        #endregion

        private void ApplyUIText()
        {
            btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputBox_btnCancel_Text;

            btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputBox_btnOK_Text;

            refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputBox_refControl_Caption;

            refControl.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputBox_refControl_ToolTips;
        }

        #region 小键盘响应

        /// <summary>
        /// Runs on every activation: it opens the scale if needed, subscribes, and resets NetWeight
        /// to zero. Deactivate and FormClosed unsubscribe, which keeps subscriptions from piling up
        /// across activations.
        /// </summary>
        public void ActiveDigitalScale()
        {
            if (m_sTitle == "数量" && this.digitalScale != null)
            {
                if (!this.digitalScale.IsOpen)
                    this.digitalScale.Open();

                this.digitalScale.DigitalScaleDataChangeEvent += new DigitalScaleDataChangeEventHandler(DigitalScaleDataChangeEvent);
                this.digitalScale.NetWeight = 0.000M;
            }
        }

        public void DeactiveDigitalScale()
        {
            if (this.digitalScale != null)
                this.digitalScale.DigitalScaleDataChangeEvent -= new DigitalScaleDataChangeEventHandler(DigitalScaleDataChangeEvent);
        }

        private void DigitalScaleDataChangeEvent(object sender, DigitalScaleEventArgs e)
        {

            try
            {
                if (DigitalScaleDataChangeHandler == null)
                    DigitalScaleDataChangeHandler = new DigitalScaleDataChangeDelegate(InvokeDigitalData);

                // Invoke runs InvokeDigitalData on the form's UI thread, whichever thread raised
                // the event, and waits for it. Any exception, for example once the form's handle
                // is gone, is swallowed.
                this.Invoke(DigitalScaleDataChangeHandler, new object[] { e });
            }
            catch { }
        }
        private void InvokeDigitalData(DigitalScaleEventArgs e)
        {
            // Readings are ignored when the DigitalScaleReadMode system parameter is "1" or the
            // sale type is "1".
            if (Tools.GetStringSysPara("DigitalScaleReadMode") == "1")
            {
                return;
            }

			if ( saleType  == "1")
			{
				return ;
			}

            // Only positive net weights replace the text, formatted with SysPara.FormatQuantity().
            // Readings that convert to zero or less, including the 0.0 default, leave the text
            // untouched.
            if (Tools.ConvertToDouble(e.Net, 0.0) > 0)
                this.txtInput.Text = Tools.ConvertToDouble(e.Net, 0.0).ToString(SysPara.FormatQuantity());
        }

        private void frmInputBox_Activated(object sender, EventArgs e)
        {
            ActiveDigitalScale();
        }

        private void frmInputBox_Deactivate(object sender, EventArgs e)
        {
            DeactiveDigitalScale();
        }

        #endregion

    }
}
