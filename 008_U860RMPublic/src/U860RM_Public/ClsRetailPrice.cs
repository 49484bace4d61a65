/*
 * Implements a COM+ serviced component for retail price lists, covering checks, inserts, updates,
 * deletes and copies of price-list detail rows, and price-adjustment steps run through stored
 * procedures. Every database call builds its SQL as text, with string values passed through
 * SqlText or SqlTextList before being placed between single quotes. Helpers report failure by
 * returning false, -1 or null and filling the ref strErr string. Helpers that touch the shared
 * COM+ context vote on the transaction with SetComplete or SetAbort. IsExistInRetailPrice is the
 * public entry shown here: it parses the request XML, opens a connection from UserInfo, validates
 * attributes, then closes the connection and writes outXml and ErrDesc on every path.
 */
namespace U860RM_Public.U860RM_Public
{
    using ADODB;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using MSXML2;
    using System;
    using System.Data;
    using System.EnterpriseServices;
    using System.Globalization;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Text;

    [Guid("AE9E590B-8893-4B6E-90E0-C4253808ABF9"), ClassInterface(ClassInterfaceType.None), Microsoft.VisualBasic.ComClass("AE9E590B-8893-4B6E-90E0-C4253808ABF9", "CCD4E84E-D5F9-4222-BABF-3ADF3D16F044", "AE9E590B-8893-4B6E-90E0-C4253808ABF9"), ProgId("U860RM_Public.ClsRetailPrice"), Transaction(TransactionOption.Required)]
    public partial class ClsRetailPrice : ServicedComponent, ClsRetailPrice._ClsRetailPrice
    {
        /// <summary>
        /// These identifiers repeat the GUIDs in the class and interface attributes, so COM
        /// registration and the constants must be changed together.
        /// </summary>
        public const string ClassId = "AE9E590B-8893-4B6E-90E0-C4253808ABF9";
        public const string EventsId = "AE9E590B-8893-4B6E-90E0-C4253808ABF9";
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Passed as the error source to UDRP_Helpers.RaiseError when an unhandled failure has no
        /// prepared message.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsRetailPrice";
        public const string InterfaceId = "CCD4E84E-D5F9-4222-BABF-3ADF3D16F044";

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, and turns
        /// null into an empty string. For example, O'Neil becomes O''Neil.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Turns a comma-separated list into a list of quoted SQL literals for an IN clause. Items
        /// may be bare or single-quoted, and a quoted item may contain '' for one quote. For
        /// example, the input 'a''b', c ,'d' gives 'a''b','c','d'. Null or empty input gives an
        /// empty string.
        /// </summary>
        private static string SqlTextList(string values)
        {
            StringBuilder list = new StringBuilder();
            int n = values == null ? 0 : values.Length;
            int i = 0;
            while (i < n)
            {
                // Leading whitespace is skipped so that a quote after a comma and space is still
                // seen as opening a quoted item.
                while (i < n && char.IsWhiteSpace(values[i]))
                {
                    i++;
                }
                StringBuilder item = new StringBuilder();
                if (i < n && values[i] == '\'')
                {
                    i++;
                    while (i < n)
                    {
                        if (values[i] == '\'')
                        {
                            // A doubled quote inside a quoted item is an escaped quote, so one
                            // quote is kept and scanning continues. A single quote ends the item.
                            if (i + 1 < n && values[i + 1] == '\'')
                            {
                                item.Append('\'');
                                i += 2;
                                continue;
                            }
                            i++;
                            break;
                        }
                        item.Append(values[i]);
                        i++;
                    }
                    // Any text between a closing quote and the next comma is dropped.
                    while (i < n && values[i] != ',')
                    {
                        i++;
                    }
                }
                else
                {
                    int start = i;
                    while (i < n && values[i] != ',')
                    {
                        i++;
                    }
                    // Bare items are trimmed, so " c " becomes c. A leading comma produces an
                    // empty item, which is emitted as ''.
                    item.Append(values.Substring(start, i - start).Trim());
                }
                // Steps past the comma, or past the end of the input. Because of this, a trailing
                // comma does not add an empty item.
                i++;
                if (list.Length > 0)
                {
                    list.Append(",");
                }
                // Each item is re-escaped with SqlText, so a quote that came from '' is doubled
                // again in the output.
                list.Append("'").Append(SqlText(item.ToString())).Append("'");
            }
            return list.ToString();
        }

        /// <summary>
        /// Runs a SQL text command on the given connection and returns the Recordset that ADO
        /// produces. Parameters are left missing because all values are already inlined in the
        /// text.
        /// </summary>
        private static Recordset ExecuteText(Connection Conn, string strSql)
        {
            Command cmd = new CommandClass();
            cmd.ActiveConnection = Conn;
            cmd.CommandType = CommandTypeEnum.adCmdText;
            cmd.CommandText = strSql;
            object recordsAffected;
            object parameters = Missing.Value;
            return cmd.Execute(out recordsAffected, ref parameters, -1);
        }

        /// <summary>
        /// Reads a decimal-places setting for the current account through
        /// ClsU8RMPublic.GetSysUserPara. It returns 0 to 6 when the stored value is exactly one of
        /// those digits, returns 2 for any other value, and returns -1 when the account ID or the
        /// parameter read fails. For example, a stored "4" gives 4, and "7" or "" gives 2.
        /// </summary>
        private short GetPointBit(string UserInfo, Connection Conn, string ParamCode, object DefaultValue, ref string strErr)
        {
            ClsU8RMPublic publicHelper = new ClsU8RMPublic();
            string accountID = UDRP_Helpers.GetOrgID(UserInfo, ref strErr);
            if (string.IsNullOrEmpty(strErr))
            {
                // A blank account ID is treated as an error, so the parameter is never read
                // without an account filter.
                if (Strings.Trim(accountID) == "")
                {
                    strErr = "获取当前账套ID失败！";
                }
                else
                {
                    string paramValue = Conversions.ToString(publicHelper.GetSysUserPara(ref Conn, ParamCode, "fchrAccountID='" + SqlText(accountID) + "'", DefaultValue, ref strErr));
                    if (string.IsNullOrEmpty(strErr))
                    {
                        switch (paramValue)
                        {
                            case "0":
                            case "1":
                            case "2":
                            case "3":
                            case "4":
                            case "5":
                            case "6":
                                return Conversions.ToShort(paramValue);
                            default:
                                return 2;
                        }
                    }
                }
            }
            // This point is reached only on a failure path. A generic message is used only when
            // strErr is empty or only whitespace, so a specific message set earlier is kept.
            if (Strings.Trim(strErr) == "")
            {
                strErr = "内部错误：取小数位数失败！\r\n详细信息：" + Information.Err().Description;
            }
            return -1;
        }

        /// <summary>
        /// Overwrites the retail price of one item in one price list, matched by account, quote ID
        /// and item ID, and refreshes its timestamp. Any exception is turned into strErr and a
        /// false result.
        /// </summary>
        private bool SetNewRetailPrice(Connection Conn, string strAccountID, string strReceiptID, string strItemID, double dblNewPrice, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "Update RetailPriceDetail Set flotRetailPrice=" + Conversions.ToString(dblNewPrice)
                    + ", fdtmTimeStamp=getdate() Where fchrAccountID='" + SqlText(strAccountID)
                    + "' AND fchrQuoteID='" + SqlText(strReceiptID)
                    + "' AND fchrItemID='" + SqlText(strItemID) + "'";
                ExecuteText(Conn, strSql);
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：设置零售价格失败！\r\n详细信息：" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Marks trace rows for a detail ID as confirmed. strType "0" stores fbitUseNewPrice=0, and
        /// any other value, including null, stores 1.
        /// </summary>
        private bool UpdateTracePrice(Connection Conn, string strAccountID, string strReceiptID, string strType, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string useNewPrice = strType == "0" ? "0" : "1";
                string strSql = "Update  TracePrice Set fbitUseNewPrice=" + useNewPrice
                    + ",fbitAffirm=1 Where fchrAccountID='" + SqlText(strAccountID)
                    + "' AND fchrDetailID='" + SqlText(strReceiptID) + "'";
                ExecuteText(Conn, strSql);
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：设置零售价格失败！\r\n详细信息：" + ex.Message;
                return false;
            }
        }

        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false means COM+ never pools this object, so no state carries over between
        /// activations.
        /// </summary>
        protected override bool CanBePooled()
        {
            return false;
        }

        protected override void Deactivate()
        {
        }

        /// <summary>
        /// Votes to abort only when the call runs inside a COM+ transaction. Outside one, it does
        /// nothing.
        /// </summary>
        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        /// <summary>
        /// Votes to commit only when the call runs inside a COM+ transaction. Outside one, it does
        /// nothing.
        /// </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        /// <summary>
        /// Shared runner for the price-adjust stored procedures. It appends the receipt ID and
        /// either the quoted account ID or Null. For example, ReceiptID R1 with an empty AccountID
        /// gives exec dt_U8RM_InsertAdjustPriceTrace 'R1',Null.
        /// </summary>
        private bool ExecuteReceiptProcedure(Connection Conn, string strProcedure, string ReceiptID, string AccountID, string strFailure, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = strProcedure + " '" + SqlText(ReceiptID) + "',"
                    + (string.IsNullOrEmpty(AccountID) ? "Null" : "'" + SqlText(AccountID) + "'");
                object recordsAffected;
                Conn.Execute(strSql, out recordsAffected, -1);
                // Entries left in the connection's Errors collection after the call count as
                // failure, and only the first description is reported.
                if (Conn.Errors.Count > 0)
                {
                    strErr = strFailure + Conn.Errors[0].Description;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // An exception overwrites strErr only when it is blank, so a message already set
                // by the caller is kept.
                if (Strings.Trim(strErr) == "")
                {
                    strErr = strFailure + ex.Message;
                }
                return false;
            }
        }

        /// <summary>
        /// These three wrappers differ only in the procedure name and the error prefix, and they
        /// share ExecuteReceiptProcedure's argument format and error rules.
        /// </summary>
        private bool AdjustPriceTrace(Connection Conn, string ReceiptID, string AccountID, ref string strErr)
        {
            return ExecuteReceiptProcedure(Conn, "exec dt_U8RM_InsertAdjustPriceTrace", ReceiptID, AccountID, "内部错误：保存商品价格变动情况失败！\r\n详细信息：", ref strErr);
        }

        private bool RetailPriceUpdate(Connection Conn, string ReceiptID, string AccountID, ref string strErr)
        {
            return ExecuteReceiptProcedure(Conn, "exec dt_U8RM_UpdateRetailPriceByAdjust", ReceiptID, AccountID, "内部错误：更新价格表失败！\r\n详细信息：", ref strErr);
        }

        private bool AdjustUpdateFlag(Connection Conn, string ReceiptID, string AccountID, ref string strErr)
        {
            return ExecuteReceiptProcedure(Conn, "EXEC dt_U8RM_UpdateRetailUpdatePriceFlag", ReceiptID, AccountID, "内部错误：保存执行更新状态位失败！\r\n详细信息：", ref strErr);
        }

        /// <summary>
        /// Returns the open Recordset when at least one row matches the organisation ID, and
        /// returns null both when no rows match and on error. Only the error case sets strErr.
        /// </summary>
        private Recordset GetTracePrice(Connection Conn, string strOrgID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "Select fchrAccountID,fchrDetailID,fchrItemID,flotNewPrice,flotOldPrice,(ROUND(flotNewPrice,2)-ROUND(flotOldPrice,2)) AS flotDifferentPrice,fchrSource,fchrQuoteID,fchrPriceAdjustID,fbitAffirm,fdtmLastModifyTime From FilialeDefine WITH (NOLOCK) Where fchrFilialeID='"
                    + SqlText(strOrgID) + "'";
                Recordset rs = ExecuteText(Conn, strSql);
                if (rs.EOF)
                {
                    return null;
                }
                return rs;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：获取机构账套失败！\r\n详细信息：" + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Returns true only when the adjustment row exists and both fchrAdjustType and
        /// fchrAuditState equal "1". A NULL in either column is read as "0", so the result is
        /// false. A missing row sets strErr, while a row that fails the test returns false with
        /// strErr unchanged.
        /// </summary>
        private bool VerifyAdjust(Connection Conn, string ReceiptID, string AccountID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "Select fchrAdjustType,fchrAuditState From PriceAdjust WITH (NOLOCK) Where fchrPriceAdjustID='"
                    + SqlText(ReceiptID) + "' AND fchrAccountID='" + SqlText(AccountID) + "'";
                Recordset rs = ExecuteText(Conn, strSql);
                if (rs.EOF)
                {
                    strErr = "无法获得零售价格调整单！";
                    return false;
                }
                object typeValue = rs.Fields[0].Value;
                string adjustType = Information.IsDBNull(typeValue) ? "0" : Conversions.ToString(typeValue);
                object stateValue = rs.Fields[1].Value;
                string auditState = Information.IsDBNull(stateValue) ? "0" : Conversions.ToString(stateValue);
                return adjustType == "1" & auditState == "1";
            }
            catch (Exception ex)
            {
                if (string.IsNullOrEmpty(strErr))
                {
                    strErr = "内部错误：获取零售价格调整单失败！\r\n详细信息：" + ex.Message;
                }
                return false;
            }
        }

        /// <summary>
        /// Builds &lt;Body&gt; with one &lt;Row ID Code Name/&gt; per record, taken from fields 1
        /// to 3; field 0 is not used. It rewinds a non-empty Recordset first and leaves it at EOF
        /// afterwards.
        /// </summary>
        private string TransListXML(ref Recordset rs, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                DOMDocument listDoc = new DOMDocumentClass();
                DOMDocument rowDoc = new DOMDocumentClass();
                listDoc.loadXML("<Body/>");
                if (!rs.EOF)
                {
                    rs.MoveFirst();
                }
                while (!rs.EOF)
                {
                    // Reloading <Row/> for each record gives a fresh root element to fill and
                    // append.
                    rowDoc.loadXML("<Row/>");
                    rowDoc.documentElement.setAttribute("ID", rs.Fields[1].Value);
                    rowDoc.documentElement.setAttribute("Code", rs.Fields[2].Value);
                    rowDoc.documentElement.setAttribute("Name", rs.Fields[3].Value);
                    listDoc.documentElement.appendChild(rowDoc.documentElement);
                    rs.MoveNext();
                }
                return listDoc.xml;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：将记录集转换到XML出错！\r\n详细信息：" + ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Returns the start of an INSERT that copies Item prices into RetailPriceDetail. The text
        /// ends with WHERE, so the caller must append a predicate. Each price is cast to
        /// DECIMAL(26,digits), and VIP prices 1 to 6 are the price multiplied by that level's
        /// discount rate and divided by 100.
        /// </summary>
        private static string BuildItemPriceInsert(short digits, string RetailPriceID, string AccountID)
        {
            string scale = Conversions.ToString((int)digits);
            StringBuilder sql = new StringBuilder();
            for (int level = 1; level <= 6; level++)
            {
                sql.Append("DECLARE @VipLevelDiscountRate").Append(level)
                   .Append(" DECIMAL(26,9) SELECT @VipLevelDiscountRate").Append(level)
                   .Append("=fdecvipdiscountrate FROM VipCardType WITH(NOLOCK) WHERE fintLevel=").Append(level)
                   .Append(" ");
            }
            // A VIP level with no VipCardType row falls back to a rate of 100, so its VIP price
            // equals the retail price. For example, with digits 2 and price 12.345, rate 95 gives
            // 11.72775, which the cast stores as 11.73.
            for (int level = 1; level <= 6; level++)
            {
                sql.Append("SET @VipLevelDiscountRate").Append(level)
                   .Append("=ISNULL(@VipLevelDiscountRate").Append(level)
                   .Append(",100.000000000) ");
            }
            // New rows get a fresh NEWID detail ID, fbitSpecial=0 and the current time as their
            // timestamp.
            sql.Append("INSERT INTO RetailPriceDetail(fchrItemID, flotRetailPrice, fchrQuoteID, fchrAccountID, fchrdetailID, fbitSpecial, fdtmTimeStamp, flotVipPrice1, flotVipPrice2, flotVipPrice3, flotVipPrice4, flotVipPrice5, flotVipPrice6) SELECT fchrItemID, CAST(flotPrice AS DECIMAL(26,")
               .Append(scale).Append(")), '").Append(SqlText(RetailPriceID))
               .Append("', '").Append(SqlText(AccountID))
               .Append("', NEWID(), 0, GETDATE()");
            for (int level = 1; level <= 6; level++)
            {
                sql.Append(", CAST(flotPrice*@VipLevelDiscountRate").Append(level)
                   .Append("/100 AS DECIMAL(26,").Append(scale).Append("))");
            }
            sql.Append(" FROM Item WITH(NOLOCK) WHERE ");
            return sql.ToString();
        }

        /// <summary>
        /// Adds every item of the account whose item type is in the item-class list ItemClassID,
        /// skipping items with fbitNoUsed='1' and items already in this price list. Because of the
        /// NOT IN filter, running it again adds only items that are still missing.
        /// </summary>
        private bool AddAllItemToRP(string UserInfo, Connection Conn, string AccountID, string ItemClassID, string RetailPriceID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                // The decimal places come from PriceDecimalDigits, with "2" as the default, and
                // must be fetched before the SQL is built because they are part of each CAST.
                short digits = GetPointBit(UserInfo, Conn, "PriceDecimalDigits", "2", ref strErr);
                if (string.IsNullOrEmpty(strErr))
                {
                    if (digits == -1)
                    {
                        strErr = "取账套参数：商品单价小数位数失败！";
                    }
                    else
                    {
                        string strSql = BuildItemPriceInsert(digits, RetailPriceID, AccountID)
                            + "fchrAccountID='" + SqlText(AccountID)
                            + "' AND fbitNoUsed<>'1'  AND fchrItemID NOT IN ( SELECT fchrItemID FROM RetailPriceDetail WITH(NOLOCK) WHERE fchrAccountID='" + SqlText(AccountID)
                            + "' AND fchrQuoteID='" + SqlText(RetailPriceID)
                            + "' )  AND fchrItemTypeID IN ( SELECT fchrItemTypeID FROM RetailItemClassDetail WITH(NOLOCK) WHERE fchrAccountID='" + SqlText(AccountID)
                            + "' AND fchrQuoteID='" + SqlText(ItemClassID) + "' )";
                        object recordsAffected;
                        Conn.Execute(strSql, out recordsAffected, -1);
                        return true;
                    }
                }
                // This is reached when GetPointBit failed. strErr is replaced by a generic message
                // plus the current VB error description.
                strErr = "内部错误：添加全部商品到价格表失败！\r\n详细信息：" + Information.Err().Description;
                return false;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：添加全部商品到价格表失败！\r\n详细信息：" + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads an attribute from the element and returns it trimmed. A missing attribute, which
        /// arrives as a DB null value, gives an empty string.
        /// </summary>
        private static string AttributeText(IXMLDOMElement element, string name)
        {
            object value = element.getAttribute(name);
            if (Information.IsDBNull(value))
            {
                return "";
            }
            return Strings.Trim(Conversions.ToString(value));
        }

        /// <summary>
        /// Common failure ending for IsExistInRetailPrice. It closes the connection and nulls the
        /// caller's variable through ref, then fills ErrDesc. When strErr is empty, it falls back
        /// to the VB error description and raises the error. On every path outXml gets the
        /// item-already-exists message and the transaction votes abort.
        /// </summary>
        private void EndExistCheckWithError(ref Connection conn, string strErr, ref object outXml, ref object ErrDesc)
        {
            if (conn != null)
            {
                conn.Close();
                conn = null;
            }
            if (string.IsNullOrEmpty(strErr))
            {
                ErrDesc = "系统错误：" + Information.Err().Description;
                string source = myUnhandledError;
                string procedure = "IsExistInRetailPrice Function";
                UDRP_Helpers.RaiseError(ref source, ref procedure);
            }
            else
            {
                ErrDesc = Strings.Trim(strErr);
            }
            outXml = "<Ret MSG='该商品已经存在于当前的零售价格表中！请选择其他商品。'/>";
            SetAbort();
        }

        /// <summary>
        /// Expects a root element with AccountID, RetailPriceID and ItemID attributes. It returns
        /// true only when all three are non-blank and IsExistInRP reports false. Every other
        /// outcome goes through EndExistCheckWithError and returns false.
        /// </summary>
        public bool IsExistInRetailPrice(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            Connection conn = null;
            string strErr = "";
            ProjectData.ClearProjectError();
            try
            {
                DOMDocument doc = new DOMDocumentClass();
                // External definitions referenced by the incoming XML are not resolved while
                // loading.
                doc.resolveExternals = false;
                conn = UDRP_Helpers.GetConn(UserInfo, ref strErr);
                if (conn != null || string.IsNullOrEmpty(strErr))
                {
                    if (!doc.loadXML(Conversions.ToString(inXML)))
                    {
                        strErr = "XML文档语法错误！";
                    }
                    else
                    {
                        IXMLDOMElement root = doc.documentElement;
                        if (root == null)
                        {
                            strErr = "传入的XML数据不正确，请与系统管理员联系！";
                        }
                        else
                        {
                            // The attributes are checked in order, and the first blank one sets
                            // its own message, so later ones are not read.
                            string accountID = AttributeText(root, "AccountID");
                            if (accountID == "")
                            {
                                strErr = "无法获取账套信息！";
                            }
                            else
                            {
                                string retailPriceID = AttributeText(root, "RetailPriceID");
                                if (retailPriceID == "")
                                {
                                    strErr = "无法获取零售价格表信息！";
                                }
                                else
                                {
                                    string itemID = AttributeText(root, "ItemID");
                                    if (itemID == "")
                                    {
                                        strErr = "无法获取商品信息！";
                                    }
                                    else if (IsExistInRP(conn, accountID, retailPriceID, itemID, ref strErr))
                                    {
                                        strErr = "该商品已经存在于当前的零售价格表中！";
                                    }
                                    else
                                    {
                                        // On success the connection is closed here, because
                                        // EndExistCheckWithError is not called on this path.
                                        conn.Close();
                                        conn = null;
                                        outXml = "<Ret MSG=''/>";
                                        ErrDesc = "";
                                        SetComplete();
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                }
                EndExistCheckWithError(ref conn, strErr, ref outXml, ref ErrDesc);
                return false;
            }
            catch (Exception ex)
            {
                // Recording the exception as the VB project error lets Err().Description in
                // EndExistCheckWithError report it when strErr is still empty.
                ProjectData.SetProjectError(ex);
                EndExistCheckWithError(ref conn, strErr, ref outXml, ref ErrDesc);
                ProjectData.ClearProjectError();
                return false;
            }
        }

        /// <summary>
        /// Returns false for any input, without using the connection.
        /// </summary>
        private bool HasAssigned(Connection Conn, string AccountID, string RetailPriceID, ref string strErr)
        {
            return false;
        }

        /// <summary>
        /// Returns true for any input and leaves strErr untouched. It is also exposed as dispatch
        /// member 9.
        /// </summary>
        public bool NonDistributeStore(Connection Conn, string AccountID, string RetailPriceID, ref string strErr)
        {
            return true;
        }

        /// <summary>
        /// Deletes one detail row matched by account, quote ID and detail ID, allowing up to 600
        /// seconds for the command.
        /// </summary>
        private bool DeleteRecord(Connection Conn, string AccountID, string RetailPriceID, string DetailID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "DELETE FROM RetailPriceDetail WHERE fchrAccountID='" + SqlText(AccountID)
                    + "' AND fchrQuoteID='" + SqlText(RetailPriceID)
                    + "' AND fchrdetailID='" + SqlText(DetailID) + "'";
                Command cmd = new CommandClass();
                cmd.ActiveConnection = Conn;
                cmd.CommandType = CommandTypeEnum.adCmdText;
                cmd.CommandText = strSql;
                cmd.CommandTimeout = 600;
                object recordsAffected;
                object parameters = Missing.Value;
                cmd.Execute(out recordsAffected, ref parameters, -1);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：数据删除失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Updates the price only on rows flagged fbitSpecial=1 that match account, list, detail
        /// and item. The price text is parsed with the invariant culture and written back in
        /// round-trip form, so "12.5" stays 12.5. Text that does not parse throws and becomes the
        /// error path instead of reaching the SQL.
        /// </summary>
        private bool UpdateRetailPrice(Connection Conn, string AccountID, string RetailPriceID, string DetailID, string ItemID, string RetailPrice, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string price = double.Parse(RetailPrice, NumberStyles.Float, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture);
                string strSql = "UPDATE RetailPriceDetail SET flotRetailPrice=" + price
                    + ", fdtmTimeStamp=GETDATE() WHERE fchrAccountID='" + SqlText(AccountID)
                    + "' AND fchrQuoteID='" + SqlText(RetailPriceID)
                    + "' AND fchrdetailID='" + SqlText(DetailID)
                    + "' AND fchrItemID='" + SqlText(ItemID) + "' AND fbitSpecial=1";
                ExecuteText(Conn, strSql);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：更新零售价格失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Passes the whole ItemTypeIDs string to the stored procedure as one quoted argument. Any
        /// splitting of the list happens in the procedure.
        /// </summary>
        private bool InsertItemToRP_ByItemTypeIDs(Connection Conn, string AccountID, string RetailPriceID, string ItemTypeIDs, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "exec dt_U8RM_AddItemToRP_ByItemTypeIDs '" + SqlText(AccountID)
                    + "','" + SqlText(RetailPriceID) + "','" + SqlText(ItemTypeIDs) + "'";
                object recordsAffected;
                Conn.Execute(strSql, out recordsAffected, -1);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：按类别加入商品到零售价格失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Same pattern as the type-ID variant, but with item IDs and a different stored procedure.
        /// </summary>
        private bool InsertItemToRP_ByItemIDs(Connection Conn, string AccountID, string RetailPriceID, string ItemIDs, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "exec dt_U8RM_AddItemToRP_ByItemIDs '" + SqlText(AccountID)
                    + "','" + SqlText(RetailPriceID) + "','" + SqlText(ItemIDs) + "'";
                object recordsAffected;
                Conn.Execute(strSql, out recordsAffected, -1);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：批量加入商品到零售价格失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Inserts price rows for one item using the same decimal and VIP-rate logic as
        /// AddAllItemToRP. Its predicate matches only item ID and account, with no filter on items
        /// already in the list or on fbitNoUsed.
        /// </summary>
        private bool InsertItemToRP(string UserInfo, Connection Conn, string AccountID, string RetailPriceID, string ItemID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                short digits = GetPointBit(UserInfo, Conn, "PriceDecimalDigits", "2", ref strErr);
                if (string.IsNullOrEmpty(strErr))
                {
                    if (digits == -1)
                    {
                        strErr = "取账套参数：商品单价小数位数失败！";
                    }
                    else
                    {
                        string strSql = BuildItemPriceInsert(digits, RetailPriceID, AccountID)
                            + "fchrItemID='" + SqlText(ItemID)
                            + "' AND fchrAccountID='" + SqlText(AccountID) + "'";
                        ExecuteText(Conn, strSql);
                        SetComplete();
                        return true;
                    }
                }
                strErr = "内部错误：更新零售价格失败！\r\n详细信息：" + Information.Err().Description;
                SetAbort();
                return false;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：更新零售价格失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Returns the detail rows of the given items in one price list, joined to item and
        /// item-type data. Rows are ordered by item type and then item code, and fchrSpecialCN
        /// shows the special flag as text. ItemIDs is expanded into an IN list by SqlTextList.
        /// </summary>
        private Recordset GetNewItems(Connection Conn, string AccountID, string RetailPriceID, string ItemIDs, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "select a.fbitSpecial, a.fchrAccountID, a.fchrdetailID, b.fchrItemCode, a.fchrItemID, b.fchrItemName, b.fchrAddCode, c.fchrItemType, b.fchrItemTypeID, c.fchrItemTypeName, a.fchrdetailID as fchrPKField, a.fchrQuoteID, (CASE WHEN a.fbitSpecial=1 THEN '是' ELSE '否' END) as fchrSpecialCN, b.fchrUnit, b.fchrUnitID, a.fdtmTimeStamp, b.flotPrice, a.flotRetailPrice from RetailPriceDetail as a WITH (NOLOCK) left join Item as b WITH(NOLOCK) on b.fchrItemID=a.fchrItemID and b.fchrAccountID=a.fchrAccountID left join ItemType as c WITH(NOLOCK) on c.fchrItemTypeID=b.fchrItemTypeID and c.fchrAccountID=b.fchrAccountID where a.fchrQuoteID='"
                    + SqlText(RetailPriceID) + "' and a.fchrAccountID='" + SqlText(AccountID)
                    + "' and a.fchrItemID in (" + SqlTextList(ItemIDs) + ") order by c.fchrItemType, b.fchrItemCode";
                Recordset rs = ExecuteText(Conn, strSql);
                if (!rs.EOF)
                {
                    SetComplete();
                    return rs;
                }
                strErr = "零售商品价格明细记录不存在！";
                strErr = "内部错误：取零售商品价格明细记录失败！\r\n详细信息：" + Information.Err().Description;
                // An empty result is treated as failure: the transaction votes abort and null is
                // returned with strErr set.
                SetAbort();
                return null;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：取零售商品价格明细记录失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return null;
            }
        }

        /// <summary>
        /// Copies every detail row of the source list, selected by quote ID only, into the target
        /// list under the given account. Each copied row gets a new detail ID and keeps its price,
        /// special flag and VIP prices. fdtmTimeStamp is not in the column list, so it takes the
        /// column's default or NULL.
        /// </summary>
        private bool CopyRetailPriceDetail(Connection Conn, string AccountID, string RetailPriceID, string SourceRetailPriceID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "INSERT INTO RetailPriceDetail(fchrItemID,flotRetailPrice,fchrQuoteID,fchrAccountID,fchrdetailID,fbitSpecial,flotVipPrice1,flotVipPrice2,flotVipPrice3,flotVipPrice4,flotVipPrice5,flotVipPrice6)\r\nSELECT fchrItemID,flotRetailPrice,'"
                    + SqlText(RetailPriceID) + "','" + SqlText(AccountID)
                    + "',NEWID(),fbitSpecial,flotVipPrice1,flotVipPrice2,flotVipPrice3,flotVipPrice4,flotVipPrice5,flotVipPrice6\r\nFROM RetailPriceDetail WITH (NOLOCK)\r\nWHERE fchrQuoteID='"
                    + SqlText(SourceRetailPriceID) + "'";
                ExecuteText(Conn, strSql);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：复制价格表明细失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// Clears the export and assignment flags and the assignment date of the price list header,
        /// so the list counts as neither assigned nor exported.
        /// </summary>
        private bool UpdateAssignedAndExported(Connection Conn, string AccountID, string RetailPriceID, ref string strErr)
        {
            ProjectData.ClearProjectError();
            try
            {
                string strSql = "UPDATE RetailPrice SET fbitExport=0,fbitAssigned=0,fdtmAssigned=NULL WHERE fchrQuoteID='" + SqlText(RetailPriceID) + "'";
                ExecuteText(Conn, strSql);
                SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                strErr = "内部错误：更改价格表分配标记、下发标记失败！\r\n详细信息：" + ex.Message;
                SetAbort();
                return false;
            }
        }

        /// <summary>
        /// COM dispatch interface of the class. The DispId values fix each member's dispatch ID for
        /// late-bound callers, so they must not be renumbered.
        /// </summary>
        [ComVisible(true), Guid("CCD4E84E-D5F9-4222-BABF-3ADF3D16F044")]
        public interface _ClsRetailPrice
        {
            [DispId(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(2)]
            object SaveTracePrice(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(3)]
            bool UpdateClsRetailPrice(string UserInfo, object InXmlData, ref object ErrDesc);
            [DispId(4)]
            bool PriceAdjustAutoEffect(Connection Conn, string PriceAdjustID, string AccountID, ref string strErr);
            [DispId(5)]
            object GetPriceChange(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(6)]
            bool AddAllItem(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(7)]
            object SaveItemPrice(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(8)]
            bool IsExistInRetailPrice(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(9)]
            bool NonDistributeStore(Connection Conn, string AccountID, string RetailPriceID, ref string strErr);
            [DispId(10)]
            object DeleteItemPrice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(11)]
            bool SpecialInput(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(12)]
            bool MultiAddItem_ByItemTypeIDs(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(13)]
            bool MultiAddItem(string UserInfo, object inXML, ref object OutXmlData, ref object ErrDesc);
        }
    }
}
