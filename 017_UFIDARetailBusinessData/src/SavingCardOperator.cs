/*
 * Settles payments made with stored-value cards. Every method walks a Hashtable keyed by
 * settlement method ID. Its values are DataTables of card rows with the columns cardacode,
 * flaotMoney and balanceValue, and the methods skip non-table values and blank card codes.
 * InsertSavingCardConsumeNote records each row inside the caller's transaction, ConsumeOperator
 * batches the rows into one request to the StoredCard online handler, and WriteCard puts the new
 * balance on the IC card in the reader. The static password and query methods share Filter, which
 * builds the request XML, and Call, which sends it and turns a returned Error node into a message.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.Business.Data
{
    /// <summary>
    /// 储值卡结算：付款用的储值卡（结算方式ID → 卡的使用明细表，列 cardacode 卡号、flaotMoney 金额、
    /// balanceValue 余额）记入 SavingCardConsumeNote，在总部储值卡系统（在线服务 StoredCard）中消费或退回，
    /// 脱机储值卡把新余额写入IC卡；以及卡密码校验、修改和卡资料查询。
    /// </summary>
    public class SavingCardOperator
    {
        /// <summary>
        /// Handler name passed to WSOnline.GetResult on every online request made by Call.
        /// </summary>
        private const string handlerID = "StoredCard";

        /// <summary>
        /// 储值卡操作
        /// </summary>
        public enum OperateType
        {
            /// <summary>消费（扣款）</summary>
            消费,
            /// <summary>退货（退回卡中）</summary>
            退货,
            /// <summary>消费</summary>
            Consume,
            /// <summary>挂单（不扣款）</summary>
            HangUp,
            /// <summary>生成未售出的零售单（退回卡中）</summary>
            CREATE_UNSOLD_RETAILVOUCH,
            /// <summary>生成已售出的零售单（扣款）</summary>
            CREATE_SOLD_RETAILVOUCH,
            /// <summary>发货退回（退回卡中）</summary>
            ShipmentBack,
            /// <summary>保存零售单（扣款）</summary>
            SaveRetailVouch
        }

        #region 本地消费记录
        /// <summary>
        /// 把每张卡的使用记入 SavingCardConsumeNote：余额为使用后的余额（退回时加回）
        /// </summary>
        public bool InsertSavingCardConsumeNote(IDbTransaction transaction, string gatheringVouchID, Hashtable savingCards,
            bool isBack, ref bool isContinue, ref string message)
        {
            // A missing voucher ID or no card table means there is nothing to record, and this
            // counts as success so the caller carries on.
            if (string.IsNullOrEmpty(gatheringVouchID) || savingCards == null)
            {
                return true;
            }
            try
            {
                DateTime now = DateTime.Now;
                foreach (DictionaryEntry entry in savingCards)
                {
                    DataTable dt = entry.Value as DataTable;
                    if (dt == null)
                    {
                        continue;
                    }
                    foreach (DataRow row in dt.Rows)
                    {
                        string cardCode = Tools.GetStringColumnValue(row["cardacode"]).Trim();
                        if (cardCode.Length == 0)
                        {
                            continue;
                        }
                        double money = Tools.GetDblColumnValue(row["flaotMoney"]);
                        double balance = Tools.GetDblColumnValue(row["balanceValue"]);
                        // Worked example with balance 100: consuming 30 records 70, and returning
                        // -30 with isBack records 130. Returns add the absolute amount, but
                        // consumption subtracts the raw value, so a negative amount there raises
                        // the balance.
                        balance = isBack ? balance + Math.Abs(money) : balance - money;
                        // ftinOffLine is always written as 1 and SettleID comes from the hashtable
                        // key. Every row in one call shares the same timestamp taken before the
                        // loop.
                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                            "INSERT INTO SavingCardConsumeNote(fchrGatheringVouchID, cardcode, balanceMoney, ConsumeMoney, fdtmDate, SettleID, ftinOffLine)"
                            + " VALUES(@id, @card, @balance, @money, @date, @settle, 1)",
                            new SqlParameter("@id", gatheringVouchID), new SqlParameter("@card", cardCode),
                            new SqlParameter("@balance", balance), new SqlParameter("@money", money),
                            new SqlParameter("@date", now), new SqlParameter("@settle", Convert.ToString(entry.Key)));
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // On any failure the caller gets false, the exception text and isContinue set to
                // true. Rows inserted before the failure are still in the caller's transaction, so
                // the caller decides whether to commit or roll back.
                isContinue = true;
                message = ex.Message;
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }
        #endregion

        #region 在线消费
        /// <summary>
        /// 在总部储值卡系统中消费或退回本收款单使用的储值卡金额；成功后删除该收款明细的上传失败记录。
        /// 挂单不扣款。
        /// </summary>
        public bool ConsumeOperator(OperateType type, Hashtable savingCards, string gatheringVouchID, string gatheringDetailID, ref string message)
        {
            string fintType;
            // fintType 3 returns money to the card and 2 deducts it. HangUp leaves before anything
            // is sent, and every value not listed, including 消费, Consume, CREATE_SOLD_RETAILVOUCH
            // and SaveRetailVouch, deducts.
            switch (type)
            {
                case OperateType.HangUp:
                    return true;
                case OperateType.退货:
                case OperateType.ShipmentBack:
                case OperateType.CREATE_UNSOLD_RETAILVOUCH:
                    fintType = "3";
                    break;
                default:
                    fintType = "2";
                    break;
            }
            if (savingCards == null || savingCards.Count == 0)
            {
                return true;
            }
            StringBuilder xml = new StringBuilder("<Root>");
            int count = 0;
            foreach (DictionaryEntry entry in savingCards)
            {
                DataTable dt = entry.Value as DataTable;
                if (dt == null)
                {
                    continue;
                }
                foreach (DataRow row in dt.Rows)
                {
                    string cardCode = Tools.GetStringColumnValue(row["cardacode"]).Trim();
                    if (cardCode.Length == 0)
                    {
                        continue;
                    }
                    // Each card row becomes one data element. The amount is sent as an absolute
                    // value formatted with the invariant culture, so -25.5 becomes "25.5" and only
                    // fintType carries the direction.
                    xml.Append("<data>").Append(Filter(
                        "fintType", fintType,
                        "fchrStoredCode", cardCode,
                        "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"),
                        "flotAmount", Math.Abs(Tools.GetDblColumnValue(row["flaotMoney"])).ToString(System.Globalization.CultureInfo.InvariantCulture),
                        "fchrOperator", Tools.GetStringSysPara("操作员名称"),
                        "fchrGatheringVouchDetailID", gatheringDetailID ?? "",
                        "fchrMemo", gatheringVouchID ?? "")).Append("</data>");
                    count++;
                }
            }
            // If every row was skipped, no request is made and the call still succeeds.
            if (count == 0)
            {
                return true;
            }
            xml.Append("</Root>");
            string result;
            // The batch starts with Root, so Call sends it unwrapped.
            if (!Call(xml.ToString(), out result, ref message))
            {
                return false;
            }
            // The failed-upload record of type 0 for this detail is cleared only after the service
            // accepted the request. This delete runs on its own connection, outside any caller
            // transaction.
            if (!string.IsNullOrEmpty(gatheringDetailID))
            {
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
                    "DELETE FROM OnLineFailedRecord WHERE fchrID=@id AND ftinType=0", new SqlParameter("@id", gatheringDetailID));
            }
            return true;
        }

        /// <summary>
        /// 校验储值卡密码（type 2 为新卡，不校验旧密码）
        /// </summary>
        public static bool CardPasswordCheck(string cardCode, string password, int type, ref string message)
        {
            string result;
            // Password check uses fintType 9. The single Filter element is wrapped in data by
            // Call.
            return Call(Filter("fintType", "9", "fchrStoredCardCode", cardCode, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"),
                "fchrPassword", password ?? "", "fchrType", type.ToString()), out result, ref message);
        }

        /// <summary>
        /// 修改储值卡密码
        /// </summary>
        public static bool DoCardPasswordChange(string cardCode, string password, out string message)
        {
            // Cleared first because message is an out parameter that Call needs as ref.
            message = "";
            string result;
            return Call(Filter("fintType", "10", "fchrStoredCardCode", cardCode, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"),
                "fchrPassword", password ?? "", "fchrOperator", Tools.GetStringSysPara("操作员名称")), out result, ref message);
        }

        /// <summary>
        /// 查询储值卡资料（卡号、客户、余额……）；出错时返回 null 并给出 message
        /// </summary>
        public static DataTable CardQueryClientInfo(string cardCode, string password, out string message, string scid)
        {
            message = "";
            string result;
            // Query uses fintType 0 with fbitQueryByUE set to 0, and passes the card's SCID when
            // one is given.
            if (!Call(Filter("fintType", "0", "fchrStoredCode", cardCode, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"),
                "fchrPassword", password ?? "", "fchrSCID", scid ?? "", "fbitQueryByUE", "0"), out result, ref message))
            {
                return null;
            }
            // The service result is decoded into a DataSet and its first table is returned. A set
            // with no tables also yields null.
            DataSet ds = NetworkUtility.DecodeDataSet(result);
            return ds != null && ds.Tables.Count > 0 ? ds.Tables[0] : null;
        }

        /// <summary>
        /// Takes alternating field names and values. A trailing unpaired name is dropped because
        /// the loop needs i + 1 within range. Values are XML-escaped but names are not, and a
        /// Language filter from UICultureName is always appended last. For example,
        /// Filter("fintType", "9") yields two MyFilter elements.
        /// </summary>
        private static string Filter(params string[] fieldValues)
        {
            StringBuilder sb = new StringBuilder("<Filter>");
            for (int i = 0; i + 1 < fieldValues.Length; i += 2)
            {
                sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>",
                    fieldValues[i], System.Security.SecurityElement.Escape(fieldValues[i + 1] ?? ""));
            }
            sb.AppendFormat("<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", Tools.GetStringSysPara("UICultureName"));
            return sb.Append("</Filter>").ToString();
        }

        /// <summary>
        /// 调用在线服务；返回中的 Error（Base64）作为错误信息
        /// </summary>
        private static bool Call(string requestXml, out string result, ref string message)
        {
            result = "";
            try
            {
                // Batches from ConsumeOperator already start with Root and pass through. Single
                // Filter requests are wrapped in data, and the whole request is DES-encrypted
                // before sending.
                string request = requestXml.StartsWith("<Root>") ? requestXml : "<data>" + requestXml + "</data>";
                result = new WSOnline().GetResult(handlerID, DESCryptoServiceHelper.Encrypt(request));
                // An empty response is treated as success with an empty result.
                if (string.IsNullOrEmpty(result))
                {
                    return true;
                }
                XmlDocument doc = new XmlDocument();
                // With no resolver, external resources referenced by the response are not loaded
                // while parsing.
                doc.XmlResolver = null;
                doc.LoadXml(result);
                XmlNode error = doc.DocumentElement.SelectSingleNode("Error");
                if (error != null)
                {
                    // The Error text is Base64 of UTF-8 bytes and becomes the message shown to the
                    // caller.
                    message = Encoding.UTF8.GetString(Convert.FromBase64String(error.InnerText));
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, such as network failure, malformed XML or bad Base64, is logged,
                // replaced by a generic resource message and reported as false.
                Logger.WriteLine(ex.ToString());
                message = UFIDA_Retail_Business_Data.RES_STR_INFO_0025;
                return false;
            }
        }
        #endregion

        #region 写卡
        /// <summary>
        /// 脱机储值卡（AllowUseStoredCardOffLine）把使用后的余额写入读卡器上的IC卡：
        /// 扣款时余额减去金额，取消（isCancel）或回滚（isRollBack）时加回。不用脱机储值卡或没有用卡时不写。
        /// </summary>
        public static bool WriteCard(bool isCancel, Hashtable savingCards, ref string message, bool isRollBack, bool isUploadOnline)
        {
            // Nothing is written unless offline stored cards are enabled and cards were used.
            if (savingCards == null || savingCards.Count == 0 || !SysPara.GetBoolean("AllowUseStoredCardOffLine"))
            {
                return true;
            }
            IReadCardBase reader = new ReadCardBaseFactory().GetInstance();
            bool opened = false;
            try
            {
                foreach (DictionaryEntry entry in savingCards)
                {
                    DataTable dt = entry.Value as DataTable;
                    if (dt == null)
                    {
                        continue;
                    }
                    foreach (DataRow row in dt.Rows)
                    {
                        string cardCode = Tools.GetStringColumnValue(row["cardacode"]).Trim();
                        if (cardCode.Length == 0)
                        {
                            continue;
                        }
                        // The reader is opened lazily on the first real card row, so the device is
                        // never touched when every row is blank.
                        if (!opened)
                        {
                            opened = reader.OpenEquipment();
                            if (!opened)
                            {
                                message = UFIDA_Retail_Business_Data.RES_STR_INFO_0017;
                                return false;
                            }
                        }
                        string scid = "";
                        string cardNum = "";
                        // The card on the reader is read again for each row. That card must be
                        // writable and match the row's code, otherwise the method stops with an
                        // error naming the expected card.
                        reader.GetStoredCardNum(ref scid, ref cardNum);
                        if (!reader.CanWrite || cardNum != cardCode)
                        {
                            message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0018, cardCode);
                            return false;
                        }
                        // Decimal arithmetic is used here, while the consume note uses double.
                        decimal money = Math.Abs(Tools.GetDecColumnValue(row["flaotMoney"]));
                        decimal balance = Tools.GetDecColumnValue(row["balanceValue"]);
                        // Exactly one of isCancel and isRollBack being true adds the amount back.
                        // With balance 100 and amount 30, cancel alone gives 130, and both flags
                        // or neither give 70.
                        decimal newBalance = (isCancel != isRollBack) ? balance + money : balance - money;
                        // A failure here returns at once, and cards already written in earlier
                        // iterations keep their new balances.
                        if (!reader.SetStoredCardMoney(newBalance))
                        {
                            message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0018, cardCode);
                            return false;
                        }
                    }
                }
                return true;
            }
            finally
            {
                // The device is closed only if it was opened, including after early error returns.
                if (opened)
                {
                    reader.CloseAllEuipment();
                }
            }
        }
        #endregion
    }
}
