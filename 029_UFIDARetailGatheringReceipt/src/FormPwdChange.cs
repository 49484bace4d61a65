/*
 * Runs a modal dialog that changes the password of a stored-value card. The card number arrives in
 * one of three ways: typed, polled from a card reader by timer1, or collected keystroke by
 * keystroke in a capture mode. BtnQuery_Click then looks the card up, optionally through
 * FormPwdInput, and records its code in cardCode. btnDoChange_Click checks the two new-password
 * boxes, sends the change through SavingCardOperator.DoCardPasswordChange and, for a card read
 * from the reader, can also write the encrypted password onto the card. The handlers share
 * cardCode, isRead/stringreadcard, isCardChanged and the reader flags isopenReadEquipment and
 * TimerTranFlag.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.NPos;
using UFIDA.Retail.GatheringReceipt.business;

namespace UFIDA.Retail.GatheringReceipt
{
	public partial class FormPwdChange : Form
	{
		/// <summary>
		/// Card identifier that the reader returned with the last card number placed in the box; it
		/// is passed to FormPwdInput and CardQueryClientInfo.
		/// </summary>
		private string strSCID = "";
      /// <summary>
      /// Set by every card-text change once ClearValue(true) hooks the handler. It is cleared by
      /// ClearValue and when FormPwdInput returns OK, and it gates both the auto-query on leave and
      /// the voice prompt.
      /// </summary>
      private bool isCardChanged = false;
      ReadCardBaseFactory cardcom = null;
		IReadCardBase Icardcom = null;
		/// <summary>
		/// True only after OpenEquipment succeeded; ReadCardByEquipment turns it off after a slow
		/// empty read.
		/// </summary>
		private bool isopenReadEquipment;
      /// <summary>
      /// False selects keystroke-capture mode, where timer ticks turn pressTempString into a card
      /// number.
      /// </summary>
      private bool OnlyWriteByInPutRate = true;
		/// <summary>
		/// Guard so that a tick never starts a read while the previous one is still running:
		/// timer1_Tick clears it before reading and ReadCardByEquipment sets it again.
		/// </summary>
		private bool TimerTranFlag = false;//上一次事件是否完成
      /// <summary>
      /// Letters and digits typed into the card box in StoredCardMode "1", held here instead of in
      /// the box until the timer flushes them.
      /// </summary>
      private string pressTempString = "";
		public bool isStop = false;
      /// <summary>
      /// True when the current card text came from the reader; BtnQuery_Click clears it if the text
      /// no longer matches stringreadcard.
      /// </summary>
      private bool isRead = false;
      UFIDA.Retail.GatheringReceipt.business.BusinesOperate businesOperate = new UFIDA.Retail.GatheringReceipt.business.BusinesOperate();
        
		/// <summary>
		/// Code of the card confirmed by the last successful query; btnDoChange_Click requires it
		/// to equal the current card text.
		/// </summary>
		public string cardCode = "";
		public string flotAmount = "";
		public string phone = "";
		public string customerName = "";
		string stringreadcard = "";

		/// <summary>
		/// The order matters: the reader is opened and timer1 may be started before InitStatus
		/// calls ClearValue(true), which hooks the change tracking and empties the fields.
		/// </summary>
		public FormPwdChange()
		{
			InitializeComponent();
            ApplyUIText();
            this.Shown += new EventHandler(FormPwdChange_Shown);
			this.InitReadEquipment();
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            InitBusinessControl();
            InitStatus();
		}

        void FormPwdChange_Shown(object sender, EventArgs e)
        {
            // Applied once the form is visible, to the inner text box rather than the wrapper
            // whose ImeMode the designer set.
            txtCardCode.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
        }

        /// <summary>
        /// 密码框获得焦点时的控制
        /// </summary>
        private void InitBusinessControl()
        {
            // Both password boxes share one Enter handler that plays a spoken prompt.
            txtPwd.Enter += new EventHandler(TextBox_Enter);
            txtPwdConfirm.Enter += new EventHandler(TextBox_Enter);
        }

        /// <summary>
        /// 输入新密码时提示
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TextBox_Enter(object sender, EventArgs e)
        {
            // The prompt plays only when a card has been queried, its text has not changed since,
            // and the entered box is still empty. txtPwd gets InputPW1 and the confirm box gets
            // InputPW2, through the player that FormPwdInput exposes.
            ExTextBox oExTextBox = sender as ExTextBox;
            if (!string.IsNullOrEmpty(cardCode) && !isCardChanged
                && (string.IsNullOrEmpty(oExTextBox.ControlValue)))
            {
                if (oExTextBox.Name == "txtPwd")
                {
                    FormPwdInput.player.Stream = Properties.Resources.InputPW1;
                }
                else
                {
                    FormPwdInput.player.Stream = Properties.Resources.InputPW2;
                }
                try
                {
                    FormPwdInput.player.Play();
                }
                catch (Exception ex)
                {
                    // A playback failure is only logged, so the focus change still completes.
                    Logger.WriteLine(ex.ToString());
                }
            }
        }

		private void SetValue(DataRow dr)
		{
			// A null row leaves cardCode as it was, so an earlier card stays current.
			if (dr != null)
			{
				this.cardCode = Tools.GetStringColumnValue(dr["fchrStoredCardCode"]);
			}
		}

		/// <summary>
		/// 卡号查询事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void BtnQuery_Click(object sender, EventArgs e)
		{
            // A reader-filled number that the user has since edited no longer counts as read,
            // which later affects the offline-card checks in btnDoChange_Click.
            if (isRead && stringreadcard != txtCardCode.TextBox.Text.Trim()) {
                isRead = false;
            }
			string CardCode = "";
			CardCode = txtCardCode.TextBox.Text.Trim();
			string errMessage = "";
			string CardPWD = null;
			// With the StoredCardConsumeNeedPwd parameter on, FormPwdInput verifies the old
			// password and supplies the card row; otherwise the card is looked up directly with a
			// null password.
			if (!String.IsNullOrEmpty(CardCode))
			{
                //卡号不为空时
                //看是否需要密码
                if (Tools.GetBoolSysPara("StoredCardConsumeNeedPwd"))
                {
                    //弹出储值卡密码文本框
                    FormPwdInput frm = new FormPwdInput();
                    frm.Icardcom = Icardcom;
                    frm.StartPosition = FormStartPosition.CenterScreen;
                    frm.CardCode = txtCardCode.ControlValue.Trim();
                    frm.SCID = strSCID;
                    if (DialogResult.OK == frm.ShowDialog())
                    {
                        //显示信息
                        isCardChanged = false;
                        CardPWD = frm.Password;
                        // Only an OK result updates cardCode and moves focus to the new-password
                        // box; a cancel returns focus to the card number with its text selected.
                        SetValue(frm.CardRow);
                        txtPwd.Select();
                        txtPwd.TextBox.Focus();
                        txtPwd.TextBox.SelectAll();
                    }
                    else
                    {
                        txtCardCode.Select();
                        txtCardCode.TextBox.Focus();
                        txtCardCode.TextBox.SelectAll();

                    }
                }
                else
                {
                    //不需要密码直接查询卡信息
                    DataTable storedCardClientInfo = SavingCardOperator.CardQueryClientInfo(CardCode, CardPWD, out errMessage, strSCID);
                    // A lookup error is shown and the method stops before the rows are inspected,
                    // leaving cardCode and focus unchanged.
                    if (errMessage.Length > 0)
                    {
                        RetailMessageBox.ShowExclamation(errMessage);
                        return;
                    }
                    if (storedCardClientInfo != null && storedCardClientInfo.Rows.Count > 0)
                    {
                        SetValue(storedCardClientInfo.Rows[0]);
                        txtPwd.Select();
                        txtPwd.TextBox.Focus();
                        txtPwd.TextBox.SelectAll();
                    }
                    else
                    {
                        // An empty result means the card was not found; cardCode keeps any earlier
                        // value.
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0026);
                        txtCardCode.Select();
                        txtCardCode.TextBox.Focus();
                        txtCardCode.TextBox.SelectAll();

                    }
                }
            }
			else
			{
				// An empty or blank card number only shows a message; nothing is queried.
				RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0052);
			}
		}

        public DialogResult MessageClert(string message, string titile)
        {
            // Yes/No question box with the given text and caption.
            return MessageBox.Show(message, titile, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }

		/// <summary>
		/// 退出事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnClose_Click(object sender, EventArgs e)
		{
			// Close raises FormClosing, which shuts the reader and stops timer1 before the form is
			// disposed.
			this.Close();
			this.Dispose();
		}
		/// <summary>
		/// 清空值
		/// </summary>
		private void ClearValue(bool isInit)
		{
			// Resets the form for the next card; the four fields are cleared even on success so
			// the operator starts from the card number.
			isCardChanged = false;
			if (isInit)
			{
				// Called with true only from InitStatus, because each call with true adds one more
				// TextChanged subscription.
				this.txtCardCode.TextChanged += new CustomEventHandler(txtCardCode_TextChanged);
			}
			this.txtPwd.TextBox.Text = "";
			this.txtPwdConfirm.TextBox.Text = "";
			this.txtCardCode.TextBox.Text = "";
			this.txtCardCode.TextBox.Focus(); //光标默认定位在卡号文本框
            txtCardCode.Select();
			txtCardCode.TextBox.Focus();
            isRead = false;
		}

		/// <summary>
		/// 加载信息状态栏
		/// </summary>
		private void InitStatus()
		{
			//加载班次信息
			ClearValue(true);
			// The status labels are filled from system parameters; these texts replace those that
			// ApplyUIText set earlier.
			staSquad.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0041, Tools.GetStringSysPara("班次名称"));
			staOpertor.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0043, Tools.GetStringSysPara("操作员名称"));
			staStoreType.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0044, Tools.GetStringSysPara("StoreType"));
			staNetwork.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0045, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0046);

			txtCardCode.Select();
		}

		/// <summary>
		/// 将字符串转换为颜色
		/// </summary>
		/// <param name="colorValue"></param>
		/// <returns></returns>
		private Color GetColorFromString(string colorValue)
		{
			// Empty gives Transparent, "Red" goes to Color.FromName, and "255,0,0" gives pure red.
			// Any other comma count, such as "1,2", gives Transparent. A non-numeric part makes
			// int.Parse throw.
			if (colorValue.Length == 0)
			{
				return Color.Transparent;
			}
			if (colorValue.IndexOf(',') == -1)
			{
				return Color.FromName(colorValue);
			}
			string[] parts = colorValue.Split(new char[] { ',' });
			if (parts.Length == 3)
			{
				return Color.FromArgb(int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2]));
			}
			return Color.Transparent;
		}
		
		/// <summary>
		/// 窗体关闭事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void frmDeposit_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (Icardcom != null)
			{
				try
				{
					// The devices are closed only if they were opened, and closing errors are
					// logged so the form can still close.
					if(this.isopenReadEquipment)
					{
                        Icardcom.CloseAllEuipment();
                    }                    
				}
				catch(Exception ex)
				{
					Logger.WriteLine("FormCardClientInfo.FormClosing异常:" + ex.ToString());
				}
			}
            // Stops timer1 so no tick reaches the reader or the text box after closing.
            timer1.Enabled = false;
		}

		/// <summary>
		/// 窗体加载事件
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void frmDeposit_Load(object sender, EventArgs e)
		{
			
		}
		/// <summary>
		/// 快捷键实现
		/// </summary>
		/// <param name="msg"></param>
		/// <param name="keyData"></param>
		/// <returns></returns>
		protected override bool  ProcessCmdKey(ref Message msg, Keys keyData)
		{
			// Esc, F2 and F4 click the matching buttons, F3 is handled as a no-op, and the key is
			// always passed on to the base handler.
			switch (keyData)
			{
				case Keys.Escape:
					{
						this.btnClose.PerformClick();
						break;
					}
				case Keys.F2:
					{
						this.btnQuery.PerformClick();
						break;
					}
				case Keys.F4:
					{
						this.btnDoChange.PerformClick();
						break;
					}
				case Keys.F3:
					{
						break;
					}
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}
		public void InitReadEquipment()
		{
			try
			{
                // Opens the reader and starts polling only if the open succeeds. With the
                // Designer's 500 ms interval, the card box is filled by ReadCardByEquipment.
                cardcom = new ReadCardBaseFactory();
				Icardcom = cardcom.GetInstance();
				this.isopenReadEquipment = Icardcom.OpenEquipment();
                if (isopenReadEquipment)
                {
                    this.timer1.Enabled = true;
                    TimerTranFlag = true;
                }
				// For modes "1" and "3", a running reader or mode "3" makes the box read-only.
				// Mode "1" without a reader switches to keystroke capture, with GetReadConfig
				// loading the interval and length and the box greyed.
				if (Tools.GetStringSysPara("StoredCardMode") == "1" || 
                    Tools.GetStringSysPara("StoredCardMode") == "3")
				{
					if (timer1.Enabled)
					{
						this.txtCardCode.TextBox.ReadOnly = true;
					}
					else if (Tools.GetStringSysPara("StoredCardMode") == "3")
					{
						this.txtCardCode.TextBox.ReadOnly = true;
					}
					else if (Tools.GetStringSysPara("StoredCardMode") != "3")
					{
						businesOperate.GetReadConfig();
						
						//只能通过快速键捕获
						this.txtCardCode.TextBox.BackColor = SystemColors.Control;
						OnlyWriteByInPutRate = false;
					}
				}
				// Replacing the text box's built-in right-click menu with an empty one removes
				// menu pasting into the card number.
				this.txtCardCode.TextBox.ContextMenu = new ContextMenu();
				this.txtCardCode.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
			}
			catch (Exception ex)
			{
				// Any exception here is logged and the remaining steps are skipped, so the
				// KeyPress hook may be missing.
				Logger.WriteLine("FormCardClientInfo.InitReadEquipment异常:" + ex.ToString());
			}
		}

        /// <summary>
        /// The StoredCardMode parameter decides whether keys go to a buffer (1) or are only
        /// filtered (other values).
        /// </summary>
        void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            e.Handled = false;
            //获取储值卡输入方式的参数
            //1键盘输入
            //2读卡器输入
            //3键盘和读卡器
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                // Each key press starts timer1 if it is stopped, so the buffer is flushed one
                // interval after typing begins.
                StartTime();
                //退格键
                if (e.KeyChar.ToString() == "\b")
                {

                    // Backspace still edits the box normally.
                    return;

                }
                // Enter passes through only while characters are buffered.
                if (e.KeyChar.ToString() == "\r" && this.pressTempString != "")
                {

                    return;

                }
                // Letters and digits are appended, e.g. keys "A", "1", "2" give "A12".
                if (BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    if (string.IsNullOrEmpty(this.pressTempString.Trim()))
                    {
                        this.pressTempString = e.KeyChar.ToString();
                    }
                    else
                    {
                        this.pressTempString = this.pressTempString + e.KeyChar.ToString();
                    }

                }
                // Every key that reaches this point, including buffered letters and digits, is
                // swallowed, so the box shows nothing until the timer writes the buffer.
                e.Handled = true;
            }
            else
            {
                //退格键
                if (e.KeyChar.ToString()!=("\r") && e.KeyChar.ToString()!=("\b"))
                {
                    // Outside mode "1", only letters, digits, Enter and Backspace reach the box.
                    if(!BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                    {
                        e.Handled = true;
                    }
                }
            }
        }


        public void StartTime()
        {
            // Re-arms the read guard and takes the interval from businesOperate.TimeInterval
            // instead of the Designer's 500 ms; a running timer is left untouched.
            if (!timer1.Enabled)
            {
                timer1.Enabled = true;
                this.TimerTranFlag = true;
                this.timer1.Interval = businesOperate.TimeInterval;
            }
        }

        /// <summary>
		/// 实现控制输入的方式
		/// </summary>
		private void timer1_Tick(object sender, EventArgs e)
		{
			if (TimerTranFlag)
			{
				// Cleared before reading so that a tick arriving during a slow read does nothing.
				TimerTranFlag = false;//上一次操作没有完成时保护
				ReadCardByEquipment();
			}
		}
        private void ReadCardByEquipment()
        {
			if (isopenReadEquipment)
			{
				if (Icardcom != null)
				{
					DateTime readbegintime = DateTime.Now;
					string strCode = "";
					string scid = "";
					//储值卡
					this.Icardcom.GetStoredCardNum(ref scid, ref strCode);
					DateTime readendtime = DateTime.Now;
					if (strCode != "")
					{
						// Only a focused box showing a different number is filled, so a card left
						// on the reader does not beep again at each tick.
						if (txtCardCode.TextBox.Focused && strCode != txtCardCode.TextBox.Text)
						{
							this.strSCID = scid;
                            Icardcom.Equipmentbeep(10);
							txtCardCode.TextBox.Text = strCode;
                            stringreadcard = strCode;
                            isRead = true;
                            
						}
					}
					else
					{
						// Elapsed time is compared field by field: 10:00:05 to 10:00:08 gives j=3
						// and counts as slow, while 10:00:58 to 10:01:01 gives i=1 and j=-57 and
						// does not.
						int i = readendtime.Minute - readbegintime.Minute;
						int j = readendtime.Second - readbegintime.Second;
						if (j > 2 || i > 1)
						{
							// After a slow read the reader counts as closed, so later ticks take
							// the else branch; answering Yes also stops timer1.
							isopenReadEquipment = false;
                            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1))
                            {
                                timer1.Enabled = false;
                            }
						}
					}
                }
                // Re-arms the guard only in the open-reader branch; in other modes it stays false
                // and ticks do nothing.
                TimerTranFlag = true;
            }
            else
            {
                // In capture mode the buffer is flushed when it holds at least
                // businesOperate.MaxReadLength characters and the box has focus. For example, with
                // a length of 8, "12345678" is written and queried. A shorter buffer is discarded,
                // and the timer stops until the next key press.
                if (!this.OnlyWriteByInPutRate)
                {
                    //按键钩子模式记数
                    if (!string.IsNullOrEmpty(this.pressTempString.Trim())
                        && this.pressTempString.Length >= businesOperate.MaxReadLength && this.txtCardCode.TextBox.Focused)
                    {
                        this.txtCardCode.TextBox.Text = pressTempString.Trim();
                        BtnQuery_Click(this.txtCardCode, null);
                    }
                    this.pressTempString = "";
                    timer1.Enabled = false;
                }
            }
        }

		/// <summary>
		/// 将值写入卡
		/// </summary>
		/// <returns></returns>
		private bool WriteCard(string newPassword)
		{
			// Returns true only when the reader is open, the card on it matches cardCode, it is
			// writable, and SetStoredCardPassword accepts the password encrypted by
			// DESCryptoServiceHelper; every other case returns false.
			if (this.isopenReadEquipment)
			{
				if (Icardcom != null)
				{
					string strSCID = string.Empty;
					string strCode = string.Empty;
					// The card is read again here because it may have been swapped since the
					// query.
					this.Icardcom.GetStoredCardNum(ref strSCID, ref strCode);
					if (string.IsNullOrEmpty(strCode))
					{
						return false;
					}
					if (strCode != this.cardCode)
					{
						return false;
					}
					if(Icardcom.CanWrite)
					{
                        if (!Icardcom.SetStoredCardPassword(DESCryptoServiceHelper.EncryptCardPassword(newPassword)))
							return false;
                        Icardcom.Equipmentbeep(10);
						return true;
					}
					else
					{
						return false;
					}
				}
				else
				{
					return false;
				}
			}
			else
			{
				return false;
			}
		}



		/// <summary>
		/// 打开钱箱（设备没有打开，但设置需要打开钱箱时，）
		/// </summary>
		public void OpenDrawer()
		{
			try
			{
                // The drawer is opened only if DeviceManager supplies one; any exception is
                // swallowed.
                ICashDrawerControl cashdrawer = DeviceManager.getCashDrawer();
				if (cashdrawer != null)
				{
					cashdrawer.openDrawer();
				}
			}
			catch
			{
			}
		}

		private void txtCardCode_TextChanged(object sender, gerenalEventAgrs e)
		{
			// Any text change, typed or read, marks the queried card as outdated until the next
			// query.
			isCardChanged = true;
		}

        private void btnDoChange_Click(object sender, EventArgs e)
		{
			//判断卡号
			if (String.IsNullOrEmpty(cardCode))
			{
				// No card has been confirmed yet.
				RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0052);
				txtCardCode.Select();

				txtCardCode.TextBox.Focus();
				return;
			}
			//判断卡号是否改变
			if (cardCode != txtCardCode.ControlValue.Trim())
			{
                // The card number was edited after the query, so the operator must query again
                // before saving.
                RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0054);
				btnQuery.Focus();
				return;
			}
			//判断输入密码
			if (txtPwd.ControlValue.Trim().Length == 0)
			{
				// The password checks trim the text, so a password of spaces is treated as empty.
				RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0134);
				txtPwd.Select();

				txtPwd.TextBox.Focus();
				txtPwd.TextBox.SelectAll();
				return;
			}
			if (txtPwdConfirm.ControlValue.Trim().Length == 0)
			{
				RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0135);
				txtPwdConfirm.Select();

				txtPwdConfirm.TextBox.Focus();
				txtPwdConfirm.TextBox.SelectAll();
				return;
			}
			//两次密码必须相同
			if (txtPwd.TextBox.Text != txtPwdConfirm.TextBox.Text)
			{
				// The two raw texts must match exactly, e.g. "abc " and "abc" differ although both
				// pass the trimmed checks.
				RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0136);
				txtPwd.Select();

				txtPwd.TextBox.Focus();
				txtPwd.TextBox.SelectAll();
				return;
			}

			if (!BusinessHelper.IsConnecttion())
			{
                // The change is sent only when BusinessHelper reports a connection.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0137);
                return;
            }
            //该卡是纯离线卡
            if (Icardcom != null 
                && this.isRead 
                && Tools.GetBoolSysPara("AllowUseStoredCardOffLine") 
                && !Icardcom.CanWrite)
            {
                // With offline use allowed, a read card on a reader that cannot write is rejected
                // and the form is reset.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0138);
                ClearValue(false);
                return;
            }
            string errMessage = "";
            // The server receives the untrimmed new password.
            bool opres = SavingCardOperator.DoCardPasswordChange(cardCode, txtPwd.TextBox.Text, out errMessage);
            if (opres)
            {
                //成功了
                if (isRead)//说明读过卡
                {
                    // For a read card, the password is written to the card only when offline use
                    // is allowed. The same success message follows whether or not the write
                    // happened, since the server change already succeeded.
                    if (Tools.GetBoolSysPara("AllowUseStoredCardOffLine")
                        && WriteCard(txtPwd.TextBox.Text))
                    {
                        //改密成功
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0139);
                    }
                    else
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0139);
                    }
                    ClearValue(false);
                    return;
                }
                // The change succeeded for a typed card number with no error text.
                if (!isRead && errMessage == "")
                {
                    //未读卡改密成功
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0139);
                    ClearValue(false);
                    return;
                }
                // With offline use allowed, a success that reported error text shows a warning and
                // keeps the entries.
                if (Tools.GetBoolSysPara("AllowUseStoredCardOffLine"))
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0140);
                    return;
                }
            }
            else if (errMessage != "")
            {
                // A failure shows the returned error and keeps the entries for another try.
                RetailMessageBox.ShowExclamation(errMessage);
            }
        }

        private void txtCardCode_Leave(object sender, EventArgs e)
        {
            // Leaving an edited card box queries it automatically, unless focus moves to the query
            // or exit button.
            if (isCardChanged && !btnQuery.Focused && !btnClose.Focused)
            {
                btnQuery.PerformClick();
            }
        }

		private void txtPwd_Leave(object sender, EventArgs e)
		{			
		}

		private void txtPwdConfirm_Leave(object sender, EventArgs e)
		{
		}

		private void txtCardCode_TextKeyDown(object sender, gerenalEventAgrs e)
		{
			KeyEventArgs args = e.SourceArgs as KeyEventArgs;
			if (args != null)
			{
				// Enter in the card box runs the query, but only when the box is not empty.
				if (args.KeyCode == Keys.Return && !string.IsNullOrEmpty(txtCardCode.ControlValue))
				{
					btnQuery.PerformClick();
				}
			}
		}

		private void txtPwd_TextKeyDown(object sender, gerenalEventAgrs e)
		{
			KeyEventArgs args = e.SourceArgs as KeyEventArgs;
			if (args != null)
			{
				ExTextBox t = sender as ExTextBox;
				// Enter in a non-empty new-password box moves to the confirm box.
				if (args.KeyCode == Keys.Return && t.TextBox.TextLength > 0)
				{
					txtPwdConfirm.TextBox.Focus();
                    txtPwdConfirm.TextBox.SelectAll();
				}
			}
		}

		private void txtPwdConfirm_TextKeyDown(object sender, gerenalEventAgrs e)
		{
			KeyEventArgs args = e.SourceArgs as KeyEventArgs;
			if (args != null)
			{
				// Enter in the confirm box saves only when a card is confirmed and both boxes are
				// non-empty; btnDoChange_Click does the remaining checks.
				if (args.KeyCode == Keys.Return && !string.IsNullOrEmpty(cardCode) && txtPwd.TextBox.TextLength > 0 && txtPwdConfirm.TextBox.TextLength > 0)
				{
					btnDoChange.PerformClick();
				}
			}
		}

        private void txtPwd_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

        private void txtPwdConfirm_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

    /// <summary>
    /// Replaces the Designer texts with resource strings; it runs before InitStatus, which then
    /// overwrites the four status labels with formatted values.
    /// </summary>
    private void ApplyUIText()
    {
        this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_labRealMoneyValue_Text;
        this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_labRealMoneyText_Text;
        this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_labEffectMoneyValue_Text;
        this.myStatus.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_myStatus_Text;
        this.staSquad.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_staSquad_Text;
        this.staOpertor.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_staOpertor_Text;
        this.staStoreType.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_staStoreType_Text;
        this.staNetwork.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_staNetwork_Text;
        this.btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_btnClose_Text;
        this.btnDoChange.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_btnDoChange_Text;
        this.txtCardCode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtCardCode_Caption;
        this.txtCardCode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtCardCode_ToolTips;
        this.txtPwd.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtPwd_Caption;
        this.txtPwd.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtPwd_ToolTips;
        this.btnQuery.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_btnQuery_Text;
        this.txtPwdConfirm.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_Caption;
        this.txtPwdConfirm.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_txtPwdConfirm_ToolTips;
        this.label1.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_label1_Text;
        this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdChange_Text;

    }
	}
}
