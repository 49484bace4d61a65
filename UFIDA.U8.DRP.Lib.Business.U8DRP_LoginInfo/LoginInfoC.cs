using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Xml;
using UFIDA.Retail.DataExchange;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_LoginInfo
{
    /// <summary>
    /// The login component that the back-office components create by ProgId: it gives the
    /// connection strings of a login (the UserInfo XML) and the user it names. The databases are the
    /// head office's settings: the back-office and U8DRP_DataBase databases of the data-exchange
    /// server's configuration (ServerConfig), or, where that can't be read, the appSettings
    /// backConnectionString and databaseConnectionString of the running application. The enterprise
    /// database U8DRP_EntData sits beside the back-office database.
    /// </summary>
    [ProgId("U8DRP_LoginInfo.LoginInfoC")]
    [ComVisible(true)]
    public class LoginInfoC
    {
        const string EntDataBase = "U8DRP_EntData";

        /// <summary>The back-office (account) database, for SqlClient.</summary>
        public string getConn_NET(string UserInfo, object InXml, object OutXml, ref object ErrDesc)
        {
            return Settings(ref ErrDesc, c => c.GetBackConnectionString(), "backConnectionString");
        }

        /// <summary>The back-office database, for ADO (OLE DB).</summary>
        public string GetConn(string UserInfo, object InXml, object OutXml, ref object ErrDesc)
        {
            return OleDb(getConn_NET(UserInfo, InXml, OutXml, ref ErrDesc));
        }

        /// <summary>The enterprise database (U8DRP_EntData), for SqlClient.</summary>
        public string getEntConn_Net(string UserInfo, object InXml, object OutXml, ref object ErrDesc)
        {
            string back = getConn_NET(UserInfo, InXml, OutXml, ref ErrDesc);
            if (back == "") return "";
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(back);
            builder.InitialCatalog = EntDataBase;
            return builder.ConnectionString;
        }

        /// <summary>The enterprise database, for ADO (OLE DB).</summary>
        public string GetEntConn(string UserInfo, object InXml, object OutXml, ref object ErrDesc)
        {
            return OleDb(getEntConn_Net(UserInfo, InXml, OutXml, ref ErrDesc));
        }

        /// <summary>The template database (U8DRP_DataBase), for ADO (OLE DB).</summary>
        public string getTemplateConn(string UserInfo, object InXml, object OutXml, ref object ErrDesc)
        {
            return OleDb(Settings(ref ErrDesc, c => c.GetDataBaseConnectionString(), "databaseConnectionString"));
        }

        /// <summary>The user ID of the login XML (its uid or UserID attribute).</summary>
        public string GetUserID(string UserInfo, ref object ErrDesc, object InXml, object OutXml)
        {
            XmlDocument login = new XmlDocument();
            try
            {
                login.LoadXml(UserInfo);
            }
            catch (XmlException)
            {
                ErrDesc = "输入的XML格式用户信息字符串不正确";
                return "";
            }
            string id = login.DocumentElement.GetAttribute("uid");
            return id != "" ? id : login.DocumentElement.GetAttribute("UserID");
        }

        static string Settings(ref object ErrDesc, Func<ServerConfig, string> fromConfig, string appSetting)
        {
            try
            {
                return fromConfig(ServerConfig.GetConfigObject());
            }
            catch (Exception ex)
            {
                string connectionString = ConfigurationManager.AppSettings[appSetting];
                if (!string.IsNullOrEmpty(connectionString)) return connectionString;
                ErrDesc = ex.Message;
                return "";
            }
        }

        static string OleDb(string connectionString)
        {
            return connectionString == "" ? "" : "Provider=SQLOLEDB.1;" + connectionString;
        }
    }
}
