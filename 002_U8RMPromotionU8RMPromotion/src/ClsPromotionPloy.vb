' A COM+ component that needs a transaction and serves promotion operations to callers that pass a
' UserInfo string. The operations are connection lookup, reading user-defined item rows, matching
' imported item codes, and enabling or disabling promotion units. Most public methods get an ADO
' connection from UDRP_Helpers.GetConn and return results through the ByRef outXmlData and
' ErrDesc. They end by voting on the transaction with SetComplete or SetAbort.
' SetUsedPromotionUnit checks its XML input and confirms each unit with PromotionUnitIsExist, then
' updates flags through SetUseFlag_Batch or SetUseFlag. ImportItemCondition uses ADO.NET through
' UDataProvider instead, and adds item IDs and names to the caller's XML.
Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Xml

<Transaction(System.EnterpriseServices.TransactionOption.Required), _
ProgId("U8RM_Promotion.ClsPromotionPloy"), ComClass(ClsPromotionPloy.ClassId, ClsPromotionPloy.InterfaceId, ClsPromotionPloy.EventsId)> _
Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent

#Region " COM 注册函数 "
    Private Const ErrUnknown As String = "未知错误"

    ''' <summary>
    ''' The ComClass attribute on the class reads these GUID constants to register the class, its
    ''' interface and its events interface for COM callers.
    ''' </summary>
    Public Const ClassId As String = "31318CB3-97BF-49A1-B92E-BD350AB7EAFE"
    Public Const InterfaceId As String = "DE917864-7F89-41D3-9292-9DE8D226AA0C"
    Public Const EventsId As String = "31318CB3-97BF-49A1-B92E-BD350AB7EAFE"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Activate()
    End Sub

    ''' <summary>
    ''' No value is assigned, so this returns the Boolean default False, and COM+ does not pool
    ''' instances.
    ''' </summary>
    Protected Overrides Function CanBePooled() As Boolean
    End Function

    Protected Overrides Sub Deactivate()
    End Sub

    ''' <summary>
    ''' The IsInTransaction guard means a vote is cast only when a COM+ transaction context exists.
    ''' </summary>
    Private Sub SetAbort()
        If ContextUtil.IsInTransaction Then ContextUtil.SetAbort()
    End Sub

    Private Sub SetComplete()
        If ContextUtil.IsInTransaction Then ContextUtil.SetComplete()
    End Sub

    ''' <summary>
    ''' The connection is closed and the local reference cleared before returning, so the caller
    ''' gets a closed Connection object; its connection string is also echoed in outXmlData as a Ret
    ''' element's MSG attribute.
    ''' </summary>
    Public Function GetConnObj(ByVal UserInfo As String, ByRef outXmlData As Object, ByRef ErrDesc As Object) As ADODB.Connection
        Dim strError As String          '错误信息
        Dim cnn As ADODB.Connection   '连接对象

        On Error GoTo SetComplete

        '调用公共函数获取连接字符串
        cnn = UDRP_Helpers.GetConn(UserInfo, strError)

        ' With Or, the success branch runs when a connection exists or when no error text came
        ' back. A Nothing connection with empty error text fails on ConnectionString and lands in
        ' the handler below.
        If (Not cnn Is Nothing) Or (strError = "") Then
            GetConnObj = cnn
            outXmlData = "<Ret MSG='" & cnn.ConnectionString & "'/>"
            ErrDesc = ""
            cnn.Close()
            cnn = Nothing
            SetComplete()
            Exit Function
        End If

' This label is both the On Error target and the fall-through when GetConn returns no connection
' with error text. It always ends by voting SetAbort despite its name.
SetComplete:
        '错误处理
        If Not (cnn Is Nothing) Then
            cnn.Close()
            cnn = Nothing
        End If

        ' Empty strError means a runtime error rather than a helper-reported one, so
        ' Err.Description is used and RaiseError is invoked; otherwise the helper's own message is
        ' returned trimmed.
        If (strError = "") Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "GetConnObj Function")
        Else
            ErrDesc = Trim(strError)
        End If
        GetConnObj = Nothing
        outXmlData = "<Ret MSG=''/>"
        Call SetAbort()

    End Function

    ''' <summary>
    ''' This follows the same flow as GetConnObj but reports success as True/False instead of
    ''' returning the connection object; the connection string still goes out in outXmlData.
    ''' </summary>
    Public Function GetConnStr(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim cnn As ADODB.Connection   '连接对象    
        Dim strError As String          '错误信息

        On Error GoTo SetComplete

        '调用公共函数获取连接字符串
        cnn = UDRP_Helpers.GetConn(UserInfo, strError)

        If (Not cnn Is Nothing) Or (strError = "") Then
            GetConnStr = True
            outXmlData = "<Ret MSG='" & cnn.ConnectionString & "'/>"
            ErrDesc = ""
            cnn.Close()
            cnn = Nothing
            SetComplete()
            Exit Function
        End If

SetComplete:
        '错误处理
        If Not (cnn Is Nothing) Then
            cnn.Close()
            cnn = Nothing
        End If

        If (strError = "") Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "GetConnStr Function")
        Else
            ErrDesc = Trim(strError)
        End If
        GetConnStr = False
        outXmlData = "<Ret MSG=''/>"
        Call SetAbort()

    End Function

    Public Function GetUserDefCaption(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim cnn As ADODB.Connection   '连接对象    
        Dim strError As String          '错误信息
        Dim rst As ADODB.Recordset      '记录集
        Dim AccountID As Object         '账套ID
        Dim strSQL As String            '执行SQL语句
        Dim ocm As ADODB.Command        '命令对象

        On Error GoTo SetComplete

        '调用公共函数获取连接字符串
        cnn = UDRP_Helpers.GetConn(UserInfo, strError)

        If (Not cnn Is Nothing) Or (strError = "") Then
            ' The account ID is resolved from UserInfo. Any error text it reports sends control to
            ' the handler, which then returns that text as ErrDesc.
            AccountID = UDRP_Helpers.GetOrgID(UserInfo, strError)

            If strError <> "" Then GoTo SetComplete

            ' Single quotes in the account ID are doubled before it is embedded, so an ID such as
            ' A'1 becomes 'A''1' in the SQL.
            strSQL = "select fintOrder, fchrDefItemName, fchrDefItemID from UserDef where fchrAccountID = '" & Replace(AccountID, "'", "''") & "' order by fintOrder"
            ocm = New ADODB.Command
            With ocm
                .ActiveConnection = cnn
                .CommandType = ADODB.CommandTypeEnum.adCmdText
                .CommandText = strSQL

                rst = .Execute
            End With
            ' The recordset is walked to EOF without reading any field, and the output still
            ' carries only the connection string.
            While Not rst.EOF
                rst.MoveNext()
            End While
            GetUserDefCaption = True
            outXmlData = "<Ret MSG='" & cnn.ConnectionString & "'/>"
            ErrDesc = ""
            cnn.Close()
            cnn = Nothing
            SetComplete()
            Exit Function
        End If

SetComplete:
        '错误处理
        If Not (cnn Is Nothing) Then
            cnn.Close()
            cnn = Nothing
        End If

        If (strError = "") Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "GetUserDefCaption Function")
        Else
            ErrDesc = Trim(strError)
        End If
        GetUserDefCaption = False
        outXmlData = "<Ret MSG=''/>"
        Call SetAbort()

    End Function
    ''' <summary>
    ''' The input XML holds rows whose col1 attribute is an item code. Codes found in the Item table
    ''' for the caller's account get Name and ID attributes, and the enriched document is returned
    ''' in StrOutXML. The function has no declared type and is never assigned, so callers read
    ''' results only through the ByRef arguments.
    ''' </summary>
    Public Function ImportItemCondition(ByVal UserInfo As String, ByVal StrInXML As Object, ByRef StrOutXML As Object, ByRef ErrDesc As Object)
        On Error GoTo errLine
        Dim oRst As DataTable
        Dim loginfoobj As Object
        Dim AccountID As String = ""
        Dim Conn As SqlClient.SqlConnection
        Dim connStr As String
        Dim XMLDoc As New Xml.XmlDocument
        Dim XMLAttr As Xml.XmlAttribute
        Dim XMLElement As Xml.XmlElement
        Dim XMLNodes As XmlNodeList
        Dim loopIndex As Integer
        Dim strError As String = ""
        Dim strID, strCode, strName As String
        Dim strWhere As String = ""
        Dim Sql As String = ""
        oRst = New DataTable

        ' A late-bound COM login object supplies the ADO.NET connection string. The connection is
        ' opened before strError is checked, so it is opened even when the account lookup reported
        ' a problem.
        loginfoobj = CreateObject("U8DRP_LoginInfo.LoginInfoC")
        AccountID = UDRP_Helpers.GetOrgID(UserInfo, strError)

        connStr = loginfoobj.getConn_NET(UserInfo, "", "", strError)
        Conn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(connStr)
        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(Conn)

        If strError = "" Then
            ' Clearing the resolver stops LoadXml from fetching external DTDs or entities.
            XMLDoc.XmlResolver = Nothing
            XMLDoc.LoadXml(StrInXML)
            ' Rows are taken as the children of the document's first node; an empty list is
            ' reported as having nothing to import.
            XMLNodes = XMLDoc.ChildNodes(0).ChildNodes
            If XMLNodes.Count = 0 Then
                strError = "无要导入的数据！"
            Else
                ' The loop starts at 2 and reads item loopIndex-1, so the first row is skipped.
                ' With four rows, items 1 to 3 are read. A row without a col1 attribute raises an
                ' error and goes to errLine; blank codes are ignored.
                For loopIndex = 2 To XMLNodes.Count
                    If Not String.IsNullOrEmpty(XMLNodes.Item(loopIndex - 1).Attributes("col1").Value.Trim()) Then
                        If Not String.IsNullOrEmpty(strWhere) Then
                            ' This builds a comma-separated quoted list for the IN clause. For
                            ' example, codes A01 and O'K become 'A01','O''K'.
                            strWhere = strWhere & ",'" & Replace(XMLNodes.Item(loopIndex - 1).Attributes("col1").Value, "'", "''") & "'"
                        Else
                            strWhere = strWhere & "'" & Replace(XMLNodes.Item(loopIndex - 1).Attributes("col1").Value, "'", "''") & "'"
                        End If
                    End If
                Next
                If String.IsNullOrEmpty(strWhere) Then
                    strError = "无要导入的数据！"
                Else
                    Sql = "SELECT fchrItemID,fchrItemCode,fchrItemName FROM Item WITH(NOLOCK) " & _
                          "WHERE fchrAccountID = '" & Replace(AccountID, "'", "''") & "' " & _
                          "AND fchrItemCode IN(" & strWhere & ")"
                    oRst = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Conn, Sql)
                    If oRst Is Nothing Then
                        strError = "没有与系统匹配的商品！"
                    Else
                        If oRst.Rows.Count = 0 Then
                            strError = "没有与系统匹配的商品！"
                        Else
                            For loopIndex = 0 To oRst.Rows.Count - 1
                                ' The database code is lowercased before the XPath lookup. XPath
                                ' comparison is case-sensitive, so only rows whose col1 text
                                ' equals the lowercased code get attributes.
                                strCode = UDRP_Helpers.NullToString(oRst.Rows(loopIndex).Item("fchrItemCode")).ToString.ToLower()
                                strID = UDRP_Helpers.NullToString(oRst.Rows(loopIndex).Item("fchrItemID")).ToString
                                strName = UDRP_Helpers.NullToString(oRst.Rows(loopIndex).Item("fchrItemName")).ToString
                                ' Items with an empty ID and codes with no matching row are
                                ' skipped, leaving those XML rows without Name or ID.
                                If String.IsNullOrEmpty(strID) Then Continue For
                                XMLElement = XMLDoc.SelectSingleNode("/Data/Row[@col1='" & strCode & "']")
                                If XMLElement Is Nothing Then Continue For
                                XMLAttr = XMLDoc.CreateAttribute("Name")
                                XMLAttr.Value = strName
                                XMLElement.SetAttributeNode(XMLAttr)
                                XMLAttr = XMLDoc.CreateAttribute("ID")
                                XMLAttr.Value = strID
                                XMLElement.SetAttributeNode(XMLAttr)
                            Next
                            ' StrOutXML is set only when at least one item row came back; on the
                            ' no-match paths it is left as the caller passed it.
                            StrOutXML = XMLDoc.OuterXml
                        End If
                    End If
                End If
            End If
        End If
        oRst = Nothing
        XMLDoc = Nothing
        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(Conn)
        Conn = Nothing

        ' Business-rule failures such as no data or no matching items reach this point with
        ' strError set. ErrDesc carries that message before RaiseError is invoked.
        If strError <> "" Then
            ErrDesc = Trim(strError)
            Call UDRP_Helpers.RaiseError(myUnhandledError, "ImportItemCondition Function")
        End If
        Exit Function
' Runtime errors land here. A message already built in strError takes precedence over
' Err.Description.
errLine:
        oRst = Nothing
        XMLDoc = Nothing
        Conn = Nothing

        If Trim(strError) = "" Then
            ErrDesc = Err.Description
        Else
            ErrDesc = strError
        End If
        Call UDRP_Helpers.RaiseError(myUnhandledError, "ImportItemCondition Function")

    End Function

    ''' <summary>
    ''' The input is a Data element whose PUID attribute holds comma-separated unit IDs and whose
    ''' UsedFlag is "0" or "1"; that flag is written straight into fbitNoUsed. For example,
    ''' PUID="P1, P2" and UsedFlag="1" split into P1 and P2 after trimming; each is checked for
    ''' existence, then the whole string "P1, P2" goes to the batch procedure.
    ''' </summary>
    Public Function SetUsedPromotionUnit(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim cnn As ADODB.Connection   '连接对象    
        Dim strError As String          '错误信息
        Dim doc As New MSXML2.DOMDocument
        Dim eleData As MSXML2.IXMLDOMElement
        Dim lngIndex As Integer
        Dim aryUnit As Object
        Dim flag As Boolean     '成功标志
        Dim AccountID As String

        On Error GoTo SetComplete

        '调用公共函数获取连接字符串
        cnn = UDRP_Helpers.GetConn(UserInfo, strError)

        If (Not cnn Is Nothing) Or (strError = "") Then
            '获取企业ID
            AccountID = UDRP_Helpers.GetOrgID(UserInfo, strError)
            If strError <> "" Then GoTo SetComplete

            '解析传入的XML文档
            doc.resolveExternals = False
            ' MSXML's loadXML returns False on a parse failure instead of raising, so a syntax
            ' error gets its own message.
            If Not doc.loadXML(inXmlData) Then
                strError = "XML文档语法错误！"
                GoTo SetComplete
            End If
            eleData = doc.selectSingleNode("Data")
            If eleData Is Nothing Then
                strError = "传入的XML数据不正确，请与系统管理员联系！"
                GoTo SetComplete
            End If

            '获取要进行操作的促销方式ID号
            Dim PromotionUnitID As String
            Dim PromotionUnitIDs As Object
            ' getAttribute returns Null for a missing attribute, which reaches .NET as DBNull;
            ' that case is treated like an empty value.
            If IsDBNull(eleData.getAttribute("PUID")) Then
                PromotionUnitIDs = ""
            Else
                PromotionUnitIDs = Trim(eleData.getAttribute("PUID"))
            End If
            If Trim(PromotionUnitIDs) = "" Then
                strError = "无法获取促销方式信息！"
                GoTo SetComplete
            End If
            PromotionUnitIDs = CStr(PromotionUnitIDs)
            aryUnit = Split(PromotionUnitIDs, ",")

            '获取要进行的操作类型：0-启用；1-禁用
            Dim UseFlag As String
            If IsDBNull(eleData.getAttribute("UsedFlag")) Then
                UseFlag = ""
            Else
                UseFlag = Trim(eleData.getAttribute("UsedFlag"))
            End If
            If Trim(UseFlag) = "" Then
                strError = "无法获取操作类型信息！"
                GoTo SetComplete
            End If
            ' Restricting UseFlag to "0" or "1" matters because SetUseFlag and SetUseFlag_Batch
            ' embed it in SQL without quotes.
            If (UseFlag <> "0") And (UseFlag <> "1") Then
                strError = "传入的启用/停用操作参数错误！"
                GoTo SetComplete
            End If

            ' At 8000 characters or fewer, every ID is checked for existence first and then one
            ' batch call updates them all. Longer lists skip the existence check and issue one
            ' UPDATE per ID.
            If Len(PromotionUnitIDs) <= 8000 Then

                '遍历每一行数据，检查每行的数据合法性---检查指定的促销方式是否存在
                For lngIndex = 0 To UBound(aryUnit)
                    PromotionUnitID = Trim(aryUnit(lngIndex))
                    flag = True
                    ' A missing unit returns False with no error text. The handler then takes its
                    ' system-error branch, whose description comes from Err and may be empty.
                    flag = PromotionUnitIsExist(cnn, AccountID, PromotionUnitID, strError)
                    If strError <> "" Then GoTo SetComplete
                    If Not flag Then
                        GoTo SetComplete
                    End If
                Next

                '批量设置促销方式启用／停用标志
                flag = SetUseFlag_Batch(cnn, AccountID, CStr(PromotionUnitIDs), UseFlag, strError)
                If strError <> "" Then GoTo SetComplete
                If Not flag Then
                    GoTo SetComplete
                End If

            Else
                '批量设置促销方式启用／停用标志
                For lngIndex = 0 To UBound(aryUnit)
                    PromotionUnitID = Trim(aryUnit(lngIndex))
                    flag = True
                    ' flag is set to True just before this test, so SetUseFlag runs for every ID
                    ' and only its error text can stop the loop.
                    If flag Then
                        flag = SetUseFlag(cnn, AccountID, PromotionUnitID, UseFlag, strError)
                        If strError <> "" Then GoTo SetComplete
                    End If
                Next
            End If

            cnn.Close()
            cnn = Nothing
            SetUsedPromotionUnit = True
            outXmlData = "<Ret MSG='' />"
            ErrDesc = ""
            SetComplete()
            Exit Function
        End If

SetComplete:
        '错误处理
        If Not (cnn Is Nothing) Then
            cnn.Close()
            cnn = Nothing
        End If

        If (strError = "") Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "SetUsedPromotionUnit Function")
        Else
            ErrDesc = Trim(strError)
        End If
        SetUsedPromotionUnit = False
        outXmlData = "<Ret MSG='' />"
        Call SetAbort()

    End Function

    ''' <summary>
    ''' The unit's current fbitNoUsed is read. When it is set (disabled), OpType "1" is rejected and
    ''' any other OpType returns True. When it is clear (enabled), "1" returns True and anything
    ''' else is rejected. A missing unit is reported as deleted.
    ''' </summary>
    Private Function VerifyUseFlag(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionUnitID As String, ByVal OpType As String, ByRef strErr As String) As Boolean
        On Error GoTo SetComplete
        Dim ocmSet As New ADODB.Command
        Dim rstSet As ADODB.Recordset
        Dim UsedFlag As Boolean                      '启用／停用标志
        Dim PromotionUnitCode As String                 '促销方式编码
        Dim PromotionUnitName As String                 '促销方式名称
        Dim strSQL As String

        strSQL = "Select fbitNoUsed,fchrPromotionUnitCode,fchrPromotionUnitName FROM PromotionUnit with(nolock) WHERE fchrAccountID='" & Replace(AccountID, "'", "''") & "' AND fchrPromotionUnitID='" & Replace(PromotionUnitID, "'", "''") & "'"

        With ocmSet
            .ActiveConnection = Conn
            .CommandType = ADODB.CommandTypeEnum.adCmdText
            .CommandText = strSQL
            rstSet = .Execute
        End With

        '检查记录集是否为空
        If rstSet.EOF Then
            VerifyUseFlag = False
            strErr = "要进行操作的促销方式不存在！它可能已经被其他操作员删除。"
            GoTo SetComplete
        End If

        ' Fields are read by position, so they must stay in the SELECT order: flag, code, name.
        PromotionUnitCode = CStr(rstSet.Fields(1).Value)        '促销方式编码
        PromotionUnitName = CStr(rstSet.Fields(2).Value)        '促销方式名称

        UsedFlag = CBool(rstSet.Fields(0).Value)                '更新前的启用／停用标志
        If UsedFlag Then          '更新前已经停用
            If OpType = "1" Then  '也是要停用，则不能重复操作
                strErr = "促销方式" & PromotionUnitName & "(" & PromotionUnitCode & ")已经停用，不能重复操作！"
                GoTo SetComplete
            End If
            '否则可以进行启用操作，因此是成功的
            VerifyUseFlag = True
        Else                      '更新前已经启用，则已经停用该促销方式
            If OpType = "1" Then  '也是要停用，则可以重复操作
                VerifyUseFlag = True
            Else                  '现在要进行启用操作，则不能重复操作
                strErr = "促销方式" & PromotionUnitName & "(" & PromotionUnitCode & ")已经启用，不能重复操作！"
                GoTo SetComplete
            End If
        End If

        ocmSet = Nothing
        Call UDRP_Helpers.CloseRecordSet(rstSet)

        Exit Function

' Rejections and runtime errors both return False here. A specific message already set in strErr
' is kept; otherwise a generic one with Err.Description is built.
SetComplete:
        ocmSet = Nothing
        Call UDRP_Helpers.CloseRecordSet(rstSet)
        VerifyUseFlag = False
        If Trim(strErr) = "" Then strErr = "内部错误：判断是否重复对促销方式启用／停用操作失败！" & vbCrLf & "详细信息：" & Err.Description

    End Function

    ''' <summary>
    ''' A count query decides the result: 1 returns True, 0 returns False with no error text, and
    ''' more than 1 returns False with a duplicate-unit message.
    ''' </summary>
    Private Function PromotionUnitIsExist(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionUnitID As String, ByRef strErr As String) As Boolean
        On Error GoTo SetComplete
        Dim ocmSet As New ADODB.Command        '命令
        Dim rstSet As ADODB.Recordset          '记录集
        Dim strSQL As String                   '执行SQL语句

        Dim lngCnt As Short                    '数量

        strSQL = "SELECT count(0) FROM PromotionUnit with(nolock) WHERE fchrAccountID='" & Replace(AccountID, "'", "''") & "' AND fchrPromotionUnitID='" & Replace(PromotionUnitID, "'", "''") & "'"

        With ocmSet
            .ActiveConnection = Conn
            .CommandType = ADODB.CommandTypeEnum.adCmdText
            .CommandText = strSQL
            rstSet = .Execute
        End With

        '检查记录集是否为空
        If rstSet.EOF Then
            PromotionUnitIsExist = False
            strErr = "记录集为空！"

            GoTo SetComplete
        Else
            ' The count is converted to Short, so a count above 32767 raises an overflow and goes
            ' to the handler.
            lngCnt = CShort(CStr(rstSet.Fields(0).Value))        '数量
        End If

        If lngCnt = 1 Then          '已经存在,则不需要再次插入
            PromotionUnitIsExist = True
        ElseIf lngCnt = 0 Then
            PromotionUnitIsExist = False
        Else
            PromotionUnitIsExist = False
            strErr = "数据错误：当前账套存在重复的促销方式！"
            GoTo SetComplete
        End If

        ocmSet = Nothing
        Call UDRP_Helpers.CloseRecordSet(rstSet)

        Exit Function

SetComplete:
        ocmSet = Nothing
        Call UDRP_Helpers.CloseRecordSet(rstSet)
        PromotionUnitIsExist = False
        If Trim(strErr) = "" Then strErr = "内部错误：判断当前促销方式是否存在错误！" & vbCrLf & "详细信息：" & Err.Description

    End Function

    ''' <summary>
    ''' UseFlag is concatenated unquoted, so it depends on the caller's check that it is "0" or "1".
    ''' The UPDATE also refreshes fchrTimeStamp as a style-121 date string and fdtmLastModifyTime.
    ''' </summary>
    Private Function SetUseFlag(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionUnitID As String, ByVal UseFlag As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrLine

        Dim strUpdate As String         '更新记录语句

        '设置启用/停用标志
        strUpdate = "UPDATE PromotionUnit SET fbitNoUsed = " & UseFlag & ", fchrTimeStamp = CONVERT(nvarchar(50),GETDATE(),121), fdtmLastModifyTime = GETDATE() WHERE fchrAccountID = '" & Replace(AccountID, "'", "''") & "' AND fchrPromotionUnitID = '" & Replace(PromotionUnitID, "'", "''") & "'"
        Conn.Execute(strUpdate)

        ' Any entry in the connection's Errors collection counts as failure; the description of
        ' its first entry is reported and control falls into ErrLine to return False.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：设置促销方式启用／停用标志失败！" & vbCrLf & "详细信息：" & Conn.Errors.Item(0).Description
        Else
            SetUseFlag = True
            Exit Function
        End If

ErrLine:
        SetUseFlag = False
        If Trim(strErr) = "" Then strErr = "内部错误：设置促销方式启用／停用标志失败！" & vbCrLf & "详细信息：" & Err.Description

    End Function

    Private Function SetUseFlag_Batch(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionUnitIDs As String, ByVal UseFlag As String, ByRef strErr As String) As Boolean
        On Error GoTo ErrLine

        Dim strUpdate As String         '更新记录语句

        '批量设置启用/停用标志
        strUpdate = "exec dt_U8RM_BatchSetPromotionUnitUseFlag '" & Replace(AccountID, "'", "''") & "', '" & Replace(PromotionUnitIDs, "'", "''") & "', " & UseFlag
        Conn.Execute(strUpdate)

        ' As in SetUseFlag, any ADO error entry makes this return False with the first entry's
        ' description.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：批量设置促销方式启用／停用标志失败！" & vbCrLf & "详细信息：" & Conn.Errors.Item(0).Description
        Else
            SetUseFlag_Batch = True
            Exit Function
        End If

ErrLine:
        SetUseFlag_Batch = False
        If Trim(strErr) = "" Then strErr = "内部错误：批量设置促销方式启用／停用标志失败！" & vbCrLf & "详细信息：" & Err.Description

    End Function

End Class
