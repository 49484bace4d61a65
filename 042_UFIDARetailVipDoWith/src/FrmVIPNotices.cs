/*
 * A modal Windows Forms dialog for editing the text of a VIP text-message notice, where the user
 * types freely and clicks buttons to insert placeholder tokens at the caret. Each insert button
 * splices its token into the text box at the current selection start and puts the caret just after
 * it. The caller fills and reads the text through VIPNoticeContent. OK closes the dialog with
 * DialogResult.OK only when CheckCententLength finds the text, with every token removed, to be at
 * most 70 characters; otherwise a warning is shown and the dialog stays open. After
 * InitializeComponent, ApplyUIText replaces the designer captions with resource strings.
 */
using System;
using System.Windows.Forms;

namespace UFIDA.Retail.VipDoWith
{
    public class FrmVIPNotices : Form
    {
        #region 构造函数和属性

        /// <summary>
        /// These seven tokens are the ones the buttons insert, and CheckCententLength strips
        /// exactly the same strings before counting. A new token therefore needs both a click
        /// handler and a Replace call there.
        /// </summary>
        private const string VIPLevel = "^Level^";
        private const string VIPName = "^Name^";
        private const string Point = "^Point^";
        private const string Year = "^Year^";
        private const string Month = "^Month^";
        private const string Day = "^Day^";
        private const string Email = "^Email^";

        private System.ComponentModel.IContainer components = null;
        private TextBox tbxContent;
        private Button btnLevel;
        private Button btnName;
        private Button btnPoint;
        private Button btnYear;
        private Button btnMonth;
        private Button btnDay;
        private Button btnEmail;
        private Label label2;
        private Label label5;
        private FlowLayoutPanel flowLayoutPanelCommand;
        private Button btnCancel;
        private Button btnOK;

        /// <summary>
        /// Reads and writes the text box directly. Set it before showing the dialog to prefill the
        /// text, and read it after the dialog returns OK.
        /// </summary>
        public string VIPNoticeContent
        {
            get { return this.tbxContent.Text; }
            set { this.tbxContent.Text = value; }
        }

        #endregion

        #region 窗体设计器生成的代码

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmVIPNotices));
            this.tbxContent = new TextBox();
            this.btnLevel = new Button();
            this.btnName = new Button();
            this.btnPoint = new Button();
            this.btnYear = new Button();
            this.btnMonth = new Button();
            this.btnDay = new Button();
            this.btnEmail = new Button();
            this.label2 = new Label();
            this.label5 = new Label();
            this.flowLayoutPanelCommand = new FlowLayoutPanel();
            this.btnCancel = new Button();
            this.btnOK = new Button();
            this.flowLayoutPanelCommand.SuspendLayout();
            this.SuspendLayout();
            // 
            // tbxContent
            // 
            this.tbxContent.Location = new System.Drawing.Point(31, 85);
            this.tbxContent.MaxLength = 2000;
            this.tbxContent.Multiline = true;
            this.tbxContent.Name = "tbxContent";
            this.tbxContent.Size = new System.Drawing.Size(386, 143);
            this.tbxContent.TabIndex = 0;
            // 
            // btnLevel
            // 
            this.btnLevel.AutoEllipsis = true;
            this.btnLevel.Location = new System.Drawing.Point(31, 248);
            this.btnLevel.Name = "btnLevel";
            this.btnLevel.Size = new System.Drawing.Size(123, 28);
            this.btnLevel.TabIndex = 1;
            this.btnLevel.Text = "会员级别";
            this.btnLevel.UseVisualStyleBackColor = true;
            this.btnLevel.Click += new EventHandler(this.btnLevel_Click);
            // 
            // btnName
            // 
            this.btnName.AutoEllipsis = true;
            this.btnName.Location = new System.Drawing.Point(160, 248);
            this.btnName.Name = "btnName";
            this.btnName.Size = new System.Drawing.Size(126, 28);
            this.btnName.TabIndex = 2;
            this.btnName.Text = "会员名称";
            this.btnName.UseVisualStyleBackColor = true;
            this.btnName.Click += new EventHandler(this.btnName_Click);
            // 
            // btnPoint
            // 
            this.btnPoint.AutoEllipsis = true;
            this.btnPoint.Location = new System.Drawing.Point(292, 248);
            this.btnPoint.Name = "btnPoint";
            this.btnPoint.Size = new System.Drawing.Size(125, 28);
            this.btnPoint.TabIndex = 3;
            this.btnPoint.Text = "积分余额";
            this.btnPoint.UseVisualStyleBackColor = true;
            this.btnPoint.Click += new EventHandler(this.btnPoint_Click);
            // 
            // btnYear
            // 
            this.btnYear.AutoEllipsis = true;
            this.btnYear.Location = new System.Drawing.Point(31, 291);
            this.btnYear.Name = "btnYear";
            this.btnYear.Size = new System.Drawing.Size(90, 28);
            this.btnYear.TabIndex = 4;
            this.btnYear.Text = "出生年";
            this.btnYear.UseVisualStyleBackColor = true;
            this.btnYear.Click += new EventHandler(this.btnYear_Click);
            // 
            // btnMonth
            // 
            this.btnMonth.AutoEllipsis = true;
            this.btnMonth.Location = new System.Drawing.Point(127, 291);
            this.btnMonth.Name = "btnMonth";
            this.btnMonth.Size = new System.Drawing.Size(87, 28);
            this.btnMonth.TabIndex = 5;
            this.btnMonth.Text = "出生月";
            this.btnMonth.UseVisualStyleBackColor = true;
            this.btnMonth.Click += new EventHandler(this.btnMonth_Click);
            // 
            // btnDay
            // 
            this.btnDay.AutoEllipsis = true;
            this.btnDay.Location = new System.Drawing.Point(220, 291);
            this.btnDay.Name = "btnDay";
            this.btnDay.Size = new System.Drawing.Size(93, 28);
            this.btnDay.TabIndex = 6;
            this.btnDay.Text = "出生日";
            this.btnDay.UseVisualStyleBackColor = true;
            this.btnDay.Click += new EventHandler(this.btnDay_Click);
            // 
            // btnEmail
            // 
            this.btnEmail.AutoEllipsis = true;
            this.btnEmail.Location = new System.Drawing.Point(319, 291);
            this.btnEmail.Name = "btnEmail";
            this.btnEmail.Size = new System.Drawing.Size(98, 28);
            this.btnEmail.TabIndex = 7;
            this.btnEmail.Text = "电子邮箱";
            this.btnEmail.UseVisualStyleBackColor = true;
            this.btnEmail.Click += new EventHandler(this.btnEmail_Click);
            // 
            // label2
            // 
            this.label2.ForeColor = System.Drawing.Color.Red;
            this.label2.Location = new System.Drawing.Point(28, 9);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(401, 28);
            this.label2.TabIndex = 11;
            this.label2.Text = "提示：点击各个变量按钮，可在鼠标点击的光标处插入相应的定制变量名。";
            // 
            // label5
            // 
            this.label5.AutoEllipsis = true;
            this.label5.Location = new System.Drawing.Point(28, 42);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(389, 40);
            this.label5.TabIndex = 14;
            this.label5.Text = "支持下列变量：会员级别、会员名称、出生年、出生月、出生日、积分余额、电子邮箱。";
            // 
            // flowLayoutPanelCommand
            // 
            this.flowLayoutPanelCommand.Controls.Add(this.btnCancel);
            this.flowLayoutPanelCommand.Controls.Add(this.btnOK);
            this.flowLayoutPanelCommand.Dock = DockStyle.Bottom;
            this.flowLayoutPanelCommand.Location = new System.Drawing.Point(0, 347);
            this.flowLayoutPanelCommand.Name = "flowLayoutPanelCommand";
            this.flowLayoutPanelCommand.Padding = new Padding(0, 0, 20, 0);
            this.flowLayoutPanelCommand.RightToLeft = RightToLeft.Yes;
            this.flowLayoutPanelCommand.Size = new System.Drawing.Size(448, 42);
            this.flowLayoutPanelCommand.TabIndex = 18;
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSize = true;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.FlatStyle = FlatStyle.Flat;
            this.btnCancel.Image = (System.Drawing.Image)resources.GetObject("btnCancel.Image");
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnCancel.Location = new System.Drawing.Point(350, 3);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.RightToLeft = RightToLeft.No;
            this.btnCancel.Size = new System.Drawing.Size(75, 28);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnCancel.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.AutoSize = true;
            this.btnOK.FlatStyle = FlatStyle.Flat;
            this.btnOK.Image = (System.Drawing.Image)resources.GetObject("btnOK.Image");
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnOK.Location = new System.Drawing.Point(269, 3);
            this.btnOK.Name = "btnOK";
            this.btnOK.RightToLeft = RightToLeft.No;
            this.btnOK.Size = new System.Drawing.Size(75, 28);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOK.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // FrmVIPNotices
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(448, 389);
            this.Controls.Add(this.flowLayoutPanelCommand);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.btnEmail);
            this.Controls.Add(this.btnDay);
            this.Controls.Add(this.btnMonth);
            this.Controls.Add(this.btnYear);
            this.Controls.Add(this.btnPoint);
            this.Controls.Add(this.btnName);
            this.Controls.Add(this.btnLevel);
            this.Controls.Add(this.tbxContent);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Name = "FrmVIPNotices";
            this.ShowIcon = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "VIP短信通知内容定制";
            this.flowLayoutPanelCommand.ResumeLayout(false);
            this.flowLayoutPanelCommand.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        #region 方法

        /// <summary>
        /// ApplyUIText must run after InitializeComponent, because it writes to controls that
        /// InitializeComponent creates.
        /// </summary>
        public FrmVIPNotices()
        {
            InitializeComponent();
            this.ApplyUIText();
        }

        private void btnLevel_Click(object sender, EventArgs e)
        {
            // If text is selected, this is the start of the selection. The selected text is not
            // replaced; the token goes in front of it.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            // Example: with text "Dear , hi" and the caret at 5, the result is "Dear " + "^Level^"
            // + ", hi".
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + VIPLevel + this.tbxContent.Text.Substring(cursorPositionBefore);
            // Assigning Text moves the caret, which is why the position is restored below.
            // MaxLength does not limit text set from code, so insertions can push past 2000
            // characters.
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            // Example: 5 + 7 puts the caret at 12, right after the token, so repeated clicks
            // insert tokens one after another.
            this.tbxContent.SelectionStart = cursorPositionBefore + VIPLevel.Length;
            // Clears any selection left after the text was replaced, so the next keystroke does
            // not overwrite text.
            this.tbxContent.DeselectAll();
        }

        private void btnName_Click(object sender, EventArgs e)
        {
            // Same splice as btnLevel_Click, using the name token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + VIPName + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + VIPName.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnPoint_Click(object sender, EventArgs e)
        {
            // Same splice, using the point token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + Point + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + Point.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnYear_Click(object sender, EventArgs e)
        {
            // Same splice, using the year token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + Year + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + Year.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnMonth_Click(object sender, EventArgs e)
        {
            // Same splice, using the month token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + Month + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + Month.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnDay_Click(object sender, EventArgs e)
        {
            // Same splice, using the day token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + Day + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + Day.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnEmail_Click(object sender, EventArgs e)
        {
            // Same splice, using the email token.
            int cursorPositionBefore = this.tbxContent.SelectionStart;
            string newContent = this.tbxContent.Text.Substring(0, cursorPositionBefore) + Email + this.tbxContent.Text.Substring(cursorPositionBefore);
            this.tbxContent.Text = newContent;
            this.tbxContent.Focus();
            this.tbxContent.SelectionStart = cursorPositionBefore + Email.Length;
            this.tbxContent.DeselectAll();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Setting DialogResult closes a modal form. On failure the form stays open so the user
            // can shorten the text.
            if (this.CheckCententLength())
            {
                this.DialogResult = DialogResult.OK;
            }
            else
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0006);
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The designer also sets DialogResult.Cancel on this button, so the form closes with
            // Cancel either way.
            this.DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        ///判断保存的内容长度是否超过70个字符（根据变量个数不同，长度有细微出入。但是短信发送内容不能超出70字）
        /// </summary>
        public bool CheckCententLength()
        {
            // Tokens are removed, not replaced with real values, so the count ignores the length
            // of the data that will be substituted later. Example: "^Name^ hello" counts as 6
            // characters.
            string retString = this.tbxContent.Text.ToString();
            retString = retString.Replace(VIPLevel, "");
            retString = retString.Replace(VIPName, "");
            retString = retString.Replace(Point, "");
            retString = retString.Replace(Year, "");
            retString = retString.Replace(Month, "");
            retString = retString.Replace(Day, "");
            retString = retString.Replace(Email, "");
            // Exactly 70 characters passes, and 71 fails. Empty text passes.
            if (retString.Length > 70)
            {
                return false;
            }
            return true;

        }
        #region 产生ApplyUIText方法

        /// <summary>
        /// Overwrites the captions set in InitializeComponent, including the form title. Controls
        /// not listed here keep their designer values.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnLevel.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnLevel_Text;
            this.btnName.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnName_Text;
            this.btnPoint.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnPoint_Text;
            this.btnYear.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnYear_Text;
            this.btnMonth.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnMonth_Text;
            this.btnDay.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnDay_Text;
            this.btnEmail.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnEmail_Text;
            this.label2.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_label2_Text;
            this.label5.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_label5_Text;
            this.btnCancel.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_btnOK_Text;
            this.Text = UFIDA_Retail_VipDoWith.RES_STR_CONTROL_FrmVIPNotices_Text;
        }
        #endregion
        #endregion
    }
}
