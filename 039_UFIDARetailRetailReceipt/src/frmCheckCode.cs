/*
 * A modal dialog that requires an SMS verification code before the caller continues. The caller
 * sets strPhoneNum before showing it. Clicking the verification control sends a code to that
 * number and stores the returned code and phone on the control. OK then compares the typed value
 * against the stored code. The bCanClose flag blocks every close except a successful OK or a
 * Cancel. On touch panels the Shown handler centres the form with an on-screen numeric keyboard
 * below it, and FormClosed detaches that keyboard again.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.TouchKeys;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 验证码验证窗口
    /// </summary>
    public class frmCheckCode : UFormBase
    {
        /// <summary>
        /// Read by the Closing handler, which cancels any close while this is false; only the OK
        /// and Cancel paths set it to true.
        /// </summary>
        private bool bCanClose;
        private bool mustReferReturn;
        private UsingType usingType;
        private Label lblDesc;
		private System.ComponentModel.Container components = null;
        private string strParentCondition;
        private string strPassword;
        private string strOperatorID;
        private bool allowNegative;//启用负库存用户审核
        private Panel pnlValidPassword;
        private bool allowReturn;//允许退货
        /// <summary>
        /// Number the code is sent to; if it is null or empty when the user asks for a code, the
        /// send handler warns and stops.
        /// </summary>
        public string strPhoneNum;
        private ExVerifiControl controlVerifiCode;
        public DateTime dtLastUpdate;

		///// <summary>
		///// 清理所有正在使用的资源。
		///// </summary>
        protected override void Dispose( bool disposing )
		{
			if ( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

        public frmCheckCode()
        {
            this.InitializeComponent();
            this.ApplyUIText();
            // These override the designer values set in InitializeComponent (AutoCaptionWidth
            // false, EnableControl "False"), so they must run after it.
            controlVerifiCode.AutoCaptionWidth = true;
            controlVerifiCode.ShowIcon = true;
            controlVerifiCode.EnableControl = "True";
        }

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            lblDesc = new System.Windows.Forms.Label();
            pnlValidPassword = new System.Windows.Forms.Panel();
            controlVerifiCode = new UFIDA.Retail.Components.ExVerifiControl();
            MainPanel.SuspendLayout();
            BottomPanel.SuspendLayout();
            pnlValidPassword.SuspendLayout();
            SuspendLayout();
            // 
            // MainPanel
            // 
            MainPanel.Controls.Add(pnlValidPassword);
            MainPanel.Controls.Add(lblDesc);
            MainPanel.Size = new System.Drawing.Size(348, 120);
            // 
            // btnClose
            // 
            btnClose.Location = new System.Drawing.Point(294, 0);
            btnClose.Visible = false;
            // 
            // btnCancel
            // 
            btnCancel.Location = new System.Drawing.Point(192, 6);
            btnCancel.Text = "取消(&C)";
            btnCancel.Click += new System.EventHandler(btnCancel_Click);
            // 
            // btnOK
            // 
            btnOK.Location = new System.Drawing.Point(71, 8);
            btnOK.Text = "确定(&O)";
            btnOK.Click += new System.EventHandler(btnOK_Click);
            // 
            // BottomPanel
            // 
            BottomPanel.Location = new System.Drawing.Point(0, 148);
            BottomPanel.Size = new System.Drawing.Size(356, 57);
            // 
            // lblDesc
            // 
            lblDesc.BackColor = System.Drawing.SystemColors.Window;
            lblDesc.Dock = System.Windows.Forms.DockStyle.Top;
            lblDesc.Font = new System.Drawing.Font("宋体", 10.5F);
            lblDesc.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            lblDesc.Location = new System.Drawing.Point(0, 0);
            lblDesc.Name = "lblDesc";
            lblDesc.Size = new System.Drawing.Size(348, 52);
            lblDesc.TabIndex = 6;
            lblDesc.Text = "请输入验证码";
            lblDesc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // pnlValidPassword
            // 
            pnlValidPassword.Controls.Add(controlVerifiCode);
            pnlValidPassword.Dock = System.Windows.Forms.DockStyle.Top;
            pnlValidPassword.Location = new System.Drawing.Point(0, 52);
            pnlValidPassword.Name = "pnlValidPassword";
            pnlValidPassword.Padding = new System.Windows.Forms.Padding(4);
            pnlValidPassword.Size = new System.Drawing.Size(348, 142);
            pnlValidPassword.TabIndex = 5;
            // 
            // controlVerifiCode
            // 
            controlVerifiCode.AllowExclude = false;
            controlVerifiCode.AllowNull = false;
            controlVerifiCode.AutoCaptionWidth = false;
            controlVerifiCode.AutoTrim = true;
            controlVerifiCode.BackText = "";
            controlVerifiCode.Caption = "短信验证码:";
            controlVerifiCode.ClearTextWhenLeave = "true";
            controlVerifiCode.ColSpan = 1;
            controlVerifiCode.ControlValue = "";
            controlVerifiCode.EnableControl = "False";
            controlVerifiCode.FillControlOnTextLeave = true;
            controlVerifiCode.Format = null;
            controlVerifiCode.FormatType = null;
            controlVerifiCode.IgnoreTextChange = false;
            controlVerifiCode.InincludedSQL = "";
            controlVerifiCode.IsExclude = false;
            controlVerifiCode.IsSendOver = false;
            controlVerifiCode.LMark = "";
            controlVerifiCode.Location = new System.Drawing.Point(27, 23);
            controlVerifiCode.Margin = new System.Windows.Forms.Padding(4);
            controlVerifiCode.Name = "controlVerifiCode";
            controlVerifiCode.Operator = "";
            controlVerifiCode.ParentCondition = "";
            controlVerifiCode.Size = new System.Drawing.Size(280, 21);
            controlVerifiCode.TabIndex = 37;
            controlVerifiCode.TabStop = false;
            controlVerifiCode.TextMaxLen = "256";
            controlVerifiCode.ToolTips = "短信验证码:";
            controlVerifiCode.VerificationCode = "";
            controlVerifiCode.VerifiPhone = "";
            controlVerifiCode.onClick += new UFIDA.Retail.Components.CustomEventHandler(controlVerifiCode_onClick);
            // 
            // frmCheckCode
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            BackColor = System.Drawing.Color.White;
            ClientSize = new System.Drawing.Size(356, 205);
            ControlBox = false;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmCheckCode";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            Text = "短信验证";
            Shown += new System.EventHandler(frmCheckCode_Shown);
            FormClosed += new System.Windows.Forms.FormClosedEventHandler(frmCheckCode_FormClosed);
            Closing += new System.ComponentModel.CancelEventHandler(frmLocked_Closing);
            MainPanel.ResumeLayout(false);
            BottomPanel.ResumeLayout(false);
            pnlValidPassword.ResumeLayout(false);
            ResumeLayout(false);
        }
		#endregion

        private void frmLocked_Closing(object sender, CancelEventArgs e)
        {
            // Any close attempt that did not come through OK or Cancel, such as a call to Close
            // from elsewhere, is refused here.
            if (!this.bCanClose )
            {
                e.Cancel = true;
            }
        }
        private bool IsExpired(DateTime lastUpdated, int iExpired)
        {
            bool IsExpired = false;

            // A negative period means the value never expires. Example: lastUpdated 10 days ago
            // and iExpired 7 gives lastUpdated + 7 days, which is 3 days before now; the span is
            // -3 days, so the result is true.
            if (iExpired < 0)
            {
                return IsExpired;
            }

            TimeSpan spam = lastUpdated.AddDays( iExpired ).Subtract( DateTime.Now);
            if (spam.TotalDays < 0.0)
            {
                IsExpired = true;
            }
            return IsExpired;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            // Must be set before Close, otherwise the Closing handler cancels the close.
            bCanClose = true;
            this.Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            bool boolVerifi = Tools.GetBoolSysPara("OperatorVerifi");
            boolVerifi = true;
            if (boolVerifi)
            {
               // Checks run in order: empty input, then no successful send yet, then a mismatch;
               // each one warns and leaves the dialog open.
               if (controlVerifiCode.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning("请输入短信验证码！");
                    controlVerifiCode.SetFocus();
                    return;
                }
                // VerifiPhone is only filled after a successful send, so an empty value means no
                // code has been issued.
                if (controlVerifiCode.VerifiPhone.ToString() == "")
                {
                    RetailMessageBox.ShowWarning("请先发送手机短信验证码！");
                    return;
                }
                // Plain string comparison of the stored code against the typed text, so case and
                // any spacing must match exactly.
                if (controlVerifiCode.VerificationCode.ToString() != controlVerifiCode.ControlValue.ToString())
                {
                    RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                    controlVerifiCode.SetFocus();
                    return;
                }
                 this.DialogResult = DialogResult.OK;
                 bCanClose = true;
                 Close();
            }
        }
        //新增短信验证码处理事件。
       private void controlVerifiCode_onClick(object sender, gerenalEventAgrs e)
        {
            try
            {
                string strVerifiaction = "";
                string strMobiletel = ""; //信息接收人的移动电话
                strMobiletel =strPhoneNum;
                if (string.IsNullOrEmpty(strMobiletel))
                {
                    RetailMessageBox.ShowWarning("请先设置操作员移动电话号码。");
                    // Resets the control's sent state so the user can retry after a number is
                    // provided.
                    controlVerifiCode.IsSendOver = false;

                    return;
                }
                // The generated code comes back through strVerifiaction. If the call returns
                // false, nothing is stored and VerifiPhone stays empty, so OK keeps asking for a
                // send.
                if (VIPOnlineOperater.GetVerifiCodeToPhone(strMobiletel, VeriType.FAIL_SHIFT_RETURN.ToString(), ref strVerifiaction))
                {
                    controlVerifiCode.IsSendOver = true;
                    controlVerifiCode.VerificationCode = strVerifiaction;
                    controlVerifiCode.VerifiPhone = strMobiletel;
                }
            }
            catch (Exception ex)
            {
                // Any failure while sending is reported as a message rather than thrown out of the
                // click handler.
                RetailMessageBox.ShowException(ex.Message);
            }
        }
        //根据操作员名称 查询 操作员 手机   2012-04-12
        private string GetfchrMobilePhone(string fchrName)
        {
            // Single quotes are doubled so the name stays inside the SQL literal; a null name
            // becomes an empty string.
            string strSql = string.Format("select fchrMobilePhone from Operator where fchrName = '{0}'", (fchrName ?? string.Empty).Replace("'", "''"));
            try
            {
                string strConnection = SysPara.GetSysPara("SysConn").ToString();
                object objCount = SqlAccess.ExecuteScalar(strConnection, System.Data.CommandType.Text, strSql);
                // No matching row gives an empty string, and so does a SqlException caught below.
                if (objCount != null)
                {
                    return Tools.GetStringColumnValue(objCount.ToString());
                }
                else
                {
                    return string.Empty;
                }
            }
            catch (System.Data.SqlClient.SqlException)
            {
            }
            return string.Empty;
        }

        //检测该操作员是否还有可以修改删除销售记录行的权限
        private bool HasDeleteRowPower(string fchrName)
        {
            string strSql = string.Format("select fbitRetailDelete from Operator where fchrName = '{0}'", (fchrName ?? string.Empty).Replace("'", "''"));
            try
            {
                string strConnection = SysPara.GetSysPara("SysConn").ToString();
                object objCount = SqlAccess.ExecuteScalar(strConnection, System.Data.CommandType.Text, strSql);
                if (objCount != null)
                {
                    // Returns true only when a row exists and its column converts to true; a
                    // missing row or a SqlException gives false.
                    if(Tools.GetBoolColumnValue(objCount.ToString()))
                    {
                        return true;
                    }
                    return false;
                }
                else
                {
                    return false;
                }
            }
            catch (System.Data.SqlClient.SqlException)
            {
            }
            return false;
        }

        private void InitInput()
        {
        }

        private void txtPassword_Enter(object sender, EventArgs e)
        {
        }

        private void txtUserName_Enter(object sender, EventArgs e)
        {
        }

        private void txtPassword_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                // Enter moves focus to the OK button rather than confirming directly.
                btnOK.Select();
            }
        }

        private void txtUserName_KeyDown(object sender, KeyEventArgs e)
        {
        }

        private void frmCheckCode_Shown(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                int iWidth = this.Width;
                // The extra 184 reserves room for the keyboard so that the form and keyboard are
                // centred together. Example: a working height of 768 and a form height of 205 give
                // 389, so the form top is 189 and the keyboard opens at 394.
                int iHeight = this.Height + 184;
                int iScreenWidth = Screen.PrimaryScreen.WorkingArea.Width;
                int iScreenHeight = Screen.PrimaryScreen.WorkingArea.Height;
                this.Location = new System.Drawing.Point(this.Location.X, (iScreenHeight - iHeight) / 2);
                KeyboardControl.OpenKeyboard(this.Location.X, (iScreenHeight - iHeight) / 2 + this.Height, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                // Registers this window with the keyboard; FormClosed removes it under the same
                // IsTouchPanel check.
                KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        private void txtPassword1_Load(object sender, EventArgs e)
        {
           

        }
        private void frmCheckCode_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Mirrors the registration in the Shown handler so the keyboard stops tracking this
            // window once it has closed.
            if ((UFIDA.Retail.Common.SysPara.GetBoolean("IsTouchPanel")))
                KeyboardControl.RemoveParentHandle(this.Handle);
        }
        private void ApplyUIText()
        {
        }

    }

}
