#region 命名空间

using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

#endregion

namespace UFIDA.SecondDevelop.Controls
{
    public class FrmLogin : Form
    {
        /// <summary>
        /// Designer container; disposed in Dispose together with the components it tracks.
        /// </summary>
        private IContainer components;
        private Label label3;
        private Button btnOK;
        private Button btnCancel;
        private Button btnChangePwd;
        private Panel panel1;
        private TextBox txtPwd;
        private PictureBox pictureBox1;
        private GroupBox gpSquad;
        private GroupBox gpOper;
        private GroupBox gpPassword;
        private Label labOper;
        private Label labSquad;
        private UCKeyBoard ucKeyBoard1;
        private FlowLayoutPanel flowLayoutPanel1;
        private Button btDown;
        private Button btUp;
        private Panel panel2;

        /// <summary>
        /// Pages of operator rows built by IniPageData: each element is an ArrayList of up to seven
        /// DataRow objects, and PageIndex selects one of them.
        /// </summary>
        private ArrayList OperatorList = new ArrayList();
        /// <summary>
        /// Cached result of the operator query; IsValidated, GetOperPassWord and SaveSysPara look
        /// rows up here by login name rather than querying again.
        /// </summary>
        private DataSet dtOper;
        /// <summary>
        /// Cached shift rows, ordered by begin time; SaveSysPara reads the chosen shift's begin and
        /// end times from it.
        /// </summary>
        private DataSet dtSquad;

        /// <summary>
        /// Set by IsValidated after a successful password match; btnOK_Click reads it to force a
        /// password change and then resets it to false.
        /// </summary>
        private bool _bExpired = false;
        /// <summary>
        /// Set by IsValidated when the accepted password is empty; handled and reset the same way
        /// as _bExpired.
        /// </summary>
        private bool _bFirst = false;

        /// <summary>
        /// Shift selection; stays null until a shift button is clicked, and btnOK_Click treats null
        /// as "no shift chosen".
        /// </summary>
        private string strSquadID;
        private string strSquadName;
        /// <summary>
        /// Operator selection from the clicked button's Tag and Text; btnOK_Click and
        /// btnChangePwd_Click refuse to continue while strOperName is null.
        /// </summary>
        private string strOperID;
        private string strOperName;

        /// <summary>
        /// 操作员数据绑定时当前页码
        /// </summary>
        private int PageIndex = 0;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. Captions set here are overwritten by ApplyUIText, and btnCancel closes
        /// the modal dialog through its DialogResult property without needing a click handler.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FrmLogin));
            label3 = new Label();
            btnOK = new Button();
            btnCancel = new Button();
            btnChangePwd = new Button();
            panel1 = new Panel();
            labOper = new Label();
            labSquad = new Label();
            gpPassword = new GroupBox();
            ucKeyBoard1 = new UCKeyBoard();
            txtPwd = new TextBox();
            gpOper = new GroupBox();
            flowLayoutPanel1 = new FlowLayoutPanel();
            panel2 = new Panel();
            btUp = new Button();
            btDown = new Button();
            gpSquad = new GroupBox();
            pictureBox1 = new PictureBox();
            panel1.SuspendLayout();
            gpPassword.SuspendLayout();
            gpOper.SuspendLayout();
            panel2.SuspendLayout();
            ((ISupportInitialize)pictureBox1).BeginInit();
            SuspendLayout();
            // 
            // label3
            // 
            label3.BackColor = SystemColors.Control;
            label3.BorderStyle = BorderStyle.Fixed3D;
            label3.Location = new Point(1, 394);
            label3.Name = "label3";
            label3.Size = new Size(492, 2);
            label3.TabIndex = 20;
            // 
            // btnOK
            // 
            btnOK.FlatStyle = FlatStyle.System;
            btnOK.Location = new Point(162, 400);
            btnOK.Name = "btnOK";
            btnOK.Size = new Size(72, 37);
            btnOK.TabIndex = 18;
            btnOK.Text = "登录(&O)";
            btnOK.Click += btnOK_Click;
            // 
            // btnCancel
            // 
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.FlatStyle = FlatStyle.System;
            btnCancel.Location = new Point(262, 398);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(72, 39);
            btnCancel.TabIndex = 19;
            btnCancel.Text = "取消(&C)";
            // 
            // btnChangePwd
            // 
            btnChangePwd.FlatStyle = FlatStyle.Flat;
            btnChangePwd.Location = new Point(356, 147);
            btnChangePwd.Name = "btnChangePwd";
            btnChangePwd.Size = new Size(86, 26);
            btnChangePwd.TabIndex = 17;
            btnChangePwd.Text = "修改密码...";
            btnChangePwd.Click += btnChangePwd_Click;
            // 
            // panel1
            // 
            panel1.BackColor = SystemColors.Window;
            panel1.Controls.Add(labOper);
            panel1.Controls.Add(labSquad);
            panel1.Controls.Add(gpPassword);
            panel1.Controls.Add(gpOper);
            panel1.Controls.Add(gpSquad);
            panel1.Location = new Point(0, 56);
            panel1.Name = "panel1";
            panel1.Size = new Size(504, 340);
            panel1.TabIndex = 21;
            // 
            // labOper
            // 
            labOper.Location = new Point(129, 314);
            labOper.Name = "labOper";
            labOper.Size = new Size(100, 18);
            labOper.TabIndex = 20;
            // 
            // labSquad
            // 
            labSquad.Location = new Point(10, 314);
            labSquad.Name = "labSquad";
            labSquad.Size = new Size(100, 18);
            labSquad.TabIndex = 19;
            // 
            // gpPassword
            // 
            gpPassword.Controls.Add(ucKeyBoard1);
            gpPassword.Controls.Add(txtPwd);
            gpPassword.Controls.Add(btnChangePwd);
            gpPassword.Location = new Point(12, 131);
            gpPassword.Name = "gpPassword";
            gpPassword.Size = new Size(463, 178);
            gpPassword.TabIndex = 18;
            gpPassword.TabStop = false;
            gpPassword.Text = "密码";
            // 
            // ucKeyBoard1
            // 
            ucKeyBoard1.Location = new Point(3, 13);
            ucKeyBoard1.Name = "ucKeyBoard1";
            ucKeyBoard1.Size = new Size(457, 132);
            ucKeyBoard1.TabIndex = 18;
            // 
            // txtPwd
            // 
            txtPwd.Location = new Point(36, 151);
            txtPwd.Name = "txtPwd";
            txtPwd.PasswordChar = '*';
            txtPwd.Size = new Size(314, 21);
            txtPwd.TabIndex = 3;
            // 
            // gpOper
            // 
            gpOper.Controls.Add(flowLayoutPanel1);
            gpOper.Controls.Add(panel2);
            gpOper.Location = new Point(12, 62);
            gpOper.Name = "gpOper";
            gpOper.Size = new Size(463, 67);
            gpOper.TabIndex = 1;
            gpOper.TabStop = false;
            gpOper.Text = "操作员";
            // 
            // flowLayoutPanel1
            // 
            flowLayoutPanel1.Dock = DockStyle.Fill;
            flowLayoutPanel1.Location = new Point(3, 17);
            flowLayoutPanel1.Name = "flowLayoutPanel1";
            flowLayoutPanel1.Size = new Size(396, 47);
            flowLayoutPanel1.TabIndex = 0;
            // 
            // panel2
            // 
            panel2.Controls.Add(btUp);
            panel2.Controls.Add(btDown);
            panel2.Dock = DockStyle.Right;
            panel2.Location = new Point(399, 17);
            panel2.Name = "panel2";
            panel2.Size = new Size(61, 47);
            panel2.TabIndex = 22;
            // 
            // btUp
            // 
            btUp.Location = new Point(2, 0);
            btUp.Name = "btUp";
            btUp.Size = new Size(55, 23);
            btUp.TabIndex = 1;
            btUp.Text = "上翻";
            btUp.UseVisualStyleBackColor = true;
            btUp.Click += btUp_Click;
            // 
            // btDown
            // 
            btDown.Location = new Point(2, 22);
            btDown.Name = "btDown";
            btDown.Size = new Size(55, 23);
            btDown.TabIndex = 21;
            btDown.Text = "下翻";
            btDown.UseVisualStyleBackColor = true;
            btDown.Click += btDown_Click;
            // 
            // gpSquad
            // 
            gpSquad.Location = new Point(12, 3);
            gpSquad.Name = "gpSquad";
            gpSquad.Size = new Size(463, 53);
            gpSquad.TabIndex = 0;
            gpSquad.TabStop = false;
            gpSquad.Text = "班次";
            // 
            // pictureBox1
            // 
            pictureBox1.BackgroundImage = (Image)resources.GetObject("pictureBox1.BackgroundImage");
            pictureBox1.BorderStyle = BorderStyle.FixedSingle;
            pictureBox1.Location = new Point(0, 0);
            pictureBox1.Name = "pictureBox1";
            pictureBox1.Size = new Size(493, 56);
            pictureBox1.TabIndex = 17;
            pictureBox1.TabStop = false;
            // 
            // FrmLogin
            // 
            AutoScaleDimensions = new SizeF(6F, 12F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(492, 442);
            ControlBox = false;
            Controls.Add(label3);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            Controls.Add(panel1);
            Controls.Add(pictureBox1);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Name = "FrmLogin";
            StartPosition = FormStartPosition.CenterParent;
            Text = "系统登录";
            Load += FrmLogin_Load;
            panel1.ResumeLayout(false);
            gpPassword.ResumeLayout(false);
            gpPassword.PerformLayout();
            gpOper.ResumeLayout(false);
            panel2.ResumeLayout(false);
            ((ISupportInitialize)pictureBox1).EndInit();
            ResumeLayout(false);
        }

        /// <summary>
        /// Builds the form and loads both lists immediately, so constructing the dialog already
        /// hits the database.
        /// </summary>
        public FrmLogin()
        {
            InitializeComponent();

            // Runs after InitializeComponent so that the resource captions replace the designer
            // captions.
            ApplyUIText();

            // A shift loading failure only warns. An operator loading failure is handled below,
            // because without operators nobody can log in.
            LoadSquadList();
            string strErr = LoadOperatorList();

            // LoadOperatorList returns string.Empty on success, otherwise an error message or the
            // no-data resource text.
            if (strErr != string.Empty)
            {
                RetailMessageBox.ShowError(string.Format(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0033, strErr));
                DialogResult = DialogResult.Cancel;
                // Disabling OK is what IsExit reports, so a caller can skip showing the dialog
                // when no operators are available.
                btnOK.Enabled = false;
            }
        }

        /// <summary>
        /// 窗体加载
        /// </summary>
        private void FrmLogin_Load(object sender, EventArgs e)
        {
            // Puts focus in the password box and gives it to the keyboard control as its
            // parentControl.
            txtPwd.Select();
            this.ucKeyBoard1.parentControl = this.txtPwd;
        }

        /// <summary>
        /// 保存系统临时参数
        /// </summary>
        /// <param name="strOper">操作员</param>
        private void SaveSysPara(string strOper)
        {
            #region 更新系统参数

            //折扣
            DataRow[] objRows = dtOper.Tables[0].Select(string.Format("fchrLoginName='{0}'", strOper.Replace("'", "''")));
            // Each discount and permission parameter falls back to a default when no row matches
            // the login name: 100 for the two ratios and "0" for the rest.
            SysPara.AddSysPara("fintDiscountRatio", (objRows.Length > 0 ? (objRows[0]["fintDiscountRatio"].ToString()) : "100"));
            SysPara.AddSysPara("fintDiscountRatioHighLimit", (objRows.Length > 0 ? (objRows[0]["fintDiscountRatioHighLimit"].ToString()) : "100"));
            SysPara.AddSysPara("fintDiscountSum",
                (objRows.Length > 0 ? (objRows[0]["fintDiscountSum"].ToString()) : "0"));
            SysPara.AddSysPara("fintDiscountType",
                (objRows.Length > 0 ? (objRows[0]["fintDiscountType"].ToString()) : "0"));
            SysPara.AddSysPara("fbitAllowReturn",
                (objRows.Length > 0 ? (objRows[0]["fbitAllowReturn"].ToString()) : "0"));
            SysPara.AddSysPara("fbitReturnMustRefer",
                (objRows.Length > 0 ? (objRows[0]["fbitAllowChange"].ToString()) : "0"));
            SysPara.AddSysPara("fbitAllowNegative",
                (objRows.Length > 0 ? (objRows[0]["fbitAllowNegative"].ToString()) : "0"));

            //营业员
            string employeeId = Tools.GetStringColumnValue(objRows[0]["fchrEmployeeID"]);
            string employeeCode = Tools.GetStringColumnValue(objRows[0]["fchrEmployeeCode"]);
            string employeeName = Tools.GetStringColumnValue(objRows[0]["fchrEmployeeName"]);

            bool bNoUse = Tools.GetBoolColumnValue(objRows[0]["fbitNoUsed"]);

            //如果是停用的营业员,则系统参数置为空.
            if (bNoUse)
            {
                // A disabled employee clears the ID and name but keeps the code; the empty name is
                // then stored as the fixed unknown-name text below.
                employeeId = string.Empty;
                employeeName = string.Empty;
            }

            SysPara.AddSysPara("营业员ID", employeeId);
            SysPara.AddSysPara("EmployeeID", employeeId);
            SysPara.AddSysPara("EmployeeCode", employeeCode);
            SysPara.AddSysPara("营业员名称", (employeeName == string.Empty ? "未知" : employeeName));
            SysPara.AddSysPara("EmployeeName", (employeeName == string.Empty ? "未知" : employeeName));

            bool fbitAdmin = Tools.GetBoolColumnValue(objRows[0]["fbitAdmin"]);
            SysPara.AddSysPara("IsAdministrator", fbitAdmin);

            //操作员
            SysPara.AddSysPara("操作员名称", Tools.GetStringColumnValue(objRows[0]["fchrName"]));
            // Stores the password exactly as typed, under the operator password key.
            SysPara.AddSysPara("操作员密码", txtPwd.Text);
            SysPara.AddSysPara("操作员ID", strOperID);
            SysPara.AddSysPara("OperatorID", strOperName);

            //保存班次
            SysPara.AddSysPara("班次名称", strSquadName);
            SysPara.AddSysPara("班次ID", strSquadID);
            // A null ID means no shift was chosen, which btnOK_Click allows only when the shift
            // table is empty.
            if (strSquadID != null)
            {
                // Single quotes are doubled because DataTable.Select takes a filter expression in
                // which a quote would end the string literal.
                DataRow[] objRow = dtSquad.Tables[0].Select(string.Format("fchrSquadID='{0}'", strSquadID.Replace("'", "''")));
                SysPara.AddSysPara("班次开始时间", objRow[0]["fdtmBeginTime"].ToString());
                SysPara.AddSysPara("班次结束时间", objRow[0]["fdtmEndTime"].ToString());
            }
            else
            {
                // Without a shift, the window is the eight hours ending now; for example, at
                // 14:30:00 the begin is 06:30:00 and the end is 14:30:00.
                SysPara.AddSysPara("班次开始时间", DateTime.Now.AddHours(-8).ToString("HH:mm:ss"));
                SysPara.AddSysPara("班次结束时间", DateTime.Now.ToString("HH:mm:ss"));
            }

            SysPara.AddSysPara("LoginDate", DateTime.Now);

            #endregion
        }

        /// <summary>
        /// 检查登录时间是否合法
        /// </summary>
        private bool CheckLoginTime()
        {
            //检查本地时间
            DateTime now = DateTime.Now;

            // Rejects login and shows the current date when the local clock's year is below the
            // fixed lower bound; every other path through this method returns true.
            if (now.Year < 2000)
            {
                string strErr = string.Format(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0034, DateTime.Now.ToString("yyyy-MM-dd"));
                RetailMessageBox.ShowWarning(strErr);

                return false;
            }

            DateTime dtmLast = GetLastLogoutDate();
            bool bLocked = false;

            //如果上次注销时间晚于当前时间,则锁定
            if (dtmLast > DateTime.Now.Date)
            {
                bLocked = true;
            }

            //如果上次注销时间早于当前时间3天,则锁定
            TimeSpan span = DateTime.Now.Date - dtmLast.Date;
            if (span.Days > 3)
            {
                bLocked = true;
            }

            return true;
        }

        /// <summary>
        /// 在操作核心库中获取上次注销时间
        /// </summary>
        private DateTime GetLastLogoutDate()
        {
            // Takes the latest logout time over all operators, not just the selected one.
            string strSql = "select max(fdtmLogoutTime) from operator";

            try
            {
                // Uses SysPara.ConnectionString, unlike the other queries here, which read the
                // "SysConn" system parameter.
                DataTable dtTemp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (dtTemp == null || dtTemp.Rows.Count == 0)
                {
                    // An empty result, a NULL maximum and any exception all fall back to today's
                    // date, so a missing history never looks like a past logout.
                    return DateTime.Now.Date;
                }
                if (dtTemp.Rows[0][0] == DBNull.Value)
                {
                    return DateTime.Now.Date;
                }
                DateTime dtmTemp = Convert.ToDateTime(dtTemp.Rows[0][0]);

                return dtmTemp.Date;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return DateTime.Now.Date;
            }
        }

        /// <summary>
        /// 加载班次列表
        /// </summary>
        private void LoadSquadList()
        {
            string strErr = string.Empty;
            try
            {
                //加载数据
                string strConn = Tools.GetStringSysPara("SysConn");
                string strSql = "SELECT * FROM Squad WITH(NOLOCK) ORDER BY fdtmBeginTime";

                // Loads all shifts ordered by begin time, so the buttons appear left to right in
                // time order.
                dtSquad = SqlAccess.ExecuteDataset(strConn, CommandType.Text, strSql);

            }
            catch (Exception e1)
            {
                strErr = e1.Message;
            }
            finally
            {
                // Runs even after an exception, so a failed query and an empty table both end with
                // the no-data resource text as the error.
                if (dtSquad == null ||
                    dtSquad.Tables.Count <= 0 ||
                    dtSquad.Tables[0].Rows.Count <= 0)
                {
                    strErr = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0042;
                }
            }

            //绑定到页面中
            if (strErr != string.Empty)
            {
                //班次加载出错,不禁止操作,但必须提示会出现数据不统一的情况.
                RetailMessageBox.ShowWarning(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0036);
                // On failure, the shift group gets a red label filling it instead of buttons, and
                // the method returns without creating any shift button.
                Label lab = new Label();
                lab.Text = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0037;
                lab.TextAlign = ContentAlignment.MiddleLeft;
                lab.ForeColor = Color.Red;
                lab.AutoSize = false;
                gpSquad.Controls.Add(lab);
                lab.Dock = DockStyle.Fill;
                return;
            }

            int iWidth = 10;
            int iHeigh = 14;
            for (int i = 0; i < dtSquad.Tables[0].Rows.Count; i++)
            {
                Button btn = new Button();
                btn.Size = new Size(68, 35);
                // Buttons are 68 wide and placed every 78 pixels starting at x=10, so the third
                // button (i=2) sits at x=166.
                btn.Location = new Point(iWidth + i * 78, iHeigh);
                btn.Text = dtSquad.Tables[0].Rows[i]["fchrSquadName"].ToString();
                btn.Tag = dtSquad.Tables[0].Rows[i]["fchrSquadID"].ToString();

                // The handler gets the button itself as sender; btnSquad_Click reads the shift ID
                // from Tag and the name from Text.
                gpSquad.Controls.Add(btn);
                btn.Click += btnSquad_Click;
            }

            // With exactly one shift, it is selected automatically. Controls[0] is that shift's
            // button because the group holds no other controls at this point.
            if (dtSquad.Tables[0].Rows.Count == 1)
            {
                btnSquad_Click(gpSquad.Controls[0], null);
            }
        }

        /// <summary>
        /// 点击班次事件
        /// </summary>
        private void btnSquad_Click(object sender, EventArgs e)
        {
            // Copies the shift ID and name into the fields that SaveSysPara later writes, and
            // shows the name in labSquad.
            Button btn = sender as Button;
            strSquadID = btn.Tag.ToString();
            strSquadName = btn.Text;
            labSquad.Text = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0038 + strSquadName;
        }

        /// <summary>
        /// 加载操作员列表(Temp)
        /// </summary>
        private string LoadOperatorListTemp()
        {
            // Builds one button for every operator row without paging. The computed Location is
            // set, but inside a FlowLayoutPanel the panel arranges its children.
            flowLayoutPanel1.Controls.Clear();
            string strErr = string.Empty;
            try
            {
                //临时处理 基础数据服务
                string strConn = Tools.GetStringSysPara("SysConn");
                string strSql = "SELECT a.*,b.fchrEmployeeCode,b.fchrEmployeeName, b.fbitNoUsed FROM Operator a WITH(NOLOCK) LEFT JOIN Employee b WITH(NOLOCK) ON a.fchrEmployeeID=b.fchrEmployeeID  WHERE fbitEnabled=1 ORDER BY fchrLoginName";
                dtOper = SqlAccess.ExecuteDataset(strConn, CommandType.Text, strSql);

            }
            catch (Exception e1)
            {
                strErr = e1.Message;
            }
            if (dtOper == null ||
                dtOper.Tables.Count <= 0 ||
                dtOper.Tables[0].Rows.Count <= 0)
            {
                //读取数据出错
                strErr = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0042;
            }
            int iWidth = 10;
            int iHeigh = 14;
            // Runs even after the error branch above, reading dtOper.Tables[0] directly.
            for (int i = 0; i < dtOper.Tables[0].Rows.Count; i++)
            {
                Button btn = new Button();
                btn.Size = new Size(50, 41);
                btn.Location = new Point(iWidth + i * 78, iHeigh);
                btn.Text = dtOper.Tables[0].Rows[i]["fchrLoginName"].ToString();
                btn.Tag = dtOper.Tables[0].Rows[i]["fchrID"].ToString();
                flowLayoutPanel1.Controls.Add(btn);
                btn.Click += btnOperator_Click;
            }

            if (dtOper.Tables[0].Rows.Count == 1)
            {
                btnOperator_Click(flowLayoutPanel1.Controls[0], null);
            }
            return strErr;
        }

        /// <summary>
        /// 加载操作员列表
        /// </summary>
        private string LoadOperatorList()
        {
            // Rebuilds the operator buttons from a fresh query; ChangePwd calls it again so that
            // dtOper holds the updated password and salt.
            string strErr = string.Empty;
            flowLayoutPanel1.Controls.Clear();
            try
            {
                //基础数据服务
                string strConn = Tools.GetStringSysPara("SysConn");
                // Only enabled operators are listed, ordered by login name. The LEFT JOIN keeps
                // operators without an employee, leaving the employee columns NULL.
                string strSql = "SELECT a.*,b.fchrEmployeeCode,b.fchrEmployeeName, b.fbitNoUsed FROM Operator a WITH(NOLOCK) LEFT JOIN Employee b WITH(NOLOCK) ON a.fchrEmployeeID=b.fchrEmployeeID  WHERE fbitEnabled=1 ORDER BY fchrLoginName";
                dtOper = SqlAccess.ExecuteDataset(strConn, CommandType.Text, strSql);
            }
            catch (Exception e1)
            {
                strErr = e1.Message;
            }
            if (dtOper == null ||
                dtOper.Tables.Count <= 0 ||
                dtOper.Tables[0].Rows.Count <= 0)
            {
                //读取数据出错
                strErr = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0042;
                // Returns before paging, so OperatorList and the button panel are not rebuilt
                // after a failed or empty load.
                return strErr;
            }
            // Splits the rows into pages of seven; a single page hides the up/down panel because
            // there is nothing to scroll.
            OperatorList = IniPageData(dtOper.Tables[0]);
            if (OperatorList.Count == 1)
            {
                panel2.Visible = false;
            }

            // Buttons are created only for the first page; SetPageBind later reuses these same
            // buttons for the other pages.
            ArrayList arrPageData = OperatorList[0] as ArrayList;
            for (int i = 0; i < arrPageData.Count; i++)
            {
                DataRow dr = arrPageData[i] as DataRow;
                Button btn = new Button();
                btn.Size = new Size(50, 41);
                btn.Text = dr["fchrLoginName"].ToString();
                btn.Tag = dr["fchrID"].ToString();
                flowLayoutPanel1.Controls.Add(btn);
                btn.Click += btnOperator_Click;
            }

            // With exactly one enabled operator, that operator is selected automatically so only
            // the password is needed.
            if (dtOper.Tables[0].Rows.Count == 1)
            {
                btnOperator_Click(flowLayoutPanel1.Controls[0], null);
            }
            return strErr;

        }

        /// <summary>
        /// 初始化分页中的数据
        /// </summary>
        private ArrayList IniPageData(DataTable objTable)
        {
            // Groups rows into pages of seven: a row whose 1-based position is a multiple of 7
            // closes the current page. With 16 rows, the pages hold 7, 7 and 2 rows. With 14 rows,
            // the last row closes the second page and no empty page is added, because the last-row
            // check only runs for rows that don't close a page. Zero rows give an empty list.
            ArrayList tmp = new ArrayList();
            ArrayList objPages = new ArrayList();
            for (int i = 0; i < objTable.Rows.Count; i++)
            {

                if (((i + 1) % 7) == 0)
                {
                    tmp.Add(objTable.Rows[i]);
                    objPages.Add(tmp);
                    tmp = new ArrayList();
                }
                else
                {
                    tmp.Add(objTable.Rows[i]);
                    if ((i) == (objTable.Rows.Count - 1))
                    {
                        objPages.Add(tmp);
                    }
                }
            }

            return objPages;
        }

        /// <summary>
        /// 单击操作员事件
        /// </summary>
        private void btnOperator_Click(object sender, EventArgs e)
        {
            // btn can be null only when a non-Button sender is passed; the automatic selections
            // always pass the first button.
            Button btn = sender as Button;
            if (btn == null)
            {
                return;
            }
            strOperID = btn.Tag.ToString();
            strOperName = btn.Text;
            // The label prefix comes from the change-password form's resource string.
            labOper.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmChangePwd_label1_Text + strOperName;
        }

        /// <summary>
        /// 判断是否在操作员数据绑定时,操作员数据为空
        /// </summary>
        /// <returns>true 表示数据为空</returns>
        public bool IsExit()
        {
            // True when the constructor disabled OK after failing to load operators.
            return !btnOK.Enabled;
        }

        /// <summary>
        /// 得到操作员原始密码
        /// </summary>
        private string GetOperPassWord()
        {
            // Uses the selected operator's cached row and decrypts its stored password with its
            // salt, so FrmChangePwd can compare against the current password.
            string strOper = strOperName;
            DataRow[] objRows = dtOper.Tables[0].Select(string.Format("fchrLoginName='{0}'", strOper.Replace("'", "''")));

            string strSalt = Tools.GetStringColumnValue(objRows[0]["fchrSalt"]);
            string strPassWord = Tools.GetStringColumnValue(objRows[0]["fchrPassword"]);
            return Tools.Decrypt(strPassWord, strSalt);
        }

        /// <summary>
        /// 验证操作员登录是否授权
        /// </summary>
        /// <returns></returns>
        private bool IsValidated(string sLogin, string sPwd, ref string sError)
        {
            //从最新数据中验证
            DataRow[] rows = dtOper.Tables[0].Select(string.Format("fchrLoginName='{0}'", sLogin.Replace("'", "''")));
            // An unknown login and a wrong password give the same message, RES_STR_INFO_0039.
            if (rows == null || rows.Length <= 0)
            {
                sError = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0039;
                return false;
            }

            //密码验证
            string strSalt = Tools.GetStringColumnValue(rows[0]["fchrSalt"]);
            // Encrypts the typed password with the stored salt and compares the result with the
            // stored value; it never decrypts the stored password for this check.
            string strPwdEncrypt = Tools.Encrypt(sPwd, strSalt);
            if (strPwdEncrypt == Tools.GetStringColumnValue(rows[0]["fchrPassword"]))
            {
                // Expiry is computed only after a successful match, so _bExpired describes the
                // operator who just logged in.
                _bExpired = IsExpired(Convert.ToDateTime(rows[0]["fdtmLastUpdated"]),
                    Convert.ToInt32(rows[0]["fintExpired"]));
                //密码未过期且为老密码,则进行加密
                if (!_bExpired && strSalt == string.Empty)
                {
                    // An empty salt marks a password stored in the older form; it is re-saved with
                    // a new salt. The cached row in dtOper is not refreshed here.
                    UpdateOperatorPassword(sPwd, sLogin);
                }
                //检查首次登陆
                if (sPwd == string.Empty)
                {
                    // An empty accepted password counts as a first login, and btnOK_Click then
                    // forces a password change.
                    _bFirst = true;
                }
                return true;
            }
            sError = UFIDA_SecondDevelop_Controls.RES_STR_INFO_0039;

            // Clears the box only on a wrong password, not on an unknown login.
            txtPwd.Text = string.Empty;
            return false;
        }

        /// <summary>
        /// 更新操作员密码，进行加密
        /// </summary>
        private void UpdateOperatorPassword(string strPwd, string strOper)
        {
            // Creates a new salt for every call, so the same password is stored differently after
            // each update.
            string strSalt = Tools.CreateEncryptKey(); //加密盐
            string strPwdEncrypt = Tools.Encrypt(strPwd, strSalt); //加密后的密码

            string strConn = Tools.GetStringSysPara("SysConn");

            string strSql = "UPDATE Operator SET fchrPassword=@Password, fchrSalt=@Salt, fdtmLastUpdated=getdate() WHERE fchrLoginName=@LoginName";

            using (SqlConnection conn = new SqlConnection(strConn))
            using (SqlCommand cmd = new SqlCommand(strSql, conn))
            {
                cmd.CommandType = CommandType.Text;
                // Parameters keep the login name and password values out of the SQL text; the
                // UPDATE also resets fdtmLastUpdated, which restarts the expiry period.
                cmd.Parameters.AddWithValue("@Password", (object)strPwdEncrypt ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@Salt", (object)strSalt ?? DBNull.Value);
                cmd.Parameters.AddWithValue("@LoginName", (object)strOper ?? DBNull.Value);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// 检查操作员是否是密码过期
        /// </summary>
        /// <param name="lastUpdated">上次修改时间</param>
        /// <param name="iExpired">有效期</param>
        /// <returns></returns>
        private bool IsExpired(DateTime lastUpdated, int iExpired)
        {
            bool bReturn = false;
            // A negative period means the password never expires.
            if (iExpired < 0)
            {
                return bReturn;
            }
            // Expiry is lastUpdated plus iExpired days, compared with now. If the password was
            // updated 30 days ago with a period of 20, the span is -10 days and the password is
            // expired. A period of 0 expires as soon as now passes lastUpdated.
            TimeSpan span = lastUpdated.AddDays(iExpired).Subtract(DateTime.Now);
            if (span.TotalDays < 0)
            {
                bReturn = true;
            }
            return bReturn;
        }

        /// <summary>
        /// Checks run in order: shift, operator, password, clock, then forced change; only when all
        /// of them pass are the parameters saved and the dialog closed.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            //没有选择班次，显示提示并返回
            if ((strSquadName == null)
                && (dtSquad.Tables.Count != 0)
                && (dtSquad.Tables[0].Rows.Count != 0))
            {
                RetailMessageBox.ShowInformation(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0040);
                return;
            }

            string strOper = strOperName;
            //没有选择操作员，显示提示并返回
            if (strOperName == null)
            {
                RetailMessageBox.ShowInformation(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0041);
                return;
            }

            //验证密码是否正确，如果不正确显示提示并返回
            string strError = null;
            if (!IsValidated(strOper, txtPwd.Text, ref strError))
            {
                if (strError != null)
                {
                    RetailMessageBox.ShowExclamation(strError);
                }

                //焦点回到密码框
                txtPwd.Select();
                return;
            }

            //检查登录时间
            bool bOK = CheckLoginTime();
            if (!bOK)
            {
                return;
            }

            // After a forced change, the flags are reset and the user must log in again with the
            // new password; nothing is saved to SysPara on this path.
            if (_bExpired || _bFirst)
            {
                string strMsg =
                    _bExpired
                        ? UFIDA_SecondDevelop_Controls.RES_STR_INFO_0043
                        : UFIDA_SecondDevelop_Controls.RES_STR_INFO_0044;
                RetailMessageBox.ShowWarning(strMsg);
                ChangePwd(true);
                _bExpired = false;
                _bFirst = false;
                txtPwd.Select();
                return; //返回到登录界面重新登录
            }

            SaveSysPara(strOper);
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Voluntary change; it needs only a selected operator, not a validated password.
        /// </summary>
        private void btnChangePwd_Click(object sender, EventArgs e)
        {
            //没有选择操作员，显示提示并返回
            if (strOperName == null)
            {
                RetailMessageBox.ShowInformation(UFIDA_SecondDevelop_Controls.RES_STR_INFO_0041);
                return;
            }
            ChangePwd(false);
        }

        /// <summary>
        /// 修改密码
        /// </summary>
        /// <param name="bMust">是否必须修改</param>
        private void ChangePwd(bool bMust)
        {
            // MustChangePwd tells the dialog whether it may be skipped. A successful change
            // reloads the operators so that validation uses the new stored password.
            FrmChangePwd frm = new FrmChangePwd();
            frm.SetOperName(strOperName);
            frm.MustChangePwd = bMust;
            frm.PassWord = GetOperPassWord();
            if (DialogResult.OK == frm.ShowDialog(this))
            {
                LoadOperatorList();
                txtPwd.Text = string.Empty;
                txtPwd.Select();
            }
        }

        /// <summary>
        /// PageIndex stays within 0 and OperatorList.Count - 1 because both paging handlers check
        /// bounds before moving.
        /// </summary>
        private void btUp_Click(object sender, EventArgs e)
        {
            if (PageIndex <= 0)
            {
                return;
            }
            PageIndex--;
            SetPageBind();
        }

        /// <summary>
        /// Reuses the first page's buttons: it hides any beyond the current page's row count and
        /// rewrites Text and Tag for the rest. With 16 operators, page index 2 has 2 rows, so
        /// buttons 2 to 6 are hidden and buttons 0 and 1 are relabelled. No page holds more rows
        /// than the first, so the buttons are always enough.
        /// </summary>
        private void SetPageBind()
        {
            ArrayList arrPageData = OperatorList[PageIndex] as ArrayList;
            for (int j = flowLayoutPanel1.Controls.Count - 1; j >= arrPageData.Count; j--)
            {
                // Hidden buttons keep their old Tag, but they cannot be clicked while invisible.
                Button btn = flowLayoutPanel1.Controls[j] as Button;
                btn.Visible = false;
            }
            for (int i = 0; i < arrPageData.Count; i++)
            {
                DataRow dr = arrPageData[i] as DataRow;
                Button btn = flowLayoutPanel1.Controls[i] as Button;
                btn.Size = new Size(50, 41);
                btn.Text = dr["fchrLoginName"].ToString();
                btn.Tag = dr["fchrID"].ToString();
                btn.Visible = true;
            }
        }

        private void btDown_Click(object sender, EventArgs e)
        {
            if (PageIndex >= (OperatorList.Count - 1))
            {
                return;
            }
            PageIndex++;
            SetPageBind();
        }

        /// <summary>
        /// Replaces the designer's fixed captions with resource strings; it must run after
        /// InitializeComponent has created the controls.
        /// </summary>
        private void ApplyUIText()
        {
            btnOK.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_btnOK_Text;
            btnCancel.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_btnCancel_Text;
            btnChangePwd.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_btnChangePwd_Text;
            gpPassword.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_gpPassword_Text;
            gpOper.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_gpOper_Text;
            btUp.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_btUp_Text;
            btDown.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_btDown_Text;
            gpSquad.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_gpSquad_Text;
            Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FrmLogin_Text;
        }
    }
}
