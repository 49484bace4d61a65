/*
 * Serviced COM+ component that runs each call in a required transaction. It maintains StoreConfig
 * rows and their matching HotFixItemList rows in SQL Server. It also adds and removes scheduled
 * tasks stored in AlertConfig.xml under the system32 folder. The SQL methods follow one path: a
 * late-bound login-info object turns UserInfo into a connection string, UDataProvider opens the
 * connection, and root attributes of the input XML supply values. Those values go into text
 * statements, with single quotes doubled by SqlEscape, and SetComplete or SetAbort then votes on
 * the transaction. Errors come back through the by-ref ErrDesc argument, and the task methods
 * share one XML file that they load, query by id with XPath, and save whole.
 */
using System;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Reflection;
using ADODB;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public
{
    namespace U860RM_Public
    {
        [ClassInterface(ClassInterfaceType.None)]
        [Guid("1612D4D4-25D1-4E8D-8BAF-A224EDA76834")]
        [ComClass("1612D4D4-25D1-4E8D-8BAF-A224EDA76834", "B661944E-CD15-498C-A1BD-D4392DD5555B", "1612D4D4-25D1-4E8D-8BAF-A224EDA76834")]
        [ProgId("U860RM_Public.ClsNotice")]
        [Transaction(TransactionOption.Required)]
        public partial class ClsNotice : ServicedComponent, ClsNotice._ClsNotice
        {
            /// <summary>
            /// COM class identifier; the Guid and ComClass attributes on the class repeat this
            /// value, and EventsId is the same string.
            /// </summary>
            public const string ClassId = "1612D4D4-25D1-4E8D-8BAF-A224EDA76834";

            /// <summary>
            /// Identifier of the _ClsNotice dispatch interface nested below; it matches that
            /// interface's Guid attribute and the second ComClass argument.
            /// </summary>
            public const string InterfaceId = "B661944E-CD15-498C-A1BD-D4392DD5555B";

            public const string EventsId = "1612D4D4-25D1-4E8D-8BAF-A224EDA76834";
            private const string ErrUnknown = "未知错误";
            /// <summary>
            /// Source label passed as errAddr to UDRP_Helpers.RaiseError by every catch block that
            /// reports through it.
            /// </summary>
            private const string myUnhandledError = "U860RM_Public.ClsNotice";
            private const string str_UF_RM_ID = "{D3C3D3D1-C1AC-CBF8-C1E3-CADBB9DCC0ED}";

            /// <summary>
            /// ServicedComponent classes need a public parameterless constructor so COM+ can create
            /// instances; no state is set up here.
            /// </summary>
            public ClsNotice()
            {

            }

            /// <summary>
            /// Appends Conversion.Hex of each character's Strings.Asc code, in order. Hex does not
            /// pad, so "A" gives "41" but a tab (code 9) gives just "9". Strings.Asc uses the ANSI
            /// code page, so a double-byte character can give up to four hex digits. An empty
            /// string returns "", and the checked cast to short throws OverflowException for
            /// strings longer than 32767 characters.
            /// </summary>
            private string HexEncode(string s)
            {
                string HexEncode = default;
                short i;
                string strRet = "";
                {
                    var forLoopVar = checked((short)Strings.Len(s));
                    for (i = 1; i <= forLoopVar; i++)
                        strRet += Conversion.Hex(Strings.Asc(Strings.Mid(s, i, 1)));
                }
                HexEncode = strRet;
                return HexEncode;
            }

            /// <summary>
            /// Reads the input as two-digit hex pairs, turns each pair into a character with Chr,
            /// and appends it, so "4142" becomes "AB". The pair count is Math.Round(length / 2.0),
            /// which rounds halves to even: length 5 gives 2 pairs and the fifth digit is ignored,
            /// while length 3 gives 2 and the last Mid call reads a single digit.
            /// </summary>
            private string HexDecode(string s)
            {
                string HexDecode = default;
                short i;
                string strRet = "";
                {
                    var forLoopVar = checked((short)Math.Round(Strings.Len(s) / 2.0));
                    for (i = 1; i <= forLoopVar; i++)
                        strRet += Conversions.ToString(Strings.Chr(Conversions.ToInteger("&H" + Strings.Mid(s, checked(i * 2 - 1), 2))));
                }
                HexDecode = strRet;
                return HexDecode;
            }

            /// <summary>
            /// Doubles every apostrophe so the value can sit inside a '...' T-SQL literal, e.g.
            /// O'Neil becomes O''Neil. Null stays null, and string concatenation then turns it into
            /// an empty literal ''.
            /// </summary>
            private static string SqlEscape(string value)
            {
                return value == null ? null : value.Replace("'", "''");
            }

            /// <summary>
            /// Inserts one new StoreConfig row and hands its key back in OutXML as &lt;Data
            /// fchrConfigID='...'/&gt;. The name, notes and real file name come from root
            /// attributes of strInXml. The account and operator IDs come from UserInfo through
            /// UDRP_Helpers, and the key is a GUID produced over the open connection. The return
            /// value is never assigned, so callers must read OutXML and ErrDesc instead.
            /// </summary>
            public object SaveStoreConfig(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
            {
                // Clears the VB Err object so the description read in the catch block belongs to
                // this call.
                Information.Err().Clear();
                var dbConn = new System.Data.SqlClient.SqlConnection();
                object objLoginInfo;
                MSXML2.DOMDocument XMLDoc;
                object SaveStoreConfig = default;

                string ConnStr;
                XMLDoc = null;
                string strConfigID, strConfigName, strConfigOperatorID, strConfigNotes, strConfigRealFileName, strAccountID;

                try
                {
                    objLoginInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                    XMLDoc = new MSXML2.DOMDocument();
                    dbConn = new System.Data.SqlClient.SqlConnection();
                    // getConn_NET is called late-bound with four arguments. The copy-back flags
                    // mark the first (UserInfo) and fourth (ErrDesc) as by-ref, so the two if
                    // statements below write any changes the COM method made back into the locals.
                    object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                    bool[] connCopyBack = new bool[] { true, false, false, true };
                    object connResult = NewLateBinding.LateGet(objLoginInfo, null, "getConn_NET", connArgs, null, null, connCopyBack);
                    if (connCopyBack[0])
                        UserInfo = (string)Conversions.ChangeType(connArgs[0], typeof(string));
                    if (connCopyBack[3])
                        ErrDesc = connArgs[3];
                    ConnStr = Conversions.ToString(connResult);
                    // The connection must be open before GetGUID_Net runs, because that helper
                    // generates the new key through this same connection.
                    dbConn = UDataProvider.GetConnection(ConnStr);
                    UDataProvider.OpenConnection(ref dbConn);
                    // The load result is not checked; if the text does not parse, documentElement
                    // is null and the getAttribute call throws into the catch block.
                    XMLDoc.loadXML(Conversions.ToString(strInXml));
                    strConfigName = Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrConfigName"));
                    strConfigNotes = Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrNotes"));
                    strConfigRealFileName = Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrRealFileName"));
                    // The helpers take a string by ref while ErrDesc is an object, so each call
                    // works on a string copy and stores the possibly updated text back into
                    // ErrDesc.
                    string argUserInfo = UserInfo;
                    string strErr = Conversions.ToString(ErrDesc);
                    strAccountID = UDRP_Helpers.GetOrgID(argUserInfo, ref strErr);
                    ErrDesc = strErr;

                    string argUserInfo1 = UserInfo;
                    string strErr1 = Conversions.ToString(ErrDesc);
                    strConfigOperatorID = UDRP_Helpers.GetUserID(argUserInfo1, ref strErr1);
                    ErrDesc = strErr1;

                    strConfigID = Conversions.ToString(UDRP_Helpers.GetGUID_Net(ref dbConn));
                    string strSQL;

                    // Column list and VALUES list must stay in the same order. fintAssign starts
                    // at 0, the same state SaveStoreConfigSQL writes when a config has no store
                    // SQL.
                    strSQL = "INSERT INTO StoreConfig ([fchrConfigID],[fchrConfigName],[fchrOperatorID],[fintAssign],[fchrAccountID],[fchrNotes],[fchrRealFileName]) ";
                    strSQL = strSQL + " VALUES ('" + SqlEscape(strConfigID) + "','" + SqlEscape(strConfigName) + "','" + SqlEscape(strConfigOperatorID) + "',0,'" + SqlEscape(strAccountID) + "','" + SqlEscape(strConfigNotes) + "','" + SqlEscape(strConfigRealFileName) + "')";

                    UDataProvider.ExecuteNonQuery(dbConn, strSQL);

                    OutXML = "<Data fchrConfigID='" + strConfigID + "'/>";
                    // The connection is closed only on this success path; the catch block drops
                    // the reference instead.
                    UDataProvider.CloseConnection(ref dbConn);
                    XMLDoc = null;
                    // Votes to commit. If any earlier step throws, the catch votes to abort, so
                    // the insert is rolled back with the COM+ transaction.
                    SetComplete();
                }

                catch (Exception e)
                {
                    // SetProjectError loads the exception into the VB Err object, so
                    // Err().Description below returns this exception's message.
                    ProjectData.SetProjectError(e);
                    dbConn = null;
                    XMLDoc = null;
                    // Keeps any message already written by getConn_NET or the helpers and only
                    // fills in ErrDesc when it is still empty; VB comparison also treats Nothing
                    // as equal to "".
                    if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                    {
                        ErrDesc = Information.Err().Description;
                    }

                    // RaiseError takes both arguments by ref, hence the two locals holding the
                    // class label and the method name.
                    string errAddr = myUnhandledError;
                    string UDRP_MethodAddress = "SaveStoreConfig Function";
                    UDRP_Helpers.RaiseError(ref errAddr, ref UDRP_MethodAddress);
                    SetAbort();
                    // Clears the thread's Err state after reporting so it does not carry over into
                    // the next call.
                    Information.Err().Clear();
                }
                return SaveStoreConfig;
            }

            /// <summary>
            /// Stores or clears the SQL text attached to one StoreConfig row and keeps the retail
            /// database's HotFixItemList in step with it. The row is chosen by the fchrConfigID
            /// root attribute. An empty fchrStoreSql resets the row (fintAssign 0, both SQL columns
            /// blank) and deletes the hot-fix item. Otherwise fintAssign becomes 1, both SQL texts
            /// are saved, and the hot-fix item is rebuilt from the updated row. The return value is
            /// never assigned.
            /// </summary>
            public object SaveStoreConfigSQL(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
            {
                Information.Err().Clear();
                var dbConn = new System.Data.SqlClient.SqlConnection();
                object objLoginInfo;
                MSXML2.DOMDocument XMLDoc;
                object SaveStoreConfigSQL = default;

                string ConnStr;
                XMLDoc = null;

                string strConfigID, strSql, strHotFixSql;
                try
                {
                    objLoginInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                    XMLDoc = new MSXML2.DOMDocument();
                    dbConn = new System.Data.SqlClient.SqlConnection();
                    object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                    bool[] connCopyBack = new bool[] { true, false, false, true };
                    object connResult = NewLateBinding.LateGet(objLoginInfo, null, "getConn_NET", connArgs, null, null, connCopyBack);
                    if (connCopyBack[0])
                        UserInfo = (string)Conversions.ChangeType(connArgs[0], typeof(string));
                    if (connCopyBack[3])
                        ErrDesc = connArgs[3];
                    ConnStr = Conversions.ToString(connResult);
                    dbConn = UDataProvider.GetConnection(ConnStr);
                    UDataProvider.OpenConnection(ref dbConn);
                    XMLDoc.loadXML(Conversions.ToString(strInXml));
                    // All three values are escaped once here because they are pasted into quoted
                    // literals below. The empty check on strHotFixSql still works, since escaping
                    // leaves "" unchanged.
                    strConfigID = SqlEscape(Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrConfigID")));
                    strHotFixSql = SqlEscape(Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrStoreSql")));
                    // strSql holds the escaped analysis SQL only until the UPDATE in the else
                    // branch reads it; after that the variable is reused for statement text.
                    strSql = SqlEscape(Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrStoreAnaSql")));

                    if (Operators.CompareString(strHotFixSql, "", false) == 0)
                    {
                        strSql = "update StoreConfig set fintAssign='0',fchrStoreSql = '',fchrStoreAnaSql='' where fchrConfigID ='" + strConfigID + "'";
                        UDataProvider.ExecuteNonQuery(dbConn, strSql);
                        strSql = "delete UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "'";
                        UDataProvider.ExecuteNonQuery(dbConn, strSql);
                    }
                    else
                    {
                        // This update must run before the hot-fix batch below, because that batch
                        // copies fchrStoreSql back out of StoreConfig as the item's condition.
                        strSql = "update StoreConfig set fintAssign='1',fchrStoreSql = '" + strHotFixSql + "',fchrStoreAnaSql='" + strSql + "' where fchrConfigID ='" + strConfigID + "'";
                        UDataProvider.ExecuteNonQuery(dbConn, strSql);

                        //更新系统热补丁
                        strSql = "if not exists (select 1 from UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "') ";
                        // If no item exists yet, the delete in this branch finds nothing, and the
                        // insert takes fchrMainVersion from the sys_userpara row whose fchrItem is
                        // U8DRP_ProductVersion. The left join means a missing parameter row still
                        // inserts the item, with a null version. Fixed values are ftinAction '10',
                        // target 'RetailFront' and override '1'.
                        strSql = strSql + " begin ";
                        strSql = strSql + " delete UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "'";
                        strSql = strSql + " insert Into  UFIDA_U8_RetailCDXS.dbo.HotFixItemList (fchrHotFixItemID,fchrHotFixItemName,fchrMainVersion,ftinAction,fchrTarget,fbitOverride,fchrCondition,fdtmLastModifyTime)";
                        strSql = strSql + " select fchrConfigID,fchrConfigName,sys_userpara.fchrValue,'10','RetailFront','1',fchrStoreSql,fdtmuploadtime from StoreConfig  ";
                        strSql = strSql + " left join sys_userpara on  sys_userpara.fchrItem='U8DRP_ProductVersion' ";
                        strSql = strSql + " where fchrConfigID ='" + strConfigID + "'";
                        strSql = strSql + " end ";
                        strSql = strSql + " else  ";
                        strSql = strSql + " begin  ";
                        // In the exists branch, the current fchrMainVersion is saved in
                        // @ProductVersion before the delete, so the re-inserted item keeps its old
                        // version instead of taking the current product version.
                        strSql = strSql + " declare @ProductVersion Varchar(50) ";
                        strSql = strSql + " select @ProductVersion=fchrMainVersion from  UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "'";
                        strSql = strSql + " delete UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "'";
                        strSql = strSql + " insert Into  UFIDA_U8_RetailCDXS.dbo.HotFixItemList (fchrHotFixItemID,fchrHotFixItemName,fchrMainVersion,ftinAction,fchrTarget,fbitOverride,fchrCondition,fdtmLastModifyTime)";
                        strSql = strSql + " select fchrConfigID,fchrConfigName,@ProductVersion,'10','RetailFront','1',fchrStoreSql,fdtmuploadtime from StoreConfig  ";
                        strSql = strSql + " where fchrConfigID ='" + strConfigID + "'";
                        strSql = strSql + " end ";
                        // The whole if/else is sent as one batch, so the existence test and the
                        // delete plus insert run inside the same command.
                        UDataProvider.ExecuteNonQuery(dbConn, strSql);
                    }

                    UDataProvider.CloseConnection(ref dbConn);
                    XMLDoc = null;
                    // Votes to commit both statements; a failure in either one reaches the catch,
                    // whose SetAbort rolls back both.
                    SetComplete();
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    dbConn = null;
                    XMLDoc = null;
                    if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                    {
                        ErrDesc = Information.Err().Description;
                    }

                    string errAddr = myUnhandledError;
                    string UDRP_MethodAddress = "SaveStoreConfigSQL Function";
                    UDRP_Helpers.RaiseError(ref errAddr, ref UDRP_MethodAddress);
                    SetAbort();
                    Information.Err().Clear();
                }
                return SaveStoreConfigSQL;
            }

            /// <summary>
            /// Deletes a file through a late-bound Scripting.FileSystemObject. The FileExists check
            /// makes a missing or empty path do nothing, and the second DeleteFile argument (force
            /// = true) also removes read-only files. ErrDesc is a by-value string, so the message
            /// set in the catch is not passed back to the caller. The method never calls SetAbort,
            /// and its return value is never assigned.
            /// </summary>
            public object DeleteFile(string strFilePath, string ErrDesc)
            {
                Information.Err().Clear();
                object DeleteFile = default;
                try
                {
                    object f;
                    f = Interaction.CreateObject("Scripting.FileSystemObject", "");
                    if (Conversions.ToBoolean(NewLateBinding.LateGet(f, null, "FileExists", new object[] { strFilePath }, null, null, null)))
                        NewLateBinding.LateCall(f, null, "DeleteFile", new object[] { strFilePath, true }, null, null, null, true);
                    f = null;
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    ErrDesc = Information.Err().Description;
                    string errAddr = myUnhandledError;
                    string UDRP_MethodAddress = "DeleteFile";
                    UDRP_Helpers.RaiseError(ref errAddr, ref UDRP_MethodAddress);
                    Information.Err().Clear();
                }

                return DeleteFile;
            }

            /// <summary>
            /// Deletes the StoreConfig row and the HotFixItemList item that share the fchrConfigID
            /// root attribute, then deletes the file named by the FilePath attribute. Both deletes
            /// run under one COM+ transaction and are rolled back together by SetAbort. The file is
            /// removed last, and removing it is not part of that transaction. DeleteFile receives a
            /// copy of ErrDesc, so file errors do not reach this method's ErrDesc.
            /// </summary>
            public object DeleteStoreConfig(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
            {
                Information.Err().Clear();
                var dbConn = new System.Data.SqlClient.SqlConnection();
                object DeleteStoreConfig = default;
                object objLoginInfo;
                MSXML2.DOMDocument XMLDoc;

                string ConnStr;
                XMLDoc = null;
                string strConfigID, strSql;
                try
                {
                    objLoginInfo = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                    XMLDoc = new MSXML2.DOMDocument();
                    dbConn = new System.Data.SqlClient.SqlConnection();
                    object[] connArgs = new object[] { UserInfo, "", "", ErrDesc };
                    bool[] connCopyBack = new bool[] { true, false, false, true };
                    object connResult = NewLateBinding.LateGet(objLoginInfo, null, "getConn_NET", connArgs, null, null, connCopyBack);
                    if (connCopyBack[0])
                        UserInfo = (string)Conversions.ChangeType(connArgs[0], typeof(string));
                    if (connCopyBack[3])
                        ErrDesc = connArgs[3];
                    ConnStr = Conversions.ToString(connResult);
                    dbConn = UDataProvider.GetConnection(ConnStr);
                    UDataProvider.OpenConnection(ref dbConn);
                    XMLDoc.loadXML(Conversions.ToString(strInXml));
                    strConfigID = SqlEscape(Conversions.ToString(XMLDoc.documentElement.getAttribute("fchrConfigID")));
                    strSql = "delete from StoreConfig where fchrConfigID='" + strConfigID + "'";
                    UDataProvider.ExecuteNonQuery(dbConn, strSql);

                    strSql = "delete from UFIDA_U8_RetailCDXS.dbo.HotFixItemList where fchrHotFixItemID='" + strConfigID + "'";
                    UDataProvider.ExecuteNonQuery(dbConn, strSql);

                    string strFilePath = Conversions.ToString(XMLDoc.documentElement.getAttribute("FilePath"));
                    DeleteFile(strFilePath, Conversions.ToString(ErrDesc));

                    UDataProvider.CloseConnection(ref dbConn);
                    XMLDoc = null;
                    SetComplete();
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    dbConn = null;
                    XMLDoc = null;
                    if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                    {
                        ErrDesc = Information.Err().Description;
                    }

                    string errAddr = myUnhandledError;
                    string UDRP_MethodAddress = "DeleteStoreConfig Function";
                    UDRP_Helpers.RaiseError(ref errAddr, ref UDRP_MethodAddress);
                    SetAbort();
                    Information.Err().Clear();
                }
                return DeleteStoreConfig;
            }

            /// <summary>
            /// Validates a task description and appends it to AlertConfig.xml as a new
            /// AlertSchedule element. TaskName, DllName, ExeFunctionName, OnErrFunctionName and
            /// ExecTime each need a child element with a non-empty Value attribute. IsSystem is
            /// optional, and UserInfo must parse as XML. The first failed check sets a Chinese
            /// message in ErrDesc and the method returns false without saving. On success the file
            /// is saved, the new element's XML goes to StrOutXML, and the method returns true.
            /// </summary>
            public bool RM_AddTask_Notice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
            {
                bool functionReturnValue = false;
                ADODB.Connection conn = default;
                string strErr = default;
                Information.Err().Clear();

                bool boolIsExist;
                bool taskIdAccepted;
                MSXML2.DOMDocument XMLDoc;
                MSXML2.DOMDocument XMLDocIn;
                MSXML2.DOMDocument XMLDocSrc;
                string strTaskName, strDllName, strRunProcName, strOnErrProcName, strIsSystem, strTmp;
                DateTime datetime;
                MSXML2.IXMLDOMElement alertScheduleNode,
                scheduleNode,
                notifyNode,
                customNode,
                exeFunctionNode,
                onErrFunctionNode,
                userInfoNode;
                MSXML2.IXMLDOMAttribute alertScheduleAttribute;
                MSXML2.IXMLDOMElement scheduleTimeNode;
                object oRetElement,
                oRetElementInner;
                MSXML2.IXMLDOMElement oldInnerNode;
                string taskGuid;

                try
                {
                    XMLDoc = new MSXML2.DOMDocumentClass();
                    XMLDocIn = new MSXML2.DOMDocumentClass();
                    XMLDocSrc = new MSXML2.DOMDocumentClass();
                    // Task file path: the folder returned by GetWinPathM.GetWinPath() with
                    // \system32\AlertConfig.xml appended. ExistTaskID and RM_RemoveTask_Notice
                    // build the same path, so all three work on one file.
                    string strXmlFilePath = GetWinPathM.GetWinPath() + "\\system32\\AlertConfig.xml";
                    // Synchronous loading makes load return only once the file is parsed, so its
                    // true or false result can be trusted in the next check.
                    XMLDoc.async = false;
                    if (!XMLDoc.load(strXmlFilePath))
                    {
                        ErrDesc = "打开任务配置文件错误";
                    }
                    else if (!XMLDocIn.loadXML(Conversions.ToString(StrInXML)))
                    {
                        ErrDesc = "载入XML错误";
                    }
                    else if (XMLDocIn.documentElement.selectSingleNode("TaskName") is null)
                    {
                        ErrDesc = "任务名称不存在";
                    }
                    else
                    {
                        // An element that exists but has no Value attribute makes getNamedItem
                        // return null, and reading .text then throws into the catch block.
                        strTaskName = XMLDocIn.documentElement.selectSingleNode("TaskName").attributes.getNamedItem("Value").text;
                        if (Operators.CompareString(strTaskName, "", false) == 0)
                        {
                            ErrDesc = "任务名称错误";
                        }
                        else if (XMLDocIn.documentElement.selectSingleNode("DllName") is null)
                        {
                            ErrDesc = "组件名不存在";
                        }
                        else
                        {
                            strDllName = XMLDocIn.documentElement.selectSingleNode("DllName").attributes.getNamedItem("Value").text;
                            if (Operators.CompareString(strDllName, "", false) == 0)
                            {
                                ErrDesc = "组件名称错误";
                            }
                            else if (XMLDocIn.documentElement.selectSingleNode("ExeFunctionName") is null)
                            {
                                ErrDesc = "执行函数名不存在";
                            }
                            else
                            {
                                strRunProcName = XMLDocIn.documentElement.selectSingleNode("ExeFunctionName").attributes.getNamedItem("Value").text;

                                if (Operators.CompareString(strRunProcName, "", false) == 0)
                                {
                                    ErrDesc = "执行函数名错误";
                                }
                                else if (XMLDocIn.documentElement.selectSingleNode("OnErrFunctionName") is null)
                                {
                                    ErrDesc = "出错处理函数名不存在";
                                }
                                else
                                {
                                    strOnErrProcName = XMLDocIn.documentElement.selectSingleNode("OnErrFunctionName").attributes.getNamedItem("Value").text;
                                    if (Operators.CompareString(strOnErrProcName, "", false) == 0)
                                    {
                                        ErrDesc = "出错处理函数名错误";
                                    }
                                    else
                                    {
                                        if (XMLDocIn.documentElement.selectSingleNode("IsSystem") is null)
                                        {
                                            // IsSystem is the only optional element; when it is
                                            // absent the task is written with isSystem="0".
                                            strIsSystem = "0";
                                        }
                                        else
                                        {
                                            strIsSystem = XMLDocIn.documentElement.selectSingleNode("IsSystem").attributes.getNamedItem("Value").text;
                                        }

                                        if (XMLDocIn.documentElement.selectSingleNode("ExecTime") is null)
                                        {
                                            ErrDesc = "执行时间不存在";
                                        }
                                        else
                                        {
                                            strTmp = XMLDocIn.documentElement.selectSingleNode("ExecTime").attributes.getNamedItem("Value").text;
                                            if (Operators.CompareString(strTmp, "", false) == 0)
                                            {
                                                ErrDesc = "执行时间未设置";
                                            }

                                            else if (!XMLDocSrc.loadXML(UserInfo))
                                            {
                                                ErrDesc = "传入的用户信息不正确";
                                            }
                                            else
                                            {
                                                // The ADO connection is needed only to generate a
                                                // GUID when the input carries no TaskID.
                                                conn = UDRP_Helpers.GetConn(UserInfo, ref strErr);

                                                // The non-short-circuit | evaluates both sides; the
                                                // branch runs when a connection came back or no
                                                // error text was set.
                                                if (conn is object | Operators.CompareString(strErr, "", false) == 0)
                                                {
                                                    alertScheduleNode = (MSXML2.IXMLDOMElement)XMLDoc.createElement("AlertSchedule");

                                                    alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("id");
                                                    // Without a TaskID, a fresh GUID becomes the task
                                                    // id. With one, ExistTaskID must confirm that no
                                                    // AlertSchedule in the file already has that id.
                                                    if (XMLDocIn.documentElement.selectSingleNode("TaskID") is null)
                                                    {
                                                        alertScheduleAttribute.value = UDRP_Helpers.GetGUID(ref conn);
                                                        taskIdAccepted = true;
                                                    }
                                                    else
                                                    {
                                                        taskGuid = XMLDocIn.documentElement.selectSingleNode("TaskID").attributes.getNamedItem("Value").text;
                                                        object existOutXml = "";
                                                        boolIsExist = ExistTaskID("", taskGuid, ref existOutXml, ref ErrDesc);
                                                        // ErrDesc is tested before the return value because
                                                        // ExistTaskID reports a file it cannot load, or an
                                                        // empty ID, only through ErrDesc and returns false
                                                        // for those.
                                                        if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                                                        {
                                                            taskIdAccepted = false;
                                                        }
                                                        else if (boolIsExist == false)
                                                        {
                                                            alertScheduleAttribute.value = taskGuid;
                                                            taskIdAccepted = true;
                                                        }
                                                        else
                                                        {
                                                            ErrDesc = "该任务已存在";
                                                            taskIdAccepted = false;
                                                        }
                                                    }

                                                    // A rejected ID skips the block, and the connection
                                                    // is closed by the cleanup after the nested ifs.
                                                    if (taskIdAccepted)
                                                    {
                                                        // The connection is released as soon as the id is
                                                        // settled; everything after this point only builds
                                                        // XML in memory.
                                                        conn.Close();
                                                        conn = null;

                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("name");
                                                        alertScheduleAttribute.value = strTaskName;
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("curOperator");
                                                        // The operator name is the name attribute on the
                                                        // root of the UserInfo XML parsed into XMLDocSrc
                                                        // above.
                                                        alertScheduleAttribute.value = XMLDocSrc.documentElement.getAttribute("name");
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("source");
                                                        alertScheduleAttribute.value = "AlertScheduleTask";
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("state");
                                                        // The state, mode, schedule type and interrupted
                                                        // values are fixed Chinese or English literals
                                                        // written the same way for every task, meaning a
                                                        // one-shot task in started state.
                                                        alertScheduleAttribute.value = "启动";
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("mode");
                                                        alertScheduleAttribute.value = "once";
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("isSystem");
                                                        alertScheduleAttribute.value = strIsSystem;
                                                        alertScheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        scheduleNode = (MSXML2.IXMLDOMElement)alertScheduleNode.appendChild((MSXML2.IXMLDOMNode)XMLDoc.createElement("Schedule"));
                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("sequence");
                                                        alertScheduleAttribute.value = "1";
                                                        scheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("type");
                                                        alertScheduleAttribute.value = "年";
                                                        scheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("interrupted");
                                                        alertScheduleAttribute.value = "执行";
                                                        scheduleNode.setAttributeNode(alertScheduleAttribute);

                                                        scheduleTimeNode = (MSXML2.IXMLDOMElement)scheduleNode.appendChild((MSXML2.IXMLDOMNode)XMLDoc.createElement("Next"));
                                                        // ExecTime is parsed with the current culture; text
                                                        // that is not a date throws into the catch block
                                                        // before anything is saved.
                                                        datetime = Conversions.ToDate(strTmp);
                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("year");
                                                        alertScheduleAttribute.value = DateAndTime.Year(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("month");
                                                        alertScheduleAttribute.value = DateAndTime.Month(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("day");
                                                        alertScheduleAttribute.value = DateAndTime.Day(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("hour");
                                                        // Formatting as Long Time and parsing back keeps the
                                                        // same time of day, so hour and minute match
                                                        // ExecTime; 14:05:30 gives hour "14" and minute "5",
                                                        // without zero padding.
                                                        alertScheduleAttribute.value = DateAndTime.Hour(Conversions.ToDate(Microsoft.VisualBasic.Compatibility.VB6.Support.Format(datetime, "Long Time")));
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("minute");
                                                        alertScheduleAttribute.value = DateAndTime.Minute(Conversions.ToDate(Microsoft.VisualBasic.Compatibility.VB6.Support.Format(datetime, "Long Time")));
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        // Prev gets exactly the same year, month, day, hour
                                                        // and minute as Next.
                                                        scheduleTimeNode = (MSXML2.IXMLDOMElement)scheduleNode.appendChild((MSXML2.IXMLDOMNode)XMLDoc.createElement("Prev"));
                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("year");
                                                        alertScheduleAttribute.value = DateAndTime.Year(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("month");
                                                        alertScheduleAttribute.value = DateAndTime.Month(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("day");
                                                        alertScheduleAttribute.value = DateAndTime.Day(datetime);
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("hour");
                                                        alertScheduleAttribute.value = DateAndTime.Hour(Conversions.ToDate(Microsoft.VisualBasic.Compatibility.VB6.Support.Format(datetime, "Long Time")));
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("minute");
                                                        alertScheduleAttribute.value = DateAndTime.Minute(Conversions.ToDate(Microsoft.VisualBasic.Compatibility.VB6.Support.Format(datetime, "Long Time")));
                                                        scheduleTimeNode.setAttributeNode(alertScheduleAttribute);

                                                        notifyNode = (MSXML2.IXMLDOMElement)alertScheduleNode.appendChild((MSXML2.IXMLDOMNode)XMLDoc.createElement("Notify"));

                                                        customNode = (MSXML2.IXMLDOMElement)notifyNode.appendChild((MSXML2.IXMLDOMNode)XMLDoc.createElement("Custom"));
                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("dllName");
                                                        alertScheduleAttribute.value = strDllName;
                                                        customNode.setAttributeNode(alertScheduleAttribute);

                                                        exeFunctionNode = (MSXML2.IXMLDOMElement)XMLDoc.createElement("ExeFunction");
                                                        alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("name");
                                                        alertScheduleAttribute.value = strRunProcName;
                                                        exeFunctionNode.setAttributeNode(alertScheduleAttribute);

                                                        // The new Param wraps a deep clone of the caller's
                                                        // ExeFunctionName/Params/Param element, so the saved
                                                        // shape is Params/Param/Param with all of the
                                                        // caller's children kept inside.
                                                        oRetElement = XMLDoc.createElement("Params");
                                                        oRetElementInner = XMLDoc.createElement("Param");
                                                        oldInnerNode = (MSXML2.IXMLDOMElement)XMLDocIn.documentElement.selectSingleNode("ExeFunctionName/Params/Param");
                                                        if (oldInnerNode is null)
                                                        {
                                                            // This failure leaves the method through the cleanup
                                                            // below; the file is still unchanged because save
                                                            // happens only at the end.
                                                            ErrDesc = "执行函数的参数XML不存在";
                                                        }
                                                        else
                                                        {
                                                            NewLateBinding.LateCall(oRetElementInner, null, "appendChild", new object[] { oldInnerNode.cloneNode(true) }, null, null, null, true);
                                                            NewLateBinding.LateCall(oRetElement, null, "appendChild", new object[] { oRetElementInner }, null, null, null, true);
                                                            exeFunctionNode.appendChild((MSXML2.IXMLDOMNode)oRetElement);
                                                            customNode.appendChild((MSXML2.IXMLDOMNode)exeFunctionNode);

                                                            onErrFunctionNode = (MSXML2.IXMLDOMElement)XMLDoc.createElement("OnErrFunction");
                                                            alertScheduleAttribute = (MSXML2.IXMLDOMAttribute)XMLDoc.createAttribute("name");
                                                            alertScheduleAttribute.value = strOnErrProcName;
                                                            onErrFunctionNode.setAttributeNode(alertScheduleAttribute);

                                                            oRetElement = XMLDoc.createElement("Params");
                                                            oRetElementInner = XMLDoc.createElement("Param");
                                                            // The error handler's parameters are copied the same
                                                            // way, from OnErrFunctionName/Params/Param.
                                                            oldInnerNode = (MSXML2.IXMLDOMElement)XMLDocIn.documentElement.selectSingleNode("OnErrFunctionName/Params/Param");

                                                            if (oldInnerNode is null)
                                                            {
                                                                ErrDesc = "出错处理函数的参数XML不存在";
                                                            }
                                                            else
                                                            {
                                                                NewLateBinding.LateCall(oRetElementInner, null, "appendChild", new object[] { oldInnerNode.cloneNode(true) }, null, null, null, true);
                                                                NewLateBinding.LateCall(oRetElement, null, "appendChild", new object[] { oRetElementInner }, null, null, null, true);
                                                                onErrFunctionNode.appendChild((MSXML2.IXMLDOMNode)oRetElement);
                                                                customNode.appendChild((MSXML2.IXMLDOMNode)onErrFunctionNode);

                                                                userInfoNode = (MSXML2.IXMLDOMElement)XMLDoc.createElement("UserInfo");
                                                                // The root element of the parsed UserInfo document
                                                                // is moved under the new UserInfo node, so the
                                                                // stored task carries the caller's user information.
                                                                userInfoNode.appendChild((MSXML2.IXMLDOMNode)XMLDocSrc.documentElement);
                                                                customNode.appendChild((MSXML2.IXMLDOMNode)userInfoNode);

                                                                // The task becomes the last child of the file's root
                                                                // element, and save rewrites the whole file.
                                                                XMLDoc.documentElement.appendChild((MSXML2.IXMLDOMNode)alertScheduleNode);
                                                                XMLDoc.save(strXmlFilePath);

                                                                StrOutXML = alertScheduleNode.xml;
                                                                functionReturnValue = true;
                                                                // The success path returns here, so the cleanup
                                                                // below runs only when a check failed.
                                                                return functionReturnValue;
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Closes the connection left open when the task id was rejected or a later
                    // check failed.
                    if (conn is object)
                    {
                        conn.Close();
                        conn = null;
                    }

                    XMLDoc = null;
                    XMLDocIn = null;
                    XMLDocSrc = null;
                    functionReturnValue = false;
                }
                catch (Exception e)
                {
                    // The exception message replaces any ErrDesc text. There is no transaction
                    // vote in this method.
                    ProjectData.SetProjectError(e);
                    XMLDoc = null;
                    XMLDocIn = null;
                    XMLDocSrc = null;
                    functionReturnValue = false;
                    ErrDesc = Information.Err().Description;
                    Information.Err().Clear();
                }

                return functionReturnValue;
            }

            /// <summary>
            /// Returns true only when the task file loads, strTaskID is non-empty and an
            /// AlertSchedule with that id sits directly under the AlertConfig root. A file that
            /// fails to load or an empty ID sets ErrDesc and returns false. UserInfo and StrOutXML
            /// are not read, and with no try block any exception reaches the caller.
            /// </summary>
            public bool ExistTaskID(string UserInfo, string strTaskID, ref object StrOutXML, ref object ErrDesc)
            {
                bool functionReturnValue = default;
                MSXML2.DOMDocument XMLDoc = new MSXML2.DOMDocumentClass();
                MSXML2.DOMDocument XMLDocSrc = new MSXML2.DOMDocumentClass();

                string strXmlFilePath = GetWinPathM.GetWinPath() + "\\system32\\AlertConfig.xml";

                if (!XMLDoc.load(strXmlFilePath))
                {
                    ErrDesc = "打开任务配置文件错误";
                }
                else if (Operators.CompareString(strTaskID, "", false) == 0)
                {
                    ErrDesc = "传入参数错误";
                }
                else
                {
                    // MSXML versions that default to XSL Patterns need this property before
                    // standard XPath such as the attribute predicate below is accepted.
                    XMLDoc.setProperty("SelectionLanguage", "XPath");
                    var Req1 = XMLDoc.selectNodes("/AlertConfig/AlertSchedule[@id='" + strTaskID + "']");
                    // Indexing an empty node list yields null, which leads to the false result
                    // below.
                    var alertScheduleNode = (MSXML2.IXMLDOMElement)Req1[0];
                    if (alertScheduleNode is null)
                    {
                        functionReturnValue = false;
                    }

                    else
                    {
                        functionReturnValue = true;
                    }
                }

                return functionReturnValue;
            }

            /// <summary>
            /// Removes the AlertSchedule whose id equals the taskID root attribute, but only when
            /// the root's command attribute is exactly "Delete" in a case-sensitive comparison; any
            /// other command returns false without setting ErrDesc. It returns true for a Delete
            /// command even when no task matched, in which case the file is not rewritten. The
            /// boolean result comes back boxed as an object.
            /// </summary>
            public object RM_RemoveTask_Notice(string UserInfo, string StrInXML, ref object StrOutXML, ref object ErrDesc)
            {
                Information.Err().Clear();
                MSXML2.DOMDocument XMLDoc;
                MSXML2.IXMLDOMElement alertScheduleNode;
                MSXML2.DOMDocument XMLDocIn;
                object RM_RemoveTask_Notice = default;

                try
                {
                    XMLDoc = new MSXML2.DOMDocumentClass();
                    XMLDocIn = new MSXML2.DOMDocumentClass();

                    string strXmlFilePath = GetWinPathM.GetWinPath() + "\\system32\\AlertConfig.xml";
                    if (!XMLDoc.load(strXmlFilePath))
                    {
                        ErrDesc = "打开任务配置文件错误";
                        RM_RemoveTask_Notice = false;
                    }
                    else if (!XMLDocIn.loadXML(StrInXML))
                    {
                        ErrDesc = "传入的参数不正确";
                        RM_RemoveTask_Notice = false;
                    }
                    else if (!Operators.ConditionalCompareObjectNotEqual(XMLDocIn.documentElement.getAttribute("command"), "Delete", false))
                    {
                        string taskGuid = Conversions.ToString(XMLDocIn.documentElement.getAttribute("taskID"));
                        XMLDoc.setProperty("SelectionLanguage", "XPath");
                        var Req1 = XMLDoc.selectNodes("/AlertConfig/AlertSchedule[@id='" + taskGuid + "']");
                        alertScheduleNode = (MSXML2.IXMLDOMElement)Req1[0];
                        if (alertScheduleNode is object)
                        {
                            XMLDoc.documentElement.removeChild((MSXML2.IXMLDOMNode)alertScheduleNode);
                            XMLDoc.save(strXmlFilePath);
                        }

                        RM_RemoveTask_Notice = true;
                    }
                    else
                    {
                        RM_RemoveTask_Notice = false;
                    }
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    RM_RemoveTask_Notice = false;
                    ErrDesc = Information.Err().Description;
                    Information.Err().Clear();
                }

                return RM_RemoveTask_Notice;
            }

            /// <summary>
            /// Returns null; none of the arguments are read or changed.
            /// </summary>
            public object RM_SendMessage_OnErrProc(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
            {
                object functionReturnValue = default;
                return functionReturnValue;
            }

            /// <summary>
            /// Updates dbo.Notices with values pasted into the SQL as they are, with no quoting or
            /// escaping. The caller must pass them already as SQL literals, for example a quoted
            /// time text, and StrWhere must be a non-empty condition. It votes SetComplete on
            /// success. On failure it sets strErr to a Chinese prefix plus the ADO error and votes
            /// SetAbort, which dooms the surrounding COM+ transaction.
            /// </summary>
            private bool UpdateNoticeInfo(ADODB.Connection conn, string LastPublishTime, string LastModifyTime, string TaskID, string StrWhere, ref object strErr)
            {
                Information.Err().Clear();
                ADODB.Command Command;
                bool UpdateNoticeInfo = default;

                try
                {
                    var CommandText = "UPDATE dbo.Notices SET fdtmLastPublishTime=" + LastPublishTime + ",fdtmLastModifyTime=" + LastModifyTime + ",fchrTaskID=" + TaskID + " WHERE " + StrWhere;
                    Command = new ADODB.CommandClass();
                    Command.ActiveConnection = conn;
                    Command.CommandType = ADODB.CommandTypeEnum.adCmdText;
                    Command.CommandText = CommandText;
                    object recordsAffected = Missing.Value;
                    object parameters = Missing.Value;
                    // Option -1 leaves the execute options unspecified, and the affected-row count
                    // returned by ADO is not used.
                    Command.Execute(out recordsAffected, ref parameters, -1);
                    Command = null;
                    UpdateNoticeInfo = true;
                    SetComplete();
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    Command = null;
                    UpdateNoticeInfo = false;
                    strErr = "内部错误：更新客户通知的最后修改时间及自动任务ID失败！\r\n详细信息：" + Information.Err().Description;
                    SetAbort();
                    Information.Err().Clear();
                }

                return UpdateNoticeInfo;
            }

            /// <summary>
            /// Deletes Notices rows by ID; the ID is escaped and quoted. A non-blank StrWhere is
            /// appended with AND, so ID N1 with fchrX='a' gives DELETE FROM Notices WHERE
            /// fchrNoticeID='N1' AND fchrX='a'. A blank or space-only StrWhere deletes by ID alone.
            /// It votes on the transaction just like UpdateNoticeInfo.
            /// </summary>
            private bool DeleteNotice_Record(ADODB.Connection conn, string ID, string StrWhere, ref string strErr)
            {
                Information.Err().Clear();
                ADODB.Command Command;
                bool DeleteNotice_Record = default;

                try
                {
                    string CommandText = "DELETE FROM Notices WHERE fchrNoticeID='" + SqlEscape(ID) + "'";
                    if (Operators.CompareString(Strings.Trim(StrWhere), "", false) != 0)
                        CommandText = CommandText + " AND " + StrWhere;
                    Command = new ADODB.CommandClass();
                    Command.ActiveConnection = conn;
                    Command.CommandType = ADODB.CommandTypeEnum.adCmdText;
                    Command.CommandText = CommandText;
                    object recordsAffected = Missing.Value;
                    object parameters = Missing.Value;
                    Command.Execute(out recordsAffected, ref parameters, -1);
                    Command = null;
                    DeleteNotice_Record = true;
                    SetComplete();
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    Command = null;
                    DeleteNotice_Record = false;
                    strErr = "内部错误：数据删除失败！\r\n详细信息：" + Information.Err().Description;
                    SetAbort();
                    Information.Err().Clear();
                }

                return DeleteNotice_Record;
            }

            // 激活
            protected override void Activate()
            {
            }

            // 禁用池
            protected override bool CanBePooled()
            {
                // Returning false declines object pooling, so COM+ discards each instance after
                // deactivation instead of reusing it.
                bool functionReturnValue = default;
                return functionReturnValue;
            }

            // 释放
            protected override void Deactivate()
            {
            }

            /// <summary>
            /// Votes to roll back only when the current COM+ context has a transaction; otherwise
            /// it does nothing.
            /// </summary>
            private void SetAbort()
            {
                if (ContextUtil.IsInTransaction)
                {
                    ContextUtil.SetAbort();
                }
            }

            /// <summary>
            /// Votes to commit only inside a transaction; ContextUtil.SetComplete also marks the
            /// object done so it is deactivated when the method returns.
            /// </summary>
            private void SetComplete()
            {
                if (ContextUtil.IsInTransaction)
                {
                    ContextUtil.SetComplete();
                }
            }

            /// <summary>
            /// Dispatch interface exposed to COM clients; with ClassInterfaceType.None on the
            /// class, late-bound callers reach members only through this interface.
            /// </summary>
            [ComVisible(true)]
            [Guid("B661944E-CD15-498C-A1BD-D4392DD5555B")]
            public interface _ClsNotice
            {
                /// <summary>
                /// Late-bound callers invoke members by these DispIds, so changing a number
                /// redirects calls to a different member.
                /// </summary>
                [DispId(1)]
                object SaveNotice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(2)]
                object SaveStoreConfig(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);

                [DispId(3)]
                object SaveStoreConfigSQL(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);

                [DispId(4)]
                object DeleteFile(string strFilePath, string ErrDesc);

                [DispId(5)]
                object DeleteStoreConfig(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);

                [DispId(6)]
                bool RM_AddTask_Notice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(7)]
                bool ExistTaskID(string UserInfo, string strTaskID, ref object StrOutXML, ref object ErrDesc);

                [DispId(8)]
                object RM_RemoveTask_Notice(string UserInfo, string StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(9)]
                object RM_SendMessage(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(10)]
                object RM_SendMessage_OnErrProc(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

                [DispId(11)]
                object DeleteNotice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            }
        }
    }
}
