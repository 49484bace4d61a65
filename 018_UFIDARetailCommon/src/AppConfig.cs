/*
 * Holds the retail client's settings as one shared object and moves them between memory and the
 * application's appSettings configuration file. LoadSettings opens a configuration and keeps it in
 * a field. It then runs section loaders, which read typed values through GetStringSetting,
 * GetBooleanSetting and GetIntergerSetting and fall back to defaults when a key is absent.
 * SaveSettings opens the executable's configuration again, writes each section back through
 * AddOrEditSetting, and saves. Several getters are computed from other settings: the server URL,
 * the update server, paths under InstallDir, and connection strings built by Tools.
 * LoadDataServiceSetting also pushes values into the static SqlAccess, so the order of loading
 * matters.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.ComponentModel;
using System.Configuration;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Services.Client;

namespace UFIDA.Retail.Common
{
	/// <summary>
	/// A single shared instance, reached through Instance, since the constructor is private; every
	/// load and save works on the fields of that instance.
	/// </summary>
	[Serializable()]
    public sealed class AppConfig
    {
        private string Const_AppSystemName { get { return UFIDA_Retail_Common.RES_STR_INFO_0010; } }//"零售助手";
        private bool m_bConsole = true;
        private DateTime m_dtLastLogin;
        private string m_strOnlyCode = string.Empty;
        private string m_strStoreName = string.Empty;
        //安装目录
        private string m_strInstallDir;
        //用户姓名
        private string m_strUserName;
        //公司名称
        private string m_strCompanyName;
        //服务器
        private string _dataServer;
        //数据库用户名
        private string m_strDataUser;
        //数据库密码
        private string m_strDataPwd;
        //数据库名
        private string m_strDataBase;
        //是否是win验证
        private bool m_bSSPI = false;
        /// <summary>
        /// Set only by the ConsoleServer setter and never cleared in this class. LoadSettings
        /// always assigns ConsoleServer, so AppSettingsModified reads true after any load that gets
        /// past that line, whether or not the value changed.
        /// </summary>
        private bool _bModified = false;
        //用户ID
        private string m_strUserId;
        //注册码
        private string m_strReg;
        //报表打印机
        private string m_strReportPrinter;
        //小票机打印机
        private string m_strPOSPrinter;
        //记住密码
        private bool isRememberMe = false;
        //将导购员登录信息存到本地文件
        private string strLastOperatorID = "";
        private string strLastOperatorCode = "";
        private string strLastOperatorName = "";
        //前台配置,C前台，R后台
        private string fchrProMode = "";

        /// <summary>
        /// Private so that the only way to get an object is through the static Instance property.
        /// </summary>
        private AppConfig()
        {
        }

        public string LastOperatorID
        {
            get { return strLastOperatorID; }
            set { strLastOperatorID = value; }
        }
        public string LastOperatorCode
        {
            get { return strLastOperatorCode; }
            set { strLastOperatorCode = value; }
        }
        public string LastOperatorName
        {
            get { return strLastOperatorName; }
            set { strLastOperatorName = value; }
        }
        public bool RememberMe
        {
            get { return isRememberMe; }
            set { isRememberMe = value; }
        }
        public string ProMode
        {
            get { return fchrProMode; }
            set { fchrProMode = value; }
        }

        //软件名称
        [Category("常规")]
        public string AppName
        {
            get { return Const_AppSystemName; }
        }

        //是否启用连锁店功能
        [DefaultValue(false)]
        [Category("常规")]
        public bool IsConsole
        {
            get
            {
                return m_bConsole;
            }
            set
            {
                m_bConsole = value;
            }
        }
        //注册码或UserId是否存在
        public bool IsRegistered
        {
            // Checks UserId only, not RegKey: a UserId made of spaces counts as unregistered,
            // while any non-blank text counts as registered.
            get
            {
                return (UserId != null && UserId.Trim() != "");
            }
        }
        //上次登录时间,暂时不用
        [Category("常规")]
        public DateTime LastLogin
        {
            get
            {
                return m_dtLastLogin;
            }
            set
            {
                m_dtLastLogin = value;
            }
        }
        //安装目录
        [Category("常规")]
        public string InstallDir
        {
            get
            {
                // When nothing was set, or the value is empty, falls back to the parent of the
                // executable's folder. For example, a startup path of X\bin gives X. An explicitly
                // set value is returned unchanged.
                if (m_strInstallDir == null || m_strInstallDir.Length <= 0)
                {
                    DirectoryInfo di = new DirectoryInfo(Application.StartupPath);
                    return di.Parent.FullName;
                }
                return m_strInstallDir;
            }
            set
            {
                m_strInstallDir = value;
            }
        }

        //用户名称
        [Category("常规")]
        public string UserName
        {
            get
            {
                return m_strUserName;
            }
            set
            {
                m_strUserName = value;
            }
        }
        //公司或单位名称
        [Category("常规")]
        public string CompanyName
        {
            get
            {
                return m_strCompanyName;
            }
            set
            {
                m_strCompanyName = value;
            }
        }

        //远程访问配置服务WEB器地址 
        [Category("CDXS")]
        public string RemoteServer
        {
            get
            {
                return string.Format("http://{0}:{1}", WebServerAddress, WebServerPort);
            }
        }
        //连锁店通信服务器
        [Category("CDXS")]
        public string ConsoleServer
        {
            get { return m_strConsoleServer; }
            // This is the only setter that marks the configuration as modified; the other
            // properties just store their value.
            set
            {
                m_strConsoleServer = value;
                this._bModified = true;
            }
        }
       
        //用户ID
        [Category("CDXS")]
        public string UserId
        {
            get
            {
                return m_strUserId;
            }
            set
            {
                m_strUserId = value;
            }
        }
        //序列号
        [Category("CDXS")]
        public string RegKey
        {
            get
            {
                return m_strReg;
            }
            set
            {
                m_strReg = value;
            }
        }
        /// <summary>
        /// 注册号
        /// </summary>
        [Category("CDXS")]
        public string OnlyCode
        {
            get
            {
                return m_strOnlyCode;
            }
            set
            {
                m_strOnlyCode = value;
            }
        }
        /// <summary>
        /// 店铺名称
        /// </summary>
        [Category("CDXS")]
        public string StoreName
        {
            get
            {
                return m_strStoreName;
            }
            set
            {
                m_strStoreName = value;
            }
        }
        //报表打印机
        [Category("打印机")]
        public string ReportPrinter
        {
            get
            {
                return m_strReportPrinter;
            }
            set
            {
                m_strReportPrinter = value;
            }
        }
        //小票机
        [Category("打印机")]
        public string POSPrinter
        {
            get
            {
                return m_strPOSPrinter;
            }
            set
            {
                m_strPOSPrinter = value;
            }
        }
        //小票机名称
        [Category("打印机")]
        public string MultiPOSPrinters
        {
            get
            {
                return m_strMultiPOSPrinters;
            }
            set
            {
                m_strMultiPOSPrinters = value;
            }
        }      
        //连锁店配置文件是否被修改
        [Category("AppSettings")]
        public bool AppSettingsModified
        {
            get
            {
                return this._bModified;
            }
        }
        //数据库服务器
        [Category("数据库")]
        public string DatabaseServer
        {
            get
            {
                return _dataServer;
            }
            set
            {
                _dataServer = value;
            }
        }
        //数据库名称
        [Category("数据库")]
        public string DatabaseName
        {
            get
            {
                return this.m_strDataBase;
            }
            set
            {
                this.m_strDataBase = value;
            }
        }
        //是否使用Windows集成验证
        [Category("数据库")]
        public bool SSPIEnabled
        {
            get { return m_bSSPI; }
            set { m_bSSPI = value; }
        }
        //数据库用户名
        [Category("数据库")]
        public string DatabaseUserName
        {
            get
            {
                return this.m_strDataUser;
            }
            set
            {
                this.m_strDataUser = value;
            }
        }
        //数据库密码
        [Category("数据库")]
        public string DatabasePassowrd
        {
            get
            {
                return this.m_strDataPwd;
            }
            set
            {
                m_strDataPwd = value;
            }
        }
        //是否使用HTTP认证
        [Category("代理验证")]
        public bool NetworkCredentialEnabled
        {
            get
            {
                return _networkCredentialEnabled;
            }
            set
            {
                _networkCredentialEnabled = value;
            }
        }
        //是否启动数据交换定时器
        [Category("数据交换")]
        public bool AutoConnectEnabled
        {
            get
            {
                return _autoConnectEnabled;
            }
            set
            {
                _autoConnectEnabled = value;
            }
        }
        //NTLM认证用户名
        public string NetworkCredentialUserName
        {
            get
            {
                return _networkCredentialUserName;
            }
            set
            {
                _networkCredentialUserName = value;
            }
        }
        //NTLM认证密码
        public string NetworkCredentialPassword
        {
            get
            {
                return _networkCredentialPassword;
            }
            set
            {
                _networkCredentialPassword = value;
            }
        }
        //NTLM认证域名
        public string NetworkCredentialDomain
        {
            get
            {
                return _networkCredentialDomain;
            }
            set
            {
                _networkCredentialDomain = value;
            }
        }
        //是否启用自动更新
        [DefaultValue(false)]
        public bool AutoUpdateEnabled
        {
            get
            {
                return _autoUpdateEnabled;
            }
            set
            {
                _autoUpdateEnabled = value;
            }
        }
        public bool UseWebServerForUpdate
        {
            get
            {
                return _useWebServerForUpdate;
            }
            set
            {
                _useWebServerForUpdate = value;
            }
        }
        public bool UseDataService
        {
            get
            {
                return _useDataService;
            }
            set
            {
                _useDataService = value;
            }
        }
        //自动更新服务器名称
        [Category("自动更新")]
        public string UpdateServerAddress
        {
            get
            {
                // When UseWebServerForUpdate is true, the web server address is returned and the
                // stored _updateServerAddress is ignored, although the setter still stores it.
                if (UseWebServerForUpdate)
                {
                    return WebServerAddress;
                }
                else
                {
                    return _updateServerAddress;
                }
            }
            set
            {
                _updateServerAddress = value;
            }
        }
        //自动更新服务器端口
        public int UpdateServerPort
        {
            get
            {
                // Same switch as UpdateServerAddress. LoadServerSettings reads this getter to
                // supply the default for updateServerPort, so the fallback is the web server port
                // when the flag is true, and otherwise the current _updateServerPort, which starts
                // at 80.
                if (UseWebServerForUpdate)
                {
                    return WebServerPort;
                }
                else
                {
                    return _updateServerPort;
                }
            }
            set
            {
                _updateServerPort = value;
            }
        }
        //网站服务器名称
        public string WebServerAddress
        {
            get
            {
                return _webServerAddress;
            }
            set
            {
                _webServerAddress = value;
            }
        }
        //网站服务器端口
        public int WebServerPort
        {
            get
            {
                return _webServerPort;
            }
            set
            {
                _webServerPort = value;
            }
        }
        //Web服务器端口
        public int WebSitePort
        {
            get
            {
                // WebSitePort and DataPort both read the same field as WebServerPort, so all three
                // always agree.
                return _webServerPort;
            }
        }
        //Data服务器端口
        public int DataPort
        {
            get
            {
                return _webServerPort;
            }
        }
        //当前路径
        public string RootDirectory
        {
            get
            {
                // Unlike InstallDir, this always uses the parent of the startup folder and ignores
                // any InstallDir value that was set.
                DirectoryInfo di = new DirectoryInfo(Application.StartupPath);
                return di.Parent.FullName;
            }
        }
        //补丁文件列表
        public string[] HotFixes
        {
            get
            {
                return _hotFixes;
            }
            set
            {
                _hotFixes = value;
            }
        }
        //备份数据库连接超时 
        public int BackupConnectionTimeout
        {
            get
            {
                return backupConnectionTimeout;
            }
            set
            {
                backupConnectionTimeout = value;
            }
        }
        public string BaseTableConfigFilePath
        {
            get
            {
                // Relative to InstallDir, so it follows an explicitly set install directory.
                return Path.Combine(this.InstallDir, ApplicationConstraints.BaseTableConfigFilePath);
            }
        }

        public string FileDateTime
        {
            get
            {
                return fileDateTime;
            }
            set { fileDateTime = value; }
        }

        public string TemplateDateTime
        {
            get
            {
                return templateDateTime;
            }
            set { templateDateTime = value; }
        }

        public string LastFileUpdateTime
        {
            get
            {
                // Read-only alias of FileDateTime; LastTemplateUpdateTime below does the same for
                // TemplateDateTime.
                return FileDateTime;
            }
        }
        public string LastTemplateUpdateTime
        {
            get
            {
                return TemplateDateTime;
            }
        }
        public string DatabaseServerName
        {
            get
            {
                // Keeps only the part before the first backslash or slash, e.g. .\SQLEXPRESS gives
                // . and host/inst gives host. DatabaseServer must be non-null here, or Split
                // throws.
                string s = DatabaseServer;
                string[] ss = s.Split('\\', '/');//避免服务器无效的字符“/”
                return ss[0];
            }
        }
        //输出盘点单时显示为0的数据
        public bool ShowZeroQuantityDataForPD
        {
            get
            {
                return showZeroQuantityDataForPD;
            }
            set
            {
                showZeroQuantityDataForPD = value;
            }
        }
        //输出盘点调整单时显示为0的数据
        public bool ShowZeroQuantityDataForPDR
        {
            get
            {
                return showZeroQuantityDataForPDR;
            }
            set
            {
                showZeroQuantityDataForPDR = value;
            }
        }
        //输出串号汇总表时严格管理串号数据
        public bool ShowSerialStrictManage
        {
            get
            {
                return showSerialStrictManage;
            }
            set
            {
                showSerialStrictManage = value;
            }
        }
        //输出盘点调整单时显示为0的数据
        public bool ShowZeroQuantityDataForPZR
        {
            get
            {
                return showZeroQuantityDataForPZR;
            }
            set
            {
                showZeroQuantityDataForPZR = value;
            }
        }
        //更新服务器配置
        private bool _autoUpdateEnabled = false; //是否自动更新
        private bool _useWebServerForUpdate; //使用WEB服务做自动更新
        private bool _useDataService;             //是否通过DataService访问云端数据库
        private string _updateServerAddress; //自动更新服务器名称
        /// <summary>
        /// Starting value that UpdateServerPort falls back to when UseWebServerForUpdate is false
        /// and no updateServerPort key exists.
        /// </summary>
        private int _updateServerPort = 80; //自动更新服务器端口

        //网站服务器配置
        private string _webServerAddress; //网站服务器名称
        private int _webServerPort;               //网站服务器端口

        //数据访问配置
        private bool _autoConnectEnabled = false;         //是否启动数据交换定时器
        private string m_strConsoleServer = string.Empty;        //连锁店通信服务器

        //网络代理验证配置
        private bool _networkCredentialEnabled = false;   //是否使用HTTP认证
        private string _networkCredentialUserName; //NTLM认证用户名
        private string _networkCredentialPassword; //NTLM认证密码
        private string _networkCredentialDomain;   //NTLM认证域名

        //备份和还原数据库
        private int backupConnectionTimeout = 600;

        //可用补丁文件列表
        private string[] _hotFixes;

        //配置维护时间
        private string fileDateTime;

        private string templateDateTime;

        private bool showZeroQuantityDataForPD;//输出盘点单时显示为0的数据

        private bool showZeroQuantityDataForPDR;//输出盘点调整单时显示为0的数据

        private bool showSerialStrictManage;//输出串号汇总表时严格管理串号数据

        private bool showZeroQuantityDataForPZR;//输出盘点调整单时显示为0的数据

        /// <summary>
        /// Created lazily by Instance on first access, then reused for the life of the process.
        /// </summary>
        private static AppConfig _instance;

        //注册文件配置对象
        private System.Configuration.Configuration configuration;

        #region 静态属性
        //升级日志文件的路径
        public string UpgradeLogFilePath
        {
            get
            {
                // Goes through Instance rather than this. With a private constructor both name the
                // same object, so the path is InstallDir combined with the constant relative path.
                return Path.Combine(Instance.InstallDir, ApplicationConstraints.UpgradeLogFilePath);
            }
        }


        //升级脚本程序存放目录
        public string UpgradeScriptFilePath
        {
            get
            {
                return Path.Combine(Instance.InstallDir, ApplicationConstraints.UpgradeScriptFilePath);
            }
        }

        //升级脚本日志文件存放目录
        public string UpgradeSQLFilePath
        {
            get
            {
                return Path.Combine(Instance.InstallDir, ApplicationConstraints.UpdateSQLFilePath);
            }
        }

        public static AppConfig Instance
        {
            get
            {
                // Creates the object on first read, with no locking, and returns the same object
                // afterwards.
                if (_instance == null)
                {
                    _instance = new AppConfig();
                }
                return _instance;
            }
        }
        #endregion
        #region 加载配置
        public bool LoadSettings()
        {
            // Keeps the executable's configuration in the field, which the private overload
            // assigns again. A later LoadCultureConfiguration therefore reuses it instead of
            // reopening the file.
            configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            return LoadSettings(configuration);
        }
        public bool LoadSettings(string configFilePath)
        {
            // Loads from an arbitrary file path through a file map. The configuration field then
            // points at that file, but SaveSettings still writes to the executable's own
            // configuration file.
            ExeConfigurationFileMap map = new ExeConfigurationFileMap();
            map.ExeConfigFilename = configFilePath;
            System.Configuration.Configuration configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            return LoadSettings(configuration);
        }
        private bool LoadSettings(System.Configuration.Configuration frontConfiguration)
        {
            try
            {
                // Must be assigned before any Get*Setting call, because those helpers read this
                // field and would fail on null.
                configuration = frontConfiguration;

                // Null when the key is absent, unlike most other strings, which default to empty.
                // Going through the property setter also raises the modified flag.
                ConsoleServer = GetStringSetting("consoleServer", null);

                // Order matters: LoadDataServiceSetting reads UserId, set by the registration
                // loader, and WebServerAddress and WebServerPort, set by the server loader, so
                // both must run before it.
                LoadRegistrationSettings();
                LoadDatabaseSettings();
                LoadServerSettings();
                LoadPrintSettings();
                LoadDataServiceSetting();
                LoadRememberMe();
                LoadShowZeroQuantityData();
                LoadUICultureName();

                FileInfo fInfo = new FileInfo(Application.ExecutablePath);
                // These two values use fixed default timestamps when the keys are absent. They are
                // read here but are not written by SaveSettings.
                FileDateTime = GetStringSetting("fileDateTime", "2010-06-30 00:00:00");
                TemplateDateTime = GetStringSetting("templateDateTime", "2010-06-30 00:00:00");

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from a loader stops loading and returns false. Values set before
                // the failure stay in place and the rest keep their previous or field defaults.
                Logger.WriteLine(ex.Message);
                return false;
            }
        }
        public void LoadDataServiceSetting()
        {
            // Copies the flag into the static SqlAccess. Each call builds a new DataServiceClient
            // for the current UserId, whose service URL is formed from the web server address and
            // port, so these must already be loaded.
            UseDataService = this.GetBooleanSetting("useDataService", false);
            SqlAccess.UseDataService = UseDataService;
            SqlAccess.DataServiceClient = new DataServiceClient(this.UserId);
            SqlAccess.DataServiceClient.ServiceUrl = string.Format("http://{0}:{1}/DataExchangeWsNew/OnlineStore.asmx", AppConfig.Instance.WebServerAddress, AppConfig.Instance.WebServerPort);
        }


        private void LoadPrintSettings()
        {
            // Missing printer keys become empty strings, not null.
            ReportPrinter = GetStringSetting("reportPrinter", "");
            POSPrinter = GetStringSetting("POSPrinter", "");
            MultiPOSPrinters = GetStringSetting("MultiPOSPrinters", "");
        }
        private void LoadRememberMe()
        {
            // Only the operator name and the remember flag are persisted; LastOperatorID and
            // LastOperatorCode live in memory only.
            LastOperatorName = GetStringSetting("lastOperatorName", "");
            RememberMe = GetBooleanSetting("rememberMe", false);
        }
        public void LoadShowZeroQuantityData()
        {
            // All four flags default to true when their keys are absent or unparsable. Saving them
            // goes through SaveShowZeroQuantityData rather than the configuration file.
            ShowZeroQuantityDataForPD = GetBooleanSetting("showZeroQuantityDataForPD", true);
            ShowZeroQuantityDataForPDR = GetBooleanSetting("showZeroQuantityDataForPDR", true);
            ShowZeroQuantityDataForPZR = GetBooleanSetting("showZeroQuantityDataForPZR", true);
            ShowSerialStrictManage = GetBooleanSetting("showSerialStrictManage", true);
        }
        public void LoadUICultureName()
        {
            // Defaults to the same culture code that SupporttingCultures returns when no cultures
            // are configured.
            UICultureName = GetStringSetting("UICultureName", "zh-CN");
        }
        /// <summary>
        /// 获取布尔型 类型
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        private bool GetBooleanSetting(string key, bool defaultValue)
        {
            // Falls back to the default when the key is absent. Otherwise the value is parsed, and
            // unparsable text also yields the default.
            if (configuration.AppSettings.Settings[key] == null)
            {
                return defaultValue;
            }
            try
            {
                // Convert.ToBoolean on a string accepts True or False in any letter case, with
                // surrounding spaces. Text such as yes or 1 throws FormatException, which the
                // catch turns into the default.
                return Convert.ToBoolean(configuration.AppSettings.Settings[key].Value);
            }
            catch
            {
                return defaultValue;
            }
        }
        /// <summary>
        /// 获取字符串 类型
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        private string GetStringSetting(string key, string defaultValue)
        {
            // Unlike the Boolean and integer readers, a present key is returned as is, even when
            // its value is empty; the default applies only when the key is missing.
            if (configuration.AppSettings.Settings[key] == null)
            {
                return defaultValue;
            }
            return configuration.AppSettings.Settings[key].Value;
        }
        /// <summary>
        /// 获取整型数字类型
        /// </summary>
        /// <param name="key"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        private int GetIntergerSetting(string key, int defaultValue)
        {
            if (configuration.AppSettings.Settings[key] == null)
            {
                return defaultValue;
            }
            try
            {
                // Convert.ToInt32 turns 8080 into 8080. Non-numeric text, or a number beyond the
                // Int32 range, throws and is turned into the default by the catch.
                return Convert.ToInt32(configuration.AppSettings.Settings[key].Value);
            }
            catch
            {
                return defaultValue;
            }
        }
        //加载注册信息
        private void LoadRegistrationSettings()
        {
            // Every registration value defaults to an empty string, so IsRegistered is false until
            // registerUserID holds non-blank text.
            UserName = GetStringSetting("userName", "");
            CompanyName = GetStringSetting("companyName", "");

            UserId = GetStringSetting("registerUserID", "");
            RegKey = GetStringSetting("registerKey", "");

            OnlyCode = GetStringSetting("onlyCode", string.Empty);
            StoreName = GetStringSetting("storeName", string.Empty);
        }
        //加载服务器配置信息
        private void LoadServerSettings()
        {
            WebServerAddress = GetStringSetting("webServerAddress", ApplicationConstraints.DefaultServerAddress);
            // The address and port defaults come from ApplicationConstraints and are used when the
            // keys are missing. The port also falls back to its default when the text is not a
            // valid integer.
            WebServerPort = GetIntergerSetting("webServerPort", ApplicationConstraints.DefaultServerPort);
            //
            NetworkCredentialEnabled = GetBooleanSetting("networkCredentialEnabled", false);
            NetworkCredentialUserName = GetStringSetting("networkCredentialUserName", "");
            // The stored value is passed through Encryptor.Decrypt; SaveServerConfiguration
            // applies Encryptor.Encrypt on the way back out.
            NetworkCredentialPassword = Encryptor.Decrypt(GetStringSetting("networkCredentialPassword", ""));
            NetworkCredentialDomain = GetStringSetting("networkCredentialDomain", "");
            //
            AutoConnectEnabled = GetBooleanSetting("autoConnectEnabled", false);
            //
            UseWebServerForUpdate = GetBooleanSetting("useWebServerForUpdate", true);
            //
            UpdateServerAddress = GetStringSetting("updateServerAddress", WebServerAddress);
            // UseWebServerForUpdate is loaded before both update values. When it is true, the
            // getters used as defaults here return the web server values, so a missing key takes
            // those.
            UpdateServerPort = GetIntergerSetting("updateServerPort", UpdateServerPort);
        }

        private void LoadDatabaseSettings()
        {
            // Missing keys mean Windows authentication against the server named by a single dot.
            SSPIEnabled = GetBooleanSetting("SSPI", true);
            DatabaseServer = GetStringSetting("databaseServer", ".");
            DatabaseName = GetStringSetting("databaseName", ApplicationConstraints.DefaultDatabaseName);
            DatabaseUserName = GetStringSetting("databaseUserName", "");
            // The key name keeps the same spelling as the property, and SaveDatabaseConfiguration
            // writes it under that spelling too, so changing one without the other would break the
            // round trip.
            DatabasePassowrd = Encryptor.Decrypt(GetStringSetting("databasePassowrd", ""));
            // The field's starting value of 600 is replaced here by the ApplicationConstraints
            // default when the key is absent or not a valid integer.
            BackupConnectionTimeout = GetIntergerSetting("backupConnectionTimeout", ApplicationConstraints.DefaultBackupConnectionTimeout);
        }
        #endregion 加载配置
        #region 保存配置
        /// <summary>
        /// 保存配置信息
        /// </summary>
        /// <returns></returns>
        public bool SaveSettings()
        {
            try
            {
                // Always reopens the executable's configuration instead of using the field, so
                // values loaded from a mapped file are saved into the executable's file.
                System.Configuration.Configuration configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                KeyValueConfigurationCollection settings = configuration.AppSettings.Settings;

                // consoleServer, the show-zero flags and the two time stamps are read by
                // LoadSettings but not written by any of these section writers.
                SaveDatabaseConfiguration(settings);
                SaveServerConfiguration(settings);
                SaveRegistrationConfiguration(settings);
                SavePrintConfiguration(settings);

                SaveRememberMe(settings);
                SaveUICultureName(settings);

                //先将只读清除掉,然后进行保存操作
                if (File.Exists(configuration.FilePath))
                {
                    // A read-only file would make Save throw. Setting Normal replaces every
                    // attribute on the file, not only the read-only bit.
                    if ((File.GetAttributes(configuration.FilePath) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                    {
                        File.SetAttributes(configuration.FilePath, FileAttributes.Normal);
                    }
                }

                // Unchanged settings are written as well, because every section writer assigns
                // every key, adding any that are missing.
                configuration.Save();
                return true;
            }
            catch (Exception ex)
            {
                // Errors are logged and reported as false; the in-memory values are kept either
                // way.
                Logger.WriteLine("UFIDA.Retail.Common.AppConfig.SaveSettings:" + ex.Message);
                return false;
            }
        }
        private void SavePrintConfiguration(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("reportPrinter", ReportPrinter, settings);
            AddOrEditSetting("POSPrinter", POSPrinter, settings);
            AddOrEditSetting("MultiPOSPrinters", MultiPOSPrinters, settings);
        }

        private void SaveRegistrationConfiguration(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("userName", UserName, settings);
            AddOrEditSetting("companyName", CompanyName, settings);
            AddOrEditSetting("registerUserID", UserId, settings);
            AddOrEditSetting("registerKey", RegKey, settings);
            AddOrEditSetting("onlyCode", OnlyCode, settings);
            AddOrEditSetting("storeName", StoreName, settings);
        }

        private void SaveServerConfiguration(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("webServerAddress", WebServerAddress, settings);
            AddOrEditSetting("webServerPort", WebServerPort.ToString(), settings);
            AddOrEditSetting("networkCredentialEnabled", NetworkCredentialEnabled.ToString(), settings);
            AddOrEditSetting("networkCredentialUserName", NetworkCredentialUserName, settings);
            // The in-memory password is plain text; it is encrypted just before it is written,
            // matching the Decrypt call in LoadServerSettings.
            AddOrEditSetting("networkCredentialPassword", Encryptor.Encrypt(NetworkCredentialPassword), settings);
            AddOrEditSetting("networkCredentialDomain", NetworkCredentialDomain, settings);
            AddOrEditSetting("autoConnectEnabled", AutoConnectEnabled.ToString(), settings);
            AddOrEditSetting("useWebServerForUpdate", UseWebServerForUpdate.ToString(), settings);
            AddOrEditSetting("updateServerAddress", UpdateServerAddress, settings);
            AddOrEditSetting("updateServerPort", UpdateServerPort.ToString(), settings);
            // useDataService is written with the server section here, while it is loaded
            // separately by LoadDataServiceSetting.
            AddOrEditSetting("useDataService", UseDataService.ToString(), settings);
        }
        private void SaveDatabaseConfiguration(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("SSPI", SSPIEnabled.ToString(), settings);
            AddOrEditSetting("databaseServer", DatabaseServer, settings);
            AddOrEditSetting("databaseName", DatabaseName, settings);
            AddOrEditSetting("databaseUserName", DatabaseUserName, settings);
            AddOrEditSetting("databasePassowrd", Encryptor.Encrypt(DatabasePassowrd), settings);
        }
        private void SaveRememberMe(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("lastOperatorName", LastOperatorName, settings);
            AddOrEditSetting("rememberMe", RememberMe.ToString(), settings);
        }

        public void SaveShowZeroQuantityData()
        {
            try
            {
                // Delegates to SysPara for the three show-zero flags. ShowSerialStrictManage is
                // not passed, and any failure is only logged, so callers get no result.
                SysPara.UpdateUserSetting("ShowZeroQuantityDataForPD");
                SysPara.UpdateUserSetting("ShowZeroQuantityDataForPDR");
                SysPara.UpdateUserSetting("ShowZeroQuantityDataForPZR");
            }
            catch (Exception ex)
            {
                Logger.WriteLine("UFIDA.Retail.Common.AppConfig.SaveShowZeroQuantityData:" + ex.Message);
            }
        }
        private void AddOrEditSetting(string key, string value, KeyValueConfigurationCollection settings)
        {
            // Adds the key when it is absent and otherwise overwrites its value, so each key
            // appears at most once in the saved file.
            if (settings[key] == null)
            {
                settings.Add(key, value);
            }
            else
            {
                settings[key].Value = value;
            }
        }

        public ConfigurationSectionCollection LoadCultureConfiguration()
        {
            // Opens the executable's configuration only if no load has happened yet. It returns
            // the sections of the cultures group, or null when the group does not exist.
            if (configuration == null)
            {
                configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            }
            ConfigurationSectionGroup sectionGroup = configuration.GetSectionGroup("cultures");
            if (sectionGroup != null) return sectionGroup.Sections;
            return null;
        }
        private void SaveUICultureName(KeyValueConfigurationCollection settings)
        {
            AddOrEditSetting("UICultureName", UICultureName, settings);
        }
        #endregion 保存配置
        private string m_strMultiPOSPrinters = string.Empty;

        public string GetMasterConnectionString()
        {
            // Same credentials and server as GetConnectionString, but aimed at the master database
            // instead of DatabaseName.
            return Tools.GetConnectionString(this.SSPIEnabled, this.DatabaseServer, "master", this.DatabaseUserName, this.DatabasePassowrd);
        }

        public bool IsLocalDatabase()
        {
            // With the data service in use the database is always treated as remote; otherwise
            // Tools decides from the server name.
            if (UseDataService)
            {
                return false;
            }
            else
            {
                return Tools.IsLocalDatabase(this.DatabaseServer);
            }
        }

        public string HelpPath
        {
            get
            {
                return Path.Combine(Instance.InstallDir, ApplicationConstraints.HelpFilePath);
            }
        }


        public string GetConnectionString()
        {
            return Tools.GetConnectionString(this.SSPIEnabled, this.DatabaseServer, this.DatabaseName, this.DatabaseUserName, this.DatabasePassowrd);
        }
        public string[] SupporttingCultures
        {
            get
            {
                // Collects the Code of each CultureConfigurationSection into a semicolon-joined
                // string. Sections of other types are skipped.
                string supportingCultures = string.Empty;
                ConfigurationSectionCollection cultures = Instance.LoadCultureConfiguration();

                if (cultures != null)
                {
                    foreach (ConfigurationSection cultureSetting in cultures)
                    {
                        CultureConfigurationSection culture = cultureSetting as CultureConfigurationSection;

                        if (culture != null)
                        {
                            supportingCultures = supportingCultures + culture.Code + ";";
                        }
                    }
                }
                if (supportingCultures == string.Empty)
                {
                    return new string[] { "zh-CN" };
                }
                else
                {
                    // Drops the trailing separator before splitting. For example, codes zh-CN and
                    // en-US build zh-CN;en-US; and return two entries. With no culture sections
                    // found, a single default is returned instead.
                    supportingCultures = supportingCultures.Substring(0, supportingCultures.Length - 1);//去掉最后一个字符
                    return supportingCultures.Split(';');
                }
            }
        }
        public string UICultureName
        {
            get
            {
                return m_strUICultureName;
            }
            set
            {
                m_strUICultureName = value;
            }
        }
        /// <summary>
        /// Default used until LoadUICultureName runs, and the same value that loader falls back to.
        /// </summary>
        private string m_strUICultureName = "zh-CN";
    }
}
