/*
 * Runs a full-screen login form. At construction it sizes itself to the primary screen, loads
 * squads and enabled operators from the database into paged button panels, and builds language
 * buttons from the culture configuration. Clicking a squad, operator or language button stores the
 * choice in fields such as strSquadID, strOperName and strCultureCode, highlights that button and
 * puts focus back in the password box. Login, by button, Enter or Alt+O, checks the squad time
 * window, the password against the cached operator row, the system clock and password expiry, then
 * writes session values into SysPara and closes with DialogResult.OK. An expired or empty password
 * opens the change-password dialog instead and keeps the form open.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Drawing;
using System.Threading;
using System.Globalization;

using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Configuration;
using System.Drawing.Drawing2D;
using static UFIDA.Retail.ControlPanel.UFIDA_Retail_ControlPanel;

namespace UFIDA.Retail.ControlPanel.Forms
{
	public partial class FrmNewLogin : System.Windows.Forms.Form
	{
        /// <summary>
        /// Order matters here: ApplyUIText needs the controls created by InitializeComponent, and
        /// LoadCultures runs last because it can call btnCulture_Click, which reapplies the texts
        /// and loads the logo. A failed operator load leaves the form usable only for closing.
        /// </summary>
        public FrmNewLogin()
        {
            InitializeComponent();
            ApplyUIText();
            // Turns on double-buffered user painting and transparent back-color support for the
            // form's own drawing.
            this.SetStyle(ControlStyles.UserPaint
                        | ControlStyles.SupportsTransparentBackColor
                        | ControlStyles.AllPaintingInWmPaint
                        | ControlStyles.OptimizedDoubleBuffer, true);
            InitForm();
            // gpSquad must hold only UButton children, because btnSquad_Click casts every sibling
            // to UButton while resetting highlights.
            gpSquad.Controls.Clear();
            LoadSquadList();
            // LoadOperatorList returns String.Empty on success and an error message otherwise.
            string sError = LoadOperatorList();
            if (sError != String.Empty)
            {
                RetailMessageBox.ShowError(String.Format(RES_STR_INFO_0001, sError));
                // Disabling btnLogin is what IsExit reports, so a caller can tell that the
                // operator list could not be loaded.
                this.DialogResult = DialogResult.Cancel;
                this.btnLogin.Enabled = false;
            }
            // Removes the designer's placeholder buttons so that btnCulture_Click, which casts
            // every sibling to UButton, sees only the generated culture buttons.
            panelLanguage.Controls.Clear();
            LoadCultures();
            this.txtPwd.TextBox.PasswordChar = '*';
            //增加版本标识
            pictureBox1.Paint += new PaintEventHandler(pictureBox1_Paint);
        }

        /// <summary>
        /// Draws the product version in white at fixed pixel position (218, 123) over the logo
        /// image. It runs on every repaint of pictureBox1, so LoadBackground's Refresh redraws it
        /// after the image changes.
        /// </summary>
        void pictureBox1_Paint(object sender, PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics gLogin = e.Graphics;
            gLogin.SmoothingMode = SmoothingMode.AntiAlias;//设置图形的呈现质量。
            gLogin.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;//设置绘图文本的显示方式。
            using (Brush brush = new SolidBrush(Color.White))
            {
                gLogin.DrawString("V" + ProductInformation.Version, new Font("Arail", 10.5f, System.Drawing.FontStyle.Bold), brush, 218, 123);
            }
        }
        #region Load 区域组件
        /// <summary>
        /// Builds one UButton per qualifying culture section and preselects the one that matches
        /// the stored UICultureName parameter.
        /// </summary>
        private void LoadCultures()
        {
            // Seeds strCultureCode with the stored culture so that the preselected button and
            // btnCulture_Click start from the same value.
            this.strCultureCode = Tools.GetStringSysPara("UICultureName");
            System.Configuration.ConfigurationSectionCollection cultures = AppConfig.Instance.LoadCultureConfiguration();
            if (cultures != null)
            {
                int paddingLeft = 10;
                int top = 14;
                for (int i = 0; i < cultures.Count; i++)
                {
                    System.Configuration.ConfigurationSection cs = cultures[i];
                    // Only sections that are CultureConfigurationSection with Index equal to 0
                    // produce a button; other sections are skipped.
                    if (cs is CultureConfigurationSection && (cs as CultureConfigurationSection).Index == 0)
                    {
                        UButton culture = new UButton();
                        culture.Name = "btnCulture" + (cs as CultureConfigurationSection).Index;
                        culture.Size = new Size(91, 47);
                        // The computed Location has no effect inside a FlowLayoutPanel, which
                        // places children by their order; SetChildIndex below sets that order from
                        // Index.
                        culture.Location = new Point(paddingLeft + i * 78, top);
                        culture.Text = (cs as CultureConfigurationSection).Desc;
                        culture.Font = new Font("宋体", 9);
                        culture.ForeColor = foreColor;
                        culture.MouseDownForeColor = mouseDownForeColor;
                        culture.HightLightForeColor = mouseDownForeColor;
                        culture.MouseEnter += new EventHandler(btn_MouseEnter);
                        culture.MouseLeave += new EventHandler(btn_MouseLeave);
                        culture.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                        culture.BackgroundImageLayout = ImageLayout.Stretch;
                        culture.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                        culture.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                        culture.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                        // The section object kept in Tag is how btnCulture_Click later reads the
                        // culture Code.
                        culture.Tag = cs as CultureConfigurationSection;
                        this.panelLanguage.Controls.Add(culture);
                        this.panelLanguage.Controls.SetChildIndex(culture, (cs as CultureConfigurationSection).Index);
                        // The match is case-insensitive. The button is selected through
                        // btnCulture_Click before its Click handler is attached, so the initial
                        // highlight uses the same path as a user click. Because the code equals
                        // the stored value, the culture-change branch normally does not run here.
                        if ((cs as CultureConfigurationSection).Code.Equals(this.strCultureCode, StringComparison.CurrentCultureIgnoreCase))
                        {
                            int index = this.panelLanguage.Controls.IndexOf(culture);
                            btnCulture_Click(culture, null);
                        }
                        culture.Click += new EventHandler(this.btnCulture_Click);
                    }
                }
            }
        }
        /// <summary>
        /// Highlights the clicked culture button. If its code differs from the stored one, it
        /// switches the UI culture for the current thread and refreshes the form texts.
        /// </summary>
        private void btnCulture_Click(object sender, EventArgs e)
        {
            UButton culture = sender as UButton;
            CultureConfigurationSection cs = culture.Tag as CultureConfigurationSection;
            this.strCultureCode = (cs as CultureConfigurationSection).Code;
            // Every sibling is reset to the normal look first, so exactly one button ends up
            // highlighted.
            foreach (UButton btn in culture.Parent.Controls)
            {
                btn.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                btn.ForeColor = foreColor;
                btn.IsHightLight = false;
            }

            culture.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
            culture.ForeColor = mouseDownForeColor;
            culture.IsHightLight = true;
            // The change branch runs only for a non-empty code that differs (case-sensitively)
            // from the stored UICultureName parameter.
            if (!String.IsNullOrEmpty(this.strCultureCode) && this.strCultureCode != Tools.GetStringSysPara("UICultureName"))
            {
                // The parameter is written before the try block, so it keeps the new code even if
                // creating the CultureInfo fails below.
                SysPara.AddSysPara("UICultureName", this.strCultureCode);
                try
                {
                    // The CultureInfo constructor throws for an unrecognised culture name. That
                    // exception is caught and only logged, leaving the remaining steps of this
                    // block undone.
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo(this.strCultureCode);
                    AppConfig.Instance.UICultureName = strCultureCode;
                    // isCultureChanged tells SaveSysPara to save the application settings and the
                    // UICultureName user setting, but only once a login succeeds.
                    isCultureChanged = true;
                    ProductInformation.RefreshText();
                    ApplyUIText();
                    if (UFIDA.Retail.Common.SysPara.GetBoolean("IsTouchPanel"))
                    {
                        // The on-screen keyboard is switched to the new culture only on
                        // touch-panel setups.
                        KeyboardControl.SetUICulture(this.strCultureCode);
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("登录成功后设置UICultureName异常："+ex);
                }
            }
            // Reloads the logo, because LoadBackground picks the image from the UICultureName
            // parameter that may have just changed.
            LoadBackground();
            txtPwd.Focus();
            txtPwd.TextBox.SelectAll();
        }

        private void InitForm()
        {
            this.FormBorderStyle = FormBorderStyle.None;
            this.Width = Screen.PrimaryScreen.WorkingArea.Width;
            this.Height = Screen.PrimaryScreen.WorkingArea.Height;

            // Centres panel2 horizontally and offsets it vertically by a fixed height. Example: a
            // 1920×1040 working area with panel2 571 wide gives X = (1920 − 571) / 2 = 674 and Y =
            // (1040 − 842) / 2 = 99.
            panel2.Location = new Point((this.Width - panel2.Width) / 2, (this.Height - 842) / 2);
            CopyRight.Location = new Point((Width - CopyRight.Width) / 2, Height - 40);
            // On working areas shorter than 768 pixels, the logo is moved to Y = 80 and made 69
            // pixels shorter.
            if (Screen.PrimaryScreen.WorkingArea.Height < 768)
            {
                pictureBox1.Location = new Point(pictureBox1.Location.X,80);
                pictureBox1.Height -= 69;
            }
        }
        
        private void FrmLogin_Load(object sender, System.EventArgs e)
        {
            LoadBackground();
        }
        /// <summary>
        /// Uses the image stored as "loginLogo" in this form's resources when UICultureName is
        /// exactly "en-US", and the project-level LoginLogo resource for any other value.
        /// </summary>
        private void LoadBackground()
        {
            if (SysPara.GetString("UICultureName") == "en-US")
            {
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmNewLogin));
                this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("loginLogo")));
            }
            else
            {
                System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmNewLogin));
                this.pictureBox1.Image = ((System.Drawing.Image)(global::UFIDA.Retail.ControlPanel.Properties.Resources.LoginLogo));
            }
            pictureBox1.Visible = true;
            // Refresh forces an immediate repaint, which also redraws the version text from
            // pictureBox1_Paint.
            pictureBox1.Refresh();
        }
        /// <summary>
        /// 保存系统参数
        /// </summary>
        /// <param name="strOper"></param>
        private void SaveSysPara(string strOper)
        {
            // Finds the cached operator row by login name; strOper comes from strOperName, the
            // text of the selected operator button.
            DataRow[] drs = dtOper.Tables[0].Select(String.Format("fchrLoginName='{0}'", strOper));
            // When no row matches, the discount ratios default to "100" and the other amounts and
            // permission flags default to "0".
            SysPara.AddSysPara("fintDiscountRatio", drs.Length > 0 ? drs[0]["fintDiscountRatio"].ToString() : "100");
            SysPara.AddSysPara("fintDiscountRatioHighLimit", drs.Length > 0 ? drs[0]["fintDiscountRatioHighLimit"].ToString() : "100");
            SysPara.AddSysPara("fintDiscountSum", drs.Length > 0 ? drs[0]["fintDiscountSum"].ToString() : "0");
            SysPara.AddSysPara("fintDiscountType", drs.Length > 0 ? drs[0]["fintDiscountType"].ToString() : "0");
            SysPara.AddSysPara("fbitAllowReturn", drs.Length > 0 ? drs[0]["fbitAllowReturn"].ToString() : "0");
            SysPara.AddSysPara("fbitReturnMustRefer", drs.Length > 0 ? drs[0]["fbitAllowChange"].ToString() : "0");
            SysPara.AddSysPara("fbitAllowNegative", drs.Length > 0 ? drs[0]["fbitAllowNegative"].ToString() : "0");
            SysPara.AddSysPara("fbitAllowOpenDrawer", drs.Length > 0 ? drs[0]["fbitAllowOpenDrawer"].ToString() : "0");
            SysPara.AddSysPara("fbitAllowRemedy", drs.Length > 0 ? drs[0]["fbitAllowRemedy"].ToString() : "0");
            SysPara.AddSysPara("fbitRetailPre", drs.Length > 0 ? drs[0]["fbitRetailPre"].ToString() : "0");
            SysPara.AddSysPara("fbitRetailDeliver", drs.Length > 0 ? drs[0]["fbitRetailDeliver"].ToString() : "0");
            SysPara.AddSysPara("fbitRetailReturn", drs.Length > 0 ? drs[0]["fbitRetailReturn"].ToString() : "0");
            string EmployeeID = Tools.GetStringColumnValue(drs[0]["fchrEmployeeID"]);
            string EmployeeCode = Tools.GetStringColumnValue(drs[0]["fchrEmployeeCode"]);
            string EmployeeName = Tools.GetStringColumnValue(drs[0]["fchrEmployeeName"]);
            // A disabled employee (fbitNoUsed) is stored with an empty ID and name, so the session
            // carries no employee link.
            bool fbitNoUsed = Tools.GetBoolColumnValue(drs[0]["fbitNoUsed"]);
            if (fbitNoUsed)
            {
                EmployeeID = String.Empty;
                EmployeeName = String.Empty;
            }
            // Each value is written under two parameter keys, presumably for readers that use
            // either name. An empty employee name is replaced by a fixed placeholder text.
            SysPara.AddSysPara("营业员ID", EmployeeID);
            SysPara.AddSysPara("EmployeeID", EmployeeID);
            SysPara.AddSysPara("EmployeeCode", EmployeeCode);
            SysPara.AddSysPara("营业员名称", EmployeeName == String.Empty ? "未知" : EmployeeName);
            SysPara.AddSysPara("EmployeeName", EmployeeName == String.Empty ? "未知" : EmployeeName);
            bool bAdmin = Tools.GetBoolColumnValue(drs[0]["fbitAdmin"]);
            SysPara.AddSysPara("IsAdministrator", bAdmin);
            SysPara.AddSysPara("操作员名称", Tools.GetStringColumnValue(drs[0]["fchrName"]));
            SysPara.AddSysPara("OperatorName", Tools.GetStringColumnValue(drs[0]["fchrName"]));
            // The password, operator ID and squad values come from form fields set by the click
            // handlers and the text box, not from the looked-up row.
            SysPara.AddSysPara("操作员密码", this.txtPwd.Text);
            SysPara.AddSysPara("操作员ID", this.strOperID);
            SysPara.AddSysPara("OperatorID", this.strOperID);
            SysPara.AddSysPara("班次名称", this.strSquadName); 
            SysPara.AddSysPara("班次ID", this.strSquadID);
            SysPara.AddSysPara("SquadName", this.strSquadName);
            SysPara.AddSysPara("SquadID", this.strSquadID);      
            // With a selected squad, its begin and end times come from the cached squad row.
            // Without one, a window of the last 8 hours is stored instead; for example, at
            // 14:30:00 the window is 06:30:00 to 14:30:00.
            if (strSquadID != null)
            {
                DataRow[] drsquad = dtSquad.Tables[0].Select(string.Format("fchrSquadID='{0}'", strSquadID));
                SysPara.AddSysPara("班次开始时间", drsquad[0]["fdtmBeginTime"].ToString());
                SysPara.AddSysPara("班次结束时间", drsquad[0]["fdtmEndTime"].ToString());
            }
            else
            {
                SysPara.AddSysPara("班次开始时间", DateTime.Now.AddHours(-8).ToString("HH:mm:ss"));
                SysPara.AddSysPara("班次结束时间", DateTime.Now.ToString("HH:mm:ss"));
            }
            // LoginDate records the moment of this successful login.
            SysPara.AddSysPara("LoginDate", System.DateTime.Now);
            SysPara.SetSysPara("flotCardDiscountDM", drs[0]["flotCardDiscountDM"].ToString());
            SysPara.SetSysPara("flotCardDiscountUM", drs[0]["flotCardDiscountUM"].ToString());
            // Culture settings are saved only when the user changed the language on this form.
            if (isCultureChanged)
            {
                AppConfig.Instance.SaveSettings();
                SysPara.UpdateUserSetting("UICultureName");
            }
        }

        /// <summary>
        ///  检查登录时间 和上次退出时间的关系
        /// </summary>
        /// <returns></returns>
        private bool CheckLoginTime()
        {
            string sNotify;

            // Rejects the login outright when the clock reports a year before 2000. Otherwise it
            // asks for confirmation when the last recorded logout is in the future or more than 3
            // days old.
            DateTime dtNow = System.DateTime.Now;
            if (dtNow.Year < 2000)
            {
                sNotify = string.Format(RES_STR_INFO_0002, System.DateTime.Now.ToString("yyyy-MM-dd"));
                RetailMessageBox.ShowWarningOld(sNotify);
                return false;
            }

            // GetLastLogoutDate returns a date with no time part, so a logout earlier today is
            // neither in the future nor in the past.
            DateTime dtLastLogoutTime = GetLastLogoutDate();
            bool bAlert = false;
            // A last logout dated after today means the clock is behind the recorded data, so the
            // operator is warned.
            if (dtLastLogoutTime > System.DateTime.Now.Date)
            {
                bAlert = true;
            }
            // Whole days between today and the last logout date. Example: a logout 5 days ago
            // gives ts.Days = 5 > 3 and a warning. A future logout gives a negative count, which
            // is already covered by the check above.
            TimeSpan ts = new TimeSpan(DateTime.Now.Date.Ticks - dtLastLogoutTime.Date.Ticks);
            if (ts.Days > 3)
            {
                bAlert = true;
            }

            if (bAlert)
            {
                sNotify = string.Format(RES_STR_INFO_0003, System.DateTime.Now.ToString("yyyy-MM-dd"));
                // The question defaults to its second button, so only an explicit Yes lets the
                // login continue.
                if (DialogResult.Yes != RetailMessageBox.ShowQuestion(sNotify, MessageBoxDefaultButton.Button2))
                { 
                    return false; 
                }
    
            }
            return true;
        }

        /// <summary>
        /// Returns the date part of the latest logout time stored for any operator. An empty
        /// result, a NULL value or a query exception all fall back to today's date, which gives a
        /// zero-day gap and no warning in CheckLoginTime.
        /// </summary>
        private DateTime GetLastLogoutDate()
        {
            string sSql = @"select max(fdtmLogoutTime) from operator";
            try
            {
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sSql);
                if (dt == null || dt.Rows.Count == 0)
                {
                    return DateTime.Now.Date;
                }
                if (dt.Rows[0][0] == System.DBNull.Value)
                {
                    return DateTime.Now.Date;
                }
                DateTime dateLastLogout = Convert.ToDateTime(dt.Rows[0][0]).Date;
                return dateLastLogout;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return DateTime.Now.Date;
            }
        }

        /// <summary>
        /// Loads every squad ordered by begin time into dtSquad, renders the first page as buttons
        /// in gpSquad, and preselects a squad when possible.
        /// </summary>
        private void LoadSquadList()
        {
            string sError = string.Empty;
            try
            {
                string sConn = Tools.GetStringSysPara("SysConn");
                string sqlCmd = @"SELECT * FROM Squad WITH(NOLOCK) ORDER BY fdtmBeginTime";
                dtSquad = SqlAccess.ExecuteDataset(sConn, CommandType.Text, sqlCmd);
            }
            catch (System.Exception e)
            {
                sError = e.Message;
            }
            finally
            {
                // The finally block runs after both success and failure, so an empty or missing
                // result replaces any earlier message with the no-data text.
                if (dtSquad == null || dtSquad.Tables.Count <= 0 || dtSquad.Tables[0].Rows.Count <= 0)
                {
                    sError = RES_STR_INFO_0052;
                }
            }
            // On failure no squad buttons are created and strSquadName stays null. btnOK_Click
            // then does not ask for a squad when dtSquad has no rows.
            if (sError != string.Empty)
            {
                RetailMessageBox.ShowWarningOld(RES_STR_INFO_0004);
                return;
            }
            int paddingLeft = 10;
            int top = 14;
            // InitSquad also sets squadBeginTime and squadEndTime as a side effect. Its return
            // value is used only to find which button to preselect.
            string strSquadID = InitSquad();
            int squadIndex = -1;
            // SquadList becomes a list of pages, 3 rows on the first page and 2 on each later page
            // (see InitSquadPageData).
            this.SquadList = InitSquadPageData(dtSquad.Tables[0]);
            ArrayList subList = this.SquadList[0] as ArrayList;
            gpSquad.SuspendLayout();
            for (int i = 0; i < subList.Count; i++)
            {
                UButton squad = new UButton();
                squad.Name = "btnSquad" + i;
                squad.Size = new Size(91, 47);
                squad.Location = new Point(paddingLeft + i * 78, top);
                // Rows are read from the table by i. That works because the first page holds table
                // rows 0 to 2 in order.
                squad.Text = dtSquad.Tables[0].Rows[i]["fchrSquadName"].ToString();
                squad.Font = new Font("宋体", 9);
                squad.ForeColor = foreColor;
                squad.MouseDownForeColor = mouseDownForeColor;
                squad.HightLightForeColor = mouseDownForeColor;
                squad.MouseEnter += new EventHandler(btn_MouseEnter);
                squad.MouseLeave += new EventHandler(btn_MouseLeave);
                squad.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                squad.BackgroundImageLayout = ImageLayout.Stretch;
                squad.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                squad.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                squad.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                // The Tag holds "id|begin|end", which btnSquad_Click splits back into strSquadID,
                // squadBeginTime and squadEndTime.
                squad.Tag = dtSquad.Tables[0].Rows[i]["fchrSquadID"].ToString() + "|" + dtSquad.Tables[0].Rows[i]["fdtmBeginTime"].ToString() + "|" + dtSquad.Tables[0].Rows[i]["fdtmEndTime"].ToString();
                if (strSquadID == dtSquad.Tables[0].Rows[i]["fchrSquadID"].ToString())
                {
                    squadIndex = i;
                }
                this.gpSquad.Controls.Add(squad);
                squad.Click += new EventHandler(this.btnSquad_Click);
                this.gpSquad.Controls.Add(squad);
                // When there is more than one page, a down-arrow button is appended after the last
                // squad of the first page.
                if (this.SquadList.Count > 1 && i == subList.Count - 1)
                {
                    UButton btnDown = new UButton();
                    btnDown.Name = "btnDown";
                    btnDown.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn;
                    btnDown.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn_a;
                    btnDown.Size = new Size(91, 47);
                    btnDown.Click += new System.EventHandler(btnSquadDown_Click);
                    this.gpSquad.Controls.Add(btnDown);
                }
            }
            gpSquad.ResumeLayout();


            // A single squad is always preselected. Otherwise the squad whose time window contains
            // the current time is preselected, but only if it is on the first page, because
            // squadIndex is searched only there.
            if (dtSquad.Tables[0].Rows.Count == 1)
            {
                btnSquad_Click(this.gpSquad.Controls[0], null);
            }
            else if (squadIndex != -1)
            {
                btnSquad_Click(this.gpSquad.Controls[squadIndex], null);
            }

            // When the squad panel shows a vertical scrollbar, the scroll handler is attached and
            // both scroll steps are set to 50 pixels, matching the page offset used in
            // btnSquad_Click.
            if (this.gpSquad.VerticalScroll.Visible)
            {
                this.gpSquad.Scroll += new ScrollEventHandler(gpSquad_Scroll);
                this.gpSquad.VerticalScroll.LargeChange = 50;
                this.gpSquad.VerticalScroll.SmallChange = 50;
            }
        }

        /// <summary>
        /// Adds an extra 3-pixel nudge in the direction of each scroll, but only while the new
        /// value stays within gpSquad's MaximumSize and MinimumSize heights.
        /// </summary>
        void gpSquad_Scroll(object sender, ScrollEventArgs e)
        {
            if (e.OldValue < e.NewValue)
            {
                if (this.gpSquad.VerticalScroll.Value + 3 < this.gpSquad.MaximumSize.Height)
                {
                    this.gpSquad.VerticalScroll.Value += 3;
                }
            }
            if (e.OldValue > e.NewValue)
            {
                if (this.gpSquad.VerticalScroll.Value - 3 > this.gpSquad.MinimumSize.Height)
                {
                    this.gpSquad.VerticalScroll.Value -= 3;
                }
            }
        }

        private string InitSquad()
        {
            // Compares the current time as "HH:mm" text against each squad's begin and end times.
            // When windows overlap, ordering by begin time makes the earliest-starting match win.
            string sql = string.Format("SELECT * FROM Squad WHERE fdtmBeginTime<='{0}' AND '{0}'<=fdtmEndTime ORDER BY fdtmBeginTime", DateTime.Now.ToString("HH:mm"));
            DataTable dt = Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if (dt != null && dt.Rows.Count > 0)
            {
                this.squadBeginTime = dt.Rows[0]["fdtmBeginTime"].ToString();
                this.squadEndTime = dt.Rows[0]["fdtmEndTime"].ToString();
                return dt.Rows[0]["fchrSquadId"].ToString();
            }
            // An empty ID matches no squad row, so LoadSquadList leaves squadIndex at -1.
            return "";
        }

        /// <summary>
        /// Records the clicked squad and highlights it.
        /// </summary>
        private void btnSquad_Click(object sender, EventArgs e)
        {
            UButton squad = sender as UButton;
            if (gpSquad.VerticalScroll.Visible)
            {
                // The index comes from the button name. Example: btnSquad3 gives page (3 + 1) / 4
                // = 1 and scroll value 50; btnSquad2 gives page 0 and scroll value 0.
                int index = Convert.ToInt32(squad.Name.Replace("btnSquad", ""));
                int page = (index + 1) / 4;
                gpSquad.VerticalScroll.Value = page * 50;
            }
            this.strSquadID = squad.Tag.ToString().Split('|')[0];
            this.squadBeginTime = squad.Tag.ToString().Split('|')[1];
            this.squadEndTime = squad.Tag.ToString().Split('|')[2];
            this.strSquadName = squad.Text;
            // Every child of gpSquad is cast to UButton. The up and down navigation buttons are
            // skipped so that their arrow images are kept.
            foreach (UButton btn in squad.Parent.Controls)
            {
                if (btn.Name != "btnDown" && btn.Name != "btnUp")
                {
                    btn.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                    btn.ForeColor = foreColor;
                    btn.IsHightLight = false;
                }
            }

            squad.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
            squad.ForeColor = mouseDownForeColor;
            squad.IsHightLight = true;
            txtPwd.Focus();
            txtPwd.TextBox.SelectAll();
        }

        /// <summary>
        /// Fills flowLayoutPanel1 with one button per enabled operator, with no paging, and
        /// auto-selects the operator when there is only one. The Tag holds the operator ID and the
        /// text holds the login name.
        /// </summary>
        private string LoadOperatorListTemp()
        {
            flowLayoutPanel1.Controls.Clear();
            string sError = string.Empty;
            try
            {
                string sConn = Tools.GetStringSysPara("SysConn");
                string sqlCmd = @"SELECT a.*,b.fchrEmployeeCode,b.fchrEmployeeName, b.fbitNoUsed FROM Operator a WITH(NOLOCK) LEFT JOIN Employee b WITH(NOLOCK) ON a.fchrEmployeeID=b.fchrEmployeeID  WHERE fbitEnabled=1 ORDER BY fchrLoginName";
                dtOper = SqlAccess.ExecuteDataset(sConn, CommandType.Text, sqlCmd);
            }
            catch (System.Exception e)
            {
                sError = e.Message;
            }
            finally
            {
                if (dtOper == null || dtOper.Tables.Count <= 0 || dtOper.Tables[0].Rows.Count <= 0)
                {
                    sError = RES_STR_INFO_0052;
                }
            }
            for (int i = 0; i < dtOper.Tables[0].Rows.Count; i++)
            {
                UButton button = new UButton();
                button.Size = new Size(91, 47);
                button.Text = dtOper.Tables[0].Rows[i]["fchrLoginName"].ToString();
                button.Tag = dtOper.Tables[0].Rows[i]["fchrID"].ToString();
                button.Font = new Font("宋体", 9);
                button.ForeColor = foreColor;
                button.MouseDownForeColor = mouseDownForeColor;
                button.HightLightForeColor = mouseDownForeColor;
                button.MouseEnter += new EventHandler(btn_MouseEnter);
                button.MouseLeave += new EventHandler(btn_MouseLeave);
                button.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                button.BackgroundImageLayout = ImageLayout.Stretch;
                button.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                button.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                button.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                this.flowLayoutPanel1.Controls.Add(button);
                button.Click += new EventHandler(this.btnOperator_Click);
            }
            if (dtOper.Tables[0].Rows.Count == 1)
            {
                btnOperator_Click(flowLayoutPanel1.Controls[0], null);
            }
            return sError;
        }
        /// <summary>
        /// Queries enabled operators, with their employee code, name and disabled flag, into dtOper
        /// and renders the first page of operator buttons. It returns the error text, or
        /// String.Empty on success.
        /// </summary>
        private string LoadOperatorList()
        {
            string sError = string.Empty;
            // Clearing removes the designer's placeholder buttons, which btnOperator_Click would
            // otherwise cast to UButton.
            flowLayoutPanel1.Controls.Clear();
            try
            {
                string sConn = Tools.GetStringSysPara("SysConn");
                string sqlCmd = @"SELECT a.*,b.fchrEmployeeCode,b.fchrEmployeeName, b.fbitNoUsed FROM Operator a WITH(NOLOCK) LEFT JOIN Employee b WITH(NOLOCK) ON a.fchrEmployeeID=b.fchrEmployeeID  WHERE fbitEnabled=1 ORDER BY fchrLoginName";
                dtOper = SqlAccess.ExecuteDataset(sConn, CommandType.Text, sqlCmd);
            }
            catch (System.Exception e)
            {
                sError = e.Message;
            }
            finally
            {
                if (dtOper == null || dtOper.Tables.Count <= 0 || dtOper.Tables[0].Rows.Count <= 0)
                {
                    sError = RES_STR_INFO_0052;
                }
            }
            // The early return leaves OperatorList empty, so no paging code runs on a failed or
            // empty load.
            if (sError != string.Empty)
            {
                return sError;
            }

            // Splits the operators into pages of 7 on the first page and 6 on each later page (see
            // InitPageData).
            this.OperatorList = InitPageData(dtOper.Tables[0]);
            ArrayList subList = this.OperatorList[0] as ArrayList;
            // With 4 or fewer operators, the operator panel is shortened by 61 pixels and the
            // password panel moves up by 65 pixels to close the gap.
            if (subList.Count <= 4)
            {
                this.flowLayoutPanel1.Height = this.flowLayoutPanel1.Height - 61;
                this.panel1.Location = new Point(this.panel1.Location.X, this.panel1.Location.Y - 65);
            }
            this.flowLayoutPanel1.SuspendLayout(); 
            for (int i = 0; i < subList.Count; i++)
            {
                DataRow dr = subList[i] as DataRow;

                UButton button = new UButton();
                button.Size = new Size(91, 47);
                button.Text = dr["fchrLoginName"].ToString();
                button.Font = new Font("宋体", 9);
                button.ForeColor = foreColor;
                button.MouseDownForeColor = mouseDownForeColor;
                button.HightLightForeColor = mouseDownForeColor;
                button.MouseEnter += new EventHandler(btn_MouseEnter);
                button.MouseLeave += new EventHandler(btn_MouseLeave);
                button.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                button.BackgroundImageLayout = ImageLayout.Stretch;
                button.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                button.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                button.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                // The Tag holds fchrID, which becomes strOperID. The button text, the login name,
                // is the key every later lookup in dtOper uses.
                button.Tag = dr["fchrID"].ToString();

                this.flowLayoutPanel1.Controls.Add(button);
                button.Click += new EventHandler(this.btnOperator_Click);
                // The down arrow follows the seventh operator when more pages exist, giving at
                // most 8 buttons on the first page.
                if (this.OperatorList.Count > 1 && i == subList.Count - 1)
                {
                    UButton btnDown = new UButton();
                    btnDown.Name = "btnDown";
                    btnDown.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn;
                    btnDown.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn_a;
                    btnDown.Size = new Size(91, 47);
                    btnDown.Click += new System.EventHandler(btnDown_Click);
                    this.flowLayoutPanel1.Controls.Add(btnDown);
                }
            }
            this.flowLayoutPanel1.ResumeLayout();
            // A single operator is selected automatically. Controls[0] is that operator's button
            // because the first page never starts with an up arrow.
            if (dtOper.Tables[0].Rows.Count == 1)
            {
                btnOperator_Click(flowLayoutPanel1.Controls[0], null);
            }
            return sError;
        }
        /// <summary>
        /// Stores the clicked operator's ID and login name, then highlights its button and clears
        /// the highlight on the others.
        /// </summary>
        private void btnOperator_Click(object sender, EventArgs e)
        {
            flowLayoutPanel1.SuspendLayout();
            UButton btnOper = sender as UButton;
            if (btnOper == null)
            {
                return;
            }
            this.strOperID = btnOper.Tag.ToString();
            this.strOperName = btnOper.Text;

            // All children of flowLayoutPanel1 are cast to UButton, and the navigation arrows are
            // left untouched.
            foreach (UButton btn in btnOper.Parent.Controls)
            {
                if (btn.Name != "btnDown" && btn.Name != "btnUp")
                {
                    // Only buttons without an Image get their background reset.
                    if (btn.Image == null)
                    {
                        btn.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                    }
                    btn.ForeColor = foreColor;
                    btn.IsHightLight = false;
                }
            }

            btnOper.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
            btnOper.ForeColor = mouseDownForeColor;
            btnOper.IsHightLight = true;
            flowLayoutPanel1.ResumeLayout();
            txtPwd.Focus();
            txtPwd.TextBox.SelectAll();
        }
        #endregion

        public bool IsExit()
        {
            // True when the constructor disabled login after a failed operator load.
            return this.btnLogin.Enabled == false;
        }
        /// <summary>
        /// Returns the selected operator's stored password decrypted with its salt. ChangePwd
        /// passes it to the change-password dialog.
        /// </summary>
        private string GetOperPassWord()
        {
            string strOper = strOperName;
            DataRow[] drs = dtOper.Tables[0].Select(String.Format("fchrLoginName='{0}'", strOper));
            string strSalt = Tools.GetStringColumnValue(drs[0]["fchrSalt"]);
            string strPwd = Tools.GetStringColumnValue(drs[0]["fchrPassword"]);
            return Tools.Decrypt(strPwd, strSalt);
        }
        /// <summary>
        /// Checks a password by encrypting the typed text with the operator's stored salt and
        /// comparing the result with the stored password. A match also sets _bExpired and _bFirst
        /// for btnOK_Click.
        /// </summary>
        private bool IsValidated(string sLogin, string sPwd, ref string sError)
        {
            DataRow[] drs = dtOper.Tables[0].Select(String.Format("fchrLoginName='{0}'", sLogin));
            // An unknown login name fails with a message and leaves the text box untouched.
            if (drs == null || drs.Length <= 0)
            {
                sError = RES_STR_INFO_0055;
                return false;
            }

            string strSalt = Tools.GetStringColumnValue(drs[0]["fchrSalt"]);
            string strNewPwd = Tools.Encrypt(sPwd, strSalt);
            if (strNewPwd == Tools.GetStringColumnValue(drs[0]["fchrPassword"]))
            {
                // Expiry is judged from the last-update time and the allowed number of days stored
                // in the row (see IsExpired).
                _bExpired = IsExpired(Convert.ToDateTime(drs[0]["fdtmLastUpdated"]), Convert.ToInt32(drs[0]["fintExpired"]));
                // A valid password that has not expired but has no salt is re-stored under a newly
                // generated salt.
                if (!_bExpired && strSalt == string.Empty)
                {
                    UpdateOperatorPassword(sPwd, sLogin);
                }
                // An empty password that matches counts as a first login and forces a password
                // change in btnOK_Click.
                if (sPwd == string.Empty)
                {
                    _bFirst = true;
                }
                return true;
            }
            sError = RES_STR_INFO_0060;

            // A wrong password clears the text box so that the next attempt starts empty.
            txtPwd.Text = string.Empty;
            return false;
        }

        /// <summary>
        /// Generates a new salt, encrypts the password with it and writes both to the operator's
        /// row in the database.
        /// </summary>
        private void UpdateOperatorPassword(string strPwd, string strOper)
        {
            string strSalt = Tools.CreateEncryptKey();
            string strNewPwd = Tools.Encrypt(strPwd, strSalt);

            string sConn = UFIDA.Retail.Common.Tools.GetStringSysPara("SysConn");
            // Single quotes are doubled before being placed in the SQL text. getdate() resets
            // fdtmLastUpdated, which restarts the expiry period checked by IsExpired.
            string sqlCmd = string.Format("UPDATE Operator SET fchrPassword='{0}', fchrSalt='{1}', fdtmLastUpdated=getdate() WHERE fchrLoginName='{2}'", strNewPwd.Replace("'", "''"), strSalt.Replace("'", "''"), strOper.Replace("'", "''"));
            UFIDA.Retail.Utility.SqlAccess.ExecuteNonQuery(sConn, CommandType.Text, sqlCmd);
        }

        //判断密码是否超过有效期
        private bool IsExpired(DateTime lastUpdated, int iExpired)
        {
            // A negative day count means the password never expires. Otherwise it expires once
            // lastUpdated plus iExpired days is in the past. Example: last updated 10 days ago
            // with iExpired = 7 gives a span of −3 days, so expired; with iExpired = 0 it is
            // expired as soon as any time has passed.
            bool bExpired = false;
            if (iExpired < 0)
            {
                //iExpired<0即表示永远不过期
                return bExpired;
            }

            TimeSpan span = lastUpdated.AddDays(iExpired).Subtract(System.DateTime.Now);
            if (span.TotalDays < 0)
            {
                bExpired = true;
            }

            return bExpired;
        }
        /// <summary>
        /// Runs the full login sequence. Every failed check returns early and leaves the form open.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // A squad must be picked only when squads exist; with an empty squad table, login
            // continues without one.
            if (this.strSquadName == null)
            {
                if (dtSquad.Tables.Count != 0 && dtSquad.Tables[0].Rows.Count != 0)
                {
                    RetailMessageBox.ShowInformation(RES_STR_INFO_0006);
                    return;
                }
            }
            // The current time is truncated to whole minutes so that it compares evenly with squad
            // times at minute precision.
            DateTime time = DateTime.Parse(System.DateTime.Now.ToString("yyyy-MM-dd HH:mm"));
            DateTime cutTime;
            DateTime cutTime1;
            bool b = false;
            bool b1 = false;
            if (!string.IsNullOrEmpty(squadBeginTime))
            {
                // The squad time text is appended to today's date and parsed, so it must parse as
                // a time of day. Example: squad 08:00–16:00 at 17:30 makes the end time earlier
                // than now, and the user is asked to confirm.
                cutTime = DateTime.Parse(System.DateTime.Now.ToString("yyyy-MM-dd ") + squadBeginTime);
                if (cutTime > time)
                {
                    b = true;
                }
            }
            if (!string.IsNullOrEmpty(squadEndTime))
            {
                cutTime1 = DateTime.Parse(System.DateTime.Now.ToString("yyyy-MM-dd ") + squadEndTime);
                if (cutTime1 < time)
                {
                    b1 = true;
                }
            }
            if (b || b1)
            {
                if (DialogResult.Yes != RetailMessageBox.ShowQuestion(RES_STR_INFO_0007))
                    return;
            }

            string strOper = this.strOperName;
            // An operator must have been chosen, because strOperName is the lookup key for
            // validation and for SaveSysPara.
            if (this.strOperName == null)
            {
                RetailMessageBox.ShowInformation(RES_STR_INFO_0008);
                return;
            }
            string sError = null;

            // IsValidated fills sError when it fails, and on a wrong password it also clears the
            // text box.
            if (!IsValidated(strOper, this.txtPwd.Text, ref sError))
            {
                if (sError != null)
                {
                    RetailMessageBox.ShowExclamation(sError);
                }
                this.txtPwd.Focus();
                this.txtPwd.Select();
                return;
            }

            // The clock check runs only after the password is accepted.
            bool bIsTimeRight = CheckLoginTime();
            if (!bIsTimeRight)
            {
                return;
            }
            // An expired or first-time (empty) password forces the change dialog instead of
            // completing the login. The user must then log in again with the new password.
            if (_bExpired || _bFirst)
            {
                string sNotify = _bExpired ? RES_STR_INFO_0053 : RES_STR_INFO_0053;
                RetailMessageBox.ShowWarningOld(sNotify);

                // true tells the dialog that the change is mandatory.
                ChangePwd(true);
                ResetKeyboardPosition();                
                // The flags are cleared so that the next attempt is judged afresh by IsValidated.
                _bExpired = false;
                _bFirst = false;

                //为了解决用户输入焦点问题
                this.txtPwd.Focus();
                this.txtPwd.Select(); 
                return;
            }

            // Session values are written before DialogResult is set and the form closes, so the
            // caller sees them once ShowDialog returns OK.
            SaveSysPara(strOper);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// On touch panels, opens the on-screen keyboard in English mode, centred horizontally and
        /// 5 pixels below the bottom of the password panel. The popup flag comes from the
        /// IspopVirtkeyboard parameter.
        /// </summary>
        private void ResetKeyboardPosition()
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                // panel1's bottom-left corner is given in panel2 coordinates, so panel2 converts
                // it to screen coordinates for the keyboard's Y position.
                Point clientPoint = this.panel2.PointToScreen(
                        new Point(this.panel1.Location.X, this.panel1.Location.Y + this.panel1.Height));

                KeyboardControl.OpenKeyboard(
                    (Screen.PrimaryScreen.WorkingArea.Width - KeyboardControl.GetKeyboardWidth(InputMode.English)) / 2,
                    clientPoint.Y + 5,
                                false,
                                InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        /// <summary>
        /// Opens the voluntary password change for the selected operator and then restores the
        /// touch keyboard position.
        /// </summary>
        private void btnChangePwd_Click(object sender, EventArgs e)
        {
            string strOper = strOperName;
            if (this.strOperName == null)
            {
                RetailMessageBox.ShowInformation(RES_STR_INFO_0008);
                return;
            }
            ChangePwd(false);
            ResetKeyboardPosition();
        }
        /// <summary>
        /// Shows the change-password dialog modally. On OK it refreshes the cached operator row
        /// from the database, so the next validation uses the new password and salt.
        /// </summary>
        private void ChangePwd(bool bMust)
        {
            string strOper = strOperName;
            frmChangePwd frm = new frmChangePwd();
            frm.SetOperName(strOper);
            frm.MustChangePwd = bMust;
            frm.PassWord = GetOperPassWord();
            if (DialogResult.OK == frm.ShowDialog(this))
            {
                //更改密码时，同步功能权限
                string username = strOper;
                // The login name is quote-doubled inside the SQL text, and a null name becomes an
                // empty string.
                string sqlSyncOperator = "SELECT a.*,b.fchrEmployeeCode,b.fchrEmployeeName, b.fbitNoUsed FROM Operator a WITH(NOLOCK) LEFT JOIN Employee b WITH(NOLOCK) ON a.fchrEmployeeID=b.fchrEmployeeID  WHERE fbitEnabled=1 AND fchrLoginName='" + (username ?? string.Empty).Replace("'", "''") + "'";
                DataTable opers = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, sqlSyncOperator);
                DataRow[] drs = dtOper.Tables[0].Select(String.Format("fchrLoginName='{0}'", username));
                // Only columns that exist in both tables are copied into the cached row.
                if (drs != null && drs.Length > 0 && opers != null && opers.Rows.Count > 0)
                {
                    foreach (DataColumn column in opers.Columns)
                    {
                        if (drs[0].Table.Columns.Contains(column.ColumnName))
                        {
                            drs[0][column.ColumnName] = opers.Rows[0][column.ColumnName];
                        }
                    }
                    // AcceptChanges marks the refreshed row as unchanged, so the copied values
                    // count as the row's original state.
                    drs[0].AcceptChanges();
                }
                // The password box is cleared only after a successful change, so the new password
                // has to be typed again.
                this.txtPwd.Text = String.Empty;
            }
            txtPwd.Focus();
            txtPwd.TextBox.SelectAll();
        }

        /// <summary>
        /// Restores the normal text colour when the pointer leaves, except on a highlighted button
        /// or on the button whose text is the selected operator's name.
        /// </summary>
        private void btn_MouseLeave(object sender, EventArgs e)
        {
            UButton btn = sender as UButton;
            if (btn != null && !btn.IsHightLight)
            {
                if (strOperName != btn.Text)
                {
                    btn.ForeColor = foreColor;
                }
            }
        }

        /// <summary>
        /// Shows the hover colour on buttons that are not highlighted; highlighted buttons already
        /// use that colour.
        /// </summary>
        private void btn_MouseEnter(object sender, EventArgs e)
        {
            UButton btn = sender as UButton;
            if (btn != null && !btn.IsHightLight)
            {
                btn.ForeColor = mouseDownForeColor;
            }
        }

        /// <summary>
        /// Once the form is visible, reopens the touch keyboard below the password panel and
        /// simulates a left click near the password box so that it takes input focus.
        /// </summary>
        private void FrmNewLogin_Shown(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point clientPoint = this.panel2.PointToScreen(
                       new Point(this.panel1.Location.X, this.panel1.Location.Y + this.panel1.Height));

                // The keyboard is closed first so that it reopens at the position computed for
                // this form.
                KeyboardControl.CloseKeyboard();
                KeyboardControl.OpenKeyboard(
  (Screen.PrimaryScreen.WorkingArea.Width - KeyboardControl.GetKeyboardWidth(InputMode.English)) / 2,
                  clientPoint.Y + 5,
                              false,
                              InputMode.English, true);
                KeyboardControl.AddParentHandle(this.Handle);
            }

            // The text box location is mapped through panel2 and moved 5 pixels in each direction
            // before the simulated click.
            Point inputPoint = this.panel2.PointToScreen(this.txtPwd.Location);
            inputPoint.X += 5;
            inputPoint.Y += 5;
            Tools.LetMouseClickLeft(inputPoint, true);
            txtPwd.Focus();
            txtPwd.TextBox.SelectAll();
        }

        private void FrmNewLogin_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Closes the on-screen keyboard with the form on touch-panel setups.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.CloseKeyboard();
            }
        }

        private void btnCancel_MouseClick(object sender, MouseEventArgs e)
        {
            // Closing here, together with the designer's DialogResult.Cancel on btnCancel, ends
            // the dialog as cancelled.
            this.Close();
        }

        //添加回车键支持
        private void txtPwd_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the password box runs the same login sequence as the login button.
            if (e.KeyCode == Keys.Enter)
            {
                btnOK_Click(this.btnLogin, new EventArgs());            
            }
        }

        private void FrmNewLogin_Activated(object sender, EventArgs e)
        {
        }

        #region 支持快捷键
        /// <summary>
        /// Handles shortcut keys before the focused control sees them: Alt+O logs in, and Escape or
        /// Alt+C closes the form.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // The comparison works on the text of the combined Keys flags, so Alt+O formats as "O,
            // Alt" and equals the string built on the right.
            if (keyData.ToString().Equals(Keys.O.ToString() + ", " + Keys.Alt.ToString()))
            {
                this.btnOK_Click(this.btnLogin, new EventArgs());
                return true;
            }
            if (keyData.Equals(Keys.Escape) || keyData.ToString().Equals(Keys.C.ToString() + ", " + Keys.Alt.ToString()))
            {
                this.Close();
                return true;
            }
            // Any other key falls through to normal processing.
            return base.ProcessCmdKey(ref msg, keyData);
        }
        #endregion
        /// <summary>
        /// Sets the control and form texts from the localised resource strings. It runs at
        /// construction and again after every culture change.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnChangePwd.Text = RES_STR_CONTROL_FrmNewLogin_btnChangePwd_Text;
            this.btnLogin.Text = RES_STR_CONTROL_FrmNewLogin_btnLogin_Text;
            this.keyboardButton1.Text = RES_STR_CONTROL_FrmNewLogin_keyboardButton1_Text;
            this.keyboardButton2.Text = RES_STR_CONTROL_FrmNewLogin_keyboardButton2_Text;
            this.keyboardButton3.Text = RES_STR_CONTROL_FrmNewLogin_keyboardButton3_Text;
            this.keyboardButton4.Text = RES_STR_CONTROL_FrmNewLogin_keyboardButton4_Text;
            this.btnCancel.Text = RES_STR_CONTROL_FrmNewLogin_btnCancel_Text;
            this.label4.Text = RES_STR_CONTROL_FrmNewLogin_label3_Text;
            this.label3.Text = RES_STR_CONTROL_FrmNewLogin_label4_Text;
            this.label2.Text = RES_STR_CONTROL_FrmNewLogin_label2_Text;
            this.Text = RES_STR_CONTROL_FrmNewLogin_Text;
            lblLanguage.Text = RES_STR_LABEL_LANGUAGE;
            CopyRight.Text = ProductInformation.Copyright;
        }

        /// <summary>
        /// 分页
        /// </summary>
        /// <param name="objTable"></param>
        /// <returns></returns>
        private ArrayList InitPageData(DataTable objTable)
        {
            // Splits rows into pages: the first page closes when (i + 1) % 7 == 0, that is after 7
            // rows, and each later page closes when i % 6 == 0, after 6 more. Example: 15 rows
            // give pages 0–6, 7–12 and 13–14. An empty table returns an empty list.
            ArrayList aryReturn = new ArrayList();
            ArrayList ary = new ArrayList();
            for (int i = 0; i < objTable.Rows.Count; i++)
            {
                if (ary.Count == 0)
                {
                    if ((i + 1) % 7 == 0)
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        ary.Add(aryReturn);
                        aryReturn = new ArrayList();
                    }
                    else
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        // The final, partial page is added when the last row is reached without
                        // closing a page.
                        if (i == objTable.Rows.Count - 1)
                        {
                            ary.Add(aryReturn);
                        }
                    }
                }
                else
                {
                    if (i % 6 == 0)
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        ary.Add(aryReturn);
                        aryReturn = new ArrayList();
                    }
                    else
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        if (i == objTable.Rows.Count - 1)
                        {
                            ary.Add(aryReturn);
                        }
                    }
                }
            }
            return ary;
        }

        /// <summary>
        /// 功能命令栏向上按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnUp_Click(object sender, EventArgs e)
        {
            // The up arrow stops at the first page.
            if (PageIndex <= 0) { return; }
            PageIndex--;
            this.SetPageBind();
        }

        /// <summary>
        /// 功能命令栏向下按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnDown_Click(object sender, EventArgs e)
        {
            // The down arrow stops at the last page.
            if (PageIndex >= this.OperatorList.Count - 1) { return; }
            PageIndex++;
            this.SetPageBind();
        }

        /// <summary>
        /// Rebuilds flowLayoutPanel1 for the current PageIndex: an up arrow when not on the first
        /// page, then the operators, then a down arrow when not on the last page. Middle pages
        /// therefore show 1 + 6 + 1 = 8 buttons.
        /// </summary>
        private void SetPageBind()
        {

            ArrayList subList = this.OperatorList[PageIndex] as ArrayList;
            this.flowLayoutPanel1.SuspendLayout();
            this.flowLayoutPanel1.Controls.Clear();
            for (int j = 0; j < subList.Count; j++)
            {
                if (this.OperatorList.Count > 1 && j == 0)
                {
                    if (PageIndex > 0)
                    {
                        UButton btnUp = new UButton();
                        btnUp.Name = "btnUp";
                        btnUp.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.upBtn;
                        btnUp.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.upBtn_a;
                        btnUp.Size = new Size(91, 47);
                        btnUp.Click += new System.EventHandler(this.btnUp_Click);
                        flowLayoutPanel1.Controls.Add(btnUp);
                    }
                }
                DataRow dr = subList[j] as DataRow;
                UButton button = new UButton();
                button.Size = new Size(91, 47);
                button.Font = new Font("宋体", 9);
                button.ForeColor = foreColor;
                button.MouseEnter += new EventHandler(btn_MouseEnter);
                button.MouseLeave += new EventHandler(btn_MouseLeave);
                button.MouseDownForeColor = mouseDownForeColor;
                button.HightLightForeColor = mouseDownForeColor;
                button.Text = dr["fchrLoginName"].ToString();
                button.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                button.BackgroundImageLayout = ImageLayout.Stretch;
                button.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                button.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                button.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                button.Tag = dr["fchrID"].ToString();
                this.flowLayoutPanel1.Controls.Add(button);
                button.Click += new EventHandler(this.btnOperator_Click);
                // The selected operator is re-highlighted by matching its login name, because the
                // buttons are new objects on each rebuild.
                if (strOperName == button.Text)
                {
                    button.ForeColor = mouseDownForeColor;
                    button.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                }
                if (this.OperatorList.Count > 1 && j == subList.Count - 1)
                {
                    // IndexOf finds this page's position in OperatorList, so no down arrow is
                    // added on the last page.
                    if (OperatorList.IndexOf(subList) < this.OperatorList.Count - 1)
                    {
                        UButton btnDown = new UButton();
                        btnDown.Name = "btnDown";
                        btnDown.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn;
                        btnDown.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn_a;
                        btnDown.Size = new Size(91, 47);
                        btnDown.Click += new System.EventHandler(btnDown_Click);
                        flowLayoutPanel1.Controls.Add(btnDown);
                    }
                }
            }
            this.flowLayoutPanel1.ResumeLayout();
        }

        /// <summary>
        /// 分页
        /// </summary>
        /// <param name="objTable"></param>
        /// <returns></returns>
        private ArrayList InitSquadPageData(DataTable objTable)
        {
            // Splits squad rows into pages of 3 on the first page and 2 on each later page, by the
            // same scheme as InitPageData. Example: 6 rows give pages 0–2, 3–4 and 5.
            ArrayList aryReturn = new ArrayList();
            ArrayList ary = new ArrayList();
            for (int i = 0; i < objTable.Rows.Count; i++)
            {
                if (ary.Count == 0)
                {
                    if ((i + 1) % 3 == 0)
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        ary.Add(aryReturn);
                        aryReturn = new ArrayList();
                    }
                    else
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        if (i == objTable.Rows.Count - 1)
                        {
                            ary.Add(aryReturn);
                        }
                    }
                }
                else
                {
                    if (i % 2 == 0)
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        ary.Add(aryReturn);
                        aryReturn = new ArrayList();
                    }
                    else
                    {
                        aryReturn.Add(objTable.Rows[i]);
                        if (i == objTable.Rows.Count - 1)
                        {
                            ary.Add(aryReturn);
                        }
                    }
                }
            }
            return ary;
        }

        /// <summary>
        /// 功能命令栏向上按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSquadUp_Click(object sender, EventArgs e)
        {
            // Moves one squad page back, stopping at the first page.
            if (SquadPageIndex <= 0) { return; }
            SquadPageIndex--;
            this.SetSquadPageBind();
        }

        /// <summary>
        /// 功能命令栏向下按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSquadDown_Click(object sender, EventArgs e)
        {
            // Moves one squad page forward, stopping at the last page.
            if (SquadPageIndex >= this.SquadList.Count - 1) { return; }
            SquadPageIndex++;
            this.SetSquadPageBind();
        }

        /// <summary>
        /// Rebuilds gpSquad for SquadPageIndex with up and down arrows as needed, giving middle
        /// pages 1 + 2 + 1 = 4 buttons.
        /// </summary>
        private void SetSquadPageBind()
        {

            ArrayList subList = this.SquadList[SquadPageIndex] as ArrayList;
            this.gpSquad.SuspendLayout();
            this.gpSquad.Controls.Clear();
            for (int j = 0; j < subList.Count; j++)
            {
                if (this.SquadList.Count > 1 && j == 0)
                {
                    if (SquadPageIndex > 0)
                    {
                        UButton btnUp = new UButton();
                        btnUp.Name = "btnUp";
                        btnUp.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.upBtn;
                        btnUp.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.upBtn_a;
                        btnUp.Size = new Size(91, 47);
                        btnUp.Click += new System.EventHandler(btnSquadUp_Click);
                        this.gpSquad.Controls.Add(btnUp);
                    }
                }
                DataRow dr = subList[j] as DataRow;
                UButton squad = new UButton();
                // Names restart at btnSquad0 on every page, so btnSquad_Click computes its scroll
                // offset from the position within the page.
                squad.Name = "btnSquad" + j;
                squad.Size = new Size(91, 47);
                squad.Text = dr["fchrSquadName"].ToString();
                squad.Font = new Font("宋体", 9);
                squad.ForeColor = foreColor;
                squad.MouseDownForeColor = mouseDownForeColor;
                squad.HightLightForeColor = mouseDownForeColor;
                squad.MouseEnter += new EventHandler(btn_MouseEnter);
                squad.MouseLeave += new EventHandler(btn_MouseLeave);
                squad.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg;
                squad.BackgroundImageLayout = ImageLayout.Stretch;
                squad.MouseEnterBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                squad.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_a;
                squad.HightLightBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.normBtn_bg_h;
                squad.Tag = dr["fchrSquadID"].ToString() + "|" + dr["fdtmBeginTime"].ToString() + "|" + dr["fdtmEndTime"].ToString();
                this.gpSquad.Controls.Add(squad);
                squad.Click += new EventHandler(this.btnSquad_Click);
                if (this.SquadList.Count > 1 && j == subList.Count - 1)
                {
                    // The down arrow is omitted on the last squad page.
                    if (SquadList.IndexOf(subList) < this.SquadList.Count - 1)
                    {
                        UButton btnDown = new UButton();
                        btnDown.Name = "btnDown";
                        btnDown.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn;
                        btnDown.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.downBtn_a;
                        btnDown.Size = new Size(91, 47);
                        btnDown.Click += new System.EventHandler(btnSquadDown_Click);
                        this.gpSquad.Controls.Add(btnDown);
                    }
                }
            }
            this.gpSquad.ResumeLayout();
        }

        /// <summary>
        /// Squad time strings set by InitSquad and btnSquad_Click and read by btnOK_Click. An empty
        /// value skips the matching time-window check.
        /// </summary>
        private string squadBeginTime = "";
        private string squadEndTime = "";
        /// <summary>
        /// 操作员结果集
        /// </summary>
        private ArrayList OperatorList = new ArrayList();
        /// <summary>
        /// 班次结果集
        /// </summary>
        private ArrayList SquadList = new ArrayList();
        /// <summary>
        /// Shared colours: the first is the normal button text colour, the second is used for
        /// hover, mouse-down and highlighted buttons.
        /// </summary>
        private static Color foreColor = Color.FromArgb(33, 108, 175);
        private static Color mouseDownForeColor = Color.FromArgb(217, 80, 26);

        /// <summary>
        /// Query results loaded once at construction. Every later lookup and password check reads
        /// these cached sets.
        /// </summary>
        private DataSet dtOper;
        private DataSet dtSquad;
        /// <summary>
        /// Set by IsValidated and read, then cleared, by btnOK_Click to force a password change.
        /// </summary>
        private bool _bExpired = false;
        private bool _bFirst = false;
        private string strSquadID;
        private string strSquadName;
        private string strOperID;
        /// <summary>
        /// Login name of the selected operator, null until an operator button is clicked; it is the
        /// key for every dtOper lookup.
        /// </summary>
        private string strOperName;
        private string strCultureCode;
        /// <summary>
        /// Becomes true only when btnCulture_Click actually switched culture; SaveSysPara then
        /// saves the settings.
        /// </summary>
        private bool isCultureChanged;
        /// <summary>
        /// Current page numbers for the operator and squad panels, both starting at 0 for the first
        /// page.
        /// </summary>
        private int PageIndex = 0;
        private int SquadPageIndex = 0;
	}
}
