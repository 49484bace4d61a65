/*
 * Implements a COM+ transactional component that maintains store operators and their rights in SQL
 * Server: role menu lists, enabled flags, deletion, menu authority and password resets. Each
 * public operation follows one pattern: ask the late-bound login object for a connection string,
 * open a connection through UDataProvider, and parse the input XML with MSXML. It then splits a
 * comma-separated id list and runs concatenated SQL in batches flushed every 50 ids, with values
 * passed through EscapeSqlValue. Results go back through the by-reference OutXML and ErrDesc
 * arguments, and each operation votes with SetComplete on success or SetAbort after an exception.
 * CreateEncryptKey and Encrypt give the salted byte-shift encoding that SetInitPWD stores, and
 * Decrypt undoes it.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using MSXML2;
using System.Data.SqlClient;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using System;
using System.Linq;
using System.Text;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using System.Data;
using System.Security.Cryptography;

namespace U860RM_Public.U860RM_Public {
    /// <summary>
    /// Transaction(Required) makes COM+ run each call inside a transaction, which SetComplete and
    /// SetAbort vote on. ComClass, Guid and ProgId fix the COM identity that late-bound callers
    /// use, so they must stay in step with ClassId, InterfaceId and EventsId below.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), ComClass("A67207B5-6CD7-43DC-9122-2991E5DD2C25", "05491D16-7BBA-4455-8C25-906C4BB62E44", "A67207B5-6CD7-43DC-9122-2991E5DD2C25"), ProgId("U860RM_Public.ClsStoreOperator"), Guid("A67207B5-6CD7-43DC-9122-2991E5DD2C25"), Transaction(TransactionOption.Required)]
    public class ClsStoreOperator : ServicedComponent, ClsStoreOperator._ClsStoreOperator {
        
        /// <summary>
        /// Parameterless constructor needed for COM creation; the class has no instance fields, so
        /// instances carry nothing between calls.
        /// </summary>
        public ClsStoreOperator() {
        }
        
        /// <summary>
        /// Replaces a role's menu list. It reads RoleID and the comma-separated SelectedValue from
        /// the root element of strInXml, deletes every sys_StoreRoleDetail row of that role, then
        /// inserts one row per menu name. returnValue is never assigned, so callers always get null
        /// and must read OutXML and ErrDesc instead.
        /// </summary>
        public object SaveRole(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc) {
            ProjectData.ClearProjectError();
            object NetObj = null;
            DOMDocument xmlDoc = null;
            string strVouchType = null;
            string strAccID = null;
            string strSQL = null;
            string[] arrDetail = null;
            SqlConnection MyConnection = null;
            double iLoop = 0;
            object returnValue = null;

            try {
                // Late-bound login helper; its getConn_NET turns the caller's UserInfo into a
                // connection string.
                NetObj = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                xmlDoc = new DOMDocument();
                MyConnection = new SqlConnection();

                // Arguments 0 and 3 (UserInfo and ErrDesc) are offered as by-reference. The binder
                // reports in copyBack which ones matched by-reference parameters, and only those
                // are copied back below, so the caller sees any changes.
                object[] connArgs = new object[]  {
    UserInfo, ((string) ""), ((string) ""), ErrDesc
};
                bool[] copyBack = new bool[] {true, false, false, true};
                object connString = NewLateBinding.LateGet(NetObj, ((System.Type) null), ("getConn_NET"), connArgs, ((string[]) null), ((System.Type[]) null), copyBack);
                if (copyBack[0])
                    UserInfo = ((string) Conversions.ChangeType(connArgs[0], typeof(string)));
                if (copyBack[3])
                    ErrDesc = connArgs[3];
                // strVouchType holds the connection string here, not a voucher type; other methods
                // reuse the same variable for query text.
                strVouchType = Conversions.ToString(connString);

                MyConnection = UDataProvider.GetConnection(strVouchType);
                UDataProvider.OpenConnection(ref MyConnection);

                // Stops MSXML from fetching external DTDs or entities while parsing the caller's
                // XML.
                xmlDoc.resolveExternals = false;
                xmlDoc.loadXML(Conversions.ToString(strInXml));

                string RoleID = Conversions.ToString(xmlDoc.documentElement.getAttribute("RoleID"));

                // The delete runs before the inserts so the saved list replaces the old one rather
                // than adding to it. EscapeSqlValue doubles quotes, so a role id a'b appears as
                // 'a''b' in the SQL.
                strSQL = ("Delete From sys_StoreRoleDetail Where fchrRoleID='" + (EscapeSqlValue(RoleID) + "'"));
                UDataProvider.ExecuteNonQuery(MyConnection, strSQL);

                object Temp = xmlDoc.documentElement.getAttribute("SelectedValue");
                // NullToString turns a missing attribute into text before splitting.
                strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                // Splitting empty text still gives one empty element, so an empty SelectedValue
                // inserts one row with an empty menu name.
                arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);

                strSQL = "";
                // The loop is 1-based over UBound+1 elements, so iLoop - 1 is the array index; the
                // double counter is rounded back to int for indexing.
                var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {

                    strSQL = (
                        strSQL + 
                        "Insert Into sys_StoreRoleDetail(fchrRoleID,fchrMenuName) Values('" + 
                        EscapeSqlValue(RoleID) + 
                        "','" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                    "');");

                    // Statements are sent in batches. With 120 menu names a batch executes at
                    // iLoop 50 and 100, and the remaining 20 go out in the flush after the loop.
                    if (((iLoop % 50) == 0)) {
                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                        strSQL = "";
                    }
                }
                if (Operators.CompareString(strSQL, "", false) != 0) {
                    UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    strSQL = "";
                }
                
                OutXML = ("<Data RoleID='" + (RoleID + "'/>"));

                UDataProvider.CloseConnection(ref MyConnection);
                xmlDoc = null;
                // Votes to commit; this is reached only after every batch has executed, so a
                // failure in any batch goes to SetAbort instead.
                SetComplete();
            }
            catch (Exception ex) {
                // On any exception ErrDesc keeps a message already set by getConn_NET, or
                // otherwise takes the VB error description. RaiseError receives the class name and
                // method label, and SetAbort votes to roll back.
                ProjectData.SetProjectError(ex);
                MyConnection = null;
                xmlDoc = ((DOMDocument) null);

                if (Operators.ConditionalCompareObjectEqual(ErrDesc, ((object) ("")), false))
                    ErrDesc = Information.Err().Description;

                string projectError = myUnhandledError;
                string functionName = "SaveRole Function";
                UDRP_Helpers.RaiseError(ref projectError, ref functionName);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return returnValue;
        }
        
        /// <summary>
        /// Sets the enabled flag of several operators at once. OpType from the root element is
        /// written into fbitEnabled, and fdtmLastUpdated is stamped, for each id in the
        /// comma-separated fchrId attribute. Connection setup, batching and error handling match
        /// SaveRole.
        /// </summary>
        public object SetNoUsed(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc) {
            ProjectData.ClearProjectError();
            object NetObj = null;
            DOMDocument xmlDoc = null;
            string strVouchType = null;
            string strAccID = null;
            string strSQL = null;
            string[] arrDetail = null;
            SqlConnection MyConnection = null;
            double iLoop = 0;
            object returnValue = null;

            try {
                NetObj = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                xmlDoc = new DOMDocument();
                MyConnection = new SqlConnection();

                object[] connArgs = new object[]
{
    UserInfo, ((string) ""), ((string) ""), ErrDesc
};
                bool[] copyBack = new bool[] {true, false, false, true};
                object connString = NewLateBinding.LateGet(NetObj, ((System.Type) null), ("getConn_NET"), connArgs, ((string[]) null), ((System.Type[]) null), copyBack);
                if (copyBack[0])
                    UserInfo = ((string) Conversions.ChangeType(connArgs[0], typeof(string)));
                if (copyBack[3])
                    ErrDesc = connArgs[3];
                strVouchType = Conversions.ToString(connString);

                MyConnection = UDataProvider.GetConnection(strVouchType);
                UDataProvider.OpenConnection(ref MyConnection);

                xmlDoc.resolveExternals = false;
                xmlDoc.loadXML(Conversions.ToString(strInXml));


                // The same OpType value is written to every listed operator; it only passes
                // through EscapeSqlValue.
                string OpType = Conversions.ToString(xmlDoc.documentElement.getAttribute("OpType"));

                object Temp = xmlDoc.documentElement.getAttribute("fchrId");
                strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);

                strSQL = "";
                var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {

                    strSQL = (
                        strSQL + 
                        "update StoreOperator set fbitEnabled = '" + EscapeSqlValue(OpType) + "',fdtmLastUpdated=getdate() where fchrid ='" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                    "';");

                    // Flushes every 50 updates; any remainder is executed after the loop.
                    if (((iLoop % 50) == 0)) {
                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                        strSQL = "";
                    }
                }
                if (Operators.CompareString(strSQL, "", false) != 0) {
                    UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    strSQL = "";
                }

                // The whole comma-separated list is echoed, not just the last id.
                OutXML = ("<Data fchrid='" + (strAccID + "'/>"));
                UDataProvider.CloseConnection(ref MyConnection);
                xmlDoc = null;
                SetComplete();
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                MyConnection = null;
                xmlDoc = ((DOMDocument) null);

                if (Operators.ConditionalCompareObjectEqual(ErrDesc, ((object) ("")), false))
                    ErrDesc = Information.Err().Description;

                string projectError = myUnhandledError;
                string functionName = "SetNoUsed Function";
                UDRP_Helpers.RaiseError(ref projectError, ref functionName);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return returnValue;
        }

        /// <summary>
        /// Deletes the operators listed in fchrId together with their Authority rows, skipping any
        /// whose fbitExport is 1. count tracks skipped operators and decides which message OutXML
        /// carries.
        /// </summary>
        public object SetDelete(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc) {
            ProjectData.ClearProjectError();
            object NetObj = null;
            DOMDocument xmlDoc = null;
            string strVouchType = null;
            string strAccID = null;
            string strSQL = null;
            string strCheckSQL = null;
            string[] arrDetail = null;
            SqlConnection MyConnection = null;
            DataTable myTable = null;
            double iLoop = 0;
            double count = 0;
            object returnValue = null;

            try {
                NetObj = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                xmlDoc = new DOMDocument();
                MyConnection = new SqlConnection();
                
                object[] connArgs = new object[] {
    UserInfo, ((string) ""), ((string) ""), ErrDesc
};
                bool[] copyBack = new bool[] {true, false, false, true};
                object connString = NewLateBinding.LateGet(NetObj, ((System.Type) null), ("getConn_NET"), connArgs, ((string[]) null), ((System.Type[]) null), copyBack);
                if (copyBack[0])
                    UserInfo = ((string) Conversions.ChangeType(connArgs[0], typeof(string)));
                if (copyBack[3])
                    ErrDesc = connArgs[3];
                strVouchType = Conversions.ToString(connString);

                MyConnection = UDataProvider.GetConnection(strVouchType);
                UDataProvider.OpenConnection(ref MyConnection);

                xmlDoc.resolveExternals = false;
                xmlDoc.loadXML(Conversions.ToString(strInXml));

                object Temp = xmlDoc.documentElement.getAttribute("fchrId");
                strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);

                strSQL = "";

                count = 0;
                var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {
                    //判断是否已经下发给pda/经销终端，如果已经下发则不允许删除
                    
                    strCheckSQL = "select fbitExport from StoreOperator where fbitExport = 1 and fchrid ='" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + "'";

                    // A returned row means the operator is exported: it is counted and no delete
                    // is queued for it.
                    myTable = UDataProvider.GetTable(MyConnection, strCheckSQL);
                    if (myTable.Rows.Count > 0)
                    {
                        count++;
                    }
                    else 
                    {
                        // The fbitExport = 0 condition repeats the check inside the statement
                        // itself, so an operator exported between the check and the batch run is
                        // still kept.
                        strSQL = strSQL + " delete from StoreOperator where fbitExport = 0 and fchrid ='" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + "';";

                        //一起删除用户权限
                        strSQL = strSQL + " delete from dbo.Authority where  fchrid ='" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + "';";
                    }

                    // The flush follows iLoop, not the number of queued statements. A batch
                    // therefore holds up to 100 statements (two per id), and fewer when ids are
                    // skipped.
                    if (((iLoop % 50) == 0)) {
                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                        strSQL = "";
                    }
                }
                if (Operators.CompareString(strSQL, "", false) != 0)
                {
                    UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    strSQL = "";
                }

                // UBound 0 means exactly one id was given, so a refused single delete gets the
                // plain refusal text. With several ids the text reports count; for example, 5 ids
                // with 2 exported says 2 were not deleted and the rest succeeded. With count 0
                // OutXML reports success.
                if (count > 0)
                {
                    if (Information.UBound(((Array)(arrDetail)), 1) == 0)
                    {
                        OutXML = "<Data><Des Value='已经下发的操作员不允许删除，您选中的操作员不能删除！' /></Data>";
                    }
                    else 
                    {
                        OutXML = "<Data><Des  Value='已经下发的操作员不允许删除，您选中的操作员有" + Conversions.ToString(count) + "个未删除，其他删除成功！' /></Data>";
                    }
                }

                else {OutXML = "<Data><Des Value='删除成功！' /></Data>";}
                UDataProvider.CloseConnection(ref MyConnection);
                xmlDoc = null;
                SetComplete();
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                MyConnection = null;
                xmlDoc = ((DOMDocument) null);

                if (Operators.ConditionalCompareObjectEqual(ErrDesc, ((object) ("")), false))
                            ErrDesc = Information.Err().Description;

                string projectError = myUnhandledError;
                string functionName = "SetDelete Function";
                UDRP_Helpers.RaiseError(ref projectError, ref functionName);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return returnValue;
        }
        
        /// <summary>
        /// Grants menu authority to the operators in strOperatorID, using the menu list in
        /// SelectedValue. strType "0" replaces each operator's Authority rows with exactly that
        /// list, and any other value only adds menus the operator lacks. In both modes each
        /// operator's fdtmLastUpdated is stamped after its rows are written.
        /// </summary>
        public object SaveFunctionRight_Menu(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc) {
            ProjectData.ClearProjectError();
            object NetObj = null;
            DOMDocument xmlDoc = null;
            string strVouchType = null;
            string strAccID = null;
            string strOperatorID = null;
            string strSQL = null;
            string[] arrDetail = null, arrOperator = null;
            SqlConnection MyConnection = null;
            DataTable myTable = null;
            double iLoop = 0, iLoop2 = 0;
            object returnValue = null;

            try {
                NetObj = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                xmlDoc = new DOMDocument();
                MyConnection = new SqlConnection();

                object[] connArgs = new object[]  {
    UserInfo, ((string) ""), ((string) ""), ErrDesc
};
                bool[] copyBack = new bool[] {true, false, false, true};
                object connString = NewLateBinding.LateGet(NetObj, ((System.Type) null), ("getConn_NET"), connArgs, ((string[]) null), ((System.Type[]) null), copyBack);
                if (copyBack[0])
                    UserInfo = ((string) Conversions.ChangeType(connArgs[0], typeof(string)));
                if (copyBack[3])
                    ErrDesc = connArgs[3];
                strVouchType = Conversions.ToString(connString);

                MyConnection = UDataProvider.GetConnection(strVouchType);
                UDataProvider.OpenConnection(ref MyConnection);

                xmlDoc.resolveExternals = false;
                xmlDoc.loadXML(Conversions.ToString(strInXml));

                object Temp = xmlDoc.documentElement.getAttribute("strOperatorID");
                strOperatorID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                string OpType = Conversions.ToString(xmlDoc.documentElement.getAttribute("strType"));

                arrOperator = Strings.Split(strOperatorID, ",", -1, CompareMethod.Binary);

                // Replace mode: for each operator, delete all rights, then insert each selected
                // menu in batches of 50.
                if (Operators.CompareString(OpType, "0", false) == 0) {
                    var iLoop2End = (double) ((Information.UBound(((Array) (arrOperator)), 1) + 1));
                    for (iLoop2 = 1; iLoop2 <= iLoop2End; iLoop2 += 1) {

                        strSQL = (
                            "Delete From Authority Where fchrId='" + 
                            EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                        "'");

                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);

                        // SelectedValue is read again for every operator, and the same menu list
                        // applies to all of them.
                        Temp = xmlDoc.documentElement.getAttribute("SelectedValue");
                        strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                        arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);
                        strSQL = "";
                        var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                        for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {

                            strSQL = (
                                strSQL + 
                                "Insert Into Authority(fchrId,fchrMenuName) Values('" + 
                                EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                                "','" + 
                                EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                            "');");

                            if (((iLoop % 50) == 0)) {
                                UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                                strSQL = "";
                            }
                        }

                        if (Operators.CompareString(strSQL, "", false) != 0) {
                            UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                            strSQL = "";
                        }

                        // Stamping fdtmLastUpdated marks the operator as changed after its rights
                        // are rewritten.
                        strSQL = (
                            "update storeoperator set fdtmLastUpdated =getdate() Where fchrId='" + 
                            EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                        "'");

                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    }
                }                
                else {
                    // Add mode: for each operator and menu pair a lookup runs first, and an insert
                    // is queued only if no matching Authority row exists yet. Menus the operator
                    // already has in the table are therefore not inserted again.
                    var iLoop2End = (double) ((Information.UBound(((Array) (arrOperator)), 1) + 1));
                    for (iLoop2 = 1; iLoop2 <= iLoop2End; iLoop2 += 1) {
                        Temp = xmlDoc.documentElement.getAttribute("SelectedValue");
                        strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                        arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);
                        strSQL = "";
                        var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                        for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {
                            // strVouchType is reused here as the lookup query text.
                            strVouchType = ("select fchrId from Authority where fchrMenuName ='" + (
                                EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                                "' and fchrid ='" + 
                                EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                            "'"));
                            myTable = UDataProvider.GetTable(MyConnection, strVouchType);
                            if (myTable.Rows.Count == 0) {
                                strSQL = (
                                    strSQL + 
                                    "Insert Into Authority(fchrId,fchrMenuName) Values('" + 
                                    EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                                    "','" + 
                                    EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                                "');");
                                // This flush sits inside the insert branch, so it fires only when
                                // the menu at a multiple of 50 is itself inserted. Otherwise the
                                // batch keeps growing until the flush after the inner loop.
                                if (((iLoop % 50) == 0)) {
                                    UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                                    strSQL = "";
                                }
                            }
                        }
                        if (Operators.CompareString(strSQL, "", false) != 0) {
                            UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                            strSQL = "";
                        }
                        strSQL = (
                            "update storeoperator set fdtmLastUpdated =getdate() Where fchrId='" + 
                            EscapeSqlValue(arrOperator[((int) Math.Round(iLoop2 - 1))]) + 
                        "'");
                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    }
                }
                // The attribute is named RoleID but carries the operator id list.
                OutXML = ("<Data RoleID='" + (strOperatorID + "'/>"));
                UDataProvider.CloseConnection(ref MyConnection);
                xmlDoc = null;
                SetComplete();
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                MyConnection = null;
                xmlDoc = ((DOMDocument) null);

                if (Operators.ConditionalCompareObjectEqual(ErrDesc, ((object) ("")), false))
                            ErrDesc = Information.Err().Description;

                string projectError = myUnhandledError;
                string functionName = "SaveFunctionRight_Menu Function";
                UDRP_Helpers.RaiseError(ref projectError, ref functionName);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return returnValue;
        }
        
        /// <summary>
        /// Resets the password of every operator in fchrId to a value derived from the
        /// StoreOperatorPWD row of the account in AccountID. fchrPWD is read once and encoded with
        /// Encrypt under a salt from CreateEncryptKey. The same encoded value and salt are written
        /// to all listed operators, along with fdtmLastUpdated and fdtmLastModifyPWD; with no
        /// matching row, password and salt are both set to empty text.
        /// </summary>
        public object SetInitPWD(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc) {
            ProjectData.ClearProjectError();
            object NetObj = null;
            DOMDocument xmlDoc = null;
            string strVouchType = null;
            string strAccID = null, strOldPwd = null, strSalt = null, strPwd = null;
            string strSQL = null;
            string[] arrDetail = null;
            SqlConnection MyConnection = null;
            DataTable dt = null;
            double iLoop = 0;
            object returnValue = null;

            try {
                NetObj = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                xmlDoc = new DOMDocument();
                MyConnection = new SqlConnection();

                xmlDoc.resolveExternals = false;
                xmlDoc.loadXML(Conversions.ToString(strInXml));

                object[] connArgs = new object[] {
    UserInfo, ((string) ""), ((string) ""), ErrDesc
};
                bool[] copyBack = new bool[] {    true, false, false, true};
                object connString = NewLateBinding.LateGet(NetObj, ((System.Type) null), ("getConn_NET"), connArgs, ((string[]) null), ((System.Type[]) null), copyBack);
                if (copyBack[0])
                    UserInfo = ((string) Conversions.ChangeType(connArgs[0], typeof(string)));
                
                if (copyBack[3])
                    ErrDesc = connArgs[3];
                strVouchType = Conversions.ToString(connString);

                MyConnection = UDataProvider.GetConnection(strVouchType);//获取数据库连接查询
                UDataProvider.OpenConnection(ref MyConnection);

                object Temp = xmlDoc.documentElement.getAttribute("AccountID");
                strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                // WITH(NOLOCK) reads the account's row without waiting on locks held by other
                // transactions.
                strVouchType= @"SELECT fchrPWD FROM StoreOperatorPWD WITH(NOLOCK) WHERE fchrAccountID ='"+EscapeSqlValue(strAccID)+"'";

                dt = UDataProvider.GetTable(MyConnection, strVouchType);
                // Only the first row is used if several match.
                if ((dt != null) && (dt.Rows.Count > 0))
                {
                    DataRow dr = dt.Rows[0];
                    Temp = dr[0];
                    strOldPwd = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));
                    // The converted value is written back into the in-memory DataRow only; nothing
                    // from dt is saved.
                    dr[0] = Temp;

                    // A new salt is made per call. 9 random bytes give a 12-character Base64
                    // string, whose 24 UTF-16 bytes shift the first 24 bytes, that is the first 12
                    // characters, of the password.
                    strSalt = CreateEncryptKey();
                    strPwd = Encrypt(strOldPwd, strSalt);
                }
                else 
                {
                    strOldPwd = "";
                    strSalt = "";
                    strPwd = "";
                }
                

                // strAccID is reused: from here on it holds the operator id list, not the account
                // id.
                Temp = xmlDoc.documentElement.getAttribute("fchrId");
                strAccID = Conversions.ToString(UDRP_Helpers.NullToString(ref Temp));

                arrDetail = Strings.Split(strAccID, ",", -1, CompareMethod.Binary);

                strSQL = "";
                var iLoopEnd = (double) ((Information.UBound(((Array) (arrDetail)), 1) + 1));
                for (iLoop = 1; iLoop <= iLoopEnd; iLoop += 1) {

                    // strPwd and strSalt are Base64 text, whose alphabet has no quote character,
                    // so they go into the SQL without EscapeSqlValue.
                    strSQL = (
                        strSQL + 
                        "update StoreOperator set fchrPassword = '" + 
                        strPwd+
                        "',fchrSalt = '" +   
                        strSalt +   //密码加密的盐值
                        "',fdtmLastUpdated=getdate(),fdtmLastModifyPWD=getDate() where fchrid ='" + 
                        EscapeSqlValue(arrDetail[((int) Math.Round(iLoop - 1))]) + 
                    "';");

                    if (((iLoop % 50) == 0)) {
                        UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                        strSQL = "";
                    }
                }
                if (Operators.CompareString(strSQL, "", false) != 0) {
                    UDataProvider.ExecuteNonQuery(MyConnection, strSQL);
                    strSQL = "";
                }
                // Echoes the operator list, not the account id.
                OutXML = ("<Data fchrid='" + (strAccID + "'/>"));
                UDataProvider.CloseConnection(ref MyConnection);
                xmlDoc = null;
                SetComplete();
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                MyConnection = null;
                xmlDoc = ((DOMDocument) null);

                if (Operators.ConditionalCompareObjectEqual(ErrDesc, ((object) ("")), false))
                            ErrDesc = Information.Err().Description;

                string projectError = myUnhandledError;
                string functionName = "SetInitPWD Function";
                UDRP_Helpers.RaiseError(ref projectError, ref functionName);
                SetAbort();
                ProjectData.ClearProjectError();
            }

            return returnValue;
        }

        /// <summary>
        /// Returns a random salt: 9 bytes from the cryptographic generator, Base64-encoded. 9 is a
        /// multiple of 3, so the result is always 12 characters with no '=' padding.
        /// </summary>
        public string CreateEncryptKey()
        {            
            string encrptKey = "";            
            byte[] buffer = new byte[9];

            RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider();

            rng.GetBytes(buffer);
            encrptKey = Convert.ToBase64String(buffer);            

            return encrptKey;
        }

        /// <summary>
        /// 使用自定义密钥，加密text文本
        /// </summary>
        /// <param name="text">加密文本</param>
        /// <param name="key">密钥(盐值)</param>
        /// <returns></returns>
        public string Encrypt(string text, string key)
        {                                                                           
            // Both strings become UTF-16 little-endian bytes, and each text byte at a position the
            // key also covers is increased by the key byte there. The array is then reversed and
            // Base64-encoded. For example, text "ab" is 61 00 62 00 and key "K" is 4B 00; adding
            // gives AC 00 62 00, reversing gives 00 62 00 AC, and the result is "AGIArA==". An
            // empty or null key returns text unchanged.
            string str;
            if (System.String.IsNullOrEmpty(key))           
            {                
                str = text;
            }
            else 
            {
                byte[] bytes, bytes2;                                

                bytes = System.Text.Encoding.Unicode.GetBytes(text);//将text文本信息写入byte数组中                               
                bytes2 = System.Text.Encoding.Unicode.GetBytes(key);//将密钥信息写入byte2数组中
                
                for (int i = 0; i < bytes.Length; i++)
                {
                    if (i < bytes2.Length)
                    {
                        // checked makes a sum above 255 throw OverflowException instead of
                        // wrapping, as with 0xC8 plus 0x40.
                        bytes[i] = checked((byte)(bytes[i] + bytes2[i]));
                    }
                }
                // Reversal is part of the format; Decrypt reverses again before subtracting.
                System.Array.Reverse(bytes);

                str = System.Convert.ToBase64String(bytes);
            }
            
            return str;
        }
        /// <summary>
        /// 解密密文字符串，使用自定义的密钥
        /// </summary>
        /// <param name="text">待解密密文</param>
        /// <param name="key">密钥(盐值)</param>
        /// <returns></returns>
        public string Decrypt(string text, string key)
        {            
            // Undoes Encrypt with the same key: it Base64-decodes, reverses the bytes back,
            // subtracts the key bytes position by position, and reads the result as UTF-16.
            // "AGIArA==" with key "K" gives back "ab". An empty or null key returns text
            // unchanged, and text that is not Base64 makes FromBase64String throw FormatException.
            string str_OUT;

            if (System.String.IsNullOrEmpty(key))           
            {
                str_OUT = text;
            }
            else
            {

                byte[] bytes, bytes2;

                bytes = System.Convert.FromBase64String(text);
                bytes2 = System.Text.Encoding.Unicode.GetBytes(key);

                System.Array.Reverse(bytes);
                for (int k = 0; k < bytes.Length; k++)
                {
                    if (k < bytes2.Length)
                    {
                        // checked makes a result below zero throw OverflowException, which can
                        // happen when the key is not the one used to encode.
                        bytes[k] = checked((byte)(bytes[k] - bytes2[k]));
                    }
                }

                str_OUT = System.Text.Encoding.Unicode.GetString(bytes);
            }
            return str_OUT;
        }


        /// <summary>
        /// Empty activation hook; the component keeps no per-activation state.
        /// </summary>
        protected override void Activate() {
        }
        
        /// <summary>
        /// Returning false tells COM+ not to pool instances, so each deactivated object is
        /// discarded.
        /// </summary>
        protected override bool CanBePooled() {
						
            bool tmpVar;
            tmpVar= false;
  
						return tmpVar;
        }
        
        protected override void Deactivate() {
        }
        
        /// <summary>
        /// Both votes are guarded by IsInTransaction, so outside a COM+ transaction context they do
        /// nothing instead of calling ContextUtil.
        /// </summary>
        private void SetAbort() {
						if(ContextUtil.IsInTransaction){
            ContextUtil.SetAbort();
                        }
        }

        private void SetComplete() {
						if(ContextUtil.IsInTransaction){
							ContextUtil.SetComplete();
						}
        }

        /// <summary>
        /// Doubles every single quote so a value can sit inside a '...' SQL literal. null comes
        /// back as null, which C# concatenation then treats as empty text.
        /// </summary>
        private static string EscapeSqlValue(string value) {
            if (value == null) {
                return null;
            }
            return value.Replace("'", "''");
        }

        /// <summary>
        /// ClassId and EventsId hold the same GUID as the class's Guid attribute; all three
        /// constants mirror the ComClass arguments.
        /// </summary>
        public const string ClassId = ("A67207B5-6CD7-43DC-9122-2991E5DD2C25");
        public const string InterfaceId = ("05491D16-7BBA-4455-8C25-906C4BB62E44");
        public const string EventsId = ("A67207B5-6CD7-43DC-9122-2991E5DD2C25");
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Passed to RaiseError as the source name in every catch block.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsStoreOperator";  
        
        /// <summary>
        /// Dispatch interface seen by COM clients. Late-bound callers reach members through DispId
        /// values 1 to 8, so renumbering them changes what an id calls.
        /// </summary>
        [ComVisible(true), Guid("05491D16-7BBA-4455-8C25-906C4BB62E44")]
        public interface _ClsStoreOperator {
            
            [DispId(1)]
            object SaveRole(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            
            [DispId(2)]
            object SetNoUsed(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);

            [DispId(3)]
            object SetDelete(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            
            [DispId(4)]
            object SaveFunctionRight_Menu(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            
            [DispId(5)]
            object SetInitPWD(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            
            [DispId(6)]
            string Encrypt(string text, string key);
          
            [DispId(7)]
            string CreateEncryptKey();
          
            [DispId(8)]
            string Decrypt(string text, string key);            
        }
    }
}
