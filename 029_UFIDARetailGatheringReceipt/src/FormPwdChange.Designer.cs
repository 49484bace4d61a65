namespace UFIDA.Retail.GatheringReceipt
{
	partial class FormPwdChange
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.palSubShow = new System.Windows.Forms.Panel();
			this.tablePanelShow = new System.Windows.Forms.TableLayoutPanel();
			this.labRealMoneyValue = new System.Windows.Forms.Label();
			this.labRealMoneyText = new System.Windows.Forms.Label();
			this.labEffectMoneyValue = new System.Windows.Forms.Label();
			this.myStatus = new System.Windows.Forms.StatusStrip();
			this.staSquad = new System.Windows.Forms.ToolStripStatusLabel();
			this.staOpertor = new System.Windows.Forms.ToolStripStatusLabel();
			this.staStoreType = new System.Windows.Forms.ToolStripStatusLabel();
			this.staNetwork = new System.Windows.Forms.ToolStripStatusLabel();
			this.btnClose = new System.Windows.Forms.Button();
			this.btnDoChange = new System.Windows.Forms.Button();
			this.txtCardCode = new UFIDA.Retail.Components.ExTextBox();
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.txtPwd = new UFIDA.Retail.Components.ExTextBox();
			this.btnQuery = new System.Windows.Forms.Button();
			this.lblLine = new System.Windows.Forms.Label();
			this.txtPwdConfirm = new UFIDA.Retail.Components.ExTextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.tablePanelShow.SuspendLayout();
			this.myStatus.SuspendLayout();
			this.SuspendLayout();
			// 
			// palSubShow
			// 
			this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.palSubShow.Location = new System.Drawing.Point(0, 0);
			this.palSubShow.Name = "palSubShow";
			this.palSubShow.Size = new System.Drawing.Size(200, 100);
			this.palSubShow.TabIndex = 0;
			// 
			// tablePanelShow
			// 
			this.tablePanelShow.BackColor = System.Drawing.SystemColors.ControlText;
			this.tablePanelShow.ColumnCount = 5;
			this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
			this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
			this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
			this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
			this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
			this.tablePanelShow.Location = new System.Drawing.Point(0, 0);
			this.tablePanelShow.Name = "tablePanelShow";
			this.tablePanelShow.RowCount = 2;
			this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			this.tablePanelShow.Size = new System.Drawing.Size(200, 100);
			this.tablePanelShow.TabIndex = 0;
			// 
			// labRealMoneyValue
			// 
			this.labRealMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labRealMoneyValue.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.labRealMoneyValue.Location = new System.Drawing.Point(153, 20);
			this.labRealMoneyValue.Name = "labRealMoneyValue";
			this.labRealMoneyValue.Size = new System.Drawing.Size(1, 80);
			this.labRealMoneyValue.TabIndex = 6;
			this.labRealMoneyValue.Text = "0.00";
			this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// labRealMoneyText
			// 
			this.labRealMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labRealMoneyText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
			this.labRealMoneyText.Location = new System.Drawing.Point(3, 20);
			this.labRealMoneyText.Name = "labRealMoneyText";
			this.labRealMoneyText.Size = new System.Drawing.Size(144, 80);
			this.labRealMoneyText.TabIndex = 5;
			this.labRealMoneyText.Text = "实收金额：";
			this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// labEffectMoneyValue
			// 
			this.labEffectMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
			this.labEffectMoneyValue.Font = new System.Drawing.Font("Times New Roman", 30F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.labEffectMoneyValue.Location = new System.Drawing.Point(542, 0);
			this.labEffectMoneyValue.Name = "labEffectMoneyValue";
			this.labEffectMoneyValue.Size = new System.Drawing.Size(219, 91);
			this.labEffectMoneyValue.TabIndex = 4;
			this.labEffectMoneyValue.Text = "0.00";
			this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// myStatus
			// 
			this.myStatus.AutoSize = false;
			this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.staSquad,
            this.staOpertor,
            this.staStoreType,
            this.staNetwork});
			this.myStatus.Location = new System.Drawing.Point(0, 375);
			this.myStatus.Name = "myStatus";
			this.myStatus.Size = new System.Drawing.Size(772, 27);
			this.myStatus.SizingGrip = false;
			this.myStatus.TabIndex = 31;
			this.myStatus.Text = "statusStrip1";
			// 
			// staSquad
			// 
			this.staSquad.BackColor = System.Drawing.Color.Transparent;
			this.staSquad.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
			this.staSquad.Name = "staSquad";
			this.staSquad.Size = new System.Drawing.Size(47, 22);
			this.staSquad.Text = "班次：";
			this.staSquad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// staOpertor
			// 
			this.staOpertor.BackColor = System.Drawing.Color.Transparent;
			this.staOpertor.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
			this.staOpertor.Name = "staOpertor";
			this.staOpertor.Size = new System.Drawing.Size(59, 22);
			this.staOpertor.Text = "操作员：";
			this.staOpertor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// staStoreType
			// 
			this.staStoreType.BackColor = System.Drawing.SystemColors.Control;
			this.staStoreType.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
			this.staStoreType.Name = "staStoreType";
			this.staStoreType.Size = new System.Drawing.Size(71, 22);
			this.staStoreType.Text = "门店类型：";
			// 
			// staNetwork
			// 
			this.staNetwork.BackColor = System.Drawing.SystemColors.Control;
			this.staNetwork.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
			this.staNetwork.Name = "staNetwork";
			this.staNetwork.Size = new System.Drawing.Size(71, 22);
			this.staNetwork.Text = "网络状况：";
			this.staNetwork.Visible = false;
			// 
			// btnClose
			// 
			this.btnClose.BackColor = System.Drawing.Color.AliceBlue;
			this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnClose.Location = new System.Drawing.Point(685, 332);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(80, 28);
			this.btnClose.TabIndex = 5;
			this.btnClose.Text = "退出(Esc)";
			this.btnClose.UseVisualStyleBackColor = false;
			// 
			// btnDoChange
			// 
			this.btnDoChange.BackColor = System.Drawing.Color.AliceBlue;
			this.btnDoChange.Location = new System.Drawing.Point(590, 332);
			this.btnDoChange.Name = "btnDoChange";
			this.btnDoChange.Size = new System.Drawing.Size(80, 28);
			this.btnDoChange.TabIndex = 4;
			this.btnDoChange.Text = "保存(F4)";
			this.btnDoChange.UseVisualStyleBackColor = false;
			this.btnDoChange.Click += new System.EventHandler(this.btnDoChange_Click);
			// 
			// txtCardCode
			// 
			this.txtCardCode.AllowChars = "";
			this.txtCardCode.AllowSpace = false;
			this.txtCardCode.AutoCaptionWidth = true;
			this.txtCardCode.AutoTitleWidth = "True";
			this.txtCardCode.BackText = null;
			this.txtCardCode.Caption = "卡    号:";
			this.txtCardCode.CaptionBackColor = System.Drawing.Color.Transparent;
			this.txtCardCode.ColSpan = 1;
			this.txtCardCode.DenyChars = null;
			this.txtCardCode.EnableControl = "True";
			this.txtCardCode.ForeColor = System.Drawing.SystemColors.ControlText;
			this.txtCardCode.ImeMode = System.Windows.Forms.ImeMode.Off;
			this.txtCardCode.InincludedSQL = "";
			this.txtCardCode.Location = new System.Drawing.Point(12, 15);
			this.txtCardCode.MaxReadLength = 3;
			this.txtCardCode.Name = "txtCardCode";
			this.txtCardCode.PasswordChar = "\0";
			this.txtCardCode.QueryValue = "";
			this.txtCardCode.Size = new System.Drawing.Size(658, 21);
			this.txtCardCode.SupportSwipe = false;
			this.txtCardCode.TabIndex = 0;
			this.txtCardCode.TextAlign = "left";
			this.txtCardCode.TextDataType = "text";
			this.txtCardCode.TextImeMode = "Disable";
			this.txtCardCode.TextMaxLen = "50";
			this.txtCardCode.TimeInterval = 300;
			this.txtCardCode.ToolTips = "卡    号:";
			this.txtCardCode.Validation = false;
			this.txtCardCode.Leave += new System.EventHandler(this.txtCardCode_Leave);
			this.txtCardCode.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtCardCode_TextKeyDown);
			// 
			// timer1
			// 
			this.timer1.Interval = 500;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// txtPwd
			// 
			this.txtPwd.AllowChars = "";
			this.txtPwd.AllowSpace = false;
			this.txtPwd.AutoCaptionWidth = true;
			this.txtPwd.AutoTitleWidth = "True";
			this.txtPwd.BackText = null;
			this.txtPwd.Caption = "新 密 码:";
			this.txtPwd.CaptionBackColor = System.Drawing.Color.Transparent;
			this.txtPwd.ColSpan = 1;
			this.txtPwd.DenyChars = null;
			this.txtPwd.EnableControl = "True";
			this.txtPwd.ForeColor = System.Drawing.SystemColors.ControlText;
			this.txtPwd.InincludedSQL = "";
			this.txtPwd.Location = new System.Drawing.Point(222, 140);
			this.txtPwd.MaxReadLength = 3;
			this.txtPwd.Name = "txtPwd";
			this.txtPwd.PasswordChar = "*";
			this.txtPwd.QueryValue = "";
			this.txtPwd.Size = new System.Drawing.Size(318, 21);
			this.txtPwd.SupportSwipe = false;
			this.txtPwd.TabIndex = 2;
			this.txtPwd.TextAlign = "left";
			this.txtPwd.TextDataType = "text";
			this.txtPwd.TextImeMode = "Disable";
			this.txtPwd.TextMaxLen = "50";
			this.txtPwd.TimeInterval = 300;
			this.txtPwd.ToolTips = "新 密 码:";
			this.txtPwd.Validation = false;
			this.txtPwd.Leave += new System.EventHandler(this.txtPwd_Leave);
			this.txtPwd.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtPwd_KeyPress);
			this.txtPwd.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtPwd_TextKeyDown);
			// 
			// btnQuery
			// 
			this.btnQuery.BackColor = System.Drawing.Color.AliceBlue;
			this.btnQuery.Location = new System.Drawing.Point(685, 15);
			this.btnQuery.Name = "btnQuery";
			this.btnQuery.Size = new System.Drawing.Size(80, 28);
			this.btnQuery.TabIndex = 1;
			this.btnQuery.Text = "查询(F2)";
			this.btnQuery.UseVisualStyleBackColor = false;
			this.btnQuery.Click += new System.EventHandler(this.BtnQuery_Click);
			// 
			// lblLine
			// 
			this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.lblLine.Location = new System.Drawing.Point(2, 56);
			this.lblLine.Name = "lblLine";
			this.lblLine.Size = new System.Drawing.Size(768, 2);
			this.lblLine.TabIndex = 18;
			// 
			// txtPwdConfirm
			// 
			this.txtPwdConfirm.AllowChars = "";
			this.txtPwdConfirm.AllowSpace = false;
			this.txtPwdConfirm.AutoCaptionWidth = true;
			this.txtPwdConfirm.AutoTitleWidth = "True";
			this.txtPwdConfirm.BackText = null;
			this.txtPwdConfirm.Caption = "确认密码:";
			this.txtPwdConfirm.CaptionBackColor = System.Drawing.Color.Transparent;
			this.txtPwdConfirm.ColSpan = 1;
			this.txtPwdConfirm.DenyChars = null;
			this.txtPwdConfirm.EnableControl = "True";
			this.txtPwdConfirm.ForeColor = System.Drawing.SystemColors.ControlText;
			this.txtPwdConfirm.InincludedSQL = "";
			this.txtPwdConfirm.Location = new System.Drawing.Point(222, 182);
			this.txtPwdConfirm.MaxReadLength = 3;
			this.txtPwdConfirm.Name = "txtPwdConfirm";
			this.txtPwdConfirm.PasswordChar = "*";
			this.txtPwdConfirm.QueryValue = "";
			this.txtPwdConfirm.Size = new System.Drawing.Size(318, 21);
			this.txtPwdConfirm.SupportSwipe = false;
			this.txtPwdConfirm.TabIndex = 3;
			this.txtPwdConfirm.TextAlign = "left";
			this.txtPwdConfirm.TextDataType = "text";
			this.txtPwdConfirm.TextImeMode = "Disable";
			this.txtPwdConfirm.TextMaxLen = "50";
			this.txtPwdConfirm.TimeInterval = 300;
			this.txtPwdConfirm.ToolTips = "确认密码:";
			this.txtPwdConfirm.Validation = false;
			this.txtPwdConfirm.Leave += new System.EventHandler(this.txtPwdConfirm_Leave);
			this.txtPwdConfirm.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtPwdConfirm_KeyPress);
			this.txtPwdConfirm.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtPwdConfirm_TextKeyDown);
			// 
			// label1
			// 
			this.label1.BackColor = System.Drawing.Color.Transparent;
			this.label1.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.label1.ForeColor = System.Drawing.Color.Red;
			this.label1.Location = new System.Drawing.Point(118, 255);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(537, 43);
			this.label1.TabIndex = 33;
			this.label1.Text = "重要提示：如果储值卡支持断网消费，那么必须把卡片放在写卡器里。          看到完成的提示后，再取走卡片！";
			// 
			// FormPwdChange
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(220, 240, 255);
			this.ClientSize = new System.Drawing.Size(772, 402);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.btnQuery);
			this.Controls.Add(this.txtPwdConfirm);
			this.Controls.Add(this.txtPwd);
			this.Controls.Add(this.txtCardCode);
			this.Controls.Add(this.btnClose);
			this.Controls.Add(this.btnDoChange);
			this.Controls.Add(this.myStatus);
			this.Controls.Add(this.lblLine);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FormPwdChange";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "储值卡密码修改";
			this.Load += new System.EventHandler(this.frmDeposit_Load);
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmDeposit_FormClosing);
			this.tablePanelShow.ResumeLayout(false);
			this.myStatus.ResumeLayout(false);
			this.myStatus.PerformLayout();
			this.ResumeLayout(false);

		}

		private System.Windows.Forms.Panel palSubShow;
		private System.Windows.Forms.TableLayoutPanel tablePanelShow;
		private System.Windows.Forms.Label labRealMoneyValue;
		private System.Windows.Forms.Label labRealMoneyText;
		public System.Windows.Forms.Label labEffectMoneyValue;
		private System.Windows.Forms.StatusStrip myStatus;
		private System.Windows.Forms.ToolStripStatusLabel staSquad;
		private System.Windows.Forms.ToolStripStatusLabel staOpertor;
		private System.Windows.Forms.ToolStripStatusLabel staStoreType;
		private System.Windows.Forms.ToolStripStatusLabel staNetwork;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Button btnDoChange;
		private UFIDA.Retail.Components.ExTextBox txtCardCode;
		private System.Windows.Forms.Timer timer1;
		private UFIDA.Retail.Components.ExTextBox txtPwd;
		private System.Windows.Forms.Button btnQuery;
		private System.Windows.Forms.Label lblLine;
		private UFIDA.Retail.Components.ExTextBox txtPwdConfirm;
		private System.Windows.Forms.Label label1;
	}
}
