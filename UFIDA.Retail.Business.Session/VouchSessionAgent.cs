/*
 * Keeps an in-flight voucher save recoverable through the VouchSession table. A save calls
 * InsertSession to write the serialized data under a new GUID, and DeleteSession removes that row
 * once the save is done. On the next run, IsSessionExisted puts the oldest row of this agent's
 * vouchType into sessionID, GetSessionData reads its text, CheckSession tests whether the voucher
 * is already in the local tables, and DoRepaire hands the data to RepaireHanle. The row-specific
 * calls all act on whichever row the last IsSessionExisted or InsertSession put into sessionID.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Business.Session.VouchSession
{
    /// <summary>
    /// 单据会话：保存中的单据先记入 VouchSession 表（fchrData 为单据数据），保存完成后删除；
    /// 保存被中断时，下次保存前由 CheckSession 判断并用 DoRepaire 补存。
    /// ftinStatus 为1表示修复失败的异常会话。
    /// </summary>
    public class VouchSessionAgent
    {
        /// <summary>
        /// Hooks receive the caller's open transaction and report failure by returning false with
        /// text in message.
        /// </summary>
        public delegate bool UpdateHandleDelegate(IDbTransaction transaction, ref string message);
        public delegate bool RepairHandleDelegate(ISerializableData data, ref string message);

        /// <summary>要记入会话的单据数据</summary>
        public ISerializableData data;
        /// <summary>会话的单据类型</summary>
        public VouchDataType vouchType = VouchDataType.SaleRetail;
        /// <summary>最近一次操作的错误信息</summary>
        public string strErrorMsg = "";
        /// <summary>上传在线数据前（记入会话）</summary>
        public UpdateHandleDelegate BeforeUpdateHandle;
        /// <summary>上传在线数据后（删除会话）</summary>
        public UpdateHandleDelegate AfterUpdateHandle;
        /// <summary>补存中断的单据</summary>
        public RepairHandleDelegate RepaireHanle;

        /// <summary>
        /// Empty until IsSessionExisted or InsertSession sets it; GetSessionData, DeleteSession,
        /// RepairSessionStatus and CreateReportData all act on the row it names.
        /// </summary>
        protected string sessionID = "";

        public VouchSessionAgent()
        {
        }

        #region 会话
        /// <summary>
        /// 存在本类型的会话（取最早的一条）
        /// </summary>
        public bool IsSessionExisted()
        {
            strErrorMsg = "";
            try
            {
                // Oldest first by fdtmDate, so when several sessions of one type are pending, the
                // earliest save is handled first.
                object id = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                    "SELECT TOP 1 fchrID FROM VouchSession WHERE fintType=@type ORDER BY fdtmDate",
                    new SqlParameter("@type", (int)vouchType));
                // Assigned on every successful query, replacing any id from an earlier call; an
                // exception skips this and leaves the previous id in place.
                sessionID = Tools.GetStringColumnValue(id);
                return sessionID.Length > 0;
            }
            catch (Exception ex)
            {
                // A failed query also returns false, so strErrorMsg is what separates "no session"
                // from "query failed".
                strErrorMsg = ex.Message;
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// 取会话的单据数据
        /// </summary>
        public string GetSessionData()
        {
            strErrorMsg = "";
            try
            {
                object value = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                    "SELECT fchrData FROM VouchSession WHERE fchrID=@id", new SqlParameter("@id", sessionID));
                return Tools.GetStringColumnValue(value);
            }
            catch (Exception ex)
            {
                strErrorMsg = ex.Message;
                Logger.WriteLine(ex.ToString());
                // An empty string comes back both for a failed read and for a missing or empty
                // row; strErrorMsg tells these apart.
                return "";
            }
        }

        /// <summary>
        /// 把 data 记入会话（在单独的连接中提交，保存事务回滚后仍在）
        /// </summary>
        public bool InsertSession()
        {
            strErrorMsg = "";
            try
            {
                VouchSerializable serializer = new VouchSerializable();
                // The new id is stored before the insert runs, so after a failed insert sessionID
                // names a row that does not exist.
                sessionID = Guid.NewGuid().ToString();
                // ftinStatus starts at 0 and fdtmDate takes the server time that IsSessionExisted
                // sorts by; data is serialized at this moment, so later changes to it are not
                // stored.
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
                    "INSERT INTO VouchSession(fchrID, fintType, fchrData, ftinStatus, fdtmDate) VALUES(@id, @type, @data, 0, GETDATE())",
                    new SqlParameter("@id", sessionID), new SqlParameter("@type", (int)vouchType),
                    new SqlParameter("@data", serializer.Serialize(data)));
                return true;
            }
            catch (Exception ex)
            {
                strErrorMsg = ex.Message;
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// 删除当前会话
        /// </summary>
        public bool DeleteSession()
        {
            strErrorMsg = "";
            try
            {
                // Deletes only the row named by sessionID, not other rows of the same type.
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
                    "DELETE FROM VouchSession WHERE fchrID=@id", new SqlParameter("@id", sessionID));
                return true;
            }
            catch (Exception ex)
            {
                strErrorMsg = ex.Message;
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// 把当前会话标为异常（修复失败）
        /// </summary>
        public void RepairSessionStatus()
        {
            try
            {
                // Failures here are only logged; strErrorMsg is neither cleared nor set.
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
                    "UPDATE VouchSession SET ftinStatus=1 WHERE fchrID=@id", new SqlParameter("@id", sessionID));
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// 会话单据（零售单）是否需要补存：0 需要（本地没有这张单据），1 不需要（已保存），-99 数据无法判断
        /// </summary>
        public virtual int CheckSession()
        {
            // The base version understands only RetailSession; any other data type gives -99, so
            // each other session type needs its own override.
            RetailSession retail = data as RetailSession;
            if (retail == null || retail.bulkDataSet == null || !retail.bulkDataSet.Tables.Contains("RetailVouch")
                || retail.bulkDataSet.Tables["RetailVouch"].Rows.Count == 0)
            {
                return -99;
            }
            string id = Tools.GetStringColumnValue(retail.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrRetailVouchID"]);
            return IsVouchSaved("RetailVouch", "fchrRetailVouchID", id) ? 1 : 0;
        }

        /// <summary>
        /// 用 RepaireHanle 补存会话中的单据
        /// </summary>
        public bool DoRepaire(ISerializableData session, ref string message)
        {
            if (RepaireHanle == null)
            {
                // Without a repair hook nothing is repaired, and the method returns false with an
                // empty message.
                message = "";
                return false;
            }
            return RepaireHanle(session, ref message);
        }

        /// <summary>
        /// 本地是否已有该单据（表 tableName 中主键为 id 的行）
        /// </summary>
        protected static bool IsVouchSaved(string tableName, string keyName, string id)
        {
            // A null id is searched as an empty string.
            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                string.Format("SELECT 1 FROM {0} WHERE {1}=@id", tableName, keyName), new SqlParameter("@id", id ?? ""));
            // Any returned value counts as found, and ExecuteScalar gives null when no row
            // matches; exceptions are not caught here and reach the caller of CheckSession.
            return o != null && o != DBNull.Value;
        }

        /// <summary>
        /// 写操作日志：补存的单据记入 AppLog
        /// </summary>
        public bool CreateReportData(IDbTransaction transaction, ref string message)
        {
            try
            {
                // Runs inside the caller's transaction, so the log row is kept only if that
                // transaction commits; fchrRawData records the session id.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                    "INSERT INTO AppLog(fchrMessage, fchrType, fintCategoryID, fchrRawData, fchrUser, fdtmTime) VALUES(@message, @type, 0, @raw, @user, GETDATE())",
                    new SqlParameter("@message", "补存中断的单据"), new SqlParameter("@type", "消息"),
                    new SqlParameter("@raw", sessionID), new SqlParameter("@user", Tools.GetStringSysPara("操作员名称")));
                return true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return false;
            }
        }
        #endregion

        #region 优礼券零售单号
        /// <summary>
        /// 存在该类型的优礼券会话
        /// </summary>
        public bool IsUYLSessionExisted(VouchDataType type)
        {
            // Swaps vouchType only for this query and then restores it; IsSessionExisted catches
            // its own exceptions, so the restore always runs, and sessionID keeps the row found
            // for the given type.
            VouchDataType old = vouchType;
            vouchType = type;
            bool existed = IsSessionExisted();
            vouchType = old;
            return existed;
        }

        /// <summary>
        /// 取优礼券会话的单据号与单据类型
        /// </summary>
        public void GetUYLSessionData(VouchDataType type, ref string vouchCode, ref string vouchType)
        {
            strErrorMsg = "";
            try
            {
                // Reads the oldest row of the given type directly, without using sessionID or the
                // agent's vouchType.
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                    "SELECT TOP 1 fchrCode, fchrVouchType FROM VouchSession WHERE fintType=@type ORDER BY fdtmDate",
                    new SqlParameter("@type", (int)type));
                // With no row, the ref arguments keep the values the caller passed in.
                if (ds.Tables[0].Rows.Count > 0)
                {
                    vouchCode = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrCode"]);
                    // The vouchType parameter hides the field of the same name, so this sets the
                    // caller's string, not the agent's session type.
                    vouchType = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVouchType"]);
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = ex.Message;
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// 在事务中删除优礼券会话
        /// </summary>
        public bool DeleteUYLSession(IDbTransaction transaction, string vouchCode, VouchDataType type, ref string message)
        {
            try
            {
                // Removes every row of that type that has the voucher code, inside the caller's
                // transaction; a null code is matched as an empty string.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                    "DELETE FROM VouchSession WHERE fintType=@type AND fchrCode=@code",
                    new SqlParameter("@type", (int)type), new SqlParameter("@code", vouchCode ?? ""));
                return true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return false;
            }
        }
        #endregion
    }
}
