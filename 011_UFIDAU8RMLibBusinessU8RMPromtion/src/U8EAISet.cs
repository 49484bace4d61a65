using System;
using UFIDA.U8.DRP.Lib.Base.ComPlus;
using System.Runtime.InteropServices;
using System.Data.SqlClient;
using System.Xml;
using System.Web.Services.Protocols;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    /// <summary>
    /// U8EAI设置
    /// </summary>
    [ProgId("U8RM_PromtionNet.U8EAISet")]
    [ComVisible(true)]
    [System.EnterpriseServices.Transaction(System.EnterpriseServices.TransactionOption.NotSupported)]
    [Guid("8C528C06-113C-4B3F-2569-9E88FECB3B88")]
    public class U8EAISet : U8DRP_ComPlusBase,IU8EAISet
    {

        /// <summary>
        /// 获取账套数据源信息
        /// </summary>
        /// <param name="userinfo">用户信息</param>
        /// <param name="innerxml">参数
        /// 1.server-ip及端口,如果不填则从数据库读取U8服务器
        /// </param>
        /// <param name="error">如果错误的话返回错误信息</param>
        /// <returns>账套数据源信息</returns>
        public string GetAccDataSources(string userinfo, string innerxml,ref string error)
        {
            string server = "";
            string result = "";
            // error is cleared first, so a caller reusing the variable sees no stale message
            // unless the service or an exception sets one.
            error = "";

            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(innerxml);
                server = xmlDoc.DocumentElement.GetAttribute("server");
                // An empty or missing server attribute triggers the database lookup. getU8IP
                // returns an empty string on any failure, and that empty value is still used to
                // build the URL.
                if (server == "")
                    server = getU8IP(userinfo);

                U8CCLoginService uccLoginService = new U8CCLoginService();
                uccLoginService.Url = "http://" + server + "/U8Application/u8ccloginservice.asmx";
                // The server value goes both into the URL and into the call as an argument. result
                // and error are filled by the service through ref.
                uccLoginService.GetAccDataSources(server, ref result,ref error);

            }
            catch (Exception exc)
            {
                error = exc.Message;
            }
            return result;
        }

        public void ConfigureProxy(HttpWebClientProtocol protocol, string RemoteHost)
        {
            if (RemoteHost != null)
            {
                Uri ru = new Uri(RemoteHost);
                Uri lu = new Uri(protocol.Url);
                Uri combinedUri = new Uri(ru, lu.AbsolutePath);
                protocol.Url = combinedUri.AbsoluteUri;
            }
        }
        /// <summary>
        /// 获取电商登录信息
        /// </summary>
        /// <param name="userinfo">用户信息</param>
        /// <param name="innerxml">参数
        /// 1.server-ip及端口
        /// </param>
        /// <param name="error">如果错误的话返回错误信息</param>
        /// <returns>电商登录信息</returns>
        public string GetEAILoginInfo(string userinfo, string innerxml,ref string error)
        {
            string server = "";
            string result = "";
            error = "";

            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(innerxml);
                server = xmlDoc.DocumentElement.GetAttribute("server");

                U8CCLoginService uccLoginService = new U8CCLoginService();

                if (server == "")
                    server = getU8IP(userinfo);

                uccLoginService.Url = "http://" + server + "/U8Application/u8ccloginservice.asmx";
                uccLoginService.GetEAILoginInfo(ref result,ref error);

            }
            catch (Exception exc)
            {
                error = exc.Message;
            }
            return result;
        }

        // 获取U8IP
        public string getU8IP(string userinfo)
        {
            string resultxml = "";

            // Three-part names read from UFIDA_U8_RetailCDXS whatever the connection's current
            // database is. NOLOCK reads without waiting on locks, so an uncommitted value may be
            // returned.
            string sql = "select value from UFIDA_U8_RetailCDXS..connparam with(nolock) where name='ServerName' and id in (select id from UFIDA_U8_RetailCDXS..DataSource with(nolock)   where name = 'u8scm') ";

            try
            {
                DBHelp dbhelp = new DBHelp();

                SqlDataReader reader = dbhelp.ExecBackReader(sql, userinfo);
                // Only the first matching row is read; with no row the method returns an empty
                // string.
                if (reader.Read())
                {
                    resultxml = reader["value"].ToString();
                }

            }
            catch (Exception)
            {
            }
            // Any failure, such as a missing database or table, is swallowed, so callers get an
            // empty string and cannot tell an error from a missing setting.
            return resultxml;
        }
        /// <summary>
        /// 设置电商登录信息
        /// </summary>
        /// <param name="userinfo">用户信息</param>
        /// <param name="innerxml">参数
        /// 1.server-ip及端口
        /// 2.user 用户
        /// 3.password 密码
        /// 4.datasource 数据源
        /// </param>
        /// <returns>电商登录信息</returns>
        public string SetEAILoginInfo(string userinfo, string innerxml)
        {
            string error = "";
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                U8CCLoginService uccLoginService = new U8CCLoginService();
                xmlDoc.LoadXml(innerxml);
                string server = xmlDoc.DocumentElement.GetAttribute("server");
                if (server == "")
                    server = getU8IP(userinfo);
                string user = xmlDoc.DocumentElement.GetAttribute("user");
                string pwd = xmlDoc.DocumentElement.GetAttribute("oldpassword");
                // A non-empty oldpassword attribute takes precedence; password is used only when
                // oldpassword is missing or empty.
                if (string.IsNullOrEmpty(pwd))
                    pwd = xmlDoc.DocumentElement.GetAttribute("password");
                string dataSource = xmlDoc.DocumentElement.GetAttribute("datasource");
                uccLoginService.Url = "http://" + server + "/U8Application/u8ccloginservice.asmx";
                uccLoginService.SetEAILoginInfo(server, user, pwd, dataSource, ref error);
            }
            catch (Exception exc)
            {
                error = exc.Message;
            }
            // The outcome is returned as a SubCond element whose ErrDesc holds the error text. It
            // is empty when neither the service nor an exception set one.
            return "<SubCond ErrDesc='" + error + "' />";
        }
        /// <summary>
        /// 注册帐套
        /// </summary>
        /// <param name="userinfo">用户信息</param>
        /// <param name="innerxml">参数
        /// 1.sysCode系统编码
        /// 2.sysName系统名称
        /// 3.dataSource应用程序数据源
        /// 4.server-ip及端口
        /// 5.accCode当前帐套号
        /// 6.accName当前帐套名称
        /// </param>
        /// <returns>注册结果信息</returns>
        public string RegisterAcc(string userinfo, string innerxml)
        {
            string sysCode = "";//系统编码
            string sysName = "";//系统名称
            string dataSource = "";//应用程序数据源
            string server = "";//U8服务器
            string accCode = "";//帐套号
            string accName = "";//帐套名称
            string outputxml = "";
            string strExp = "";

            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(innerxml);
                sysCode = xmlDoc.DocumentElement.GetAttribute("sysCode");
                sysName = xmlDoc.DocumentElement.GetAttribute("sysName");
                dataSource = xmlDoc.DocumentElement.GetAttribute("dataSource");
                server = xmlDoc.DocumentElement.GetAttribute("server");
                if (server == "")
                    server = getU8IP(userinfo);
                accCode = xmlDoc.DocumentElement.GetAttribute("accCode");
                accName = xmlDoc.DocumentElement.GetAttribute("accName");

                U8CCLoginService uccLoginService = new U8CCLoginService();
                uccLoginService.Url = "http://" + server + "/U8Application/u8ccloginservice.asmx";

                uccLoginService.RegisterAcc(sysCode, sysName, dataSource, server, accCode, accName, ref outputxml, ref strExp);
            }
            catch (Exception exc)
            {
                strExp = exc.Message;
            }
            // The reply carries only strExp, as the ErrDesc attribute. An empty ErrDesc means
            // neither the service nor an exception reported an error.
            return "<SubCond ErrDesc='" + strExp + "' />";
        }
    }
}
