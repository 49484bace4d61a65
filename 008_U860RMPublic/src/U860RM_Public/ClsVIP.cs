/*
 * Implements a transactional COM+ component for VIP membership data: point adjustments and audits,
 * promotion rules and promotions, point-redemption activities, batch card generation and
 * user-defined value lists. Most public methods follow the same steps. A late-bound LoginInfoC
 * object supplies a connection string and UDataProvider opens a SqlConnection. The loaded inXML is
 * checked against the database, saved through the late-bound SaveC object, and follow-up SQL runs
 * on IDs read back from outXml. ErrDesc is the shared error channel: later steps run only while it
 * is empty, and a non-empty value at the end votes SetAbort, otherwise SetComplete. Private ADODB
 * helpers report through strErr instead.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.EnterpriseServices;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [Microsoft.VisualBasic.ComClass("B09E3D19-3230-462F-BD95-BBDF49CBA22D", "A3E349D0-14A8-40F8-B908-8CE53930AF4E", "B09E3D19-3230-462F-BD95-BBDF49CBA22D")]
    [System.Runtime.InteropServices.ProgIdAttribute("U860RM_Public.ClsVIP")]
    [System.Runtime.InteropServices.Guid("B09E3D19-3230-462F-BD95-BBDF49CBA22D")]
    [Transaction(TransactionOption.Required)]
    public partial class ClsVIP : ServicedComponent, ClsVIP._ClsVIP
    {
        /// <summary>
        /// Public parameterless constructor, which ServicedComponent activation and COM creation by
        /// ProgID require. Nothing is set up here because every method opens and closes its own
        /// connection.
        /// </summary>
        public ClsVIP()
        {
        }

        /// <summary>
        /// Returns one member's point balance as text: the sum of fintPoint over all of that
        /// member's VIPPointRecord rows. For example, rows of 100, -30 and 5 give "75". On a
        /// provider error, no rows or a NULL sum it returns "" and leaves a message in strErr, so
        /// callers must test strErr rather than the returned text.
        /// </summary>
        private string GetVIPPoint_Pri(ADODB.Connection Conn, string VIPCsumID, ref string strErr)
        {
            ADODB.Command Cmd;
            ADODB.Recordset Rs;
            try
            {
                // Single quotes are doubled so the ID stays inside the SQL literal. An input of
                // O'B becomes O''B, which the server reads back as O'B.
                VIPCsumID = Microsoft.VisualBasic.Strings.Replace(VIPCsumID, "'", "''");
                // Grouping by the one filtered member yields at most one row, so the EOF test
                // below means the member has no point records at all. NOLOCK lets the read see
                // uncommitted rows instead of waiting on writers.
                string strSQL = "select fchrVIPConsumerID, sum(fintPoint) as fintPointSUM from VIPPointRecord WITH(NOLOCK) where fchrVIPConsumerID = '" + VIPCsumID + "' group by fchrVIPConsumerID;";

                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                // Missing.Value fills the optional arguments of the COM Execute call; the text
                // command needs no parameters.
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters);
                // The Errors collection is checked before the recordset, because after a provider
                // error Rs may not be a usable open recordset. Only the first error's description
                // is reported.
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：获得ＶＩＰ积分余额失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else if (Rs.EOF)
                {
                    strErr = "该客户的积分记录不存在！";
                }
                else if (Microsoft.VisualBasic.Information.IsDBNull(Rs.Fields[1].Value))
                {
                    strErr = "无法获得ＶＩＰ积分余额！";
                }
                else
                {
                    // Field index 1 is the fintPointSUM column; index 0 is the member ID echoed by
                    // the GROUP BY.
                    string strResult = Convert.ToString(Rs.Fields[1].Value);
                    Cmd = null;
                    Rs = null;
                    return strResult;
                }
                Cmd = null;
                Rs = null;
                // Each failure branch above already sets strErr, so this only adds the Err()
                // description when strErr is still blank. A message set earlier is never
                // overwritten.
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：获得ＶＩＰ积分余额失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                return "";
            }
            catch (Exception exc)
            {
                // SetProjectError copies the exception into the VB Err object so that
                // Err().Description below reports it. ClearProjectError afterwards resets Err for
                // the next call.
                ProjectData.SetProjectError(exc);
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：获得ＶＩＰ积分余额失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                ProjectData.ClearProjectError();
                return "";
            }
        }

        /// <summary>
        /// Looks up a member's card class ID in VIPConsumer and returns it as text. It returns ""
        /// plus a message in strErr on a provider error or when the member row does not exist. A
        /// NULL class ID comes back as "" with strErr untouched, because Convert.ToString turns
        /// DBNull into an empty string and no DBNull test is made here.
        /// </summary>
        private string GetVIPCardClass_Pri(ADODB.Connection Conn, string VIPCsumID, ref string strErr)
        {
            ADODB.Command Cmd;
            ADODB.Recordset Rs;
            try
            {
                VIPCsumID = Microsoft.VisualBasic.Strings.Replace(VIPCsumID, "'", "''");
                string strSQL = "select fchrVIPCardClassID from VIPConsumer WITH(NOLOCK) where fchrVIPConsumerID = '" + VIPCsumID + "';";

                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：取会员级别失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else if (Rs.EOF)
                {
                    strErr = "该会员记录不存在！";
                }
                else
                {
                    // Only Fields[0] of the first row read is taken, so if several rows matched,
                    // the rest would be ignored.
                    string strResult = Convert.ToString(Rs.Fields[0].Value);
                    Cmd = null;
                    Rs = null;
                    return strResult;
                }
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：取会员级别失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                return "";
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：取会员级别失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                ProjectData.ClearProjectError();
                return "";
            }
        }

        /// <summary>
        /// Turns user-defined value keys into a list of their fintAutoID numbers. RsDef must sit on
        /// a definition row with fbitMultiInput. When it is true, sGUID goes unquoted after IN, so
        /// it must be a bracketed list such as ('a','b'), and the result keeps its outer commas,
        /// e.g. ",3,7,". Otherwise sGUID is one key compared by equality and the outer commas are
        /// trimmed, so ",5," becomes "5". With no matching rows in multi-input mode the result is
        /// null.
        /// </summary>
        private string GetDefAutoIDString(string sGUID, ref ADODB.Recordset RsDef, ref ADODB.Connection Conn)
        {
            string strResult;
            string strSQL;
            ADODB.Recordset Rs;
            string NID = null;

            if (Convert.ToBoolean(RsDef.Fields["fbitMultiInput"].Value))
            {
                // In this branch sGUID is not quote-doubled, because it is expected to already be
                // a complete bracketed SQL list.
                strSQL = "SELECT fchrUserDefinePKID, fintAutoID\r\n" +
                 "From RM_UserDefine with(nolock) \r\n" +
                 "where fchrUserDefinePKID in \r\n" + sGUID;
            }
            else
            {
                strSQL = "SELECT fchrUserDefinePKID, fintAutoID\r\n" +
                "From RM_UserDefine with(nolock) \r\n" +
                "where fchrUserDefinePKID = '" + Microsoft.VisualBasic.Strings.Replace(sGUID, "'", "''") + "'";
            }
            // GetRS returns a disconnected client-side snapshot, so the rows can be walked after
            // the recordset is released from the connection.
            Rs = GetRS(ref Conn, strSQL);
            if (!Rs.EOF)
            {
                // Starting with a comma and ending every ID with one means each number is bounded
                // by commas on both sides. A search for ",1," then cannot match inside ",12,".
                NID = ",";
                while (!Rs.EOF)
                {
                    NID = NID + Convert.ToString(Rs.Fields["fintAutoID"].Value) + ",";
                    Rs.MoveNext();
                }
            }
            //去掉前后的,
            if (Convert.ToBoolean(RsDef.Fields["fbitMultiInput"].Value) == false)
            {
                // Mid from position 2 with length Len-2 removes exactly one leading and one
                // trailing character. ",5," has length 3, so Mid(",5,", 2, 1) gives "5".
                NID = Microsoft.VisualBasic.Strings.Mid(NID, 2, Microsoft.VisualBasic.Strings.Len(NID) - 2);
            }
            strResult = NID;
            return strResult;
        }

        /// <summary>
        /// Returns the user-defined item definitions that are in use (fbitUsed=1) and sourced from
        /// the database (fsinDataSource=1) for one account and one class. Rows are ordered by
        /// fchrUID and come back as a disconnected recordset from GetRS.
        /// </summary>
        private ADODB.Recordset GetUserDefRs(string sOrgID, string sClass, ref ADODB.Connection Conn)
        {
            ADODB.Recordset functionReturnValue;
            string sSQL = "select [fchrUserDef_BasePKID] AS BasePKID,fchrDicDbName,fbitMultiInput,fchrItem \r\n" +
                "From RM_UserDef_Base with(nolock) \r\n" +
                "where fchrAccountID='#fchrAccountID#' and fchrClass='#fchrClass#' and fbitUsed=1 and fsinDataSource=1 \r\n" +
                "order by fchrUID";
            // The #...# placeholders are replaced after the caller's values have their quotes
            // doubled. Start 1 and count -1 replace every occurrence, and binary comparison makes
            // the placeholder match case-sensitive.
            sSQL = Microsoft.VisualBasic.Strings.Replace(sSQL, "#fchrAccountID#", Microsoft.VisualBasic.Strings.Replace(sOrgID, "'", "''"), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            sSQL = Microsoft.VisualBasic.Strings.Replace(sSQL, "#fchrClass#", Microsoft.VisualBasic.Strings.Replace(sClass, "'", "''"), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            functionReturnValue = GetRS(ref Conn, sSQL);
            return functionReturnValue;
        }

        /// <summary>
        /// Opens sSQL as a client-side, forward-only, read-only recordset and then detaches it from
        /// the connection. The caller receives a snapshot that stays readable while the connection
        /// is used for other commands. Provider failures surface as exceptions from Open or as
        /// entries in Conn.Errors, which GetMaxLenInField checks.
        /// </summary>
        private ADODB.Recordset GetRS(ref ADODB.Connection Conn, string sSQL)
        {
            ADODB.Recordset functionReturnValue;
            ADODB.Recordset RS = new ADODB.RecordsetClass();
            RS.ActiveConnection = Conn;
            // A client-side cursor is what allows the recordset to be disconnected below; with a
            // server cursor, clearing ActiveConnection would not keep the rows.
            RS.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
            RS.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly;
            RS.LockType = ADODB.LockTypeEnum.adLockReadOnly;
            RS.Open(sSQL, System.Reflection.Missing.Value, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, -1);
            // Clearing ActiveConnection after Open leaves the fetched rows in the client cursor
            // and releases the recordset from Conn.
            RS.ActiveConnection = null;
            functionReturnValue = RS;
            RS = null;
            return functionReturnValue;
        }

        //保存晋级设置
        public object SaveVIPPromotionRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Saves a promotion rule document whose fields sit under Data/Head/Row. An empty
            // fchrVIPPromotionRuleID marks a new record, so a code is generated and written into
            // fchrVIPPromotionRuleCode before the SaveC Save call. After a successful save the
            // rule ID is read from outXml. Detail rows with a zero accumulated-points upper bound
            // are then set to NULL and the header's last-modified time is stamped. Results travel
            // only through outXml and ErrDesc; the return value is null.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node = null;
                MSXML2.IXMLDOMElement NewNode;
                string VIPPromotionRuleID;
                string VIPPromotionRuleCode;
                string strSQL;
                bool bContinue;

                ClsU8RMPublic o_Public;

                Doc = new MSXML2.DOMDocumentClass();
                // With resolveExternals off, MSXML does not fetch external DTDs, entities or
                // schemas while parsing inXML and outXml.
                Doc.resolveExternals = false;

                // The helper objects are created by ProgID and called late-bound. A missing or
                // unregistered component only shows up at run time, as an exception handled by the
                // catch block.
                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                // The arguments to getConn_NET are UserInfo, two empty strings and ErrDesc. The
                // copy-back flags ask the late binder to write back the first and last arguments
                // if the target declares them ByRef.
                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                // The returned value is the connection string that UDataProvider.GetConnection
                // turns into a SqlConnection.
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                // After the call the binder leaves a copy-back flag true only for arguments it
                // could pass by reference. Each write-back therefore happens only when the login
                // component actually returned that argument.
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;
                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                // The double negative reads as "ErrDesc equals empty": the body runs only when the
                // login step produced no error message.
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                    object z = Node;
                    object x = "fchrVIPPromotionRuleID";
                    // Comm.getNodeValue takes the node and the field name by object reference, so
                    // the element is passed through the object variable z and cast back
                    // afterwards.
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    VIPPromotionRuleID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    // An empty ID marks a new rule; existing rules keep the code already in the
                    // document.
                    if (VIPPromotionRuleID == "")
                    {
                        NewNode = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPromotionRuleCode");
                        // GetVIPPromotionRuleCode can set ErrDesc through its reference argument,
                        // which is why the emptiness test is repeated before saving.
                        VIPPromotionRuleCode = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVIPPromotionRuleCode(Cnn, "", ref outXml, ref ErrDesc));
                        NewNode.setAttribute("Value", VIPPromotionRuleCode);
                    }

                    if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        object l = obj;
                        string n = "Save";
                        // Doc.xml, not the original inXML, is sent to Save, so the generated code
                        // written into the Value attribute reaches the database. outXml and
                        // ErrDesc are flagged for write-back because Save fills them.
                        _args = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                        _nameArgsType = new bool[] { true, false, true, true };
                        Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(l, null, n, _args, null, null, _nameArgsType, true);
                        if (_nameArgsType[0])
                        {
                            UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                        }
                        if (_nameArgsType[2])
                        {
                            outXml = _args[2];
                        }
                        if (_nameArgsType[3])
                        {
                            ErrDesc = _args[3];
                        }
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            // Doc is reloaded from outXml because a new record only has its rule
                            // ID after Save assigns it; the edited input document is no longer
                            // needed.
                            Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml));
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPromotionRuleID");
                            // A missing Value attribute comes back from getAttribute as a database
                            // null, which IIf maps to "". IIf evaluates both branches, so
                            // getAttribute is called twice.
                            VIPPromotionRuleID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));

                            // 表体内容 如果用户没有录入年度累计积分上限，感觉应该把积分区间的上限置NULL，如果置0，它会显示一个0，让人认为是新增加一种级别
                            strSQL = "update VIPPromotionRuleDetail set fintAccumulatedPointUpper=null where fintAccumulatedPointUpper=0 and "
                                + "fchrVIPPromotionRuleID=" + Comm.FormatField(ref VIPPromotionRuleID);
                            // The update is limited to the saved rule's detail rows. Rows with a
                            // non-zero upper bound, or one already NULL, are left as they are.
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);

                            //跟新最后修改时间
                            o_Public = new ClsU8RMPublic();
                            // UpdateLastModifyTime stamps fdtmLastModifyTime on the rule header.
                            // An error it reports lands in ErrDesc and so still turns the final
                            // vote into SetAbort.
                            bContinue = o_Public.UpdateLastModifyTime(Cnn, "VIPPromotionRule", "fdtmLastModifyTime", "", "fchrVIPPromotionRuleID", VIPPromotionRuleID, "", ref ErrDesc);
                        }
                    }
                }

                // The connection is closed before voting. The SetAbort or SetComplete below only
                // casts the COM+ transaction vote for the work already sent.
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                obj = null;

                // A non-empty ErrDesc from any stage votes to abort the COM+ transaction: the
                // login call, the code generator, Save or the timestamp update.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                // On an exception, ErrDesc is overwritten with the Err description and the class
                // name and method label go to UDRP_Helpers.RaiseError. The transaction vote is
                // abort.
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;
                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                string errSource = myUnhandledError;
                string thisMethodName = "SaveVIPPromotionRule Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        //1.保存积分调整
        //2.修改会员表fdtmLastModifyTime
        public object SaveVIPPointAdjust_NoCheck(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Saves a point adjustment document without the per-row balance checks that
            // SaveVIPPointAdjust can run. The head row supplies the adjustment ID and receipt
            // type. A new document gets a code from GetVIPPointAdjustCode for that receipt type,
            // while an existing one is refused if already audited. After Save, the audit date of
            // the still-unaudited document is cleared. Any error both votes abort and is passed to
            // UDRP_Helpers.RaiseError.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node = null;

                string fchrVIPPointAdjustID;
                string fchrVIPPointAdjustCode;
                string ReceiptType;
                string strSQL;
                System.Data.DataTable objDT;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                object[] vArg = new object[] { UserInfo, "", "", ErrDesc };
                bool[] bArg = new bool[] { true, false, false, true };

                object obResult = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", vArg, null, null, bArg);
                if (bArg[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(vArg[0], typeof(string));
                }
                if (bArg[3])
                {
                    ErrDesc = vArg[3];
                }

                Conn = obResult;
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                    object z = Node;
                    object x = "fchrVIPPointAdjustID";
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    fchrVIPPointAdjustID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    // Each getNodeValue call goes through its own object variable, and Node is
                    // cast back each time so the next call reads from the same element.
                    object zz = Node;
                    x = "fchrReceiptType";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    ReceiptType = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    if (fchrVIPPointAdjustID == "")
                    {
                        Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPointAdjustCode");
                        // The receipt type is passed to the code generator, so it has to be read
                        // from the head row before the code is requested.
                        fchrVIPPointAdjustCode = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVIPPointAdjustCode(Cnn, ReceiptType, ref outXml, ref ErrDesc));
                        Node.setAttribute("Value", fchrVIPPointAdjustCode);
                    }

                    //检验已审核单据
                    if (fchrVIPPointAdjustID != "")
                    {
                        // A single row with fbitAudit=1 is enough to reject the save; documents
                        // whose audit flag is 0 or NULL pass.
                        strSQL = "select 1 from VIPPointAdjust with (nolock) where fbitAudit=1 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                        objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                        if (objDT.Rows.Count > 0)
                        {
                            ErrDesc = "单据已审核过,不能修改!";
                        }
                    }

                    // The Save call is skipped both when the code generator failed and when the
                    // document is already audited.
                    if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        object l = obj;
                        string n = "Save";
                        vArg = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                        bArg = new bool[] { true, false, true, true };
                        Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(l, null, n, vArg, null, null, bArg, true);
                        if (bArg[0])
                        {
                            UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(vArg[0], typeof(string));
                        }
                        if (bArg[2])
                        {
                            outXml = vArg[2];
                        }
                        if (bArg[3])
                        {
                            ErrDesc = vArg[3];
                        }
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml));
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPointAdjustID");
                            // The ID is re-read from outXml, so a newly created document, which
                            // had an empty ID on input, is handled like an existing one.
                            fchrVIPPointAdjustID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));
                            if (fchrVIPPointAdjustID != "")
                            {
                                // Only unaudited documents are touched, so an audit date stays
                                // only on documents that went through auditing. The UPDATE is sent
                                // through GetTable, which here only serves to execute it.
                                strSQL = "update VIPPointAdjust set fdtmAuditing=null where isnull(fbitAudit,0) =0 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                                objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                            }
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                obj = null;

                // Unlike SaveVIPPromotionRule, a failure here is also reported through RaiseError
                // before the method returns null.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    string thisMethodName = "SaveVIPPointAdjust_NoCheck Function";
                    UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;
                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                string errSource = myUnhandledError;
                string thisMethodName = "SaveVIPPointAdjust_NoCheck Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        //1.保存积分调整
        //2.修改会员表fdtmLastModifyTime
        public object SaveVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Saves a point adjustment document with optional database validation. For a new
            // document whose head row carries NeedCheck="1", every detail row is checked in one
            // T-SQL batch against the member table and current balances before a code is
            // generated. An existing document is only checked for having been audited. After Save,
            // an update's returned ID must match the one sent, and the unaudited document's audit
            // date is cleared. fintAdjustType "0" means an increase and "1" a decrease throughout.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node = null;

                string fchrVIPPointAdjustID;
                string fchrVIPPointAdjustIDOut;
                string fchrVIPPointAdjustCode;
                string ReceiptType;

                string fintAdjustType;
                string NeedCheck;
                string strSQL;
                System.Data.DataTable objDT;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                object[] vArg = new object[] { UserInfo, "", "", ErrDesc };
                bool[] bArg = new bool[] { true, false, false, true };

                object obResult = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", vArg, null, null, bArg);
                if (bArg[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(vArg[0], typeof(string));
                }
                if (bArg[3])
                {
                    ErrDesc = vArg[3];
                }

                Conn = obResult;
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    // These XPath expressions start with "/", so they are anchored at the document
                    // root. The other save methods use the relative form, which from the document
                    // node selects the same element.
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("/Data/Head/Row");
                    object z = Node;
                    object x = "fchrVIPPointAdjustID";
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    fchrVIPPointAdjustID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zz = Node;
                    x = "fchrReceiptType";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    ReceiptType = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zzz = Node;
                    x = "fintAdjustType";
                    y = Comm.getNodeValue(ref zzz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zzz;
                    fintAdjustType = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    // NeedCheck is read as an attribute of the Row element itself, not as a child
                    // field through getNodeValue. A missing attribute yields "" and skips
                    // validation.
                    NeedCheck = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("NeedCheck")), "", Node.getAttribute("NeedCheck")));

                    if (fchrVIPPointAdjustID == "")
                    {
                        if (NeedCheck == "1")
                        {
                            // Detail rows live under /Data/Data, separate from the head row.
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("/Data/Data");
                            // -- 1.区分了新增人工调增和人工调减两种属性积分调整业务
                            // -- 2.业务的执行以 @fintAdjustType 为准 ('0' then 1 when '1' then -1)
                            strSQL = "declare @CardsCodeString varchar(8000)";
                            strSQL = strSQL + "\r\ndeclare @AdjustType int";
                            // The adjustment type is folded into a sign: '0' becomes 1, '1'
                            // becomes -1 and any other value 0. An unknown type therefore makes
                            // every row's expected change zero in the SQL checks.
                            strSQL = strSQL + "\r\nset @AdjustType = case '" + Microsoft.VisualBasic.Strings.Replace(fintAdjustType, "'", "''") + "' when '0' then 1 when '1' then -1 else 0 end;";
                            // The table variable holds one row per detail Row from the XML.
                            // fintOrderInXML is the position used in error messages;
                            // fintRowNO_sort is the row number the client sent.
                            strSQL = strSQL + "\r\ndeclare @TblVipPointAdjustInfo table(fintOrderInXML int, fintRowNO_sort int, fchrVIPConsumerID uniqueIdentifier, fintAdjustPoint int, fintAdjustPointBefore int, fintAdjustPointAfter int);";
                            // rowOrder is 1-based so the messages name rows the way a user counts
                            // them: the third Row element is reported as row 3.
                            int rowOrder = 1;  // -- xml加载节点的顺序
                            foreach (MSXML2.IXMLDOMNode rowNode in Node.getElementsByTagName("Row"))
                            {
                                // --行号、客户ID取值
                                MSXML2.IXMLDOMElement rowElement = (MSXML2.IXMLDOMElement)rowNode;
                                object zzzzz = rowElement;
                                x = "fintRowNO_sort";
                                y = Comm.getNodeValue(ref zzzzz, ref x);
                                rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                string fintRowNO_sort = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                                zzzzz = rowElement;
                                x = "fchrVIPConsumerID";
                                y = Comm.getNodeValue(ref zzzzz, ref x);
                                rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                string fchrVIPConsumerID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                                //--数字取值（调整积分＼积分调整前＼积分调整后）
                                zzzzz = rowElement;
                                x = "fintAdjustPoint";
                                y = Comm.getNodeValue(ref zzzzz, ref x);
                                rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                // Conversions.ToInteger throws on a blank or non-numeric value,
                                // which sends the whole call to the catch block instead of
                                // producing a validation message.
                                int fintAdjustPoint = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(y);
                                zzzzz = rowElement;
                                x = "fintAdjustPointBefore";
                                y = Comm.getNodeValue(ref zzzzz, ref x);
                                rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                int fintAdjustPointBefore = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(y);
                                zzzzz = rowElement;
                                x = "fintAdjustPointAfter";
                                y = Comm.getNodeValue(ref zzzzz, ref x);
                                rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                int fintAdjustPointAfter = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(y);
                                // The expected after-value is recomputed from the before-value and
                                // the signed adjustment; here any type other than "0" counts as a
                                // decrease. Example: before 100, adjustment 30, type "1" gives 100
                                // - 30 = 70.
                                int vTemp = fintAdjustPointBefore + (fintAdjustType == "0" ? 1 : -1) * fintAdjustPoint;
                                // When the client's after-value disagrees, the XML field is
                                // overwritten with the computed value, so the document passed to
                                // Save carries that number. The local variable, and so the row
                                // inserted below, keeps the client's value.
                                if (fintAdjustPointAfter != vTemp)
                                {
                                    zzzzz = rowElement;
                                    x = "fintAdjustPointAfter";
                                    object _value = vTemp.ToString();
                                    Comm.setXMLNodeValue(ref zzzzz, ref x, ref _value);
                                    rowElement = (MSXML2.IXMLDOMElement)zzzzz;
                                }
                                // Every value is written as a quoted literal and converted by SQL
                                // Server to the column type. A consumer ID that is not a valid
                                // uniqueidentifier makes the whole batch fail with a conversion
                                // error, which surfaces as an exception.
                                strSQL = strSQL + "\r\ninsert into @TblVipPointAdjustInfo values('" + rowOrder + "','" + Microsoft.VisualBasic.Strings.Replace(fintRowNO_sort, "'", "''") + "','" + Microsoft.VisualBasic.Strings.Replace(fchrVIPConsumerID, "'", "''") + "','" + fintAdjustPoint + "','" + fintAdjustPointBefore
                                    + "','" + fintAdjustPointAfter + "')";
                                rowOrder = rowOrder + 1;
                            }
                            // The report variable must start as '' rather than NULL, since
                            // concatenating onto NULL would leave the whole report NULL.
                            strSQL = strSQL + "\r\nset @CardsCodeString = '';";
                            // SELECT @var = @var + ... over a result set appends each row's text
                            // in turn, building one string for the whole document. Rows whose
                            // checks are all empty add nothing; a failing row adds text such as
                            // "第2行数据存在问题：当前积分余额[50]！".
                            strSQL = strSQL + "\r\nselect @CardsCodeString = @CardsCodeString + (case when fchrCheckVipCsum + fchrCheckPointBefore + fchrCheckAdjustPoint = '' then '' else ('第'+cast(fintOrderInXML as varchar(12))+'行数据存在问题：' + fchrCheckVipCsum + fchrCheckPointBefore + fchrCheckAdjustPoint) end) ";
                            strSQL = strSQL + "\r\n-- ,fintOrderInXML,fintRowNO_sort,fchrVIPConsumerID,fintAdjustPoint,fintAdjustPointBefore,fintAdjustPointAfter,fintPoint ";
                            strSQL = strSQL + "\r\nfrom ";
                            strSQL = strSQL + "\r\n(select";
                            // A member ID with no VIPConsumer row leaves the consumer code NULL
                            // through the LEFT JOIN and produces a "does not exist" message naming
                            // the ID.
                            strSQL = strSQL + "\r\n case when C.fnarconsumercode is null then 'ID为{'+cast(T.fchrVIPConsumerID as varchar(40))+'}的客户不存在！　' else '' end as fchrCheckVipCsum,";
                            // The before-value the client showed must equal the current balance,
                            // taken as 0 when the member has no point records. Otherwise the
                            // message states the actual balance, catching balances that changed
                            // since the form was filled.
                            strSQL = strSQL + "\r\n case when isnull(G.fintPoint,0)=T.fintAdjustPointBefore then '' else '当前积分余额['+cast(isnull(G.fintPoint,0) as varchar(12))+']！　' end as fchrCheckPointBefore,";
                            // Only a decrease can overdraw. For example, a balance of 20 and a
                            // decrease of 30 gives the message that the adjustment [30] exceeds
                            // the balance [20].
                            strSQL = strSQL + "\r\n case when @AdjustType=-1 and isnull(G.fintPoint,0)<T.fintAdjustPoint then '本次调整积分['+cast(isnull(T.fintAdjustPoint,0) as varchar(12))+'] 大于 当前积分余额['+cast(isnull(G.fintPoint,0) as varchar(12))+']！　' else '' end as fchrCheckAdjustPoint,";
                            strSQL = strSQL + "\r\n case when T.fintAdjustPointBefore + @AdjustType * T.fintAdjustPoint = T.fintAdjustPointAfter";
                            strSQL = strSQL + "\r\n      then ''";
                            strSQL = strSQL + "\r\n      else '调整前积分[' + Cast(IsNull(T.fintAdjustPointBefore,0) as varchar(12)) + (case when @AdjustType=-1 then ']－本次调整积分[' else ']＋本次调整积分[' end) + cast(isnull(T.fintAdjustPoint,0) as varchar(12)) + '] 不等于 调整后积分[' + cast(isnull(T.fintAdjustPointAfter,0) as varchar(12)) + ']！　'";
                            strSQL = strSQL + "\r\n      end as fchrCheckPointAfter,";
                            strSQL = strSQL + "\r\n C.fnarconsumercode, C.fnarconsumername, T.*, isnull(G.fintPoint,0) as fintPoint from ";
                            strSQL = strSQL + "\r\n@TblVipPointAdjustInfo T left join ";
                            // The inner sum is restricted to members present in the table
                            // variable, so balances are only computed for the members on this
                            // document.
                            strSQL = strSQL + "\r\n(select R.fchrvipconsumerid, sum(R.fintPoint) as fintPoint from vipPointRecord R WITH(NOLOCK) INNER JOIN @TblVipPointAdjustInfo M ON M.fchrvipconsumerid = R.fchrvipconsumerid group by R.fchrvipconsumerid";
                            strSQL = strSQL + "\r\n) G on G.fchrvipconsumerid = T.fchrVIPConsumerID LEFT JOIN ";
                            // Ordering by fintOrderInXML makes the appended messages follow the
                            // order of rows in the XML.
                            strSQL = strSQL + "\r\nVIPConsumer C WITH(NOLOCK) on C.fchrVIPConsumerID = T.fchrVIPConsumerID) A order by fintOrderInXML;";
                            // A variable-assigning SELECT returns no rows to the client, so this
                            // final SELECT is the batch's only result set and GetTable receives
                            // exactly one row.
                            strSQL = strSQL + "\r\nselect @CardsCodeString as fchrCheckReport;";
                            objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                            // An empty report means every row passed. Otherwise the full text
                            // becomes ErrDesc and blocks code generation and saving.
                            string strErrRpt = objDT.Rows[0]["fchrCheckReport"].ToString();
                            if (strErrRpt != "")
                            {
                                ErrDesc = strErrRpt;
                            }
                        }
                        // The code is taken only after validation passes, so a rejected document
                        // does not consume a number.
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("/Data/Head/Row/fchrVIPPointAdjustCode");
                            fchrVIPPointAdjustCode = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVIPPointAdjustCode(Cnn, ReceiptType, ref outXml, ref ErrDesc));
                            Node.setAttribute("Value", fchrVIPPointAdjustCode);
                        }
                    }
                    else
                    {
                        //更新时指定为唯一的更新行
                        strSQL = "select 1 from VIPPointAdjust with(nolock) where fbitAudit=1 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                        // Update path: the same audited check as SaveVIPPointAdjust_NoCheck makes,
                        // before any Save call.
                        objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                        if (objDT.Rows.Count > 0)
                        {
                            ErrDesc = "单据已审核过，不能修改！";
                        }
                    }

                    if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        object l = obj;
                        string n = "Save";
                        vArg = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                        bArg = new bool[] { true, false, true, true };
                        Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(l, null, n, vArg, null, null, bArg, true);
                        if (bArg[0])
                        {
                            UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(vArg[0], typeof(string));
                        }
                        if (bArg[2])
                        {
                            outXml = vArg[2];
                        }
                        if (bArg[3])
                        {
                            ErrDesc = vArg[3];
                        }
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml));
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("/Data/Head/Row/fchrVIPPointAdjustID");
                            // The ID from outXml is kept in its own variable so it can be compared
                            // with the ID that was sent in.
                            fchrVIPPointAdjustIDOut = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));

                            // Both comparisons use the non-short-circuit &. The test fails only
                            // for an update whose returned ID differs, compared case-sensitively:
                            // sent "ABC" and returned "abc" is reported as a mismatch. For a new
                            // document the sent ID is "", so any returned ID is accepted.
                            if (!(fchrVIPPointAdjustID == "") & !(fchrVIPPointAdjustID == fchrVIPPointAdjustIDOut))
                            {
                                ErrDesc = "修改保存失败！调整单ID[fchrVIPPointAdjustID]的返回值与传入值不一致！";
                            }
                            else
                            {
                                if (fchrVIPPointAdjustIDOut != "")
                                {
                                    //存储过程成功后，更新非审核态的积分账的审核日期字段，用于检测单据的审核一致性
                                    strSQL = "update VIPPointAdjust set fdtmAuditing=null where isnull(fbitAudit,0) =0 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustIDOut);
                                    objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                                }
                            }
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                obj = null;

                // Any message, including the validation report, is raised through RaiseError after
                // the abort vote.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    string thisMethodName = "SaveVIPPointAdjust Function";
                    UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;
                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                string errSource = myUnhandledError;
                string thisMethodName = "SaveVIPPointAdjust Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        //增加单据的数据库端检查功能，检测单据是否存在业务问题
        public object CheckSQL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Runs the usual login, connection and voting steps around one statement sent through
            // ExecuteNonQuery; the count it returns goes into i. The loaded document is not used
            // to build the statement text. Any exception ends in the catch block, which stores the
            // Err description in ErrDesc, raises it and votes abort.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object mobject;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node;

                string strSQL;
                int i;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object[] vArg = new object[] { UserInfo, "", "", ErrDesc };
                bool[] bArg = new bool[] { true, false, false, true };
                object obResult = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", vArg, null, null, bArg);
                if (bArg[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(vArg[0], typeof(string));
                }
                if (bArg[3])
                {
                    ErrDesc = vArg[3];
                }
                Conn = obResult;
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    strSQL = "select 1 from VIPPointAdjust with (nolock) where fbitAudit=1 and fchrVIPPointAdjustID=";
                    // For a SELECT statement, the count that ADO.NET's ExecuteNonQuery returns is
                    // -1, not the number of rows read.
                    i = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                mobject = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    string thisMethodName = "CheckSQL Function";
                    UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                mobject = null;
                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;

                string errSource = myUnhandledError;
                string thisMethodName = "CheckSQL Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        //8.2 改造为xml传入根节点属性直接审核
        public object AuditVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Audits one point adjustment document named by the fchrVIPPointAdjustID attribute of
            // the inXML root. An already audited document is refused. Otherwise the header is
            // marked audited with the operator name from UserInfo, and the document's
            // VIPPointRecord ledger rows are replaced with signed entries from its detail lines.
            // The stored procedure s_U8RM_VIPValidDate then runs for the batch just written. The
            // vote at the end follows ErrDesc like the save methods.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;
                object mobject;
                MSXML2.IXMLDOMElement Node = null;
                string fchrVIPPointAdjustID;
                string strSQL;
                string AuditOP;
                System.Data.DataTable objDT;
                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = Doc.documentElement;
                    fchrVIPPointAdjustID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("fchrVIPPointAdjustID"));
                    string attrName = "name";
                    // UserInfo is itself an XML string; its name attribute supplies the operator
                    // recorded as fchrAuditOperater.
                    AuditOP = Convert.ToString(Comm.xm_getAttribute(UserInfo, ref attrName));
                    strSQL = "select 1 from VIPPointAdjust with (nolock) where fbitAudit=1 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                    objDT = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                    if (objDT.Rows.Count > 0)
                    {
                        ErrDesc = "单据已审核过!";
                    }
                    else
                    {
                        // fdtmAuditing and fchrTimeStamp both take the server clock, so the audit
                        // time does not depend on the client machine.
                        strSQL = "update VIPPointAdjust set fbitAudit=1,fdtmAuditing=getdate(),fchrTimeStamp=getDate(),fchrAuditOperater=" + Comm.FormatField(ref AuditOP) + " where fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        // This document's existing ledger rows are deleted first, so auditing
                        // leaves exactly one ledger row per detail line with no duplicates from an
                        // earlier write.
                        strSQL = "delete from VIPPointRecord where fchrMainID=" + Comm.FormatField(ref fchrVIPPointAdjustID) + "\r\n";
                        strSQL = strSQL + " declare @fchrRandNo varchar(50) declare @fdtmDate datetime \r\n";
                        // One random batch number and one timestamp are computed per call and
                        // stamped on every inserted row. The same number is then handed to the
                        // stored procedure, tying it to exactly these rows.
                        strSQL = strSQL + " select @fchrRandNo=round(10000000*rand(),0) select @fdtmDate=getdate() \r\n";
                        strSQL = strSQL + " declare @receitType varchar(50) \r\n";
                        strSQL = strSQL + " select  @receitType=fchrReceiptType from VIPPointAdjust with (nolock) where fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID) + "\r\n";
                        strSQL = strSQL + " INSERT INTO dbo.VIPPointRecord (fchrRandNo,fchrVIPPointRecordID,fchrVIPConsumerID,fchrID,fchrMainID,fchrCode, fchrName, fintPoint,fdtmLastModifyTime,fchrSource,fchrDesc)" + "\r\n";
                        // Points are signed by the header's adjustment type: 0 keeps the value, 1
                        // negates it and anything else writes 0, so a 50-point line on a type 1
                        // document becomes -50. Receipt type 'VI' gets name and description '积分期初'
                        // and source 'VIPPointAdjustInit'. Other types use the document name and
                        // 'VIPPointAdjustDetail'.
                        strSQL = strSQL + "select @fchrRandNo,newid(),VAD.fchrVIPConsumerID,VAD.fchrVIPPointAdjustDetailID,VA.fchrVIPPointAdjustID,VA.fchrVIPPointAdjustCode,Case when VA.fchrReceiptType='VI' then '积分期初' else VA.fchrVIPPointAdjustName end as fchrVIPPointAdjustName,VAD.fintAdjustPoint * (case when VA.fintAdjustType=0 then 1 when VA.fintAdjustType=1 then -1 else 0 end),VAD.fdtmDate,case when  VA.fchrReceiptType='VI' then 'VIPPointAdjustInit' else 'VIPPointAdjustDetail' end as fchrSource,Case when VA.fchrReceiptType='VI' then '积分期初' else VA.fchrVIPPointAdjustName end as fchrDesc" + "\r\n";
                        // The detail's own ID becomes fchrID and the header ID becomes fchrMainID,
                        // which is the key the delete at the start of this batch uses.
                        strSQL = strSQL + " from VIPPointAdjustDetail VAD with (nolock) inner join VIPPointAdjust VA with (nolock) on VAD.fchrVIPPointAdjustID=VA.fchrVIPPointAdjustID where VA.fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID) + "\r\n";
                        strSQL = strSQL + "exec dbo.s_U8RM_VIPValidDate @fchrRandNo \r\n";
                        // Everything from the ledger delete to the procedure call goes in one
                        // ExecuteNonQuery round trip. The header update before it is a separate
                        // call on the same connection.
                        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                Node = null;
                Doc = null;
                obj = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);

                Cnn = null;
                Doc = null;
                obj = null;

                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;

                string errSource = myUnhandledError;
                // The method label carries the error text, so RaiseError receives the message as
                // part of the label.
                string thisMethodName = "AuditVIPPointAdjust Function:" + ErrDesc.ToString();
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);

                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }


        /// <summary>
        /// Saves a member promotion document. A new one, with an empty fchrVIPPromotionID, gets a
        /// code from GetVIPPromotionCode before Save. After a successful save, every member listed
        /// in the promotion's detail moves to its fchrVIPCardClassIDAfter class. The fbitLast flag
        /// across all detail rows of those members is then reset so only this promotion's rows are
        /// marked as the latest.
        /// </summary>
        public object SaveVIPPromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node = null;
                MSXML2.IXMLDOMElement NewNode;
                string VIPPromotionID;
                string VIPPromotionCode;
                string strSQL;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object mobject = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                    object z = Node;
                    object x = "fchrVIPPromotionID";
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    VIPPromotionID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    if (VIPPromotionID == "")
                    {
                        NewNode = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPromotionCode");
                        VIPPromotionCode = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVIPPromotionCode(Cnn, "", ref outXml, ref ErrDesc));
                        NewNode.setAttribute("Value", VIPPromotionCode);
                    }

                    // This emptiness test calls ErrDesc.ToString() before comparing, where the
                    // other tests compare the object directly.
                    if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(ErrDesc.ToString(), "", false) == 0)
                    {
                        object l = obj;
                        string n = "Save";
                        _args = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                        _nameArgsType = new bool[] { true, false, true, true };
                        Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(l, null, n, _args, null, null, _nameArgsType, true);
                        if (_nameArgsType[0])
                        {
                            UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                        }
                        if (_nameArgsType[2])
                        {
                            outXml = _args[2];
                        }
                        if (_nameArgsType[3])
                        {
                            ErrDesc = _args[3];
                        }

                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml));
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPPromotionID");
                            VIPPromotionID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));
                            //更新会员表级别获对应明细的应发条数
                            strSQL = "update VIPConsumer set fchrVIPCardClassID=b.fchrVIPCardClassIDAfter,fdtmLastModifyTime=getdate() from VIPConsumer a inner join VIPPromotionDetail b on a.fchrVIPConsumerID=b.fchrVIPConsumerID where b.fchrVIPPromotionID=" + Comm.FormatField(ref VIPPromotionID);
                            // For members on this promotion, its own rows get fbitLast=1 and their
                            // rows from other promotions get 0. A member with rows in P1 and P2
                            // ends with P2=1 and P1=0 when P2 is saved.
                            strSQL = strSQL + "\r\nupdate VIPPromotionDetail set fbitLast=(case when fchrVIPPromotionID=" + Comm.FormatField(ref VIPPromotionID) + " then 1 else 0 end) where fchrvipconsumerid in (select fchrvipconsumerid from VIPPromotionDetail where fchrVIPPromotionID=" + Comm.FormatField(ref VIPPromotionID) + ")";
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                obj = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;
                ErrDesc = Microsoft.VisualBasic.Information.Err().Description;

                string errSource = myUnhandledError;
                string thisMethodName = "SaveVIPPromotion Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        /// <summary>
        /// Refreshes one member's card summary in CardsNOForVipConsumer: the number of cards and
        /// their codes joined by commas in code order. Cards A02 and A01, for example, give count 2
        /// and "A01,A02". A member with no cards loses its summary row. The member's
        /// fdtmLastModifyTime is stamped in the same batch; the method returns null.
        /// </summary>
        private object UpdateVipCardsNOStringByVipConsumerID(string strVipConsumerID, ref SqlConnection Cnn)
        {
            strVipConsumerID = Microsoft.VisualBasic.Strings.Replace(strVipConsumerID, "'", "''");
            // Ordering by card code keeps the joined list the same for the same set of cards,
            // whatever order they were added in.
            string strSQL = "select fnarVIPCardCode from VIPCards with(nolock) where fchrvipconsumerid = '"+strVipConsumerID+"' order by fnarVIPCardCode";
            System.Data.DataTable objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
            // strSQL is reused: the summary statements below are appended to this update so that
            // all of them run in one ExecuteNonQuery call.
            strSQL = "update VipConsumer set fdtmLastModifyTime = getDate() where fchrvipconsumerid = '" + strVipConsumerID+"' \r\n";
            object GetVipCardsNOStringByVipConsumerID = null;
            if (objRs.Rows.Count > 0)
            {
                string strVipCards = "";
                int i = 0;
                {
                    int _to = objRs.Rows.Count - 1;
                    for (i = 0; i <= _to; i++)
                    {
                        strVipCards = strVipCards + objRs.Rows[i]["fnarVIPCardCode"].ToString() + ",";
                    }
                }
                if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(strVipCards, "", false) != 0)
                {
                    // Left with Len-1 drops the trailing comma added after the last code.
                    strVipCards = Microsoft.VisualBasic.Strings.Left(strVipCards, Microsoft.VisualBasic.Strings.Len(strVipCards) - 1);
                    // The IF NOT EXISTS / ELSE pair acts as an upsert, so the method works whether
                    // or not a summary row already exists.
                    strSQL = strSQL + "if not exists(select fchrVipConsumerID from CardsNOForVipConsumer with(nolock) where fchrVipConsumerID='" + strVipConsumerID+"') \r\n";
                    strSQL=strSQL+"insert into CardsNOForVipConsumer \r\n";
                    strSQL = strSQL + "values('"+strVipConsumerID+"',"+Microsoft.VisualBasic.CompilerServices.Conversions.ToString(objRs.Rows.Count)+",'"+strVipCards+"') \r\n";
                    strSQL=strSQL+"else \r\n";
                    strSQL = strSQL + "update CardsNOForVipConsumer set fintVipCardsNum="+Microsoft.VisualBasic.CompilerServices.Conversions.ToString(objRs.Rows.Count)+", fchrVipCards='"+strVipCards+"' where fchrVipConsumerID='"+strVipConsumerID+"' \r\n";
                }
            }
            else
            {
                strSQL = strSQL + "delete from CardsNOForVipConsumer where fchrVipConsumerID='" + strVipConsumerID + "' \r\n";
            }
            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
            return GetVipCardsNOStringByVipConsumerID;
        }

        /// <summary>
        /// Batch form of the card summary refresh for a comma-separated list of member IDs. Quotes
        /// are doubled once for the whole string before splitting. One UPDATE stamps every member's
        /// fdtmLastModifyTime through an IN list, and each member adds an upsert or a delete.
        /// Everything runs in one ExecuteNonQuery call; an empty input does nothing and returns
        /// null.
        /// </summary>
        private object UpdateVipCardsNOStringByVipConsumersIDs(string strVipConsumersIDs, ref SqlConnection Cnn)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(strVipConsumersIDs, "", false) != 0)
            {
                strVipConsumersIDs = Microsoft.VisualBasic.Strings.Replace(strVipConsumersIDs, "'", "''");
                // Split with count -1 keeps every piece, so "a,,b" or a trailing comma yields an
                // empty ID. That ID finds no cards and appends a delete for the empty key.
                object[] arrayIDs = Microsoft.VisualBasic.Strings.Split(strVipConsumersIDs, ",", -1, Microsoft.VisualBasic.CompareMethod.Binary);
                // Replacing each comma with ',' turns the list into quoted IN items: "a,b" becomes
                // ('a','b').
                string strSQL = "update VipConsumer set fdtmLastModifyTime = getDate() where fchrvipconsumerid in ('" + Microsoft.VisualBasic.Strings.Replace(strVipConsumersIDs, ",", "','", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "') \r\n";
                foreach (object oPK in arrayIDs)
                {
                    string strPK = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(oPK);
                    string strSQLQ = "select fnarVIPCardCode from VIPCards with(nolock) where fchrvipconsumerid = '"+strPK+"' order by fnarVIPCardCode";
                    // All per-member queries run before anything is written, so the card counts
                    // reflect the state at the time of the call.
                    System.Data.DataTable objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQLQ);
                    if (objRs.Rows.Count > 0)
                    {
                        string strVipCards = "";
                        int i = 0;
                        {
                            int _to = objRs.Rows.Count - 1;
                            for (i = 0; i <= _to; i++)
                            {
                                strVipCards = strVipCards + objRs.Rows[i]["fnarVIPCardCode"].ToString() + ",";
                            }
                        }
                        if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(strVipCards, "", false) != 0)
                        {
                            strVipCards = Microsoft.VisualBasic.Strings.Left(strVipCards, Microsoft.VisualBasic.Strings.Len(strVipCards) - 1);
                            strSQL = strSQL + "if not exists(select fchrVipConsumerID from CardsNOForVipConsumer with(nolock) where fchrVipConsumerID='" + strPK+"') \r\n";
                            strSQL=strSQL+"insert into CardsNOForVipConsumer \r\n";
                            strSQL = strSQL + "values('"+strPK+"',"+Microsoft.VisualBasic.CompilerServices.Conversions.ToString(objRs.Rows.Count)+",'"+strVipCards+"') \r\n";
                            strSQL=strSQL+"else \r\n";
                            strSQL = strSQL + "update CardsNOForVipConsumer set fintVipCardsNum=" +Microsoft.VisualBasic.CompilerServices.Conversions.ToString(objRs.Rows.Count)+ ", fchrVipCards='"+strVipCards+"' where fchrVipConsumerID='"+strPK+"' \r\n";
                        }
                    }
                    else
                    {
                        strSQL = strSQL + "delete from CardsNOForVipConsumer where fchrVipConsumerID='" + strPK + "' \r\n";
                    }
                }
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
            }
            return null;
        }
        /// <summary>
        /// Deletes a member, its card summary row and its user-defined values in one command.
        /// StrWhere, when non-blank, is appended after the last statement, so its AND condition
        /// narrows only the vipconsumerUserDef delete. Success votes SetComplete and returns true.
        /// A provider error or exception sets strErr, votes SetAbort and returns false, so calling
        /// this helper decides the enclosing transaction's vote.
        /// </summary>
        private bool DeleteRecord_VipConsumer(ADODB.Connection Conn, string ID, string StrWhere, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            try
            {
                ID = Microsoft.VisualBasic.Strings.Replace(ID, "'", "''");
                string strSQL = "DELETE FROM vipconsumer WHERE fchrvipconsumerid='" + ID + "' ";
                strSQL = strSQL + "\r\nDELETE FROM CardsNOForVipConsumer WHERE fchrVipConsumerID='" + ID + "' ";
                //增加删除会员自定义项的信息
                strSQL = strSQL + "\r\nDELETE FROM vipconsumerUserDef WHERE fchrVIPConsumerID='" + ID + "' ";
                if (Microsoft.VisualBasic.Strings.Trim(StrWhere) != "")
                {
                    strSQL = strSQL + " AND " + StrWhere;
                }
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                // The three statements run as one batch through a single Execute, so a failure in
                // any of them shows up in Conn.Errors or as an exception.
                Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：删除会员记录失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else
                {
                    Cmd = null;
                    functionReturnValue = true;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：删除会员记录失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：删除会员记录失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Deletes a promotion rule named by the fchrVIPPromotionRuleID attribute of the inXML
        /// root. The rule is kept if any VIPPromotion still refers to it; otherwise its detail rows
        /// and then its header are deleted in one batch. A document that fails to parse is reported
        /// as a parameter error and nothing is deleted.
        /// </summary>
        public object DeleteVIPPromotionRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            try
            {
                object MyUserInfo;
                object Conn;
                MSXML2.IXMLDOMElement Node;
                string VIPPromotionRuleID;
                string strSQL;
                System.Data.DataTable objRs;
                object obj;
                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                // This empty connection is replaced by the one GetConnection returns below.
                Cnn = new SqlConnection();

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                // loadXML returns false on a parse error instead of throwing, which is why its
                // result is tested here.
                if (!(Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML))))
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    Node = Doc.documentElement;
                    // The ID is quote-doubled once here and used as-is in every later statement.
                    VIPPromotionRuleID = Microsoft.VisualBasic.Strings.Replace(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("fchrVIPPromotionRuleID")), "'", "''");

                    //检验是否已被晋级单引用
                    strSQL = "select 1 from VIPPromotion with (nolock) where fchrVIPPromotionRuleID='" + VIPPromotionRuleID + "'  ";
                    objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                    if (objRs.Rows.Count > 0)
                    {
                        ErrDesc = "晋级规则已经被引用,不能删除！";
                    }
                    else
                    {
                        //删除明细加主表
                        strSQL = "DELETE FROM VIPPromotionRuleDetail WHERE fchrVIPPromotionRuleID='" + VIPPromotionRuleID + "'  ";
                        // Details are removed before the header. The two statements are separated
                        // only by spaces, which T-SQL accepts as two statements in one batch.
                        strSQL = strSQL + "DELETE FROM VIPPromotionRule WHERE fchrVIPPromotionRuleID='" + VIPPromotionRuleID + "'";
                        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                    }
                }
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Doc = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                string errSource = myUnhandledError;
                string thisMethodName = "DeleteVIPPromotionRule Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }
        /// <summary>
        /// Deletes a point adjustment document named by the fchrVIPPointAdjustID attribute of the
        /// inXML root. Audited documents are refused; otherwise detail lines and then the header
        /// are deleted in one batch, and the vote follows ErrDesc.
        /// </summary>
        public object DeleteVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            SqlConnection Cnn;
            object MyUserInfo;
            System.Data.DataTable objRs;
            object obj;
            MSXML2.IXMLDOMElement Node;
            try
            {
                object Conn;
                MSXML2.DOMDocument Doc;
                string fchrVIPPointAdjustID;
                string strSQL;
                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                Cnn = new SqlConnection();

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                Node = Doc.documentElement;
                string attrName = "fchrVIPPointAdjustID";
                // The ID is read with Comm.xm_getAttribute from the raw inXML string, not from
                // Node.
                fchrVIPPointAdjustID = Convert.ToString(Comm.xm_getAttribute(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML), ref attrName));

                //检验单据是否已审核
                strSQL = "select top 1 1 from VIPPointAdjust with (nolock) where fbitAudit=1 and fchrVIPPointAdjustID=" + Comm.FormatField(ref fchrVIPPointAdjustID);
                objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                if (objRs.Rows.Count > 0)
                {
                    ErrDesc = "单据已审核,不能删除！";
                }
                else
                {
                    //删除明细加主表
                    strSQL = "DELETE FROM VIPPointAdjustDetail WHERE fchrVIPPointAdjustID='" + Microsoft.VisualBasic.Strings.Replace(fchrVIPPointAdjustID, "'", "''") + "'  ";
                    strSQL = strSQL + "DELETE FROM VIPPointAdjust WHERE fchrVIPPointAdjustID='" + Microsoft.VisualBasic.Strings.Replace(fchrVIPPointAdjustID, "'", "''") + "'";
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                }
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                MyUserInfo = null;
                objRs = null;
                obj = null;
                Node = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                MyUserInfo = null;
                objRs = null;
                obj = null;
                Node = null;
                string errSource = myUnhandledError;
                string thisMethodName = "DeleteVIPPointAdjust Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }
        /// <summary>
        /// Reports whether a card has been exported: true when its fbitexport field compares equal
        /// to True, false otherwise. A missing card or a provider error also returns false, with
        /// strErr set, so false alone does not mean "not exported". Success votes SetComplete and
        /// failure votes SetAbort.
        /// </summary>
        private bool HasBeenExported_VipCard(ADODB.Connection Conn, string ID, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            ADODB.Recordset Rs;
            try
            {
                ID = Microsoft.VisualBasic.Strings.Replace(ID, "'", "''");
                Rs = new ADODB.RecordsetClass();
                string strSQL = "SELECT fbitexport FROM vipcards WITH(NOLOCK) WHERE fchrvipcardsid='" + ID + "'";
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：判断会员卡是否已经下发失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else if (Rs.EOF)
                {
                    strErr = "该会员卡已不存在！它可能已经被其他用户删除。";
                }
                else
                {
                    if (Operators.ConditionalCompareObjectEqual(Rs.Fields[0].Value, true, false))
                    {
                        functionReturnValue = true;
                    }
                    else
                    {
                        functionReturnValue = false;
                    }
                    Cmd = null;
                    Rs = null;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                Rs = null;
                //返回False
                functionReturnValue = false;
                // strErr is typed object here, so it is converted to text before the blank test. A
                // message set in a branch above is kept.
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(strErr)) == "")
                {
                    strErr = "内部错误：判断会员卡是否已经下发失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                Rs = null;
                //返回False
                functionReturnValue = false;
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(strErr)) == "")
                {
                    strErr = "内部错误：判断会员卡是否已经下发失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Deletes one card by fchrvipcardsid, optionally narrowed by extra SQL in StrWhere joined
        /// with AND. It returns true and votes SetComplete on success, and false with strErr set
        /// and SetAbort otherwise.
        /// </summary>
        private bool DeleteRecord_VipCard(ADODB.Connection Conn, string ID, string StrWhere, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            try
            {
                string strSQL = "DELETE FROM vipcards WHERE fchrvipcardsid='" + Microsoft.VisualBasic.Strings.Replace(ID, "'", "''") + "'";
                if (Microsoft.VisualBasic.Strings.Trim(StrWhere) != "")
                {
                    strSQL = strSQL + " AND " + StrWhere;
                }
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：删除会员卡记录失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else
                {
                    Cmd = null;
                    functionReturnValue = true;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：删除会员卡记录失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：删除会员卡记录失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Disables or re-enables cards in one UPDATE. IDs is placed unquoted inside IN (...), so
        /// it must already be a quoted, comma-separated list such as 'a','b'. UseFlag 0 stamps
        /// fdtmnouseddate with today's date as yyyy-mm-dd, but only on cards without one, so an
        /// existing disable date is kept. Any other UseFlag clears the date to '' on cards that
        /// have one. fdtmLastModifyTime is stamped on the changed rows.
        /// </summary>
        private bool UpdateUseFlag_VipCard(ADODB.Connection Conn, string IDs, short UseFlag, string StrWhere, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            try
            {
                string strSQL;
                if (UseFlag == 0)
                {
                    // Style 121 renders yyyy-mm-dd hh:mi:ss.mmm; keeping the first 10 characters
                    // leaves just the date.
                    strSQL = "UPDATE vipcards SET fdtmnouseddate=convert(varchar(10),GETDATE(),121), fdtmLastModifyTime=getdate() WHERE fchrvipcardsid in (" + IDs + ") AND (fdtmnouseddate='' or fdtmnouseddate is null )";
                }
                else
                {
                    // Rows whose fdtmnouseddate is NULL do not satisfy <> '' and are left
                    // untouched.
                    strSQL = "UPDATE vipcards SET fdtmnouseddate='', fdtmLastModifyTime=getdate() WHERE fchrvipcardsid in (" + IDs + ") AND fdtmnouseddate<>''";
                }
                if (Microsoft.VisualBasic.Strings.Trim(StrWhere) != "")
                {
                    strSQL = strSQL + " AND " + StrWhere;
                }
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：设置会员卡启用／停用失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else
                {
                    Cmd = null;
                    functionReturnValue = true;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：设置会员卡启用／停用失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：设置会员卡启用／停用失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Extends cards to a new end date. DelayTo is quote-doubled into the SET, while IDs is
        /// used unquoted inside IN (...). When StoredCardAsVIPCard is "1", each card's linked
        /// StoredCard row also gets the new date as fdtmInvalidDate. That statement follows the
        /// card update in the same batch, so it reads the date just written.
        /// </summary>
        private bool UpdateEndDate_VipCard(ADODB.Connection Conn, string IDs, string DelayTo, string StoredCardAsVIPCard, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            try
            {
                string strSQL = "UPDATE vipcards SET fdtmendate='" + Microsoft.VisualBasic.Strings.Replace(DelayTo, "'", "''") + "', fdtmLastModifyTime=getdate() WHERE fchrvipcardsid in (" + IDs + ")";
                if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(StoredCardAsVIPCard, "1", false) == 0)
                {
                    // An empty card end date is turned into NULL on the stored card rather than
                    // copied as an empty string.
                    strSQL = strSQL + "; update StoredCard set fdtmInvalidDate = (case when k.fdtmendate='' then null else k.fdtmendate end) from vipcards k WITH(NOLOCK) where StoredCard.fchrStoredCardID = k.fchrStoredCardID and k.fchrvipcardsid in (" + IDs + ")";
                }

                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：设置会员卡延期失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else
                {
                    Cmd = null;
                    functionReturnValue = true;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：设置会员卡延期失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：设置会员卡延期失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Reads fdecminmoney from the viprule row with fintautoid=1 and returns it as text. When
        /// the row is missing or the query fails it returns "" with a message in strErr. It votes
        /// SetComplete on success and SetAbort on failure.
        /// </summary>
        private string GetDefaultRule(ADODB.Connection Conn, ref object strErr)
        {
            ADODB.Command Cmd;
            ADODB.Recordset Rs;
            try
            {
                Rs = new ADODB.RecordsetClass();
                string strSQL = "SELECT fdecminmoney FROM viprule WITH (NOLOCK) WHERE fintautoid=1";
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：获得系统预置的会员积分规则金额下限失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else if (Rs.EOF)
                {
                    strErr = "系统预置的会员积分规则已不存在！请与系统管理员联系。";
                }
                else
                {
                    string strResult = Convert.ToString(Rs.Fields[0].Value);
                    Cmd = null;
                    Rs = null;
                    SetComplete();
                    return strResult;
                }
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(strErr)) == "")
                {
                    strErr = "内部错误：获得系统预置的会员积分规则金额下限失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(strErr)) == "")
                {
                    strErr = "内部错误：获得系统预置的会员积分规则金额下限失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                SetAbort();
                ProjectData.ClearProjectError();
            }
            // All failure paths end here with an empty result, so callers tell success from
            // failure through strErr.
            return "";
        }
        /// <summary>
        /// Writes a new fdecminmoney to the viprule row with fintautoid=1. MinMoney is spliced in
        /// without quotes as a numeric literal, so it must be a plain number such as 50.5. A value
        /// the server cannot parse makes the command fail, which sets strErr, votes SetAbort and
        /// returns false.
        /// </summary>
        private bool UpdateMinMoney_VipRule(ADODB.Connection Conn, string MinMoney, ref object strErr)
        {
            bool functionReturnValue;
            ADODB.Command Cmd;
            try
            {
                string strSQL = "UPDATE viprule SET fdecminmoney=" + MinMoney + " WHERE fintautoid=1";
                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Cmd.Execute(out RecordsAffected, ref Parameters, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：保存系统预置的会员积分规则金额下限失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else
                {
                    Cmd = null;
                    functionReturnValue = true;
                    SetComplete();
                    return functionReturnValue;
                }
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：保存系统预置的会员积分规则金额下限失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                functionReturnValue = false;
                strErr = "内部错误：保存系统预置的会员积分规则金额下限失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Saves a point-redemption activity in online mode. The vippointonline parameter must
        /// exist exactly once with value "1". The account and card class ID lists are then cleaned,
        /// and fintMode must be "1" with both dates present. A new document is numbered, saved
        /// through SaveC, and an update must keep its ID. Finally the record's fdtmLastModifyTime
        /// is stamped and dt_RM_MinusAccount runs with the record ID and store list in one batch.
        /// Any failure both votes abort and goes to RaiseError.
        /// </summary>
        public object SaveVipMinus_OL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node;

                string VipMinusID;
                string VipMinusIDOut;
                string VipMinusNo;
                string strFKStoreIDs;
                string fchrvipcardclassids;  // 传入的VipCardClassIDs参数
                string strSQL;
                System.Data.DataTable dt;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                dt = new System.Data.DataTable();
                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                //1 保存前的基本检查
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    // 取系统是否启用兑付活动在线模式的参数。
                    // 如果没有启用在线模式，不能建立该类型的兑付活动，也不能修改该类型的兑付活动
                    strSQL = "select fchrValue from U8DRP_EntData..sys_UserPara where fchrItem='vippointonline';";
                    // The parameter is read from a table in another database, named with
                    // database..table syntax, through the same connection.
                    dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                    // Zero rows and duplicate rows are both treated as a failure to read the
                    // parameter.
                    if (dt.Rows.Count != 1)
                    {
                        ErrDesc = "取系统参数[会员积分在线使用]失败！";
                    }
                    else if (Operators.ConditionalCompareObjectNotEqual(dt.Rows[0]["fchrValue"], "1", false))
                    {
                        ErrDesc = "启动参数[会员积分在线使用]的当前值为否，不能保存在线模式的积分兑付活动！";
                    }
                    else
                    {
                        Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));

                        //2 取前台传入的各参数
                        Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrAccountIDs");
                        strFKStoreIDs = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("Value"));
                        //删除大括号
                        strFKStoreIDs = strFKStoreIDs.Replace("{", "").Replace("}", "");
                        Node.setAttribute("Value", strFKStoreIDs);

                        Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPCardClassIDs");
                        fchrvipcardclassids = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("Value"));
                        //删除大括号
                        fchrvipcardclassids = fchrvipcardclassids.Replace("{", "").Replace("}", "");
                        Node.setAttribute("Value", fchrvipcardclassids);

                        // 2.1 检查参数值
                        Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fintMode");
                        // VipMinusNo briefly holds fintMode here; it is reused for the generated
                        // code further down.
                        VipMinusNo = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("Value"));
                        if (VipMinusNo != "1")
                        {
                            ErrDesc = "传入参数错误：fintMode值不等于1，不能保存在线模式的积分兑付活动！";
                        }
                        else
                        {
                            // 3 正式将前台不整齐的数据整齐化
                            Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                            object z = Node;
                            object x = "fchrvipminusrecordsid";
                            object y = Comm.getNodeValue(ref z, ref x);
                            Node = (MSXML2.IXMLDOMElement)z;
                            VipMinusID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                            object zz = Node;
                            x = "fdtmstartdate";
                            y = Comm.getNodeValue(ref zz, ref x);
                            Node = (MSXML2.IXMLDOMElement)zz;
                            string fdtmminusstartdate = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                            object zzz = Node;
                            x = "fdtmenddate";
                            y = Comm.getNodeValue(ref zzz, ref x);
                            Node = (MSXML2.IXMLDOMElement)zzz;
                            string fdtmminusenddate = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                            //检查
                            if (fdtmminusstartdate == "" | fdtmminusenddate == "")
                            {
                                ErrDesc = "开始日期和结束日期都不能为空";
                            }
                            else
                            {
                                //3.1 单据号检查
                                if (VipMinusID == "")
                                {
                                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrcode");
                                    VipMinusNo = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVipMinusNO(Cnn, "", ref outXml, ref ErrDesc));
                                    Node.setAttribute("Value", VipMinusNo);
                                }

                                object mobject = obj;
                                string mmethodName = "Save";
                                _args = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                                _nameArgsType = new bool[] { true, false, true, true };
                                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(mobject, null, mmethodName, _args, null, null, _nameArgsType, true);
                                if (_nameArgsType[0])
                                {
                                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                                }
                                if (_nameArgsType[2])
                                {
                                    outXml = _args[2];
                                }
                                if (_nameArgsType[3])
                                {
                                    ErrDesc = _args[3];
                                }
                                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                                {
                                    // An unparsable outXml is reported instead of reading the ID
                                    // from an empty document.
                                    if (!Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml)))
                                    {
                                        ErrDesc = "获取保存后的传出数据错误！";
                                    }
                                    else
                                    {
                                        Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                                        object zzzz = Node;
                                        x = "fchrvipminusrecordsid";
                                        y = Comm.getNodeValue(ref zzzz, ref x);
                                        Node = (MSXML2.IXMLDOMElement)zzzz;
                                        VipMinusIDOut = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                                        //不能修改主键值
                                        if (!(VipMinusID == "") & !(Microsoft.VisualBasic.Strings.UCase(VipMinusID) == Microsoft.VisualBasic.Strings.UCase(VipMinusIDOut)))
                                        {
                                            ErrDesc = "修改保存后传出的数据错误！ID已改变！";
                                        }
                                        else
                                        {
                                            //4 保存成功了再更新单据时间戳和会员时间戳，为了处理方便，建议先存储的单据头，再更新明细行
                                            //跟新最后修改时间
                                            strSQL = "UPDATE VIPMinusRecords SET fdtmLastModifyTime=getdate() WHERE fchrVIPMinusRecordsID='" + Microsoft.VisualBasic.Strings.Replace(VipMinusIDOut, "'", "''") + "';";
                                            // Quotes and brackets are removed from the store list
                                            // before it is passed as a string argument, so
                                            // "('A','B')" becomes "A,B". Only the record ID is
                                            // quote-doubled.
                                            strSQL = strSQL + "\r\nexec dt_RM_MinusAccount '" + Microsoft.VisualBasic.Strings.Replace(VipMinusIDOut, "'", "''") + "', '" + strFKStoreIDs.Replace("'", "").Replace("(", "").Replace(")", "") + "';";
                                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                Doc = null;
                obj = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    // The error text is appended to the method label passed to RaiseError.
                    string c = "SaveVipMinus_OL Function：" + ErrDesc.ToString();
                    UDRP_Helpers.RaiseError(ref errSource, ref c);
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;

                string errSource = myUnhandledError;
                string c = "SaveVipMinus_OL Function";
                UDRP_Helpers.RaiseError(ref errSource, ref c);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }
        /// <summary>
        /// Deletes an online-mode redemption activity named by the VipMinusID attribute of the
        /// inXML root, under the same vippointonline gate as SaveVipMinus_OL. Item rows,
        /// MinusAccount rows and the header are deleted in that order in one batch. An empty ID
        /// deletes nothing but still counts as success. Only the success path returns early with
        /// SetComplete; every other path falls through to the error handling below, which raises
        /// the error and votes SetAbort.
        /// </summary>
        public object DeleteVipMinus_OL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            object DeleteVipMinus_OL = null;
            string strErr = null;
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node;

                string VipMinusID;
                string strSQL;
                System.Data.DataTable dt;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                dt = new System.Data.DataTable();
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                // 取系统是否启用兑付活动在线模式的参数。
                // 如果没有启用在线模式，不能建立该类型的兑付活动，也不能修改该类型的兑付活动
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    strSQL = "select fchrValue from U8DRP_EntData..sys_UserPara where fchrItem='vippointonline';";
                    dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                    if (dt.Rows.Count != 1)
                    {
                        ErrDesc = "取系统参数[会员积分在线使用]失败！";
                    }
                    else if (Operators.ConditionalCompareObjectNotEqual(dt.Rows[0]["fchrValue"], "1", false))
                    {
                        ErrDesc = "启动参数[会员积分在线使用]的当前值为否，不能删除在线模式的积分兑付活动！";
                    }
                    else if (!(Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML))))
                    {
                        // Parameter problems go into strErr rather than ErrDesc; the fall-through
                        // code below copies strErr into ErrDesc.
                        strErr = "传入的参数错误！";
                    }
                    else
                    {
                        Node = Doc.documentElement;
                        if (Node == null)
                        {
                            strErr = "传入的参数错误，请确认信息！";
                        }
                        else
                        {
                            //要传入修改指定记录集的ID值。
                            VipMinusID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("VipMinusID"));
                            //删除单据，明细加主表
                            if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(VipMinusID, "", false) != 0)
                            {
                                strSQL = "DELETE FROM VIPMinusItem WHERE fchrvipminusrecordsid='" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "'; DELETE FROM MinusAccount WHERE fchrvipminusrecordsid='" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "'; DELETE FROM vipminusrecords WHERE fchrvipminusrecordsid='" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "';";
                                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                            }
                            SetComplete();
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                            Doc = null;
                            return DeleteVipMinus_OL;
                        }
                    }
                }

                Cnn = null;
                Doc = null;
                // ErrDesc is chosen in this order: strErr if set, else an existing ErrDesc, else
                // the Err description.
                if (Microsoft.VisualBasic.Strings.Trim(strErr) != "")
                {
                    ErrDesc = strErr;
                }
                else if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(ErrDesc)) == "")
                {
                    ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                }
                string errSource = myUnhandledError;
                string c = "DeleteVipMinus_OL Function";
                UDRP_Helpers.RaiseError(ref errSource, ref c);
                SetAbort();
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                }
                else
                {
                    ErrDesc = strErr;
                }
                string errSource = myUnhandledError;
                string c = "DeleteVipMinus_OL Function";
                UDRP_Helpers.RaiseError(ref errSource, ref c);
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return DeleteVipMinus_OL;
        }

        /// <summary>
        /// Saves a point-redemption activity in offline mode. After the store and card class ID
        /// lists are cleaned, each listed store is checked twice. No other exported or itemised
        /// activity for that store may end later than this one. No other activity for that store
        /// may overlap this one's date range. Only then is a new document numbered, saved through
        /// SaveC and stamped, and the first failing store ends the loop with a message naming it.
        /// </summary>
        public object SaveVipMinus(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node;

                string VipMinusID;
                string VipMinusNo;
                string strStoreDefineIDs;
                string fchrvipcardclassids;
                string strSQL;
                System.Data.DataTable dt;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                dt = new System.Data.DataTable();
                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;

                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);
                //1 保存前的基本检查
                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    bool bContinue = true;

                    //2 取前台传入的各参数
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrStoreDefineIDs");
                    strStoreDefineIDs = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("Value"));
                    //删除大括号
                    strStoreDefineIDs = strStoreDefineIDs.Replace("{", "").Replace("}", "");
                    Node.setAttribute("Value", strStoreDefineIDs);

                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrVIPCardClassIDs");
                    fchrvipcardclassids = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("Value"));
                    //删除大括号
                    fchrvipcardclassids = fchrvipcardclassids.Replace("{", "").Replace("}", "");
                    Node.setAttribute("Value", fchrvipcardclassids);

                    // 3 正式将前台不整齐的数据整齐化
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                    object z = Node;
                    object x = "fchrvipminusrecordsid";
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    VipMinusID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zz = Node;
                    x = "fdtmMinusEndDate";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    string fdtmminusenddate = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    // For an existing document, bContinue becomes false when this record is
                    // already exported or has detail rows and its stored end date is on or after
                    // the new one. In that case the per-store end-date check is skipped.
                    if (VipMinusID != "")
                    {
                        //检查是否打印后如果是，是否有新的兑付金额明细可以打印。
                        strSQL = "select 1 as fbitHas from VIPMinusRecords a with(nolock) where (fbitExport=1 or exists (select top 1 1 from VIPMinusRecordsDetail b with(nolock) where a.fchrVIPMinusRecordsid=b.fchrVIPMinusRecordsid)) and fdtmMinusEndDate>='" + Microsoft.VisualBasic.Strings.Replace(fdtmminusenddate, "'", "''") + "'";
                        strSQL = strSQL + " and fchrVIPMinusRecordsid='" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "'";
                        dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                        if (dt.Rows.Count > 0)
                        {
                            bContinue = false;
                        }
                    }

                    zz = Node;
                    x = "fdtmstartdate";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    string fdtmminusstartdate = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    zz = Node;
                    x = "fdtmenddate";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    string strToDate = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    if (fdtmminusstartdate == "" | strToDate == "")
                    {
                        ErrDesc = "开始日期和结束日期都不能为空";
                    }
                    else
                    {
                        zz = Node;
                        x = "fchrStoreDefineIDs";
                        y = Comm.getNodeValue(ref zz, ref x);
                        Node = (MSXML2.IXMLDOMElement)zz;
                        string strptime = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                        // Quotes, brackets and braces are stripped before splitting, so
                        // "('A','B')" and "{A},{B}" both become the items A and B. Empty items
                        // from doubled commas are skipped in the loop.
                        strptime = strptime.Replace("'", "").Replace("(", "").Replace(")", "").Replace("{", "").Replace("}", "");
                        string[] arrStoreDefine = strptime.Split(',');
                        int iCount = arrStoreDefine.Length - 1;
                        for (int i = 0; i <= iCount; i++)
                        {
                            if (arrStoreDefine[i] == "")
                            {
                                continue;
                            }
                            //--检查门店积分截至日期是否小于单据的兑付截至日期
                            if (bContinue)
                            {
                                // The join to StoreDefine only supplies the store name for the
                                // message; whether a record covers the store is decided by
                                // charindex on its fchrStoreDefineIDs text. Ordering by end date
                                // descending picks the record with the latest end date.
                                strSQL = "select top 1 fchrCode,SD.fchrStoreName,fdtmMinusEndDate from VIPMinusRecords a with(nolock) inner join StoreDefine SD with(nolock) on SD.fchrStoreDefineID=" + Comm.FormatField(ref arrStoreDefine[i]);
                                // Only strictly later end dates fail: another record for the store
                                // ending on the same day as the new end date is accepted.
                                strSQL = strSQL + " where (a.fbitExport=1 or exists (select top 1 1 from VIPMinusRecordsDetail b with(nolock) where a.fchrVIPMinusRecordsid=b.fchrVIPMinusRecordsid)) and fdtmMinusEndDate>'" + Microsoft.VisualBasic.Strings.Replace(fdtmminusenddate, "'", "''") + "'";
                                // An existing document is excluded by its own ID, so it is never
                                // compared with itself.
                                if (VipMinusID != "")
                                {
                                    strSQL = strSQL + " and fchrVIPMinusRecordsid<>'" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "'";
                                }
                                strSQL = strSQL + " and charindex('" + arrStoreDefine[i] + "',fchrStoreDefineIDs)> 0 ";
                                strSQL = strSQL + " order by a.fdtmMinusEndDate desc ";
                                dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                                if (dt.Rows.Count > 0)
                                {
                                    // The stored end date is parsed back into a DateTime with the
                                    // current culture and shown as yyyy年MM月dd日.
                                    ErrDesc = "门店（" + dt.Rows[0]["fchrStoreName"].ToString()
                                        + "）的积分截止日期必须大于等于" + System.DateTime.Parse(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dt.Rows[0]["fdtmMinusEndDate"])).ToString("yyyy年MM月dd日") + "！相关单据号:" + dt.Rows[0]["fchrCode"].ToString();
                                    break;
                                }
                            }

                            //--兑付日有重叠的，需要判断是否门店发生交叉
                            strSQL = "select top 1 fchrCode from VIPMinusRecords with(nolock) where (fdtmStartDate between '" + Microsoft.VisualBasic.Strings.Replace(fdtmminusstartdate, "'", "''") + "' and '" + Microsoft.VisualBasic.Strings.Replace(strToDate, "'", "''") + "' or Convert(datetime,fdtmEndDate)  between '" + Microsoft.VisualBasic.Strings.Replace(fdtmminusstartdate, "'", "''")
                                + "' and '" + Microsoft.VisualBasic.Strings.Replace(strToDate, "'", "''") + "' or ( Convert(datetime,fdtmStartDate)<=Convert(datetime," + Comm.FormatField(ref fdtmminusstartdate) + ") and Convert(datetime,fdtmEndDate)>=Convert(datetime," + Comm.FormatField(ref strToDate) + ") ) )\r\n";
                            // charindex tests for a substring, so the store ID must appear
                            // literally inside the other record's fchrStoreDefineIDs text.
                            strSQL = strSQL + " and charindex('" + arrStoreDefine[i] + "',fchrStoreDefineIDs)> 0 ";
                            if (VipMinusID != "")
                            {
                                strSQL = strSQL + " and fchrVIPMinusRecordsid<>'" + Microsoft.VisualBasic.Strings.Replace(VipMinusID, "'", "''") + "'";
                            }
                            dt = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                            // Any single overlapping record is enough to stop the save; its code
                            // is named in the message.
                            if (dt.Rows.Count > 0)
                            {
                                ErrDesc = "不能对相同门店做日期范围交叉的多个兑付活动，请修改日期范围或归属门店范围！单据号：" + dt.Rows[0]["fchrcode"].ToString();
                                break;
                            }
                        }

                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            //3.1 单据号检查
                            if (VipMinusID == "")
                            {
                                Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrcode");
                                VipMinusNo = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(GetVipMinusNO(Cnn, "", ref outXml, ref ErrDesc));
                                Node.setAttribute("Value", VipMinusNo);
                            }

                            object mobject = obj;
                            string mmethodName = "Save";
                            _args = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                            _nameArgsType = new bool[] { true, false, true, true };
                            Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(mobject, null, mmethodName, _args, null, null, _nameArgsType, true);
                            if (_nameArgsType[0])
                            {
                                UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                            }
                            if (_nameArgsType[2])
                            {
                                outXml = _args[2];
                            }
                            if (_nameArgsType[3])
                            {
                                ErrDesc = _args[3];
                            }
                            if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                            {
                                if (!Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml)))
                                {
                                    ErrDesc = "获取保存后的传出数据错误！";
                                }
                                else
                                {
                                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                                    object zzz = Node;
                                    x = "fchrvipminusrecordsid";
                                    y = Comm.getNodeValue(ref zzz, ref x);
                                    Node = (MSXML2.IXMLDOMElement)zzz;
                                    // VipMinusNo now holds the record ID from outXml, which is the
                                    // key used for the timestamp update.
                                    VipMinusNo = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                                    //4 保存成功了再更新单据时间戳
                                    ClsU8RMPublic o_Public;
                                    o_Public = new ClsU8RMPublic();
                                    o_Public.UpdateLastModifyTime(Cnn, "VIPMinusRecords", "fdtmLastModifyTime", "", "fchrVIPMinusRecordsID", VipMinusNo, "", ref ErrDesc);
                                }
                            }
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                Doc = null;
                obj = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    string c = "SaveVipMinus Function:" + ErrDesc.ToString();
                    UDRP_Helpers.RaiseError(ref errSource, ref c);
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cnn = null;
                Doc = null;
                obj = null;
                string errSource = myUnhandledError;
                string c = "SaveVipMinus Function";
                UDRP_Helpers.RaiseError(ref errSource, ref c);
                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        /// <summary>
        /// Returns the discount rates of card levels 1 to 6 from VipCardType as one comma-joined
        /// string with nine decimals each. A level with no row, or no rate, contributes
        /// 100.000000000. Only levels 1 and 2 rated 95 and 90 gives
        /// "95.000000000,90.000000000,100.000000000,100.000000000,100.000000000,100.000000000". On
        /// failure it returns null and leaves a message in strErr.
        /// </summary>
        private object GetDiscountRateOnVipLevel(ADODB.Connection Conn, ref string strErr)
        {
            ADODB.Command Cmd;
            ADODB.Recordset Rs;
            try
            {
                string strSQL = "";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate1 DECIMAL(26,9)";
                // If several VipCardType rows share a level, SELECT @var = ... keeps the value
                // from whichever row is assigned last.
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate1=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=1";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate2 DECIMAL(26,9)";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate2=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=2";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate3 DECIMAL(26,9)";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate3=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=3";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate4 DECIMAL(26,9)";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate4=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=4";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate5 DECIMAL(26,9)";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate5=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=5";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRate6 DECIMAL(26,9)";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRate6=fdecvipdiscountrate FROM VipCardType with(nolock) WHERE fintLevel=6";
                strSQL = strSQL + "\r\nDECLARE @VipLevelDiscountRateString VARCHAR(250)";
                // Casting DECIMAL(26,9) to VARCHAR keeps all nine decimal places, which is why
                // every entry carries them.
                strSQL = strSQL + "\r\nSET @VipLevelDiscountRateString=CAST(ISNULL(@VipLevelDiscountRate1,100.000000000) AS VARCHAR(40))+','+CAST(ISNULL(@VipLevelDiscountRate2,100.000000000) AS VARCHAR(40))+','+CAST(ISNULL(@VipLevelDiscountRate3,100.000000000) AS VARCHAR(40))+','+CAST(ISNULL(@VipLevelDiscountRate4,100.000000000) AS VARCHAR(40))+','+CAST(ISNULL(@VipLevelDiscountRate5,100.000000000) AS VARCHAR(40))+','+CAST(ISNULL(@VipLevelDiscountRate6,100.000000000) AS VARCHAR(40))";
                strSQL = strSQL + "\r\nSELECT @VipLevelDiscountRateString AS VipLevelDiscountRateString";

                Cmd = new ADODB.CommandClass();
                Cmd.ActiveConnection = Conn;
                Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                Cmd.CommandText = strSQL;
                object RecordsAffected = System.Reflection.Missing.Value;
                object Parameters = System.Reflection.Missing.Value;
                Rs = Cmd.Execute(out RecordsAffected, ref Parameters);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：获得会员卡折扣等级扣率失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                }
                else if (Rs.EOF)
                {
                    strErr = "取会员卡折扣等级扣率失败！";
                }
                else
                {
                    string strResult;
                    // A NULL result is turned into "" and then reported by the blank test below,
                    // the same as an empty string.
                    if (Microsoft.VisualBasic.Information.IsDBNull(Rs.Fields[0].Value))
                    {
                        strResult = "";
                    }
                    else
                    {
                        strResult = Convert.ToString(Rs.Fields[0].Value);
                    }
                    if (Microsoft.VisualBasic.Strings.Trim(strResult) == "")
                    {
                        strErr = "无法获得会员卡折扣等级扣率！";
                    }
                    else
                    {
                        Cmd = null;
                        Rs = null;
                        return strResult;
                    }
                }
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：获得会员卡折扣等级扣率失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Cmd = null;
                Rs = null;
                if (Microsoft.VisualBasic.Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：获得会员卡折扣等级扣率失败！\r\n详细信息：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                ProjectData.ClearProjectError();
            }
            return null;
        }

        //批量生成会员卡
        public object BatchGenVipCard(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc)
        {
            // Generates a batch of cards through the stored procedure dt_RM_VIPCardBatchGen.
            // Twelve settings are read from attributes on the inXML root into an InputMessage and
            // passed as named parameters. Two InputOutput parameters bring back how many card
            // codes already existed and which ones. The result is returned in OutXML as a single
            // Ret element; the return value is null.
            object BatchGenVipCard = null;
            string strErrInfor = null;
            System.Data.SqlClient.SqlConnection objCn;
            try
            {
                object Conn;
                InputMessage strInput;
                string strSQLTmp;

                string strConn;
                MSXML2.DOMDocument Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;
                objCn = new System.Data.SqlClient.SqlConnection();
                // The array size matches the fourteen parameters the procedure call passes.
                System.Data.SqlClient.SqlParameter[] oPar = new System.Data.SqlClient.SqlParameter[14];

                object obj;
                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                // The document is loaded before the login call. A parse failure leaves
                // documentElement null, so reading the attributes throws and the catch block
                // reports it.
                Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                strErrInfor = "";
                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(obj, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;
                strConn = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn);
                Conn = null;
                objCn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(strConn);
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref objCn);

                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    //从InXML取得参数
                    strInput.Record0 = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("fchrOrgID"));
                    // The Record fields are positional: 0 org ID, 1 store ID, 2 and 3 start and
                    // end dates, 4 fintAllOrg, 5 OrgIDs, 6 and 7 MinNum and MaxNum, 8 FString, 9
                    // BString, 10 UseVerify, 11 OptionType.
                    strInput.Record1 = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("fchrStoreDefineID"));
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("StartDate"));
                    strInput.Record2 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("EndDate"));
                    strInput.Record3 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("fintAllOrg"));
                    strInput.Record4 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("OrgIDs"));
                    strInput.Record5 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("MinNum"));
                    strInput.Record6 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("MaxNum"));
                    strInput.Record7 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("FString"));
                    strInput.Record8 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("BString"));
                    strInput.Record9 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("UseVerify"));
                    strInput.Record10 = strSQLTmp;
                    strSQLTmp = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("OptionType"));
                    strInput.Record11 = strSQLTmp;
                    strInput.Record12 = "";
                    strSQLTmp = "dbo.dt_RM_VIPCardBatchGen";
                    oPar[0] = new System.Data.SqlClient.SqlParameter("@StartDate", strInput.Record2);
                    oPar[1] = new System.Data.SqlClient.SqlParameter("@EndDate", strInput.Record3);
                    // fintAllOrg from the document is passed as @ToOrgType, so the attribute and
                    // parameter names differ.
                    oPar[2] = new System.Data.SqlClient.SqlParameter("@ToOrgType", strInput.Record4);
                    oPar[3] = new System.Data.SqlClient.SqlParameter("@OrgIDs", strInput.Record5);
                    oPar[4] = new System.Data.SqlClient.SqlParameter("@fchrOrgID", strInput.Record0);
                    oPar[5] = new System.Data.SqlClient.SqlParameter("@fchrStoreDefineID", strInput.Record1);
                    oPar[6] = new System.Data.SqlClient.SqlParameter("@MinNum", strInput.Record6);
                    oPar[7] = new System.Data.SqlClient.SqlParameter("@MaxNum", strInput.Record7);
                    oPar[8] = new System.Data.SqlClient.SqlParameter("@FString", strInput.Record8);
                    oPar[9] = new System.Data.SqlClient.SqlParameter("@BString", strInput.Record9);
                    oPar[10] = new System.Data.SqlClient.SqlParameter("@UseVerify", strInput.Record10);
                    oPar[11] = new System.Data.SqlClient.SqlParameter("@OptionType", strInput.Record11);
                    // The (object) cast makes C# pick the value overload of the SqlParameter
                    // constructor. A bare 0 would convert to SqlDbType and bind the type overload
                    // instead.
                    oPar[12] = new System.Data.SqlClient.SqlParameter("@NumOfHasExist", (object)0);
                    oPar[12].DbType = System.Data.DbType.Int32;
                    oPar[12].Direction = System.Data.ParameterDirection.InputOutput;
                    // An InputOutput string parameter without an explicit Size takes its size from
                    // the initial value. The 1000-space string lets the procedure return up to
                    // 1000 characters of existing card codes.
                    oPar[13] = new System.Data.SqlClient.SqlParameter("@StrHasExistCardCode", new string(' ', 1000));
                    oPar[13].DbType = System.Data.DbType.String;
                    oPar[13].Direction = System.Data.ParameterDirection.InputOutput;
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(objCn, strSQLTmp, oPar, System.Data.CommandType.StoredProcedure);
                    // Three existing codes give <Ret NumOfHasExist='3' CardCodesHasExist='...'/>,
                    // where the second attribute holds the text returned in the output parameter.
                    OutXML = "<Ret NumOfHasExist='" + oPar[12].Value + "' CardCodesHasExist='" + oPar[13].Value + "'/>";
                    // strErrInfor is still "" here, so a successful run clears ErrDesc.
                    ErrDesc = Microsoft.VisualBasic.Strings.Trim(strErrInfor);
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref objCn);
                    objCn = null;
                    SetComplete();
                    return BatchGenVipCard;
                }

                // This path is reached only when getConn_NET left ErrDesc non-empty. With
                // strErrInfor empty, ErrDesc is replaced by a system-error text built from the Err
                // description.
                objCn = null;
                if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(strErrInfor, "", false) == 0)
                {
                    ErrDesc = "系统错误：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                else
                {
                    ErrDesc = Microsoft.VisualBasic.Strings.Trim(strErrInfor);
                }
                SetAbort();
                return BatchGenVipCard;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                objCn = null;
                if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(strErrInfor, "", false) == 0)
                {
                    ErrDesc = "系统错误：" + Microsoft.VisualBasic.Information.Err().Description;
                }
                else
                {
                    ErrDesc = Microsoft.VisualBasic.Strings.Trim(strErrInfor);
                }
                SetAbort();
                ProjectData.ClearProjectError();
                return BatchGenVipCard;
            }
        }
        //判断新增项是否被用过
        private string CheckUserDefIsUsed(ref ADODB.Connection Conn, string sFieldName, string sArchiveName, string sItemCN, string sTableName)
        {
            // Returns a message when any row of sTableName has a non-empty value in sFieldName,
            // and null when none has. The message names the archive and item and says their data
            // source and multi-select settings can no longer be changed. Table and field names are
            // spliced into the SQL as given, so they must be valid identifiers.
            string functionReturnValue;
            ADODB.Recordset Rs;
            string strSQL;
            string strResult = null;
            strSQL = "select count(*) as iCount from " + sTableName + " where isnull(" + sFieldName + ",'')<>''";
            Rs = GetRS(ref Conn, strSQL);
            // COUNT(*) returns exactly one row, so the field is read without an EOF test.
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectGreater(Rs.Fields["icount"].Value, 0, false))
            {
                strResult = sArchiveName + "中" + sItemCN + "：已经被录入数据，不能修改[数据来源]和[复选录入]的值！";
            }
            functionReturnValue = strResult;
            return functionReturnValue;
        }
        //得到对应字段中值的最大长度
        private Int16 GetMaxLenInField(ref ADODB.Connection Conn, string sFieldName, string sArchiveName, string sTableName, ref object strErr)
        {
            // Returns the greatest text length found in sFieldName across sTableName: values "ab",
            // NULL and "abcd" give 4, and an empty table gives 0 through the outer ISNULL. On a
            // provider error or an empty result it sets strErr and returns -1, so callers must
            // treat -1 as failure rather than a length.
            short functionReturnValue;
            ADODB.Recordset Rs;
            string strSQL;
            strSQL = "select isnull(max(len(isnull(" + sFieldName + ",''))),0) as iMaxLen from " + sTableName + "";
            Rs = GetRS(ref Conn, strSQL);
            if (Conn.Errors.Count > 0)
            {
                strErr = "内部错误：取某个直接输入型自定义项在对应档案中现有值的最大长度失败！\r\n详细信息[1st]：" + Conn.Errors[0].Description;
                functionReturnValue = -1;
            }
            else if (Rs.EOF)
            {
                strErr = "内部错误：取某个直接输入型自定义项在对应档案中现有值的最大长度失败！\r\n数据库查询错误！！！";
                functionReturnValue = -1;
            }
            else
            {
                // Convert.ToInt16 throws if the length exceeds 32767.
                functionReturnValue = Convert.ToInt16(Rs.Fields["iMaxLen"].Value);
            }
            return functionReturnValue;
        }
        //修改编辑器的方法，改为直接传入SQL
        public object SaveUserDefValue(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Saves one user-defined value. When fchrUserDefinePKID is set the call is an update,
            // and the existing row must be found exactly once; a new value leaves bContinue false.
            // After Save, the value's key and its base item key are used to stamp
            // fdtmLastModifyTime on both RM_UserDefine and RM_UserDef_Base. For a new value, its
            // key is read back from outXml.
            SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            object obj;
            try
            {
                object MyUserInfo;
                object Conn;
                MSXML2.IXMLDOMElement Node = null;
                string fchrUserDef_BasePKID;
                string fchrAccountID;
                string fchrAlias;
                string fchrUID;
                string fchrUserDefinePKID;
                bool bContinue;
                string strSQL;
                System.Data.DataTable objRs;

                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_Template.SaveC", "");
                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;
                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row");
                    object z = Node;
                    object x = "fchrUserDef_BasePKID";
                    object y = Comm.getNodeValue(ref z, ref x);
                    Node = (MSXML2.IXMLDOMElement)z;
                    fchrUserDef_BasePKID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zz = Node;
                    x = "fchrAccountID";
                    y = Comm.getNodeValue(ref zz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zz;
                    fchrAccountID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zzz = Node;
                    x = "fchrUID";
                    y = Comm.getNodeValue(ref zzz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zzz;
                    fchrUID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zzzz = Node;
                    x = "fchrAlias";
                    y = Comm.getNodeValue(ref zzzz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zzzz;
                    fchrAlias = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);
                    object zzzzz = Node;
                    x = "fchrUserDefinePKID";
                    y = Comm.getNodeValue(ref zzzzz, ref x);
                    Node = (MSXML2.IXMLDOMElement)zzzzz;
                    fchrUserDefinePKID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(y);

                    if (fchrUserDefinePKID != "")
                    {
                        bContinue = true;
                        //如果是更新。
                        strSQL = "SELECT fchrAlias FROM RM_UserDefine WITH (NOLOCK) WHERE fchrUserDefinePKID = '" + Microsoft.VisualBasic.Strings.Replace(fchrUserDefinePKID, "'", "''") + "'";
                        objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                        // Zero rows means the value was deleted in the meantime, and more than one
                        // means the key is not unique. Both stop the save before Save is called.
                        if (objRs.Rows.Count == 0)
                        {
                            ErrDesc = "根据自定义项值域主键ID取值域编码错误：记录已不存在！它可能已被其它操作员删除。";
                        }
                        else if (objRs.Rows.Count > 1)
                        {
                            ErrDesc = "根据自定义项值域主键ID取值域编码错误：记录条数不唯一！";
                        }
                        else
                        {
                            // The stored alias replaces the one read from the document.
                            fchrAlias = objRs.Rows[0]["fchrAlias"].ToString();
                        }
                    }
                    else
                    {
                        bContinue = false;
                    }

                    if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        object mobject = obj;
                        string mmethodName = "Save";
                        _args = new object[] { UserInfo, Doc.xml, outXml, ErrDesc };
                        _nameArgsType = new bool[] { true, false, true, true };
                        Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(mobject, null, mmethodName, _args, null, null, _nameArgsType, true);
                        if (_nameArgsType[0])
                        {
                            UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                        }
                        if (_nameArgsType[2])
                        {
                            outXml = _args[2];
                        }
                        if (_nameArgsType[3])
                        {
                            ErrDesc = _args[3];
                        }
                        if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                        {
                            if (!Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(outXml)))
                            {
                                ErrDesc = "获取保存后的传出数据错误！";
                            }
                            else
                            {
                                // bContinue was set only for updates, so false here means a new
                                // value whose key exists only in outXml.
                                if (!bContinue)
                                {
                                    // 添加后获得返回值
                                    Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrUserDefinePKID");
                                    fchrUserDefinePKID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));
                                }
                                Node = (MSXML2.IXMLDOMElement)Doc.selectSingleNode("Data/Head/Row/fchrUserDef_BasePKID");
                                fchrUserDef_BasePKID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.Interaction.IIf(Microsoft.VisualBasic.Information.IsDBNull(Node.getAttribute("Value")), "", Node.getAttribute("Value")));
                                ClsU8RMPublic o_Public;
                                o_Public = new ClsU8RMPublic();
                                // bContinue now just receives the result of each timestamp update;
                                // errors travel through ErrDesc.
                                bContinue = o_Public.UpdateLastModifyTime(Cnn, "RM_UserDefine", "fdtmLastModifyTime", "", "fchrUserDefinePKID", fchrUserDefinePKID, "", ref ErrDesc);
                                bContinue = o_Public.UpdateLastModifyTime(Cnn, "RM_UserDef_Base", "fdtmLastModifyTime", "", "fchrUserDef_BasePKID", fchrUserDef_BasePKID, "", ref ErrDesc);
                            }
                        }
                    }
                }

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Node = null;
                Doc = null;
                obj = null;
                Cnn = null;

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                }
                else
                {
                    SetComplete();
                }

                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                Doc = null;
                obj = null;

                // An ErrDesc already set before the exception is kept; only a blank one is filled
                // from Err.
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(ErrDesc)) == "")
                {
                    ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                }
                string errSource = myUnhandledError;
                string thisMethodName = "SaveUserDefValue Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);

                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        //修改编辑器的方法，改为直接传入SQL
        public object DeleteUserDefValue(string UserInfo, object inXML, ref object outXml, ref object ErrDesc)
        {
            // Deletes a user-defined value unless some record already uses it. userdefClass maps
            // fchrClassID to the table holding such records; without a mapping row, the class ID
            // itself is used as the table name. For every definition the value belongs to, a LIKE
            // test on that definition's dictionary column is OR'd into one COUNT query. A non-zero
            // count refuses the delete; otherwise the base item is stamped and the value row
            // deleted.
            System.Data.SqlClient.SqlConnection Cnn;
            MSXML2.DOMDocument Doc;
            System.Data.SqlClient.SqlDataReader RsDef = null;
            try
            {
                object MyUserInfo;
                object Conn;

                MSXML2.IXMLDOMElement Node;
                System.Data.DataTable objRs;
                object obj;

                string fchrClassID;

                string strSQL;
                string fchrUserDefinePKID;
                string fchrUID;
                Doc = new MSXML2.DOMDocumentClass();
                Doc.resolveExternals = false;

                MyUserInfo = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                obj = Microsoft.VisualBasic.Interaction.CreateObject("U8DRP_PublicReceipt.GetC", "");

                object[] _args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] _nameArgsType = new bool[] { true, false, false, true };
                object _res = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(MyUserInfo, null, "getConn_NET", _args, null, null, _nameArgsType);
                if (_nameArgsType[0])
                {
                    UserInfo = (string)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(_args[0], typeof(string));
                }
                if (_nameArgsType[3])
                {
                    ErrDesc = _args[3];
                }
                Conn = _res;
                //数据库连接
                Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Conn));
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref Cnn);

                if (!Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    Doc.loadXML(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(inXML));
                    Node = Doc.documentElement;
                    fchrUserDefinePKID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("fchrUserDefinePKID"));
                    Node = Doc.documentElement;
                    fchrUID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Node.getAttribute("fchrUID"));

                    fchrClassID = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Doc.documentElement.getAttribute("fchrClassID"));
                    // fchrClassID is reused: it holds the class ID until this lookup and the table
                    // name afterwards.
                    strSQL = "select fchrTableName from userdefClass with (nolock) where fchrClassID=" + Comm.FormatField(ref fchrClassID);
                    objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                    if (objRs.Rows.Count > 0)
                    {
                        fchrClassID = objRs.Rows[0]["fchrTableName"].ToString();
                    }

                    // The auto ID is wrapped in commas, so 12 becomes ",12,", and the LIKE test
                    // below matches whole list entries only.
                    strSQL = "select ',' + cast(a.fintAutoID as varchar(10)) + ',' as fintAutoID,b.fchrDicDbName ";
                    strSQL = strSQL + "\r\nfrom RM_UserDefine a with (nolock)";
                    strSQL = strSQL + "\r\ninner join RM_UserDef_Base b with (nolock) on b.fchrUID = a.fchrUID ";
                    strSQL = strSQL + "\r\nwhere a.fchrUserDefinePKID = " + Comm.FormatField(ref fchrUserDefinePKID);
                    // ExecuteReader leaves the reader open on Cnn until it is closed below.
                    RsDef = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteReader(Cnn, strSQL);
                    if (!RsDef.HasRows)
                    {
                        ErrDesc = "根据自定义项值域主键ID取相关值域编码、项目ID错误：记录已不存在！它可能已被其它操作员删除。";
                    }
                    else
                    {
                        //找一个该自定义项的值域的完整SQl串
                        strSQL = "SELECT count(0) as iCount FROM " + fchrClassID + " WHERE ( 1=0";
                        while (RsDef.Read())
                        {
                            // The column value has brackets and quotes removed and is wrapped in
                            // commas before the LIKE. "('3','12')" becomes ",3,12,", which matches
                            // ",12," but not ",1,".
                            strSQL = strSQL + "\r\n or (',' + Replace(Replace(Replace(" + RsDef["fchrDicDbName"].ToString()
                                + " ,'(',''),')',''),'''','') + ',') like '%' + '" + RsDef["fintAutoID"].ToString() + "' + '%'";
                        }
                        strSQL = strSQL + " )";
                        // The reader is closed before GetTable runs on the same connection, since
                        // a SqlConnection without multiple active result sets allows only one open
                        // reader.
                        RsDef.Close();
                        objRs = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, strSQL);
                        // The count is compared as text, so any value other than "0" means the
                        // value is in use.
                        if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(objRs.Rows[0]["iCount"].ToString(), "0", false) != 0)
                        {
                            ErrDesc = "该自定义项值域已经被使用，不能删除！";
                        }
                        else
                        {
                            //未使用才删除
                            strSQL = "update RM_UserDef_Base set fdtmLastModifyTime=getdate() from RM_UserDefine a where a.fchrUserDef_BasePKID=RM_UserDef_Base"
                                + ".fchrUserDef_BasePKID and a.fchrUserDefinePKID = " + Comm.FormatField(ref fchrUserDefinePKID) + "\r\n";
                            strSQL = strSQL + " delete from RM_UserDefine where fchrUserDefinePKID = " + Comm.FormatField(ref fchrUserDefinePKID);
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                        }
                    }
                }

                RsDef = null;
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref Cnn);
                Cnn = null;
                Doc = null;
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    SetAbort();
                    string errSource = myUnhandledError;
                    string thisMethodName = "DeleteUserDefValue Function";
                    UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);
                }
                else
                {
                    SetComplete();
                }
                return null;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                RsDef = null;
                Cnn = null;
                Doc = null;
                if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(ErrDesc)) == "")
                {
                    ErrDesc = Microsoft.VisualBasic.Information.Err().Description;
                }
                string errSource = myUnhandledError;
                string thisMethodName = "DeleteUserDefValue Function";
                UDRP_Helpers.RaiseError(ref errSource, ref thisMethodName);

                SetAbort();
                ProjectData.ClearProjectError();
                return null;
            }
        }

        /// <summary>
        /// Empty override; the component keeps no per-activation state.
        /// </summary>
        protected override void Activate()
        {

        }

        /// <summary>
        /// Returning false tells COM+ not to pool instances, so a deactivated object is discarded
        /// rather than reused.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool _ret = false;
            return _ret;
        }

        /// <summary>
        /// Empty override, matching Activate.
        /// </summary>
        protected override void Deactivate()
        {

        }

        /// <summary>
        /// Votes to abort the current COM+ transaction. The IsInTransaction guard skips the call
        /// when the object runs without a transactional context.
        /// </summary>
        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        /// <summary>
        /// Votes that the work is consistent and done, with the same IsInTransaction guard as
        /// SetAbort.
        /// </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }

        /// <summary>
        /// Must stay equal to the GUID in the ComClass and Guid attributes on the class, which
        /// registered COM clients use to create it.
        /// </summary>
        public const string ClassId = "B09E3D19-3230-462F-BD95-BBDF49CBA22D";

        /// <summary>
        /// Interface GUID; it matches the Guid attribute on _ClsVIP and the ComClass attribute.
        /// </summary>
        public const string InterfaceId = "A3E349D0-14A8-40F8-B908-8CE53930AF4E";

        /// <summary>
        /// Equal to ClassId, as the ComClass attribute declares.
        /// </summary>
        public const string EventsId = "B09E3D19-3230-462F-BD95-BBDF49CBA22D";

        /// <summary>
        /// Generic unknown-error message text.
        /// </summary>
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Class name passed as the error source to UDRP_Helpers.RaiseError by the public methods.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsVIP";

        /// <summary>
        /// Positional holder for the settings BatchGenVipCard reads from its input; Record12 is set
        /// to "" there.
        /// </summary>
        private struct InputMessage
        {
            public string Record0;
            public string Record1;
            public string Record2;
            public string Record3;
            public string Record4;
            public string Record5;
            public string Record6;
            public string Record7;
            public string Record8;
            public string Record9;
            public string Record10;
            public string Record11;
            public string Record12;
        }
        /// <summary>
        /// Result holder grouping a success flag, a short numeric code and a message.
        /// </summary>
        private struct OutMessage
        {
            public bool Result;
            public short Numeric;
            public string Message;
        }

        /// <summary>
        /// COM interface for the class; with ClassInterfaceType.None, clients see only these
        /// members. The DispIds fix each method's dispatch number, so changing or reusing a number
        /// breaks clients that call by DispId.
        /// </summary>
        [System.Runtime.InteropServices.GuidAttribute("A3E349D0-14A8-40F8-B908-8CE53930AF4E")]
        [System.Runtime.InteropServices.ComVisible(true)]
        public interface _ClsVIP
        {
            /// <summary>
            /// Unlike the other members, this one takes no UserInfo; the input XML comes first.
            /// </summary>
            [System.Runtime.InteropServices.DispId(1)]
            object GetUserInfo4CRM(string inXmlData, ref object outXmlData, ref object errdesc);

            [System.Runtime.InteropServices.DispId(2)]
            object GetVIPPoint(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(3)]
            object SaveVipConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(4)]
            object SaveVipCardType(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(5)]
            object SaveVIPPromotionRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(6)]
            object SaveVIPPointAdjust_NoCheck(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(7)]
            object SaveVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(8)]
            object CheckSQL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(9)]
            object AuditVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(10)]
            object SaveVIPPromotion(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(11)]
            object SaveVIPCardAddPointRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(12)]
            object SaveVIPPointPayRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(13)]
            object SaveVIPCardClass(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(14)]
            object SaveVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(15)]
            object SaveVipCard_Base(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(16)]
            object BatchStoreVIPCards(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(17)]
            object DeleteVipConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(18)]
            object DeleteVipCardType(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(19)]
            object DeleteVIPPromotionRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(20)]
            object DeleteVIPPointAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(21)]
            object DeleteVIPCardAddPointRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(22)]
            object DeleteVIPPointPayRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(23)]
            object DeleteVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(24)]
            object BatchDeleteVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(25)]
            object SetUsedVipCsm(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(26)]
            object SetUsedVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(27)]
            object DelayVipCsm(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(28)]
            object DelayVipCard(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(29)]
            object GetDefaultRuleMinMoney(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(30)]
            object SaveDefaultRule(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(31)]
            object SaveVipMinus_OL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(32)]
            object DeleteVipMinus_OL(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(33)]
            object SaveVipMinus(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(34)]
            object DeleteVipMinus(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(35)]
            object SaveVipMinusDetail(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(36)]
            object DeleteVipMinusDetail(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            /// <summary>
            /// The numbering members, DispIds 37 to 40, take an already open SqlConnection instead
            /// of UserInfo. The save methods call them on their own connection inside the same
            /// transaction.
            /// </summary>
            [System.Runtime.InteropServices.DispId(37)]
            object GetVipMinusNO(System.Data.SqlClient.SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(38)]
            object GetVIPPromotionRuleCode(System.Data.SqlClient.SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(39)]
            object GetVIPPromotionCode(System.Data.SqlClient.SqlConnection Cnn, object inXML, ref object outXml, ref object ErrDesc);

            /// <summary>
            /// Takes the receipt type instead of XML, which is how SaveVIPPointAdjust passes the
            /// head row's fchrReceiptType to code generation.
            /// </summary>
            [System.Runtime.InteropServices.DispId(40)]
            object GetVIPPointAdjustCode(System.Data.SqlClient.SqlConnection Cnn, object ReceiptType, ref object outXml, ref object ErrDesc);

            /// <summary>
            /// The only member that returns bool rather than object.
            /// </summary>
            [System.Runtime.InteropServices.DispId(41)]
            bool GetVipLevelDiscountRate(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(42)]
            object BatchGenVipCard(string UserInfo, object inXML, ref object OutXML, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(43)]
            object DeleteVipCardClass(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(44)]
            object BatchCheckVIPConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(45)]
            object ChangeDigStoreVIPConsumer(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(46)]
            object SaveRM_UserDef_Base(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(47)]
            object SaveUserDefValue(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

            [System.Runtime.InteropServices.DispId(48)]
            object DeleteUserDefValue(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);

        } // End InterfaceType Definition

    } // End Class Definition

}
// namespace U860RM_Public.U860RM_Public
