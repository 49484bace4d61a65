/*
 * Loads one operator record of the Operator table into a fixed dialog and writes it back. The
 * constructor builds the controls, replaces their texts with resource strings, binds the employee
 * list and then fills the fields from the caller's DataRow, or with defaults for a new operator.
 * The isNew flag set while loading later makes SaveOperator choose between INSERT and UPDATE.
 * Saving validates the inputs, rejects a new login name that already exists, writes every field
 * through one parameterized statement and closes the dialog with OK. Passwords are stored
 * encrypted with a per-operator salt and are decrypted to fill both password boxes.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    /// <summary>
    /// 操作员明细：新建、修改或查看一个操作员（登录名、姓名、对应职员、启用、密码及有效期、
    /// 折扣权限和零售权限）。mode 为 "EDIT" 修改、"VIEW" 只读查看，其余为新建（mode 即窗口标题）。
    /// 保存后对话框返回 OK，由调用方重新加载列表。
    /// </summary>
    public class frmEditOperator : Form
    {
        /// <summary>
        /// Codes stored in fintDiscountType; when loading, any value other than 1 or 2 selects the
        /// no-discount option, so it is saved back as 0.
        /// </summary>
        private const int DiscountNone = 0;
        private const int DiscountRatio = 1;
        private const int DiscountSum = 2;

        /// <summary>
        /// Compared only with "EDIT" and "VIEW"; for a new operator it also becomes the window
        /// title.
        /// </summary>
        private readonly string mode;
        /// <summary>
        /// Read when loading and again at save time for fchrId, fchrSalt and the old password; the
        /// form writes to the database, never to this row.
        /// </summary>
        private readonly DataRow operatorRow;
        /// <summary>
        /// Set in LoadOperator and relied on by btnSave_Click and SaveOperator, so LoadOperator
        /// must run before any save.
        /// </summary>
        private bool isNew;
        /// <summary>
        /// Set only by btnRetstore_Click and never cleared, so one click marks the password as
        /// changed for this save.
        /// </summary>
        private bool passwordReset;

        private GroupBox groupBox1;
        private Label label1;
        private TextBox txtLoginName;
        private Label label2;
        private TextBox txtName;
        private Label label3;
        private ComboBox refName;
        private CheckBox chkEnableOperator;
        private GroupBox groupBox2;
        private Label label4;
        private TextBox txtPassword;
        private Label label5;
        private TextBox txtConfirmPassword;
        private CheckBox chkPwdExpired;
        private Label label6;
        private NumericUpDown numExpired;
        private Button btnRetstore;
        private GroupBox groupBox3;
        private RadioButton rbNoDiscount;
        private RadioButton rbDiscountRatio;
        private RadioButton rbDiscountSum;
        private Label label7;
        private NumericUpDown numDiscountRatio;
        private Label label8;
        private NumericUpDown numDiscountRatioHighLimit;
        private Label label9;
        private NumericUpDown numDiscountSum;
        private Label label10;
        private NumericUpDown numCardDiscountDM;
        private Label label11;
        private NumericUpDown numCardDiscountUM;
        private Label label12;
        private GroupBox groupBox4;
        private CheckBox checkBoxAllowReturn;
        private CheckBox checkBoxAllowChange;
        private CheckBox checkBoxAllowNegative;
        private CheckBox checkBoxAllowRemedy;
        private CheckBox checkBoxAllowOpenDrawer;
        private GroupBox groupBox5;
        private CheckBox checkBoxRetailPre;
        private CheckBox checkBoxRetailDeliver;
        private CheckBox checkBoxRetailReturn;
        private Button btnSave;
        private Button btnCancel;
        private ToolTip toolTip;

        /// <summary>
        /// The order matters: controls must exist before ApplyUIText sets their texts, the employee
        /// combo must be bound before LoadOperator sets SelectedValue, and LoadOperator runs after
        /// ApplyUIText so that a new operator's title set from mode is not overwritten.
        /// </summary>
        public frmEditOperator(string mode, ref DataRow dr)
        {
            this.mode = mode;
            this.operatorRow = dr;
            InitializeComponent();
            ApplyUIText();
            LoadEmployees();
            LoadOperator();
        }

        /// <summary>
        /// Lays out five group boxes and the two buttons in a 632×350 dialog; the literal texts set
        /// here are replaced by ApplyUIText. Enter triggers Save and Escape closes with Cancel.
        /// </summary>
        private void InitializeComponent()
        {
            this.toolTip = new ToolTip();
            this.groupBox1 = new GroupBox();
            this.label1 = new Label();
            this.txtLoginName = new TextBox();
            this.label2 = new Label();
            this.txtName = new TextBox();
            this.label3 = new Label();
            this.refName = new ComboBox();
            this.chkEnableOperator = new CheckBox();
            this.groupBox2 = new GroupBox();
            this.label4 = new Label();
            this.txtPassword = new TextBox();
            this.label5 = new Label();
            this.txtConfirmPassword = new TextBox();
            this.chkPwdExpired = new CheckBox();
            this.label6 = new Label();
            this.numExpired = new NumericUpDown();
            this.btnRetstore = new Button();
            this.groupBox3 = new GroupBox();
            this.rbNoDiscount = new RadioButton();
            this.rbDiscountRatio = new RadioButton();
            this.rbDiscountSum = new RadioButton();
            this.label7 = new Label();
            this.numDiscountRatio = new NumericUpDown();
            this.label8 = new Label();
            this.numDiscountRatioHighLimit = new NumericUpDown();
            this.label9 = new Label();
            this.numDiscountSum = new NumericUpDown();
            this.label10 = new Label();
            this.numCardDiscountDM = new NumericUpDown();
            this.label11 = new Label();
            this.numCardDiscountUM = new NumericUpDown();
            this.label12 = new Label();
            this.groupBox4 = new GroupBox();
            this.checkBoxAllowReturn = new CheckBox();
            this.checkBoxAllowChange = new CheckBox();
            this.checkBoxAllowNegative = new CheckBox();
            this.checkBoxAllowRemedy = new CheckBox();
            this.checkBoxAllowOpenDrawer = new CheckBox();
            this.groupBox5 = new GroupBox();
            this.checkBoxRetailPre = new CheckBox();
            this.checkBoxRetailDeliver = new CheckBox();
            this.checkBoxRetailReturn = new CheckBox();
            this.btnSave = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();

            // groupBox1: 基本信息
            this.groupBox1.Location = new Point(10, 8);
            this.groupBox1.Size = new Size(300, 130);
            this.groupBox1.Text = "基本信息";
            AddRow(this.groupBox1, this.label1, "登录名:", this.txtLoginName, 22);
            AddRow(this.groupBox1, this.label2, "姓名:", this.txtName, 50);
            AddRow(this.groupBox1, this.label3, "职员:", this.refName, 78);
            this.refName.DropDownStyle = ComboBoxStyle.DropDownList;
            this.chkEnableOperator.Location = new Point(90, 104);
            this.chkEnableOperator.Size = new Size(200, 20);
            this.chkEnableOperator.Text = "启用";
            this.groupBox1.Controls.Add(this.chkEnableOperator);

            // groupBox2: 密码
            this.groupBox2.Location = new Point(10, 142);
            this.groupBox2.Size = new Size(300, 138);
            this.groupBox2.Text = "密码";
            AddRow(this.groupBox2, this.label4, "密码:", this.txtPassword, 22);
            AddRow(this.groupBox2, this.label5, "确认密码:", this.txtConfirmPassword, 50);
            this.txtPassword.PasswordChar = '*';
            this.txtConfirmPassword.PasswordChar = '*';
            this.chkPwdExpired.Location = new Point(10, 78);
            this.chkPwdExpired.Size = new Size(130, 20);
            this.chkPwdExpired.Text = "密码永久有效";
            this.chkPwdExpired.CheckedChanged += new EventHandler(this.chkPwdExpired_CheckedChanged);
            this.label6.Location = new Point(145, 80);
            this.label6.Size = new Size(70, 20);
            this.label6.Text = "有效天数:";
            this.numExpired.Location = new Point(215, 77);
            this.numExpired.Size = new Size(75, 21);
            this.numExpired.Maximum = 9999;
            this.btnRetstore.Location = new Point(90, 106);
            this.btnRetstore.Size = new Size(110, 24);
            this.btnRetstore.Text = "清空密码(&R)";
            this.btnRetstore.Click += new EventHandler(this.btnRetstore_Click);
            this.groupBox2.Controls.AddRange(new Control[] { this.chkPwdExpired, this.label6, this.numExpired, this.btnRetstore });

            // groupBox3: 折扣权限
            this.groupBox3.Location = new Point(320, 8);
            this.groupBox3.Size = new Size(300, 200);
            this.groupBox3.Text = "折扣权限";
            this.rbNoDiscount.Location = new Point(10, 20);
            this.rbNoDiscount.Size = new Size(90, 20);
            this.rbNoDiscount.Text = "不允许折扣";
            this.rbDiscountRatio.Location = new Point(105, 20);
            this.rbDiscountRatio.Size = new Size(90, 20);
            this.rbDiscountRatio.Text = "按折扣率";
            this.rbDiscountSum.Location = new Point(200, 20);
            this.rbDiscountSum.Size = new Size(90, 20);
            this.rbDiscountSum.Text = "按折扣额";
            this.groupBox3.Controls.AddRange(new Control[] { this.rbNoDiscount, this.rbDiscountRatio, this.rbDiscountSum });
            AddRow(this.groupBox3, this.label7, "折扣率下限(%):", this.numDiscountRatio, 48);
            AddRow(this.groupBox3, this.label8, "折扣率上限(%):", this.numDiscountRatioHighLimit, 76);
            AddRow(this.groupBox3, this.label9, "最大折扣额:", this.numDiscountSum, 104);
            AddRow(this.groupBox3, this.label10, "会员卡折扣下限:", this.numCardDiscountDM, 132);
            AddRow(this.groupBox3, this.label11, "会员卡折扣上限:", this.numCardDiscountUM, 160);
            this.numDiscountRatio.Maximum = 100;
            this.numDiscountRatioHighLimit.Maximum = 100;
            this.numDiscountSum.Maximum = 99999999;
            this.numDiscountSum.DecimalPlaces = 2;
            this.numCardDiscountDM.Maximum = 100;
            this.numCardDiscountDM.DecimalPlaces = 2;
            this.numCardDiscountUM.Maximum = 100;
            this.numCardDiscountUM.DecimalPlaces = 2;
            this.label12.Location = new Point(10, 184);
            this.label12.Size = new Size(280, 14);
            this.label12.Text = "折扣率以百分数表示，100 表示不打折。";
            this.groupBox3.Controls.Add(this.label12);

            // groupBox4: 零售权限
            this.groupBox4.Location = new Point(320, 212);
            this.groupBox4.Size = new Size(300, 98);
            this.groupBox4.Text = "零售权限";
            AddCheck(this.groupBox4, this.checkBoxAllowReturn, "允许退货", 10, 20);
            AddCheck(this.groupBox4, this.checkBoxAllowChange, "退货必须参照原单", 150, 20);
            AddCheck(this.groupBox4, this.checkBoxAllowNegative, "允许负库存销售", 10, 46);
            AddCheck(this.groupBox4, this.checkBoxAllowRemedy, "允许补录单据", 150, 46);
            AddCheck(this.groupBox4, this.checkBoxAllowOpenDrawer, "允许打开钱箱", 10, 72);

            // groupBox5: 单据权限
            this.groupBox5.Location = new Point(10, 284);
            this.groupBox5.Size = new Size(300, 50);
            this.groupBox5.Text = "单据权限";
            AddCheck(this.groupBox5, this.checkBoxRetailPre, "预售", 10, 20);
            AddCheck(this.groupBox5, this.checkBoxRetailDeliver, "提货", 100, 20);
            AddCheck(this.groupBox5, this.checkBoxRetailReturn, "零售退货", 190, 20);

            this.btnSave.Location = new Point(464, 318);
            this.btnSave.Size = new Size(75, 24);
            this.btnSave.Text = "保存(&S)";
            this.btnSave.Click += new EventHandler(this.btnSave_Click);
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(545, 318);
            this.btnCancel.Size = new Size(75, 24);
            this.btnCancel.Text = "取消(&C)";

            this.AcceptButton = this.btnSave;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(632, 350);
            this.Controls.AddRange(new Control[] { this.groupBox1, this.groupBox2, this.groupBox3, this.groupBox4, this.groupBox5, this.btnSave, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmEditOperator";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "操作员";
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Places a caption and its input on one row of a group box at y = top: caption at x 10,
        /// input at x 125. The caption sits 3 pixels lower so its text lines up with the input's
        /// text, for example top 22 puts the label at 25.
        /// </summary>
        private static void AddRow(GroupBox box, Label label, string text, Control input, int top)
        {
            label.Location = new Point(10, top + 3);
            label.Size = new Size(110, 20);
            label.Text = text;
            input.Location = new Point(125, top);
            input.Size = new Size(165, 21);
            box.Controls.Add(label);
            box.Controls.Add(input);
        }

        /// <summary>
        /// AutoSize lets the checkbox grow to fit its resource text, which may be longer than the
        /// literal set here.
        /// </summary>
        private static void AddCheck(GroupBox box, CheckBox check, string text, int left, int top)
        {
            check.Location = new Point(left, top);
            check.AutoSize = true;
            check.Text = text;
            box.Controls.Add(check);
        }

        /// <summary>
        /// Every visible caption and the window title come from the resource class, so the literal
        /// texts in InitializeComponent show only if this method is not called.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_btnCancel_Text;
            this.btnRetstore.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_btnRetstore_Text;
            this.btnSave.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_btnSave_Text;
            this.checkBoxAllowChange.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxAllowChange_Text;
            this.checkBoxAllowNegative.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxAllowNegative_Text;
            this.checkBoxAllowOpenDrawer.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxAllowOpenDrawer_Text;
            this.checkBoxAllowRemedy.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxAllowRemedy_Text;
            this.checkBoxAllowReturn.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxAllowReturn_Text;
            this.checkBoxRetailDeliver.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxRetailDeliver_Text;
            this.checkBoxRetailPre.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxRetailPre_Text;
            this.checkBoxRetailReturn.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_checkBoxRetailReturn_Text;
            this.chkEnableOperator.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_chkEnableOperator_Text;
            this.chkPwdExpired.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_chkPwdExpired_Text;
            this.groupBox1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_groupBox1_Text;
            this.groupBox2.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_groupBox2_Text;
            this.groupBox3.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_groupBox3_Text;
            this.groupBox4.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_groupBox4_Text;
            this.groupBox5.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_groupBox5_Text;
            this.label1.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label1_Text;
            this.label2.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label2_Text;
            this.label3.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label3_Text;
            this.label4.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label4_Text;
            this.label5.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label5_Text;
            this.label6.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label6_Text;
            this.label7.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label7_Text;
            this.label8.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label8_Text;
            this.label9.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label9_Text;
            this.label10.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label10_Text;
            this.label11.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label11_Text;
            this.label12.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_label12_Text;
            this.rbDiscountRatio.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_rbDiscountRatio_Text;
            this.rbDiscountSum.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_rbDiscountSum_Text;
            this.rbNoDiscount.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_rbNoDiscount_Text;
            this.label3.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_refName_Caption;
            this.toolTip.SetToolTip(this.refName, UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_refName_ToolTips);
            this.Text = UFIDA_Retail_Management.RES_STR_CONTROL_frmEditOperator_Text;
        }

        /// <summary>The store's employees in use, with an empty first choice.</summary>
        private void LoadEmployees()
        {
            // Lists employees whose fbitNoUsed is 0 or NULL, ordered by code, showing "code name"
            // and keeping the ID as the value.
            DataTable employees = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                "SELECT fchrEmployeeID, fchrEmployeeCode + ' ' + fchrEmployeeName AS fchrEmployeeText FROM Employee WHERE ISNULL(fbitNoUsed,0)=0 ORDER BY fchrEmployeeCode");
            // An empty first row with a DBNull ID lets the operator be linked to no employee; the
            // binding starts on this row, so it stays selected when the stored ID is null.
            DataRow empty = employees.NewRow();
            empty["fchrEmployeeID"] = DBNull.Value;
            empty["fchrEmployeeText"] = string.Empty;
            employees.Rows.InsertAt(empty, 0);
            this.refName.DisplayMember = "fchrEmployeeText";
            this.refName.ValueMember = "fchrEmployeeID";
            this.refName.DataSource = employees;
        }

        private void LoadOperator()
        {
            // Any mode other than "EDIT" or "VIEW" means a new operator; new operators start
            // enabled, with a permanent password, no discount and both upper limits at 100.
            isNew = mode != "EDIT" && mode != "VIEW";
            if (isNew)
            {
                this.Text = mode;
                this.chkEnableOperator.Checked = true;
                this.chkPwdExpired.Checked = true;
                this.rbNoDiscount.Checked = true;
                this.numDiscountRatio.Value = 100;
                this.numDiscountRatioHighLimit.Value = 100;
                this.numCardDiscountUM.Value = 100;
                return;
            }

            // For existing operators the login name cannot be edited; the UPDATE statement does
            // not write it either.
            this.txtLoginName.Text = Tools.GetStringColumnValue(operatorRow["fchrLoginName"]);
            this.txtLoginName.ReadOnly = true;
            this.txtName.Text = Tools.GetStringColumnValue(operatorRow["fchrName"]);
            if (operatorRow["fchrEmployeeID"] != DBNull.Value)
                this.refName.SelectedValue = operatorRow["fchrEmployeeID"];
            this.chkEnableOperator.Checked = Tools.GetBoolColumnValue(operatorRow["fbitEnabled"]);

            // The stored password is decrypted with the row's salt and put in both boxes, so the
            // confirmation check passes unless the user edits one of them.
            string password = Tools.Decrypt(Tools.GetStringColumnValue(operatorRow["fchrPassword"]), Tools.GetStringColumnValue(operatorRow["fchrSalt"]));
            this.txtPassword.Text = password;
            this.txtConfirmPassword.Text = password;
            // A negative fintExpired means the password never expires; it is saved back as -1 when
            // the box is checked.
            int expired = Tools.GetIntColumnValue(operatorRow["fintExpired"]);
            this.chkPwdExpired.Checked = expired < 0;
            // Clamped to the range 0–9999 so that Value does not throw: -1 becomes 0 and 12000
            // becomes 9999.
            this.numExpired.Value = Math.Max(0, Math.Min(expired, (int)this.numExpired.Maximum));

            switch (Tools.GetIntColumnValue(operatorRow["fintDiscountType"]))
            {
                case DiscountRatio: this.rbDiscountRatio.Checked = true; break;
                case DiscountSum: this.rbDiscountSum.Checked = true; break;
                default: this.rbNoDiscount.Checked = true; break;
            }
            SetValue(this.numDiscountRatio, operatorRow["fintDiscountRatio"]);
            SetValue(this.numDiscountRatioHighLimit, operatorRow["fintDiscountRatioHighLimit"]);
            SetValue(this.numDiscountSum, operatorRow["fintDiscountSum"]);
            SetValue(this.numCardDiscountDM, operatorRow["flotCardDiscountDM"]);
            SetValue(this.numCardDiscountUM, operatorRow["flotCardDiscountUM"]);

            this.checkBoxAllowReturn.Checked = Tools.GetBoolColumnValue(operatorRow["fbitAllowReturn"]);
            this.checkBoxAllowChange.Checked = Tools.GetBoolColumnValue(operatorRow["fbitAllowChange"]);
            this.checkBoxAllowNegative.Checked = Tools.GetBoolColumnValue(operatorRow["fbitAllowNegative"]);
            this.checkBoxAllowRemedy.Checked = Tools.GetBoolColumnValue(operatorRow["fbitAllowRemedy"]);
            this.checkBoxAllowOpenDrawer.Checked = Tools.GetBoolColumnValue(operatorRow["fbitAllowOpenDrawer"]);
            this.checkBoxRetailPre.Checked = Tools.GetBoolColumnValue(operatorRow["fbitRetailPre"]);
            this.checkBoxRetailDeliver.Checked = Tools.GetBoolColumnValue(operatorRow["fbitRetailDeliver"]);
            this.checkBoxRetailReturn.Checked = Tools.GetBoolColumnValue(operatorRow["fbitRetailReturn"]);

            // View mode disables every group box and hides Save, which leaves Cancel as the only
            // way out.
            if (mode == "VIEW")
            {
                foreach (Control box in this.Controls)
                {
                    if (box is GroupBox)
                        box.Enabled = false;
                }
                this.btnSave.Visible = false;
            }
        }

        /// <summary>
        /// NumericUpDown.Value throws when it is set outside Minimum..Maximum, so the stored number
        /// is clamped first; for example, a stored ratio of 150 shows as 100.
        /// </summary>
        private static void SetValue(NumericUpDown box, object value)
        {
            decimal number = Tools.GetDecColumnValue(value);
            box.Value = Math.Max(box.Minimum, Math.Min(number, box.Maximum));
        }

        /// <summary>
        /// The day count is used only when the password can expire; when the box is checked,
        /// SaveOperator writes -1 whatever the number shows.
        /// </summary>
        private void chkPwdExpired_CheckedChanged(object sender, EventArgs e)
        {
            this.numExpired.Enabled = !this.chkPwdExpired.Checked;
        }

        /// <summary>
        /// Clears the password: the operator is asked for a new one at the next login.
        /// </summary>
        private void btnRetstore_Click(object sender, EventArgs e)
        {
            this.txtPassword.Text = string.Empty;
            this.txtConfirmPassword.Text = string.Empty;
            passwordReset = true;
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // The trimmed name is used both for the duplicate check and for the insert.
            string loginName = this.txtLoginName.Text.Trim();
            if (loginName.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0109);
                this.txtLoginName.Focus();
                return;
            }
            if (this.txtName.Text.Trim().Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0110);
                this.txtName.Focus();
                return;
            }
            // The two boxes are compared exactly, without trimming, and an empty password passes.
            if (this.txtPassword.Text != this.txtConfirmPassword.Text)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0111);
                this.txtConfirmPassword.Focus();
                return;
            }
            // The lower ratio limit must not exceed the upper one, for example 90 against 80 is
            // refused. The check runs whatever discount type is chosen.
            if (this.numDiscountRatio.Value > this.numDiscountRatioHighLimit.Value)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0112);
                this.numDiscountRatio.Focus();
                return;
            }

            // Any failure in the duplicate check or the save is logged and shown. The dialog then
            // stays open with the user's input, so the user can retry.
            try
            {
                if (isNew)
                {
                    // The duplicate login check runs only for new operators, because the login
                    // name is read-only when editing.
                    object count = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                        "SELECT COUNT(*) FROM Operator WHERE fchrLoginName=@login", new SqlParameter("@login", loginName));
                    if (Tools.GetIntColumnValue(count) > 0)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0114);
                        this.txtLoginName.Focus();
                        return;
                    }
                }
                SaveOperator(loginName);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                RetailMessageBox.ShowError(UFIDA_Retail_Management.RES_STR_INFO_0115 + ex.Message);
                return;
            }
            // OK is returned only after SaveOperator has returned without an exception.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Builds the parameters from the controls and runs one INSERT or UPDATE. The password is
        /// encrypted again with the salt on every save, even when it is unchanged.
        /// </summary>
        private void SaveOperator(string loginName)
        {
            // A new operator gets a GUID string as its id; an existing one keeps its row id, which
            // is the UPDATE's WHERE key.
            string id = isNew ? Guid.NewGuid().ToString() : Tools.GetStringColumnValue(operatorRow["fchrId"]);
            string salt = isNew ? Tools.CreateEncryptKey() : Tools.GetStringColumnValue(operatorRow["fchrSalt"]);
            // An existing row with no salt gets a new one here, and the password is encrypted with
            // it.
            if (salt.Length == 0)
                salt = Tools.CreateEncryptKey();
            // Decrypted with the row's own salt, even when a new salt was just created, so the
            // comparison is against the text the form was loaded with.
            string oldPassword = isNew ? null : Tools.Decrypt(Tools.GetStringColumnValue(operatorRow["fchrPassword"]), Tools.GetStringColumnValue(operatorRow["fchrSalt"]));
            // Drives the fdtmLastUpdated CASE in the UPDATE. For example, saving an existing
            // operator with untouched password boxes and no reset gives false, so the timestamp is
            // kept; clearing the password, or any edit, gives true.
            bool passwordChanged = isNew || passwordReset || oldPassword != this.txtPassword.Text;
            // Maps the chosen radio button back to the code loaded by LoadOperator; no selection
            // maps to 0.
            int discountType = this.rbDiscountRatio.Checked ? DiscountRatio : (this.rbDiscountSum.Checked ? DiscountSum : DiscountNone);

            SqlParameter[] parameters = new SqlParameter[]
            {
                new SqlParameter("@id", id),
                new SqlParameter("@login", loginName),
                new SqlParameter("@name", this.txtName.Text.Trim()),
                new SqlParameter("@employee", this.refName.SelectedValue ?? DBNull.Value),
                new SqlParameter("@enabled", this.chkEnableOperator.Checked),
                new SqlParameter("@password", Tools.Encrypt(this.txtPassword.Text, salt)),
                new SqlParameter("@salt", salt),
                new SqlParameter("@passwordChanged", passwordChanged),
                new SqlParameter("@expired", this.chkPwdExpired.Checked ? -1 : (int)this.numExpired.Value),
                new SqlParameter("@discountType", discountType),
                new SqlParameter("@ratio", (int)this.numDiscountRatio.Value),
                new SqlParameter("@ratioHigh", (int)this.numDiscountRatioHighLimit.Value),
                new SqlParameter("@sum", this.numDiscountSum.Value),
                new SqlParameter("@cardDM", this.numCardDiscountDM.Value),
                new SqlParameter("@cardUM", this.numCardDiscountUM.Value),
                new SqlParameter("@allowReturn", this.checkBoxAllowReturn.Checked),
                new SqlParameter("@allowChange", this.checkBoxAllowChange.Checked),
                new SqlParameter("@allowNegative", this.checkBoxAllowNegative.Checked),
                new SqlParameter("@allowRemedy", this.checkBoxAllowRemedy.Checked),
                new SqlParameter("@allowOpenDrawer", this.checkBoxAllowOpenDrawer.Checked),
                new SqlParameter("@retailPre", this.checkBoxRetailPre.Checked),
                new SqlParameter("@retailDeliver", this.checkBoxRetailDeliver.Checked),
                new SqlParameter("@retailReturn", this.checkBoxRetailReturn.Checked),
            };

            // The INSERT always sets fdtmLastUpdated to now and writes 0 for fbitAdmin and
            // fintSource. The UPDATE leaves fchrLoginName unchanged and moves fdtmLastUpdated only
            // when @passwordChanged is 1.
            string sql;
            if (isNew)
            {
                sql = @"INSERT INTO Operator(fchrId, fchrLoginName, fchrName, fchrEmployeeID, fbitEnabled, fchrPassword, fchrSalt, fdtmLastUpdated, fintExpired,
                            fintDiscountType, fintDiscountRatio, fintDiscountRatioHighLimit, fintDiscountSum, flotCardDiscountDM, flotCardDiscountUM,
                            fbitAllowReturn, fbitAllowChange, fbitAllowNegative, fbitAllowRemedy, fbitAllowOpenDrawer, fbitRetailPre, fbitRetailDeliver, fbitRetailReturn,
                            fbitAdmin, fintSource)
                        VALUES(@id, @login, @name, @employee, @enabled, @password, @salt, GETDATE(), @expired,
                            @discountType, @ratio, @ratioHigh, @sum, @cardDM, @cardUM,
                            @allowReturn, @allowChange, @allowNegative, @allowRemedy, @allowOpenDrawer, @retailPre, @retailDeliver, @retailReturn,
                            0, 0)";
            }
            else
            {
                sql = @"UPDATE Operator SET fchrName=@name, fchrEmployeeID=@employee, fbitEnabled=@enabled, fchrPassword=@password, fchrSalt=@salt,
                            fdtmLastUpdated=CASE WHEN @passwordChanged=1 THEN GETDATE() ELSE fdtmLastUpdated END, fintExpired=@expired,
                            fintDiscountType=@discountType, fintDiscountRatio=@ratio, fintDiscountRatioHighLimit=@ratioHigh, fintDiscountSum=@sum,
                            flotCardDiscountDM=@cardDM, flotCardDiscountUM=@cardUM,
                            fbitAllowReturn=@allowReturn, fbitAllowChange=@allowChange, fbitAllowNegative=@allowNegative, fbitAllowRemedy=@allowRemedy,
                            fbitAllowOpenDrawer=@allowOpenDrawer, fbitRetailPre=@retailPre, fbitRetailDeliver=@retailDeliver, fbitRetailReturn=@retailReturn
                        WHERE fchrId=@id";
            }
            // Both statements take the same parameter array; the INSERT does not use
            // @passwordChanged.
            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql, parameters);
        }
    }
}
