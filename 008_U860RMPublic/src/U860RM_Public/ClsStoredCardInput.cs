/*
 * Imports stored-value cards from XML rows into the database through a COM-visible serviced
 * component. SaveByExcel reads the caller's name and OrgID from the user XML and gets a connection
 * string by late-binding to a login object. It then inserts each Data/Row element into
 * StoredCardTempl, tagging every row with one fresh batch GUID. For each row it derives an
 * MD5-based check string over card code, account and amount, and DES-encrypts the amount and any
 * password with the class key. After the inserts, a stored procedure runs for that batch, and each
 * error row it returns is appended to ErrDesc.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using UFIDA.U8.DRP.Lib.Base.Common;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using U8RM_LanguageLib;

namespace U860RM_Public.U860RM_Public
{
    /// <summary>
    /// COM callers create this by its ProgId and call it through the _ClsStoredCardInput dispatch
    /// interface. TransactionOption.NotSupported keeps COM+ from enlisting it in a distributed
    /// transaction.
    /// </summary>
    [Guid("5685912E-DDCB-488A-9DDF-8BFF5631842A")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComClass("5685912E-DDCB-488A-9DDF-8BFF5631842A", "97783B22-28ED-432B-B257-4CB9AB6403CA", "5685912E-DDCB-488A-9DDF-8BFF5631842A")]
    [Transaction(TransactionOption.NotSupported)]
    [ProgId("U860RM_Public.ClsStoredCardInput")]
    public class ClsStoredCardInput : ServicedComponent, ClsStoredCardInput._ClsStoredCardInput
    {
        public const string ClassId = "5685912E-DDCB-488A-9DDF-8BFF5631842A";

        public const string InterfaceId = "97783B22-28ED-432B-B257-4CB9AB6403CA";

        public const string EventsId = "5685912E-DDCB-488A-9DDF-8BFF5631842A";

        private const string ErrUnknown = "未知错误";

        [Guid("97783B22-28ED-432B-B257-4CB9AB6403CA")]
        [ComVisible(true)]
        public interface _ClsStoredCardInput
        {
            /// <summary>
            /// Late-bound callers use dispatch number 1 for SaveByExcel. ErrDesc is passed by
            /// reference so the caller receives the messages appended to it.
            /// </summary>
            [DispId(1)]
            object SaveByExcel(string UserInfo, string strInXml, ref string ErrDesc);
        }

        private const string myUnhandledError = "U860RM_Public.ClsStoredCardInput";

        private object getms;

        /// <summary>
        /// Builds the check string stored in fchrCryString. It takes the MD5 of the input's ASCII
        /// bytes, turns the 16 hash bytes back into text, and Base64-encodes that text's
        /// default-encoding bytes. Any code that verifies the value must repeat this exact chain.
        /// </summary>
        private string crystring(string instring)
        {
            string result;
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            ASCIIEncoding asciiEncoding = new ASCIIEncoding();
            byte[] inputBytes = asciiEncoding.GetBytes(instring);
            byte[] hashBytes = md5.ComputeHash(inputBytes);
            // ASCII decoding maps every hash byte above 127 to '?', so the text that is
            // Base64-encoded is not a faithful copy of the raw hash.
            string hashText = asciiEncoding.GetString(hashBytes);
            result = Convert.ToBase64String(Encoding.Default.GetBytes(hashText));
            return result;
        }

        public ClsStoredCardInput()
        {
            getms = new GetMessage();
        }

        private const string desKey = "CHANGEME";

        /// <summary>
        /// DES-encrypts the default-encoding bytes of the text, using the framework's default CBC
        /// mode and PKCS7 padding. It returns the ciphertext as uppercase hex. For example, a
        /// 3-byte amount "100" pads to one 8-byte block and yields 16 hex characters.
        /// </summary>
        protected string Encrypt(string pToEncrypt, string sKey)
        {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            byte[] inputBytes = Encoding.Default.GetBytes(pToEncrypt);
            // DES requires an 8-byte key and IV. Both come from the same key string, so sKey must
            // be exactly 8 ASCII characters or these assignments throw.
            des.Key = Encoding.ASCII.GetBytes(sKey);
            des.IV = Encoding.ASCII.GetBytes(sKey);
            MemoryStream memoryStream = new MemoryStream();
            CryptoStream cryptoStream = new CryptoStream(memoryStream, des.CreateEncryptor(), CryptoStreamMode.Write);
            cryptoStream.Write(inputBytes, 0, inputBytes.Length);
            cryptoStream.FlushFinalBlock();
            StringBuilder builder = new StringBuilder();
            checked
            {
                byte[] encrypted = memoryStream.ToArray();
                byte value;
                // Each byte becomes two hex digits via X2, so the output length is always twice
                // the ciphertext length.
                for (int index = 0; index < encrypted.Length; index++)
                {
                    value = encrypted[index];
                    builder.AppendFormat("{0:X2}", value);
                }
                return builder.ToString();
            }
        }

        /// <summary>
        /// Replaces null with an empty string. SqlClient treats a parameter whose Value is null as
        /// not supplied, and the command would fail.
        /// </summary>
        private static void AddText(SqlCommand command, string name, string value)
        {
            command.Parameters.AddWithValue(name, value ?? "");
        }

        public object SaveByExcel(string UserInfo, string strInXml, ref string ErrDesc)
        {
            ProjectData.ClearProjectError();
            SqlConnection connection = null;
            object result = null;
            try
            {
                // The login object is created by COM ProgId. Its getConn_NET method turns the user
                // XML into a connection string further down.
                object loginInfo = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
                connection = new SqlConnection();
                MSXML2.DOMDocument dataDocument = new MSXML2.DOMDocumentClass();
                MSXML2.DOMDocument userDocument = new MSXML2.DOMDocumentClass();
                dataDocument.loadXML(strInXml);
                MSXML2.IXMLDOMNodeList rows = dataDocument.selectNodes("Data/Row");
                userDocument.loadXML(UserInfo);
                string userName = ((object)userDocument.documentElement.getAttribute("name")).ToString();
                string accountId = ((object)userDocument.documentElement.getAttribute("OrgID")).ToString();
                // One GUID is shared by every row in this call. The stored procedure later uses it
                // to pick out just this batch from StoredCardTempl.
                string mainId = Guid.NewGuid().ToString();

                object[] arguments = new object[] { UserInfo, "", "", ErrDesc };
                // The flags mark positions 0 (UserInfo) and 3 (ErrDesc) for copy-back. The values
                // are read back below only where LateGet leaves the flag true.
                bool[] copyBack = new bool[] { true, false, false, true };
                object connectionResult = NewLateBinding.LateGet(loginInfo, null, "getConn_NET", arguments, null, null, copyBack);
                if (copyBack[0])
                {
                    UserInfo = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(arguments[0]), typeof(string));
                }
                if (copyBack[3])
                {
                    ErrDesc = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(arguments[3]), typeof(string));
                }
                string connectionString = Conversions.ToString(connectionResult);
                connection = UDataProvider.GetConnection(connectionString);
                UDataProvider.OpenConnection(ref connection);

                // With no Data/Row nodes, lastIndex is -1, so the loop is skipped but the stored
                // procedure still runs for an empty batch.
                int lastIndex = checked(rows.length - 1);
                for (int rowIndex = 0; rowIndex <= lastIndex; rowIndex++)
                {
                    MSXML2.IXMLDOMElement element = (MSXML2.IXMLDOMElement)(object)rows.get_item(rowIndex);
                    string cardCode = Conversions.ToString((object)element.getAttribute("fchrStoredCardCode"));
                    string password = Conversions.ToString((object)element.getAttribute("fchrPassword"));
                    // An empty flotInitAmount becomes 0. Any other value is converted to double,
                    // so non-numeric text throws into the catch block.
                    double initAmount = Conversions.ToDouble(Interaction.IIf(Operators.ConditionalCompareObjectEqual((object)element.getAttribute("flotInitAmount"), "", false), 0, RuntimeHelpers.GetObjectValue((object)element.getAttribute("flotInitAmount"))));
                    string amountText = Conversions.ToString(initAmount);
                    // Example: card "ab1", OrgID "001" and amount 100 give the input "AB1001100".
                    // The card code and account are upper-cased, and the amount is in its
                    // Conversions.ToString form.
                    string checkString = crystring(cardCode.ToUpper() + accountId.ToUpper() + amountText);
                    string encryptedAmount = Encrypt(amountText, desKey);
                    string itemCode = Conversions.ToString((object)element.getAttribute("fchrItemCode"));
                    string customerName = Conversions.ToString((object)element.getAttribute("fchrCustomerName"));
                    string customerPhone = Conversions.ToString((object)element.getAttribute("fchrCustomerPhone"));
                    string customerCode = Conversions.ToString((object)element.getAttribute("fchrCustomerCode"));
                    string memo = Conversions.ToString((object)element.getAttribute("fchrMemo"));
                    string invalidDate = Conversions.ToString((object)element.getAttribute("fdtmInvalidDate"));
                    string orgCode = Conversions.ToString((object)element.getAttribute("fchrOrgCode"));
                    string orgSelectCode = Conversions.ToString((object)element.getAttribute("fchrOrgSelectCode"));
                    string storeCode = Conversions.ToString((object)element.getAttribute("fchrStoreCode"));
                    string state = Conversions.ToString((object)element.getAttribute("fintState"));
                    string storeCodes = Conversions.ToString((object)element.getAttribute("fchrStoreCodes"));
                    // Only this exact label (compared case-sensitively) marks the card state as 1.
                    // Every other value, including empty, becomes 0.
                    if (Operators.CompareString(state, "已销售", false) == 0)
                    {
                        state = "1";
                    }
                    else
                    {
                        state = "0";
                    }
                    string discount = Conversions.ToString((object)element.getAttribute("flotDiscount"));
                    // An empty password is stored as an empty string rather than encrypted.
                    string encryptedPassword = "";
                    if (Operators.CompareString(password, "", false) != 0)
                    {
                        encryptedPassword = Encrypt(password, desKey);
                    }

                    string sql = "INSERT INTO StoredCardTempl(fchrMainID,fchrStoredCardCode,fchrAccountID,flotInitAmount,flotAmount";
                    sql += ",fchrItemCode,fchrCustomerName,fchrCustomerPhone,fchrCustomerCode";
                    sql += ",fchrMemo,fchrCryString,fchrDESString,fchrPassword,fdtmInvalidDate,fchrOrgCode,fchrOrgSelectCode,fchrStoreCode,fintState,flotDiscount,fchrStoreSelectCode) ";
                    // @InitAmount fills both flotInitAmount and flotAmount, so each card's balance
                    // starts equal to its initial amount.
                    sql += " select  @MainID,@StoredCardCode,@AccountID,@InitAmount,@InitAmount,@ItemCode";
                    sql += " ,@CustomerName,@CustomerPhone,@CustomerCode,@Memo,@CryString,@DESString";
                    sql += " ,@Password,@InvalidDate";
                    sql += ",@OrgCode,@OrgSelectCode,@StoreCode,@State,@Discount,@StoreSelectCode";

                    // Each insert runs on its own connection call with no transaction here. If a
                    // later row fails, the rows already inserted stay in StoredCardTempl.
                    SqlCommand insertCommand = new SqlCommand(sql, connection);
                    AddText(insertCommand, "@MainID", mainId);
                    AddText(insertCommand, "@StoredCardCode", cardCode);
                    AddText(insertCommand, "@AccountID", accountId);
                    insertCommand.Parameters.AddWithValue("@InitAmount", initAmount);
                    AddText(insertCommand, "@ItemCode", itemCode);
                    AddText(insertCommand, "@CustomerName", customerName);
                    AddText(insertCommand, "@CustomerPhone", customerPhone);
                    AddText(insertCommand, "@CustomerCode", customerCode);
                    AddText(insertCommand, "@Memo", memo);
                    AddText(insertCommand, "@CryString", checkString);
                    AddText(insertCommand, "@DESString", encryptedAmount);
                    AddText(insertCommand, "@Password", encryptedPassword);
                    // An empty date is sent as DBNull so the column gets NULL instead of an empty
                    // string.
                    if (Operators.CompareString(invalidDate, "", false) == 0)
                    {
                        insertCommand.Parameters.AddWithValue("@InvalidDate", DBNull.Value);
                    }
                    else
                    {
                        AddText(insertCommand, "@InvalidDate", invalidDate);
                    }
                    AddText(insertCommand, "@OrgCode", orgCode);
                    AddText(insertCommand, "@OrgSelectCode", orgSelectCode);
                    AddText(insertCommand, "@StoreCode", storeCode);
                    AddText(insertCommand, "@State", state);
                    AddText(insertCommand, "@Discount", discount);
                    AddText(insertCommand, "@StoreSelectCode", storeCodes);
                    insertCommand.ExecuteNonQuery();
                }

                // The procedure receives the batch GUID, account and user. Any rows it returns are
                // treated as error messages read from the fchrError column.
                SqlCommand procedureCommand = new SqlCommand("exec s_U8RM_StoredCardInputByExcel @MainID, @AccountID, @UserName", connection);
                AddText(procedureCommand, "@MainID", mainId);
                AddText(procedureCommand, "@AccountID", accountId);
                AddText(procedureCommand, "@UserName", userName);
                DataTable errorTable = new DataTable();
                new SqlDataAdapter(procedureCommand).Fill(errorTable);
                if (errorTable.Rows.Count > 0)
                {
                    for (int errorIndex = 0; errorIndex < errorTable.Rows.Count; errorIndex++)
                    {
                        // "\\n" is a literal backslash followed by n, not a newline. Messages end
                        // up in one line separated by " \n ".
                        ErrDesc = ErrDesc + errorTable.Rows[errorIndex]["fchrError"].ToString() + " \\n ";
                    }
                }
                UDataProvider.CloseConnection(ref connection);
                connection = null;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref connection);
                connection = null;
                // Messages already gathered, for example from getConn_NET, are kept. The runtime
                // error description is used only when ErrDesc is still empty.
                if (Operators.CompareString(ErrDesc, "", false) == 0)
                {
                    ErrDesc = Information.Err().Description;
                }
                string source = myUnhandledError;
                string procedure = "Save Function";
                UDRP_Helpers.RaiseError(ref source, ref procedure);
                ProjectData.ClearProjectError();
            }
            // result is never assigned, so callers get null and must read ErrDesc to learn the
            // outcome.
            return result;
        }
    }
}
