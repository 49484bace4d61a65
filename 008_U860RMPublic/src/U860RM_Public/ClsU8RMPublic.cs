using System;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public
{
    /// <summary>
    /// Services the other components and the head office share: the database server's time,
    /// system parameters, last-modified stamps and the ERP access token's encryption.
    /// </summary>
    [ProgId("U860RM_Public.ClsU8RMPublic")]
    [ComVisible(true)]
    [Transaction(TransactionOption.Supported)]
    public class ClsU8RMPublic : ServicedComponent
    {
        /// <summary>The public key of the ERP's integration service (EAI), which reads the token.</summary>
        const string EaiPublicKey = "<RSAKeyValue><Modulus>hmjd9xIrcLH7o8KdQpUSntgRmgXcQH8yeVRpIvWhyNRWiAYXjECteXNwBbfCHbruvrk5S0u0oRh8F6xkujVtssOt0Pd41TBIJ7Wigk8KlzMRYLdd8jTmBuihZKx4i8QdMwwkI+sWOMvG5Bn3SlmbIZsC/1Z+FKQT8nh+BMVx4NU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

        /// <summary>The back-office database server's time, "yyyy-MM-dd HH:mm:ss"; a failure gives "" and ErrDesc.</summary>
        public string GetSysTime(ref object ErrDesc)
        {
            ErrDesc = "";
            try
            {
                object[] args = new object[] { "", "", "", ErrDesc };
                bool[] copyBack = new bool[] { false, false, false, true };
                string connectionString = Conversions.ToString(NewLateBinding.LateGet(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""), null, "getConn_NET", args, null, null, copyBack));
                if (copyBack[3]) ErrDesc = args[3];
                if (Conversions.ToString(ErrDesc) != "") return "";
                using (SqlConnection connection = UDataProvider.GetConnection(connectionString))
                {
                    return Conversions.ToString(UDataProvider.ExecuteScalar(connection, "select convert(varchar(19), getdate(), 120)"));
                }
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;
                return "";
            }
        }

        /// <summary>
        /// A system parameter (Setting.fchrValue by its fchrParamterCode) under the condition given
        /// (e.g. "fchrAccountID='...'"); DefaultValue when there is none.
        /// </summary>
        public object GetSysUserPara(ref ADODB.Connection Conn, string ParamCode, string StrWhere, object DefaultValue, ref string strErr)
        {
            try
            {
                ADODB.Command command = new ADODB.Command();
                command.let_ActiveConnection(Conn);
                command.CommandText = "select fchrValue from Setting with(nolock) where fchrParamterCode=?";
                // The condition comes from the caller as SQL text (ClsRetailPrice.GetPointBit), so it is joined as text.
                if (!string.IsNullOrEmpty(StrWhere)) command.CommandText += " and " + StrWhere;
                object recordsAffected;
                ADODB.Recordset rs = command.Execute(out recordsAffected, new object[] { ParamCode });
                if (rs.EOF || rs.Fields[0].Value is DBNull) return DefaultValue;
                return rs.Fields[0].Value;
            }
            catch (Exception ex)
            {
                strErr = ex.Message;
                return DefaultValue;
            }
        }

        /// <summary>
        /// Stamps a row's last-modified column (with the given time, or the server's time when it is
        /// ""), the row chosen by its key and an optional further condition.
        /// </summary>
        public bool UpdateLastModifyTime(SqlConnection Conn, string TableName, string FieldName, string ModifyTime, string KeyName, string KeyValue, string StrWhere, ref object ErrDesc)
        {
            try
            {
                StringBuilder sql = new StringBuilder("update [" + TableName + "] set [" + FieldName + "]=");
                sql.Append(string.IsNullOrEmpty(ModifyTime) ? "getdate()" : "@time");
                sql.Append(" where [" + KeyName + "]=@key");
                if (!string.IsNullOrEmpty(StrWhere)) sql.Append(" and " + StrWhere);
                using (SqlCommand command = new SqlCommand(sql.ToString(), Conn))
                {
                    if (Conn.State != ConnectionState.Open) Conn.Open();
                    if (!string.IsNullOrEmpty(ModifyTime)) command.Parameters.AddWithValue("@time", ModifyTime);
                    command.Parameters.AddWithValue("@key", KeyValue ?? "");
                    command.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;
                return false;
            }
        }

        /// <summary>The text encrypted with the ERP's public key (PKCS#1 v1.5), in Base64.</summary>
        public string RSAEncrypt(string content)
        {
            using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider())
            {
                rsa.FromXmlString(EaiPublicKey);
                return Convert.ToBase64String(rsa.Encrypt(Encoding.UTF8.GetBytes(content), false));
            }
        }
    }
}
