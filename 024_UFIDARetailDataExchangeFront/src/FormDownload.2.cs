/*
 * A borderless, topmost strip form shows patch download progress and a 30-second countdown in one
 * label. The progress overloads format resource strings and call Refresh so the label repaints
 * even while the caller blocks the UI thread. Countdown starts a one-second WinForms timer and
 * pumps messages until remainTime reaches zero. The tick handler lowers that value, and a click on
 * the label forces it to zero. Setting the form's Text also copies it into the label.
 */
namespace UFIDA.Retail.DataExchange.Front
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Windows.Forms;
	using System.Threading;

	/// <summary>
	/// 补丁下载进度及倒计时提示窗体。
	/// </summary>
	public class FormDownLoad : System.Windows.Forms.Form
	{
		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label labelMessage;
		/// <summary>
		/// Seconds left in the countdown; Countdown resets it to 30.
		/// </summary>
		private int remainTime = 30;
		private System.Windows.Forms.Timer timerCountdown;

		public FormDownLoad()
		{
			InitializeComponent();

			ApplyUIText();
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormDownLoad));
			this.labelMessage = new System.Windows.Forms.Label();
			this.timerCountdown = new System.Windows.Forms.Timer(this.components);
			this.SuspendLayout();
			// 
			// labelMessage
			// 
			this.labelMessage.BackColor = System.Drawing.Color.Transparent;
			this.labelMessage.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
			this.labelMessage.ForeColor = System.Drawing.Color.Yellow;
			this.labelMessage.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.labelMessage.Location = new System.Drawing.Point(12, 3);
			this.labelMessage.Name = "labelMessage";
			this.labelMessage.Size = new System.Drawing.Size(226, 19);
			this.labelMessage.TabIndex = 0;
			this.labelMessage.Text = "正在下载补丁包";
			this.labelMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.labelMessage.Click += new System.EventHandler(this.labelMessage_Click);
			// 
			// timerCountdown
			// 
			this.timerCountdown.Interval = 1000;
			this.timerCountdown.Tick += new System.EventHandler(this.timerCountdown_Tick);
			// 
			// FormDownLoad
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
			this.BackColor = System.Drawing.Color.White;
			this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
			this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			this.ClientSize = new System.Drawing.Size(242, 21);
			this.Controls.Add(this.labelMessage);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.Name = "FormDownLoad";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "frmDownLoad";
			this.TopMost = true;
			this.TransparencyKey = System.Drawing.Color.White;
			this.TextChanged += new System.EventHandler(this.frmDownLoad_TextChanged);
			this.ResumeLayout(false);

		}
		#endregion
		private void frmDownLoad_TextChanged(object sender, EventArgs e)
		{
			this.labelMessage.Text = this.Text;
		}

		public void ShowProcess(int fullSize, int completedSize)
		{
			this.labelMessage.Text = string.Format(UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0037, completedSize, fullSize);
			this.Refresh();
		}

		/// <summary>
		/// 显示补丁名称及进度
		/// </summary>
		/// <param name="hotFixName"></param>
		/// <param name="process"></param>
		public void ShowProcess(string hotFixName, int process)
		{
			this.labelMessage.Text = string.Format(UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0038, hotFixName, process);
			this.Refresh();
		}

		/// <summary>
		/// 倒计时
		/// </summary>
		internal void Countdown()
		{
			remainTime = 30;
			this.timerCountdown.Start();
			ShowRemainTime();

			// Blocks the caller while pumping messages, so timer ticks and label clicks can lower
			// remainTime; returns once it is zero.
			while (remainTime > 0)
			{
				Application.DoEvents();
			}
		}

		private void ShowRemainTime()
		{
			this.labelMessage.Text =
				string.Format(UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0039, remainTime);
			this.Refresh();
		}

		private void labelMessage_Click(object sender, EventArgs e)
		{
			// Ends the wait loop at once; the next tick then closes the form.
			this.remainTime = 0;
		}

		private void timerCountdown_Tick(object sender, EventArgs e)
		{
			// Zero, reached by ticks or a click, stops the timer and closes the form on the
			// following tick.
			if (remainTime == 0)
			{
				this.timerCountdown.Stop();
				this.Close();
				return;
			}

			remainTime--;
			ShowRemainTime();
		}

		internal void ShowMessage(string text)
		{
			this.labelMessage.Text = text;
			this.Refresh();
		}

		private void ApplyUIText()
		{
            this.labelMessage.Text = UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FormDownLoad_labelMessage_Text;
            this.Text = UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_CONTROL_FormDownLoad_Text;
        }
	}
}
