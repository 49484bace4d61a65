' Implements a COM+ transactional component that saves promotion combinations and switches them
' between enabled and disabled states. SavePromotion parses the input XML and stamps the caller's
' account ID into it. It then checks that the promotion code and name are unique through IsOnly,
' hands the document to SaveC.Save, and rewrites the promotion's time periods with plain SQL.
' SetUsed reads paired lists of promotion IDs and operation types, validates each pair with
' PromotionIsExist and VerifyStoreUseFlag, then calls a batch or a per-ID stored procedure. Public
' methods report failure through ErrDesc and vote on the transaction; helpers report through a
' ByRef error string that callers test before their Boolean result.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports U8DRP_Common
Imports UFIDA.U8.DRP.Lib.Business.U8DRP_Template


''' <summary>
''' Transaction(Required) runs each call inside a COM+ transaction, whose outcome the methods vote
''' on through the private SetAbort and SetComplete wrappers.
''' </summary>
<ComClass(ClsPromotion.ClassId, ClsPromotion.InterfaceId, ClsPromotion.EventsId), ProgId("U8RM_Promotion.ClsPromotion"), Transaction(TransactionOption.Required)> _
Public Class ClsPromotion
    Inherits ServicedComponent
    Const ErrUnknown As String = "未知错误"
    ''' <summary>
    ''' Source name passed to UDRP_Helpers.RaiseError whenever a public method reaches its error
    ''' handler.
    ''' </summary>
    Private Const myUnhandledError As String = "U8RM_Promotion.ClsPromotion"
    Public Const ClassId As String = "99EFD417-4602-471A-A448-15546EEAD195"
    Public Const InterfaceId As String = "4843B625-8CDB-457E-9696-5257E3A4CC99"
    Public Const EventsId As String = "99EFD417-4602-471A-A448-15546EEAD195"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Validates and saves one promotion, then replaces its time periods; strOutXML and ErrDesc
    ''' come back from SaveC.Save unless validation fails, in which case ErrDesc holds the local
    ''' message.
    ''' </summary>
    Public Function SavePromotion(ByVal UserInfo As String, ByVal strInXML As Object, ByRef strOutXML As Object, ByRef ErrDesc As Object) As Object
        On Error GoTo ErrorHandle
        Dim strErr As String
        Dim Servers As UFIDA.U8.DRP.Lib.Business.U8DRP_Template.SaveC
        Servers = New UFIDA.U8.DRP.Lib.Business.U8DRP_Template.SaveC()

        Dim objInXML As MSXML2.DOMDocument
        Dim ValueList As MSXML2.IXMLDOMNodeList
        Dim Item As MSXML2.IXMLDOMElement

        objInXML = New MSXML2.DOMDocument
        ' Input that is not well-formed XML stops here with a parameter error before any database
        ' work.
        If objInXML.loadXML(strInXML) = False Then
            strErr = "传入的参数错误！"
            GoTo ErrorHandle
        End If
        Dim Conn As Connection
        Conn = UDRP_Helpers.GetConn(UserInfo, strErr)
        If Conn Is Nothing Then
            If strErr <> "" Then
                GoTo ErrorHandle
            End If
        End If
        If objInXML Is Nothing Then
            GoTo ErrorHandle
        End If
        Dim strAccountID As String
        Dim blnOK As Boolean
        ' The account ID is taken from UserInfo rather than from the XML, and it both overwrites
        ' the document's account fields and scopes the uniqueness checks.
        strAccountID = UDRP_Helpers.GetOrgID(UserInfo, strErr)
        If strErr <> "" Then
            GoTo ErrorHandle
        End If
        ' Input may arrive wrapped as root/Data; reloading the document from the Data node makes
        ' every later path start at Data/ for both shapes.
        Item = objInXML.selectSingleNode("root/Data")
        If Not Item Is Nothing Then
            objInXML.loadXML(Item.xml)
        End If
        ' Every fchrAccountID element anywhere in the document gets its Value attribute replaced,
        ' so whatever account the client sent is ignored.
        ValueList = objInXML.getElementsByTagName("fchrAccountID")
        For i As Short = 0 To ValueList.length - 1
            Item = ValueList.item(i)
            Item.setAttribute("Value", strAccountID)
        Next
        Dim strPPID As String
        Dim strCode As String
        Dim strName As String
        Dim strNewTime As String = ""
        Item = objInXML.selectSingleNode("Data/Head/Row/fchrPromotionID")
        If Item Is Nothing Then
            strErr = "传入的参数错误，请确认信息!"
            GoTo ErrorHandle
        End If
        ' A missing Value attribute comes back as DBNull through interop and becomes an empty
        ' string; an empty promotion ID marks a new record.
        strPPID = IIf(IsDBNull(Item.getAttribute("Value")), "", Item.getAttribute("Value"))

        ' The btnAddTime node is optional; when present, its Value carries the time periods
        ' written after the save.
        Item = objInXML.selectSingleNode("Data/Head/Row/btnAddTime")
        If Item Is Nothing Then
            strNewTime = ""
        Else
            strNewTime = IIf(IsDBNull(Item.getAttribute("Value")), "", Item.getAttribute("Value"))
        End If
        Item = objInXML.selectSingleNode("Data/Head/Row/fnarPromotionCode")
        If Item Is Nothing Then
            strErr = "传入的参数错误，请确认信息!"
            GoTo ErrorHandle
        End If
        strCode = IIf(IsDBNull(Item.getAttribute("Value")), "", Item.getAttribute("Value"))
        Item = objInXML.selectSingleNode("Data/Head/Row/fnarPromotionName")
        If Item Is Nothing Then
            strErr = "传入的参数错误，请确认信息!"
            GoTo ErrorHandle
        End If
        strName = IIf(IsDBNull(Item.getAttribute("Value")), "", Item.getAttribute("Value"))
        ' Code and then name must be unique among ftinType=0 promotions of this account, excluding
        ' the record itself when strPPID is set; a duplicate leaves its message in strErr.
        blnOK = IsOnly(Conn, strAccountID, "fchrAccountID", "Promotion", "fchrPromotionID", strPPID, "fnarPromotionCode", strCode, "促销组合编码", " AND ftinType=0", strErr)

        If strErr <> "" Then
            GoTo ErrorHandle
        End If
        If blnOK Then
            blnOK = IsOnly(Conn, strAccountID, "fchrAccountID", "Promotion", "fchrPromotionID", strPPID, "fnarPromotionName", strName, "促销组合名称", " AND ftinType=0", strErr)

            If strErr <> "" Then
                GoTo ErrorHandle
            End If
            If blnOK = False Then
                GoTo ErrorHandle
            End If
        Else
            GoTo ErrorHandle
        End If
        ValueList = Nothing
        Item = Nothing

        ' The period rewrite below runs whatever Save returned in ErrDesc; only the final
        ' transaction vote looks at ErrDesc.
        Servers.Save(UserInfo, objInXML.xml, strOutXML, ErrDesc)
        If Not strNewTime = "" Then
            '此时界面传入的促销组合ID应该为空
            If strPPID = "" Then
                ' For a new record the ID is only known after Save, so it is read back from the
                ' output XML; if absent, strPPID stays empty and periods are skipped.
                objInXML.loadXML(strOutXML)
                Dim objection As Object
                objection = objInXML.selectSingleNode("Data/Head/Row/fchrPromotionID")
                If objection Is Nothing Then
                    strErr = ""
                Else
                    strPPID = IIf(IsDBNull(objection.getAttribute("Value")), "", objection.getAttribute("Value"))
                End If

            End If

            If Not strPPID = "" Then
                Dim strTime As Object
                Dim strTempTime As String
                Dim startTime As Object
                Dim EndTime As Object
                ' Periods are separated by "|" and each is start#end in hours:minutes, for example
                ' "08:30#12:00|13:00#17:30".
                strTime = Split(strNewTime, "|")
                Dim strSql As String
                Dim cmm As ADODB.Command
                ' All existing periods of the promotion are deleted first, so the inserts that
                ' follow replace the set rather than add to it.
                strSql = "  delete from PromotionPloyPeriod  where fchrPromotionPloyID='" & SqlText(strPPID) & "' "
                For i As Short = 0 To UBound(strTime)
                    strTempTime = Trim(strTime(i))
                    startTime = Split(strTempTime, "#")

                    EndTime = Split(startTime(0).Clone(), ":")
                    Dim m As Short
                    Dim n As Short
                    ' Times are stored as minutes after midnight: "08:30" gives 8*60+30 = 510 and
                    ' "12:00" gives 720.
                    m = EndTime(0).Clone() * 60
                    n = m + EndTime(1).Clone()
                    EndTime = Split(startTime(1).Clone(), ":")
                    Dim k As Short
                    Dim j As Short
                    k = EndTime(0).Clone() * 60
                    j = k + EndTime(1).Clone()
                    ' The delete and all inserts are concatenated into one batch and sent in a
                    ' single Execute.
                    strSql = strSql & " INSERT INTO [dbo].[PromotionPloyPeriod]([fchrPPPeriodID],[fchrAccountID] ,[fchrPromotionPloyID] ,[fintStartTime] ,[fintEndTime],[fbitExport] ,[fdtmLastModifyTime])"
                    strSql = strSql & " VALUES(NEWID(),'" & SqlText(strAccountID) & "','" & SqlText(strPPID) & "' ," & n & "," & j & " ,0 ,GETDATE()) "
                Next
                cmm = New ADODB.Command()
                cmm.ActiveConnection = Conn
                cmm.CommandType = CommandTypeEnum.adCmdText
                cmm.CommandText = strSql
                cmm.Execute()
                cmm = Nothing
            End If
        End If
        objInXML = Nothing
        Servers = Nothing
        ' Only the ErrDesc set by Save decides whether the transaction is aborted or completed.
        If ErrDesc <> "" Then
            SetAbort()
        Else
            SetComplete()
        End If
        Exit Function
' Local messages in strErr take priority over the runtime error text; RaiseError is called and the
' transaction aborted on every path into this handler.
ErrorHandle:
        objInXML = Nothing
        Servers = Nothing
        ValueList = Nothing
        Item = Nothing
        If Trim(strErr) = "" Then
            ErrDesc = Err.Description
        Else
            ErrDesc = strErr
        End If
        UDRP_Helpers.RaiseError(myUnhandledError, "SavePromotion Function")
        SetAbort()
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside a quoted SQL literal: O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns True only when no other row of the account has FieldValue in FieldName; otherwise
    ''' returns False with strErr naming FieldDesc.
    ''' </summary>
    Private Function IsOnly(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal AccountIDFieldName As String, ByVal TableName As String, ByVal PKName As String, ByVal PKValue As String, ByVal FieldName As String, ByVal FieldValue As String, ByVal FieldDesc As String, ByVal StrWhere As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrorHandle
        Dim strCount As String
        Dim Rst As Recordset
        Dim Cmm As Command
        Dim intCount As Short
        ' Editing promotion P1 with code C01 gives: SELECT count(fnarPromotionCode) FROM Promotion
        ' WITH (NOLOCK) WHERE fchrPromotionID<>'P1' AND fnarPromotionCode='C01' AND
        ' fchrAccountID='acct' AND ftinType=0.
        strCount = "SELECT count(" & FieldName & ") FROM " & TableName & " WITH (NOLOCK)"
        If PKValue <> "" Then
            strCount = strCount & " WHERE " & PKName & "<>'" & SqlText(PKValue) & "' AND " & FieldName & "='" & SqlText(FieldValue) & "'"
        Else
            strCount = strCount & " WHERE " & FieldName & "='" & SqlText(FieldValue) & "'"
        End If
        If Not AccountID = "" Then
            strCount = strCount & " AND " & AccountIDFieldName & "='" & SqlText(AccountID) & "'"
        End If
        If Not StrWhere = "" Then
            ' StrWhere is appended verbatim, so callers must start it with a space and AND.
            strCount = strCount & StrWhere
        End If
        Cmm = New Command
        Cmm.ActiveConnection = Conn
        Cmm.CommandType = CommandTypeEnum.adCmdText
        Cmm.CommandText = strCount
        Rst = Cmm.Execute()
        ' A COUNT query normally returns one row; an empty recordset is treated as a failure with
        ' its own message.
        If Rst.EOF Then
            IsOnly = False
            strErr = "记录集为空！"
        Else
            intCount = Rst.Fields(0).Value
            If intCount = 0 Then
                IsOnly = True
            Else
                IsOnly = False
                strErr = FieldDesc & "重复，请重新输入！"
                ' Jumping to the handler keeps the duplicate message, because the handler only
                ' fills strErr when it is blank.
                GoTo ErrorHandle
            End If
            Cmm = Nothing
            Rst = Nothing
            Exit Function
        End If

ErrorHandle:
        Cmm = Nothing
        Rst = Nothing
        IsOnly = False
        If Trim(strErr) = "" Then
            strErr = "内部错误：判断" & FieldDesc & "唯一性错误！" & vbCrLf & "详细信息：" & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Both wrappers vote only when a COM+ transaction context exists, so calling them outside one
    ''' does nothing.
    ''' </summary>
    Private Sub SetAbort()
        If (ContextUtil.IsInTransaction) Then
            ContextUtil.SetAbort()
        End If
    End Sub
    Private Sub SetComplete()
        If (ContextUtil.IsInTransaction) Then
            ContextUtil.SetComplete()
        End If
    End Sub

    Protected Overrides Sub Activate()
    End Sub

    Protected Overrides Sub Deactivate()
    End Sub

    ''' <summary>
    ''' The body sets no value, so the function returns False and instances are not pooled.
    ''' </summary>
    Protected Overrides Function CanBePooled() As Boolean
    End Function

    ''' <summary>
    ''' Enables or disables promotions listed in Param/Receipt, whose PromotionIDs and OpType
    ''' attributes are comma-separated lists paired by position.
    ''' </summary>
    Public Function SetUsed(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        On Error GoTo ErrorHandle
        Dim strErr As String
        Dim objInXML As MSXML2.DOMDocument
        Dim Item As MSXML2.IXMLDOMElement

        Dim Conn As ADODB.Connection
        Dim strAccountID As String
        Dim strOp As String
        Dim i As Integer

        objInXML = New MSXML2.DOMDocument
        Conn = UDRP_Helpers.GetConn(UserInfo, strErr)
        If Conn Is Nothing And strErr <> "" Then
            GoTo ErrorHandle
        End If
        ' The connection is obtained before the XML is parsed, so the error handler may have an
        ' open connection to close.
        If objInXML.loadXML(CType(inXmlData, String)) = False Then
            strErr = "XML文档语法错误！"
            GoTo ErrorHandle
        End If
        Item = objInXML.selectSingleNode("Param/Receipt")
        If Item Is Nothing Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrorHandle
        End If
        strAccountID = UDRP_Helpers.GetOrgID(UserInfo, strErr)
        If strErr <> "" Then
            GoTo ErrorHandle
        End If
        strAccountID = Trim(strAccountID)
        If Trim(strAccountID) = "" Then
            strErr = "无法获取账套信息！"
            GoTo ErrorHandle
        End If
        Dim strPromotionIDs() As String
        Dim strPromotionID As String
        Dim strOpTyes() As String
        Dim strTempPromotionIDs As String
        ' A missing attribute reads as DBNull and is treated like an empty list, which fails with
        ' its own message.
        If IsDBNull(Item.getAttribute("PromotionIDs")) Then
            strTempPromotionIDs = ""
        Else
            strTempPromotionIDs = Trim(Item.getAttribute("PromotionIDs"))
        End If
        If Trim(strTempPromotionIDs) = "" Then
            strErr = "无法获取促销组合信息！"
            GoTo ErrorHandle
        Else
            strPromotionID = strTempPromotionIDs
            strPromotionIDs = Split(strTempPromotionIDs, ",")
        End If
        If IsDBNull(Item.getAttribute("OpType")) Then
            strTempPromotionIDs = ""
        Else
            strTempPromotionIDs = Trim(Item.getAttribute("OpType"))
        End If
        If Trim(strTempPromotionIDs) = "" Then
            strErr = "无法获取操作类型信息！"
            GoTo ErrorHandle
        Else
            strOpTyes = Split(strTempPromotionIDs, ",")
        End If
        ' Pairing is by index, so "A,B" with "1,0" means A gets operation 1 and B gets 0; unequal
        ' counts stop the whole call.
        If UBound(strOpTyes) <> UBound(strPromotionIDs) Then
            strErr = "参数错误：促销组合和操作类型参数数量不等，无法继续操作！"
            GoTo ErrorHandle
        Else
            Dim blnOK As Boolean
            ' Below this length of the joined ID string, each ID is checked and then one batch
            ' procedure handles them all; longer input is processed one ID at a time.
            If Len(strPromotionID) <= 8000 Then
                For i = 0 To UBound(strPromotionIDs)
                    strOp = Trim(strOpTyes(i))
                    strTempPromotionIDs = Trim(strPromotionIDs(i))
                    blnOK = True
                    blnOK = PromotionIsExist(Conn, strAccountID, strTempPromotionIDs, strErr)
                    If strErr <> "" Then
                        GoTo ErrorHandle
                    End If
                    If blnOK = False Then
                        GoTo ErrorHandle
                    End If
                    blnOK = True
                    blnOK = VerifyStoreUseFlag(Conn, strAccountID, strTempPromotionIDs, strOp, strErr)
                    If strErr <> "" Then
                        GoTo ErrorHandle
                    End If
                    If blnOK = False Then
                        GoTo ErrorHandle
                    End If
                Next
                ' strOp still holds the trimmed operation type of the last pair when the batch
                ' call runs, and the untrimmed joined string is passed as the ID list.
                blnOK = SetUseFlagForAll(Conn, strAccountID, strPromotionID, strOp, strErr)
                If strErr <> "" Then
                    GoTo ErrorHandle
                End If
                If blnOK = False Then
                    GoTo ErrorHandle
                End If
            Else
                ' This path checks the state of each ID and sets its flag immediately, so earlier
                ' IDs are already updated when a later one fails.
                For i = 0 To UBound(strPromotionIDs)
                    strOp = Trim(strOpTyes(i))
                    strTempPromotionIDs = Trim(strPromotionIDs(i))
                    blnOK = True
                    blnOK = VerifyStoreUseFlag(Conn, strAccountID, strTempPromotionIDs, strOp, strErr)
                    If strErr <> "" Then
                        GoTo ErrorHandle
                    End If
                    If blnOK = False Then
                        GoTo ErrorHandle
                    End If
                    If blnOK Then
                        blnOK = SetUseFlag(Conn, strAccountID, strTempPromotionIDs, strOp, strErr)
                        If strErr <> "" Then
                            GoTo ErrorHandle
                        End If
                    End If
                Next
            End If

            Conn.Close()
            Conn = Nothing
            ' The output XML is the same fixed empty message on success and on failure; callers
            ' learn the outcome from ErrDesc.
            outXmlData = "<Ret MSG='' />"
            ErrDesc = ""
            SetComplete()
            Exit Function
        End If
ErrorHandle:
        If Not Conn Is Nothing Then
            Conn.Close()
            Conn = Nothing
        End If
        ' An empty strErr means a runtime error, which is also raised through RaiseError; a local
        ' message is returned trimmed without raising.
        If strErr = "" Then
            ErrDesc = "系统错误：" & Err.Description
            UDRP_Helpers.RaiseError(myUnhandledError, "SetUsed Function")
        Else
            ErrDesc = Trim(strErr)
        End If
        SetUsed = False
        outXmlData = "<Ret MSG='' />"
        SetAbort()
    End Function


    ''' <summary>
    ''' Reads fbitNoUsed for the promotion and allows only a change of state: operation "1" is
    ''' rejected when the flag is set, any other operation when it is clear.
    ''' </summary>
    Private Function VerifyStoreUseFlag(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionID As String, ByVal OpTye As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrorHandle
        Dim isUsed As Boolean
        Dim Cmm As ADODB.Command
        Dim strSql As String
        Dim Rst As ADODB.Recordset
        Dim PromotionCode As String
        Dim PromotionName As String
        Cmm = New ADODB.Command()
        strSql = "Select fbitNoUsed,fnarPromotionCode,fnarPromotionName FROM Promotion WITH (NOLOCK) WHERE fchrAccountID='" & SqlText(AccountID) & "' AND fchrPromotionID='" & SqlText(PromotionID) & "'"
        Cmm.ActiveConnection = Conn
        Cmm.CommandType = CommandTypeEnum.adCmdText
        Cmm.CommandText = strSql
        Rst = Cmm.Execute()
        If Rst.EOF Then
            VerifyStoreUseFlag = False
            strErr = "要进行操作的促销组合不存在！"
            GoTo ErrorHandle
        Else
            PromotionCode = Rst.Fields(1).Value
            PromotionName = Rst.Fields(2).Value
            ' The flag read from fbitNoUsed is returned for non-"1" operations, which is True in
            ' the only case that passes.
            isUsed = Rst.Fields(0).Value

            If isUsed = True Then
                If OpTye = "1" Then
                    strErr = "促销组合" & PromotionName & "(" & PromotionCode & ")" & "已经停用，不能重复操作！"
                    GoTo ErrorHandle
                Else
                    VerifyStoreUseFlag = isUsed
                End If
            Else
                If OpTye = "1" Then
                    VerifyStoreUseFlag = True
                Else
                    strErr = "促销组合" & PromotionName & "(" & PromotionCode & ")" & "已经启用，不能重复操作！"
                    GoTo ErrorHandle
                End If
            End If
            Cmm = Nothing
            Rst = Nothing
            Exit Function
        End If
ErrorHandle:
        Cmm = Nothing
        Rst = Nothing
        VerifyStoreUseFlag = False
        If Trim(strErr) = "" Then
            strErr = "内部错误：判断是否对促销组合重复启用／停用操作失败！" & vbCrLf & "详细信息：" & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Counts matching promotions in the account: 1 returns True, 0 returns False with no message,
    ''' and more than one fails with a duplicate message.
    ''' </summary>
    Private Function PromotionIsExist(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionID As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrorHandle
        Dim isExist As Short
        Dim Cmm As ADODB.Command
        Dim strSql As String
        Dim Rst As ADODB.Recordset
        Cmm = New ADODB.Command()
        strSql = "SELECT count(*) FROM Promotion WITH (NOLOCK) WHERE fchrAccountID='" & SqlText(AccountID) & "' AND fchrPromotionID='" & SqlText(PromotionID) & "'"
        Cmm.ActiveConnection = Conn
        Cmm.CommandType = CommandTypeEnum.adCmdText
        Cmm.CommandText = strSql
        Rst = Cmm.Execute()
        If Rst.EOF Then
            PromotionIsExist = False
            strErr = "记录集为空！"
            GoTo ErrorHandle
        Else
            isExist = Rst.Fields(0).Value
            If isExist = 1 Then
                PromotionIsExist = True
            ElseIf isExist = 0 Then
                ' No message is set here, so SetUsed reaches its handler with an empty strErr and
                ' reports a system error built from Err.Description.
                PromotionIsExist = False
            Else
                PromotionIsExist = False
                strErr = "当前账套可能存在重复的促销组合！"
                GoTo ErrorHandle
            End If
            Cmm = Nothing
            Rst = Nothing
            Exit Function
        End If

ErrorHandle:
        Cmm = Nothing
        Rst = Nothing
        PromotionIsExist = False
        If Trim(strErr) = "" Then
            strErr = "内部错误：判断当前促销组合是否存在错误！" & vbCrLf & "详细信息：" & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Sets one promotion's flag through the dt_U8RM_SetPromotionUseFlag procedure, passing all
    ''' three arguments as quoted strings.
    ''' </summary>
    Private Function SetUseFlag(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionID As String, ByVal UseFlag As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrorHandle
        Dim strSql As String
        strSql = "exec dt_U8RM_SetPromotionUseFlag '" & SqlText(AccountID) & "', '" & SqlText(PromotionID) & "', '" & SqlText(UseFlag) & "'"
        Conn.Execute(strSql)
        ' Provider errors collected on the connection count as failure even when Execute raises
        ' nothing; the first one's description goes into strErr.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：设置促销组合启用／停用标志失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
        Else
            SetUseFlag = True
            Exit Function
        End If
ErrorHandle:
        SetUseFlag = False
        If Trim(strErr) = "" Then
            strErr = "内部错误：设置促销组合启用／停用标志失败！" & vbCrLf & "详细信息：" & Err.Description
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Same as SetUseFlag but passes the whole comma-separated ID list in one call to
    ''' dt_U8RM_BatchSetPromotionUseFlag.
    ''' </summary>
    Private Function SetUseFlagForAll(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionIDs As String, ByVal UseFlag As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrorHandle
        Dim strSql As String
        strSql = "exec dt_U8RM_BatchSetPromotionUseFlag '" & SqlText(AccountID) & "', '" & SqlText(PromotionIDs) & "', '" & SqlText(UseFlag) & "'"
        Conn.Execute(strSql)
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：批量设置促销组合启用／停用标志失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
        Else
            SetUseFlagForAll = True
            Exit Function
        End If
ErrorHandle:
        SetUseFlagForAll = False
        If Trim(strErr) = "" Then
            strErr = "内部错误：批量设置促销组合启用／停用标志失败！" & vbCrLf & "详细信息：" & Err.Description
        End If
    End Function
End Class
