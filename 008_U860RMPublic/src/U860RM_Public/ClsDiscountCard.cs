/*
 * Loads discount card numbers from XML into the DiscountCardNo table inside a COM+ transaction and
 * reports which numbers already existed. LoadDiscountCardNo gets a connection string from a
 * late-bound login object, then inserts every Code value with the marker state 99 in parameterized
 * batches. It lists staged numbers that duplicate a row in another state for the same account and
 * quote, deletes those duplicates, promotes the rest to state 0, and returns the duplicates in an
 * outXml Data element. CreateCommand and ExecuteInsertBatch bind the shared parameters.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Web.Services;
using ADODB;
using MSXML2;
using U8RM_LanguageLib;
using UFIDA.U8.DRP;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using _Connection = ADODB._Connection;
using _Recordset = ADODB._Recordset;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [Transaction(TransactionOption.Required)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComClass("A4D05BFC-C03C-4fc8-BB9C-A825B65D9FBB", "DDFB71CE-AFF7-4a18-9539-56112F200D9A", "A4D05BFC-C03C-4fc8-BB9C-A825B65D9FBB")]
    [ProgId("U860RM_Public.ClsDiscountCard")]
    [Guid("A4D05BFC-C03C-4fc8-BB9C-A825B65D9FBB")]
    public class ClsDiscountCard : ServicedComponent, ClsDiscountCard._ClsDiscountCard
    {
        public ClsDiscountCard()
        {
            getms = new GetMessage();
        }

        /// <summary>
        /// Ret is never assigned, so the return value is always null; callers read the result from
        /// outXml and the failure text from ErrDesc.
        /// </summary>
        public object LoadDiscountCardNo(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            string fchrDCNo = default, SQL = default, fchrQuoteID = default, fchrAccountID = default, fchrTimes = default;
            object Ret = default;
            MSXML2.IXMLDOMElement xe = default;
            int RecordCount = default, MAXCnt = default, k = default, m = default;
            DOMDocument pluginDoc;
            string fchrOperatorID = default;
            object objConn = default;
            SqlConnection cn = default;
            IXMLDOMNodeList xmlNodeList = default;
            DataTable dt = default;
            List<string> codeValues = new List<string>();
            string errSource, errMessage;
            try
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

                fchrDCNo = "";
                pluginDoc = new DOMDocumentClass();
                objConn = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                fchrOperatorID = "";
                SQL = "";
                // Slots 0 and 3 are flagged for copy-back, so the values getConn_NET writes into
                // them come back and are copied into UserInfo and ErrDesc below.
                object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                bool[] copyBack = new bool[] { true, false, false, true };
                object connResult = NewLateBinding.LateGet(objConn, null, "getConn_NET", connArgs, null, null, copyBack);
                if (copyBack[0])
                {
                    UserInfo = Conversions.ToString(connArgs[0]);
                }
                if (copyBack[3])
                {
                    ErrDesc = connArgs[3];
                }
                string connstring = Conversions.ToString(connResult);

                cn = UDataProvider.GetConnection(connstring);
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref cn);

                // A non-empty ErrDesc after the login call skips all XML work and falls through to
                // the abort path below.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                }
                else
                    //传入的参数为空
                    if (!pluginDoc.loadXML(Conversions.ToString(inXML)))
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    // If an attribute is missing, getAttribute returns null and ToString throws,
                    // which sends control to the catch block.
                    fchrAccountID = pluginDoc.documentElement.getAttribute("OrgID").ToString();
                    fchrOperatorID = pluginDoc.documentElement.getAttribute("uid").ToString();
                    fchrQuoteID = pluginDoc.documentElement.getAttribute("QuoteID").ToString();
                    fchrTimes = pluginDoc.documentElement.getAttribute("Times").ToString();

                    //保存 可用
                    xmlNodeList = pluginDoc.childNodes.get_item(0).selectNodes("Code");
                    IEnumerator iEnu1 = xmlNodeList.GetEnumerator();
                    while (iEnu1.MoveNext())
                    {
                        xe = (MSXML2.IXMLDOMElement)iEnu1.Current;
                        // RecordCount numbers the placeholders from 1 while codeValues is indexed
                        // from 0, matching ExecuteInsertBatch: the third code becomes @Code3 and
                        // sits in codeValues[2].
                        RecordCount = checked(RecordCount + 1);
                        SQL = SQL + "INSERT INTO " + "DiscountCardNo" + "(fchrDCNoID, fchrDCNo, fchrQuoteID, fchrAccountID, fintState, fintTotalCount, fdtmLastModify, fchrOperatorID) VALUES(NEWID(),@Code" + RecordCount + ",@QuoteID,@AccountID,99,@Times,GETDATE(),@OperatorID); " + "\r\n";
                        codeValues.Add(Convert.ToString(xe.getAttribute("Value")));
                        // A batch is flushed once it holds 101 statements, and numbering restarts
                        // at @Code1; for 250 codes the batches are 101, 101 and 48.
                        if (RecordCount > 100)
                        {
                            ExecuteInsertBatch(cn, SQL, codeValues, fchrAccountID, fchrQuoteID, fchrTimes, fchrOperatorID);
                            SQL = "";
                            RecordCount = 0;
                            codeValues.Clear();
                        }
                    }
                    if (iEnu1 is IDisposable)
                    {
                        (iEnu1 as IDisposable).Dispose();
                    }
                    // After a flush RecordCount is reset, so the empty-SQL test is what decides
                    // here; with no Code elements nothing is inserted.
                    if (RecordCount <= 100 & Operators.CompareString(SQL, "", false) != 0)
                    {
                        ExecuteInsertBatch(cn, SQL, codeValues, fchrAccountID, fchrQuoteID, fchrTimes, fchrOperatorID);
                    }

                    SQL = "";
                    // The self-join pairs each staged row (state 99) with a row of the same
                    // number, account and quote in any other state; a number with several such
                    // matches appears once per match.
                    SQL = SQL + " SELECT b.fchrDCNo FROM " + "DiscountCardNo" + " a INNER JOIN " + "DiscountCardNo" + " b ON a.fchrDCNo = b.fchrDCNo And a.fchrAccountID = b.fchrAccountID And a.fchrQuoteID = b.fchrQuoteID WHERE a.fintState <> 99 and b.fintState =99 And a.fchrAccountID =@AccountID And a.fchrQuoteID = @QuoteID order by b.fchrDCNo";
                    using (SqlCommand selectCmd = CreateCommand(cn, SQL, fchrAccountID, fchrQuoteID))
                    using (SqlDataAdapter adapter = new SqlDataAdapter(selectCmd))
                    {
                        dt = new DataTable();
                        adapter.Fill(dt);
                    }
                    if (dt.Rows.Count > 0)
                    {
                        k = 0;
                        MAXCnt = checked(dt.Rows.Count - 1);
                        for (m = k; m <= MAXCnt; m = checked(m + 1))
                        {
                            // Each number gets a trailing full-width semicolon, so numbers A and B
                            // yield "A；B；".
                            fchrDCNo = fchrDCNo + dt.Rows[m]["fchrDCNo"].ToString() + "；";
                        }
                    }

                    //将final中存在的进行重复性删除
                    SQL = " DELETE FROM " + "DiscountCardNo" + " WHERE fchrDCNoID IN (" + "SELECT b.fchrDCNoID FROM " + "DiscountCardNo";
                    SQL = SQL + " a INNER JOIN " + "DiscountCardNo" + " b ON a.fchrDCNo = b.fchrDCNo And a.fchrAccountID = b.fchrAccountID And a.fchrQuoteID = b.fchrQuoteID WHERE a.fintState <> 99 and b.fintState =99 And a.fchrAccountID =@AccountID And a.fchrQuoteID = @QuoteID); " + "UPDATE " + "DiscountCardNo" + " SET fintState = 0 WHERE fintState=99 And fchrAccountID =@AccountID And fchrQuoteID = @QuoteID;";
                    using (SqlCommand updateCmd = CreateCommand(cn, SQL, fchrAccountID, fchrQuoteID))
                    {
                        updateCmd.ExecuteNonQuery();
                    }
                    // NumOfHasExist is the row count of the duplicate query, including repeated
                    // matches, and NumOfGen is left blank.
                    outXml = "<Data NumOfHasExist='" + dt.Rows.Count + "' NumOfGen=' ' CardCodesHasExist='" + fchrDCNo + "' ErrDesc=''></Data>";
                }

                //关闭数据库
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref cn);
                cn = null;
                pluginDoc = null;

                // An error text from the login call or the XML check aborts the transaction and is
                // raised with the method name as prefix.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    errSource = myUnhandledError;
                    errMessage = Conversions.ToString(Operators.AddObject("LoadDiscountCardNo Function", ErrDesc));
                    UDRP_Helpers.RaiseError(ref errSource, ref errMessage);
                }
                else
                {
                    SetComplete();
                }
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                cn = null;
                pluginDoc = null;
                // A blank ErrDesc is filled from the VB Err object, which SetProjectError has just
                // loaded from the caught exception; otherwise the earlier text is kept.
                if (Operators.CompareString(Strings.Trim(Conversions.ToString(ErrDesc)), "", false) == 0)
                {
                    ErrDesc = Information.Err().Description;
                }
                else
                {
                    ErrDesc = ErrDesc;
                }

                errSource = myUnhandledError;
                errMessage = Conversions.ToString(Operators.AddObject("LoadDiscountCardNo Function", ErrDesc));
                UDRP_Helpers.RaiseError(ref errSource, ref errMessage);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return Ret;
        }

        private static SqlCommand CreateCommand(SqlConnection cn, string sql, string fchrAccountID, string fchrQuoteID)
        {
            SqlCommand cmd = new SqlCommand(sql, cn);
            cmd.Parameters.AddWithValue("@AccountID", fchrAccountID);
            cmd.Parameters.AddWithValue("@QuoteID", fchrQuoteID);
            return cmd;
        }

        private static void ExecuteInsertBatch(SqlConnection cn, string sql, List<string> codeValues, string fchrAccountID, string fchrQuoteID, string fchrTimes, string fchrOperatorID)
        {
            using (SqlCommand cmd = CreateCommand(cn, sql, fchrAccountID, fchrQuoteID))
            {
                cmd.Parameters.AddWithValue("@Times", fchrTimes);
                cmd.Parameters.AddWithValue("@OperatorID", fchrOperatorID);
                for (int i = 0; i < codeValues.Count; i++)
                {
                    cmd.Parameters.AddWithValue("@Code" + (i + 1), codeValues[i]);
                }
                cmd.ExecuteNonQuery();
            }
        }

        protected override void Activate()
        {
        }

        protected override bool CanBePooled()
        {
            // Returning false makes COM+ discard each instance after use instead of pooling it.
            return false;
        }

        protected override void Deactivate()
        {
        }

        private void SetAbort()
        {
            // The vote is cast only when the call runs inside a transaction context.
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        [ComVisible(true), Guid("DDFB71CE-AFF7-4a18-9539-56112F200D9A")]
        public interface _ClsDiscountCard
        {
            /// <summary>
            /// Late-bound COM callers bind to this DispId.
            /// </summary>
            [DispId(1)]
            object LoadDiscountCardNo(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
        }
        /// <summary>
        /// These GUIDs repeat the ones in the class attributes and must stay in step with them.
        /// </summary>
        public const string ClassId = "A4D05BFC-C03C-4fc8-BB9C-A825B65D9FBB";
        public const string InterfaceId = "DDFB71CE-AFF7-4a18-9539-56112F200D9A";
        public const string EventsId = "A4D05BFC-C03C-4fc8-BB9C-A825B65D9FBB";
        private const string ErrUnknown = "未知错误";
        private const string myUnhandledError = "U860RM_Public.ClsDiscountCard";
        private object getms;
    }

}
