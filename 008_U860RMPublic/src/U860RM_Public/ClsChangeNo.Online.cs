/*
 * Sets or clears the use of the change numbers listed in a till's XML request, all inside one SQL
 * transaction. Each Param element is checked against its ChangeNo row and then updated. A use
 * (Used or LQXS) sets fintState 1 and records the date, store and voucher. Any other type resets
 * fintState 0 and clears the date and voucher. The first check that fails rolls back the numbers
 * already updated in the request and puts the reason in ErrDesc; otherwise all updates commit
 * together.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic.CompilerServices;
using MSXML2;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public
{
    public partial class ClsChangeNo
    {
        /// <summary>
        /// Marks change numbers used by a till's voucher (fintType Used, LQXS a sale paid by
        /// the voucher) or frees them again (UnUsed, LQTH its return). The request is
        /// &lt;Data&gt;&lt;Param fintType fdtmUsedDate fchrStoreDefineID fchrInOutVouchID
        /// fchrChangeNo .../&gt;...&lt;/Data&gt;; either every number changes or none.
        /// </summary>
        public object SetChangeNoUseStatus(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc)
        {
            SqlConnection Cnn = null;
            ErrDesc = "";
            strOutXml = "";
            try
            {
                DOMDocument dom = new DOMDocumentClass();
                // A string that MSXML cannot parse ends the call here, before any connection is
                // opened. The return value is null on every path, so callers read ErrDesc and not
                // the result.
                if (!dom.loadXML(Conversions.ToString(strInxml)))
                {
                    ErrDesc = "传入的参数错误！";
                    return null;
                }
                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);
                // Every select and update in the loop runs on this transaction, so rejecting a
                // number later in the request also undoes the updates made for earlier numbers.
                using (SqlTransaction transaction = Cnn.BeginTransaction())
                {
                    foreach (IXMLDOMNode node in dom.documentElement.selectNodes("Param"))
                    {
                        IXMLDOMElement param = (IXMLDOMElement)node;
                        string number = Conversions.ToString(param.getAttribute("fchrChangeNo"));
                        string type = Conversions.ToString(param.getAttribute("fintType"));
                        // Only Used and LQXS count as a use. Any other fintType, whether LQTH,
                        // UnUsed or an unknown text, frees the number.
                        bool used = type == "Used" || type == "LQXS";
                        SqlCommand command = new SqlCommand("select fintState,fbitStop from ChangeNo with(nolock) where fchrChangeNo=@no", Cnn, transaction);
                        command.Parameters.AddWithValue("@no", number);
                        DataTable row = new DataTable();
                        new SqlDataAdapter(command).Fill(row);
                        // A missing number is rejected in both directions. The stopped and
                        // already-used checks apply only to a use, so freeing a number that is
                        // stopped, or already free, goes through.
                        if (row.Rows.Count == 0)
                        {
                            ErrDesc = "提货单号" + number + "不存在！";
                        }
                        else if (used && Conversions.ToBoolean(row.Rows[0]["fbitStop"]))
                        {
                            ErrDesc = "提货单号" + number + "已停用！";
                        }
                        else if (used && Conversions.ToInteger(row.Rows[0]["fintState"]) != 0)
                        {
                            ErrDesc = "提货单号" + number + "已使用！";
                        }
                        // ErrDesc starts empty on entry and only the checks above set it, so a
                        // non-empty value means this Param failed.
                        if (Conversions.ToString(ErrDesc) != "")
                        {
                            transaction.Rollback();
                            UDataProvider.CloseConnection(ref Cnn);
                            SetAbort();
                            return null;
                        }
                        // Freeing a number leaves fchrStoreDefineID as it was; only the state,
                        // date and voucher are reset.
                        command = new SqlCommand(used
                            ? "update ChangeNo set fintState=1,fdtmUsedDate=@date,fchrStoreDefineID=@store,fchrRetailVouchID=@vouch where fchrChangeNo=@no"
                            : "update ChangeNo set fintState=0,fdtmUsedDate=null,fchrRetailVouchID=null where fchrChangeNo=@no", Cnn, transaction);
                        command.Parameters.AddWithValue("@no", number);
                        if (used)
                        {
                            string date = Conversions.ToString(param.getAttribute("fdtmUsedDate"));
                            // An empty fdtmUsedDate stamps the server's current time. Otherwise
                            // the text is converted, and a date that does not convert throws into
                            // the catch, where disposing the uncommitted transaction as the using
                            // block ends rolls it back.
                            command.Parameters.AddWithValue("@date", date == "" ? (object)DateTime.Now : Conversions.ToDate(date));
                            command.Parameters.AddWithValue("@store", Conversions.ToString(param.getAttribute("fchrStoreDefineID")));
                            // The request's fchrInOutVouchID is stored in the fchrRetailVouchID
                            // column.
                            command.Parameters.AddWithValue("@vouch", Conversions.ToString(param.getAttribute("fchrInOutVouchID")));
                        }
                        command.ExecuteNonQuery();
                    }
                    transaction.Commit();
                }
                UDataProvider.CloseConnection(ref Cnn);
                SetComplete();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                // An error text already set by a check is kept; ErrDesc takes the exception's
                // message only when it is still empty.
                if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                {
                    ErrDesc = ex.Message;
                }
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = "SetChangeNoUseStatus Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return null;
        }
    }
}
