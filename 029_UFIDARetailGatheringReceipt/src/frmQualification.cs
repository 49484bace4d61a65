/*
 * Shows a modal dialog that gets a stored-value card number, either from a card reader opened
 * through ReadCardBaseFactory or from keys typed or swiped into txt_cardcode. The constructor
 * opens the reader, and if it opens, enables timer1, whose ticks call readcard. A successful read
 * sets DialogResult.OK and closes the form. When the reader is not open, mode "1" collects
 * keystrokes into pressTempString through TextBox_KeyPress, and readcard accepts them once there
 * are enough. Callers read Cardcode after OK, and closing the form shuts the reader down if it is
 * still marked open.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt.business;

namespace UFIDA.Retail.GatheringReceipt
{
	/// <summary>
	/// Summary description for frmQualification.
	/// </summary>
	public class frmQualification : System.Windows.Forms.Form
	{
		private UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory cardcom;
		private UFIDA.Retail.ReadCardEquipment.IReadCardBase Icardcom; 
		/// <summary>
		/// Set from OpenEquipment; readcard clears it when an empty read takes too long, which
		/// switches readcard to the keystroke path.
		/// </summary>
		private bool isopenReadEquipment = false;
		/// <summary>
		/// Guards timer1_Tick so a tick does nothing while a readcard call is running; readcard
		/// re-arms it only on the reader path.
		/// </summary>
		private bool TimerTranFlag = false;

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Panel palSubShow;
		private System.Windows.Forms.Button but_consol;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Button btn_query;
		private string strSCID = "";
		private UFIDA.Retail.Components.ExTextBox txt_cardcode;
		/// <summary>
		/// Result for the caller, filled by readcard or, on OK without a card read, copied from the
		/// text box.
		/// </summary>
		private string _cardcode = "";
		public string Cardcode
		{
			get { return _cardcode;}
			set { _cardcode = value; }
		}
		private System.Windows.Forms.Timer timer1;
		/// <summary>
		/// Cleared only in StoredCardMode "1" when the reader did not open; while true, readcard
		/// ignores the keystroke buffer.
		/// </summary>
		private bool OnlyWriteByInPutRate = true;
		/// <summary>
		/// Letters and digits swallowed by TextBox_KeyPress in mode "1", waiting for readcard to
		/// accept or drop them.
		/// </summary>
		private string pressTempString = "";
		private BusinesOperate businesOperate = new BusinesOperate();

		public frmQualification()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// Must run after InitializeComponent, because both calls use timer1 and txt_cardcode.
			ApplyUIText();
			InitReadEquipment();
			txt_cardcode.Select();

            this.FormBorderStyle = FormBorderStyle.FixedDialog;
		}
		/// <summary>
		/// Handle a key press.
		/// </summary>
		/// <param name="msg">The message object associated with the key press.</param>
		/// <param name="keyData">The keys that were pressed.</param>
		/// <returns>True if the key press was handled.</returns>
		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			keyData.ToString();
			// Escape closes and F2 clicks OK; the key still goes on to the base handler.
			switch (keyData)
			{

				case Keys.Escape:
					this.Close();
					break;
				case Keys.F2:
					btn_query.PerformClick();
					break;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}
		private void btn_query_Click(object sender, System.EventArgs e)
		{
			// Falls back to the typed text when readcard produced nothing, and returns OK either
			// way.
			bool flag=readcard();
			if (!flag)
			{
				_cardcode = txt_cardcode.TextBox.Text;
			}
			this.DialogResult = DialogResult.OK;
			this.Close();

		}

		private void but_consol_Click(object sender, System.EventArgs e)
		{
			this.Close();
		}
		/// <summary>
		/// 初始化读卡设备
		/// </summary>
		public void InitReadEquipment()
		{
			try
			{
				cardcom = new UFIDA.Retail.ReadCardEquipment.ReadCardBaseFactory();
				Icardcom = cardcom.GetInstance();
				isopenReadEquipment = Icardcom.OpenEquipment();

				if(isopenReadEquipment)
				{
					timer1.Enabled = true;
					TimerTranFlag = true;
				}
				// Modes "1" and "3" make the box read-only while the reader timer runs. Without a
				// reader, mode "3" stays read-only and mode "1" turns on the buffered keystroke
				// path. Any other mode leaves the box editable.
				if (UFIDA.Retail.Common.Tools.GetStringSysPara("StoredCardMode") == "1" ||
					UFIDA.Retail.Common.Tools.GetStringSysPara("StoredCardMode") == "3")
				{
					if (timer1.Enabled)
					{
						txt_cardcode.TextBox.ReadOnly = true;
					}
					else
					{
						if (UFIDA.Retail.Common.Tools.GetStringSysPara("StoredCardMode") == "3")
						{
							txt_cardcode.TextBox.ReadOnly = true;
						}
						else
						{
							if (UFIDA.Retail.Common.Tools.GetStringSysPara("StoredCardMode") != "3")
							{
								this.businesOperate.GetReadConfig();
								txt_cardcode.TextBox.BackColor = SystemColors.Control;
								OnlyWriteByInPutRate = false;
							}
						}
					}
				}

				// An empty menu replaces the default copy/paste menu.
				txt_cardcode.TextBox.ContextMenu = new ContextMenu();//去掉默认的复制粘贴快捷菜单
				// If any earlier step throws, the catch below skips this hookup, so key filtering
				// is not attached.
				txt_cardcode.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
			}

			catch
			{
				
			}
		}

		/// <summary>
		/// In mode "1", each key starts the timer. Backspace passes, and so does Enter once the
		/// buffer holds something. Letters and digits are appended to pressTempString and
		/// swallowed, so keys "A", "1", "2" leave the box unchanged and the buffer "A12". Every
		/// other key is swallowed. In other modes, only non-letter, non-digit keys other than Enter
		/// and Backspace are blocked.
		/// </summary>
		private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			e.Handled = false;
			if (UFIDA.Retail.Common.Tools.GetStringSysPara("StoredCardMode") == "1")
			{
				StartTime();
				if (e.KeyChar.ToString() == ((char)Keys.Back).ToString())
				{
					return;
				}
				if (e.KeyChar.ToString() == ((char)Keys.Enter).ToString() && pressTempString != "")
				{
					return;
				}

				if (BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
				{
					if (string.IsNullOrEmpty(pressTempString.Trim()))
					{
						pressTempString = e.KeyChar.ToString();
					}
					else
					{
						pressTempString = pressTempString + e.KeyChar.ToString();
					}
					e.Handled = true;
					return;
				}
				e.Handled = true;
				return;

			}
			else
			{
				if (e.KeyChar.ToString() == ((char)Keys.Enter).ToString() | e.KeyChar.ToString() == ((char)Keys.Back).ToString())
				{
					return;
				}

				if (!BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
				{
					e.Handled = true;
				}
			}

		}

		/// <summary>
		/// Does nothing while the timer runs, so the interval from businesOperate applies only when
		/// the timer starts again after being stopped.
		/// </summary>
		public void StartTime()
		{
			if (timer1.Enabled)
			{
				return;
			}
			timer1.Enabled = true;
			this.TimerTranFlag = true;
			timer1.Interval =this.businesOperate.TimeInterval;
		}
		/// <summary>
		/// Clears the flag before reading so a later tick cannot start a second read.
		/// </summary>
		private void timer1_Tick(object sender, System.EventArgs e)
		{
			if (this.TimerTranFlag)
			{
				TimerTranFlag = false;
				if (readcard())
				{
					this.DialogResult = DialogResult.OK;
					this.Close();
				}
			}
		}

		/// <summary>
		/// Reader path: a new ID that differs from the box beeps, fills the box and Cardcode, and
		/// returns true. An ID equal to the box returns false. Keystroke path: the buffer is
		/// accepted if its length reaches MaxReadLength, so with 8 the buffer "12345678" is
		/// accepted and "1234" is dropped. The buffer is then cleared and the timer stopped.
		/// </summary>
		public bool readcard()
		{
			strSCID = "";
			bool flag = false;
            if (isopenReadEquipment)
            {
                if (Icardcom != null)
                {
                    DateTime TimeStart = System.DateTime.Now;
                    string strCardId = "";
                    Icardcom.GetStoredCardNum(ref strSCID, ref strCardId);
                    DateTime EndTime = System.DateTime.Now;
                    if (strCardId != "")
                    {
                        if (strCardId != txt_cardcode.TextBox.Text)
                        {
                            Icardcom.Equipmentbeep(10);

                            txt_cardcode.TextBox.Text = strCardId;
                            _cardcode = strCardId;
                            flag = true;
                        }
                    }
                    else
                    {
                        // Elapsed time comes from the differences of the minute and second fields.
                        // For example, 10:00:01 to 10:00:04 gives ticks 3, which exceeds 2.
                        int tick = EndTime.Minute - TimeStart.Minute;
                        int ticks = EndTime.Second - TimeStart.Second;
                        if (ticks > 2 || tick > 1)
                        {
                            // Marks the reader closed; answering Yes also stops the timer.
                            isopenReadEquipment = false;
                            if (DialogResult.Yes == UFIDA.Retail.Common.RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047, MessageBoxDefaultButton.Button1))
                            {
                                timer1.Enabled = false;
                            }
                        }
                    }
                }
                // Re-arms tick processing after every reader-path call, whether or not a card was
                // read.
                TimerTranFlag = true;
            }
            else
            {
                if (!this.OnlyWriteByInPutRate)
                {
                    if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                    {
                        txt_cardcode.TextBox.Text = pressTempString.Trim();
                        _cardcode = pressTempString.Trim();
                        flag = true;
                    }
                    pressTempString = "";
                    this.timer1.Enabled = false;
                }
            }
            return flag;

		}

		private void frmQualification_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
		{
			// Shuts the equipment only while it is still marked open, so a reader turned off by a
			// slow read is not closed here.
			if(Icardcom != null)
			{
				try
				{
					if(isopenReadEquipment)
					{
						Icardcom.CloseAllEuipment();
					}
				}
				catch{}
			}
			timer1.Enabled = false;
		}

		/// <summary>
		/// Replaces the designer's literal captions with resource strings.
		/// </summary>
		private void ApplyUIText() 
		{ 
			this.txt_cardcode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_txt_cardcode_Caption;
			this.txt_cardcode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_txt_cardcode_ToolTips;
			this.but_consol.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_but_consol_Text;
			this.btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_btnClose_Text;
			this.btn_query.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_btn_query_Text;
			this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmQualification_Text; 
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
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmQualification));
			this.palSubShow = new System.Windows.Forms.Panel();
			this.txt_cardcode = new UFIDA.Retail.Components.ExTextBox();
			this.but_consol = new System.Windows.Forms.Button();
			this.btnClose = new System.Windows.Forms.Button();
			this.btn_query = new System.Windows.Forms.Button();
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.palSubShow.SuspendLayout();
			this.SuspendLayout();
			// 
			// palSubShow
			// 
			this.palSubShow.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(220)), ((System.Byte)(240)), ((System.Byte)(255)));
			this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.palSubShow.Controls.Add(this.txt_cardcode);
			this.palSubShow.Controls.Add(this.but_consol);
			this.palSubShow.Controls.Add(this.btnClose);
			this.palSubShow.Controls.Add(this.btn_query);
			this.palSubShow.Location = new System.Drawing.Point(3, 12);
			this.palSubShow.Name = "palSubShow";
			this.palSubShow.Size = new System.Drawing.Size(547, 54);
			this.palSubShow.TabIndex = 37;
			// 
			// txt_cardcode
			// 
			this.txt_cardcode.AllowChars = "";
			this.txt_cardcode.AllowSpace = false;
			this.txt_cardcode.AutoCaptionWidth = true;
			this.txt_cardcode.AutoTitleWidth = "True";
			this.txt_cardcode.BackText = null;
			this.txt_cardcode.Caption = "卡    号:";
			this.txt_cardcode.CaptionBackColor = System.Drawing.SystemColors.Control;
			this.txt_cardcode.ColSpan = 1;
			this.txt_cardcode.DenyChars = null;
			this.txt_cardcode.EnableControl = "True";
			this.txt_cardcode.ForeColor = System.Drawing.SystemColors.ControlText;
			this.txt_cardcode.InincludedSQL = "";
			this.txt_cardcode.Location = new System.Drawing.Point(22, 13);
			this.txt_cardcode.MaxReadLength = 3;
			this.txt_cardcode.Name = "txt_cardcode";
			this.txt_cardcode.PasswordChar = "\0";
			this.txt_cardcode.QueryValue = "";
			this.txt_cardcode.Size = new System.Drawing.Size(328, 21);
			this.txt_cardcode.SupportSwipe = false;
			this.txt_cardcode.TabIndex = 48;
			this.txt_cardcode.TextAlign = "left";
			this.txt_cardcode.TextDataType = "text";
			this.txt_cardcode.TextImeMode = "Disable";
			this.txt_cardcode.TextMaxLen = "50";
			this.txt_cardcode.TimeInterval = 300;
			this.txt_cardcode.ToolTips = "卡    号:";
			this.txt_cardcode.Validation = false;
			// 
			// but_consol
			// 
			this.but_consol.BackColor = System.Drawing.Color.AliceBlue;
			this.but_consol.Location = new System.Drawing.Point(460, 10);
			this.but_consol.Name = "but_consol";
			this.but_consol.Size = new System.Drawing.Size(80, 28);
			this.but_consol.TabIndex = 47;
			this.but_consol.Text = "取消(Esc)";
			this.but_consol.UseVisualStyleBackColor = false;
			this.but_consol.Click += new System.EventHandler(this.but_consol_Click);
			// 
			// btnClose
			// 
			this.btnClose.BackColor = System.Drawing.Color.AliceBlue;
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Location = new System.Drawing.Point(669, 10);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(80, 28);
			this.btnClose.TabIndex = 46;
			this.btnClose.Text = "取消(Esc)";
			this.btnClose.UseVisualStyleBackColor = false;
			// 
			// btn_query
			// 
			this.btn_query.BackColor = System.Drawing.Color.AliceBlue;
			this.btn_query.Location = new System.Drawing.Point(374, 10);
			this.btn_query.Name = "btn_query";
			this.btn_query.Size = new System.Drawing.Size(80, 28);
			this.btn_query.TabIndex = 45;
			this.btn_query.Text = "确定(F2)";
			this.btn_query.UseVisualStyleBackColor = false;
			this.btn_query.Click += new System.EventHandler(this.btn_query_Click);
			// 
			// timer1
			// 
			this.timer1.Interval = 500;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// frmQualification
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(220)), ((System.Byte)(240)), ((System.Byte)(255)));
			this.CausesValidation = false;
			this.ClientSize = new System.Drawing.Size(562, 80);
			this.Controls.Add(this.palSubShow);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmQualification";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "储值卡消费查询卡号输入";
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmQualification_FormClosed);
			this.palSubShow.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
