/*
 * Starts the retail control panel by running a chain of startup checks on the main thread, and
 * opens the main window only after they pass. Main first sets the UI culture, inspects the hotfix
 * setup log and forces the user's registry date and time formats, restarting the process when
 * those formats had to change. It then repeats a loop that reloads AppConfig settings, checks the
 * remote service or the database (repairing a suspect local database when it can), applies server
 * hotfixes and compares the database and program versions, falling back to the configuration
 * wizard and starting over until the versions match. After that it shows the login form, starts
 * background data exchange and runs the main window's message loop. Most helpers read the shared
 * AppConfig.Instance and SysPara state, so each reload of settings in the loop must come before
 * the checks that use them.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Configuration;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.DataExchange;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.PosPrint.Common;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Threading;
using UFIDA.Retail.ControlPanel.Forms;
using UFIDA.Retail.DataExchange.Tools;
using System.Configuration;
using UFIDA.Retail.Components;
using System.Xml;
using System.Xml.Schema;
using System.Data;

namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// Holds the entry point and the static startup checks it calls; the class declares no fields,
    /// and the state it works on lives in AppConfig.Instance and SysPara.
    /// </summary>
    public class Program
    {
        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        private static void Main(string[] args)
        {
            // One try wraps the whole startup, so an exception that escapes any step ends up in a
            // single error box and Main returns. This includes HotFixUpdater.Update on the retry
            // path of CheckHostFix and a malformed reply in CheckAgentUser.
            try
            {
                // Registered first so that exceptions not caught on any thread are at least
                // written to the log; the handler only logs.
                AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
                //设置启动语言
                SetUICultureInfo();

                //安全修补，如果返回false则表示修补失败，退出程序
                if (!CheckHostFix())
                {
                    // The return that follows is what ends Main, because Application.Exit does not
                    // stop the current method.
                    Application.Exit();
                    return;
                }

                // True when at least one registry format value was rewritten. The new formats are
                // applied by starting a fresh copy of the executable and quitting this one. That
                // copy finds the values already set, gets false here and carries on.
                bool bModifySysTimeFormat = CheckSystemDateFormat();
                // The new copy is started with no arguments, so IsRestarting reports false for it.
                if (bModifySysTimeFormat)
                {
                    //重启
                    Process.Start(Application.ExecutablePath);

                    //关闭
                    Application.Exit();

                    return;
                }

                // Declared outside the loop because each pass creates a new loading form, and the
                // form from the pass that breaks out is closed after the loop.
                FrmLoading frmLoadingLocal;
                // The loop is left only through the break when CheckDatabaseVersion succeeds.
                // Every other way out of a pass either returns from Main or, after the wizard is
                // confirmed with OK, starts a fresh pass that reloads settings the wizard may have
                // changed.
                while (true)
                {
                    //显示启动界面
                    Trace.WriteLine("显示加载界面完成。");
                    Trace.WriteLine("正在加载配置信息...");
                    // Settings are reloaded at the top of every pass so the checks below use
                    // whatever the configuration wizard saved in the previous pass.
                    AppConfig.Instance.LoadSettings();
                    Trace.WriteLine("加载配置信息完成。");
                    // Publishes the culture name loaded from the settings as a system parameter,
                    // for code that reads it from SysPara.
                    SysPara.AddSysPara("UICultureName", AppConfig.Instance.UICultureName);

                    Trace.WriteLine("正在显示加载界面...");
                    frmLoadingLocal = new FrmLoading();
                    frmLoadingLocal.Show();
                    // Refresh paints the form at once, since no message loop is running to do it
                    // while the blocking checks below run.
                    frmLoadingLocal.Refresh();

                    bool boolAgentCheck = false;
                    // Only a data service setup is checked here. The server must answer first, and
                    // the agent user is validated only when it does, so an offline server produces
                    // one warning, not two.
                    if (AppConfig.Instance.UseDataService)
                    {
                        //检查服务器是否在线
                        boolAgentCheck = Program.CheckOnline();
                        if (boolAgentCheck)
                        {
                            //检查Agent用户是否正常
                            boolAgentCheck = Program.CheckAgentUser();
                        }
                        if (!boolAgentCheck)
                        {
                            frmLoadingLocal.Hide();
                            FrmConfigurationWizzard frmAgentCheckFailed = new FrmConfigurationWizzard();
                            // OK from the wizard restarts the pass; any other result ends the
                            // program.
                            if (DialogResult.OK == frmAgentCheckFailed.ShowDialog())
                                continue;
                            else
                            {
                                //关闭
                                Application.Exit();
                                //退出主循环
                                return;
                            }
                        }
                    }

                    #region 数据库连接检测

                    // Passed by reference so CheckDataConnection can report the error number of a
                    // failed connection test back to the branch below.
                    int errNumber = 0;
                    try
                    {
                        // A failure to load the application configuration into SysPara is only
                        // logged; the connection test below still runs.
                        SysPara.LoadAppConfig();
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine(ex.Message);
                    }

                    // On failure the code may first try to repair a suspect database, then lets
                    // ChangeDataConnection reattach or reconfigure the connection.
                    if (CheckDataConnection(ref errNumber) == false)
                    {
                        // 如果"连接失败"或者"服务暂无法连接(服务器暂时重命名数据库)"则不检查这些
                        if (errNumber != -1 && errNumber != 4060) 
                        {
                            // The suspect check and the repair run over the master connection
                            // string, with the database named explicitly in the SQL, not over a
                            // connection to the database itself.
                            string connString = AppConfig.Instance.GetMasterConnectionString();
                            string dbName = AppConfig.Instance.DatabaseName;
                            // Up to three rounds. A round in which the database is not suspect
                            // does nothing, and a successful repair shows a message and ends the
                            // program. After a third failed repair the user is asked whether to
                            // quit; any other answer falls through to ChangeDataConnection.
                            for (int i = 0; i < 3; i++)
                            {
                                if (CheckDataSuspect(connString, dbName))
                                {
                                    if (RepairSuspect(connString, dbName))
                                    {
                                        RetailMessageBox.ShowInformation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0044);
                                        Application.Exit();
                                        return;
                                    }
                                    else
                                    {
                                        if (i == 2)
                                        {
                                            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_ControlPanel.RES_STR_INFO_0045) == DialogResult.Yes)
                                            {
                                                Application.Exit();
                                                return;
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // Reached whenever the connection test failed and no repair ended the
                        // program; false means the wizard was cancelled, which ends startup.
                        if (ChangeDataConnection(frmLoadingLocal) == false)
                        {
                            Application.Exit();
                            return;
                        }
                    }

                    #endregion

                    // Runs DoCheckDB on a thread-pool thread while this thread goes on with
                    // SysPara.Initialize; nothing here waits for the worker to finish.
                    BackgroundWorker bgw = new BackgroundWorker();
                    bgw.DoWork += new DoWorkEventHandler(bgw_DoWork);
                    bgw.RunWorkerAsync();

                    Trace.WriteLine("正在初始化系统参数...");
                    SysPara.Initialize();
                    Trace.WriteLine("初始化系统参数完成。");


                    #region 运行安全补丁
                    // Server hotfixes are applied only when the database is not local.
                    if (!AppConfig.Instance.IsLocalDatabase())
                    {
                        //如果Update()不成功循环运行直到成功
                        while (true)
                        {
                            // Update is repeated until it completes without an exception. After
                            // each failure the user sees the error; cancelling the wizard ends the
                            // program, while OK tries Update again.
                            try
                            {
                                HotFixUpdater updater = new HotFixUpdater();
                                updater.Update();
                                break;
                            }
                            catch (Exception ex)
                            {
                                RetailMessageBox.ShowWarningOld(string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0046, ex.Message)); //"服务器端安全补丁不正确，请联系管理员，详细信息：\r\n" + ex.Message
                                FrmConfigurationWizzard configFrm = new FrmConfigurationWizzard();
                                if (DialogResult.OK != configFrm.ShowDialog())
                                {
                                    Application.Exit();
                                    return;
                                }
                            }
                        }
                    }
                    #endregion

                    // Set by CheckDatabaseVersion only when the versions differ; starting at No
                    // keeps a matching version from ever looking like a Yes answer.
                    DialogResult dr = DialogResult.No;
                    //检查数据库版本
                    if (CheckDatabaseVersion(ref dr))
                        break;
                    else if (dr == DialogResult.Yes)
                    {
                        // On Yes, settings are reloaded, the hotfix runs through HotFixHelper and
                        // the program ends without opening; the same three steps follow a Yes in
                        // CheckHostFix.
                        AppConfig.Instance.LoadSettings();
                        SysPara.Initialize();
                        HotFixHelper.RunHotFix();
                        Application.Exit();
                        return;
                    }

                    // Reached on a version mismatch answered with anything but Yes; the wizard's
                    // OK starts the loop again.
                    frmLoadingLocal.Hide();
                    FrmConfigurationWizzard cfrm = new FrmConfigurationWizzard();
                    if (DialogResult.OK != cfrm.ShowDialog())
                    {
                        //关闭
                        Application.Exit();
                        //退出主循环
                        return;
                    }
                }


                #region 
                try
                {
                    //修改newpos.exe的config文件中的endpoint地址
                    StoreWebServiceCreator creator = new StoreWebServiceCreator();
                    // Any failure while creating the endpoint settings is ignored, and startup
                    // continues.
                    creator.CreateForStart();
                }
                catch
                {
                }
                #endregion

                //将POS小票打印配置扔到PosPrintConfig中
                PosPrintConfig.Instance.AddSettings(SysPara.Parameters);

                // The loading form is closed only now, after the database version check has passed
                // and the POS print settings are stored.
                frmLoadingLocal.Close();

                FrmWelcome frmWelcome = new FrmWelcome();
                frmWelcome.Show();

                Form formLogin = null;
                bool boolIsExit = false;

                // IsTouchPanel picks the touch login form or the standard one; either is first
                // asked through IsExit whether startup should stop before it is shown.
                if (SysPara.GetBoolean("IsTouchPanel"))
                {
                    formLogin = new FrmNewLogin();
                    boolIsExit = (formLogin as FrmNewLogin).IsExit();
                }
                else
                {
                    formLogin = new LoginPage();
                    boolIsExit = (formLogin as LoginPage).IsExit();
                }

                // When IsExit is true the form is closed and disposed without being shown, and the
                // short-circuit in the next condition keeps ShowDialog from being called on it.
                if (boolIsExit)
                {
                    formLogin.Close();
                    formLogin.Dispose();
                }
                // The welcome form stays hidden while the login dialog is up and is shown again
                // only after a successful login.
                frmWelcome.Hide();

                if (boolIsExit || formLogin.ShowDialog() != DialogResult.OK)
                {
                    // Closes the on-screen keyboard before quitting, whether the login was refused
                    // or never shown.
                    KeyboardControl.CloseKeyboard();
                    Application.Exit();
                    return;
                }

                // FrontInformationSender is started only without the data service; a failure is
                // logged and does not stop startup.
                if (!AppConfig.Instance.UseDataService)
                {
                    try
                    {
                        FrontInformationSender.Instance.Start();
                    }
                    catch (System.Exception ex)
                    {
                        Logger.WriteLine(ex.Message);
                    }
                }

                // Texts are reapplied after login, before the welcome form is shown again.
                frmWelcome.ApplyUIText();
                frmWelcome.Show();
                frmWelcome.Refresh();

                // Example: started with "/r" and ReLoginAutoUpload false, the DataExchangeRunning
                // setting is left as it was. Any other start, or a restart with ReLoginAutoUpload
                // true, resets it to "0" before StartAutoDataExchange runs.
                bool isRestarting = IsRestarting(args);
                if (!isRestarting || SysPara.GetBoolean("ReLoginAutoUpload"))
                {
                    Tools.UpdateSetting("DataExchangeRunning", "0");
                }

                //后台自动交换服务
                StartAutoDataExchange();

                MainWindow currentMainWindow = new MainWindow();
                // DoEvents lets pending window messages run after the main window is built, while
                // the welcome form is still on screen.
                Application.DoEvents();

                StatusBarManager.ShowStatusText(UFIDA_Retail_ControlPanel.RES_STR_INFO_0055, 0);

                frmWelcome.Close();
                currentMainWindow.Show();
                // Application.Run blocks until the main window closes, so Main ends only then.
                Application.Run(currentMainWindow);
            }
            catch (Exception ex)
            {
                // Any exception from the startup steps above ends the program with this message
                // box.
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Runs before any AppConfig settings are loaded in Main and reads UICultureName straight
        /// from the executable's own appSettings. A missing key keeps the default culture, and an
        /// invalid name throws into the empty catch with the same effect.
        /// </summary>
        private static void SetUICultureInfo()
        {
            try
            {
                System.Configuration.Configuration c = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                KeyValueConfigurationElement keUICultureName = c.AppSettings.Settings["UICultureName"];
                if (keUICultureName != null)
                {
                    // Only the UI culture of the main thread is set; the culture used for
                    // formatting dates and numbers stays as it was.
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo(keUICultureName.Value);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Worker entry point; it runs on the BackgroundWorker's thread, so DoCheckDB's DoEvents
        /// calls and message box happen off the main thread.
        /// </summary>
        private static void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            DoCheckDB();
        }

        /// <summary>
        /// Repairs access only for a local database whose plain check fails. It tries
        /// SQLServerAgent.CheckDB up to three times and calls ReDoMultiUser after each failed
        /// attempt. It stops at the first attempt that succeeds and warns after the third failure.
        /// </summary>
        private static void DoCheckDB()
        {
            //检查数据库
            if (AppConfig.Instance.IsLocalDatabase()) //只有本地数据库才检查
            {
                if (!CheckDB())
                {
                    SQLServerAgent sqlAgent = new SQLServerAgent();
                    for (int i = 0; i < 3; i++)
                    {
                        Application.DoEvents();      //让界面显示，避免假死状态

                        //进行现在方式检查，如果出现异常，调用筛子方式检查
                        try
                        {
                            sqlAgent.CheckDB(Tools.GetMasterConnectionString(), AppConfig.Instance.DatabaseName);
                        }
                        catch (Exception)
                        {
                            try
                            {
                                sqlAgent.ReDoMultiUser(Tools.GetMasterConnectionString(), AppConfig.Instance.DatabaseName);
                            }
                            catch
                            {
                            }
                            if (i == 2)
                            {
                                RetailMessageBox.ShowExclamation(UFIDA_Retail_ControlPanel.RES_STR_INFO_0047);
                            }
                            // continue moves to the next attempt; the break below is reached only
                            // when CheckDB returned without throwing.
                            continue;
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Returns false on any exception from running DBCC CHECKDB over the database's own
        /// connection string; the command's findings are not read, only whether it ran.
        /// </summary>
        private static bool CheckDB()
        {
            try
            {
                string sql = "DBCC CHECKDB";//仅用以访问数据库，以便判断数据库访问是否正常,不需要检查
                SqlAccess.ExecuteNonQuery(AppConfig.Instance.GetConnectionString(), CommandType.Text, sql);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检查SQLServer版本号是否符合要求
        /// </summary>
        /// <returns></returns>
        private static bool CkeckSQLServerVer()
        {
            // Returns false only when the server reports SQL Server 2000 and its product level is
            // something other than SP4; every other version, and any error while querying, gives
            // true. The version text is matched with two spaces before 2000, as in the sample
            // beside the query.
            try
            {
                string connStr = AppConfig.Instance.GetMasterConnectionString();
                //数据库用的是Sql2000的情况
                string dbProductVersionSql = "SELECT @@VERSION";     /*Microsoft SQL Server  2000 - 8.00.760 (Intel X86)*/
                object objProductVersion = SqlAccess.ExecuteScalar(connStr, CommandType.Text, dbProductVersionSql);
                if (objProductVersion.ToString().Contains("Microsoft SQL Server  2000"))
                {
                    string dbVersionNoSql = "SELECT SERVERPROPERTY('productlevel')";
                    object objProductLevel = SqlAccess.ExecuteScalar(connStr, CommandType.Text, dbVersionNoSql);
                    if (objProductLevel.ToString() != "SP4")
                    {
                        return false;
                    }
                }
            }
            catch
            {
            }
            return true;
        }

        /// <summary>
        /// Logs the full text of the exception object, which for an Exception includes its type,
        /// message and stack trace.
        /// </summary>
        static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Logger.WriteLine(e.ExceptionObject.ToString());
        }

        /// <summary>
        /// 检查安全补丁安装状态并且修复
        /// </summary>
        /// <returns>true 表示继续启动程序 false表示退出不启动程序</returns>
        public static bool CheckHostFix()
        {
            // The setup log lives under RootDirectory\User; when it does not exist nothing is
            // checked and the method returns true.
            string serverLogPath = AppConfig.Instance.RootDirectory + @"\User\HotFixSetup.log";
            bool bExit = false;
            bool bRetry = false;
            bool bDataBaseCorrect = false;

            if (File.Exists(serverLogPath))
            {
                using (FileStream fs = new FileStream(serverLogPath, FileMode.Open, FileAccess.Read))
                {
                    // Seeks to seven bytes before the end, or to the start of a shorter file, and
                    // reads one line from there. Example: a log ending in "START\r\n" yields
                    // "START", while a log ending in "\r\nSTART" yields an empty first line and
                    // the dialog is not shown.
                    fs.Seek(Math.Max(-7L, -fs.Length), SeekOrigin.End); //判断最后一行内容
                    using (StreamReader sr = new StreamReader(fs, Encoding.Default))
                    {
                        string line = sr.ReadLine();
                        // The test ignores case: "start" also matches after ToUpper.
                        if (!String.IsNullOrEmpty(line) && line.ToUpper() == "START")
                        {
                            FormCheckHostFix fd = new FormCheckHostFix();
                            fd.StartPosition = FormStartPosition.CenterScreen;
                            // Yes, Retry and any other result map to the three flags below; only
                            // the last one makes the method return false.
                            DialogResult choice = fd.ShowDialog();
                            if (choice == DialogResult.Yes)
                            {
                                bDataBaseCorrect = true;
                            }
                            else if (choice == DialogResult.Retry)
                            {
                                bRetry = true;
                            }
                            else
                            {
                                bExit = true;
                            }
                        }
                    }
                }

                // These steps run after the log file has been closed; each path reloads settings
                // and initializes SysPara before its hotfix step.
                if (bDataBaseCorrect)
                {
                    AppConfig.Instance.LoadSettings();
                    SysPara.Initialize();
                    HotFixHelper.RunHotFix();
                }

                if (bRetry)
                {
                    AppConfig.Instance.LoadSettings();
                    SysPara.Initialize();
                    HotFixUpdater updater = new HotFixUpdater();
                    // Exceptions from Update are not caught here and propagate to the try in Main.
                    updater.Update();
                }

                if (bExit)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// 检查并连接数据库 如果数据库依附失败返回false
        /// </summary>
        /// <returns></returns>
        private static bool CheckDataConnection(ref int errNumber)
        {
            // The test connects to the configured database itself, not master, and errNumber is
            // handed back for Main to choose whether a suspect check is tried.
            string connectionString = AppConfig.Instance.GetConnectionString();

            return SqlAccess.TestDbConnection(connectionString, ref errNumber);
        }

        /// <summary>
        /// 重新配置或依附数据库连接
        /// </summary>
        /// <returns></returns>
        private static bool ChangeDataConnection(FrmLoading loadingForm)
        {
            // With the data service the wizard is always shown. With a local database the existing
            // database files are attached first, and the wizard appears only if that fails. False
            // means the wizard was cancelled; otherwise settings are reloaded so later steps use
            // any new connection.
            if (AppConfig.Instance.UseDataService)
            {
                //远程数据库
                loadingForm.Hide();
                FrmConfigurationWizzard cfrm = new FrmConfigurationWizzard();
                if (DialogResult.OK != cfrm.ShowDialog())
                {
                    return false;
                }
            }
            else
            {
                //POS可脱网 本地有数据
                DatabaseRecover recover = new DatabaseRecover();
                bool result = recover.AttachExistDatabase();
                if (!result)
                {
                    loadingForm.Hide();
                    FrmConfigurationWizzard cfrm = new FrmConfigurationWizzard();
                    if (DialogResult.OK != cfrm.ShowDialog())
                    {
                        return false;
                    }
                }
            }

            AppConfig.Instance.LoadSettings();

            return true;
        }

        /// <summary>
        /// 检查数据库是否变成Suspect
        /// </summary>
        private static bool CheckDataSuspect(string connectionString, string dbName)
        {
            // Returns false for a non-local database, for a NULL status (which DATABASEPROPERTYEX
            // returns for an unknown name) and on any error, which is logged. Returns true only
            // for the status SUSPECT, in any letter case.
            try
            {
                if (!AppConfig.Instance.IsLocalDatabase())
                {
                    return false;
                }
                // Single quotes are doubled so the name fits inside the SQL string literal; for
                // example Shop'1 becomes 'Shop''1'. A null name is formatted as an empty string.
                string sql = string.Format("SELECT DATABASEPROPERTYEX('{0}', 'Status') AS DBStatus", dbName == null ? null : dbName.Replace("'", "''"));
                object objStatus = SqlAccess.ExecuteScalar(connectionString, CommandType.Text, sql);
                if ((objStatus is DBNull) || (objStatus == null))
                {
                    return false;
                }
                string dbStatus = objStatus.ToString().ToUpper();
                if (dbStatus == "SUSPECT")
                {
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 修复Suspect状态的数据库
        /// </summary>
        private static bool RepairSuspect(string connectionString, string dbName)
        {
            // Picks a repair script by server version, splits it into batches and runs them in
            // order. Returns true only when every batch ran, and false when the version query
            // returns no rows or any step throws.
            try
            {
                // A fresh path is generated for the rebuilt log file, see
                // CreateDatabaseLdfFilePath.
                string OldDatabaseLogFilePath = CreateDatabaseLdfFilePath();
                // Two escaped forms are built: a quoted one for use inside string literals, and a
                // bracketed one for identifiers, where a closing bracket is doubled; for example
                // a]b becomes [a]]b].
                string quotedDbName = dbName.Replace("'", "''");
                string bracketedDbName = "[" + dbName.Replace("]", "]]") + "]";
                string quotedLogFilePath = OldDatabaseLogFilePath.Replace("'", "''");
                string clearSql = String.Empty;
                string dbVersion = string.Empty;
                string dbVersionNoSql = "select @@version"; /*Microsoft SQL Server  2000 - 8.00.194 (Intel X86)*/
                DataTable dtDbVer = SqlAccess.ExecuteDataTable(connectionString, dbVersionNoSql);
                if (dtDbVer != null && dtDbVer.Rows.Count > 0)
                {
                    dbVersion = Tools.GetStringColumnValue(dtDbVer.Rows[0][0]);
                    // The substring test chooses between the SQL Server 2000 script, which edits
                    // sysdatabases while updates are temporarily allowed, and the ALTER DATABASE
                    // script used for every other version.
                    if (dbVersion.Contains("Microsoft SQL Server  2000"))
                    {
                        clearSql = string.Format(@"sp_configure 'allow updates',1 RECONFIGURE WITH override
                                                    GO
                                                    UPDATE sysdatabases SET status=32768 WHERE dbid=DB_ID('{0}')
                                                    GO
                                                    DBCC rebuild_log('{0}','{1}')
                                                    GO
                                                    sp_dboption '{0}', 'dbo use only','false'
                                                    GO
                                                    UPDATE sysdatabases SET status=4194320 WHERE name='{0}'
                                                    GO
                                                    sp_configure 'allow updates',0 RECONFIGURE WITH override",
                                                 quotedDbName, quotedLogFilePath);
                    }
                    else
                    {
                        clearSql = string.Format(@"ALTER DATABASE {0} SET EMERGENCY
                                                    GO
                                                    ALTER DATABASE {0} SET single_user WITH ROLLBACK IMMEDIATE
                                                    GO
                                                    ALTER DATABASE {0} Rebuild LOG ON (name=RetailFront_log,filename='{1}')
                                                    GO
                                                    ALTER DATABASE {0} SET multi_user
                                                    GO
                                                    ALTER DATABASE {0} SET ONLINE",
                                                bracketedDbName, quotedLogFilePath);
                    }
                }
                else
                {
                    return false;
                }

                ArrayList strs = new ArrayList();
                // GO is a batch separator understood by client tools, not a T-SQL statement, so
                // the script is split on lines holding only GO, in any case and with surrounding
                // spaces allowed. ExplicitCapture makes the unnamed groups non-capturing, so Split
                // does not add the matched whitespace to the result.
                Regex regex = new Regex(@"^(\s*)go(\s*)$", RegexOptions.IgnoreCase | RegexOptions.Compiled
                | RegexOptions.Multiline | RegexOptions.ExplicitCapture);
                strs.AddRange(regex.Split(clearSql));

                try
                {
                    foreach (string sql in strs)
                    {
                        SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, sql);
                        // Batches run one after another, each in its own ExecuteNonQuery call,
                        // with a 100 ms pause between them.
                        Thread.Sleep(100);
                    }
                }
                catch (Exception e)
                {
                    // With the ALTER DATABASE script, a failed batch can leave the database in
                    // emergency or single-user state, so multi-user access and ONLINE are
                    // requested again, each attempt ignoring its own error.
                    if (!dbVersion.Contains("Microsoft SQL Server  2000"))
                    {
                        try
                        {
                            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, "ALTER DATABASE " + bracketedDbName + " SET multi_user");
                        }
                        catch
                        { }
                        try
                        {
                            SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, "ALTER DATABASE " + bracketedDbName + " SET ONLINE");
                        }
                        catch
                        { }
                    }
                    Logger.WriteLine(e.Message);
                    Logger.WriteLine(e.StackTrace);
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                Logger.WriteLine(e.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// 数据库日志创建之后的保存路径
        /// </summary>
        /// <returns></returns>
        private static string CreateDatabaseLdfFilePath()
        {
            // Builds RootDirectory\DatabaseDirectory\ followed by the database name, the current
            // millisecond and _Log.ldf; for a database named Shop at millisecond 37 the file name
            // is Shop37_Log.ldf. If that file exists, the method calls itself again until the
            // current millisecond gives a name not yet on disk.
            string dbName = AppConfig.Instance.DatabaseName;
            string ldfFullPath = string.Format("{0}\\{1}\\{2}{3}_Log.ldf", AppConfig.Instance.RootDirectory, ApplicationConstraints.DatabaseDirectory, dbName, DateTime.Now.Millisecond);
            if (File.Exists(ldfFullPath))
            {
                ldfFullPath = CreateDatabaseLdfFilePath();
            }
            return ldfFullPath;
        }

        /// <summary>
        /// 检查系统的时间格式
        /// </summary>
        /// <returns></returns>
        private static bool CheckSystemDateFormat()
        {
            // Forces the current user's long date, short date and time formats to fixed patterns
            // and returns true if any of the three had to be written.
            try
            {
                string sKey = @"Control Panel\International";
                RegistryKey rootKey = Registry.CurrentUser;
                // Opened writable. If the key is missing, the null subKey throws on the next call,
                // which lands in the catch, shows a warning and returns false, so startup goes on
                // without a restart.
                RegistryKey subKey = rootKey.OpenSubKey(sKey, true);

                bool modify = false;

                object objLongDate = subKey.GetValue("sLongDate");
                if (objLongDate == null || objLongDate.ToString() != @"yyyy'年'M'月'd'日'")
                {
                    modify = true;
                    subKey.SetValue("sLongDate", @"yyyy'年'M'月'd'日'");
                }

                object objShortDate = subKey.GetValue("sShortDate");
                // Example: a stored short date of yyyy/M/d differs from yyyy-M-d, so it is
                // overwritten and the method returns true.
                if (objShortDate == null || objShortDate.ToString() != @"yyyy-M-d")
                {
                    modify = true;
                    subKey.SetValue("sShortDate", @"yyyy-M-d");
                }

                object objTime = subKey.GetValue("sTimeFormat");
                if (objTime == null || objTime.ToString() != "H:mm:ss")
                {
                    modify = true;
                    subKey.SetValue("sTimeFormat", "H:mm:ss");
                }

                subKey.Close();

                return modify;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0048);
                return false;
            }
        }

        /// <summary>
        /// 是否再次登录
        /// </summary>
        /// <param name="args"></param>
        /// <returns></returns>
        private static bool IsRestarting(string[] args)
        {
            // Only an exact "/r" as the first argument counts; "/R", or "/r" in a later position,
            // does not.
            if (args.Length == 0 || args[0] != "/r")
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 如果数据库依附成功启动线程开始数据交换
        /// </summary>
        private static void StartAutoDataExchange()
        {
            // Starts background data exchange for a local database or an online store; any
            // exception from the task manager is logged and the main window still opens.
            if (SysPara.IsLocalDatabase() || SysPara.IsOnlineStore())      //云商店模式
            {
                try
                {
                    DataExchangeTaskManager.Instance.Start();
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                }
            }
        }

        /// <summary>
        /// 检查服务器是否在线
        /// </summary>
        /// <returns></returns>
        public static bool CheckOnline()
        {
            // Probes the OnlineStore.asmx service under RemoteServer, passing the proxy credential
            // settings, and returns false after a warning when the service cannot be reached.
            bool boo = true;

            #region 测试中间库连接
            string testUrl = string.Format("{0}/DataExchangeWsNew/OnlineStore.asmx", AppConfig.Instance.RemoteServer);
            if (!Tools.TestWebConnnection(testUrl, AppConfig.Instance.NetworkCredentialEnabled, AppConfig.Instance.NetworkCredentialUserName, AppConfig.Instance.NetworkCredentialPassword, AppConfig.Instance.NetworkCredentialDomain))
            {
                boo = false;
                string s = string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0049, AppConfig.Instance.RemoteServer); //无法与远程服务器 {0} 建立连接。请与管理员联系，或配置正确的服务器地址。
                RetailMessageBox.ShowWarningOld(s);
            }
            #endregion

            return boo;
        }

        /// <summary>
        /// 检查Agent用户是否正常
        /// </summary>
        /// <returns></returns>
        public static bool CheckAgentUser()
        {
            // Fills an Agent from AppConfig, with proxy fields only when network credentials are
            // enabled, and asks the server to validate the user id and registration key.
            bool boo = false;
            Agent agent = new Agent();
            agent.RemoteHost = AppConfig.Instance.RemoteServer;
            agent.RegKey = AppConfig.Instance.RegKey;
            agent.ID = AppConfig.Instance.UserId;
            agent.UICultureName = AppConfig.Instance.UICultureName;
            if (AppConfig.Instance.NetworkCredentialEnabled)
            {
                agent.EnableProxy = AppConfig.Instance.NetworkCredentialEnabled;
                agent.ProxyDomain = AppConfig.Instance.NetworkCredentialDomain;
                agent.ProxyUser = AppConfig.Instance.NetworkCredentialUserName;
                agent.ProxyPwd = AppConfig.Instance.NetworkCredentialPassword;
            }

            #region 验证Agent用户是否正常
            string xmlVlidate = agent.ValidateUser(agent.ID, agent.RegKey, true);

            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlVlidate);
            // The reply must be XML whose root carries pass and desc attributes; a reply that does
            // not parse, or lacks either attribute, throws out of this method. A pass value of "1"
            // means valid; any other value shows desc as the warning.
            string xmlPass = doc.DocumentElement.Attributes["pass"].Value;
            string desc = doc.DocumentElement.Attributes["desc"].Value;
            if (xmlPass == "1")
            {
                boo = true;
            }
            else
            {
                RetailMessageBox.ShowWarningOld(desc);  //desc已经带有提示信息，我看了Agent/ValidateUser里面返回的内容
            }
            #endregion
            return boo;
        }

        /// <summary>
        /// Compares the InnerVersion row of the Setting table, read over the SysConn connection,
        /// with ProductInformation.InnerVersion. An exact match returns true without touching
        /// drSelect; otherwise the user is asked and the answer is stored in drSelect.
        /// </summary>
        public static bool CheckDatabaseVersion(ref DialogResult drSelect)
        {
            string dbVersion = "未知";
            string connectionString;
            string strSelect;
            try
            {
                //读数据库版本  
                connectionString = Tools.GetStringSysPara("SysConn");
                strSelect = "SELECT fchrValue From Setting WHERE fchrCode='InnerVersion'";
                // If the query fails or returns null, ToString throws, the error is logged, and
                // dbVersion keeps its initial text, which then appears in the question below.
                dbVersion = SqlAccess.ExecuteScalar(connectionString, CommandType.Text, strSelect).ToString();
            }
            catch (Exception ex)
            {
                Logger.WriteLine("读取数据库版本失败：" + ex.Message.ToString());
            }
            string theVersion = ProductInformation.InnerVersion;
            if (dbVersion == theVersion)
                return true;
            string strSelectMsg = string.Format(UFIDA_Retail_ControlPanel.RES_STR_INFO_0050, dbVersion, theVersion);  //"数据库已更新为版本 {0}，程序版本为 {1}。是否继续安装程序？\n（若继续安装，可能与新数据库不兼容。）"
            drSelect = RetailMessageBox.ShowQuestion(strSelectMsg);
            return false;
        }


        private static bool CheckConsoleNewHotFix()
        {
            string connectionString;
            connectionString = Tools.GetStringSysPara("SysConn");
            bool isToUpdate = false;
            string strSelect = string.Empty;
            string[] localHotFixList = Tools.GetHotFixList();
            if (localHotFixList != null && localHotFixList.Length > 0)
            {
                // Builds a NOT IN list of local hotfix versions with quotes doubled; for
                // {"1.0","2'a"} the clause becomes NOT IN('1.0','2''a'). A null or empty local
                // list selects every hotfix marked fbitUpdate=1.
                strSelect = string.Format("SELECT fchrHotFixName FROM HotFixList WHERE fbitUpdate=1 AND fchrVersion NOT IN('{0}')", string.Join("','", Array.ConvertAll(localHotFixList, s => s == null ? s : s.Replace("'", "''"))));
            }
            else
            {
                strSelect = "SELECT fchrHotFixName FROM HotFixList WHERE fbitUpdate=1";
            }
            IDataReader dr = null;
            try
            {
                dr = SqlAccess.ExecuteReader(connectionString, CommandType.Text, strSelect);
                // Returns true only when the query yields no row, after showing the warning; a
                // found row, or an exception (which is logged), gives false.
                if (!dr.Read())
                {
                    RetailMessageBox.ShowWarningOld(UFIDA_Retail_ControlPanel.RES_STR_INFO_0051); //"update：当前程序不是数据库对应的最新安全补丁，请下载最新的安装程序！"
                    return true;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
            finally
            {
                // The reader is closed on every path, including the early return.
                if (dr != null)
                {
                    dr.Close();
                }
            }
            return isToUpdate;
        }
    }
}
