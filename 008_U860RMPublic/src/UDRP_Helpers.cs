using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Xml;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public
{
    /// <summary>
    /// Shared helpers of the components: the login's connection, IDs read from the login XML
    /// (UserInfo), GUIDs from the database, Null conversions and error logging.
    /// </summary>
    [StandardModule]
    internal static class UDRP_Helpers
    {
        /// <summary>Text logged for an unexpected error.</summary>
        public static string myUnhandledError;

        /// <summary>Logs the VB Err object's error with the module and procedure names; nothing is raised.</summary>
        public static void RaiseError(ref string module_Renamed, ref string functionName)
        {
            Trace.WriteLine("Error Number:" + Information.Err().Number + "\r\nDescription:\r\n" + Information.Err().Description
                + "\r\nSource: \r\n" + Information.Err().Source + "\r\n[" + module_Renamed + "].[" + functionName + "]");
        }

        /// <summary>"" for Null or Nothing, otherwise the value itself.</summary>
        public static object NullToString(ref object varValue)
        {
            return varValue == null || varValue is DBNull ? "" : varValue;
        }

        /// <summary>0 for Null, Nothing or a value that is not numeric, otherwise the value itself.</summary>
        public static object NullToNumber(ref object varValue)
        {
            if (varValue == null || varValue is DBNull || !Information.IsNumeric(varValue)) return 0;
            return varValue;
        }

        static string LoginAttribute(string UserInfo, string name, string missing, ref string strErr)
        {
            strErr = "";
            XmlDocument login = new XmlDocument();
            try
            {
                login.LoadXml(UserInfo);
            }
            catch (XmlException)
            {
                strErr = "输入的XML格式用户信息字符串不正确";
                return "";
            }
            string value = login.DocumentElement.GetAttribute(name);
            if (value == "") strErr = missing;
            return value;
        }

        /// <summary>The organisation (account) ID of the login XML's OrgID attribute.</summary>
        public static string GetOrgID(string UserInfo, ref string strErr)
        {
            return LoginAttribute(UserInfo, "OrgID", "请在用户信息字符串指定机构ID！", ref strErr);
        }

        /// <summary>The user ID of the login, as the login component reads it.</summary>
        public static string GetUserID(string UserInfo, ref string strErr)
        {
            object[] args = new object[] { UserInfo, strErr, "", "" };
            bool[] copyBack = new bool[] { false, true, false, false };
            object id = NewLateBinding.LateGet(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""), null, "GetUserID", args, null, null, copyBack);
            if (copyBack[1]) strErr = Conversions.ToString(args[1]);
            return Conversions.ToString(id);
        }

        /// <summary>An open ADO connection to the login's database, or Nothing with strErr set.</summary>
        public static ADODB.Connection GetConn(string UserInfo, ref string strErr)
        {
            strErr = "";
            object[] args = new object[] { UserInfo, "", "", strErr };
            bool[] copyBack = new bool[] { false, false, false, true };
            string connectionString = Conversions.ToString(NewLateBinding.LateGet(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""), null, "GetConn", args, null, null, copyBack));
            if (copyBack[3]) strErr = Conversions.ToString(args[3]);
            if (Strings.Trim(strErr) != "") return null;
            ADODB.Connection connection = new ADODB.Connection();
            connection.ConnectionString = connectionString;
            connection.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
            connection.ConnectionTimeout = 600;
            connection.CommandTimeout = 600;
            connection.Open();
            return connection;
        }

        /// <summary>A new GUID from the database's NEWID().</summary>
        public static object GetGUID(ref ADODB.Connection cnn)
        {
            return cnn.Execute("select NewID()").Fields[0].Value;
        }

        public static object GetGUID_Net(ref SqlConnection cnn)
        {
            return UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteScalar(cnn, "select NewID()");
        }

        /// <summary>The local time with milliseconds, fields not padded ("2024-3-7 9:5:2.45").</summary>
        public static string getMSElTime()
        {
            DateTime now = DateTime.Now;
            return now.Year + "-" + now.Month + "-" + now.Day + " " + now.Hour + ":" + now.Minute + ":" + now.Second + "." + now.Millisecond;
        }
    }
}
