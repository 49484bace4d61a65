/*
 * Carries out a till's stored-value card requests without a transaction, so each statement stands
 * on its own. ReadMovements and ReadParam turn the XML into case-insensitive field maps. Move
 * checks one card and writes its balance change, its record and its check strings. Movements and
 * setCardReceipts run a request's movements in order and stop at the first error, leaving earlier
 * ones applied. OnConnection opens and closes the connection for most calls and votes from the
 * error text; setCardAmountNew and setCardAmountTaldaVelLog use the caller's connection instead.
 * ChangeCard wraps each single-card change with its log entry.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using Microsoft.VisualBasic.CompilerServices;
using MSXML2;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public
{
    /// <summary>
    /// The stored-value card calls of the head office's StoredCard handler. A movement request is
    /// one or more &lt;data&gt;&lt;Filter&gt;&lt;MyFilter Field='...' Value='...'/&gt;... elements (under a
    /// &lt;Root&gt;, or the root itself), fintType 1 a top-up, 2 a payment, 3 a refund to the card. Each
    /// movement changes the card's balance (flotAmount), writes its StoredCardRecord (flotCurrentAmount
    /// the amount moved, flotAmount the balance after it) and renews the card's check strings. The
    /// card calls take a &lt;Param .../&gt; element.
    /// </summary>
    public partial class ClsStoredCard
    {
        /// <summary>The MyFilter fields of each data element of a request.</summary>
        private static List<Dictionary<string, string>> ReadMovements(object strInxml)
        {
            DOMDocument dom = new DOMDocumentClass();
            if (!dom.loadXML(Conversions.ToString(strInxml)))
            {
                throw new ArgumentException("传入的参数错误！");
            }
            List<Dictionary<string, string>> movements = new List<Dictionary<string, string>>();
            // When the root is itself data, selecting data from the document returns just the
            // root. Otherwise every data child of the root, for example each one under Root, is
            // one movement.
            IXMLDOMNodeList dataNodes = dom.documentElement.nodeName == "data" ? dom.selectNodes("data") : dom.documentElement.selectNodes("data");
            foreach (IXMLDOMNode data in dataNodes)
            {
                // Field names match ignoring case, and a later MyFilter with the same Field
                // overwrites an earlier one.
                Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (IXMLDOMNode filter in data.selectNodes("Filter/MyFilter"))
                {
                    IXMLDOMElement element = (IXMLDOMElement)filter;
                    object value = element.getAttribute("Value");
                    fields[Conversions.ToString(element.getAttribute("Field"))] = Conversions.ToString(UDRP_Helpers.NullToString(ref value));
                    // An fchrItem filter also carries an LMark attribute, which is kept under the
                    // extra key fchrItemType.
                    if (Conversions.ToString(element.getAttribute("Field")) == "fchrItem")
                    {
                        object mark = element.getAttribute("LMark");
                        fields["fchrItemType"] = Conversions.ToString(UDRP_Helpers.NullToString(ref mark));
                    }
                }
                movements.Add(fields);
            }
            return movements;
        }

        /// <summary>The attributes of a &lt;Param .../&gt; request.</summary>
        private static Dictionary<string, string> ReadParam(object strInxml)
        {
            DOMDocument dom = new DOMDocumentClass();
            if (!dom.loadXML(Conversions.ToString(strInxml)))
            {
                throw new ArgumentException("传入的参数错误！");
            }
            Dictionary<string, string> param = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Only the root element's own attributes are read; child elements are ignored.
            foreach (IXMLDOMNode attribute in dom.documentElement.attributes)
            {
                param[attribute.nodeName] = attribute.text;
            }
            return param;
        }

        private static string Field(Dictionary<string, string> fields, string name)
        {
            string value;
            // A missing field and a null value both read as an empty string, so callers only ever
            // test against an empty string.
            return fields.TryGetValue(name, out value) && value != null ? value : "";
        }

        private static decimal Number(string text)
        {
            decimal value;
            // NumberStyles.Any with the invariant culture accepts signs, thousands separators and
            // a decimal point, so 1,234.50 gives 1234.50. Anything unparsable, an empty field
            // included, gives 0.
            return decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out value) ? value : 0m;
        }

        private static DataTable Query(SqlConnection conn, string sql, params object[] nameValues)
        {
            using (SqlCommand command = new SqlCommand(sql, conn))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                // nameValues alternates parameter name and value, as in "@id", id. A null value is
                // sent as DBNull so that it binds as SQL NULL.
                for (int i = 0; i < nameValues.Length; i += 2)
                {
                    command.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1] ?? DBNull.Value);
                }
                DataTable table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }

        private static int Execute(SqlConnection conn, string sql, params object[] nameValues)
        {
            using (SqlCommand command = new SqlCommand(sql, conn))
            {
                for (int i = 0; i < nameValues.Length; i += 2)
                {
                    command.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1] ?? DBNull.Value);
                }
                // The affected row count lets SynchoU8VIPInfo tell an update that matched a row
                // from one that did not.
                return command.ExecuteNonQuery();
            }
        }

        /// <summary>The card in use with this code, or null.</summary>
        private static DataRow FindCard(SqlConnection conn, string code)
        {
            // Cards marked fbitNoused are not selected, so they read as missing. If several rows
            // share the code, the first one is used.
            DataTable card = Query(conn, "select fchrStoredCardID,fchrStoredCardCode,fchrAccountID,flotAmount,flotDiscount,fchrPassword,fbitIsStop from StoredCard with(nolock) where fchrStoredCardCode=@code and fbitNoused=0", "@code", code);
            return card.Rows.Count == 0 ? null : card.Rows[0];
        }

        /// <summary>
        /// One movement of a card: checks the card and, when balance is true, its balance; moves the
        /// amount and the discount, writes the record and the check strings. Returns the balance after
        /// it; an error text goes into ErrDesc.
        /// </summary>
        private decimal Move(SqlConnection conn, Dictionary<string, string> fields, bool balance, ref object ErrDesc)
        {
            // fchrStoredCode wins over fchrStoredCardCode when both are given.
            string code = Field(fields, "fchrStoredCode");
            if (code == "") code = Field(fields, "fchrStoredCardCode");
            string type = Field(fields, "fintType");
            decimal amount = Number(Field(fields, "flotAmount"));
            decimal discount = Number(Field(fields, "flotDisAmount"));
            DataRow card = FindCard(conn, code);
            // The checks run in this order, and the first one that fails sets ErrDesc: missing
            // card, stopped card, store, operation type, balance.
            if (card == null)
            {
                ErrDesc = "储值卡" + code + "不存在！";
                return 0m;
            }
            if (Conversions.ToBoolean(card["fbitIsStop"]))
            {
                ErrDesc = "储值卡" + code + "已停用！";
                return 0m;
            }
            string storeID = Field(fields, "fchrStoreDefineID");
            // The store is checked only when the request names one.
            if (storeID != "" && !CheckOrg(conn, code, storeID))
            {
                ErrDesc = "储值卡" + code + "不能在本门店使用！";
                return 0m;
            }
            decimal current = Conversions.ToDecimal(card["flotAmount"]);
            // Only a payment (2) lowers the balance; a top-up (1) and a refund to the card (3)
            // both add to it.
            decimal sign = type == "2" ? -1m : 1m;
            // An unknown type is rejected only after the card checks, and returns the unchanged
            // balance along with the error.
            if (type != "1" && type != "2" && type != "3")
            {
                ErrDesc = "储值卡操作类型错误：" + type;
                return current;
            }
            // The balance check applies only to payments that move the balance. With 100 on the
            // card, a payment of 120 is refused and a payment of 100 leaves 0.
            if (balance && type == "2" && current < amount)
            {
                ErrDesc = "储值卡" + code + "余额不足！";
                return current;
            }
            string cardID = card["fchrStoredCardID"].ToString();
            if (balance)
            {
                // current is the balance read above plus the signed amount, so 100 with a payment
                // of 30 gives 70. The update adds the same signed amount and discount in SQL, and
                // this local figure is what the record and the reply show.
                current += sign * amount;
                Execute(conn, "update StoredCard set flotAmount=flotAmount+@amount,flotDiscount=isnull(flotDiscount,0)+@discount where fchrStoredCardID=@id",
                    "@amount", sign * amount, "@discount", sign * discount, "@id", cardID);
                // A top-up that names a customer also writes the name and phone onto the card; an
                // empty name leaves them as they were.
                if (type == "1" && Field(fields, "fchrCustomerName") != "")
                {
                    Execute(conn, "update StoredCard set fchrCustomerName=@name,fchrCustomerPhone=@phone where fchrStoredCardID=@id",
                        "@name", Field(fields, "fchrCustomerName"), "@phone", Field(fields, "fchrCustomerPhone"), "@id", cardID);
                }
            }
            string operatingDate = Field(fields, "fdtmOperatingDate");
            // Every movement writes one record, even when balance is false; then flotAmount holds
            // the card's unchanged balance and fbitUE is true. A non-empty fdtmOperatingDate is
            // passed as text for SQL Server to convert, and an empty one uses the current time.
            // type is already 1, 2 or 3 here, so ToInteger cannot fail.
            Execute(conn, "insert into StoredCardRecord (fchrStoredCardRecordID,fchrStoredCardID,fchrStoredCardCode,fdtmOperatingDate,fintType,flotCurrentAmount,flotAmount,flotRealAmount,flotUseDiscount,fchrMemo,fchrMaker,fchrOperator,fchrItems,fchrGatheringVouchDetailID,fchrStoreDefineID,fchrRechargePloyID,fbitUE) "
                + "values (@rid,@id,@code,@date,@type,@moved,@balance,@real,@discount,@memo,@maker,@operator,@items,@gathering,@store,@ploy,@ue)",
                "@rid", Guid.NewGuid().ToString(), "@id", cardID, "@code", code,
                "@date", operatingDate == "" ? (object)DateTime.Now : operatingDate, "@type", Conversions.ToInteger(type),
                "@moved", amount, "@balance", current, "@real", Number(Field(fields, "flotRealAmount")), "@discount", discount,
                "@memo", Field(fields, "fchrMemo"), "@maker", Field(fields, "fchrMaker"), "@operator", Field(fields, "fchrOperator"),
                "@items", Field(fields, "fchrItem"), "@gathering", Field(fields, "fchrGatheringVouchDetailID"), "@store", storeID,
                "@ploy", Field(fields, "fchrRechargePloyID"), "@ue", !balance);
            // Check strings are renewed only when the balance was changed.
            if (balance)
            {
                SetCrystring(conn, code, ref ErrDesc, Field(fields, "Language"));
            }
            return current;
        }

        /// <summary>Runs the movements of a request on one connection; the reply names the last card and its balance.</summary>
        private object Movements(SqlConnection cnn, object strInxml, bool balance, ref object ErrDesc)
        {
            string reply = "";
            foreach (Dictionary<string, string> fields in ReadMovements(strInxml))
            {
                decimal current = Move(cnn, fields, balance, ref ErrDesc);
                // The first movement that fails stops the loop and returns an empty reply.
                // Movements already done stay written, since nothing here undoes them.
                if (Conversions.ToString(ErrDesc) != "") return "";
                string code = Field(fields, "fchrStoredCode") != "" ? Field(fields, "fchrStoredCode") : Field(fields, "fchrStoredCardCode");
                // The reply is rebuilt for each movement, so only the last card remains, for
                // example <Data><fchrStoredCardCode Value='C1' /><flotAmount Value='70'/></Data>.
                // A request with no data elements gives an empty reply.
                reply = "<Data><fchrStoredCardCode Value='" + System.Security.SecurityElement.Escape(code) + "' /><flotAmount Value='"
                    + current.ToString(CultureInfo.InvariantCulture) + "'/></Data>";
            }
            return reply;
        }

        /// <summary>
        /// ErrDesc here is the caller's local error variable, which the call lambda also captures,
        /// so the check after call sees any error the lambda wrote.
        /// </summary>
        private object OnConnection(string connstring, ref object ErrDesc, string procedure, Func<SqlConnection, object> call)
        {
            SqlConnection Cnn = null;
            ErrDesc = "";
            try
            {
                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);
                object result = call(Cnn);
                UDataProvider.CloseConnection(ref Cnn);
                // A call that returns normally votes abort when it left an error text, and
                // complete otherwise.
                if (Conversions.ToString(ErrDesc) == "") SetComplete(); else SetAbort();
                return result;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                // An error text set before the exception is kept in place of the exception's
                // message, and the call then returns an empty string.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = ex.Message;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = procedure + " Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                ProjectData.ClearProjectError();
                return "";
            }
        }

        /// <summary>Payments (2) and refunds (3) of the till, each moving the card's balance.</summary>
        public object setCardAmounts(string connstring, object strInxml, ref object ErrDesc)
        {
            // A ref parameter cannot be captured by a lambda, so the error passes through this
            // local and is copied into ErrDesc once OnConnection returns.
            object error = "";
            object result = OnConnection(connstring, ref error, "setCardAmounts", cnn => Movements(cnn, strInxml, true, ref error));
            ErrDesc = error;
            return result;
        }

        /// <summary>Movements of cards whose balance the member cloud keeps: only their records are written.</summary>
        public object setCardAmountslog(string connstring, object strInxml, ref object ErrDesc)
        {
            object error = "";
            // With balance false the card is still checked, but its balance, discount and check
            // strings are left alone; only the record is written.
            object result = OnConnection(connstring, ref error, "setCardAmountslog", cnn => Movements(cnn, strInxml, false, ref error));
            ErrDesc = error;
            return result;
        }

        /// <summary>A top-up (1) of the till.</summary>
        public object setCardAmountsForSave(string connstring, object strInxml, ref object ErrDesc)
        {
            // Top-ups take the same path as payments; the fintType of each movement decides the
            // direction.
            return setCardAmounts(connstring, strInxml, ref ErrDesc);
        }

        public object setCardAmountsForSavelog(string connstring, object strInxml, ref object ErrDesc)
        {
            return setCardAmountslog(connstring, strInxml, ref ErrDesc);
        }

        /// <summary>A card sold with its top-up, or given away, at the till: the card takes the customer and the amount.</summary>
        public object saleOperator(string connstring, object strInxml, ref object ErrDesc)
        {
            // A sale is handled as ordinary movements; fintType 1 with a customer name also sets
            // the card's customer.
            return setCardAmounts(connstring, strInxml, ref ErrDesc);
        }

        public object saleOperatorlog(string connstring, object strInxml, ref object ErrDesc)
        {
            return setCardAmountslog(connstring, strInxml, ref ErrDesc);
        }

        /// <summary>
        /// Runs on a connection the caller has already opened and will close, with no error
        /// handling or vote of its own, so exceptions reach the caller.
        /// </summary>
        public object setCardAmountNew(SqlConnection cnn, object strInxml, ref object ErrDesc)
        {
            return Movements(cnn, strInxml, true, ref ErrDesc);
        }

        public object setCardAmountTaldaVelLog(SqlConnection cnn, object strInxml, ref object ErrDesc)
        {
            return Movements(cnn, strInxml, false, ref ErrDesc);
        }

        /// <summary>
        /// Payments the till made offline, sent when it is back online: each is applied once, a
        /// payment whose collection line (fchrGatheringVouchDetailID) is already recorded is skipped.
        /// </summary>
        public object setCardReceipts(string connstring, object strInxml, ref object ErrDesc)
        {
            object error = "";
            object result = OnConnection(connstring, ref error, "setCardReceipts", cnn =>
            {
                string reply = "";
                foreach (Dictionary<string, string> fields in ReadMovements(strInxml))
                {
                    string gathering = Field(fields, "fchrGatheringVouchDetailID");
                    // A movement whose collection line already has a record is skipped. Because
                    // Move writes that record, a second row with the same line later in the same
                    // request is skipped too. Rows without a line are always applied.
                    if (gathering != "" && Query(cnn, "select 1 from StoredCardRecord with(nolock) where fchrGatheringVouchDetailID=@id", "@id", gathering).Rows.Count > 0) continue;
                    Move(cnn, fields, true, ref error);
                    if (Conversions.ToString(error) != "") return "";
                }
                // reply is never filled, so a successful call returns an empty string.
                return reply;
            });
            ErrDesc = error;
            return result;
        }

        /// <summary>
        /// Checks a card before use: it exists, is not stopped, may be used in the store and, unless
        /// it is a new card or a query (fchrType 2) given no password, the password given (encrypted as the
        /// card keeps it) is its own.
        /// </summary>
        public object CheckCardPW(string connstring, object strInxml, ref object ErrDesc)
        {
            object error = "";
            object result = OnConnection(connstring, ref error, "CheckCardPW", cnn =>
            {
                Dictionary<string, string> param = ReadParam(strInxml);
                string code = Field(param, "fchrStoredCardCode");
                DataRow card = FindCard(cnn, code);
                if (card == null) error = "储值卡" + code + "不存在！";
                else if (Conversions.ToBoolean(card["fbitIsStop"])) error = "储值卡" + code + "已停用！";
                else if (Field(param, "fchrStoreDefineID") != "" && !CheckOrg(cnn, code, Field(param, "fchrStoreDefineID"))) error = "储值卡" + code + "不能在本门店使用！";
                else if ((Field(param, "fchrType") != "2" || Field(param, "fchrPassword") != "") && card["fchrPassword"].ToString() != "" && card["fchrPassword"].ToString() != Field(param, "fchrPassword")) error = "储值卡密码错误！";
                // The result is always empty; the outcome is reported only in ErrDesc.
                return "";
            });
            ErrDesc = error;
            return result;
        }

        /// <summary>Changes a card's password (given encrypted as the card keeps it) and logs the change.</summary>
        public object SetCardPW(string connstring, object strInxml, ref object ErrDesc)
        {
            // Log type 3 marks a password change.
            return ChangeCard(connstring, strInxml, ref ErrDesc, "SetCardPW", 3, (cnn, param, id) =>
                Execute(cnn, "update StoredCard set fchrPassword=@pw where fchrStoredCardID=@id", "@pw", Field(param, "fchrPassword"), "@id", id));
        }

        /// <summary>Changes the customer data of a card and logs the change.</summary>
        public object SetCardInfo(string connstring, object strInxml, ref object ErrDesc)
        {
            // Log type 4 marks a change of customer data. Empty fields overwrite the stored values
            // with empty text.
            return ChangeCard(connstring, strInxml, ref ErrDesc, "SetCardInfo", 4, (cnn, param, id) =>
                Execute(cnn, "update StoredCard set fchrCustomerName=@name,fchrCustomerPhone=@phone,fchrCustomerCode=@code,fchrMemo=@memo where fchrStoredCardID=@id",
                    "@name", Field(param, "fchrCustomerName"), "@phone", Field(param, "fchrCustomerPhone"), "@code", Field(param, "fchrCustomerCode"),
                    "@memo", Field(param, "fchrMemo"), "@id", id));
        }

        /// <summary>Stops (fbitIsStop 1) or restarts (0) a card and logs it.</summary>
        public object SetCardStopOrStart(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // ReadParam runs here outside OnConnection, so a request that does not parse throws
            // ArgumentException to the caller instead of filling ErrDesc.
            Dictionary<string, string> param = ReadParam(inXML);
            bool stop = Field(param, "fbitIsStop") == "1" || string.Equals(Field(param, "fbitIsStop"), "true", StringComparison.OrdinalIgnoreCase);
            // Stopping a card logs type 1 and restarting it logs type 2.
            object result = ChangeCard(UserInfo, inXML, ref ErrDesc, "SetCardStopOrStart", stop ? 1 : 2, (cnn, p, id) =>
                Execute(cnn, "update StoredCard set fbitIsStop=@stop where fchrStoredCardID=@id", "@stop", stop, "@id", id));
            outXml = "";
            return result;
        }

        private object ChangeCard(string connstring, object strInxml, ref object ErrDesc, string procedure, int logType, Action<SqlConnection, Dictionary<string, string>, string> change)
        {
            object error = "";
            object result = OnConnection(connstring, ref error, procedure, cnn =>
            {
                Dictionary<string, string> param = ReadParam(strInxml);
                string code = Field(param, "fchrStoredCardCode");
                DataRow card = FindCard(cnn, code);
                // If the code finds no card, fchrStoredCardID is tried instead. The error text
                // still names the code, which may be empty.
                if (card == null && Field(param, "fchrStoredCardID") != "")
                {
                    DataTable byID = Query(cnn, "select fchrStoredCardID,fchrStoredCardCode from StoredCard with(nolock) where fchrStoredCardID=@id and fbitNoused=0", "@id", Field(param, "fchrStoredCardID"));
                    card = byID.Rows.Count == 0 ? null : byID.Rows[0];
                }
                if (card == null)
                {
                    error = "储值卡" + code + "不存在！";
                    return "";
                }
                string id = card["fchrStoredCardID"].ToString();
                change(cnn, param, id);
                // The operator comes from fchrOperator, or from strOperator when that is empty.
                // The log entry is written after the change and stamped with the server's time.
                string operater = Field(param, "fchrOperator") != "" ? Field(param, "fchrOperator") : Field(param, "strOperator");
                Execute(cnn, "insert into StoredCardOperatingLog (fchrStoredCardID,fdtmOperatingDate,ftinType,fchrOperater) values (@id,getdate(),@type,@operater)",
                    "@id", id, "@type", logType, "@operater", operater);
                return "";
            });
            ErrDesc = error;
            return result;
        }

        /// <summary>
        /// Changes a card for another (the store's card change, MethodID 6): the new card takes the
        /// old card's balance and discount on top of its own, the old card is emptied and stopped, both
        /// get their check strings renewed and a log entry of type fchrChangeType + 10 naming the
        /// other card. The request is &lt;Param fchrStoredCardID fchrStoredCardNewID fchrChangeType
        /// strOperator fchrStoreDefineID .../&gt;.
        /// </summary>
        public object SetCardChange(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            object error = "";
            object result = OnConnection(UserInfo, ref error, "SetCardChange", cnn =>
            {
                Dictionary<string, string> param = ReadParam(inXML);
                string cardSql = "select fchrStoredCardID,fchrStoredCardCode,flotAmount,flotDiscount,fbitIsStop from StoredCard with(nolock) where fchrStoredCardID=@id and fbitNoused=0";
                DataTable oldCard = Query(cnn, cardSql, "@id", Field(param, "fchrStoredCardID"));
                DataTable newCard = Query(cnn, cardSql, "@id", Field(param, "fchrStoredCardNewID"));
                // Both cards are looked up by id and must be in use; the error names the id of the
                // first one that is missing.
                if (oldCard.Rows.Count == 0 || newCard.Rows.Count == 0)
                {
                    error = "储值卡" + (oldCard.Rows.Count == 0 ? Field(param, "fchrStoredCardID") : Field(param, "fchrStoredCardNewID")) + "不存在！";
                    return "";
                }
                if (Conversions.ToBoolean(oldCard.Rows[0]["fbitIsStop"]) || Conversions.ToBoolean(newCard.Rows[0]["fbitIsStop"]))
                {
                    // When both cards are stopped, the error names the old one.
                    error = "储值卡" + (Conversions.ToBoolean(oldCard.Rows[0]["fbitIsStop"]) ? oldCard : newCard).Rows[0]["fchrStoredCardCode"] + "已停用！";
                    return "";
                }
                string oldID = oldCard.Rows[0]["fchrStoredCardID"].ToString();
                string newID = newCard.Rows[0]["fchrStoredCardID"].ToString();
                // The old card's balance and discount are added to the new card's own, so an old
                // balance of 50 and a new one of 20 give 70; a NULL old discount adds 0. The old
                // card is then emptied and stopped.
                Execute(cnn, "update StoredCard set flotAmount=flotAmount+@amount,flotDiscount=isnull(flotDiscount,0)+@discount where fchrStoredCardID=@id",
                    "@amount", oldCard.Rows[0]["flotAmount"], "@discount", oldCard.Rows[0]["flotDiscount"] is DBNull ? 0m : oldCard.Rows[0]["flotDiscount"], "@id", newID);
                Execute(cnn, "update StoredCard set flotAmount=0,flotDiscount=0,fbitIsStop=1 where fchrStoredCardID=@id", "@id", oldID);
                // The cast truncates, so an fchrChangeType of 1 gives log type 11, 1.7 also gives
                // 11, and an empty or unparsable type gives 10.
                int logType = (int)Number(Field(param, "fchrChangeType")) + 10;
                // Two log rows are written, and each card's row names the other card in
                // fchrNewStoredCardID.
                foreach (string[] pair in new[] { new[] { oldID, newID }, new[] { newID, oldID } })
                {
                    Execute(cnn, "insert into StoredCardOperatingLog (fchrStoredCardID,fdtmOperatingDate,ftinType,fchrOperater,fchrNewStoredCardID) values (@id,getdate(),@type,@operater,@other)",
                        "@id", pair[0], "@type", logType, "@operater", Field(param, "strOperator"), "@other", pair[1]);
                }
                SetCrystring(cnn, oldCard.Rows[0]["fchrStoredCardCode"].ToString(), ref error, Field(param, "Language"));
                SetCrystring(cnn, newCard.Rows[0]["fchrStoredCardCode"].ToString(), ref error, Field(param, "Language"));
                return "";
            });
            outXml = result;
            ErrDesc = error;
            return result;
        }

        /// <summary>
        /// Makes a card (MethodID 13): the physical card's id (fchrSCID) is bound to the card with the
        /// code fchrSCCode in the account; an id already bound to another card is refused.
        /// </summary>
        public object setSCID(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc)
        {
            object error = "";
            object result = OnConnection(connstring, ref error, "setSCID", cnn =>
            {
                Dictionary<string, string> param = ReadParam(strInxml);
                string code = Field(param, "fchrSCCode");
                // The card is looked up within the given account, but the conflict check below
                // searches every account.
                DataTable card = Query(cnn, "select fchrStoredCardID from StoredCard with(nolock) where fchrStoredCardCode=@code and fchrAccountID=@account and fbitNoused=0",
                    "@code", code, "@account", Field(param, "fchrAccountID"));
                if (card.Rows.Count == 0)
                {
                    error = "储值卡" + code + "不存在！";
                    return "";
                }
                // Only a card with a different code holding the same fchrSCID blocks the binding.
                // Binding an id again to the card that already has it passes.
                if (Query(cnn, "select 1 from StoredCard with(nolock) where fchrSCID=@scid and fchrStoredCardCode<>@code", "@scid", Field(param, "fchrSCID"), "@code", code).Rows.Count > 0)
                {
                    error = "该卡已制作为其他储值卡！";
                    return "";
                }
                Execute(cnn, "update StoredCard set fchrSCID=@scid where fchrStoredCardID=@id", "@scid", Field(param, "fchrSCID"), "@id", card.Rows[0]["fchrStoredCardID"]);
                return "";
            });
            strOutXml = result;
            ErrDesc = error;
            return result;
        }

        /// <summary>
        /// Takes the ERP's members into the member file (VIPConsumer): inXML and inSchemaXML are a data
        /// set's XML and schema; each row of its first table updates the member with its
        /// fchrVIPConsumerID (or, without one, its fnarConsumerCode) in the columns both have, or is
        /// added. OutXML is the number of members added.
        /// </summary>
        public object SynchoU8VIPInfo(string UserInfo, object inXML, object inSchemaXML, ref object OutXML, ref object ErrDesc)
        {
            object error = "";
            object result = OnConnection(UserInfo, ref error, "SynchoU8VIPInfo", cnn =>
            {
                DataSet members = new DataSet();
                members.ReadXmlSchema(new System.IO.StringReader(Conversions.ToString(inSchemaXML)));
                // The schema is read first so that the columns keep their types. IgnoreSchema then
                // makes ReadXml load the data without taking a schema from inXML.
                members.ReadXml(new System.IO.StringReader(Conversions.ToString(inXML)), XmlReadMode.IgnoreSchema);
                // top 0 gives VIPConsumer's column names without any rows.
                DataTable file = Query(cnn, "select top 0 * from VIPConsumer");
                int added = 0;
                if (members.Tables.Count == 0) return "0";
                List<string> columns = new List<string>();
                foreach (DataColumn column in members.Tables[0].Columns)
                {
                    // Only columns that VIPConsumer also has are written, using VIPConsumer's
                    // spelling of each name.
                    if (file.Columns.Contains(column.ColumnName)) columns.Add(file.Columns[column.ColumnName].ColumnName);
                }
                // fchrVIPConsumerID is the match key when the data carries it, otherwise
                // fnarConsumerCode. Without either, the call fails with an error.
                string key = columns.Contains("fchrVIPConsumerID") ? "fchrVIPConsumerID" : "fnarConsumerCode";
                if (!columns.Contains(key))
                {
                    error = "会员数据缺少会员ID或会员编码！";
                    return "";
                }
                foreach (DataRow row in members.Tables[0].Rows)
                {
                    List<object> values = new List<object>();
                    // Parameter @pN carries the value of columns[N]. The update and insert texts
                    // refer to columns by that index, so both statements share one value list.
                    for (int i = 0; i < columns.Count; i++)
                    {
                        values.Add("@p" + i);
                        values.Add(row[columns[i]]);
                    }
                    string sets = string.Join(",", columns.ConvertAll(c => "[" + c + "]=@p" + columns.IndexOf(c)).ToArray());
                    // Every shared column, the key included, is set on the rows that match the
                    // key. With columns fnarConsumerCode and X the text is: update VIPConsumer set
                    // [fnarConsumerCode]=@p0,[X]=@p1 where [fnarConsumerCode]=@p0.
                    if (Execute(cnn, "update VIPConsumer set " + sets + " where [" + key + "]=@p" + columns.IndexOf(key), values.ToArray()) == 0)
                    {
                        // When no row matched, the member is inserted. A member matched on the
                        // code gets a new GUID as its fchrVIPConsumerID through the extra @id
                        // parameter.
                        if (key != "fchrVIPConsumerID")
                        {
                            values.Add("@id");
                            values.Add(Guid.NewGuid().ToString());
                        }
                        Execute(cnn, "insert into VIPConsumer ([" + string.Join("],[", columns.ToArray()) + "]" + (key != "fchrVIPConsumerID" ? ",fchrVIPConsumerID" : "")
                            + ") values (" + string.Join(",", columns.ConvertAll(c => "@p" + columns.IndexOf(c)).ToArray()) + (key != "fchrVIPConsumerID" ? ",@id" : "") + ")", values.ToArray());
                        added++;
                    }
                }
                // The result, also written to OutXML, is the count of inserted members; updated
                // members are not counted.
                return added.ToString();
            });
            OutXML = result;
            ErrDesc = error;
            return result;
        }
    }
}
