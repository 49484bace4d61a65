/*
 * Keeps every store setting for the process in one static Hashtable and answers typed questions
 * about those settings. Initialize fills the table in a fixed order. Local application
 * configuration comes first because it supplies the SysConn connection string that every later
 * loader opens. The store record, the Setting table, VIP levels, user-defined items, wholesale
 * statistic items, notice and sales-target data, promotions and per-user settings follow, each
 * written through AddSysPara, so a later load replaces an earlier key of the same name. Missing
 * user settings are then seeded from AppConfig and written back to the database, and a few flags
 * are derived. The Is… methods combine these entries into yes/no answers and fall back to defaults
 * such as "" or false for absent keys.
 */
using System;
using System.Data.SqlClient;
using System.Xml;
using System.Xml.XPath;
using System.Collections;
using System.Text.RegularExpressions;
using System.Data;
using System.Reflection;
using System.IO;

using UFIDA.Retail.Utility;
using UFIDA.Retail.Interfaces;
using System.Windows.Forms;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// Summary description for SysPara.
    /// </summary>
    public class SysPara
    {
        #region 变量
        /// <summary>系统设置是否已经被修改</summary>
        private static bool hasModified = false;
        /// <summary>系统设置Hashtable</summary>
        private static Hashtable hSysPara = null;
        #endregion

        /// <summary>
        /// Plain flag with no side effects: setting it neither reloads nor saves anything.
        /// </summary>
        public static bool HasModified
        {
            get { return hasModified; }
            set { hasModified = value; }
        }
        /// <summary>系统设置加载</summary> 
        public static void Initialize()
        {
            // The order of the loaders matters. Each one opens its own connection from the SysConn
            // entry, and AddSysPara overwrites, so when two sources share a key the later source
            // wins.
            try
            {
                // Must run first because it stores SysConn. It has no exception handler of its
                // own, so a failure here skips every later step through the outer catch.
                LoadAppConfig();
                // Puts StoreType and the other store-record keys in the table before LoadSetting
                // tests row conditions that name %StoreType%.
                LoadStoreDefine();
                LoadSetting();
                LoadVipCardType();
                LoadUserDefine();
                LoadRMUserDefBase();
                LoadNoticeConfig();
                LoadSalesTargetConfig();
                LoadPromotionInfo();
                // Runs after the other loaders so that values saved per user replace same-named
                // keys loaded earlier, and before the default checks below so those checks see
                // what was saved.
                LoadUserSetting();
                
                // Each missing user setting is seeded from AppConfig, and UpdateUserSetting writes
                // it to UserSetting so that the next start finds it through LoadUserSetting.
                if(!hSysPara.ContainsKey("ShowZeroQuantityDataForPD"))
                {
                    AddSysPara("ShowZeroQuantityDataForPD", AppConfig.Instance.ShowZeroQuantityDataForPD);
                    UpdateUserSetting("ShowZeroQuantityDataForPD");
                }
                if (!hSysPara.ContainsKey("ShowZeroQuantityDataForPDR"))
                {
                    AddSysPara("ShowZeroQuantityDataForPDR", AppConfig.Instance.ShowZeroQuantityDataForPDR);
                    UpdateUserSetting("ShowZeroQuantityDataForPDR");
                }
                if(!hSysPara.ContainsKey("ShowSerialStrictManage"))
                {
                    AddSysPara("ShowSerialStrictManage", AppConfig.Instance.ShowSerialStrictManage);
                    UpdateUserSetting("ShowSerialStrictManage");
                }
                if (!hSysPara.ContainsKey("ShowZeroQuantityDataForPZR"))
                {
                    AddSysPara("ShowZeroQuantityDataForPZR", AppConfig.Instance.ShowZeroQuantityDataForPZR);
                    UpdateUserSetting("ShowZeroQuantityDataForPZR");
                }
                if (!hSysPara.ContainsKey("LastOperatorName"))
                {
                    AddSysPara("LastOperatorName", AppConfig.Instance.LastOperatorName);
                    UpdateUserSetting("LastOperatorName");
                }
                if (!hSysPara.ContainsKey("RememberMe"))
                {
                    AddSysPara("RememberMe", AppConfig.Instance.RememberMe);
                    UpdateUserSetting("RememberMe");
                }
                if(!hSysPara.ContainsKey("ProMode"))
                {
                    AddSysPara("ProMode", AppConfig.Instance.ProMode);
                    UpdateUserSetting("ProMode");
                }
                // For a franchise store (加盟店) the raw LeagueShopTransfer text is kept under
                // LeagueShopTransferValue and then replaced by a "True"/"False" flag. Both tests
                // below see the original text because SetSysPara has not run yet. For example "全部"
                // becomes "False", and any other value becomes "True".
                if(GetString("StoreType") == "加盟店" && Contains("LeagueShopTransfer"))
                {
                    AddSysPara("LeagueShopTransferValue",GetString("LeagueShopTransfer"));
                    if (GetString("LeagueShopTransferValue") == "全部" || GetString("LeagueShopTransfer") == "店间调货")
                    {
                        SetSysPara("LeagueShopTransfer", "False");
                    }
                    else
                    {
                        SetSysPara("LeagueShopTransfer", "True");
                    }
                }
                // For a consignment counter the flag is forced to "False". AddSysPara is used here
                // because it also creates the key when the Setting table did not supply one, which
                // SetSysPara would not do.
                if (GetString("StoreType") == "代销专柜" )
                {
                    AddSysPara("LeagueShopTransfer", "False");
                }
                // Runs last because it reads CheckSetoutNumber from the Setting load and
                // ShowZeroQuantityForPD from any source.
                SpecialSysParaProcess();
            }
            catch (Exception e)
            {
                // An exception that escapes a loader ends initialization at that point; only its
                // message is logged, and the keys added so far stay in the table.
                Logger.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Stores the titles of the promotions shown on the second screen, but only when dual view
        /// is enabled.
        /// </summary>
        private static void LoadPromotionInfo()
        {
            // Without dual view the PromotionInfo key is never created, so
            // GetSysPara("PromotionInfo") returns "" rather than an array.
            if (!Tools.GetBoolSysPara("IsSupportDualview"))
            {
                return;
            }

        // Selects promotions flagged for the double screen whose date range contains the database
        // server's current time, sorted by code.
        string commond = @"SELECT fchrPromotionPloyTitle AS title, fchrPromotionPloyCode AS code FROM PromotionPloy WITH(NOLOCK)
                                    WHERE fbitDoubleScreen = 1 AND getdate() BETWEEN fdtmStartDate AND fdtmEndDate ORDER BY code";
            try
            {
                DataTable promotionPlotTable = SqlAccess.ExecuteDataTable(ConnectionString, commond);
                // The array is sized from the row count, so index i runs from 0 to Count-1 in
                // query order. An empty result stores a zero-length array.
                string[] title = new string[promotionPlotTable.Rows.Count];
                int i = 0;
                foreach (DataRow row in promotionPlotTable.Rows)
                {
                    title[i] = row["title"].ToString();
                    i++;
                }

                // The value is a string[], so GetString would return the array's type name; read
                // it with GetSysPara and cast it.
                AddSysPara("PromotionInfo", title);
            }
            catch (System.Exception e)
            {
                Logger.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Stores the most recent sales-target year as LastSalesTargetYear.
        /// </summary>
        public static void LoadSalesTargetConfig()
        {

            // Grouping by fchrYear and taking the first row in descending order yields the largest
            // year value, compared as the column's type sorts.
            string commond = @"SELECT TOP 1 fchrYear FROM SalesTargetPeriod WITH(NOLOCK) GROUP BY fchrYear ORDER BY fchrYear DESC";
            try
            {
                ///加载销售目标相关配置
                object objValue = SqlAccess.ExecuteScalar(ConnectionString, CommandType.Text, commond);
                // ExecuteScalar gives null when the table is empty, and the current calendar year
                // is stored instead. The stored type then differs (database value versus int), and
                // GetInteger and GetString handle either one.
                if (objValue != null)
                {
                    AddSysPara("LastSalesTargetYear", objValue);
                }
                else
                {
                    AddSysPara("LastSalesTargetYear", DateTime.Now.Year);
                }
            }
            catch (System.Exception e)
            {
                Logger.WriteLine(e.Message);
            }

        }

        /// <summary>
        /// Copies each NoticeConfig row into the table as code → value text, so notice options
        /// become ordinary settings.
        /// </summary>
        public static void LoadNoticeConfig()
        {
            string commond = @"SELECT fchrParamterCode,fchrValue FROM NoticeConfig WITH(NOLOCK)";
            
            try
            {
                DataTable noticeConfigTable = SqlAccess.ExecuteDataTable(ConnectionString, commond);
                string fchrParamterCode;
                string fchrValue;
                foreach (DataRow row in noticeConfigTable.Rows)
                {
                    fchrParamterCode = row["fchrParamterCode"].ToString();
                    fchrValue = row["fchrValue"].ToString();
                    // ToString turns a database null into "", so these keys always hold strings; a
                    // code repeated in a later row replaces the earlier value.
                    AddSysPara(fchrParamterCode, fchrValue); 
                }
            }
            catch (System.Exception e)
            {
                Logger.WriteLine(e.Message);
            }
        }
        /// <summary>当前连接字符串</summary> 
        public static string ConnectionString
        {
            get
            {
                // "" until LoadAppConfig has stored SysConn. LoadPromotionInfo,
                // LoadSalesTargetConfig, LoadNoticeConfig, LoadUserSetting and UpdateUserSetting
                // connect with this value.
                return GetString("SysConn");
            }
        }
        /// <summary>当前数据库名</summary> 
        public static string DataBaseName
        {
            get
            {
                return GetString("SysDataBaseName");
            }
        }
        /// <summary>当前门店ID</summary>
        public static string StoreId
        {
            get
            {
                // Filled by LoadStoreDefine from fchrStoreDefineID of the first store row; "" when
                // that load found no row or failed.
                return GetString("StoreId");
            }
        }
        /// <summary>The account the store's online serial-number calls post under (030 passes it where the others pass "AccountId").</summary>
        public static string AutoEmployee
        {
            get
            {
                // Returns the AccountId entry, which LoadStoreDefine takes from the store record's
                // fchrAccountID column.
                return GetString("AccountId");
            }
        }
        /// <summary>应用程序的数据路径，存放基础数据</summary> 
        public static string DataPath
        {
            get
            {
                return GetString("DataPath");
            }
        }
        /// <summary>应用程序的用户数据路径，存放单据，视图</summary> 
        public static string UserDataPath
        {
            get
            {
                // Built on every call from AppConfig's install directory, not from the table, so
                // it is available even before Initialize runs.
                string p = Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.UserDataDirectory);
                return p;
            }
        }
        /// <summary>清除系统设置信息</summary>
        public static void Clear()
        {
            // Keeps the same Hashtable instance and empties it. Afterwards every getter returns
            // its default until the loaders run again.
            if (hSysPara != null)
            {
                hSysPara.Clear();
            }
        }
        /// <summary>添加系统设置</summary>
        /// <param name="ParaName">设置名</param>
        /// <param name="ParaValue">设置值</param>
        public static void AddSysPara(string ParaName, object ParaValue)
        {
            // Empty or null names are ignored, and the table is created on first use. An existing
            // key is overwritten instead of added, because Hashtable.Add throws on a duplicate
            // key; this makes the method an insert-or-replace.
            if (ParaName == null || ParaName.Length <= 0) return;
            if (hSysPara == null) hSysPara = new Hashtable();

            if (hSysPara.Contains(ParaName))
            {
                hSysPara[ParaName] = ParaValue;
                return;
            }
            hSysPara.Add(ParaName, ParaValue);
        }
        /// <summary>设置系统设置</summary>
        /// <param name="ParaName">设置名</param>
        /// <param name="ParaValue">设置值</param>
        public static void SetSysPara(string ParaName, string ParaValue)
        {
            // Only replaces keys that already exist, so an unknown name is silently ignored. It
            // needs the table to exist, meaning AddSysPara has run at least once.
            if (ParaName == null || ParaName.Length == 0)
                return;
            if (!hSysPara.Contains(ParaName))
                return;
            hSysPara[ParaName] = ParaValue;
        }
        /// <summary>获取系统设置</summary>
        /// <param name="ParaName">设置名</param>
        /// <returns>设置值</returns>
        public static object GetSysPara(string ParaName)
        {
            // A missing name or key yields "" instead of null, which is why callers such as
            // IsCanPreSaleOtherStore can call ToString on the result directly. A key stored with a
            // null value is returned as null, except SysConn, which is turned into "".
            if (ParaName == null || ParaName.Length <= 0)
                return "";
            if (hSysPara == null || !hSysPara.Contains(ParaName))
                return "";
            if (ParaName == "SysConn" && hSysPara[ParaName] == null)
                return "";
            return hSysPara[ParaName];
        }
        public static string GetString(string parameterName)
        {
            return GetString(parameterName, string.Empty);
        }
        /// <summary>
        /// Gives the default when the key is absent or holds null; otherwise it gives the value's
        /// text. A database null, for example, gives "".
        /// </summary>
        public static string GetString(string parameterName, string defaultValue)
        {
            if (!Contains(parameterName)) { return defaultValue; }

            object value = hSysPara[parameterName];
            if (value == null) { return defaultValue; }

            return value.ToString();
        }
        public static bool GetBoolean(string parameterName)
        {
            return GetBoolean(parameterName, false);
        }
        /// <summary>
        /// Absent, null and empty values all give the default. Anything else is lower-cased and
        /// tested in the list below.
        /// </summary>
        public static bool GetBoolean(string parameterName, bool defaultValue)
        {
            if (!Contains(parameterName)) { return defaultValue; }

            object value = hSysPara[parameterName];
            if (value == null) { return defaultValue; }
            if (value.ToString() == string.Empty) { return defaultValue; }
            try
            {
                // The test is a substring search in "1,true". "1" is found at index 0 and "True"
                // lowers to "true" at index 2, so both count as true; "0" or "false" give -1 and
                // so false.
                bool isTrue = "1,true".IndexOf(value.ToString().ToLower()) >= 0;
                return isTrue;
            }
            catch { return defaultValue; }
        }
        public static int GetInteger(string parameterName)
        {
            return GetInteger(parameterName, int.MinValue);
        }
        /// <summary>
        /// The default int.MinValue of the one-argument overload lets callers tell "absent or
        /// unreadable" from a real zero. Convert.ToInt32 turns "12" into 12, while "abc" or a
        /// database null throw and fall back to the default.
        /// </summary>
        public static int GetInteger(string parameterName, int defaultValue)
        {
            if (!Contains(parameterName)) { return defaultValue; }

            object value = hSysPara[parameterName];
            if (value == null) { return defaultValue; }

            try
            {
                int intValue = Convert.ToInt32(value);
                return intValue;
            }
            catch { return defaultValue; }
        }
        public static DateTime GetDateTime(string parameterName)
        {
            return GetDateTime(parameterName, DateTime.MinValue);
        }
        /// <summary>
        /// Uses Convert.ToDateTime, so string values are parsed with the current culture, and a
        /// value that fails to parse returns the default (DateTime.MinValue by default).
        /// </summary>
        public static DateTime GetDateTime(string parameterName, DateTime defaultValue)
        {
            if (!Contains(parameterName)) { return defaultValue; }

            object value = hSysPara[parameterName];
            if (value == null) { return defaultValue; }

            try
            {
                DateTime dateTime = Convert.ToDateTime(value);
                return dateTime;
            }
            catch { return defaultValue; }
        }
        public static double GetDouble(string parameterName)
        {
            return GetDouble(parameterName, double.MinValue);
        }
        /// <summary>
        /// Same pattern as GetInteger: double.MinValue marks a value that is absent, null or cannot
        /// be converted.
        /// </summary>
        public static double GetDouble(string parameterName, double defaultValue)
        {
            if (!Contains(parameterName)) { return defaultValue; }

            object value = hSysPara[parameterName];
            if (value == null) { return defaultValue; }

            try
            {
                double doubleValue = Convert.ToDouble(value);
                return doubleValue;
            }
            catch { return defaultValue; }
        }
        /// <summary>
        /// Before any AddSysPara call the table is null, and every key reads as absent.
        /// </summary>
        public static bool Contains(string parameterName)
        {
            if (hSysPara == null) { return false; }

            return hSysPara.Contains(parameterName);
        }
        /// <summary>
        /// Copies values from the local AppConfig into the table without touching the database, so
        /// it can run before a connection exists.
        /// </summary>
        public static void LoadAppConfig()
        {
            AppConfig appConfig = AppConfig.Instance;
            AddSysPara("SysDataBaseName", appConfig.DatabaseName);
            AddSysPara("SysConn", appConfig.GetConnectionString());
            AddSysPara("IsLocalDatabase", appConfig.IsLocalDatabase());
            AddSysPara("PosPrintName", appConfig.POSPrinter);
            AddSysPara("MultiPrinterNames", appConfig.MultiPOSPrinters);
            AddSysPara("IsConsole", appConfig.IsConsole);
            AddSysPara("WebServerAddress", appConfig.WebServerAddress);
            AddSysPara("WebServerPort", appConfig.WebServerPort);
            AddSysPara("RemoteServer", appConfig.RemoteServer);
            AddSysPara("EnableProxy", appConfig.NetworkCredentialEnabled);
            AddSysPara("ProxyUser", appConfig.NetworkCredentialUserName);
            AddSysPara("ProxyPwd", appConfig.NetworkCredentialPassword);
            AddSysPara("ProxyDomain", appConfig.NetworkCredentialDomain);
            AddSysPara("AutoConnect", appConfig.AutoConnectEnabled);
            // DataPath is the install root joined with the data directory name; the DataPath
            // property later reads it from here.
            AddSysPara("DataPath", Path.Combine(appConfig.RootDirectory, ApplicationConstraints.DataDirectory));
            AddSysPara("FileDateTime", appConfig.FileDateTime);
            AddSysPara("TemplateDateTime", appConfig.TemplateDateTime);
            AddSysPara("UseDataService", appConfig.UseDataService);
            // The culture list is flattened to one string, so for example {"zh-CN","en-US"}
            // becomes "zh-CN;en-US".
            AddSysPara("SupporttingCultures", string.Join(";", appConfig.SupporttingCultures));
            AddSysPara("UICultureName", appConfig.UICultureName);
            // Writes the configured UI culture to UserSetting before LoadUserSetting reads that
            // table, so the culture from AppConfig replaces any culture saved earlier.
            UpdateUserSetting("UICultureName");
        }
        /// <summary>加载系统设置</summary> 
        public static void LoadSetting()
        {
            // Loads the Setting table into the table, skipping rows whose store-type or
            // back-system condition does not hold, and then derives pre-sale, pick-up and
            // stored-card flags.
            SqlConnection conn = null;
            Regex re = null;
            string strRule = "";
            bool excluded = false;

            string sysConnStr = Tools.GetStringSysPara("SysConn");
            try
            {
                conn = new SqlConnection(sysConnStr);
                SqlAccess.Open(conn);
                // Rows with no order or order 0 sort as 9999999, after every ordered row. Because
                // later rows overwrite earlier ones, a duplicated code keeps the value from the
                // row loaded last; for example a row with order 0 replaces a row with order 3.
                string commond = @"SELECT fchrCode,fchrValue,fchrCondition FROM Setting WITH(NOLOCK) ORDER BY CASE WHEN fintOrder IS NULL THEN 9999999 WHEN fintOrder =0 THEN 9999999 ELSE fintOrder END";
                IDataReader reader = SqlAccess.ExecuteReader(conn, CommandType.Text, commond);
                while (reader.Read())
                {
                    // Only rows with a non-empty condition are filtered; a row without one is
                    // always loaded.
                    string strCondition = reader["fchrCondition"].ToString();

                    if (!string.IsNullOrEmpty(strCondition))
                    {
                        // The pattern finds each contains(…,"%StoreType%") or
                        // contains(…,"%BackSystem%") call whose first argument has no '&'. Each
                        // fragment is evaluated on its own, and other parts of the condition are
                        // not checked here.
                        strRule = "contains\\([^&]+,\"%((StoreType)|(BackSystem))%\"\\)";
                        excluded = false;
                        re = new Regex(strRule);
                        MatchCollection matches = re.Matches(strCondition);
                        if (matches != null && matches.Count > 0)
                        {
                            foreach (Match m in matches)
                            {
                                if (!string.IsNullOrEmpty(m.Value))
                                {
                                    // One false fragment excludes the row. A condition that
                                    // contains none of these fragments leaves the row loaded.
                                    if (!Tools.EvaluateExpression(m.Value))
                                    {
                                        excluded = true;

                                        break;
                                    }
                                }
                            }
                        }

                        re = null;
                        if (excluded)
                        {
                            continue;
                        }
                    }
                    // The raw column value is stored, so a database null stays a DBNull object,
                    // which GetString reads as "".
                    AddSysPara(reader["fchrCode"].ToString(), reader["fchrValue"]);
                }
                // The reader is closed before the derived flags below, which read only the table.
                reader.Close();

                //根据后台系统判断预售方
                if (Tools.GetStringSysPara("BackSystem") != "NC5X")
                {
                    // Unless the back system is NC5X, PreSaleOwner is forced to 1. For NC5X it
                    // keeps any value the Setting table supplied.
                    AddSysPara("PreSaleOwner", 1);
                }
                //预售参数
                {
                    string storeType = GetString("StoreType");
                    //根据门店类型，后台系统，门店是否要启用自提参数，如果启用则设置相应自提参数：IsPickUpSelf 和 StoreIsPickUpSelf
                    if (IsBackSystemU8SCM() || IsBackSystemDRP860())
                    {
                        if (Tools.GetBoolSysPara("PickUpSelf"))
                        {
                            AddSysPara("IsPickUpSelf", 1);
                        }
                    }
                    // StoreIsPickUpSelf depends on the back system alone, whatever PickUpSelf
                    // says.
                    if (IsBackSystemU8SCM() || IsBackSystemDRP860())
                    {
                        AddSysPara("StoreIsPickUpSelf", 1);
                    }
                    //如果优贝服务界面启用赠品券参数是否启用，启用则需要设置此参数为1
                    if (Tools.GetBoolSysPara("UEServer") && Tools.GetBoolSysPara("IsGiftToken"))
                    {
                        AddSysPara("IsUYLGiftToken", 1);
                    }
                    // Deposits are shown when stored cards are on and the store is directly run
                    // (直营店 or 直营专柜), or when it is a franchise store or consignment counter and
                    // top-up is allowed for them.
                    if ((Tools.GetBoolSysPara("IsStoredCard") && (storeType == "直营店" || storeType == "直营专柜")) ||
                        (Tools.GetBoolSysPara("IsStoredCard") && (storeType == "加盟店" || storeType == "代销专柜") && Tools.GetBoolSysPara("AllowLeagueTopUpStoreCard")))
                    {
                        AddSysPara("IsShowDeposit", 1);
                    }
                    if (Tools.GetBoolSysPara("IsStoredCard") && Tools.GetBoolSysPara("StoredCardConsumeNeedPwd"))
                    {
                        AddSysPara("IsPwdChange", 1);
                    }

                }
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
            finally
            {
                // The connection is closed here on both the normal and the exception path.
                if (conn != null) { SqlAccess.Close(conn); }
            }
        }
        /// <summary>会员等级信息表加载</summary> 
        public static void LoadVipCardType()
        {
            SqlConnection conn = null;

            string sysConnStr = Tools.GetStringSysPara("SysConn");
            try
            {
                conn = new SqlConnection(sysConnStr); 
                SqlAccess.Open(conn);
                string commond = @"SELECT fintVipLevel,fbitNoUsed FROM vipcardtype  WITH(NOLOCK)";
                IDataReader reader = SqlAccess.ExecuteReader(conn, CommandType.Text, commond);
                while (reader.Read())
                {
                    // Each VIP level gets its own key, so for example level 3 becomes
                    // "VipPrice3Disabled".
                    string sName = String.Format(
                        "VipPrice{0}Disabled",
                        reader["fintVipLevel"].ToString());

                    // The value is the column's text, for example "True" for a bit column;
                    // GetBoolean reads that as true.
                    AddSysPara(sName, reader["fbitNoUsed"].ToString());
                }
                reader.Close();
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
            finally
            {
                if (conn != null) { SqlAccess.Close(conn); }
            }
        }
        /// <summary>门店资料加载</summary> 
        public static void LoadStoreDefine()
        {
            // Holds the store's credit value until it is known whether the back system is DRP860.
            string credit = "";
            SqlConnection conn = null;
            
            string sysConnStr = Tools.GetStringSysPara("SysConn");
            try
            {
                conn = new SqlConnection(sysConnStr);
                SqlAccess.Open(conn);
                // Joins the store record to its department and warehouse so their codes come back
                // in one row. Only the first row returned is read.
                string find = "SELECT * FROM StoreDefine WITH(NOLOCK) LEFT JOIN Department WITH(NOLOCK) ON StoreDefine.fchrDepartmentID=Department.fchrDepartmentID"
                            + @"
                                        LEFT JOIN Warehouse WITH(NOLOCK) on StoreDefine.fchrWarehouseID = Warehouse.fchrWarehouseID";
                IDataReader reader = SqlAccess.ExecuteReader(conn, CommandType.Text, find );
                // When StoreDefine is empty none of these keys is set, and StoreCreditValue below
                // is still stored as "" or as the credit value.
                if (reader.Read())
                {
                    AddSysPara("AccountCode", reader["fchrAccountCode"].ToString());
                    AddSysPara("AccountName", reader["fchrAccountName"].ToString());
                    AddSysPara("DeliveryWHID", reader["fchrSendWarehouseID"].ToString());
                    AddSysPara("DeliveryOrgID", reader["fchrSendOrgID"].ToString());
                    AddSysPara("StoreCode", reader["fchrStoreCode"].ToString());
                    AddSysPara("StoreName", reader["fchrStoreName"].ToString());
                    AddSysPara("StoreId", reader["fchrStoreDefineID"].ToString());
                    AddSysPara("StoreType", reader["fchrStoreType"].ToString());
                    AddSysPara("WarehouseId", reader["fchrWareHouseID"].ToString());
                    AddSysPara("DepartmentId", reader["fchrDepartmentID"].ToString());
                    AddSysPara("DepartmentCode", reader["fchrDepartment"].ToString());
                    // The department ID is stored a second time under a key that is the Chinese
                    // name for the same value.
                    AddSysPara("部门ID", reader["fchrDepartmentID"].ToString());
                    AddSysPara("AccountId", reader["fchrAccountID"].ToString());                    
                    AddSysPara("StoreAddress", reader["fchrAddress"].ToString());
                    AddSysPara("ContactPerson", reader["fchrLinkman"].ToString());
                    // Lower-cased text, so a bit column gives "true" or "false".
                    AddSysPara("ManageStaff", reader["fbitManagePerson"].ToString().ToLower());
                    // These values are stored as raw column objects, so a database null stays
                    // DBNull and the typed getters fall back to their defaults.
                    AddSysPara("MinDiscountRate", reader["flotDiscountRate"]);
                    AddSysPara("MaxDiscountRate", reader["flotDiscountRateHighLimit"]);
                    AddSysPara("MaxDiscount", reader["flotDiscount"].ToString().ToLower());
                    AddSysPara("UseDiscount", reader["fchrUseDiscount"].ToString().ToLower());
                    AddSysPara("fchrStorePriceManage", reader["fchrStorePriceManage"].ToString().ToLower()); 
                    AddSysPara("SupportOnLine", reader["fbitSupportOnLine"]);
                    AddSysPara("IntervalTime", reader["fintIntervalTime"]);
                    AddSysPara("StoreIpAddress", reader["fchrIpAddress"]);
                    AddSysPara("NetStyle", reader["fintNetStyle"]);
                    AddSysPara("BackDBName", reader["fchrDBName"]);
                    AddSysPara("StorePhone", reader["fchrPhone"]);
                    AddSysPara("StoreAddress", reader["fchrAddress"]);
                    AddSysPara("OperatorManaged", reader["fintOperatorManage"]);
                    AddSysPara("EmployeeTransferred", reader["fbitEmployeeTransferred"]);
                    AddSysPara("IsPosManage", reader["fbitWhPos"]);

                    // 报表设置
                    AddSysPara("OnLine", reader["fbitOnLine"]);
                    AddSysPara("DefaultInPositionID", reader["fchrDefaultInPosID"]);
                    AddSysPara("DefaultOutPositionID", reader["fchrDefaultOutPosID"]);
                    AddSysPara("ExchangeID", reader["fchrExchangeID"]);
                    credit = reader["flotCreditValue"].ToString();
                    AddSysPara("IsSelfAdjustPostion", reader["fintWhPosBySelf"]);//反回门店是否启用货位分配
                    // Computed from the StoreType just stored: "直营店" is found at index 0 of
                    // "直营店;直营专柜" and gives true, and "加盟店" gives -1 and so false.
                    bool isOwnedStore = "直营店;直营专柜".IndexOf(Tools.GetStringSysPara("StoreType").ToString()) >= 0;

                    AddSysPara("IsOwnedStore", isOwnedStore);
                    AddSysPara("PickUpSelf", reader["fbitPickUpSelf"]);
                    AddSysPara("WarehouseCode", reader["fchrWhCode"]);
                    
                }
                reader.Close();
                // Reopens the connection if it is no longer open after the reader closed, so the
                // scalar query below has a live connection.
                if (conn.State != ConnectionState.Open)
                {
                    SqlAccess.Open(conn);
                }

                //DRP860结算方式下，分店的信用额度值存sysPara(StoreCreditValue)中为空""
                find = "SELECT 1 FROM Setting WITH(NOLOCK) WHERE fchrCode='BackSystem' AND fchrValue='DRP860'";                
                // Initialize calls this method before LoadSetting, so BackSystem is not yet in the
                // table, and the Setting table is queried directly.
                object obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, find);
                if (obj != null && obj != DBNull.Value)
                {
                    // Under DRP860 the credit value is stored as "", as the comment above states;
                    // otherwise the value read from the store record is used.
                    AddSysPara("StoreCreditValue", "");
                }
                else
                {
                    AddSysPara("StoreCreditValue", credit);
                }
            }
            catch (Exception e)
            {
                // The prefix tells this loader's failures apart from the others in the log.
                Logger.WriteLine("[LoadStoreDefine]" + e.Message);
            }
            finally
            {
                if (conn != null) { SqlAccess.Close(conn); }
            }
        }
        /// <summary>自定义信息项加载</summary> 
        public static void LoadUserDefine()
        {
            SqlConnection conn = null;
            
            string sysConnStr = Tools.GetStringSysPara("SysConn");
            try
            {
                // Loads each user-defined field name as a key with its display name as the value.
                // HasUserDefineItem looks for keys fchrFree1 to fchrFree10 among them.
                conn = new SqlConnection(sysConnStr);
                SqlAccess.Open(conn);
                string cmdString = "SELECT fchrFieldName,fchrItemName FROM UserDefine WITH(NOLOCK)";
                IDataReader reader = SqlAccess.ExecuteReader(conn, CommandType.Text, cmdString);
                while (reader.Read())
                {
                    AddSysPara(reader["fchrFieldName"].ToString(), reader["fchrItemName"]);
                }
                reader.Close();
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
            finally
            {

                if (conn != null) { SqlAccess.Close(conn); }
            }
        }
        /// <summary>批发销售单统计项加载加载</summary> 
        private static void LoadRMUserDefBase()
        {
            try
            {
                // Stored before the query, so the key exists even when the RMUserDefBase query
                // fails.
                AddSysPara("ItemCDefDigits", Tools.GetItemCDefDigitsString());
                string step = @"select fchrDicDbName from RMUserDefBase Where fbitUsed=1";
                DataTable dt = SqlAccess.ExecuteDataTable(Tools.GetStringSysPara("SysConn"), step);
                if (dt != null)
                {
                    foreach (DataRow row in dt.Rows)
                    {
                        // Each dictionary name marked as used becomes a key holding the integer 1,
                        // so GetBoolean and GetInteger treat it as enabled, and an unused name
                        // stays absent.
                        AddSysPara(Tools.GetStringColumnValue(row["fchrDicDbName"]), 1);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
            }
        }
        #region 系统参数处理

        /// <summary>是否管理员管理</summary> 
        public static bool IsAdministrator()
        {
            // Thin wrappers over GetBoolean, so an absent key reads as false.
            return GetBoolean("IsAdministrator");
        }
        /// <summary>是否控制台管理</summary> 
        public static bool IsConsole()
        {
            return GetBoolean("IsConsole");
        }
        /// <summary>是否本地数据库管理</summary> 
        public static bool IsLocalDatabase()
        {
            return GetBoolean("IsLocalDatabase");
        }
        /// <summary>是否在线门店</summary> 
        public static bool IsOnlineStore()
        {
            // Reads UseDataService from AppConfig, not the SupportOnLine column of the store
            // record.
            return GetBoolean("UseDataService");
        }
        /// <summary>是否直营店</summary> 
        public static bool IsOwnedStore()
        {
            string storeType = Tools.GetStringSysPara("StoreType");
            // Substring test in "直营店;直营专柜", the same rule used for the IsOwnedStore entry in
            // LoadStoreDefine.
            return "直营店;直营专柜".IndexOf(storeType.ToString()) >= 0;
        }
        /// <summary>门店是否启用货位分配</summary> 
        public static bool IsSelfAdjustPostion()
        {
            return GetBoolean("IsSelfAdjustPostion");
        }
        /// <summary>是否允许有入库仓库</summary> 
        public static bool HasInWarehouse()
        {
            // Inbound warehouses follow the directly-run store rule exactly.
            return IsOwnedStore();
        }
        /// <summary>自定义项1是否允许</summary> 
        public static bool HasUserDefineItem1()
        {
            return HasUserDefineItem(1);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem2()
        {
            return HasUserDefineItem(2);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem3()
        {
            return HasUserDefineItem(3);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem4()
        {
            return HasUserDefineItem(4);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem5()
        {
            return HasUserDefineItem(5);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem6()
        {
            return HasUserDefineItem(6);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem7()
        {
            return HasUserDefineItem(7);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem8()
        {
            return HasUserDefineItem(8);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem9()
        {
            return HasUserDefineItem(9);
        }
        /// <summary>自定义项是否允许</summary> 
        public static bool HasUserDefineItem10()
        {
            return HasUserDefineItem(10);
        }
        /// <summary>指定序号的自定义项是否允许</summary> 
        private static bool HasUserDefineItem(int item)
        {
            // Builds the key from the number, so 3 looks up "fchrFree3". The item counts as
            // enabled when that lookup returns non-empty text.
            string freeItemName = Tools.GetStringSysPara("fchrFree" + item.ToString());
            return freeItemName != string.Empty;
        }
        /// <summary>是否批发门店可以修改零售价</summary> 
        public static bool CanModifyQuotePrice()
        {
            // The store-price setting counts as editable for the values 1 and 2; 0, an absent key
            // or text that does not convert do not.
            int fchrStorePriceManage = Tools.GetIntSysPara("fchrStorePriceManage");

            return (fchrStorePriceManage == 1 || fchrStorePriceManage == 2);
        }
        /// <summary>是否允许特价修改</summary> 
        public static bool ModificationSpecial()
        {
            bool allowModification = false;
            allowModification = Tools.GetBoolSysPara("ModificationSpecial");
            return allowModification;
        }
        /// <summary>当组织模式为三级设置为True，其它为False</summary> 
        public static bool IsLevels()
        {
            bool isLevels = false;

            // GetSysPara gives "" for an absent key, so the null test only catches a key stored as
            // null. The result is true only for IsPhysic "2" together with back system DRP860; the
            // as-cast turns a non-string value into null, which never equals "DRP860".
            object SysDBValsone = GetSysPara("IsPhysic");
            string SysBackSysstring = GetSysPara("BackSystem") as string;
            if (SysDBValsone == null)
                return false;
            if (SysDBValsone.ToString().Equals("2") && SysBackSysstring == "DRP860")
            {
                isLevels = true;
            }
            return isLevels;
        }
        /// <summary>当OTC启用,行业参数设置为“医药食品版”时且为DRP时为TRUE</summary> 
        public static bool IsOTC()
        {
            // All three conditions must hold. The industry is compared with the literal "医药食品版",
            // so it matches only when the resource text returned by GetIndustryName equals that
            // literal.
            bool showOTC = Tools.GetBoolColumnValue(GetSysPara("ShowOTC"));
            string sSCMName = GetString("BackSystem");
            string sIndustry = SysPara.GetIndustryName();
            if (showOTC)
            {
                if (sSCMName == "U8SCM" || sSCMName == "DRP860")
                {
                    if (sIndustry == "医药食品版")
                    {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>是否医药食品版</summary> 
        public static bool IsMedicineFood()
        {
            string sBackSystem = GetString("BackSystem");
            string sIndustry = SysPara.GetIndustryName();
            // Depends only on the industry name; the back system read above does not affect the
            // result.
            if (sIndustry == "医药食品版")
            {
                return true;
            }
            return false;
        }
        /// <summary>规格是否显示</summary> 
        public static bool IsShowSpec()
        {
             string sSCMSysName = GetSysPara("BackSystem") as string;
             // Specifications are shown only for the U8SCM and NC5X back systems; IsShowJianGong
             // below applies the same test.
             if (sSCMSysName == "U8SCM" ||
                 sSCMSysName == "NC5X")
             {
                return true;
             }
             return false;
        }
        /// <summary>简拼是否显示</summary> 
        public static bool IsShowJianGong()
        {
            string sSCMSysName = GetSysPara("BackSystem") as string;
            if (sSCMSysName == "U8SCM" ||
                sSCMSysName == "NC5X")
            {
                return true;
            }
            return false;
        }
        /// <summary>采购是否直流</summary>
        public static bool IsPurchaseDirectDeliver()
        {
            // The as-cast means only a string value exactly equal to "1" counts. A non-string
            // value, even a number 1, gives false; the flag checks IsPreSale, IsProcessInShop,
            // IsGiftToken and IsStoredCard below behave the same way.
            string sPurchaseDirectDeliver = GetSysPara("PurchaseDirectDeliver") as string;
            if (sPurchaseDirectDeliver == "1")
            {
                return true;
            }
            return false;
        }

        /// <summary>产地是否显示</summary> 
        public static bool IsShowProducingArea()
        {
            string sSCMSysName = GetSysPara("BackSystem") as string;
            string sIndustry = SysPara.GetIndustryName();
            // When the industry check fails, the answer falls back to IsLevels, so a three-level
            // DRP860 setup also shows producing area.
            if (sSCMSysName == "U8SCM" ||
                sSCMSysName == "DRP860")
            {
                if (sIndustry == "医药食品版")
                {
                    return true;
                }
            }
            return SysPara.IsLevels();
        }
        /// <summary>验收入库单是否校验库存</summary> 
        public static bool IsUncheckItemStocks()
        {
            // Inverse of IsCheckItemStocks, so an absent key means stock is not checked.
            return !GetBoolean("IsCheckItemStocks");
        }
        /// <summary>保质期/生产日期/失效日，当组织模式为三级设置为True，其它为False</summary> 
        public static bool IsShowYears()
        {
            string Val = GetSysPara("IsPhysic") as string;
            string sSCMSysName = GetSysPara("BackSystem") as string;
            // True only for IsPhysic "1" together with back system DRP860.
            if (Val == "1" && sSCMSysName == "DRP860")
            {
                return true;
            }
            return false;
        }
        /// <summary>是否启用预售模式</summary> 
        public static bool IsPreSale()
        {
            string Val = GetSysPara("IsPreSale") as string;
            if (Val == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>门店是否可以跨账套预售其他门店库存</summary>
        public static bool IsCanPreSaleOtherStore()
        {
            string sType = GetString("StoreType");
            // GetSysPara gives "" for an absent key, so ToString cannot fail on a missing key.
            // Mode "1" selects this case and mode "2" the next method, and both apply only to
            // "直营店".
            string Val = GetSysPara("IsPreSaleMode").ToString();
            if (Val == "1" && sType == "直营店")
            {
                return true;
            }
            return false;
        }
        /// <summary>门店是否可以跨出库类型预售该账套下的库存</summary>
        public static bool IsCanPreSaleOtherAccount()
        {
            string sType = GetString("StoreType");
            string Val = GetSysPara("IsPreSaleMode").ToString();
            if (Val == "2" && sType == "直营店")
            {
                return true;
            }
            return false;
        }
        /// <summary>是否启用门店加工中心加工业务</summary> 
        public static bool IsProcessInShop()
        {
            string Val = GetSysPara("IsProcessInShop") as string;
            if (Val == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>是否启用赠品券</summary> 
        public static bool IsGiftToken()
        {
            string Val = GetSysPara("IsGiftToken") as string;
            if (Val == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>是否启用储值卡</summary> 
        public static bool IsStoredCard()
        {
            string Val = GetSysPara("IsStoredCard") as string;
            if (Val == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>是否启用储值卡或赠品券</summary>
        public static bool IsStoredCardOrGiftToken()
        {
            // True when either the stored-card flag or the gift-token flag is the string "1".
            return (IsStoredCard() || IsGiftToken());
        }
        /// <summary>不用现金兑换，不直接使用储值卡或赠品券，就不显示对应的统计栏。</summary> 
        public static bool NotVisible()
        {
            // Always false; no setting is consulted.
            return false;
        }
        /// <summary>数量是否允许为小数</summary> 
        public static bool QuantityWithFraction()
        {
            bool isTrue = false;
            // The conversion to bool is left to Tools.GetBoolColumnValue.
            isTrue = Tools.GetBoolColumnValue(GetSysPara("QuantityWithFraction"));
            return isTrue;
        }
        /// <summary>生产日期是否显示</summary>
        public static bool HideBatchProductDate()
        {
            // Inverse of ShowBatchProductDate, so an absent key hides the date.
            return !GetBoolean("ShowBatchProductDate");
        }
        /// <summary>允许输入销售类型</summary> 
        public static bool InputSaleType()
        {
            // Checks the key directly before asking Tools, so an absent key gives false without
            // calling the helper. SerialNOManage and ManSerialNOQuantity below follow the same
            // pattern.
            if (!hSysPara.ContainsKey("InputSaleType")) { return false; }

            bool allowOpt = Tools.GetBoolSysPara("InputSaleType");
            return allowOpt;
        }
        /// <summary>启用序列号管理</summary> 
        public static bool SerialNOManage()
        {
            bool allowOpt = false;
            if (!hSysPara.ContainsKey("IsSerialNO")) { return allowOpt; }

            allowOpt = Tools.GetBoolSysPara("IsSerialNO");
            return allowOpt;
        }
        /// <summary>序列号手工输入数量</summary> 
        public static bool ManSerialNOQuantity()
        {
            bool ManSerialNOQuantity = false;
            if (!hSysPara.ContainsKey("ManSerialNOQuantity")) { return ManSerialNOQuantity; }
            ManSerialNOQuantity = Tools.GetBoolSysPara("ManSerialNOQuantity");
            return ManSerialNOQuantity;
        }
        //添加序列号严格控制判断，同时满足序列号，状态，数量控制三个条件(序列号管理，出入库严格序列号控制：状态，数量)
        public static bool SerialStrictManage()
        {
            bool rtn = false;
            // All three serial-number settings must read true through GetBoolean.
            if (GetBoolean("IsSerialNO") && GetBoolean("InOutVouchCtrlSN_Status") && GetBoolean("InOutVouchCtrlSN_Quantity"))
            {
                rtn = true;
            }
            return rtn;
        }
        //判断 是否设置E3器材管理
        public static bool IsPlanCount()
        { 
            bool rtn = false;
            if (GetBoolean("IsPlanCount"))
            {
                rtn = true;
            }
            return rtn;
        }
        //判断参数计划台数，如果未启用计划台数参数，则属性计划台数可见
        public static bool ShowPlanCount()
        {
            // Plan-count fields are visible exactly when the IsPlanCount setting is off or absent.
            bool rtn =!IsPlanCount();
            return rtn;
        }
        /// <summary>系统常量匹配替换</summary> 
        public static string MatchSystemParamString(string expr)
        {
            // Replaces each %Name% token, where Name is letters, digits or underscores, with that
            // setting's text. With StoreType "直营店", the text "%StoreType%" becomes "直营店"; unknown
            // or empty names stay as they are.
            if (expr == null || expr.Length <= 0) { return expr; }

            Regex re = new Regex(@"%\w+%");
            MatchEvaluator me = new MatchEvaluator(RegCallBack);

            return re.Replace(expr, me);
        }
        /// <summary>自定义回调函数</summary> 
        public static bool EvaluateExpression(string Expr, MatchEvaluator oCallBack)
        {
            // Returns true for an empty expression or a missing callback, and also when
            // substitution, compiling or evaluation throws. A condition that cannot be evaluated
            // therefore counts as met.
            bool rtn = true;
            if (Expr == null || Expr.Length <= 0 || oCallBack == null) { return rtn; }

            Expr = MatchExpressionString(Expr, oCallBack);
            try
            {
                // The expression runs against an empty document, so only literals, substituted
                // values and whatever the CustomXslContext supplies under the declared prefix can
                // affect the result.
                XPathDocument emptyDocument = new XPathDocument(new XmlTextReader("<Root></Root>", XmlNodeType.Document, null));
                XPathNavigator emptyNavigator = emptyDocument.CreateNavigator();
                CustomXslContext context = new CustomXslContext(new NameTable());
                context.AddNamespace( "selsaro", @"http://www.retail-expressions.example/retail");
                XPathExpression compiledExpression = emptyNavigator.Compile(Expr);
                compiledExpression.SetContext(context);
                // An XPath boolean is returned as is, a number is true when non-zero, and a string
                // must read "True" or "False", otherwise the conversion throws and the catch
                // yields true.
                rtn = System.Convert.ToBoolean(emptyNavigator.Evaluate(compiledExpression));
            }
            catch (System.Exception)
            {
                rtn = true;
            }
            return rtn;
        }
        /// <summary>表达式匹配替换</summary> 
        public static string MatchExpressionString(string expr, MatchEvaluator oCallBack)
        {
            if (expr == null || expr.Length <= 0 || oCallBack == null) { return expr; }

            // System settings are substituted first. The second pattern also allows dots, so
            // dotted tokens and any %Name% left unchanged by the first pass reach the caller's
            // callback.
            expr = MatchSystemParamString(expr);
            Regex re = new Regex(@"%[.\w]+%");
            return re.Replace(expr, oCallBack);
        }
        /// <summary>回调函数</summary> 
        public static string RegCallBack(Match omatch)
        {
            // Strips the surrounding percent signs, so "%StoreCode%" looks up "StoreCode". An
            // absent or empty value returns the token unchanged for a later pass.
            string strValue = omatch.Value.Substring(1, omatch.Value.Length - 2);
            object obj = GetSysPara(strValue);
            if (obj == null || obj.ToString().Length <= 0)
            {
                return omatch.Value;
            }
            return obj.ToString();
        }

        public static bool ExecuteParamLogic(string LogicName)
        {
            // A stored setting with this name takes priority and is read with GetBoolean.
            if (LogicName == null || LogicName.Length <= 0) { return false; }
            if (Contains(LogicName))
            {
                return GetBoolean(LogicName, false);
            }
            // Otherwise a public parameterless method of this class with that name, such as
            // "IsPreSale", is invoked by reflection and its result converted to bool. A name that
            // does not exist, or a method that throws, gives false.
            Type oType = (new SysPara()).GetType();
            if (oType == null) { return false; }
            bool isTrue = false;
            try
            {
                object obj = oType.InvokeMember(LogicName,
                    BindingFlags.InvokeMethod, null, new SysPara(), null);
                isTrue = System.Convert.ToBoolean(obj);
            }
            catch { isTrue = false; }
            return isTrue;
        }
        /// <summary>日期格式</summary> 
        public static string FormatDate()
        {
            // Falls back to "yyyy-MM-dd" when the setting is absent or empty; FormatDateTime below
            // does the same with "yyyy-MM-dd HH:mm:ss".
            object val = GetSysPara("DateFromat");
            if (val == null || val.ToString().Length <= 0)
            {
                return "yyyy-MM-dd";
            }
            return val.ToString();
        }
        /// <summary>日期时间格式</summary> 
        public static string FormatDateTime()
        {
            object val = GetSysPara("DateTimeFromat");
            if (val == null || val.ToString().Length <= 0)
            {
                return "yyyy-MM-dd HH:mm:ss";
            }
            return val.ToString();
        }
        /// <summary>零售价格式</summary>
        public static string FormatPrice()
        {
            // The digit setting sets the number of zeros after the point, so 2 gives "#0.00". The
            // other format methods follow the same rule with their own setting.
            return String.Format("#0.{0}", new string('0', Tools.GetIntSysPara("PriceDecimalDigits")));
        }
        /// <summary>会员积分格式</summary>
        public static string FormatVIPPoint()
        {
            return String.Format("#0.{0}", new string('0', Tools.GetIntSysPara("VIPPointDecimalDigits")));
        }
        /// <summary>数量格式</summary>
        public static string FormatQuantity()
        {
            return String.Format("#0.{0}", new string('0', Tools.GetIntSysPara("QuantityDecimalDigits")));
        }
        /// <summary>金额格式</summary>
        public static string FormatMoney()
        {
            return String.Format("#0.{0}", new string('0', Tools.GetIntSysPara("MoneyDecimalDigits")));
        }
        public static bool IsFreeItemsEnabled()
        {
            // True when any of the ten user-defined items has a non-empty name; evaluation stops
            // at the first one found.
            bool enabled = HasUserDefineItem(1)
                        || HasUserDefineItem(2)
                        || HasUserDefineItem(3)
                        || HasUserDefineItem(4)
                        || HasUserDefineItem(5)
                        || HasUserDefineItem(6)
                        || HasUserDefineItem(7)
                        || HasUserDefineItem(8)
                        || HasUserDefineItem(9)
                        || HasUserDefineItem(10);
            return enabled;
        }
        /// <summary>根据参数&quot;IsPhysic&quot;取得行业名称</summary> 
        public static string GetIndustryName()
        {
            // Starts from a default resource string and switches on IsPhysic: "1" and "2" select
            // the other two resource strings, and any other value keeps the default.
            string sIndustryName = UFIDA_Retail_Common.RES_STR_INFO_0003;
            object obj = GetSysPara("IsPhysic");
            if (obj == null)
            {
                return sIndustryName;
            }
            switch (obj.ToString())
            {
                case "1":
                    sIndustryName = UFIDA_Retail_Common.RES_STR_INFO_0004;
                    break;
                case "2":
                    sIndustryName = UFIDA_Retail_Common.RES_STR_INFO_0005;
                    break;
            }
            return sIndustryName;
        }
        //是否允许选择出货仓库
        public static bool IsShowRequireWarehouse()
        {
            string sSCMName = GetString("BackSystem");
            string sStoreType = GetString("StoreType");

            // The requiring warehouse can be chosen only for the three listed back systems and
            // only for directly-run stores or counters.
            if ((sSCMName == "DRP860" ||
                sSCMName == "U8SCM" ||
                sSCMName == "NC5X") &&
                (sStoreType == "直营店" || sStoreType == "直营专柜"))
            {
                return true;
            }
            return false;
        }
        /// <summary>收货方式为不开收款单时</summary> 
        public static bool IsPrintReceiptWithoutPayment()
        {
            // ReceiveMethod "1" means no receipt document; IsReceiverGathering below applies the
            // same test.
            string receiveMethod = GetString("ReceiveMethod");
            return (receiveMethod == "1");
        }
        /// <summary>收货方式为开收款单时</summary> 
        public static bool IsPrintReceiptWithPayment()
        {
            string receiveMethod = GetString("ReceiveMethod");
            return (receiveMethod == "2");
        }
        /// <summary>收货方式为开发票时</summary>
        public static bool IseInvoice()
        {
            // Only the exact text "0" disables invoicing, so an absent key (read as "") counts as
            // enabled.
            string eInvoice = GetString("IseInvoice");
            if (eInvoice == "0")
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>预售门店收款</summary> 
        public static bool IsReceiverGathering()
        {
            string receiveMethod = GetString("ReceiveMethod");
            return (receiveMethod == "1");
        }
        /// <summary>同时满足启用预售模式，和收货方式为不开收款单时</summary> 
        public static bool IsPreSaleAndGathering()
        {
            string receiveMethod = GetString("ReceiveMethod");
            // Requires the IsPreSale text "1" and ReceiveMethod "1" together.
            string Val = GetSysPara("IsPreSale").ToString();
            if (Val == "1" && receiveMethod == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>获取系统参数</summary> 
        public static Hashtable Parameters
        {
           
            get
            {
                // Returns the live table, not a copy, so changes made through it are visible to
                // every getter. It is null before the first AddSysPara call.
                return hSysPara;
            }
        }

        /// <summary>判断是否启用硬件管理</summary> 
        public static bool IsPosManage()
        { 
            // LoadStoreDefine stores the raw bit column, whose text is "True" or "False", so both
            // that form and "1" are accepted. An absent key reads as "" and gives false.
            string SysIsPosManage = GetSysPara("IsPosManage").ToString();
            if (SysIsPosManage.ToLower() == "true" || SysIsPosManage == "1")
            {
                return true;
            }
            return false;
        }

        /// <summary>判断是否生产日期批次管理</summary> 
        public static bool IsBatchManage()
        {
            // Same test as IsPosManage, applied to ShowBatchProductDate.
            string SysIsBatchManage = GetSysPara("ShowBatchProductDate").ToString();
            if (SysIsBatchManage.ToLower() == "true" || SysIsBatchManage == "1")
            {
                return true;
            }
            return false;
        }
        /// <summary>配送单从哪个仓库里配，自提固定就为门店默认配送仓库       
        /// 当批发配送单使用自定义项或启用硬件管理或启用生产批次时
        /// 此时批零配货只能在本门店做
        /// </summary> 
        public static bool IsFreeItemsAndPosEnabled()
        {
            //处理资料库中出现 ShowBatchProductDate参数显示时，本参数控制生产日期也不显示
            bool enabled = IsFreeItemsEnabled()
                         || IsPosManage()
                         || IsBatchManage();
            // True when any free item is enabled, position management is on or batch dates are
            // managed. In any of these cases wholesale distribution is limited to this store, as
            // the summary states.
            return enabled;
        }

        /// <summary>是否启用预售系统功能</summary>
        public static bool IsCanPreSale()
        {
            // Pre-sale counts as enabled for IsPreSaleMode "1" or "2" in a directly-run store.
            bool enabled = IsCanPreSaleOtherAccount() ||
                           IsCanPreSaleOtherStore();
            return enabled;
        }

        /// <summary>预售单批零是否，要求选择出货仓库</summary>
        public static bool IsShowShipmentStore()
        {
            // The shipment store is asked for when pre-sale is enabled or head-office delivery is
            // on; it is hidden only when both are off.
            if (!IsCanPreSale() &&
                !Tools.GetBoolSysPara("CenterDelivery"))
            {
                return false;
            }
            return true;
        }

        /// <summary>判断NC5X是否能预售及出库,添加是否跨账套预售,解决BUG0011605,BUG0011553,BUG0011555</summary>
        public static bool IsCanPreShipment()
        {
            // Same as IsCanPreSale, but only for the NC5X back system.
            bool enabled = (GetString("BackSystem") == "NC5X") && (IsCanPreSaleOtherAccount() ||
                           IsCanPreSaleOtherStore());
            return enabled;
        }

        /// <summary>DRP860下处理批发销售单的状态栏显示，增加方法供批发销售单调用</summary>
        public static bool IsShowBackSystemProcessState()
        {            
            // The back-office state column is shown only when downloads request it and the back
            // system is DRP860. The two methods below widen this to NC5X, or restrict it to NC5X
            // only.
            bool bShowBackProcessState = Tools.GetBoolColumnValue(GetSysPara("DownloadRequireBackProcessState"));

            string sSCMsysback = GetString("BackSystem"); 
            if (sSCMsysback == "DRP860")            
            {
                if (bShowBackProcessState)
                {
                    return true;
                }             
                
            }
            return false;
        }
        //DRP8NC下处理批发销售单的状态栏显显示添加NC BUG0011391
        //出货确认显示
        public static bool IsShowBackSystemProcessStateBoth()
        {
            bool bShowBackProcessState = Tools.GetBoolColumnValue(GetSysPara("DownloadRequireBackProcessState"));

            string sSCMsysback = GetString("BackSystem"); 
            if (sSCMsysback == "DRP860" || sSCMsysback == "NC5X")
            {
              if (bShowBackProcessState)
              {
                  return true;
              }

            }
            return false;
        }
        //NC下处理批零配货单的状态栏显显示添加NC 下载配货单参数BUG0011605,BUG0011553,BUG0011555
        public static bool IsShowBackSystemStateNC()
        {
            bool bShowBackProcessState = Tools.GetBoolColumnValue(GetSysPara("DownloadRequireBackProcessState"));

            string sSCMsysback = GetString("BackSystem");
            if (sSCMsysback == "NC5X")
            {
                if (bShowBackProcessState)
                {
                    return true;
                }

            }
            return false;
        }

        /// <summary>判读后台时DRP860（加盟店退货时是否备货）参数显示添加此方法</summary>
        public static bool IsBackSystemDRP860()
        {
            if (GetString("BackSystem") == "DRP860")
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>判读后台系统不是U8SCM，销售价格列的参数显示添加此方法</summary>
        public static bool IsNotU8SCM()
        {
            // An absent BackSystem reads as "", so this and IsNotDRP860 return true before the
            // settings are loaded.
            if (GetString("BackSystem") != "U8SCM")
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>判读后台系统不是DRP860销售价格列的参数显示添加此方法</summary>
        public static bool IsNotDRP860()
        {
            if (GetString("BackSystem") != "DRP860")
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>判断是否显示自销(针对NC5X处理直营店显示自销不受启用预售限制)</summary>
        public static bool IsShowSaleSelf()
        {
            // Self-sale is shown only for "直营店" with pre-sale on.
            bool IsPreSale = Tools.GetBoolColumnValue(GetSysPara("IsPreSale"));
            if (GetString("StoreType") == "直营店")
            {
                if (IsPreSale)
                {
                    return true;
                }
          
           }
            return false;
        }

        /// <summary>判断后台系统是否为NC添加此方法解决BUG0011605</summary>
        public static bool IsBackSystemNC5X()
        {
            if (GetString("BackSystem") == "NC5X")
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>判断后台系统是否不为NC添加此方法解决BUG0011605</summary>
        public static bool IsBackSystemNotNC5X()
        {
            if (GetString("BackSystem") != "NC5X")
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>判断后台系统是否为U8SCM添加此方法解决BUG0011603</summary>
        public static bool IsBackSystemU8SCM()
        {
            if (GetString("BackSystem") == "U8SCM")
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>判读后台系统时U8SCM或者DRP280或者是DRP860商品条码调入单中的出货仓库添加此方法</summary>
        public static bool IsShowVirtualPresell()
        {
            string sSCMsysback = GetString("BackSystem");
            string sIndustry = SysPara.GetIndustryName();
            // True for the three listed back systems; the industry name read above plays no part
            // in the result.
            if ((sSCMsysback == "DRP280" ||
                 sSCMsysback == "DRP860" ||
                 sSCMsysback == "U8SCM"))
            {
                return true;
            }
            return false;
        }
        /// <summary>判断门店汪类型是否为加盟店</summary> 
        public static bool IsStoreTypeJMD()
        {
            string sType = GetString("StoreType");
            // Exact match on the store-type text, so "加盟店" is the only match here and "直营店" is the
            // only match in IsStoreTypeZYD.
            if (sType == "加盟店")
            {
                return true;
            }
            return false;
        }
        /// <summary>判断门店汪类型是否为直营店</summary> 
        public static bool IsStoreTypeZYD()
        {
            string sType = GetString("StoreType");
            if (sType == "直营店")
            {
                return true;
            }
            return false;
        }
        /// <summary>判断是否允许部分销售增加欠款处理</summary> 
        public static bool IsOweSale()
        {
            bool bForbidOwe = GetBoolean("IsOweSale");
            return bForbidOwe;
        }
        /// <summary>会员卡积分是否联网</summary> 
        public static bool IsVipPointOnLine()
        {
            bool isOnLine = GetBoolean("VipPointOnLine");
            return isOnLine;
        }
        /// <summary>销售单是否可用金额作为支付方式（信用额度为PDA直营店且是否启用信用额度）</summary> 
        public static bool IsStoreDefineCreditManage()
        {
            // Credit payment requires the credit setting, a U8SCM back system and a "直营店" store
            // all at once.
            if (GetBoolean("IsCreditManage") && 
                GetString("BackSystem") == "U8SCM" &&
                GetString("StoreType") == "直营店")
            {
                return true;
            }
            return false;
        }
        /// <summary>判读后台系统添加后台系统为DRP860且门店类型为直营店</summary> 
        public static bool IsDRPZYD()
        {
            if (GetString("BackSystem") == "DRP860" &&
                GetString("StoreType") == "直营店")
            {
                return true;
            }
            return false;
        }
        //判断是否启用总部配送
        public static bool IsStoreDefineCenterDelivery()
        {
            // Head-office delivery counts only for "直营店", whatever the setting says for other
            // store types.
            if (GetBoolean("CenterDelivery") &&
                GetString("StoreType") == "直营店")
            {
                return true;
            }
            return false;
        }

        //当启用“VIP减账联网”参数时，VIP减账必须扫描商品条码，操作人员不能手工录商品编码；
        //当不启用“VIP减账联网”参数时，如果启用“VIP减账允许录入商品”，则VIP减账必须扫描商品条码，操作人员不能手工录商品编码，反之则必须手工录入商品编码
        public static bool IsSerialNOForVIPMinus()
        {
            // The condition reduces to VipPointOnLine or VIPMinusAllowInsertItem: either one makes
            // barcode scanning mandatory.
            if (GetBoolean("VipPointOnLine") || (!GetBoolean("VipPointOnLine") && GetBoolean("VIPMinusAllowInsertItem")))
            {
                return true;
            }
            return false;
        }
        private static void SpecialSysParaProcess()
        {
            // ShowZeroQuantityForPD is forced to true unless CheckSetoutNumber is "2" and a stored
            // value already reads false. An absent key counts as true through the default. For
            // example, CheckSetoutNumber "2" with a stored "0" is left false.
            if (GetString("CheckSetoutNumber") != "2" || GetBoolean("ShowZeroQuantityForPD", true))
            {
                AddSysPara("ShowZeroQuantityForPD", true);
            }
        }
        //预售门店并且启用进货处理中心返回显示BUG:0011671
        public static bool IsViewProMode()
        {
            // True only when both pre-sale and in-shop processing read true.
            bool bShowProMode = GetBoolean("IsPreSale") && GetBoolean("IsProcessInShop");
          return bShowProMode;
        }
        //启用“单据是否显示0数量单据”需要配置默认值，这样用户通过修改系统设置中得选项就可以改变相应单据，避免通过其他参数修改相应设置
        public static bool IsShowZeroQuantityData()
        {
            // Zero-quantity documents are shown only when CheckSetoutNumber is exactly "2".
            if (GetString("CheckSetoutNumber") == "2")
            {
                return true;
            }
            return false;
        }
        //门店定价参数时助手选择单据汇总量是否显示零售价并且不允许修改
        public static bool IsStorePriceManage()
        {
            // Any value other than "0", including "" for an absent key, counts as store price
            // management.
            if (GetString("fchrStorePriceManage") != "0")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 获取用户设置的相关参数
        /// </summary>
        public static void LoadUserSetting()
        {

            // Loads every saved user item as a text setting; a failure leaves the earlier keys in
            // place and is only logged.
            string commond = "SELECT fchrItem,fchrValue from UserSetting";
            try
            {
                DataTable dt = SqlAccess.ExecuteDataTable(ConnectionString, commond);
                string fchrItem;
                string fchrValue;
                foreach (DataRow row in dt.Rows)
                {
                    fchrItem = row["fchrItem"].ToString();
                    fchrValue = row["fchrValue"].ToString();
                    AddSysPara(fchrItem, fchrValue);
                }
            }
            catch (System.Exception e)
            {
                Logger.WriteLine(e.Message);
            }

        }
              
        public static void UpdateUserSetting(string fchrItem)
        {
            // The delete and insert run as one batch on one connection, so an item never has more
            // than one row after a successful call.
            string commond = @"delete from UserSetting where fchrItem=@item;
                                   insert into UserSetting(fchrItem,fchrValue) values(@item,@value);";
            SqlConnection conn = null;
            try
            {
                conn = new SqlConnection(ConnectionString);
                SqlAccess.Open(conn);
                using (SqlCommand cmd = new SqlCommand(commond, conn))
                {
                    cmd.CommandType = CommandType.Text;
                    // A null item name is sent as a database null instead of failing while the
                    // parameter is built.
                    cmd.Parameters.AddWithValue("@item", (object)fchrItem ?? DBNull.Value);
                    // Saves the item's current text from the table, or the text "20" when the item
                    // is absent or null.
                    cmd.Parameters.AddWithValue("@value", GetString(fchrItem, "20"));
                    cmd.ExecuteNonQuery();
                }
            }
            catch (System.Exception e)
            {
                Logger.WriteLine(e.Message);
            }
            finally
            {
                if (conn != null) { SqlAccess.Close(conn); }
            }
        }
        #endregion
    }
}
