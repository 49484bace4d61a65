/*
 * Dialog that asks for a stored-value card password and closes with OK once it is accepted. The
 * caller sets CardCode (also shown on the form), SCID and IsGathering before showing it. When
 * IsGathering or isOffLine is set, OK only keeps the typed text in Password for the caller to
 * check. Otherwise OK queries the card by number, password and SCID, stays open until a row comes
 * back, and exposes that row through CardRow. On showing, the password box gets focus and a voice
 * prompt plays through the shared static player.
 */
using System;
using System.Data;
using System.Media;
using System.Windows.Forms;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 储值卡密码输入：收款时（IsGathering）只取回密码，由调用方随卡号去校验；
    /// 改密码等查询时按卡号与密码查询卡信息，查到才确定，卡信息在 CardRow。
    /// </summary>
    public class FormPwdInput : UFormBase
    {
        /// <summary>
        /// 语音提示（请输入密码）的播放器，改密码界面也用它
        /// </summary>
        public static SoundPlayer player = new SoundPlayer();

        private System.ComponentModel.IContainer components = null;
        private Label labRealMoneyText;
        private Label labRealMoneyValue;
        private Label labEffectMoneyValue;
        private UTextInfo txtPwd;

        /// <summary>是否离线</summary>
        public bool isOffLine = false;
        /// <summary>读卡设备</summary>
        public IReadCardBase Icardcom;
        /// <summary>收款时的储值卡界面</summary>
        public frmConsumeBySavingCard card;

        /// <summary>
        /// Empty unless the caller sets SCID; it is passed as the last argument of the card query.
        /// </summary>
        private string scid = string.Empty;
        private string cardCode = string.Empty;
        private bool isGathering = false;
        /// <summary>
        /// Holds the typed text once OK is pressed, even when the query then fails.
        /// </summary>
        private string password = string.Empty;
        /// <summary>
        /// Stays null in gathering or offline mode and until a query returns a row.
        /// </summary>
        private DataRow cardRow;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// btnClose and btnCancel share the cancel handler, and CancelButton makes Esc take the
        /// same path.
        /// </summary>
        private void InitializeComponent()
        {
            this.labRealMoneyText = new System.Windows.Forms.Label();
            this.labRealMoneyValue = new System.Windows.Forms.Label();
            this.labEffectMoneyValue = new System.Windows.Forms.Label();
            this.txtPwd = new UFIDA.Retail.Components.UTextInfo();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.labRealMoneyText);
            this.MainPanel.Controls.Add(this.labRealMoneyValue);
            this.MainPanel.Controls.Add(this.txtPwd);
            this.MainPanel.Controls.Add(this.labEffectMoneyValue);
            this.MainPanel.Size = new System.Drawing.Size(448, 130);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(394, 0);
            this.btnClose.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 158);
            this.BottomPanel.Size = new System.Drawing.Size(456, 57);
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.Location = new System.Drawing.Point(40, 15);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new System.Drawing.Size(90, 28);
            this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.Location = new System.Drawing.Point(130, 15);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new System.Drawing.Size(270, 28);
            this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtPwd
            // 
            this.txtPwd.Location = new System.Drawing.Point(40, 50);
            this.txtPwd.Name = "txtPwd";
            this.txtPwd.Size = new System.Drawing.Size(360, 30);
            this.txtPwd.TabIndex = 0;
            this.txtPwd.TextMaxLen = "50";
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.ForeColor = System.Drawing.Color.Red;
            this.labEffectMoneyValue.Location = new System.Drawing.Point(40, 90);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.Size = new System.Drawing.Size(360, 28);
            this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // FormPwdInput
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(456, 215);
            this.Name = "FormPwdInput";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Shown += new System.EventHandler(this.FormPwdInput_Shown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        public FormPwdInput()
        {
            this.InitializeComponent();
            this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_Text;
            this.btnOK.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_btnDoChange_Text;
            this.btnCancel.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_btnClose_Text;
            this.labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_labRealMoneyText_Text;
            this.labRealMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_labRealMoneyValue_Text;
            this.labEffectMoneyValue.Text = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_labEffectMoneyValue_Text;
            this.txtPwd.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_txtPwd_Caption;
            this.txtPwd.ToolTips = UFIDA_Retail_GatheringReceipt.RES_STR_CONTROL_FormPwdInput_txtPwd_ToolTips;
            // Masking and the Enter handler are set on the innermost TextBox, the control that
            // actually receives keystrokes.
            this.txtPwd.TextBox.TextBox.PasswordChar = '*';
            this.txtPwd.TextBox.TextBox.KeyDown += new KeyEventHandler(this.txtPwd_KeyDown);
        }

        /// <summary>储值卡ID（芯片号）</summary>
        public string SCID
        {
            get { return this.scid; }
            set { this.scid = value; }
        }

        /// <summary>储值卡编号</summary>
        public string CardCode
        {
            get { return this.cardCode; }
            set
            {
                this.cardCode = value;
                // Setting the number also writes it into labRealMoneyValue, replacing the resource
                // text the constructor put there.
                this.labRealMoneyValue.Text = value;
            }
        }

        /// <summary>是否收款时输入（只取密码，不查询卡）</summary>
        public bool IsGathering
        {
            get { return this.isGathering; }
            set { this.isGathering = value; }
        }

        /// <summary>输入的密码</summary>
        public string Password
        {
            get { return this.password; }
        }

        /// <summary>按卡号与密码查到的卡信息</summary>
        public DataRow CardRow
        {
            get { return this.cardRow; }
        }

        /// <summary>
        /// Focus is set first so typing works even if the sound fails; any playback error is only
        /// logged and the dialog stays usable.
        /// </summary>
        private void FormPwdInput_Shown(object sender, EventArgs e)
        {
            this.txtPwd.TextBox.TextBox.Focus();
            try
            {
                player.Stream = Properties.Resources.InputPW0;
                player.Play();
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
        }

        private void txtPwd_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter goes through PerformClick so it follows exactly the same path as clicking OK.
            if (e.KeyCode == Keys.Enter)
            {
                this.btnOK.PerformClick();
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Password is read before the mode check, so callers in every mode can read it after
            // OK.
            this.password = this.txtPwd.TextBox.TextBox.Text;
            // In gathering or offline mode no lookup happens here; the dialog closes with Password
            // set and CardRow left as it was.
            if (this.isGathering || this.isOffLine)
            {
                this.DialogResult = DialogResult.OK;
                return;
            }
            string errMessage = string.Empty;
            // errMessage is filled by the query; a message, a null table or zero rows each count
            // as failure.
            DataTable dtCard = SavingCardOperator.CardQueryClientInfo(this.cardCode, this.password, out errMessage, this.scid);
            if (!string.IsNullOrEmpty(errMessage) || dtCard == null || dtCard.Rows.Count == 0)
            {
                // A failure keeps the dialog open: the label shows the query's message, or
                // resource text 0148 when none came back, and the password is selected so the next
                // entry overwrites it.
                this.labEffectMoneyValue.Text = string.IsNullOrEmpty(errMessage) ? UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0148 : errMessage;
                this.txtPwd.TextBox.TextBox.SelectAll();
                this.txtPwd.TextBox.TextBox.Focus();
                return;
            }
            // Only the first row is kept when several match.
            this.cardRow = dtCard.Rows[0];
            this.DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
