/*
 * Runs the login dialog: the user picks a shift, operator and language, types a password, and the
 * form checks these against the Squad and Operator tables, then publishes the operator's rights
 * and session values into SysPara and sets DialogResult.OK. LoadOperatorInfo and LoadSquadInfo
 * fill shared fields (operatorInfo, squadInfo, salt, stored password, shift times), and
 * IsValidated and SaveSysPara read them, so SubmitLoginButtonClick reloads them first. The
 * construction order fixes sizes and language before the rows are drawn. Drop-down lists exist as
 * at most one child control, created and removed by name, and keys move through one fixed tab
 * order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Configuration;
using System.Drawing;
using System.Resources;
using System.Threading;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.ControlPanel;

namespace UFIDA.Retail.ControlPanel
{
    public partial class LoginPage : Form
    {
        /// <summary>
        /// Static, so every LoginPage instance shares it. LoginPage_Activated sets the initial row
        /// focus only while it is true and then clears it, and SubmitLoginButtonClick sets it back
        /// in its finally block so the next activation runs the focus setup again.
        /// </summary>
        private static bool IsFirst = true;


			#region Fields & Properties
        /// <summary>
        /// 判断是否执行了预登录。
        /// </summary>
        private bool isRunPreLoad = false;
        /// <summary>
        /// 用于用户手工修改了密码后，重新设置session中的密码，避免再弹出修改密码的对话框。
        /// </summary>
        public string NewPassword
        {
            // Reads m_NewPassword, which InternalConstruct resets to an empty string when the form
            // is built.
            get { return m_NewPassword; }
        }
        /// <summary>
        /// 用于用户手工修改了密码后，重新设置session中的密码，避免再弹出修改密码的对话框。
        /// </summary>
        protected string m_NewPassword;


        /// <summary>
        /// 返回FrmLogin当前语言设置
        /// </summary>
        protected string m_Culture;
        /// <summary>
        /// Holds the culture name that RowLanguage_OnSelectComboBoxRowsClick derives from the
        /// chosen language. It stays null until the user picks a language from the list or with the
        /// arrow keys.
        /// </summary>
        public string CultureID
        {
            get { return m_Culture; }
        }

        /// <summary>
        /// 修改密码后，设置主Session中密码
        /// </summary>
        protected bool m_ChangePwd;

        /// <summary>
        /// Records the last control passed to OnMouseClickInRow, whether that came from a mouse
        /// click, a Tab move or the first activation.
        /// </summary>
        private Control CurrentControlSelected;
        /// <summary>
        /// True between a left press and a left release on the background picture.
        /// MainBackgorundImage_MouseMove moves the form only while it is set, and the Activated and
        /// key handlers clear it.
        /// </summary>
        private bool IsMouseDown;
        /// <summary>
        /// The negated press position inside the background picture. Adding it to the cursor's
        /// screen position keeps the grabbed point under the cursor while the form moves.
        /// </summary>
        private Point mouseOffset;


        #region FrmLogin参数
        /// <summary>
        /// 获取操作员登录名
        /// </summary>
        public string User { get { return this.RowOperator.GetText(); } }

        //传密码
        public string Pwd { get { return this.RowPassword.GetText(); } }
        /// <summary>
        /// The single row that LoadOperatorInfo reads from ViewOperator. IsValidated and
        /// SaveSysPara act only when it has at least one row, so an unknown login name leaves it
        /// empty.
        /// </summary>
        private DataTable operatorInfo = new DataTable();
        /// <summary>
        /// The Squad row matching the shift row's text. SaveSysPara takes the shift ID from it only
        /// when a row was found.
        /// </summary>
        private DataTable squadInfo = new DataTable();
        /// <summary>
        /// The fchrSalt value of the loaded operator, used as the key for Tools.Encrypt and
        /// Tools.Decrypt. When it is empty after a successful password check, IsValidated re-saves
        /// the password with a new key.
        /// </summary>
        private string strSalt = string.Empty;
        private string strLastUpdated = string.Empty;
        /// <summary>
        /// The stored fchrPassword ciphertext that the encrypted input must equal. LoadOperatorInfo
        /// sets it to null for an unknown login name.
        /// </summary>
        private string strPassword = string.Empty;
        /// <summary>
        /// The decrypted stored password, or the new password typed into the change dialog.
        /// ChangePwd passes it to frmChangePwd as PassWord.
        /// </summary>
        private string strPasswordInput = string.Empty;
        /// <summary>
        /// The validity span in days from fintExpired. IsExpired treats a negative value as never
        /// expiring.
        /// </summary>
        private int iExpired = 0;
        /// <summary>
        /// The shift window as text. SubmitLoginButtonClick appends each value to today's date to
        /// parse it, and SaveSysPara publishes them or, when empty, an eight-hour window ending
        /// now.
        /// </summary>
        private string squadBeginTime = string.Empty;
        private string squadEndTime = string.Empty;

        /// <summary>
        /// Set by IsValidated after a password match and read by SubmitLoginButtonClick, which
        /// forces a password change and then clears both flags before returning.
        /// </summary>
        private bool _bExpired = false;
        private bool _bFirst = false;

        // 表示是否使用登录语言也要设置程序语言
        private string strCultureCode = string.Empty;
        /// <summary>
        /// Set only when a language chosen in the list differs from the stored UICultureName.
        /// SaveSysPara saves the application settings and the UICultureName user setting only when
        /// it is true.
        /// </summary>
        private bool isCultureChanged = false;        

        #endregion

        #endregion

        /// <summary>
        /// LoadCultures runs before LoadControls and InternalConstruct because both read Language
        /// to pick texts, fonts, flag and logo images. InitializeFormManagement comes after the
        /// rows are loaded and wires the mouse, key and drop-down handlers to them.
        /// </summary>
        public LoginPage()
        {
            InitializeComponent();
            CalculateLoginFormAndResettingAllControlsData();
            LoadCultures();
            LoadControls();
            InternalConstruct();
            InitializeFormManagement();
            // The button inside the password row opens the change-password dialog as an optional
            // change, so the user may cancel it.
            RowPassword.OnRowButtonMouseCLick += new RowButtonMouseCLick(RowPassword_OnRowButtonMouseCLick);
        }

        private void RowPassword_OnRowButtonMouseCLick(object sender, MouseEventArgs e)
        {
            ChangePwd(false);
        }

        #region FrmLogin属性
        /// <summary>
        /// Shows frmChangePwd modally with the operator name and the current plain password. bMust
        /// is true when SubmitLoginButtonClick forces the change after an expired or empty
        /// password. After OK the Operator row is read again so salt, ciphertext, date and expiry
        /// match what the dialog saved. Focus always returns to the password row, whatever the
        /// dialog result.
        /// </summary>
        private void ChangePwd(bool bMust)
        {
            frmChangePwd formChangePwd = new frmChangePwd();
            formChangePwd.SetOperName(RowOperator.GetText());
            formChangePwd.MustChangePwd = bMust;
            formChangePwd.PassWord = strPasswordInput;
            if (DialogResult.OK == formChangePwd.ShowDialog(this) )
            {
                // Single quotes in the name are doubled so the name stays one SQL string literal;
                // for example a'b is sent as 'a''b'.
                string sql = "SELECT * FROM Operator WHERE fchrLoginName='" + RowOperator.GetText().Replace("'", "''") + "'";
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if ( dt != null && dt.Rows.Count > 0)
                {
                    strPassword = dt.Rows[0]["fchrPassword"].ToString();
                    strLastUpdated = dt.Rows[0]["fdtmLastUpdated"].ToString();
                    iExpired = Tools.GetIntColumnValue(dt.Rows[0]["fintExpired"]);
                    strSalt = dt.Rows[0]["fchrSalt"].ToString();
                    // The new password is taken trimmed from the dialog's text box, so a later
                    // ChangePwd call hands the dialog this value as the current password.
                    strPasswordInput = formChangePwd.txtNewPwd.Text.Trim();
                    // The password row is emptied so the user must type the new password before
                    // the next login attempt.
                    RowPassword.SetText(string.Empty);
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0024);
                }
            }
            RowPassword.SetFocus();
        }

        /// <summary>
        /// Restyles the language row as the bottom row when a non-empty user ID is given; an empty
        /// or null ID leaves the rows unchanged.
        /// </summary>
        private void SetFormControl(string UserId)
        {
            if (!string.IsNullOrEmpty(UserId))
            {
                RowLanguage.DockStopStyle = RowDockStopStyle.Bottom;
                RowLanguage.LoadRowStyle();
            }
        }

 
        #endregion



        #region FrmLogin 事件
        /// <summary>
        /// 窗体加载入口
        /// </summary>
        private void LoginForm_Load(object sender, EventArgs e)
        {
            // Order matters: LoadFormControl cuts the button backgrounds from
            // FormData.BackgroundImage before LoadBackground may swap in the English picture.
            // LoadDefaultSquad runs before LoadDefaultOperator, so the shift row is filled first
            // and the remembered operator then loads its password data.
            LoadFormControl();
            CutCircleControlAndForm();
            LoadDefaultSquad();
            LoadDefaultOperator();
            LoadBackground();
        }    

        #endregion

        #region FrmLogin方法
        private void LoadFormControl()
        {
            // Any exception while setting the picture or cutting button backgrounds is ignored, so
            // the form still opens with whatever images were set before the failure.
            try
            {
                MainBackgorundImage.Image = (Image)FormData.BackgroundImage;
                CutAndLoadEveryButtonBackgroundImage();
            }
            catch (Exception)
            {
            }
        }

        #endregion


        #region Common Method
        /// <summary>
        /// Clears the change-password state and sets the language row's flag and logo images for
        /// the Language chosen by LoadCultures.
        /// </summary>
        protected void InternalConstruct()
        {
            m_ChangePwd = false;
            m_NewPassword = string.Empty;

            this.RowLanguage.SetImage(LanguageTypeExtend.GetLanguageImage(this.Language));
            this.RowLanguage.SetLogoImage(LanguageTypeExtend.GetLanguageLogoImage(this.Language));
        }


        #endregion
        /// <summary>
        /// 登录按钮：验证输入并登录
        /// </summary>
        private void SubmitLoginButtonClick(object sender, EventArgs e)
        {
            // Steps run in a fixed order: an empty operator name only moves focus, then operator
            // and shift data are reloaded for the typed text, the shift window is checked, the
            // password is verified, a forced change may end the attempt, and the data-exchange
            // dates are checked. Only after all of these does SaveSysPara publish the session and
            // DialogResult.OK close the dialog.
            try
            {
                //当选中条目为：班次不在时间范围内时，提示
                string sError = null;
                
                //选中是空时 提示：
                 if (RowOperator.GetText().Length == 0)
                {
                    RowOperator.SetFocus();
                    return;
                }

                // Reloaded on every attempt because the operator and shift texts can change after
                // the last load. An unknown name clears salt and password, so IsValidated fails. A
                // shift name with no matching row keeps the begin and end times loaded earlier,
                // such as those from LoadDefaultSquad.
                LoadOperatorInfo();
                LoadSquadInfo();
                

                // The current time is cut to whole minutes by formatting and parsing it again. A
                // shift ending at 18:00 therefore still counts as current at 18:00:59, because
                // 18:00 is not earlier than 18:00.
                DateTime now = DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd HH:mm"));
                DateTime starttime; bool bErrstart = false;
                DateTime endtime; bool bErrend = false;
                if (!string.IsNullOrEmpty(squadBeginTime))
                {
                    // The stored begin time is placed on today's date. For a begin time of 08:00
                    // at 07:30, starttime is later than now and the attempt is flagged as before
                    // the shift.
                    starttime = DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd ") + squadBeginTime);
                    if (starttime > now)
                    {
                        bErrstart = true;
                    }
                }

                if (!string.IsNullOrEmpty(squadEndTime))
                {
                    endtime = DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd ") + squadEndTime);
                    if (endtime < now)
                    {
                        bErrend = true;
                    }
                }
                // Outside the shift window the user is asked to confirm; any answer other than Yes
                // ends the attempt without logging in.
                if (bErrstart || bErrend)
                {
                    if (DialogResult.Yes != RetailMessageBox.ShowQuestion(UFIDA_Retail_ControlPanel.RES_STR_INFO_0007))
                    {
                        return;
                    }
                }

                // 验证密码
                string sLogin = RowOperator.GetText();
                // Besides checking the password, IsValidated sets the expiry and first-login flags
                // and may re-save an unsalted password. On failure it has already cleared the
                // password row and put the message in sError.
                if (!IsValidated(sLogin, RowPassword.GetText(), ref sError))
                {
                    if (sError != null)
                        RetailMessageBox.ShowExclamation(sError);
                    RowPassword.SetFocus();
                    return;
                }
                //密码已经过期，或者密码为空需要先修改密码
                if (_bExpired || _bFirst)
                {
                    string strError = _bExpired ? UFIDA_Retail_ControlPanel.RES_STR_INFO_0053 : UFIDA_Retail_ControlPanel.RES_STR_INFO_0053;
                    // After the warning the change dialog is forced, and the attempt ends even if
                    // the change succeeds, so the user logs in again with the new password. Both
                    // flags are cleared so the next attempt computes them again.
                    RetailMessageBox.ShowWarningOld(strError);
                    ChangePwd(true);
                    _bExpired = false;
                    _bFirst = false;
                    RowPassword.SetFocus();
                    return;
                }

                // 数据交换检查
                bool bExchangeResult = CheckDataExchange();
                if (bExchangeResult == false)
                {
                    return;
                }
                // 保存设置
                SaveSysPara();

                // 登录成功
                DialogResult = DialogResult.OK;
            }
            catch (Exception ex)
            {
                // Any exception in the steps above is only logged; the form stays open and shows
                // no message.
                Logger.WriteLine(ex.Message);
                return;
            }
            finally
            {
                // Resetting the shared flag makes the next Activated event select the operator or
                // password row again.
                IsFirst = true;
            }
        }
         /// <summary>
         /// Reads one enabled operator whose login name equals the operator row's text, then fills
         /// salt, last-updated text, expiry and stored ciphertext, and decrypts the stored password
         /// with the salt. It must run before IsValidated and SaveSysPara, which read these fields
         /// and operatorInfo.
         /// </summary>
         private void LoadOperatorInfo()
        {
            string cmdtext = "SELECT TOP 1 fchrId,fchrLoginName,fchrName,fchrPassword,fchrSalt,fintExpired,fdtmLastUpdated,fbitEnabled,fintDiscountType,fbitAllowReturn,fbitAllowChange,fbitAllowNegative,fintDiscountRatio,fintDiscountRatioHighLimit,fintDiscountSum,fbitAllowRemedy,fchrEmployeeID,fchrEmployeeCode,fchrEmployeeName,fbitNoUsed,fbitAdmin,fbitAllowOpenDrawer,fbitRetailPre, fbitRetailDeliver, fbitRetailReturn FROM ViewOperator WHERE  (FBITENABLED=1) AND fchrLoginName='" + RowOperator.GetText().Replace("'", "''") + "'";
            operatorInfo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, cmdtext);

            if (operatorInfo != null && operatorInfo.Rows.Count > 0)
            {
                strSalt = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fchrSalt"]);
                strLastUpdated = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fdtmLastUpdated"]);
                iExpired = Tools.GetIntColumnValue(operatorInfo.Rows[0]["fintExpired"]);

                strPassword = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fchrPassword"]);
                // The decrypted value is kept so ChangePwd can hand the current password to the
                // change dialog.
                strPasswordInput = Tools.Decrypt(strPassword, strSalt);
            }
            else
            {
                // An unknown login name keeps nothing of the operator loaded before it.
                strSalt = string.Empty;
                strPassword = null;
                strPasswordInput = string.Empty;
            }
        }
        /// <summary>
        /// Looks up the shift by exact name. The begin and end times change only when a row is
        /// found; squadInfo is replaced on every call.
        /// </summary>
        private void LoadSquadInfo()
        {
            string sql = "SELECT * FROM Squad WHERE fchrSquadName = '" + RowSquad.GetText().Replace("'", "''") + "'";
            squadInfo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if (squadInfo != null && squadInfo.Rows.Count > 0)
            {
                squadBeginTime = Tools.GetStringColumnValue(squadInfo.Rows[0]["fdtmBeginTime"]);
                squadEndTime = Tools.GetStringColumnValue(squadInfo.Rows[0]["fdtmEndTime"]);
            }
        }

        /// <summary>
        /// The time formatted as HH:mm is compared in SQL with each shift's begin and end columns.
        /// When several shifts contain it, ORDER BY makes the earliest begin time win; for example
        /// at 09:15, a shift of 08:00 to 12:00 is chosen over one of 09:00 to 17:00.
        /// </summary>
        private void LoadDefaultSquad()
        {
            string sql = String.Format(" SELECT * FROM Squad WHERE fdtmBeginTime<='{0}' AND '{0}'<=fdtmEndTime ORDER BY fdtmBeginTime",
                                DateTime.Now.ToString("HH:mm"));         
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
            // When no shift covers the current time, only a warning is shown and the shift row
            // keeps its text and times.
            if (ds == null || ds.Tables[0] == null || ds.Tables[0].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0004);
            }
            else
            {
                DataTable dt = ds.Tables[0];
                if (dt != null && dt.Rows.Count > 0)
                {
                    squadBeginTime = dt.Rows[0]["fdtmBeginTime"].ToString();
                    squadEndTime = dt.Rows[0]["fdtmEndTime"].ToString();
                    RowSquad.SetText(dt.Rows[0]["fchrSquadName"].ToString());

                    // Focus moves to the operator row once the shift row has been filled.
                    RowOperator.SetFocus();
                }
            }
        }
        /// <summary>
        /// With RememberMe set, the last operator's name is filled in and that operator's data
        /// loaded, so only the password is left to type. The row's remember flag shows the stored
        /// setting whether or not it is true.
        /// </summary>
        private void LoadDefaultOperator()
        {
            bool blRemeberMe = SysPara.GetBoolean("RememberMe", false);
            string strOperatorName = SysPara.GetString("LastOperatorName", "");
            if (blRemeberMe)
            {
                RowOperator.SetText(strOperatorName);
                LoadOperatorInfo();
            }
            RowOperator.IsRememberMe = blRemeberMe;
        }


        /// <summary>
        /// Encrypts the typed password with the operator's salt and compares the result with the
        /// stored ciphertext; without an operator row it always fails. On a match it still returns
        /// true when the password has expired or is empty, leaving the forced change to the caller.
        /// An empty or unparseable last-updated text makes Convert.ToDateTime throw, which the
        /// caller catches and logs.
        /// </summary>
        private bool IsValidated(string sLogin, string sPwd, ref string sError)
        {
            string encrypt = Tools.Encrypt(sPwd, strSalt);
            //如果通过密码验证，进一步处理后续的过程
            if (operatorInfo != null && operatorInfo.Rows.Count > 0 && encrypt == Tools.GetStringColumnValue(strPassword))
            {
                //判断是否需要调整密码（已经过期，或者第一次登录忽略空密码验证） 
                _bExpired = IsExpired(Convert.ToDateTime(strLastUpdated), Convert.ToInt32(iExpired));
                // Only an unexpired password with an empty salt is rewritten, using the plain text
                // just typed, so it is stored with a new key from then on.
                if (!_bExpired)
                {
                    //密码没有加盐的情况下，使用明文保存的密码重新计算密文
                    if (strSalt == string.Empty)
                    {
                        UpdateOperatorPassword(sPwd, sLogin);
                    }
                }
                // An empty password that matched counts as a first login, and the caller then
                // forces a change.
                if (sPwd == string.Empty)
                {
                    _bFirst = true;
                }

                return true;
            }
            else
            {
                // A wrong password or unknown operator both give the same message and clear the
                // typed password.
                sError = UFIDA_Retail_ControlPanel.RES_STR_INFO_0060;
                RowPassword.SetText(string.Empty);
                return false;
            }
        }
        /// <summary>
        /// Creates a new key with Tools.CreateEncryptKey, encrypts the password with it, and stores
        /// ciphertext, key as salt and the server time as the update date for that login name. It
        /// uses the SysConn parameter as the connection string and does not refresh the fields
        /// already loaded in memory.
        /// </summary>
        private void UpdateOperatorPassword(string strPwd, string strOper)
        {
            string strKey = Tools.CreateEncryptKey();
            string strData = Tools.Encrypt(strPwd, strKey);
            string  conn = Tools.GetStringSysPara("SysConn");
            string u = string.Format("UPDATE Operator SET fchrPassword='{0}', fchrSalt='{1}', fdtmLastUpdated=getdate() WHERE fchrLoginName='{2}'", strData, strKey, strOper == null ? null : strOper.Replace("'", "''"));
            SqlAccess.ExecuteNonQuery(conn, System.Data.CommandType.Text, u);

        }
        /// <summary>
        /// A negative span never expires. Otherwise the password expires once lastUpdated plus
        /// iExpired days lies before now: with 30 days, a change 31 days ago gives about minus one
        /// day and is expired, a change 29 days ago is not, and a span of 0 expires as soon as now
        /// passes lastUpdated.
        /// </summary>
        private bool IsExpired(DateTime lastUpdated, int iExpired)
        {
            bool bExpired = false;
            if (iExpired < 0)
                return bExpired;

            TimeSpan ts = lastUpdated.AddDays(iExpired).Subtract(DateTime.Now);
            if (ts.TotalDays < 0)
                bExpired = true;
            return bExpired;
        }

        /// <summary>
        /// Publishes the loaded operator's rights, employee, name, ID and typed password, plus the
        /// shift name, ID and times, as SysPara values, many under both a Chinese and an English
        /// key. Nothing is written when no operator row is loaded. The fbitReturnMustRefer key is
        /// filled from the fbitAllowChange column.
        /// </summary>
        private void SaveSysPara()
        {
            if (operatorInfo != null && operatorInfo.Rows.Count > 0)
            {
                SysPara.AddSysPara("fintDiscountRatio", operatorInfo.Rows[0]["fintDiscountRatio"]);
                SysPara.AddSysPara("fintDiscountRatioHighLimit", operatorInfo.Rows[0]["fintDiscountRatioHighLimit"]);
                SysPara.AddSysPara("fintDiscountSum", operatorInfo.Rows[0]["fintDiscountSum"]);
                SysPara.AddSysPara("fintDiscountType", operatorInfo.Rows[0]["fintDiscountType"]);
                SysPara.AddSysPara("fbitAllowReturn", operatorInfo.Rows[0]["fbitAllowReturn"]);
                SysPara.AddSysPara("fbitReturnMustRefer", operatorInfo.Rows[0]["fbitAllowChange"]);
                SysPara.AddSysPara("fbitAllowNegative", operatorInfo.Rows[0]["fbitAllowNegative"]);
                SysPara.AddSysPara("fbitAllowOpenDrawer", operatorInfo.Rows[0]["fbitAllowOpenDrawer"]);
                SysPara.AddSysPara("fbitAllowRemedy", operatorInfo.Rows[0]["fbitAllowRemedy"]);



                string EmployeeID = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fchrEmployeeID"]);
                string EmployeeCode = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fchrEmployeeCode"]);
                string EmployeeName = Tools.GetStringColumnValue(operatorInfo.Rows[0]["fchrEmployeeName"]);
                bool fbitNoUsed = Tools.GetBoolColumnValue(operatorInfo.Rows[0]["fbitNoUsed"]);
                bool fbitAdmin = Tools.GetBoolColumnValue(operatorInfo.Rows[0]["fbitAdmin"]);

                SysPara.AddSysPara("IsAdministrator", fbitAdmin);
                SysPara.AddSysPara("fbitRetailPre", Tools.GetBoolColumnValue(operatorInfo.Rows[0]["fbitRetailPre"]));
                SysPara.AddSysPara("fbitRetailDeliver", Tools.GetBoolColumnValue(operatorInfo.Rows[0]["fbitRetailDeliver"]));
                SysPara.AddSysPara("fbitRetailReturn", Tools.GetBoolColumnValue(operatorInfo.Rows[0]["fbitRetailReturn"]));

                // When the operator's fbitNoUsed flag is set, the employee ID and name are cleared
                // but the code is kept. An empty name is then published as the fixed placeholder
                // text.
                if (fbitNoUsed)
                {
                    EmployeeID = string.Empty;
                    EmployeeName = string.Empty;
                }
                SysPara.AddSysPara("营业员ID", EmployeeID);
                SysPara.AddSysPara("EmployeeID", EmployeeID);
                SysPara.AddSysPara("EmployeeCode", EmployeeCode);
                SysPara.AddSysPara("营业员名称", EmployeeName == string.Empty ? "未知" : EmployeeName);
                SysPara.AddSysPara("EmployeeName", EmployeeName == string.Empty ? "未知" : EmployeeName);

                SysPara.AddSysPara("操作员名称", operatorInfo.Rows[0]["fchrName"]);
                SysPara.AddSysPara("OperatorName", operatorInfo.Rows[0]["fchrName"]);
                // The password text currently in the row is published under both keys, as typed.
                SysPara.AddSysPara("操作员密码", RowPassword.GetText());
                SysPara.AddSysPara("OperatorPassword", RowPassword.GetText());
                SysPara.AddSysPara("操作员ID", operatorInfo.Rows[0]["fchrId"]);
                SysPara.AddSysPara("OperatorID", operatorInfo.Rows[0]["fchrId"]);

                SysPara.AddSysPara("班次名称", RowSquad.GetText());
                SysPara.AddSysPara("SquadName", RowSquad.GetText());
                // The shift ID is published only when LoadSquadInfo found a row for the shift
                // name.
                if (squadInfo != null && squadInfo.Rows.Count > 0)
                {
                    SysPara.AddSysPara("班次ID", squadInfo.Rows[0]["fchrSquadID"]);
                    SysPara.AddSysPara("SquadID", squadInfo.Rows[0]["fchrSquadID"]);
                }
                // Without stored shift times an eight-hour window ending now is published; at
                // 14:30:00 it runs from 06:30:00 to 14:30:00.
                if (!string.IsNullOrEmpty(squadBeginTime))
                {
                    SysPara.AddSysPara("班次开始时间", squadBeginTime);
                    SysPara.AddSysPara("班次结束时间", squadEndTime);
                }
                else
                {
                    SysPara.AddSysPara("班次开始时间", DateTime.Now.AddHours(-8).ToString("HH:mm:ss"));
                    SysPara.AddSysPara("班次结束时间", DateTime.Now.ToString("HH:mm:ss"));
                }

                // The login time comes from the database server's getdate(), and when the database
                // is not local the POS clock is set to it with Tools.SetDateTime.
                DateTime ldt = Convert.ToDateTime(SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, "select getdate()"));     //调用TSQL函数 getdate() 得到当前数据库服务器的时间，作为POS的登陆时间。
                // 如果不是本地数据库，就用数据库服务器的时间进行校正POS本地时间
                if (AppConfig.Instance.IsLocalDatabase() == false)
                {
                    Tools.SetDateTime(ldt);
                }
                SysPara.AddSysPara("LoginDate", ldt);
                // Settings are saved only when a new language was picked in this dialog.
                if (isCultureChanged)
                {
                    AppConfig.Instance.SaveSettings();
                    SysPara.UpdateUserSetting("UICultureName");
                }
                SaveRememberMe();
            }
        }
        /// <summary>
        /// Writes LastOperatorName and RememberMe only when the name or the flag differs from what
        /// is stored, so an unchanged login saves no user settings. The name is saved even when
        /// RememberMe is off.
        /// </summary>
        private void SaveRememberMe()
        {
            bool blRemeberMe = SysPara.GetBoolean("RememberMe", false);
            string strOperatorName = SysPara.GetString("LastOperatorName", "");
            if (strOperatorName != RowOperator.GetText() || blRemeberMe != RowOperator.IsRememberMe)
            {
                SysPara.AddSysPara("LastOperatorName", RowOperator.GetText());
                SysPara.UpdateUserSetting("LastOperatorName");
                SysPara.AddSysPara("RememberMe", RowOperator.IsRememberMe);
                SysPara.UpdateUserSetting("RememberMe");
            }
        }
        /// <summary>
        /// Compares the stored UICultureName with the code of each configured culture section,
        /// ignoring case, and sets Language from a match. Sections of another type are skipped;
        /// with no match Language keeps its SimplifiedChinese default, and with several matches the
        /// last one wins.
        /// </summary>
        private void LoadCultures()
        {
            strCultureCode = Tools.GetStringSysPara("UICultureName");
            ConfigurationSectionCollection clist = AppConfig.Instance.LoadCultureConfiguration();
            if (clist != null)
            {
                for (int i = 0; i < clist.Count; i++)
                {
                    ConfigurationSection cs = clist[i];
                    CultureConfigurationSection ccs = cs as CultureConfigurationSection;
                    if (ccs != null)
                    {
                        if (ccs.Code.Equals(strCultureCode, StringComparison.CurrentCultureIgnoreCase))
                        {
                            this.Language = LanguageTypeExtend.ToLanguageType(ccs.Code);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 数据交换检查
        /// </summary>
        /// <returns></returns>
        private bool CheckDataExchange()
        {
            // Both checks use dates only. A missing setting defaults to DateTime.MinValue and
            // always passes; with a close-off date of yesterday login is allowed, while a
            // close-off date of today blocks it.
            DateTime now = DateTime.Now.Date;
            DateTime dt = SysPara.GetDateTime("LastDataExchangeDate", DateTime.MinValue).Date;
            if (now < dt)
            {
                string str = string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0025, dt.Year, dt.Month, dt.Day);
                RetailMessageBox.ShowWarningOld(str);
                return false;
            }

            DateTime dtCloseOff = SysPara.GetDateTime("CloseOffDate", DateTime.MinValue).Date;
            if (now <= dtCloseOff)
            {
                string str = string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0026, dtCloseOff.Year, dtCloseOff.Month, dtCloseOff.Day);
                RetailMessageBox.ShowWarningOld(str);
                return false;
            }
            return true;
        }


        #region FrmLogin属性
        /// <summary>
        /// A plain field; setting it does not restyle the rows, which SetRowsLanguage and
        /// LoadDifferentLanguageFontAndContextByLoginLanguage do.
        /// </summary>
        public LanguageType Language
        {
            get
            {
                return this.language;
            }
            set
            {
                this.language = value;
            }
        }
        private LanguageType language = LanguageType.SimplifiedChinese;

        public bool IsExit()
        {
            return false;
        }

        #endregion


        #region FrmLogin  修改部分
        //1.添加事件：登录窗体内部初始化方法


        private void InitializeFormManagement()
        {
            // The Close and Help pictures share one handler per mouse event, and each handler
            // chooses images by comparing sender with the two controls.
            CloseForm.MouseEnter += new EventHandler(Control_MouseEnter);
            CloseForm.MouseLeave += new EventHandler(Control_MouseLeave);
            CloseForm.MouseDown += new MouseEventHandler(Control_MouseDown);
            CloseForm.MouseUp += new MouseEventHandler(Control_MouseUp);

            Help.MouseEnter += new EventHandler(Control_MouseEnter);
            Help.MouseLeave += new EventHandler(Control_MouseLeave);
            Help.MouseDown += new MouseEventHandler(Control_MouseDown);
            Help.MouseUp += new MouseEventHandler(Control_MouseUp);

            LoadDropDownEvent();
            LoadFormDragEvent();

            LoadLoginButtonStyleMouseEvent();
            LoadOnMouseClickEventInRow();
            AddKeyDownEvent();

            // The login is bound to MouseClick, so keyboard submission goes through ProcessCmdKey
            // and the Tab and Enter handlers instead.
            LoginButton.MouseClick += new MouseEventHandler(SubmitLoginButtonClick);

            LoadDropDownLookForEvent();
        }

        /// <summary>
        /// English takes the loginBacken image from this form's resources; every other language
        /// uses FormData.BackgroundImage.
        /// </summary>
        private void LoadBackground()
        {
            if (language == LanguageType.English)
            {
                ResourceManager rm = new ResourceManager(typeof(LoginPage));
                this.MainBackgorundImage.Image = (Image)rm.GetObject("loginBacken");
            }
            else
            {
                this.MainBackgorundImage.Image = (Image)FormData.BackgroundImage;
            }
            this.MainBackgorundImage.Refresh();
        }

        /// <summary>
        /// After a release the pointer is still over the picture, so the hover image is shown
        /// rather than the normal one.
        /// </summary>
        private void Control_MouseUp(object sender, MouseEventArgs e)
        {
            if (sender == this.CloseForm)
            {
                this.CloseForm.Image = LoginFormButtonImage.CloseButton.Close_Hover;
            }
            if (sender == this.Help)
            {
                this.Help.Image = LoginFormButtonImage.HelpButton.Help_Hover;
            }
        }

        /// <summary>
        /// Shows the pressed image on the picture that received the button press.
        /// </summary>
        private void Control_MouseDown(object sender, MouseEventArgs e)
        {
            if (sender == this.CloseForm)
            {
                this.CloseForm.Image = LoginFormButtonImage.CloseButton.Close_Click;
            }
            if (sender == this.Help)
            {
                this.Help.Image = LoginFormButtonImage.HelpButton.Help_Click;
            }
        }

        /// <summary>
        /// Restores the normal image once the pointer leaves the picture.
        /// </summary>
        private void Control_MouseLeave(object sender, EventArgs e)
        {
            if (sender == this.CloseForm)
            {
                this.CloseForm.Image = LoginFormButtonImage.CloseButton.Close;
            }
            if (sender == this.Help)
            {
                this.Help.Image = LoginFormButtonImage.HelpButton.Help;
            }
        }

        /// <summary>
        /// Shows the hover image while the pointer is over the picture.
        /// </summary>
        private void Control_MouseEnter(object sender, EventArgs e)
        {
            if (sender == this.CloseForm)
            {
                this.CloseForm.Image = LoginFormButtonImage.CloseButton.Close_Hover;
            }
            if (sender == this.Help)
            {
                this.Help.Image = LoginFormButtonImage.HelpButton.Help_Hover;
            }
        }

        /// <summary>
        /// Scales the shared static row metrics in EveryRowData by the ratio of form height to the
        /// standard height, and returns before any change when both height and width are the
        /// standard ones. For a form 1.5 times the standard height, a 36-pixel row height becomes
        /// 54; the row width is the form width minus the left and right margins, which are not
        /// scaled.
        /// </summary>
        private void CalculateLoginFormAndResettingAllControlsData()
        {
            FormData.Width = this.Width;
            FormData.Height = this.Height;

            //remark: 标准长宽时，放大缩小比例都是1，那样就可以避免以下设置大小和位置了
            if (this.Height.Equals(FormData.StandardHeight))
            {
                if (this.Width.Equals(FormData.StandardWidth))
                {
                    return;
                }
            }
            float ratio = (float)this.Height / FormData.StandardHeight;

            EveryRowData.StandardRowSize.TopRowHeight = (int)(EveryRowData.StandardRowSize.TopRowHeight * ratio);
            EveryRowData.StandardRowSize.MiddleRowHeight = (int)(EveryRowData.StandardRowSize.MiddleRowHeight * ratio);
            EveryRowData.StandardRowSize.BottomRowHeight = (int)(EveryRowData.StandardRowSize.BottomRowHeight * ratio);
            EveryRowData.StandardRowSize.Width = FormData.Width - EveryRowData.StandardRowLocation.XFromLeft - EveryRowData.StandardRowLocation.XFromRight;
            EveryRowData.MouseEnterRowSize.Width = (int)(EveryRowData.MouseEnterRowSize.Width * ratio);
            EveryRowData.MouseEnterRowSize.Height = (int)(EveryRowData.MouseEnterRowSize.Height * ratio);
            
            //行长宽
            EveryRowData.EveryRowSize.TopRow = new Size(EveryRowData.StandardRowSize.Width, EveryRowData.StandardRowSize.TopRowHeight);
            EveryRowData.EveryRowSize.MiddleRow = new Size(EveryRowData.StandardRowSize.Width, EveryRowData.StandardRowSize.MiddleRowHeight);
            EveryRowData.EveryRowSize.BottomRow = new Size(EveryRowData.StandardRowSize.Width, EveryRowData.StandardRowSize.BottomRowHeight);

            //行坐标
            EveryRowData.EveryRowLocation.Squad = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop);
            // Rows stack down from YFromTop: the operator row sits one top-row height lower and
            // each later slot one middle-row height further. With YFromTop 100, top 40 and middle
            // 36, the slots are 100, 140, 176, 212, 248 and 284.
            EveryRowData.EveryRowLocation.Operator = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop + EveryRowData.StandardRowSize.TopRowHeight);
            EveryRowData.EveryRowLocation.Password = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop + EveryRowData.StandardRowSize.TopRowHeight + EveryRowData.StandardRowSize.MiddleRowHeight);
            EveryRowData.EveryRowLocation.Account = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop + EveryRowData.StandardRowSize.TopRowHeight + EveryRowData.StandardRowSize.MiddleRowHeight*2);
            EveryRowData.EveryRowLocation.Language = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop + EveryRowData.StandardRowSize.TopRowHeight + EveryRowData.StandardRowSize.MiddleRowHeight*3);
            EveryRowData.EveryRowLocation.Date = new Point(EveryRowData.StandardRowLocation.XFromLeft, EveryRowData.StandardRowLocation.YFromTop + EveryRowData.StandardRowSize.TopRowHeight + EveryRowData.StandardRowSize.MiddleRowHeight*4);

            // Positions and sizes come from the RowLocation and RowSize helpers, each keyed by the
            // row's type or docking style.
            RowSquad.Location = RowLocation.GetRowLocation(RowTypeState.Squad);
            RowOperator.Location = RowLocation.GetRowLocation(RowTypeState.Operator);
            RowPassword.Location = RowLocation.GetRowLocation(RowTypeState.Password);
            RowLanguage.Location = RowLocation.GetRowLocation(RowTypeState.Language);

            RowSquad.Size = RowSize.GetRowSize(RowSquad.DockStopStyle);
            RowOperator.Size = RowSize.GetRowSize(RowOperator.DockStopStyle);
            RowPassword.Size = RowSize.GetRowSize(RowPassword.DockStopStyle);
            RowLanguage.Size = RowSize.GetRowSize(RowLanguage.DockStopStyle);
        }
        
        /// <summary>
        /// On the first activation, or the first after a login attempt, every tab control except
        /// the target is deselected and the target is selected: the operator row when it is empty,
        /// otherwise the password row. Every activation clears the drag flag.
        /// </summary>
        private void LoginPage_Activated(object sender, EventArgs e)
        {
            IsMouseDown = false;
            if (IsFirst)
            {
                Control controlPassword = string.IsNullOrEmpty(RowOperator.GetText()) ? (Control)RowOperator : (Control)RowPassword;
                foreach (Control control in GetTabIndex())
                {
                    if(!control.Name.Equals(controlPassword.Name))
                    {
                        OnMouseClickInNotRow(control,null);
                    }
                }
                OnMouseClickInRow(controlPassword, null);
                IsFirst = false;
            }

            Application.DoEvents();
        }

        /// <summary>
        /// Gives each button, picture and label the slice of the main background under its own
        /// bounds, so it blends with the picture behind it.
        /// </summary>
        private void CutAndLoadEveryButtonBackgroundImage()
        {
            CutAndLoadEveryControlBackgroundImage(Help);
            CutAndLoadEveryControlBackgroundImage(CloseForm);
            CutAndLoadEveryControlBackgroundImage(LoginButton);
            CutAndLoadEveryControlBackgroundImage(CopyRight);
        }

        private void CutAndLoadEveryControlBackgroundImage(PictureBox control)
        {
            control.BackgroundImage = UserDefinedImage.Create().CutImage(MainBackgorundImage.Image, control.Location.X, control.Location.Y, control.Width, control.Height);
        }

        private void CutAndLoadEveryControlBackgroundImage(Label control)
        {
            control.BackgroundImage = UserDefinedImage.Create().CutImage(MainBackgorundImage.Image, control.Location.X, control.Location.Y, control.Width, control.Height);
        }

        private void CutAndLoadEveryControlBackgroundImage(Button control)
        {
            control.BackgroundImage = UserDefinedImage.Create().CutImage(MainBackgorundImage.Image, control.Location.X, control.Location.Y, control.Width, control.Height);
        }

        /// <summary>
        /// Clips the login button and the whole form to rounded rectangles through RegionHelper,
        /// each with fixed insets and corner radius.
        /// </summary>
        private void CutCircleControlAndForm()
        {
            Rectangle rect1 = new Rectangle(8, 10, LoginButton.Size.Width - 14, LoginButton.Size.Height - 15);
            RegionHelper.CreateRegion(LoginButton, rect1, 10, RoundStyle.All);

            Rectangle rect = new Rectangle(10, 5, this.Size.Width - 19, this.Size.Height - 20);
            RegionHelper.CreateRegion(this, rect, 16, RoundStyle.All);

        }
        #endregion

        #region DropDown
        /// <summary>
        /// The name under which the open drop-down is found among the form's direct children.
        /// Creating a list always removes the previous one first, so at most one exists.
        /// </summary>
        private string RowDorpDownName
        {
            get
            {
                return "ComboBoxRowIdentification";
            }
        }

        /// <summary>
        /// The shift, operator and language rows share one drop-down handler, which tells them
        /// apart by the row's State.
        /// </summary>
        private void LoadDropDownEvent()
        {
            List<RowDropDownUserControl> rowDropDownUserControlList = new List<RowDropDownUserControl>();
            rowDropDownUserControlList.Add(RowSquad);
            rowDropDownUserControlList.Add(RowOperator);
            rowDropDownUserControlList.Add(RowLanguage);

            foreach (RowDropDownUserControl row in rowDropDownUserControlList)
            {
                row.OnDropDown += new ComboBoxDropDown(RowDropDownCreateAndShow);
            }
        }

        /// <summary>
        /// Clicking the row whose list is already open closes it. Any other open list is removed
        /// and a new one built for the row's State. Shift and operator rows fill their DataSources
        /// from the database once and reuse them; when the query returns nothing, the row's current
        /// text becomes the only item. Other states return without showing a list.
        /// </summary>
        private void RowDropDownCreateAndShow(object sender, object tag)
        {
            RowDropDownUserControl rowDropDownUserControl = (RowDropDownUserControl)sender;
            Control[] controls = this.Controls.Find(RowDorpDownName, false);
            if (controls.Length > 0)
            {
                RowDropDownUserControl row = (RowDropDownUserControl)controls[0].Tag;
                if (rowDropDownUserControl.Name.Equals(row.Name))
                {
                    RowDropDownRemove();
                    return;
                }
            }
            RowDropDownRemove();

            BaseComboBoxRows dropDown = null;
            List<object> items;
            List<object> langItems;
            switch (rowDropDownUserControl.State)
            {
                case RowTypeState.Squad:
                    dropDown = new TextComboBoxRows();
                    int squadDataSource = rowDropDownUserControl.DataSources.Count;
                    if (squadDataSource.Equals(0))
                    {
                        items = GetSquadItems();
                        if (items.Count.Equals(0))
                        {
                            items.Add(rowDropDownUserControl.GetText());
                        }
                          rowDropDownUserControl.DataSources = items;
                    }
                    ((TextComboBoxRows)dropDown).Language = Language;
                    dropDown.LoadComboBoxRows(rowDropDownUserControl.State, rowDropDownUserControl.DataSources, Language);
                    break;
                case RowTypeState.Operator:
                    dropDown = new TextComboBoxRows();
                    int operatorDataSource = rowDropDownUserControl.DataSources.Count;
                    if (operatorDataSource.Equals(0))
                    {
                        langItems = GetOperatorItems();
                        if (langItems.Count.Equals(0))
                        {
                            langItems.Add(rowDropDownUserControl.GetText());
                        }
                        rowDropDownUserControl.DataSources = langItems;
                    }
                    ((TextComboBoxRows)dropDown).Language = Language;
                    dropDown.LoadComboBoxRows(rowDropDownUserControl.State, rowDropDownUserControl.DataSources, Language);
                    break;
                case RowTypeState.Language:
                    dropDown = new ImageComboBoxRows();
                    dropDown.LoadComboBoxRows(rowDropDownUserControl.State, GetLanguageTitles(), this.Language);
                    ((ImageComboBoxRows)dropDown).SelectItemValue = this.Language;
                    break;
                default:
                    return;
            }

            // The fixed name lets GetCurrentBaseComboBoxRows and RowDropDownRemove find this list
            // later.
            dropDown.Name = RowDorpDownName;
            dropDown.TabStop = false;
            dropDown.Visible = true;
            dropDown.Tag = rowDropDownUserControl;

            // The list opens two pixels below the row's bottom edge, aligned with the rows' left
            // margin.
            int locationX = EveryRowData.StandardRowLocation.XFromLeft;
            int locationY = rowDropDownUserControl.Location.Y + rowDropDownUserControl.Height + 2;
            dropDown.Location = new Point(locationX, locationY);
            this.Controls.Add(dropDown);
            dropDown.BringToFront();

            // The two Tag links point each way: the mouse wheel handler finds the list through the
            // row, and the click handler finds the row through the list.
            rowDropDownUserControl.Tag = dropDown;
            rowDropDownUserControl.OnRowNameTextBoxMouseWheel += new RowNameTextBoxMouseWheel(row_OnRowNameTextBoxMouseWheel);
            dropDown.OnComboBoxRowsMouseClick += new ComboBoxRowsMouseClick(dropDown_OnComboBoxRowsMouseClick);
        }

        /// <summary>
        /// The wheel event comes from the text box inside the row; its parent's parent is the row,
        /// whose Tag holds the open list that scrolls.
        /// </summary>
        private void row_OnRowNameTextBoxMouseWheel(object sender, MouseEventArgs e)
        {
            if (sender is TextBoxWithWaterkmark
                && ((TextBoxWithWaterkmark)sender).Parent.Parent is RowDropDownUserControl)
            {
                BaseComboBoxRows row = ((RowDropDownUserControl)((TextBoxWithWaterkmark)sender).Parent.Parent).Tag as BaseComboBoxRows;
                if (row != null)
                {
                    row.MouseMouseWheel(e);
                }
            }
        }

        /// <summary>
        /// Sends the clicked item to the setter for the owning row's State, then removes the list
        /// from the form.
        /// </summary>
        private void dropDown_OnComboBoxRowsMouseClick(object sender, object item)
        {
            BaseComboBoxRows comBoBoxRows = sender as BaseComboBoxRows;
            RowDropDownUserControl rowDrop = comBoBoxRows.Tag as RowDropDownUserControl;

            switch (rowDrop.State)
            {
                case RowTypeState.Squad:
                    RowSquad_OnSelectComboBoxRowsClick(item);
                    break;
                case RowTypeState.Operator:
                    RowRowOperator_OnSelectComboBoxRowsClick(item);
                    break;
                case RowTypeState.Language:
                    RowLanguage_OnSelectComboBoxRowsClick(item);
                    break;
            }
            this.Controls.Remove(comBoBoxRows);
        }

        /// <summary>
        /// Does nothing when no list is open.
        /// </summary>
        private void RowDropDownRemove()
        {
            Control[] controls = this.Controls.Find(RowDorpDownName, false);
            if (controls.Length > 0)
            {
                this.Controls.Remove(controls[0]);
            }
        }

        /// <summary>
        /// Returns null when no list is open; the key and text-changed handlers use this to choose
        /// between stepping items and moving the list's highlight.
        /// </summary>
        private BaseComboBoxRows GetCurrentBaseComboBoxRows()
        {
            Control[] controls = this.Controls.Find(RowDorpDownName, false);
            if (controls.Length.Equals(0))
            {
                return null;
            }
            return (BaseComboBoxRows)controls[0];
        }

        /// <summary>
        /// Lists every shift name, ordered by begin time.
        /// </summary>
        private List<object> GetSquadItems()
        {
            List<object> items = new List<object>();
            string cmdText = "SELECT * FROM Squad ORDER BY fdtmBeginTime";
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, cmdText);
            if (dt != null && dt.Rows.Count > 0)
            {
                foreach (DataRow r in dt.Rows)
                {
                    items.Add(r["fchrSquadName"]);
                }
            }
            return items;
        }

       /// <summary>
       /// Lists the login names of enabled operators in name order.
       /// </summary>
       private List<object> GetOperatorItems()
        {
            List<object> items = new List<object>();
            string cmdText = "SELECT fchrId,fchrLoginName,fchrName FROM ViewOperator WHERE FBITENABLED=1 ORDER BY fchrLoginName";
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, cmdText);
            if (dt != null && dt.Rows.Count > 0)
            {
                foreach (DataRow r in dt.Rows)
                {
                    items.Add(r["fchrLoginName"]);
                }
            }
            return items;
        }

        /// <summary>
        /// The same three languages, in the same order, that the arrow keys step through in the
        /// language row.
        /// </summary>
        private List<object> GetLanguageTitles()
        {
            List<object> items = new List<object>();
            items.Add(LanguageType.SimplifiedChinese);
            items.Add(LanguageType.TraditionalChinese);
            items.Add(LanguageType.English);
            return items;
        }

        /// <summary>
        /// The chosen text is stored both as the row's text and in its Tag.
        /// </summary>
        private void RowSquad_OnSelectComboBoxRowsClick(object message)
        {
            RowSquad.SetText(message.ToString());
            RowSquad.Tag = message.ToString();
        }

        private void RowRowOperator_OnSelectComboBoxRowsClick(object message)
        {
            RowOperator.SetText(message.ToString());
            RowOperator.Tag = message.ToString();
        }

        /// <summary>
        /// Applies the chosen language to every row and derives the culture name. When the thread's
        /// UI culture already has that name the method returns, before the flag images and texts
        /// are refreshed. Otherwise it sets the thread's UI culture, and when the matching
        /// configured code differs from the stored UICultureName it records the new code and marks
        /// the culture as changed so SaveSysPara persists it. Errors while applying the code are
        /// only logged.
        /// </summary>
        private void RowLanguage_OnSelectComboBoxRowsClick(object message)
        {
            Language = (LanguageType)message;
            SetRowsLanguage(Language);

            this.m_Culture = LanguageTypeExtend.ToValueString(Language);

            if (Thread.CurrentThread.CurrentUICulture.Name == m_Culture)
                return;

            Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(m_Culture);

            ConfigurationSectionCollection clist = AppConfig.Instance.LoadCultureConfiguration();
            if (clist != null)
            {
                for (int i = 0; i < clist.Count; i++)
                {
                    ConfigurationSection cs = clist[i];
                    CultureConfigurationSection ccs = cs as CultureConfigurationSection;
                    if (ccs.Code.Equals(LanguageTypeExtend.ToValueString(Language)))
                    {
                        strCultureCode = ccs.Code;
                        if (!string.IsNullOrEmpty(strCultureCode) && strCultureCode != Tools.GetStringSysPara("UICultureName"))
                        {
                            SysPara.AddSysPara("UICultureName", strCultureCode);
                            try
                            {
                                AppConfig.Instance.UICultureName = strCultureCode;
                                isCultureChanged = true;
                                ProductInformation.RefreshText();
                            }
                            catch (System.Exception exp)
                            {
                                Logger.WriteLine("登录成功后设置UICultureName异常：" + exp);
                            }
                        }
                        break;
                    }
                }
            }

            RowLanguage.SetImage(LanguageTypeExtend.GetLanguageImage((LanguageType)message));
            RowLanguage.SetLogoImage(LanguageTypeExtend.GetLanguageLogoImage((LanguageType)message));

            LoadDifferentLanguageFontAndContextByLoginLanguage(Language);
        }

        /// <summary>
        /// Pushes the language to the four rows that GetRows returns.
        /// </summary>
        private void SetRowsLanguage(LanguageType language)
        {
            foreach (RowBaseUserControl row in GetRows())
            {
                row.Language = language;
            }
        }
        #endregion

        #region Mouse

        /// <summary>
        /// Dragging anywhere on the background picture moves the borderless form.
        /// </summary>
        private void LoadFormDragEvent()
        {
            MainBackgorundImage.MouseDown += new MouseEventHandler(MainBackgorundImage_MouseDown);
            MainBackgorundImage.MouseMove += new MouseEventHandler(MainBackgorundImage_MouseMove);
            MainBackgorundImage.MouseUp += new MouseEventHandler(MainBackgorundImage_MouseUp);
        }

        private void MainBackgorundImage_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                IsMouseDown = false;
            }
        }

        /// <summary>
        /// Adding the stored offset to the cursor's screen position gives the new form position. A
        /// press at (30, 12) stores (-30, -12), so a cursor at (430, 312) puts the form at (400,
        /// 300).
        /// </summary>
        private void MainBackgorundImage_MouseMove(object sender, MouseEventArgs e)
        {
            if (IsMouseDown)
            {
                Point p = Control.MousePosition;
                p.Offset(mouseOffset.X, mouseOffset.Y);
                this.Location = p;
            }
        }

        /// <summary>
        /// Only the left button starts a drag; the offset is the negated press point inside the
        /// picture.
        /// </summary>
        private void MainBackgorundImage_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                mouseOffset = new Point(-e.X, -e.Y);
                IsMouseDown = true;
            }
        }

        #region LoginButton

        /// <summary>
        /// Press, enter and leave change the login button's text colour and image; release is
        /// attached on each press.
        /// </summary>
        private void LoadLoginButtonStyleMouseEvent()
        {
            Button btn = LoginButton;
            btn.MouseEnter += new EventHandler(LoginButton_MouseEnter);
            btn.MouseLeave += new EventHandler(LoginButton_MouseLeave);
            btn.MouseDown += new MouseEventHandler(LoginButton_MouseDown);
        }

        private void LoginButton_MouseClick(object sender, MouseEventArgs e)
        {
            
        }

        /// <summary>
        /// Detaching before attaching keeps exactly one MouseUp handler no matter how many presses
        /// there are.
        /// </summary>
        private void LoginButton_MouseDown(object sender, MouseEventArgs e)
        {
            ((Button)sender).ForeColor = Color.FromArgb(191, 96, 0);
            ((Button)sender).Image = LoginFormButtonImage.LoginButton.Inter_Click;
            ((Button)sender).MouseUp -= new MouseEventHandler(LoginMouseUp);
            ((Button)sender).MouseUp += new MouseEventHandler(LoginMouseUp);
        }

        private void LoginButton_MouseLeave(object sender, EventArgs e)
        {

            ((Button)sender).ForeColor = Color.FromArgb(26, 26, 26);
            ((Button)sender).Image = LoginFormButtonImage.LoginButton.Inter;

        }

        private void LoginButton_MouseEnter(object sender, EventArgs e)
        {

            ((Button)sender).ForeColor = Color.FromArgb(191, 96, 0);
            ((Button)sender).Image = LoginFormButtonImage.LoginButton.Inter_Hover;

        }

        /// <summary>
        /// On release the pointer is still over the button, so the hover colour and image return.
        /// </summary>
        private void LoginMouseUp(object sender, EventArgs e)
        {
            ((Button)sender).ForeColor = Color.FromArgb(191, 96, 0);
            ((Button)sender).Image = LoginFormButtonImage.LoginButton.Inter_Hover;
        }

        #endregion

        #region OnMouseClickInRow

        /// <summary>
        /// All four rows send their click event through one handler.
        /// </summary>
        private void LoadOnMouseClickEventInRow()
        {
            List<RowBaseUserControl> rows = new List<RowBaseUserControl>();

            rows.Add(RowSquad);
            rows.Add(RowOperator);
            rows.Add(RowPassword);
            rows.Add(RowLanguage);

            foreach (RowBaseUserControl item in rows)
            {
                item.OnMouseClickInRow += new MouseClickInRow(item_OnMouseClickInRow);
            }
        }

        /// <summary>
        /// A click in the password row closes any open list, since that row has none of its own.
        /// </summary>
        private void item_OnMouseClickInRow(object sender, object tag)
        {
            if (sender is RowPasswordUserControl)
            {
                RowDropDownRemove();
            }
            OnMouseClickInRow(sender, tag);
        }

        /// <summary>
        /// For a row, marks it as selected, restyles and focuses it, selects its text and draws the
        /// highlight frame around it. A login button left in its hover image is reset to normal.
        /// The check uses IsSubclassOf, so only controls of types derived from RowBaseUserControl
        /// count as rows.
        /// </summary>
        private void OnMouseClickInRow(object sender, object tag)
        {
            if (IsInheritRowBaseUserControl(sender.GetType()))
            {
                RowBaseUserControl item = (RowBaseUserControl)sender;
                item.MouseInOutState = RowMouseInOutState.In;
                item.LoadRowStyle();
                item.SetFocus();
                item.SetSelectAll();


                LightBound.Create(this, GetRows(), item);
            }

            if (LoginButton.Image == LoginFormButtonImage.LoginButton.Inter_Hover)
            {
                LoginButtonMouseOut();
            }
            CurrentControlSelected = (Control)sender;
        }

        /// <summary>
        /// Deselects every row that is marked as selected and removes the highlight frame.
        /// </summary>
        private void OnMouseClickInNotRow(object sender, MouseEventArgs e)
        {
            foreach (RowBaseUserControl item in GetRows())
            {
                if (item.MouseInOutState.Equals(RowMouseInOutState.In))
                {
                    item.MouseClickNotMe();
                }
            }
            LightBound.Remove(this);
        }

        /// <summary>
        /// The four rows in their on-screen order.
        /// </summary>
        private List<RowBaseUserControl> GetRows()
        {
            List<RowBaseUserControl> rows = new List<RowBaseUserControl>();
            rows.Add(RowSquad);
            rows.Add(RowOperator);
            rows.Add(RowPassword);
            rows.Add(RowLanguage);
            return rows;
        }

        #endregion

        #region OnKeyDownEvent

        /// <summary>
        /// Every row sends its key events to the shared Tab and Enter handler, and the shift,
        /// operator and language rows also get their own handlers for Alt+Down, Up, Down and
        /// Escape.
        /// </summary>
        private void AddKeyDownEvent()
        {
            List<RowBaseUserControl> items = new List<RowBaseUserControl>();

            items.Add(RowSquad);
            items.Add(RowOperator);
            items.Add(RowPassword);
            items.Add(RowLanguage);

            foreach (RowBaseUserControl item in items)
            {
                item.OnRowNameTextBoxKeyDown += new RowBaseNameTextBoxKeyDown(item_OnRowNameTextBoxKeyDown);
            }
            RowOperator.OnRowNameTextBoxKeyDown += new RowNameTextBoxKeyDown(RowOperator_OnRowNameTextBoxKeyDown);
            RowSquad.OnRowNameTextBoxKeyDown += new RowNameTextBoxKeyDown(RowSquad_OnRowNameTextBoxKeyDown);
            RowLanguage.OnRowNameTextBoxKeyDown += new RowNameTextBoxKeyDown(RowLanguage_OnRowNameTextBoxKeyDown);
        }

        /// <summary>
        /// Alt+Down is detected by comparing the key's text with "Down, Alt". Up and Down step to
        /// the neighbouring operator when no list is open, and move the list's highlight when one
        /// is. Escape closes the list.
        /// </summary>
        private void RowOperator_OnRowNameTextBoxKeyDown(Keys keyData)
        {
            if (keyData.ToString().Equals(Keys.Down.ToString() + ", " + Keys.Alt.ToString()))
            {
                RowDropDownCreateAndShow(RowOperator, null);
            }
            //向上 向下
            if (keyData.Equals(Keys.Up) || keyData.Equals(Keys.Down))
            {
                if (GetCurrentBaseComboBoxRows() == null)
                {
                    ItemChangeUpAndDownThatRowDropDownUserControl(RowOperator, RowOperator.GetText(), keyData.Equals(Keys.Up));
                }
                else
                {
                    BaseComboBoxRows dropDown = GetCurrentBaseComboBoxRows();
                    if (dropDown != null)
                    {
                        dropDown.CurrentItemUpOrDown(keyData.Equals(Keys.Up));
                    }
                    IsMouseDown = false;
                }
            }
            //Esc
            if (keyData.Equals(Keys.Escape))
            {
                RowDropDownRemove();
            }
        }

        /// <summary>
        /// Same key handling as the operator row, applied to the shift row.
        /// </summary>
        private void RowSquad_OnRowNameTextBoxKeyDown(Keys keyData)
        {
            if (keyData.ToString().Equals(Keys.Down.ToString() + ", " + Keys.Alt.ToString()))
            {
                RowDropDownCreateAndShow(RowSquad, null);
            }
            //向上 向下
            if (keyData.Equals(Keys.Up) || keyData.Equals(Keys.Down))
            {
                  if (GetCurrentBaseComboBoxRows() == null)
                {
                    ItemChangeUpAndDownThatRowDropDownUserControl(RowSquad,RowSquad.GetText(),keyData.Equals(Keys.Up));
                }
                else
                {
                    BaseComboBoxRows dropDown = GetCurrentBaseComboBoxRows();
                    if (dropDown != null)
                    {
                        dropDown.CurrentItemUpOrDown(keyData.Equals(Keys.Up));
                    }
                    IsMouseDown = false;
                }
            }
            //Esc
            if (keyData.Equals(Keys.Escape))
            {
                RowDropDownRemove();
            }
        }

        private void item_OnRowNameTextBoxKeyDown(object sender, Keys keyData)
        {
            GetKeyDownEvent_TabOrShiftTabOrEnterOrSpace(sender, keyData);
        }

        /// <summary>
        /// Same as the other rows, except that Up and Down without a list step through the three
        /// languages.
        /// </summary>
        private void RowLanguage_OnRowNameTextBoxKeyDown(Keys keyData)
        {
            if (keyData.ToString().Equals(Keys.Down.ToString() + ", " + Keys.Alt.ToString()))
            {
                RowDropDownCreateAndShow(RowLanguage, null);
            }
            //向上,向下
            if (keyData.Equals(Keys.Up) || keyData.Equals(Keys.Down))
            {
                if (GetCurrentBaseComboBoxRows() == null)
                {
                    ItemChangeUpAndDownThatRowDropDownUserControl(RowLanguage, keyData.Equals(Keys.Up));
                }
                else
                {
                    BaseComboBoxRows dropDown = GetCurrentBaseComboBoxRows();
                    if (dropDown != null)
                    {
                        dropDown.CurrentItemUpOrDown(keyData.Equals(Keys.Up));
                    }
                    IsMouseDown = false;
                }
            }
            //Esc
            if (keyData.Equals(Keys.Escape))
            {
                RowDropDownRemove();
            }
        }


        #region tab shifttab enter space
        /// <summary>
        /// Enter in the password row submits at once. Enter in a drop-down row first accepts the
        /// highlighted item. Then any list closes and focus moves along GetTabIndex, backwards for
        /// Shift+Tab and forwards for Tab and Enter: Enter in the shift row moves to the operator
        /// row, and Shift+Tab there wraps to the login button.
        /// </summary>
        private void GetKeyDownEvent_TabOrShiftTabOrEnterOrSpace(object sender, Keys keyData)
        {
            Control keyboardSelectedControl = (Control)sender;

            if (keyData.Equals(Keys.Tab) || keyData.ToString().Equals(Keys.Tab.ToString() + ", " + Keys.Shift.ToString()) || keyData.Equals(Keys.Return))
            {
                if (keyData.Equals(Keys.Return))
                {
                    if (keyboardSelectedControl.Name.Equals(RowPassword.Name))
                    {
                        SubmitLoginButtonClick(LoginButton, null);
                        return;
                    }
                }
                if (IsInheritRowDropDownUserControl(keyboardSelectedControl.GetType()) && keyData.Equals(Keys.Return))
                {
                    BaseComboBoxRows dropDown = GetCurrentBaseComboBoxRows();
                    if (dropDown != null)
                    {
                        dropDown.CurrentItemEnter();
                    }
                }
                RowDropDownRemove();

                List<Control> tabControls = GetTabIndex();
                // isNext is false only for Shift+Tab, which ToString reports as "Tab, Shift".
                int next = LocateNextOrLastTabControl(keyboardSelectedControl, tabControls, !keyData.ToString().Equals(Keys.Tab.ToString() + ", " + Keys.Shift.ToString()));

                foreach (Control item in tabControls)
                {
                    SetNextTabControlFocus(tabControls, next, item);
                }

            }
            IsMouseDown = false;
        }

        /// <summary>
        /// Called once per tab control: the target row is selected, any other selected row is
        /// deselected, and a login button target removes the highlight and takes the hover image
        /// and focus.
        /// </summary>
        private void SetNextTabControlFocus(List<Control> tabControls, int next, Control item)
        {
            if (IsInheritRowBaseUserControl(item.GetType()))
            {
                RowBaseUserControl upItem = (RowBaseUserControl)item;
                if (upItem.Name.Equals(tabControls[next].Name))
                {
                    OnMouseClickInRow(upItem, null);
                    return;
                }
                else
                {
                    if (upItem.MouseInOutState.Equals(RowMouseInOutState.In))
                    {
                        upItem.MouseClickNotMe();
                    }
                }
            }
            else
            {
                if (item.Name.Equals(tabControls[next].Name))
                {
                    if (item.Name.Equals(LoginButton.Name))
                    {
                        LightBound.Remove(this);
                        LoginButtonMouseIn();
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Finds the control's position by name and steps one place, wrapping at both ends. With
        /// five controls, forward from the login button (index 4) gives 0 and backward from the
        /// shift row (index 0) gives 4. A name not in the list gives 0.
        /// </summary>
        private int LocateNextOrLastTabControl(Control row, List<Control> tabControls, bool isNext)
        {
            int next = 0;
            for (int i = 0; i < tabControls.Count; i++)
            {
                if (tabControls[i].Name.Equals(row.Name))
                {
                    int direction = (isNext) ? +1 : -1;
                    next = i + direction;
                    
                    if (isNext)
                    {
                        next = next.Equals(tabControls.Count) ? 0 : next;
                        break;
                    }
                    else
                    {
                        next = next < 0 ? tabControls.Count - 1 : next;   
                        break;
                    }
                }
            }
            return next;
        }

        /// <summary>
        /// The fixed order for Tab and Enter: shift, operator, password, language, then the login
        /// button.
        /// </summary>
        private List<Control> GetTabIndex()
        {
            List<Control> tabControls = new List<Control>();
            tabControls.Add(RowSquad);
            tabControls.Add(RowOperator);
            tabControls.Add(RowPassword);
            tabControls.Add(RowLanguage);
            tabControls.Add(LoginButton);
            return tabControls;
        }

        /// <summary>
        /// IsSubclassOf is false for the base type itself, so only derived row types match.
        /// </summary>
        private bool IsInheritRowBaseUserControl(Type type)
        {
            return type.IsSubclassOf(typeof(RowBaseUserControl));
        }

        private bool IsInheritRowDropDownUserControl(Type type)
        {
            return type.IsSubclassOf(typeof(RowDropDownUserControl));
        }

        /// <summary>
        /// Shows the hover image and gives the button focus, so ProcessCmdKey then handles Enter
        /// and Tab for it.
        /// </summary>
        private void LoginButtonMouseIn()
        {
            LoginButton.Image = LoginFormButtonImage.LoginButton.Inter_Hover;
            LoginButton.Focus();
        }

        private void LoginButtonMouseOut()
        {
            LoginButton.Image = LoginFormButtonImage.LoginButton.Inter;   
        }
        #endregion

        #region up down
        /// <summary>
        /// Needs at least two items. The position from GetIdentifactionBeLookFor is used 1-based,
        /// with 0 meaning not found; up at position 1 and down at the last position do nothing.
        /// With items A, B, C and current B, Up gives position 1 and selects DataSources[0], which
        /// is A.
        /// </summary>
        private void ItemChangeUpAndDownThatRowDropDownUserControl(RowSquadControl row, string currentText, bool isUp)
        {
            if (row.DataSources.Count <= 1)
            {
                return;
            }
            List<string> items = new List<string>();
            for (int i = 0; i < row.DataSources.Count; i++)
            {
                items.Add(row.DataSources[i].ToString());
            }
            int identifaction = new TextComboBoxRows().GetIdentifactionBeLookFor(currentText, items);
            if (identifaction.Equals(0))
            {
                return;
            }
            if (isUp && identifaction.Equals(1))
            {
                return;
            }
            if ((!isUp) && identifaction.Equals(items.Count))
            {
                return;
            }
            int index = (isUp) ? identifaction - 1 : identifaction + 1;

            RowSquad_OnSelectComboBoxRowsClick(row.DataSources[index - 1]);
            RowSquad.SetSelectAll();
        }
        /// <summary>
        /// Same stepping as for the shift row, using the operator list and setter.
        /// </summary>
        private void ItemChangeUpAndDownThatRowDropDownUserControl(RowOperatorUserControl row, string currentText, bool isUp)
        {
            if (row.DataSources.Count <= 1)
            {
                return;
            }
            List<string> items = new List<string>();
            for (int i = 0; i < row.DataSources.Count; i++)
            {
                items.Add(row.DataSources[i].ToString());
            }
            int identifaction = new TextComboBoxRows().GetIdentifactionBeLookFor(currentText, items);
            if (identifaction.Equals(0))
            {
                return;
            }
            if (isUp && identifaction.Equals(1))
            {
                return;
            }
            if ((!isUp) && identifaction.Equals(items.Count))
            {
                return;
            }
            int index = (isUp) ? identifaction - 1 : identifaction + 1;

            RowRowOperator_OnSelectComboBoxRowsClick(row.DataSources[index - 1]);
            RowOperator.SetSelectAll();
        }

        /// <summary>
        /// Up steps English to Traditional to Simplified Chinese and Down goes the other way; the
        /// ends do not wrap, and other languages cause no change.
        /// </summary>
        private void ItemChangeUpAndDownThatRowDropDownUserControl(RowLanguageUserControl row, bool isUp)
        {
            LanguageType languageType = LanguageType.None;
            if (isUp)
            {
                switch (Language)
                {
                    case LanguageType.English:
                        languageType = LanguageType.TraditionalChinese;
                        break;
                    case LanguageType.TraditionalChinese:
                        languageType = LanguageType.SimplifiedChinese;
                        break;
                    default:
                        return;
                }
            }
            else
            {
                switch (Language)
                {
                    case LanguageType.SimplifiedChinese:
                        languageType = LanguageType.TraditionalChinese;
                        break;
                    case LanguageType.TraditionalChinese:
                        languageType = LanguageType.English;
                        break;
                    default:
                        return;
                }
            }
            if (languageType != LanguageType.None)
            {
                RowLanguage_OnSelectComboBoxRowsClick(languageType);
            }
        }
        #endregion
       

        #endregion


        #region OnFunctionKeyDown

        //检查按下的Function 键是否合法

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {

            #region 如果是按按扭状态

            // While the login button has focus, Enter submits, Tab and Shift+Tab move focus, and
            // every key is reported as handled. In all other states Alt+O submits and Escape
            // closes the form.
            if (LoginButton.Focused)
            {
                if (keyData.Equals(Keys.Return))
                {
                    SubmitLoginButtonClick(LoginButton, null);
                    return true;
                }
                if (keyData.Equals(Keys.Tab)||keyData.ToString().Equals(Keys.Tab.ToString()+", "+Keys.Shift.ToString()))
                {
                    GetKeyDownEvent_TabOrShiftTabOrEnterOrSpace(LoginButton, keyData);
                }
                return true;
            }
            #endregion

            if (keyData.ToString().Equals(Keys.O.ToString()+", "+Keys.Alt.ToString()))
            {
                SubmitLoginButtonClick(LoginButton, null);
                return true;
            }
            if (keyData.Equals(Keys.Escape))
            {
                this.Close();
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }


        #endregion

        #endregion


        #region LoadControls
        /// <summary>
        /// Places each row, sets its docking style from its position among the four row states and
        /// loads it for the current language, then sets texts, fonts and the background.
        /// </summary>
        private void LoadControls()
        {

            LoadRow(RowSquad, RowTypeState.Squad);
            LoadRow(RowOperator, RowTypeState.Operator);
            LoadRow(RowPassword, RowTypeState.Password);
            LoadRow(RowLanguage, RowTypeState.Language);

            LoadDifferentLanguageFontAndContextByLoginLanguage(Language);
        }


        private void LoadRow(RowBaseUserControl row, RowTypeState typestate)
        {
            row.Location = RowLocation.GetRowLocation(typestate);
            // The docking style depends on where typestate sits in the fixed four-state list
            // returned by GetRowTypeStateListByLoginFormStateAndIsAdmin.
            row.DockStopStyle = RowTypeStateExtendStaticSupport.GetDockStopStyleByLoginFormState(typestate, GetRowTypeStateListByLoginFormStateAndIsAdmin(true));
            row.LoadRow(typestate, Language);
        }

        /// <summary>
        /// Repeats LoadRow's placement and docking but only restyles the row, without loading it
        /// again.
        /// </summary>
        private void LoadRowsStyle(RowBaseUserControl row, RowTypeState typestate)
        {
            row.Location = RowLocation.GetRowLocation(typestate);
            row.DockStopStyle = RowTypeStateExtendStaticSupport.GetDockStopStyleByLoginFormState(typestate, GetRowTypeStateListByLoginFormStateAndIsAdmin(true));
            row.LoadRowStyle();
        }

        private List<RowTypeState> GetRowTypeStateListByLoginFormStateAndIsAdmin(bool isAdmin)
        {
            List<RowTypeState> states = new List<RowTypeState>();
            states.Add(RowTypeState.Squad);
            states.Add(RowTypeState.Operator);
            states.Add(RowTypeState.Password);
            states.Add(RowTypeState.Language);
            return states;
        }

        private void LoadDifferentLanguageFontAndContextByLoginLanguage(LanguageType language)
        {
            ResourceManager rm = new ResourceManager(typeof(LoginPage));
            this.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormNewLogin_Text;
          
            string englishAdd = "                ";
            string nootEnglishAddd = "                    ";
            LoginButton.Text = (language.Equals(LanguageType.English) ? englishAdd : nootEnglishAddd) + UFIDA_Retail_ControlPanel.RES_STR_CONTROL_FormNewLogin_btnLogin_Text;
            RowOperator.LoadLanguage();
            RowPassword.LoadLanguage();
            LoginButton.Font = new Font("微软雅黑", 10.5f, FontStyle.Bold);

            CopyRight.Text = ProductInformation.Copyright;
            CopyRight.Font = new Font("微软雅黑", 9);
            // A label lower than its text's line draws nothing under Mono: it is that high.
            CopyRight.Height = TextRenderer.MeasureText(CopyRight.Text, CopyRight.Font).Height;

            //变换行水印
            string watermarkContextSquad = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmLogin_refSquad_ToolTips;
            string watermarkContextOperator = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmLogin_refOperator_ToolTips;
            string watermarkContextPassword = UFIDA_Retail_ControlPanel.RES_STR_INFO_0060;
            RowSquad.SetWatermarkContext(watermarkContextSquad);
            RowOperator.SetWatermarkContext(watermarkContextOperator);
            RowPassword.SetWatermarkContext(watermarkContextPassword);

            //bug，中文，英文，繁体中文的情况，光显示一次有个遮挡，选择水印状态显示正常
            //textBox的text变化了，水印显示和text的长度的一次性无显示问题
            foreach (RowBaseUserControl row in GetWatermarkRows())
            {
                row.SetFont(LanguageTypeExtend.GetFont(language));
                // Only empty rows get the set-and-clear pass; rows holding text keep it unchanged.
                if (string.IsNullOrEmpty(row.GetText()))
                {
                    row.SetText("1");
                    row.SetText(string.Empty);
                }
            }
            LoadBackground();
        }

        private List<RowBaseUserControl> GetWatermarkRows()
        {
            List<RowBaseUserControl> rows = new List<RowBaseUserControl>();
            rows.Add(RowSquad);
            rows.Add(RowOperator);
            rows.Add(RowPassword);
            return rows;
        }

        /// <summary>
        /// Typing in the shift or operator row is tracked so an open list can follow the text.
        /// </summary>
        private void LoadDropDownLookForEvent()
        {
              RowSquad.OnRowNameTextBoxTextChanged += new RowNameTextBoxTextChanged(RowSquad_OnRowNameTextBoxTextChanged);
              RowOperator.OnRowNameTextBoxTextChanged += new RowNameTextBoxTextChanged(RowOperator_OnRowNameTextBoxTextChanged);
        }
        
        /// <summary>
        /// Acts only while a list is open: the list follows the typed text and the operator's data
        /// is reloaded for it.
        /// </summary>
        private void RowOperator_OnRowNameTextBoxTextChanged(object sender, EventArgs e)
        {
            BaseComboBoxRows comboBoxRows = GetCurrentBaseComboBoxRows();
            if (comboBoxRows != null)
            {
                comboBoxRows.RowItemSelected_TextChanged(RowOperator.GetText());
                LoadOperatorInfo();
            }
        }

        /// <summary>
        /// Acts only while a list is open: the list follows the typed text and the shift times are
        /// reloaded for it.
        /// </summary>
        private void RowSquad_OnRowNameTextBoxTextChanged(object sender, EventArgs e)
        {
            BaseComboBoxRows comboBoxRows = GetCurrentBaseComboBoxRows();
            if (comboBoxRows != null)
            {
                comboBoxRows.RowItemSelected_TextChanged(RowSquad.GetText());
                LoadSquadInfo();
            }
        }

       
        #endregion

        private void CloseForm_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Sends an F1 keystroke to the active window; the designer creates the Help picture
        /// hidden.
        /// </summary>
        private void Help_Click(object sender, EventArgs e)
        {
            SendKeys.Send("{F1}");
        }

    }
}
