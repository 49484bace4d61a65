/*
 * Opens a front-end application's .config file at an explicit path and derives from its
 * appSettings the install folder, whether the store works through a data service, whether the
 * configured database server is this machine, and the UI culture. The constructor sets m_OnLine
 * and m_IsLocal, and GetLastDateTime later uses them to choose between a fixed version label and a
 * query against the front database. In the query path, GetConnectionString reads the server
 * settings, Base64-decodes the stored password, builds a SQL Server connection string and reads
 * SysVersion and DataBaseDateTime from the Setting table. MainVersion stays empty until one of
 * those two methods has run.
 */
using System;
using System.Text;
using System.Configuration;
using System.IO;
using System.Data.SqlClient;
using System.Net;

namespace UFIDA.Retail.HotFix
{
    /// <summary>
    /// 读取前置机应用程序配置文件，获取前置机版本信息
    /// </summary>
    public class FrontConfigurationReader
    {
        /// <summary>
        /// Mapped configuration opened once in the constructor; every later settings read goes
        /// through its AppSettings.
        /// </summary>
        Configuration frontConfiguration;
        /// <summary>
        /// Fallback for any timestamp missing from the config or from the Setting table.
        /// </summary>
        private DateTime C_MinDateTime = new DateTime(2009, 10, 20);

        private string m_InstallPath = string.Empty; 
        public string InstallPath
        {
            get { return m_InstallPath; }
            set { m_InstallPath = value; }
        }
        private string m_MainVersion = string.Empty;
        public string MainVersion
        {
            get { return m_MainVersion; }
            set { m_MainVersion = value; }
        }
        private bool m_OnLine; 
        public bool OnLine
        {
            get { return m_OnLine; }
            set { m_OnLine = value; }
        }
        /// <summary>
        /// Starts true, but the constructor always overwrites it with the result of
        /// GetIsLocalDatabase.
        /// </summary>
        private bool m_IsLocal = true;
        public bool IsLocal
        {
            get { return m_IsLocal; }
            set { m_IsLocal = value; }
        }

        private string m_UICultureName = "";
        public string UICultureName
        {
            get { return m_UICultureName; }
            set { m_UICultureName = value; }
        }

        public FrontConfigurationReader(string frontConfigurationFilePath)
        {
            ExeConfigurationFileMap frontMap = new ExeConfigurationFileMap();
            frontMap.ExeConfigFilename = frontConfigurationFilePath;
            frontConfiguration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(frontMap, ConfigurationUserLevel.None);
            // The config is expected inside a bin folder: for C:\Shop\bin\Front.exe.config the
            // directory is C:\Shop\bin, and cutting the last four characters leaves C:\Shop; a
            // directory shorter than four characters makes Substring throw.
            m_InstallPath = Path.GetDirectoryName(frontConfigurationFilePath);
            m_InstallPath = m_InstallPath.Substring(0, m_InstallPath.Length - 4); //去掉\bin

            //如果useDataService为true，则为在线店铺
            if (frontConfiguration.AppSettings.Settings["useDataService"] != null)
            {
                // Convert.ToBoolean accepts only true/false text in any case and throws on
                // anything else; a missing key leaves OnLine false.
                m_OnLine = Convert.ToBoolean(frontConfiguration.AppSettings.Settings["useDataService"].Value);
            }
            // Must run after the config is loaded; GetIsLocalDatabase may resolve this machine's
            // name through DNS, so construction can wait on name resolution.
            m_IsLocal = GetIsLocalDatabase();

            if (frontConfiguration.AppSettings.Settings["UICultureName"] != null)
            {
                this.m_UICultureName = frontConfiguration.AppSettings.Settings["UICultureName"].Value;
            }
        }

        /// <summary>
        /// 获取最后的操作时间
        /// 分别是FileDateTime， DataBaseDateTime， TemplateDateTime
        /// </summary>
        /// <param name="fileDateTime"></param>
        /// <param name="dataBaseDateTime"></param>
        /// <param name="templateDateTime"></param>
        internal string GetLastDateTime(ref DateTime fileDateTime, ref DateTime dataBaseDateTime, ref DateTime templateDateTime)
        {
            // Values are parsed with the current culture; an absent key falls back to
            // C_MinDateTime.
            if (frontConfiguration.AppSettings.Settings["fileDateTime"] != null)
            {
                fileDateTime = Convert.ToDateTime(frontConfiguration.AppSettings.Settings["fileDateTime"].Value);
            }
            else
            {
                fileDateTime = C_MinDateTime;
            }
            if (frontConfiguration.AppSettings.Settings["templateDateTime"] != null)
            {
                templateDateTime = Convert.ToDateTime(frontConfiguration.AppSettings.Settings["templateDateTime"].Value);
            }
            else
            {
                templateDateTime = C_MinDateTime;
            }
            //如果useDataService为true，则为在线店铺
            //      如果是没有采用数据服务，且数据库为本地数据库，则读取本地数据库的版本号，
            //      否则，因为不方便和远程数据库建立联系，所以将版本号、DataBaseDateTime赋为默认值；
            if (m_OnLine || !m_IsLocal)
            {
                // Online or remote stores get a fixed label instead of a queried version,
                // dataBaseDateTime keeps the caller's value, and the result is null rather than a
                // connection string.
                m_MainVersion = (m_OnLine ? "在线门店" : "业务员端");
                return null;
            }
            else
            {
                // Local stores without the data service return the connection string (empty when
                // SSPI is absent) and get MainVersion and dataBaseDateTime from the database.
                return GetConnectionString(ref dataBaseDateTime);
            }
        }
        /// <summary>
        /// 增加ref参数dataBaseDateTime，获取上一次应用补丁是DataBaseDateTime
        /// </summary>
        /// <param name="dataBaseDateTime"></param>
        /// <returns></returns>
        internal string GetConnectionString(ref DateTime dataBaseDateTime)
        {
            // Without the SSPI key nothing is queried: the result is an empty string and
            // MainVersion and dataBaseDateTime are left untouched.
            if (frontConfiguration.AppSettings.Settings["SSPI"] == null)
            {
                return string.Empty;
            }
            bool sspi = Convert.ToBoolean(frontConfiguration.AppSettings.Settings["SSPI"].Value);
            // Only SSPI is checked for presence; these four keys are read directly.
            string server = frontConfiguration.AppSettings.Settings["databaseServer"].Value;
            string database = frontConfiguration.AppSettings.Settings["databaseName"].Value;
            string userName = frontConfiguration.AppSettings.Settings["databaseUserName"].Value;
            // The key name is used exactly as written; Decrypt turns its Base64 value back into
            // text.
            string password = Decrypt(frontConfiguration.AppSettings.Settings["databasePassowrd"].Value);
            string connectionString = GetConnectionString(sspi, server, database, userName, password);

            using (SqlConnection frontConnection = new SqlConnection(connectionString))
            {
                // Both queries share this one open connection, which the using block closes after
                // the second.
                frontConnection.Open();
                string querySql = "SELECT fchrValue FROM Setting WHERE fchrCode='SysVersion'";
                using (SqlCommand sqlCommand = new SqlCommand(querySql, frontConnection))
                {
                    object versionObj = sqlCommand.ExecuteScalar();
                    if (versionObj != null)
                    {
                        m_MainVersion = versionObj.ToString();
                    }
                    else
                    {
                        // No SysVersion row gives the fixed unknown label.
                        m_MainVersion = "未知";
                    }
                }
                querySql = "SELECT fchrValue FROM Setting WHERE fchrCode='DataBaseDateTime'";
                using (SqlCommand sqlCommand = new SqlCommand(querySql, frontConnection))
                {
                    object versionObj = sqlCommand.ExecuteScalar();
                    if (versionObj != null)
                    {
                        // The stored value is converted with the current culture.
                        dataBaseDateTime = Convert.ToDateTime(versionObj);
                    }
                    else
                    {
                        dataBaseDateTime = C_MinDateTime;
                    }
                }
            }
            return connectionString;
        }

        #region Constantee
        /// <summary>
        /// Requires a non-blank server and database, plus a user name for SQL logins, and returns
        /// null when any requirement fails; the password is not checked, so an empty one still
        /// yields a string. Example: (false, "SRV", "Shop", "sa", "x") gives DATA
        /// SOURCE=SRV;INITIAL CATALOG=Shop;user id=sa;password=x;Connect Timeout=30.
        /// </summary>
        public string GetConnectionString(bool SSPIEnabled, string server, string databaseName, string userName, string password)
        {
            string connectionString = "";

            if (SSPIEnabled == false)
            {
                if (null == server || server.Trim().Length <= 0 || null == userName || userName.Trim().Length <= 0 || null == databaseName || databaseName.Trim().Length <= 0)
                {
                    return null;
                }
                connectionString = string.Format("DATA SOURCE={0};INITIAL CATALOG={1};user id={2};password={3};Connect Timeout=30", server, databaseName, userName, password);
                return connectionString;
            }
            else
            {
                if (null == server || server.Trim().Length <= 0 || null == databaseName || databaseName.Trim().Length <= 0)
                {
                    return null;
                }
                // Windows authentication ignores userName and password.
                connectionString = string.Format("DATA SOURCE={0}; INITIAL CATALOG={1};Integrated Security=SSPI;Connect Timeout=30", server, databaseName);
                return connectionString;
            } 

        }

        public string Decrypt(string text)
        {
            if (text == null)
            {
                return null;
            }
            // Plain Base64 decoding into UTF-8 text; input that is not valid Base64 throws
            // FormatException.
            return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text));
        }

        /// <summary>
        /// 判断是否是本地数据库
        /// </summary>
        /// <returns></returns>
        public bool GetIsLocalDatabase()
        {
            if (frontConfiguration.AppSettings.Settings["databaseServer"] == null)
            {
                // A missing databaseServer key counts as remote, which makes GetLastDateTime skip
                // the database.
                return false;
            }
            string server = frontConfiguration.AppSettings.Settings["databaseServer"].Value;
            bool isLocalDatabase = IsLocalDatabase(server);
            return isLocalDatabase;
        }

        /// <summary>
        /// 检查传入的服务器名称是否是本机
        /// </summary>
        /// <param name="databaseServer"></param>
        /// <returns></returns>
        public bool IsLocalDatabase(string databaseServer)
        {
            //如果是"."
            if (databaseServer.StartsWith("."))
            {
                // Covers "." and ".\instance" forms.
                return true;
            }

            //如果以"(local)"打头
            if (databaseServer.ToLower().StartsWith("(local)"))
            {
                return true;
            }

            string server = databaseServer;
            //如果用户指定的数据库服务器为"machinename\sqldb2005"
            if (databaseServer.Contains("\\"))
            {
                // Keeps only the host part: HOST\SQL2005 becomes HOST.
                server = server.Substring(0, server.IndexOf("\\"));
            }

            //用户指定的数据库服务器地址可能是计算机名，可能是机器的IP，也可能是机器的域名。

            //当服务器是本机的名字
            if (server.ToLower() == Environment.MachineName.ToLower())
            {
                return true;
            }

            //判断是否服务器名是否是本机IP
            IPAddress[] ipaddresses = Dns.GetHostAddresses(Environment.MachineName);
            // Addresses come from resolving this machine's name and are compared as exact strings,
            // so a server given by a domain name other than the bare machine name reaches false.
            foreach (IPAddress ipaddress in ipaddresses)
            {
                if (ipaddress.ToString() == server)
                {
                    return true;
                }
            }

            return false;
        }
        #endregion
    }
}
