using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>
    /// The store's side of an online call, as its operators make it: the filter XML (encrypted
    /// where the handler expects it), WSOnline.GetResult, then the Error or the data set of the
    /// reply; and the back-office database the head office answers from.
    /// </summary>
    internal static class HeadOffice
    {
        public const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";

        /// <summary>The store's settings that its client and its operators read: the head office's address, no proxy.</summary>
        static HeadOffice()
        {
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            SysPara.AddSysPara("ProxyDomain", "");
            SysPara.AddSysPara("ProxyUser", "");
            SysPara.AddSysPara("ProxyPwd", "");
            SysPara.AddSysPara("UICultureName", "zh-CN");
        }

        public static string Filter(string field, object value)
        {
            return string.Format("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>", field, System.Security.SecurityElement.Escape(Convert.ToString(value)));
        }

        public static string Call(string handlerID, string queryXml, bool encrypt)
        {
            return new WSOnline().GetResult(handlerID, encrypt ? DESCryptoServiceHelper.Encrypt(queryXml) : queryXml);
        }

        /// <summary>The reply's error text, or null when it carries none.</summary>
        public static string Error(string reply)
        {
            if (string.IsNullOrEmpty(reply) || !reply.Contains("<Error>")) return null;
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.LoadXml(reply);
            return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(doc.DocumentElement.SelectSingleNode("Error").InnerText));
        }

        public static DataTable Table(string reply)
        {
            Assert.Null(Error(reply));
            return NetworkUtility.DecodeDataSet(reply).Tables[0];
        }

        public static object Scalar(string sql, params object[] nameValues)
        {
            using (SqlConnection conn = new SqlConnection(BackOffice))
            using (SqlCommand cmd = Command(conn, sql, nameValues))
            {
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        public static void Execute(string sql, params object[] nameValues)
        {
            using (SqlConnection conn = new SqlConnection(BackOffice))
            using (SqlCommand cmd = Command(conn, sql, nameValues))
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        private static SqlCommand Command(SqlConnection conn, string sql, object[] nameValues)
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1] ?? DBNull.Value);
            }
            return cmd;
        }

        private static class Assert
        {
            public static void Null(string error)
            {
                Xunit.Assert.True(error == null, "head office answered: " + error);
            }
        }
    }
}
