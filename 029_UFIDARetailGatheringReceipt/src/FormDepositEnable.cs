/*
 * Lets an operator look up stored-value cards by card number, customer name or phone, list them in
 * a grid, and switch the selected card between enabled and stopped. A query binds the DataTable
 * returned by InTerfaceCartSavingOperater.CardQuery to the grid and adds a computed status-text
 * column. The enable and disable actions read the current row back out of that same table, call
 * SetCardStatus, and then patch the row locally. When the SCardUseMoblieSendCheck parameter is on,
 * an SMS code must first be sent through the verification control and typed back. Card numbers can
 * also come from a reader device polled by timer1, or from keystrokes buffered in the KeyPress
 * handler, depending on StoredCardMode and on whether the device opened.
 */
namespace UFIDA.Retail.GatheringReceipt
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Windows.Forms;
    using UFIDA.Retail.Business.Common;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Components;
    using UFIDA.Retail.DataAccess;
    using UFIDA.Retail.GatheringReceipt.business;
    using UFIDA.Retail.NPos;
    using UFIDA.Retail.ReadCardEquipment;

    /// <summary>
    /// The fields up to disPlayControl are the form's controls. State shared across handlers
    /// (reader handles, timer gate, key buffer, card id) is declared further down, next to the
    /// methods that use it.
    /// </summary>
    public class FormDepositEnable : Form
    {
        private IContainer components = null;
        private Label lblLine;
        private Panel palSubShow;
        private TableLayoutPanel tablePanelShow;
        private Label labRealMoneyValue;
        private Label labRealMoneyText;
        public Label labEffectMoneyValue;
        private StatusStrip myStatus;
        private ToolStripStatusLabel staSquad;
        private ToolStripStatusLabel staOpertor;
        private ToolStripStatusLabel staStoreType;
        private ToolStripStatusLabel staNetwork;
        private Button btnClose;
        private Button btnEnable;
        private ExTextBox txtCardCode;
        /// <summary>
        /// Polls the card reader or flushes the keystroke buffer. Its interval starts at 500 ms,
        /// and StartTime replaces it with the configured interval.
        /// </summary>
        private System.Windows.Forms.Timer timer1;
        private ExTextBox txtPhone;
        private ExTextBox txtConsumer;
        private Button btnUnEnable;
        private Button btnQuery;
        private DataGridView gridDeposits;
        /// <summary>
        /// Holds the typed SMS code. After a send it also holds the code that was sent
        /// (VerificationCode) and the phone it went to (VerifiPhone); DoSetEnable compares all
        /// three.
        /// </summary>
        private ExVerifiControl controlVerifiCode;
        private ILineDisplayControlExt disPlayControl;
        /// <summary>
        /// timer1 is created inside the components container, so disposing the container also
        /// disposes the timer before the base form cleans up its controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls, wires the Click, KeyDown, Load, FormClosing and Tick handlers, and
        /// sets CancelButton so Esc maps to btnClose. The captions set here are replaced by
        /// ApplyUIText right after this runs.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            this.lblLine = new Label();
            this.palSubShow = new Panel();
            this.tablePanelShow = new TableLayoutPanel();
            this.labRealMoneyValue = new Label();
            this.labRealMoneyText = new Label();
            this.labEffectMoneyValue = new Label();
            this.myStatus = new StatusStrip();
            this.staSquad = new ToolStripStatusLabel();
            this.staOpertor = new ToolStripStatusLabel();
            this.staStoreType = new ToolStripStatusLabel();
            this.staNetwork = new ToolStripStatusLabel();
            this.btnClose = new Button();
            this.btnEnable = new Button();
            this.txtCardCode = new ExTextBox();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.txtPhone = new ExTextBox();
            this.txtConsumer = new ExTextBox();
            this.btnUnEnable = new Button();
            this.btnQuery = new Button();
            this.gridDeposits = new DataGridView();
            this.controlVerifiCode = new ExVerifiControl();
            this.tablePanelShow.SuspendLayout();
            this.myStatus.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridDeposits)).BeginInit();
            this.SuspendLayout();
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = BorderStyle.Fixed3D;
            this.lblLine.Location = new Point(2, 88);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new Size(678, 1);
            this.lblLine.TabIndex = 18;
            // 
            // palSubShow
            // 
            this.palSubShow.BorderStyle = BorderStyle.Fixed3D;
            this.palSubShow.Location = new Point(0, 0);
            this.palSubShow.Name = "palSubShow";
            this.palSubShow.Size = new Size(200, 100);
            this.palSubShow.TabIndex = 0;
            // 
            // tablePanelShow
            // 
            this.tablePanelShow.BackColor = SystemColors.ControlText;
            this.tablePanelShow.ColumnCount = 5;
            this.tablePanelShow.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tablePanelShow.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15F));
            this.tablePanelShow.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
            this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
            this.tablePanelShow.Location = new Point(0, 0);
            this.tablePanelShow.Name = "tablePanelShow";
            this.tablePanelShow.RowCount = 2;
            this.tablePanelShow.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tablePanelShow.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
            this.tablePanelShow.Size = new Size(200, 100);
            this.tablePanelShow.TabIndex = 0;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.Dock = DockStyle.Fill;
            this.labRealMoneyValue.Font = new Font("Times New Roman", 24F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.labRealMoneyValue.Location = new Point(153, 20);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new Size(1, 80);
            this.labRealMoneyValue.TabIndex = 6;
            this.labRealMoneyValue.Text = "0.00";
            this.labRealMoneyValue.TextAlign = ContentAlignment.MiddleRight;
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.Dock = DockStyle.Fill;
            this.labRealMoneyText.Font = new Font("宋体", 18F, FontStyle.Bold);
            this.labRealMoneyText.Location = new Point(3, 20);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new Size(144, 80);
            this.labRealMoneyText.TabIndex = 5;
            this.labRealMoneyText.Text = "实收金额：";
            this.labRealMoneyText.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.Dock = DockStyle.Fill;
            this.labEffectMoneyValue.Font = new Font("Times New Roman", 30F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.labEffectMoneyValue.Location = new Point(542, 0);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.Size = new Size(219, 91);
            this.labEffectMoneyValue.TabIndex = 4;
            this.labEffectMoneyValue.Text = "0.00";
            this.labEffectMoneyValue.TextAlign = ContentAlignment.MiddleRight;
            // 
            // myStatus
            // 
            this.myStatus.AutoSize = false;
            this.myStatus.Items.AddRange(new ToolStripItem[] { this.staSquad, this.staOpertor, this.staStoreType, this.staNetwork });
            this.myStatus.Location = new Point(0, 0x199);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new Size(0x2aa, 0x1b);
            this.myStatus.SizingGrip = false;
            this.myStatus.TabIndex = 0x1f;
            this.myStatus.Text = "statusStrip1";
            // 
            // staSquad
            // 
            this.staSquad.BackColor = Color.Transparent;
            this.staSquad.BorderSides = ToolStripStatusLabelBorderSides.All;
            this.staSquad.Name = "staSquad";
            this.staSquad.Size = new Size(0x2d, 0x16);
            this.staSquad.Text = "班次：";
            this.staSquad.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // staOpertor
            // 
            this.staOpertor.BackColor = Color.Transparent;
            this.staOpertor.BorderSides = ToolStripStatusLabelBorderSides.All;
            this.staOpertor.Name = "staOpertor";
            this.staOpertor.Size = new Size(0x39, 0x16);
            this.staOpertor.Text = "操作员：";
            this.staOpertor.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // staStoreType
            // 
            this.staStoreType.BackColor = SystemColors.Control;
            this.staStoreType.BorderSides = ToolStripStatusLabelBorderSides.All;
            this.staStoreType.Name = "staStoreType";
            this.staStoreType.Size = new Size(0x45, 0x16);
            this.staStoreType.Text = "门店类型：";
            // 
            // staNetwork
            // 
            this.staNetwork.BackColor = SystemColors.Control;
            this.staNetwork.BorderSides = ToolStripStatusLabelBorderSides.All;
            this.staNetwork.Name = "staNetwork";
            this.staNetwork.Size = new Size(0x45, 0x16);
            this.staNetwork.Text = "网络状况：";
            this.staNetwork.Visible = false;
            // 
            // btnClose
            // 
            this.btnClose.BackColor = Color.AliceBlue;
            this.btnClose.DialogResult = DialogResult.Cancel;
            this.btnClose.Location = new Point(590, 0x174);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new Size(80, 0x1c);
            this.btnClose.TabIndex = 5;
            this.btnClose.Text = "退出(Esc)";
            this.btnClose.UseVisualStyleBackColor = false;
            // 
            // btnEnable
            // 
            this.btnEnable.BackColor = Color.AliceBlue;
            this.btnEnable.Location = new Point(0x170, 0x174);
            this.btnEnable.Name = "btnEnable";
            this.btnEnable.Size = new Size(80, 0x1c);
            this.btnEnable.TabIndex = 3;
            this.btnEnable.Text = "启用(F3)";
            this.btnEnable.UseVisualStyleBackColor = false;
            this.btnEnable.Click += new EventHandler(this.btnEnable_Click);
            // 
            // txtCardCode
            // 
            this.txtCardCode.AllowChars = "";
            this.txtCardCode.AllowSpace = false;
            this.txtCardCode.AutoCaptionWidth = true;
            this.txtCardCode.AutoTitleWidth = "True";
            this.txtCardCode.BackText = null;
            this.txtCardCode.Caption = "卡    号:";
            this.txtCardCode.CaptionBackColor = Color.Transparent;
            this.txtCardCode.ColSpan = 1;
            this.txtCardCode.DenyChars = null;
            this.txtCardCode.EnableControl = "True";
            this.txtCardCode.ForeColor = SystemColors.ControlText;
            this.txtCardCode.InincludedSQL = "";
            this.txtCardCode.Location = new Point(12, 15);
            this.txtCardCode.MaxReadLength = 3;
            this.txtCardCode.Name = "txtCardCode";
            this.txtCardCode.PasswordChar = "\0";
            this.txtCardCode.QueryValue = "";
            this.txtCardCode.Size = new Size(0x234, 0x15);
            this.txtCardCode.SupportSwipe = false;
            this.txtCardCode.TabIndex = 0;
            this.txtCardCode.TextAlign = "left";
            this.txtCardCode.TextDataType = "text";
            this.txtCardCode.TextImeMode = "Disable";
            this.txtCardCode.TextMaxLen = "50";
            this.txtCardCode.TimeInterval = 300;
            this.txtCardCode.ToolTips = "卡    号:";
            this.txtCardCode.Validation = false;
            this.txtCardCode.KeyDown += new KeyEventHandler(this.txtCardCode_KeyDown);
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            this.timer1.Tick += new EventHandler(this.timer1_Tick);
            // 
            // txtPhone
            // 
            this.txtPhone.AllowChars = "";
            this.txtPhone.AllowSpace = false;
            this.txtPhone.AutoCaptionWidth = true;
            this.txtPhone.AutoTitleWidth = "True";
            this.txtPhone.BackText = null;
            this.txtPhone.Caption = "手 机 号:";
            this.txtPhone.CaptionBackColor = Color.Transparent;
            this.txtPhone.ColSpan = 1;
            this.txtPhone.DenyChars = null;
            this.txtPhone.EnableControl = "True";
            this.txtPhone.ForeColor = SystemColors.ControlText;
            this.txtPhone.InincludedSQL = "";
            this.txtPhone.Location = new Point(12, 0x33);
            this.txtPhone.MaxReadLength = 3;
            this.txtPhone.Name = "txtPhone";
            this.txtPhone.PasswordChar = "\0";
            this.txtPhone.QueryValue = "";
            this.txtPhone.Size = new Size(0xf4, 0x15);
            this.txtPhone.SupportSwipe = false;
            this.txtPhone.TabIndex = 0x20;
            this.txtPhone.TextAlign = "left";
            this.txtPhone.TextDataType = "text";
            this.txtPhone.TextImeMode = "Disable";
            this.txtPhone.TextMaxLen = "50";
            this.txtPhone.TimeInterval = 300;
            this.txtPhone.ToolTips = "手 机 号:";
            this.txtPhone.Validation = false;
            // 
            // txtConsumer
            // 
            this.txtConsumer.AllowChars = "";
            this.txtConsumer.AllowSpace = false;
            this.txtConsumer.AutoCaptionWidth = true;
            this.txtConsumer.AutoTitleWidth = "True";
            this.txtConsumer.BackText = null;
            this.txtConsumer.Caption = "客户名称:";
            this.txtConsumer.CaptionBackColor = Color.Transparent;
            this.txtConsumer.ColSpan = 1;
            this.txtConsumer.DenyChars = null;
            this.txtConsumer.EnableControl = "True";
            this.txtConsumer.ForeColor = SystemColors.ControlText;
            this.txtConsumer.InincludedSQL = "";
            this.txtConsumer.Location = new Point(0x106, 0x33);
            this.txtConsumer.MaxReadLength = 3;
            this.txtConsumer.Name = "txtConsumer";
            this.txtConsumer.PasswordChar = "\0";
            this.txtConsumer.QueryValue = "";
            this.txtConsumer.Size = new Size(0x13a, 0x15);
            this.txtConsumer.SupportSwipe = false;
            this.txtConsumer.TabIndex = 0x20;
            this.txtConsumer.TextAlign = "left";
            this.txtConsumer.TextDataType = "text";
            this.txtConsumer.TextImeMode = "NoControl";
            this.txtConsumer.TextMaxLen = "50";
            this.txtConsumer.TimeInterval = 300;
            this.txtConsumer.ToolTips = "客户名称:";
            this.txtConsumer.Validation = false;
            // 
            // btnUnEnable
            // 
            this.btnUnEnable.BackColor = Color.AliceBlue;
            this.btnUnEnable.Location = new Point(0x1c6, 0x174);
            this.btnUnEnable.Name = "btnUnEnable";
            this.btnUnEnable.Size = new Size(80, 0x1c);
            this.btnUnEnable.TabIndex = 4;
            this.btnUnEnable.Text = "停用(F4)";
            this.btnUnEnable.UseVisualStyleBackColor = false;
            this.btnUnEnable.Click += new EventHandler(this.btnUnEnable_Click);
            // 
            // btnQuery
            // 
            this.btnQuery.BackColor = Color.AliceBlue;
            this.btnQuery.Location = new Point(590, 44);
            this.btnQuery.Name = "btnQuery";
            this.btnQuery.Size = new Size(80, 0x1c);
            this.btnQuery.TabIndex = 2;
            this.btnQuery.Text = "查询(F2)";
            this.btnQuery.UseVisualStyleBackColor = false;
            this.btnQuery.Click += new EventHandler(this.btnQuery_Click);
            // 
            // gridDeposits
            // 
            this.gridDeposits.AllowUserToAddRows = false;
            this.gridDeposits.AllowUserToDeleteRows = false;
            this.gridDeposits.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridDeposits.Location = new Point(0x10, 0x60);
            this.gridDeposits.Name = "gridDeposits";
            this.gridDeposits.ReadOnly = true;
            this.gridDeposits.RowTemplate.Height = 0x17;
            this.gridDeposits.Size = new Size(0x28e, 270);
            this.gridDeposits.TabIndex = 0x21;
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
            this.controlVerifiCode.EnableControl = "False";
            this.controlVerifiCode.FillControlOnTextLeave = true;
            this.controlVerifiCode.Format = null;
            this.controlVerifiCode.FormatType = null;
            this.controlVerifiCode.IgnoreTextChange = false;
            this.controlVerifiCode.InincludedSQL = "";
            this.controlVerifiCode.IsExclude = false;
            this.controlVerifiCode.IsSendOver = false;
            this.controlVerifiCode.LMark = "";
            this.controlVerifiCode.Location = new System.Drawing.Point(12, 379);
            this.controlVerifiCode.Name = "controlVerifiCode";
            this.controlVerifiCode.Operator = "";
            this.controlVerifiCode.ParentCondition = "";
            this.controlVerifiCode.ShowIcon = false;
            this.controlVerifiCode.Size = new System.Drawing.Size(299, 21);
            this.controlVerifiCode.TabIndex = 36;
            this.controlVerifiCode.TabStop = false;
            this.controlVerifiCode.TextMaxLen = "256";
            this.controlVerifiCode.ToolTips = "短信验证码:";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.onClick += new CustomEventHandler(this.controlVerifiCode_onClick);
            // 
            // FormDepositEnable
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.FromArgb(220, 240, 0xff);
            this.CancelButton = this.btnClose;
            this.ClientSize = new Size(0x2aa, 0x1b4);
            this.Controls.Add(this.controlVerifiCode);
            this.Controls.Add(this.gridDeposits);
            this.Controls.Add(this.btnQuery);
            this.Controls.Add(this.txtConsumer);
            this.Controls.Add(this.txtPhone);
            this.Controls.Add(this.txtCardCode);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.btnUnEnable);
            this.Controls.Add(this.btnEnable);
            this.Controls.Add(this.myStatus);
            this.Controls.Add(this.lblLine);
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormDepositEnable";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "储值卡启用停用";
            this.Load += new EventHandler(this.frmDeposit_Load);
            this.FormClosing += new FormClosingEventHandler(this.frmDeposit_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FormDepositEnable_KeyDown);
            this.tablePanelShow.ResumeLayout(false);
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridDeposits)).EndInit();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Order matters here. ApplyUIText must follow InitializeComponent so resource texts
        /// replace the built-in captions. AutoGenerateColumns is turned off before InitGrid so only
        /// the six declared columns show once a table is bound. InitStatus runs after ApplyUIText
        /// so its formatted status texts are the ones left on screen.
        /// </summary>
        public FormDepositEnable()
        {
            this.InitializeComponent();
            this.ApplyUIText();

            this.gridDeposits.AutoGenerateColumns = false;
            // May start timer1 when a reader opens. All its failures are swallowed, so the form
            // still opens without a reader.
            this.InitReadEquipment();
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.InitGrid();
            this.InitCardCodeControl();
            this.InitStatus();
            // With SMS checking on, the verification control is shown and enabled; otherwise it is
            // hidden. DoSetEnable reads the same parameter to decide whether to check the code.
            bool isSend = UFIDA.Retail.Common.Tools.GetBoolSysPara("SCardUseMoblieSendCheck");//判断一下启用储值卡是否要短信验证
            if (isSend)
            {
                controlVerifiCode.AutoCaptionWidth = true;

                controlVerifiCode.ShowIcon = true;
                controlVerifiCode.EnableControl = "True";
            }
            else
            {
                controlVerifiCode.Visible = false;
            }
        }


        /// <summary>
        /// Enter in the card box runs the query directly. Passing nulls is harmless because
        /// btnQuery_Click ignores its arguments.
        /// </summary>
        private void txtCardCode_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                btnQuery_Click(null, null);
            }
        }

        private void InitCardCodeControl()
        {
            // The inner TextBox is hooked so that every edit marks the card as changed, whether
            // typed or written by the reader code.
            this.txtCardCode.TextBox.TextChanged += new EventHandler(this.txt_cardcode_TextChanged);
        }

        /// <summary>
        /// True once the card text has changed since the last leave, so leaving the box without
        /// edits does not repeat the query.
        /// </summary>
        private Boolean CardChange = false;
        private void txt_cardcode_TextChanged(object sender, EventArgs e)
        {
            CardChange = true;
        }

        private void TextBox_Leave(object sender, EventArgs e)
        {
            // Queries only when the text changed, then clears the flag so the next leave without
            // edits is ignored.
            if (this.CardChange)
            {
                CardTextLeaveMethod();
                this.CardChange = false;
            }
        }

        /// <summary>
        /// Card id read from the reader device. ReadCardByEquipment resets it before each read, and
        /// CardLeaveMothod passes it to CardQuery alongside the typed filters.
        /// </summary>
        private String strSCID = "";
        private void CardTextLeaveMethod()
        {
            // On a successful query, focus moves to the grid. On failure, the card box and the SMS
            // state are cleared and the cursor returns to the card box for a new entry.
            if (this.CardLeaveMothod())
            {
                this.gridDeposits.Focus(); //gridDeposits
            }
            else
            {
                ClearValue();
                txtCardCode.TextBox.Focus();
                return;
            }
        }


        private String isExistShow = "";
        /// <summary>
        /// Runs the card query with the trimmed card number and the customer-name and phone
        /// filters. If errMsg comes back non-empty it is shown, the grid keeps its previous data,
        /// and the current isok value is returned. Otherwise isok becomes true and the result table
        /// is bound.
        /// </summary>
        private bool CardLeaveMothod()
        {
            this.cardCode = this.txtCardCode.TextBox.Text.Trim();
            string errMsg = "";

            DataTable dt = InTerfaceCartSavingOperater.CardQuery(cardCode, this.txtConsumer.ControlValue, this.txtPhone.ControlValue, ref errMsg, this.strSCID);
            if (errMsg != "")
            {
                RetailMessageBox.ShowExclamation(errMsg);
                return isok;
            }
            isok = true;
            if (dt != null)
            {
                //启用停用加显示
                if (dt.Columns.Contains("fbitIsStop"))
                {
                    // Adds the computed column that InitGrid's first column binds to by name.
                    // Being an Expression column, it recalculates when DoSetEnable writes
                    // fbitIsStop, so the status text follows without a new query. Stopped cards
                    // show the 0062 text and others the 0063 text, the same pair used in
                    // DoSetEnable's success message.
                    DataColumn dcIsStop = new DataColumn("fbitIsStopText", typeof(string));
                    dcIsStop.Expression = "IIF(fbitIsStop=true, '" + UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0062 + "', '" + UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0063 + "')";
                    dt.Columns.Add(dcIsStop);
                }
            }
            // Binding replaces any previous table, and a null result empties the grid. DoSetEnable
            // and controlVerifiCode_onClick cast DataSource back to DataTable, so it must stay a
            // DataTable.
            this.gridDeposits.DataSource = dt;
            this.gridDeposits.Focus();
            return isok;
        }

        void dt_RowChanged(object sender, DataRowChangeEventArgs e)
        {
            int index = e.Row.Table.Rows.IndexOf(e.Row);
            bool isStop = (bool)e.Row["fbitIsStop"];
        }

        private void btnQuery_Click(object sender, EventArgs e)
        {
            // The boolean result is ignored. On error the message box is all the operator sees,
            // and focus is not sent back to the card box as CardTextLeaveMethod does.
            CardLeaveMothod();

        }

        public DialogResult MessageClert(string message, string titile)
        {
            // Shows a Yes/No question with a question icon and returns the button the operator
            // pressed.
            return MessageBox.Show(message, titile,
           MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }
        private void btnEnable_Click(object sender, EventArgs e)
        {

            // Enable and disable share DoSetEnable; only the target status differs.
            this.DoSetEnable(CardStatus.Enable);
        }

        private void btnUnEnable_Click(object sender, EventArgs e)
        {

            this.DoSetEnable(CardStatus.UnEnable);
        }

        /// <summary>
        /// Applies the target status to the grid's current row after a chain of checks, each of
        /// which returns early with a message. First the SMS code must be present, sent, sent to
        /// this row's phone, and matching. Then a stopped card cannot be stopped again. Enabling is
        /// allowed only for a stopped card whose fbitIsChanged flag, where that column exists, is
        /// false.
        /// </summary>
        private void DoSetEnable(CardStatus statusToSet)
        {
            // An empty grid returns without any message, unlike the no-current-row case below.
            if (this.gridDeposits.Rows.Count == 0)
            {
                return;
            }
            if (this.gridDeposits.CurrentCell.RowIndex < 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0057);
                return;
            }
            //短信验证码
            Boolean isSend = UFIDA.Retail.Common.Tools.GetBoolSysPara("SCardUseMoblieSendCheck");//判断一下启用储值卡是否要短信验证
            // The grid row index is used directly as a DataTable row index. This matches because
            // every grid column is NotSortable, so grid order stays table order.
            String PhoneNumb = ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fchrCustomerPhone"].ToString();//储值卡所关联的手机号码
            if (isSend)
            {
                // The typed code is checked before whether a code was sent, so an empty box gets
                // the "enter code" warning even when nothing has been sent yet.
                if (this.controlVerifiCode.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning("请输入短信验证码！");
                    this.controlVerifiCode.SetFocus();
                    return;
                }

                // VerifiPhone stays empty until controlVerifiCode_onClick sends a code. Comparing
                // it with the row's phone stops a code sent for one card from being used after the
                // selection moves to a card with a different phone.
                if (this.controlVerifiCode.VerifiPhone.ToString() == "")
                {
                    RetailMessageBox.ShowWarning("请先发送手机短信验证码！");
                    return;
                }
                else if (this.controlVerifiCode.VerifiPhone.ToString() != PhoneNumb)
                {
                    RetailMessageBox.ShowWarning("手机号发生变化，与验证的手机号不一致！");
                    this.controlVerifiCode.SetFocus();
                    return;
                }
                //是否需要验证
                if (this.controlVerifiCode.VerificationCode.ToString() != this.controlVerifiCode.ControlValue.ToString())
                {
                    // The typed code must match the sent code exactly as a string. On a mismatch
                    // the sent code is kept, so the operator can simply retype.
                    RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                    this.controlVerifiCode.SetFocus();
                    return;
                }
            }

            // The card code, id and balance are read as text, and the balance is passed to
            // SetCardStatus unchanged as a string.
            string cardmessage = ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fchrStoredCardCode"].ToString();
            string cardid = ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fchrStoredCardID"].ToString();
            string balance = ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["flotAmount"].ToString();
            bool isStop = Tools.GetBoolColumnValue(((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fbitIsStop"]);

            // Example: a row with fbitIsStop true under F4 stops here with the 0058 message; under
            // F3 it passes this check and goes on to the enable rules.
            if (isStop && (statusToSet == CardStatus.UnEnable))
            {
                RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0058, cardmessage));     //此卡已经经裁停用
                return;
            }

            if (statusToSet == CardStatus.Enable)
            {
                if (!isStop) //未停止的卡才能被启用。
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0059, cardmessage));             //储值卡 {0} 已经处于启用状态
                    return;
                }
                // fbitIsChanged is only checked when the query returned that column; otherwise
                // enabling a stopped card goes straight to SetCardStatus.
                if (((DataTable)this.gridDeposits.DataSource).Columns.Contains("fbitIsChanged"))
                {
                    if (Tools.GetBoolColumnValue(((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fbitIsChanged"]))
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0060, cardmessage));       //储值卡{0}换卡操作没有完成，请继续换卡操作
                        return;
                    }
                }
            }

            string errMsg = "";

            // errMsg carries the reason when isOK is false. Nothing local has changed yet at that
            // point, so the row still shows the old status.
            bool isOK = InTerfaceCartSavingOperater.SetCardStatus(statusToSet, cardid, cardmessage, balance, ref errMsg);
            if (!isOK)
            {
                RetailMessageBox.ShowError(errMsg);
                return;
            }
            ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fbitIsStop"] = (statusToSet == CardStatus.UnEnable) ? true : false;
            ((DataTable)this.gridDeposits.DataSource).AcceptChanges();
            // By now fbitIsStop has been written and AcceptChanges has cleared the row's Modified
            // state. The table matches the new status without a requery, and the computed status
            // text already shows it.
            RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0061, cardmessage
                , statusToSet == CardStatus.UnEnable ? UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0062 : UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0063));
            // Clearing the sent code, phone and counter forces a fresh SMS code for the next
            // enable or disable.
            this.controlVerifiCode.ControlValue = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.second = 0;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
            this.Dispose();
        }

        private void ClearValue()
        {
            // Empties the card box and resets all SMS verification state, the same way DoSetEnable
            // does after a success. The phone and customer-name filters are left as typed.
            this.txtCardCode.TextBox.Text = "";
            this.txtCardCode.TextBox.Focus();
            this.controlVerifiCode.ControlValue = "";
            this.controlVerifiCode.VerifiPhone = "";
            this.controlVerifiCode.VerificationCode = "";
            this.controlVerifiCode.second = 0;
        }

        /// <summary>
        /// Columns bind by DataPropertyName to the names returned by CardQuery and to
        /// fbitIsStopText. With the 654-pixel grid width, the status column is 654/12 = 54 pixels
        /// and each of the other five is 654/6 = 109, for 599 in total.
        /// </summary>
        private void InitGrid()
        {
            System.Windows.Forms.DataGridViewTextBoxColumn newColumn;


            newColumn = new DataGridViewTextBoxColumn();
            // NotSortable keeps grid rows in table order, which the row-index lookups in
            // DoSetEnable and controlVerifiCode_onClick rely on.
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0199;
            newColumn.DataPropertyName = "fbitIsStopText";
            newColumn.Width = gridDeposits.Width / 12;
            gridDeposits.Columns.Add(newColumn);


            newColumn = new DataGridViewTextBoxColumn();
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_frmConsumeBySavingCard_cardcode_HeaderText;
            newColumn.DataPropertyName = "fchrStoredCardCode";
            newColumn.Width = gridDeposits.Width / 6;
            gridDeposits.Columns.Add(newColumn);

            newColumn = new DataGridViewTextBoxColumn();
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0200;
            newColumn.DataPropertyName = "fchrCustomerName";
            newColumn.Width = gridDeposits.Width / 6;
            gridDeposits.Columns.Add(newColumn);

            newColumn = new DataGridViewTextBoxColumn();
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0201;
            newColumn.DataPropertyName = "fchrCustomerCode";
            newColumn.Width = gridDeposits.Width / 6;
            gridDeposits.Columns.Add(newColumn);

            newColumn = new DataGridViewTextBoxColumn();
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0202;
            newColumn.DataPropertyName = "fchrCustomerPhone";
            newColumn.Width = gridDeposits.Width / 6;
            gridDeposits.Columns.Add(newColumn);

            newColumn = new DataGridViewTextBoxColumn();
            newColumn.SortMode = DataGridViewColumnSortMode.NotSortable;
            newColumn.HeaderText = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0203;    //"编辑时间";
            newColumn.DataPropertyName = "fdtmCreatedDate";
            newColumn.Width = gridDeposits.Width / 6;
            gridDeposits.Columns.Add(newColumn);

        }


        private void InitStatus()
        {
            // Fills the status strip from system parameters. The network label is formatted too
            // but stays hidden, as set in InitializeComponent. Selecting the card box gives it the
            // initial cursor.
            this.staSquad.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0041, Tools.GetStringSysPara("班次名称"));
            this.staOpertor.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0043, Tools.GetStringSysPara("操作员名称"));
            this.staStoreType.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0044, Tools.GetStringSysPara("StoreType"));
            this.staNetwork.Text = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0045, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0046);
            //显示光标
            this.txtCardCode.Select();
        }

        private Color GetColorFromString(string colorValue)
        {

            // Accepts a color name or an "r,g,b" triple. An empty string gives Transparent, "Red"
            // goes through Color.FromName, "10,20,30" gives FromArgb(10, 20, 30), and any other
            // part count such as "1,2" gives Transparent. int.Parse throws on non-numeric parts,
            // and FromArgb throws on values outside 0 to 255.
            if (colorValue.Length == 0)
            {
                return Color.Transparent;
            }

            if (colorValue.IndexOf(',') == -1)
                return Color.FromName(colorValue);
            else
            {
                string[] colors = colorValue.Split(",".ToCharArray());
                if (colors.Length == 3)
                    return Color.FromArgb(int.Parse(colors[0]), int.Parse(colors[1]), int.Parse(colors[2]));
                else return Color.Transparent;
            }
        }

        /// <summary>
        /// Supplies the reader settings: TimeInterval for the timer and MaxReadLength for the
        /// keystroke buffer. GetReadConfig is called in InitReadEquipment's keyboard-reader branch.
        /// </summary>
        private UFIDA.Retail.GatheringReceipt.business.BusinesOperate businesOperate = new UFIDA.Retail.GatheringReceipt.business.BusinesOperate();
        private string cardCode = "";
        private string fchrItemID = "";

        private void frmDeposit_FormClosing(object sender, FormClosingEventArgs e)
        {

            // Closes the reader only if it opened, swallowing any exception so closing cannot fail
            // here. It then stops the timer so no Tick reaches a closing form.
            if (Icardcom != null)
            {
                try
                {
                    if (this.isopenReadEquipment)
                    {
                        //关闭读卡器
                        Icardcom.CloseAllEuipment();
                    }
                }
                catch
                {
                }
            }
            timer1.Enabled = false;
        }

        private void frmDeposit_Load(object sender, EventArgs e)
        {

        }


        private void ShowDisplay(int state)
        {

        }

        /// <summary>
        /// Reader factory and the instance it returns. Icardcom stays null if the factory throws in
        /// InitReadEquipment.
        /// </summary>
        private ReadCardBaseFactory cardcom;
        private IReadCardBase Icardcom;
        /// <summary>
        /// Result of CardLeaveMothod; set to true after a query returns without error.
        /// </summary>
        private bool isok;
        private string fchrRetailVouchID;


        //初始化读卡设备s
        private bool isopenReadEquipment = false;
        /// <summary>
        /// Stays true unless InitReadEquipment finds mode 1 with no device. Only when it is false
        /// does ReadCardByEquipment copy the keystroke buffer into the card box.
        /// </summary>
        private bool OnlyWriteByInPutRate = true;
        /// <summary>
        /// Opens the reader through the factory and starts polling if it opens. StoredCardMode then
        /// sets the card box behavior. In modes 1 or 3 with an open device, or in mode 3 alone, the
        /// box is read-only. Mode 1 without a device loads the read settings, greys the box, and
        /// turns on buffered keyboard input. Any exception ends the method silently, which also
        /// skips the context-menu and KeyPress wiring below.
        /// </summary>
        public void InitReadEquipment()
        {
            try
            {
                cardcom = new ReadCardBaseFactory();
                Icardcom = cardcom.GetInstance();
                //打开串口
                isopenReadEquipment = Icardcom.OpenEquipment();
                if (this.isopenReadEquipment)
                {
                    timer1.Enabled = true;
                    this.TimerTranFlag = true;
                }

                if (Tools.GetStringSysPara("StoredCardMode") == "1" || Tools.GetStringSysPara("StoredCardMode") == "3")
                {
                    if (timer1.Enabled)
                    {
                        //外设方式输入
                        this.txtCardCode.TextBox.ReadOnly = true;
                    }
                    else if (Tools.GetStringSysPara("StoredCardMode") == "3")
                    {
                        this.txtCardCode.TextBox.ReadOnly = true;
                    }
                    else if (Tools.GetStringSysPara("StoredCardMode") != "3")
                    {
                        businesOperate.GetReadConfig();
                        this.txtCardCode.TextBox.BackColor = System.Drawing.SystemColors.Control;
                        this.OnlyWriteByInPutRate = false;
                    }
                }

                // An empty context menu replaces the default cut/copy/paste menu, so a right-click
                // paste cannot bypass the KeyPress filtering.
                this.txtCardCode.TextBox.ContextMenu = new ContextMenu();
                this.txtCardCode.TextBox.KeyPress += new KeyPressEventHandler(this.TextBox_KeyPress);
            }
            catch
            { }
        }

        //按键事件
        private String pressTempString = "";
        /// <summary>
        /// In mode 1, letters and digits are swallowed into pressTempString, and StartTime makes
        /// the timer flush them later. Backspace passes through, Enter passes only when the buffer
        /// is non-empty, and every other key is suppressed. In other modes, Enter and Backspace
        /// pass and any non-alphanumeric key is suppressed.
        /// </summary>
        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            //1=配置模式输入,2=保存模式输入,3=外设方式输入
            e.Handled = false;
            if (Tools.GetStringSysPara("StoredCardMode") == "1")
            {
                StartTime();
                if (e.KeyChar.ToString() == (Convert.ToChar(13).ToString()))//读卡器回车
                {
                    if (this.pressTempString != "")
                    {
                        return;
                    }
                }
                else if (e.KeyChar.ToString() == (Convert.ToChar(8).ToString()))//退格
                {
                    return;
                }
                else if (BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    //如果是数字或者字母，需要记录此操作   
                    if (string.IsNullOrEmpty(this.pressTempString.Trim()))
                    {
                        this.pressTempString = e.KeyChar.ToString();
                    }
                    else
                    {
                        this.pressTempString += e.KeyChar.ToString();
                    }
                    e.Handled = true;
                    return;
                }
                e.Handled = true;
                return;
            }
            else
            {
                if (e.KeyChar.ToString() == (Convert.ToChar(13).ToString())) return;
                else if (e.KeyChar.ToString() == (Convert.ToChar(8).ToString())) return;
                else
                {
                    if (!BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                    {
                        e.Handled = true;
                    }
                }
            }
        }

        //开启定时器
        public void StartTime()
        {
            // Does nothing while the timer already runs, so repeated keystrokes do not reset it.
            // Otherwise it arms TimerTranFlag so the next Tick calls ReadCardByEquipment, and
            // switches to the configured interval.
            if (timer1.Enabled) return;
            this.timer1.Enabled = true;
            this.TimerTranFlag = true;
            this.timer1.Interval = this.businesOperate.TimeInterval;
        }

        /// <summary>
        /// Gate that lets only one ReadCardByEquipment run at a time. It is cleared before a read
        /// and set again after a device read completes.
        /// </summary>
        private bool TimerTranFlag = false;
        private void timer1_Tick(object sender, EventArgs e)
        {
            // Reads only while the card box has focus, so the reader is not polled while the
            // operator works elsewhere. The flag is cleared first because message boxes opened
            // during the read keep pumping messages, and a Tick arriving then must not start a
            // second read.
            if (this.TimerTranFlag && this.txtCardCode.TextBox.Focused)
            {
                this.TimerTranFlag = false;
                ReadCardByEquipment();
            }
        }

        //读卡设备读卡进行相应操作
        private void ReadCardByEquipment()
        {
            // With an open device, this fetches the card id into strSCID. A non-empty errMsg goes
            // into the card box with a beep, but only when it differs from the text already shown,
            // so one message does not beep on every Tick. Without a device, a buffered entry of at
            // least MaxReadLength characters replaces the box text, a shorter one is dropped, and
            // the timer stops until the next keystroke restarts it.
            this.strSCID = "";
            if (isopenReadEquipment) //外设读卡可用
            {
                if (Icardcom != null)
                {
                    DateTime time1 = System.DateTime.Now;
                    string errMsg = "";
                    Icardcom.GetStoredCardNum(ref strSCID, ref errMsg);//获取卡信息
                    DateTime time2 = System.DateTime.Now;
                    if (errMsg != "")  //未读取到卡
                    {
                        if (errMsg != this.txtCardCode.TextBox.Text)
                        {
                            Icardcom.Equipmentbeep(10);
                            this.txtCardCode.TextBox.Text = errMsg;
                        }
                    }
                    else
                    {
                        //目前程序处理一次读取信息的时间均小于1s.根据此测试结果,认为读卡器断开之后,会返回相关的代码.
                        //如果出现两秒未读取到的结果,则认为读卡器异常
                        int m = time2.Minute - time1.Minute;
                        // Example: a read starting at 10:15:03 and ending at 10:15:06 gives m 0
                        // and s 3, so the reader is treated as failing and isopenReadEquipment
                        // turns false. Later Ticks then take the keyboard branch, which stops the
                        // timer even if the operator answered No.
                        int s = time2.Second - time1.Second;
                        if (s > 2 || m > 1)
                        {
                            //创建一个DIALOG,并提示由于未能获取卡信息,导致该事件一直在触发.提示用户之后选择关闭定时器
                            this.isopenReadEquipment = false;
                            if (System.Windows.Forms.DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0047,
                                                         System.Windows.Forms.MessageBoxDefaultButton.Button1))
                            {
                                this.timer1.Enabled = false;
                            }
                        }
                    }
                    // Re-arms the Tick gate after every device read, whether it succeeded or not.
                    this.TimerTranFlag = true;
                }
            }
            else
            {
                if (!this.OnlyWriteByInPutRate)//只能通过输入器输入
                {
                    if (!string.IsNullOrEmpty(this.pressTempString.Trim()))
                    {
                        // Example: with MaxReadLength 8, a 10-character buffer is trimmed and
                        // written to the box, while "A12" is discarded when the buffer is cleared
                        // below.
                        if (this.pressTempString.Length >= this.businesOperate.MaxReadLength)
                        {
                            this.txtCardCode.TextBox.Text = this.pressTempString.Trim();
                        }
                    }
                    this.pressTempString = "";
                }
                //如果存在外设读卡器,未正常开启,关闭定时器,避免读卡异常或者卡号输入异常.
                timer1.Enabled = false;
            }
        }

        public void OpenDrawer()
        {
            // Opens the cash drawer when DeviceManager returns one. A missing drawer or any device
            // exception is ignored.
            try
            {
                ICashDrawerControl drawerControl = DeviceManager.getCashDrawer();
                if (drawerControl != null)
                {
                    drawerControl.openDrawer();
                }
            }
            catch
            {
            }
        }

        private void FormDepositEnable_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is on, so these shortcuts work whichever control has focus. PerformClick
            // sends them through the same Click handlers the buttons use.
            switch (e.KeyCode)
            {
                case Keys.Escape:
                    btnClose.PerformClick();
                    break;
                case Keys.F2:
                    btnQuery.PerformClick();
                    break;
                case Keys.F3:
                    btnEnable.PerformClick();
                    break;
                case Keys.F4:
                    btnUnEnable.PerformClick();
                    break;
            }
        }

        private void gridDeposits_KeyDown(object sender, KeyEventArgs e)
        {
            // Same key-to-button mapping as the form-level handler, for key events raised on the
            // grid itself.
            switch (e.KeyCode)
            {
                case Keys.Escape:
                    btnClose.PerformClick();
                    break;
                case Keys.F2:
                    btnQuery.PerformClick();
                    break;
                case Keys.F3:
                    btnEnable.PerformClick();
                    break;
                case Keys.F4:
                    btnUnEnable.PerformClick();
                    break;
            }
        }

        //单击事件触发
        private void controlVerifiCode_onClick(object sender, gerenalEventAgrs e)
        {
            // Sends an SMS code to the current row's phone. IsSendOver is set false when the row
            // has no phone, and true only after a successful send. Only then are the sent code and
            // phone stored for DoSetEnable to check. A failed send leaves the previous state
            // untouched, and exceptions are shown as messages.
            try
            {
                if (this.gridDeposits.Rows.Count == 0)
                {
                    return;
                }
                if (this.gridDeposits.CurrentCell.RowIndex < 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0057);
                    return;
                }
                //发送验证码到客户预留手机号里 
                string verificationCode = "";//验证码
                //获取手机号
                string phone = ((DataTable)this.gridDeposits.DataSource).Rows[this.gridDeposits.CurrentCell.RowIndex]["fchrCustomerPhone"].ToString();
                //首先判断储值卡所关联的客户是否维护了手机号，未维护提示
                if(String.IsNullOrEmpty(phone))
                {
                    RetailMessageBox.ShowWarning("该会员没有维护移动电话号码！");
                    this.controlVerifiCode.IsSendOver = false;
                    return;
                }
                // The returned verificationCode is kept in the control and compared verbatim with
                // the typed code in DoSetEnable.
                if (VIPOnlineOperater.GetVerifiCodeToPhone(phone, "4", ref verificationCode))
                {
                    this.controlVerifiCode.IsSendOver = true;
                    this.controlVerifiCode.VerificationCode = verificationCode;
                    this.controlVerifiCode.VerifiPhone = phone;//记录验证过的号码
                }
               
            }
            catch (Exception err)
            {
                RetailMessageBox.ShowException(err.Message);
            }
        }
        #region 放开注释的字符串

        private void ApplyUIText()
        {
            // Replaces each caption with its resource string. InitStatus later overwrites the four
            // status labels again with formatted values.
            this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_labRealMoneyValue_Text; //"0.00"
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_labRealMoneyText_Text; //"实收金额："
            this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_labEffectMoneyValue_Text; //"0.00"
            this.myStatus.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_myStatus_Text; //"statusStrip1"
            this.staSquad.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_staSquad_Text; //"班次："
            this.staOpertor.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_staOpertor_Text; //"操作员："
            this.staStoreType.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_staStoreType_Text; //"门店类型："
            this.staNetwork.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_staNetwork_Text; //"网络状况："
            this.btnClose.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_btnClose_Text; //"退出(Esc)"
            this.btnEnable.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_btnEnable_Text; //"启用(F3)"
            this.txtCardCode.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtCardCode_Caption; //"卡    号:"
            this.txtCardCode.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtCardCode_ToolTips; //"卡    号:"
            this.txtPhone.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtPhone_Caption; //"手 机 号:"
            this.txtPhone.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtPhone_ToolTips; //"手 机 号:"
            this.txtConsumer.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtConsumer_Caption; //"客户名称:"
            this.txtConsumer.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_txtConsumer_ToolTips; //"客户名称:"
            this.btnUnEnable.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_btnUnEnable_Text; //"停用(F4)"
            this.btnQuery.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_btnQuery_Text; //"查询(F2)"
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormDepositEnable_Text; //"储值卡启用停用"
        }

        #endregion
    }
}
