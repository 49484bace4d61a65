/*
 * Modal dialog in which a second operator identifies themselves and is checked against the
 * permission required by the usingType chosen at construction: discount, returns, negative
 * quantity, opening the cash drawer or deleting a row. Picking an operator in refOperator raises
 * refEmployee_FillControl, which parses that operator's XML record into fields: id, decrypted
 * password, expiry and permission flags. OK either accepts a matching SMS code when the password
 * is blank, or runs CheckRight over those fields. The form closes only after a button handler sets
 * bCanClose, and the caller reads DialogResult. On touch panels a virtual keyboard is opened when
 * the form is shown and detached when it closes.
 */
using System;
using UFIDA.Retail.Components;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Xml;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;
using System.Data;
using System.Drawing;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.RetailReceipt
{
    public class frmInputOperator : UFormBase
	{
		/// <summary>
		/// Password validity period in days, read from fintExpired. The default of -1, or any
		/// negative value, turns off the expiry check in IsExpired.
		/// </summary>
		private int iExpired = -1; 
		/// <summary>
		/// Read by frmLocked_Closing: any close attempt is cancelled unless a button handler has
		/// set this to true first.
		/// </summary>
		private bool bCanClose = false;
        /// <summary>
        /// Filled from fbitAllowChange. When it is true, CheckRight refuses a ForReturnNormal
        /// request.
        /// </summary>
        private bool mustReferReturn;
        private UsingType usingType;
        private Label lblDesc;
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// SQL filter fragment given to refOperator so that only enabled operators can be picked.
        /// </summary>
        private string strParentCondition;
        /// <summary>
        /// Decrypted password of the selected operator, compared case-insensitively with the typed
        /// value in CheckRight.
        /// </summary>
        private string strPassword;
        /// <summary>
        /// Set from fchrId whenever an operator is filled. btnOK_Click refuses to go on while it is
        /// null or empty.
        /// </summary>
        private string strOperatorID;
        private bool allowNegative = false;

		/// <summary>
		/// Discount-mode constructor. It sets usingType to ForDiscount and shows the SMS
		/// verification control with its icon.
		/// </summary>
		public frmInputOperator()
		{
			InitializeComponent();
			ApplyUIText();
			this.usingType = UsingType.ForDiscount;
			
			lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0109;
			txtPassword1.EnableControl = "true";
			txtPassword1.TextBox.TextBox.PasswordChar = '*';
			strParentCondition = "  fbitEnabled=1 ";

            controlVerifiCode.AutoCaptionWidth = true;
            controlVerifiCode.ShowIcon = true;
            controlVerifiCode.EnableControl = "True";

            // refOperator is passed by ref, so the call may configure or replace the control. The
            // filter, focus colour and location assigned after it therefore apply to whichever
            // control results.
            RetailTools.SetRefControlType(ref refOperator);
			refOperator.ParentCondition = strParentCondition;
            this.refOperator.TextBox.Focus();

            refOperator.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            this.refOperator.FocusOnFilter = true;
            this.refOperator.Location = new System.Drawing.Point(32, 7);
		}

		/// <summary>
		/// In cash-drawer mode the form is retitled and SMS verification is hidden. The prompt is
		/// chosen per mode, and the three return modes share one message.
		/// </summary>
		public frmInputOperator(UsingType usingType)
		{
			InitializeComponent();
			ApplyUIText();
			this.usingType = usingType;
			if (usingType == UsingType.ForOpenCashDrawer)
           {
                this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0110;
                this.controlVerifiCode.Visible = false;
            }
			lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0109;
			if(usingType==UsingType.ForDeleteRow)
			{
				lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0380;
			}
			else if (usingType == UsingType.ForReturnMustRefer || usingType == UsingType.ForReturnNormal || usingType == UsingType.ForReturnUnkown)
			{
				lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0111;
			}
			strParentCondition = "  fbitEnabled=1 ";
			refOperator.ParentCondition = strParentCondition;

            this.refOperator.Focus();
		    txtPassword1.TextBox.TextBox.PasswordChar='*';
			#region 触屏改造,-----------操作员-------2012-02-16-------------------
            RetailTools.SetRefControlType(ref refOperator);
            #endregion
            this.refOperator.Location = new System.Drawing.Point(32, 7);
		}

        /// <summary>
        /// Set from fbitAllowReturn only when the mode is not discount. Both the return checks and
        /// the negative-quantity check require it.
        /// </summary>
        public bool AllowReturn
        {
            get { return allowReturn; }
            set { allowReturn = value; }
        }

        /// <summary>
        /// Counts only together with AllowReturn: ForCanNegative passes only when both are true.
        /// </summary>
        public bool AllowNegative
        {
            get { return allowNegative; }
            set { allowNegative = value; }
        }

        public bool MustRefer
        {
            get { return mustReferReturn; }
            set { mustReferReturn = value; }
        }

		/// <summary>
		/// Write-only prompt whose text depends on usingType. In discount mode "3" selects a fixed
		/// message and any other value is formatted into RES_STR_INFO_0112. Delete-row mode ignores
		/// the value, and every other mode appends it to RES_STR_INFO_0114. In discount mode a null
		/// value throws, because Equals is called on it.
		/// </summary>
		public string Desc
		{
			set
			{
				if (usingType == UsingType.ForDiscount)
				{
                    if (value.Equals("3"))
                    {
						lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0111;
					}
					else
					{
						lblDesc.Text = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0112,value);
					}
				}
				else if(usingType==UsingType.ForDeleteRow)
				{
					lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0380;
				}
				else
				{
                    lblDesc.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0114 +value;
				}
			}
		}

		bool mCheckAll;

		/// <summary>
		/// In discount mode, when this is true CheckRight refuses an operator whose DiscountType is
		/// 2.
		/// </summary>
		public bool CheckAll
		{
			get { return mCheckAll; }
			set { mCheckAll = value; }
		}
		
		/// <summary>
		/// This and the two limits below are filled from fintDiscountRatio,
		/// fintDiscountRatioHighLimit and fintDiscountSum in discount mode. CheckRight does not
		/// consult them; they are exposed for the caller.
		/// </summary>
		double mMinDiscountRate;

		public double MinDiscountRate
		{
			get { return mMinDiscountRate; }
			set { mMinDiscountRate = value; }
		}
		
		double mMaxDiscountRate;

		public double MaxDiscountRate
		{
			get { return mMaxDiscountRate; }
			set { mMaxDiscountRate = value; }
		}

		double mMaxDiscount;

		public double MaxDiscount
		{
			get { return mMaxDiscount; }
			set { mMaxDiscount = value; }
		}
		int mDiscountType;

		/// <summary>
		/// Filled from fintDiscountType. A value of 0 refuses any discount, and 2 is refused when
		/// CheckAll is set.
		/// </summary>
		public int DiscountType
		{
			get { return mDiscountType; }
			set { mDiscountType = value; }
		}

        string m_OtherOperator;
        /// <summary>
        /// Name (fchrName) of the selected operator, overwritten on every fill.
        /// </summary>
        public string OtherOperator
        {
            set { m_OtherOperator = value; }
            get { return m_OtherOperator; }
        }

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
            this.lblDesc = new System.Windows.Forms.Label();
            this.refOperator = new UFIDA.Retail.Components.URefControl();
            this.pnlValidPassword = new System.Windows.Forms.Panel();
            this.controlVerifiCode = new UFIDA.Retail.Components.ExVerifiControl();
            this.txtPassword1 = new UFIDA.Retail.Components.UTextInfo();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.pnlValidPassword.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.pnlValidPassword);
            this.MainPanel.Controls.Add(this.lblDesc);
            this.MainPanel.Size = new System.Drawing.Size(348, 193);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(294, 0);
            this.btnClose.Visible = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(192, 6);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(71, 8);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 221);
            this.BottomPanel.Size = new System.Drawing.Size(356, 57);
            // 
            // lblDesc
            // 
            this.lblDesc.BackColor = System.Drawing.SystemColors.Window;
            this.lblDesc.Dock = System.Windows.Forms.DockStyle.Top;
            this.lblDesc.Font = new System.Drawing.Font("宋体", 10.5F);
            this.lblDesc.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.lblDesc.Location = new System.Drawing.Point(0, 0);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(348, 52);
            this.lblDesc.TabIndex = 6;
            this.lblDesc.Text = "labDesc";
            this.lblDesc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // refOperator
            // 
            this.refOperator.AllowExclude = false;
            this.refOperator.AllowNull = false;
            this.refOperator.AlwaysShowSelForm = false;
            this.refOperator.AutoCaptionWidth = false;
            this.refOperator.AutoTrim = true;
            this.refOperator.BackColor = System.Drawing.Color.White;
            this.refOperator.BackText = "";
            this.refOperator.Caption = "操作员";
            this.refOperator.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.refOperator.ClearTextWhenLeave = "true";
            this.refOperator.ColSpan = 1;
            this.refOperator.ControlValue = "";
            this.refOperator.CustomDataGridDoubleClick = false;
            this.refOperator.CustomSQL = null;
            this.refOperator.CustomWhereCondition = null;
            this.refOperator.EnableControl = "True";
            this.refOperator.FillControlOnTextLeave = true;
            this.refOperator.FocusOnFilter = true;
            this.refOperator.Font = new System.Drawing.Font("宋体", 10.5F);
            this.refOperator.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.refOperator.Format = null;
            this.refOperator.FormatType = null;
            this.refOperator.IgnoreTextChange = false;
            this.refOperator.InincludedSQL = "";
            this.refOperator.InitControlValueSQL = null;
            this.refOperator.IsExclude = false;
            this.refOperator.IsGetNameByID = false;
            this.refOperator.IsShowType = false;
            this.refOperator.IsTouchPanelStyle = true;
            this.refOperator.LMark = "";
            this.refOperator.Location = new System.Drawing.Point(32, 7);
            this.refOperator.MaxSelectCount = 2147483647;
            this.refOperator.MultiSelect = 0;
            this.refOperator.Name = "refOperator";
            this.refOperator.Operator = "";
            this.refOperator.PageNumber = null;
            this.refOperator.ParentCondition = "";
            this.refOperator.ParserParentCondition = "";
            this.refOperator.QueryValue = "{##}{##}";
            this.refOperator.RefElementHeight = 60;
            this.refOperator.RefElementWidth = 80;
            this.refOperator.RefID = "";
            this.refOperator.RefName = "";
            this.refOperator.RefNo = "";
            this.refOperator.ResultXMl = "";
            this.refOperator.RMark = "";
            this.refOperator.SelectedDataSet = null;
            this.refOperator.SelectedPanelHeight = 100;
            this.refOperator.SelectedPanelVisible = false;
            this.refOperator.SelectForm = null;
            this.refOperator.SelectFormHeight = 480;
            this.refOperator.SelectFormWidth = 640;
            this.refOperator.ShowBtnClear = true;
            this.refOperator.ShowFilterCondition = true;
            this.refOperator.Size = new System.Drawing.Size(280, 33);
            this.refOperator.TabIndex = 0;
            this.refOperator.TempalteID = "ref_Operator";
            this.refOperator.TextMaxLen = "256";
            this.refOperator.ToolTips = "操作员";
            this.refOperator.TypeTemplateID = "";
            this.refOperator.UseTextValue = false;
            this.refOperator.Enter += new System.EventHandler(this.txtUserName_Enter);
            this.refOperator.FillControl += new UFIDA.Retail.Components.CustomEventHandler(this.refEmployee_FillControl);
            // 
            // pnlValidPassword
            // 
            this.pnlValidPassword.Controls.Add(this.controlVerifiCode);
            this.pnlValidPassword.Controls.Add(this.txtPassword1);
            this.pnlValidPassword.Controls.Add(this.refOperator);
            this.pnlValidPassword.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlValidPassword.Location = new System.Drawing.Point(0, 52);
            this.pnlValidPassword.Name = "pnlValidPassword";
            this.pnlValidPassword.Padding = new System.Windows.Forms.Padding(4);
            this.pnlValidPassword.Size = new System.Drawing.Size(348, 142);
            this.pnlValidPassword.TabIndex = 5;
            // 
            // controlVerifiCode
            // 
            this.controlVerifiCode.AllowExclude = false;
            this.controlVerifiCode.AllowNull = false;
            this.controlVerifiCode.AutoCaptionWidth = false;
            this.controlVerifiCode.AutoTrim = true;
            this.controlVerifiCode.BackText = "";
            this.controlVerifiCode.Caption = "短信验证码:";
            this.controlVerifiCode.ClearTextWhenLeave = "true";
            this.controlVerifiCode.ColSpan = 1;
            this.controlVerifiCode.ControlValue = "";
            this.controlVerifiCode.FillControlOnTextLeave = true;
            this.controlVerifiCode.Format = null;
            this.controlVerifiCode.FormatType = null;
            this.controlVerifiCode.IgnoreTextChange = false;
            this.controlVerifiCode.InincludedSQL = "";
            this.controlVerifiCode.IsExclude = false;
            this.controlVerifiCode.IsSendOver = false;
            this.controlVerifiCode.LMark = "";
            this.controlVerifiCode.Location = new System.Drawing.Point(32, 106);
            this.controlVerifiCode.Margin = new System.Windows.Forms.Padding(4);
            this.controlVerifiCode.Name = "controlVerifiCode";
            this.controlVerifiCode.Operator = "";
            this.controlVerifiCode.ParentCondition = "";
            this.controlVerifiCode.Size = new System.Drawing.Size(280, 21);
            this.controlVerifiCode.TabIndex = 36;
            this.controlVerifiCode.TabStop = false;
            this.controlVerifiCode.TextMaxLen = "256";
            this.controlVerifiCode.ToolTips = "短信验证码:";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.onClick += new UFIDA.Retail.Components.CustomEventHandler(this.controlVerifiCode_onClick);
            // 
            // txtPassword1
            // 
            this.txtPassword1.AllowChars = "";
            this.txtPassword1.AllowSpace = false;
            this.txtPassword1.AutoCaptionWidth = false;
            this.txtPassword1.AutoTitleWidth = "False";
            this.txtPassword1.BackColor = System.Drawing.Color.Transparent;
            this.txtPassword1.BackText = null;
            this.txtPassword1.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtPassword1.Caption = "密码";
            this.txtPassword1.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtPassword1.ColSpan = 1;
            this.txtPassword1.DenyChars = "";
            this.txtPassword1.EnableControl = "True";
            this.txtPassword1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtPassword1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(87)))), ((int)(((byte)(86)))), ((int)(((byte)(86)))));
            this.txtPassword1.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtPassword1.InincludedSQL = "";
            this.txtPassword1.Location = new System.Drawing.Point(32, 50);
            this.txtPassword1.Name = "txtPassword1";
            this.txtPassword1.QueryValue = "";
            this.txtPassword1.Size = new System.Drawing.Size(280, 35);
            this.txtPassword1.TabIndex = 2;
            this.txtPassword1.TextDataType = "text";
            this.txtPassword1.TextImeMode = "NoControl";
            this.txtPassword1.TextMaxLen = "256";
            this.txtPassword1.ToolTips = "密码";
            this.txtPassword1.Validation = false;
            this.txtPassword1.Load += new System.EventHandler(this.txtPassword1_Load);
            this.txtPassword1.Enter += new System.EventHandler(this.txtPassword_Enter);
            // 
            // frmInputOperator
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(356, 278);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmInputOperator";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "更改操作员";
            this.Shown += new System.EventHandler(this.frmInputOperator_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmInputOperator_FormClosed);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.frmLocked_Closing);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.pnlValidPassword.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

		private void frmLocked_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Cancels every close attempt until btnCancel_Click or btnOK_Click has set bCanClose.
			if (!bCanClose)
				e.Cancel = true;
		}
		#region pubMethod
		//检查失效
		private bool IsExpired(DateTime lastUpdated, int iExpired)
		{
			bool bExpired = false;
			// A negative period means the password never expires.
			if (iExpired < 0) return bExpired;
			TimeSpan span;
			// The password counts as expired once lastUpdated plus iExpired days lies before now.
			// For example, updated on the 1st with a 30-day period, the span turns negative after
			// the 31st. With DateTime.MinValue, which is set when fdtmLastUpdated is empty, any
			// period that ends before today counts as expired.
			span = lastUpdated.AddDays(iExpired).Subtract(DateTime.Now);
			if (span.TotalDays < 0)
				bExpired = true;
			return bExpired;
		}
		#endregion
		#region 事件处理
		/// <summary>
		/// 取消按钮
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			// bCanClose must be set before Close, or frmLocked_Closing cancels the close.
			bCanClose = true;
			this.Close();	    
		}
		/// <summary>
		/// 确认按钮
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			// No operator has been filled from the reference control yet.
			if (strOperatorID == "" || strOperatorID == null)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0115);
                this.refOperator.TextBox.Focus();
				return;
			}
            string strMsg = "";
            bool b = Tools.GetBoolSysPara("OperatorVerifi");
            b = true;
            // With the password left blank, the SMS path is taken. The typed code must equal the
            // one stored when the SMS was sent, and a match closes with OK directly, returning
            // before CheckRight is called.
            if (b && string.IsNullOrEmpty(this.txtPassword1.ControlValue))
           {
                if (this.controlVerifiCode.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning( "请输入操作员密码或短信验证码！");
                    controlVerifiCode.SetFocus();
                    return;
                }
                else if (this.controlVerifiCode.VerifiPhone.ToString() == "") 
                {
                    RetailMessageBox.ShowWarning("请先发送手机短信验证码！");
                    return;
                }
                else if (this.controlVerifiCode.VerificationCode.ToString() != this.controlVerifiCode.ControlValue.ToString())
                {
                    RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                    controlVerifiCode.SetFocus();
                    return;
                }
                bCanClose = true;
                this.DialogResult = System.Windows.Forms.DialogResult.OK;
                this.Close();
                return;
            }

            // CheckRight leaves strMsg empty on success. Otherwise the message is shown and
            // InitInput clears the operator and password so the user starts over.
            CheckRight(ref strMsg);
            if (string.IsNullOrEmpty(strMsg))
            {
                bCanClose = true;
                this.DialogResult = System.Windows.Forms.DialogResult.OK;
                this.Close();
            }
            else
            {
                RetailMessageBox.ShowWarning(strMsg);
                InitInput();
                bCanClose = false;
            }
		}

		/// <summary>
		/// The checks run in order and stop at the first failure: password, then expiry, then the
		/// permission tied to usingType. strMsg stays empty only if every check passes. Modes not
		/// listed here are checked for password and expiry only.
		/// </summary>
		private void CheckRight(ref string strMsg)
		{
			if (string.Compare(txtPassword1.ControlValue, strPassword, true) == 0)
				strMsg = "";
			else
			{
				strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0116; //操作员口令错误
				return;
			}
			if (IsExpired(dtLastUpdate, iExpired))
			{
				strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0117;
				return;
			}			
			if(usingType == UsingType.ForDiscount)
			{
				if (DiscountType == 0)
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0118;
					return;
				}
				if (CheckAll && DiscountType == 2)
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0119;
					return;
				}
			}
			else if(usingType == UsingType.ForReturnMustRefer || usingType == UsingType.ForReturnNormal || usingType == UsingType.ForReturnUnkown)
			{
                strParentCondition += " AND fbitAllowReturn!=0 ";
                if (!AllowReturn)
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0120;
					return;
				}
				if (usingType == UsingType.ForReturnNormal && MustRefer)
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0121;
					return;
				}
			}
			else if(usingType == UsingType.ForCanNegative)
			{
				// Both flags are needed: AllowReturn true with AllowNegative false still fails.
				if (!(AllowReturn && AllowNegative))
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0122;
					return;
				}
			}
			else if(usingType == UsingType.ForOpenCashDrawer)
			{
				// allowOpenDrawer comes from fbitAllowOpenDrawer in the filled XML.
				if (!allowOpenDrawer)
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0123;
					return;
				}
			}
			else if(usingType == UsingType.ForDeleteRow)
			{
				// Delete permission is not in the filled XML, so it is read from the Operator
				// table using the displayed operator name.
				if (!HasDeleteRowPower(this.refOperator.RefName))
				{
					strMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0381;
					return;
				}				
			}
		}

        //短信验证码

        private void controlVerifiCode_onClick(object sender, gerenalEventAgrs e)
        {
            // Sends an SMS code to the selected operator's mobile phone. Every early exit resets
            // IsSendOver to false. Only on success are the generated code and phone stored in the
            // control, where btnOK_Click compares against them.
            try
            {
                string strVeri = "", strFchrMobilePhone = "";

                if (string.IsNullOrEmpty(this.refOperator.RefName))
                {
                    RetailMessageBox.ShowWarning("请输入操作员！");
                    controlVerifiCode.IsSendOver = false;
                    return;
                }
                else
                {
                    strFchrMobilePhone = GetfchrMobilePhone(this.refOperator.RefName);
                    if (string.IsNullOrEmpty(strFchrMobilePhone))
                    {
                        RetailMessageBox.ShowWarning("请先设置操作员移动电话号码。");
                        controlVerifiCode.IsSendOver = false;
                        return;
                    }
                }

                //发送验证码短信，调用VIP接口
                if (VIPOnlineOperater.GetVerifiCodeToPhone(strFchrMobilePhone, "999", ref strVeri))
                {
                    // VerificationCode and VerifiPhone are the values btnOK_Click checks before
                    // accepting an SMS login.
                    this.controlVerifiCode.IsSendOver = true;
                    this.controlVerifiCode.VerificationCode = strVeri;
                    this.controlVerifiCode.VerifiPhone = strFchrMobilePhone;
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                return;
            }
        }

        //根据 操作员，获取 操作员的 移动电话 号码；
        private string GetfchrMobilePhone(string fchrName)
        {
            // Parameterised lookup by operator name on the SysConn connection, with a null name
            // sent as an empty string. A missing row or a SqlException both give an empty string,
            // which the caller treats as no phone set.
            string sql = "select fchrMobilePhone from Operator where fchrName = @fchrName";
            try
            {
                string connStr = SysPara.GetSysPara("SysConn").ToString();
                object fchrMobilePhone = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(connStr, CommandType.Text, sql, new SqlParameter("@fchrName", fchrName ?? string.Empty));
                if (fchrMobilePhone != null)
                {
                    return Tools.GetStringColumnValue(fchrMobilePhone.ToString());
                }
                else
                    return string.Empty;
            }
            catch (SqlException)
            {
            }
            return string.Empty;
        }

		private bool HasDeleteRowPower(string fchrName)
		{
			// Same lookup for fbitRetailDelete. No row, a false value or a SqlException all mean
			// the operator lacks delete permission.
			string sql = "select fbitRetailDelete from Operator where fchrName = @fchrName";
			try
			{
				string connStr = SysPara.GetSysPara("SysConn").ToString();
				object fbitRetailDelete = SqlAccess.ExecuteScalar(connStr, CommandType.Text, sql, new SqlParameter("@fchrName", fchrName ?? string.Empty));
				if (fbitRetailDelete != null)
				{
					if(Tools.GetBoolColumnValue(fbitRetailDelete.ToString()))
					{
						return true;
					}
					else
					{
						return false;
					}
				}
				else
					return false;
			}
			catch (SqlException)
			{
			}
			return false;
		}


		#region 初始化
		//初始化输入界面
		private void InitInput()
		{
			// Clears the password and every identifying field of refOperator. strOperatorID and
			// the other values filled from XML are left as they are until another operator is
			// filled.
			txtPassword1.ControlValue = string.Empty;

			refOperator.ControlValue = string.Empty;
			refOperator.RefID = "";
			refOperator.RefName = "";
			refOperator.RefNo = "";
			refOperator.Select();
			refOperator.Focus();
		}
		#endregion
		#endregion

		private void txtPassword_Enter(object sender, System.EventArgs e)
		{
		}

		private void txtUserName_Enter(object sender, System.EventArgs e)
		{
			// Selects all existing text on entry, so typing replaces it.
			refOperator.TextBox.TextBox.SelectionStart = 0;
			refOperator.TextBox.TextBox.SelectionLength = refOperator.TextBox.Text.Length;
		}

		private void txtPassword_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			if(e.KeyCode == Keys.Return)
			{
				btnOK.Select();
			}


		}

		private void txtUserName_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
		}

        #region 触屏改为操作员输入方式,2012-02-21----------------------------------------
		/// <summary>
		/// Runs when the reference control resolves an operator and delivers its record as XML.
		/// Each child element is read by name. A missing element throws inside the try, and the
		/// catch reports it; fields read before that point keep their new values and later ones
		/// keep their old values.
		/// </summary>
		private void refEmployee_FillControl(object sender, gerenalEventAgrs e)
		{
			try
			{
				// An empty payload leaves all previously filled values in place.
				if (string.IsNullOrEmpty(e.Xml))
				{
					return;
				}
                XmlDocument tmpXmlDoc = new XmlDocument();
				tmpXmlDoc.LoadXml(e.Xml);
                XmlElement root = tmpXmlDoc.DocumentElement;
                XmlNode xnodetemp = null;
				xnodetemp = root.SelectSingleNode("fintExpired");//随机密码有效期
				iExpired = Convert.ToInt32(xnodetemp.InnerXml);
				xnodetemp = root.SelectSingleNode("fdtmLastUpdated");//最后修改时间
				// An empty last-update time becomes DateTime.MinValue, which feeds IsExpired.
				if(xnodetemp.InnerXml == "" || xnodetemp.InnerXml == null)
				{
					dtLastUpdate = DateTime.MinValue;
				}
				else
				{
					dtLastUpdate = DateTime.Parse(xnodetemp.InnerXml);
				}
				xnodetemp = root.SelectSingleNode("fbitAllowOpenDrawer");
				allowOpenDrawer = Tools.GetBoolColumnValue(xnodetemp.InnerXml);
				// Discount mode reads only the discount limits, and other modes read only the
				// return flags. So the flags of the mode not in use keep their previous values.
				if (this.usingType == UsingType.ForDiscount)
				{
                    xnodetemp = root.SelectSingleNode("fchrName");
					OtherOperator = Tools.GetStringColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fintDiscountType");
					DiscountType = Tools.GetIntColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fintDiscountRatio");
					MinDiscountRate = Tools.GetDblColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fintDiscountSum");
					MaxDiscount = Tools.GetDblColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fintDiscountRatioHighLimit");
					MaxDiscountRate = Tools.GetDblColumnValue(xnodetemp.InnerXml);
				}
				else
				{
					xnodetemp = root.SelectSingleNode("fbitAllowReturn");
					AllowReturn = Tools.GetBoolColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fbitAllowNegative");
					AllowNegative = Tools.GetBoolColumnValue(xnodetemp.InnerXml);
					xnodetemp = root.SelectSingleNode("fbitAllowChange");
					MustRefer = Tools.GetBoolColumnValue(xnodetemp.InnerXml);
				}
				xnodetemp = root.SelectSingleNode("fchrId");
				strOperatorID = Tools.GetStringColumnValue(xnodetemp.InnerXml);
				xnodetemp = root.SelectSingleNode("fchrName");
				OtherOperator = Tools.GetStringColumnValue(xnodetemp.InnerXml);
				xnodetemp = root.SelectSingleNode("fchrSalt");
				string fchrSalt = Tools.GetStringColumnValue(xnodetemp.InnerXml);
				xnodetemp = root.SelectSingleNode("fchrPassword");//操作员口令
				strPassword = Tools.GetStringColumnValue(xnodetemp.InnerXml);
				// The stored password is decrypted with the operator's salt so that CheckRight can
				// compare it with the typed value.
				strPassword = Tools.Decrypt(strPassword, fchrSalt);
				xnodetemp = null;
				tmpXmlDoc = null;
			}
			catch (Exception ex)
			{
				RetailMessageBox.ShowException(ex.ToString());
			}
		}
        #endregion

        private void frmInputOperator_Shown(object sender, System.EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                // The form top is set to (working-area height - (form Height + 184)) / 2. For
                // example, Height 300 and a working area of 1040 give nLeft 484 and top 278, and
                // the keyboard opens at the form's left edge at y 578.
                int nLeft = this.Height;

                nLeft += 184;
                int   height   =   System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height;
                this.Location = new System.Drawing.Point(this.Location.X, (height - nLeft) / 2);
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(this.Location.X, ((height - nLeft) / 2) + this.Height, true, UFIDA.Retail.TouchKeys.InputMode.English, UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                // Registers this form's handle with the keyboard; the registration is removed in
                // frmInputOperator_FormClosed.
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
            this.refOperator.Focus();
        }

        private void txtPassword1_Load(object sender, EventArgs e)
        {

        }

        private void frmInputOperator_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                // Undoes the registration made on Shown, guarded by the same IsTouchPanel
                // parameter.
                UFIDA.Retail.TouchKeys.KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }

        /// <summary>
        /// 给界面控件赋值
        /// </summary>
        private void ApplyUIText()
        {
            // Both constructors call this right after InitializeComponent, replacing the designer
            // captions with resource strings. The cash-drawer constructor then overrides the title
            // once more.
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_btnOK_Text;
            this.refOperator.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_refOperator_Caption;
            this.refOperator.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_refOperator_ToolTips;
            this.txtPassword1.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_txtPassword1_Caption;
            this.txtPassword1.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_txtPassword1_ToolTips;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputOperator_Text;
        }

        private Panel pnlValidPassword;
        private URefControl refOperator;
        private UTextInfo txtPassword1;
        ExVerifiControl controlVerifiCode;
        private bool allowReturn;//登录使用。
        /// <summary>
        /// Last password change time, filled from fdtmLastUpdated and checked against iExpired in
        /// IsExpired.
        /// </summary>
        public DateTime dtLastUpdate;

        /// <summary>
        /// 是否允许开钱箱
        /// </summary>
        bool allowOpenDrawer;
    }
}
