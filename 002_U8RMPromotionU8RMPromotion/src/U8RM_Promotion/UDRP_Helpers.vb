' Provides shared helpers for data-service code: reading attributes from login XML strings,
' opening ADO connections from connection strings supplied by a late-bound login COM component,
' running SQL text, turning recordsets into XML elements, and mapping Null, Nothing or empty
' values to defaults. Most routines report problems through a ByRef error-text parameter rather
' than by raising. Unexpected runtime errors in the login and connection helpers go through
' RaiseError, which adds Err.Source and module and procedure names and writes the result to the
' application log. The module-level myUnhandledError string is passed as the module name in those
' calls, so it should be set before they run. GetSysConn fills connections and a login object that
' the caller creates, while GetConn and GetEntConn create and return their own connection.
Imports U8RM_Promotion.U8RM_Promotion
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace Global.U8RM_Promotion
Module UDRP_Helpers
    '自定义异常信息，在发生未预知的系统错误时弹出
    Public myUnhandledError As String
    '一次从后台数据服务获取的最大记录数量,对应配置文件中的PageSize项
    Public Const DEFAULT_PageSize As Integer = 500000

    ''' <summary>
    ''' Win32 call that writes the local clock into the SYSTEMTIME structure declared at the end of
    ''' this module. It is passed ByRef so the API can fill the caller's variable.
    ''' </summary>
    Public Declare Sub GetLocalTime Lib "kernel32" Alias "GetLocalTime" (ByRef lpSystemTime As SYSTEMTIME)

    ''' <summary>
    ''' Builds a local timestamp down to milliseconds by joining the SYSTEMTIME fields with
    ''' separators. No field is zero-padded, so a time of 09:05:03.007 renders as "9:5:3.7". The
    ''' text therefore has no fixed width and does not sort in time order.
    ''' </summary>
    Public Function getMSElTime() As String
        Dim ds As SYSTEMTIME
        GetLocalTime(ds)
        getMSElTime = ds.wYear & "-" & ds.wMonth & "-" & ds.wDay & " " & ds.wHour & ":" & ds.wMinute & ":" & ds.wSecond & "." & ds.wMilliseconds
    End Function

    '########################################################################################################################################################
    '函数名称 : RaiseError
    '功    能 :  Error处理方法
    '参数说明 :
    '           1. 模块名称-----------------module_Renamed
    '           2. 方法名称-----------------functionName
    '说    明 : 将其包含在一个自定义错误处理函数中，放在事件过程或函数过程的 End 语句之后，并通过 RaiseError 方法引发一个自定义的错误代码
    '########################################################################################################################################################
    Public Sub RaiseError(ByRef module_Renamed As String, ByRef functionName As String)
        ' Reads Err.Number and Err.Description at the moment of the call, so it must run inside an
        ' error handler before anything resets Err. It only logs and does not re-raise, so control
        ' returns to the handler that called it.
        Call logError(Err.Number, GetErrSourceDescription(module_Renamed, functionName), Err.Description)
    End Sub
    '########################################################################################################################################################
    '函数名称 : GetErrSourceDescription
    '功    能 :  Error处理方
    '参数说明 :
    '           1. 模块名称-----------------modName
    '           2. 方法名称-----------------procName
    '返 回 值 :  错误描述
    '说    明 :
    '########################################################################################################################################################
    Private Function GetErrSourceDescription(ByRef modName As String, ByRef procName As String) As String
        ' Produces Err.Source, a line break, then the bracketed module and procedure names. For
        ' example, source "S", module "M" and procedure "P" give "S" + CRLF + "[M].[P]".
        GetErrSourceDescription = Err.Source & vbCrLf & "[" & modName & "]." & "[" & procName & "]"
    End Function
    '########################################################################################################################################################
    '函数名称 : logError
    '功    能 :  错误处理
    '参数说明 :
    '           1. 错误号-----------------errNum
    '           2. 错误源-----------------Source
    '           3. 错误错述-----------------Description
    '
    '返 回 值 :  NA
    '说    明 :
    '########################################################################################################################################################
    Private Sub logError(ByRef errNum As Integer, ByRef Source As String, ByRef Description As String)
        ' Writes a single entry through My.Application.Log, so where the text ends up depends on
        ' the application's configured log listeners. Number, description and source each get
        ' their own lines, separated by blank lines.
        My.Application.Log.WriteEntry(vbCrLf & "An error has occured in Cydadex." & vbCrLf & "Error Number:" & errNum & _
            vbCrLf & vbCrLf & "Description:" & vbCrLf & Description & vbCrLf & vbCrLf & "Source: " & vbCrLf & Source & vbCrLf)
    End Sub
    '########################################################################################################################################################
    '函数名称 : GetUserName
    '功    能 :  从UserInfo信息字符串中获取登录用户名称
    '参数说明 :
    '           1. 包含用户信息的XML字符串--------  UserInfo
    '           0. 获取数据的过程中产生的错误------ strErr
    '                <UserInfo UserName='abcd' UserID='KSSS' OrgID='0011' DataSourceName='U8_001' />
    '返 回 值 :  字符串：  登录到访问数据服务的用户ID
    '说    明 :  用户信息由系统在"登录模块"根据登录用户输入的信息中获取
    '########################################################################################################################################################
    Public Function GetUserName(ByVal UserInfo As String, ByRef strErr As String) As String
        ' Parses UserInfo with MSXML and returns the attribute literally named "name" on the root
        ' element. Results differ by path: success returns the value with strErr blank; an empty
        ' attribute returns Nothing with a specific message; a parse failure or runtime error
        ' returns "" with a message.
        On Error GoTo GetUserNameError
        strErr = ""
        Dim UserName As String
        Dim xmlDomUserInfo As New MSXML2.DOMDocument
        Dim orgNode As MSXML2.IXMLDOMElement

        ' A parse failure sets strErr but does not exit. Execution falls into GetUserNameError
        ' below, where the nonblank strErr causes the handler to replace it with the generic
        ' operator-information message.
        If xmlDomUserInfo.loadXML(UserInfo) = False Then
            strErr = "输入的XML格式用户信息字符串不正确"
        Else
            orgNode = xmlDomUserInfo.documentElement
            ' MSXML's getAttribute yields a Null variant for a missing attribute, and that arrives
            ' here as DBNull. The IsDBNull test turns it into "".
            UserName = IIf(IsDBNull(orgNode.getAttribute("name")), "", orgNode.getAttribute("name"))
            xmlDomUserInfo = Nothing
            orgNode = Nothing
            ' An empty name exits without assigning the function result, so the caller gets
            ' Nothing and has to rely on strErr.
            If UserName = "" Then
                strErr = "请在用户信息字符串指定登录用户名称！"
                Exit Function
            Else
                GetUserName = UserName
                Exit Function
            End If
        End If
GetUserNameError:
        ' A blank strErr means a runtime error jumped here, so its description is returned and
        ' logged. Otherwise the only way in is the fall-through from a failed load, and that
        ' message is overwritten.
        If Trim(strErr) = "" Then
            strErr = Err.Description
            RaiseError(myUnhandledError, "GetUserName Function")
        Else
            strErr = "操作员信息错误或未知系统错误，请重新登陆连接。"
        End If
        xmlDomUserInfo = Nothing
        orgNode = Nothing
        GetUserName = ""
    End Function
    '########################################################################################################################################################
    '函数名称 : GetUserID
    '功    能 :  从UserInfo信息字符串中获取登录用户ID
    '参数说明 :
    '           1. 包含用户信息的XML字符串--------  UserInfo
    '           0. 获取数据的过程中产生的错误------ strErr
    '               <UserInfo UserName='abcd' UserID='KSSS' OrgID='0011' DataSourceName='U8_001' />
    '返 回 值 :  字符串：  登录到访问数据服务的用户ID
    '说    明 :  用户信息由系统在"登录模块"根据登录用户输入的信息中获取
    '########################################################################################################################################################
    Public Function GetUserID(ByVal UserInfo As String, ByRef strErr As String) As String
        ' Delegates entirely to the GetUserID method of a login component created late-bound from
        ' its ProgID. Arguments go positionally as user info, error text and two empty strings, so
        ' the component's parameter order must match.
        On Error GoTo GetUserIDError
        strErr = ""
        Dim xmlDomUserInfo As Object
        xmlDomUserInfo = CreateObject("U8DRP_LoginInfo.LoginInfoC")
        GetUserID = xmlDomUserInfo.GetUserID(UserInfo, strErr, "", "")
        ' Both branches do the same thing: release the component and return. The component's
        ' result and any strErr text pass through to the caller unchanged.
        If Trim(strErr) <> "" Then
            xmlDomUserInfo = Nothing
            Exit Function
        Else
            xmlDomUserInfo = Nothing
            Exit Function
        End If

GetUserIDError:
        ' Reached only on a runtime error, for example CreateObject failing when the ProgID is not
        ' registered. In that case xmlDomUserInfo is still Nothing, which is why the release below
        ' is guarded.
        If Trim(strErr) = "" Then
            strErr = Err.Description
            RaiseError(myUnhandledError, "GetUserID Function")
        Else
            strErr = "操作员信息错误或未知系统错误，请重新登陆连接。"
        End If
        If Not xmlDomUserInfo Is Nothing Then
            xmlDomUserInfo = Nothing
        End If
        GetUserID = ""
    End Function
    '########################################################################################################################################################
    '函数名称 : GetXMLNodeValue
    '功    能 :  获取xml子节点的属性值
    '参数说明 :
    '           1. xml对象--------------------------------   objXmlNode
    '           2. 节点名称--------------------------------   NodeName
    '
    '返 回 值 :  属性值
    '说    明 :  objXmlNode是NodeName的父节点
    '########################################################################################################################################################
    Public Function GetXMLNodeValue(ByRef objXmlNode As MSXML2.IXMLDOMNode, ByRef NodeName As Object) As Object
        ' Treats NodeName as an XPath evaluated relative to objXmlNode, takes the first match, and
        ' returns its Value attribute. A null parent returns Nothing and no match returns "". The
        ' match must be an element because it is assigned to an element-typed variable.
        Dim objNode As MSXML2.IXMLDOMElement
        If objXmlNode Is Nothing Then Exit Function
        objNode = objXmlNode.selectSingleNode(NodeName)
        If objNode Is Nothing Then
            GetXMLNodeValue = ""
        Else
            ' If the matched element has no Value attribute, the result is the Null that
            ' getAttribute returns, not "".
            GetXMLNodeValue = objNode.getAttribute("Value")
        End If
        objNode = Nothing
    End Function
    '########################################################################################################################################################
    '函数名称 : GetGUID
    '功    能 :  获取GUID
    '参数说明 :
    '           1. 数据库连接对象------------  cnn
    '
    '返 回 值 :  GUID值
    '说    明 :  使用数据库的NewID()函数产生GUID，不受SQL服务器的限制
    '########################################################################################################################################################
    Public Function GetGUID(ByRef cnn As ADODB.Connection) As Object
        ' Asks the server for one NEWID() value, using cursor type 1 (keyset) and lock type 1
        ' (read-only). The result comes from the first column of the single returned row. cnn must
        ' already be open.
        Dim rs As New ADODB.Recordset
        rs.Open("select NewID()", cnn, 1, 1)
        GetGUID = rs(0).Value
        rs = Nothing
    End Function
    '########################################################################################################################################################
    '函数名称 : GetFieldName
    '功    能 :  查找指定记录集中指定的值的字段值
    '参数说明 :
    '           1. 目标记录集------------   rs
    '           2. 值--------------------   sKey
    '           3. 返回值字段名---------   FieldName
    '
    '返 回 值 :  指定的字段的值
    '说    明 :
    '########################################################################################################################################################
    Public Function GetFieldName(ByRef rs As ADODB.Recordset, ByVal sKey As String, ByVal FieldName As String) As String
        ' Scans the whole recordset linearly for the first row whose fchrNodeName equals sKey,
        ' then returns that row's FieldName column with Null mapped to "". An empty key, an empty
        ' field name, or no match returns Nothing.
        If sKey = "" Then Exit Function
        If FieldName = "" Then Exit Function
        Dim sValue As Object
        ' The cursor is rewound before the scan and again after it, so any row position the caller
        ' held is lost.
        rs.MoveFirst()
        Do While Not rs.EOF
            ' The match always uses the fixed column fchrNodeName, whatever FieldName is, so every
            ' recordset passed here must have that column.
            If rs.Fields("fchrNodeName").Value = sKey Then
                sValue = rs.Fields(FieldName).Value
                GetFieldName = NullToString(sValue)
                Exit Do
            End If
            rs.MoveNext()
        Loop
        rs.MoveFirst()
    End Function
    '########################################################################################################################################################
    '函数名称 : GetFieldNameEx
    '功    能 :  查找指定记录集中指定的值的字段值
    '参数说明 :
    '           1. 目标记录集------------   rs
    '           2. 值--------------------   sKey
    '           3. 返回值字段名---------   FieldName
    '           4. 返回值字段类型-------   FieldType
    '返 回 值 :  指定的字段的值
    '说    明 :
    '########################################################################################################################################################
    Public Function GetFieldNameEx(ByRef rs As ADODB.Recordset, ByVal sKey As String, ByVal FieldName As String, ByRef FieldType As String) As String
        ' Uses the same scan as GetFieldName. On a match it also returns the row's fchrType
        ' through FieldType, with Null mapped to "". If no row matches, FieldType keeps whatever
        ' the caller passed in.
        If sKey = "" Then Exit Function
        If FieldName = "" Then Exit Function
        Dim sValue As Object
        rs.MoveFirst()
        Do While Not rs.EOF
            If rs.Fields("fchrNodeName").Value = sKey Then
                sValue = rs.Fields(FieldName).Value
                GetFieldNameEx = NullToString(sValue)
                sValue = rs.Fields("fchrType").Value
                FieldType = NullToString(sValue)
                Exit Do
            End If
            rs.MoveNext()
        Loop
        rs.MoveFirst()
    End Function
    '########################################################################################################################################################
    '函数名称 : CloseRecordSet
    '功    能 :  关闭recordset
    '参数说明 :
    '           1. 目标记录集------------   rs
    '
    '返 回 值 :  NA
    '说    明 :
    '########################################################################################################################################################
    Public Sub CloseRecordSet(ByRef rs As ADODB.Recordset)
        ' State 0 is adStateClosed, so any other state is closed first. Because rs is ByRef, the
        ' caller's variable is also set to Nothing, and later calls on it will fail. rs itself
        ' must not be Nothing, since State is read first.
        If rs.State <> 0 Then rs.Close()
        rs = Nothing
    End Sub
    '########################################################################################################################################################
    '函数名称 : ClearVariant
    '功    能 :  清除组件引用 和数据库连接
    '参数说明 :
    '           1. 用户连接对象------------   m_userConn
    '           2. 系统连接对象------------   m_sysConn
    '           3. 登录信息对象------------   m_objLoginInfo
    '
    '返 回 值 :  Null
    '说    明 :
    '########################################################################################################################################################
    Public Function ClearVariant(ByRef m_userConn As ADODB.Connection, ByRef m_sysConn As ADODB.Connection, ByRef m_objLoginInfo As Object) As Object
        ' Only drops the three references. Because the parameters are ByRef, the caller's
        ' variables become Nothing. The connections are not closed here, so callers needing an
        ' orderly shutdown should close them beforehand.
        m_userConn = Nothing
        m_sysConn = Nothing
        m_objLoginInfo = Nothing
    End Function
    '########################################################################################################################################################
    '函数名称 : GetSysConn
    '功    能 :  获取当前用户的数据库连接:系统库和帐套库
    '参数说明 :
    '           1. 连接字符串------------   Constr
    '           2. 错误信息描述----------   ErrDesc
    '           3. 业务单据连接对象------   m_userConn
    '           4. 系统管理连接对象------   m_sysConn
    '           5. 登录信息对象----------   m_objLoginInfo
    '           6. 用户ID----------------   m_UserID
    '
    '返 回 值 :  Null
    '说    明 :
    '########################################################################################################################################################
    Public Function GetSysConn(ByRef Constr As String,
                               ByRef ErrDesc As Object,
                               ByRef m_userConn As ADODB.Connection,
                               ByRef m_sysConn As ADODB.Connection,
                               ByRef m_objLoginInfo As Object,
                               ByRef m_UserID As String) As Object
        ' Opens two caller-supplied connections in a fixed order: m_sysConn against the system
        ' database first, then m_userConn against the business database. Both connection strings
        ' come from the late-bound m_objLoginInfo, and m_UserID is set last. Constr is XML whose
        ' root carries databaseid, AppID and FunctionID attributes. Any failure comes back in
        ' ErrDesc, and connections opened before the failure stay open.
        Dim xmlSourceServerConnect As New MSXML2.DOMDocument

        On Error GoTo sysConnError
        ' An empty Constr stops with a message before any connection object is touched.
        If Constr = "" Then
            ErrDesc = "连接没有,错误."
            Exit Function
        End If
        If xmlSourceServerConnect.loadXML(Constr) = False Then
            ErrDesc = "Load连接XML错误."
            Exit Function
        End If

        Dim applyId, templateDBID As String
        templateDBID = NullToString(xmlSourceServerConnect.documentElement.getAttribute("databaseid"))
        applyId = NullToString(xmlSourceServerConnect.documentElement.getAttribute("AppID"))
        Dim FunctionID As String
        ' A FunctionID is wrapped as a SQL literal, so F01 becomes 'F01'. An absent one becomes
        ' the bare word Null.
        FunctionID = NullToString(xmlSourceServerConnect.documentElement.getAttribute("FunctionID"))

        If FunctionID <> "" Then
            FunctionID = "'" & FunctionID & "'"
        Else
            FunctionID = "Null"
        End If

        ' Client-side cursors and 600-second connect and command timeouts are applied to both
        ' connections before either one is opened.
        m_sysConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        m_sysConn.ConnectionTimeout = 600
        m_sysConn.CommandTimeout = 600

        m_userConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        m_userConn.ConnectionTimeout = 600
        m_userConn.CommandTimeout = 600

        '打开系统管理库
        Dim str_con As String
        ' State 1 is adStateOpen. An already-open connection is closed so it can be reopened with
        ' the string requested below.
        If m_sysConn.State = 1 Then m_sysConn.Close()

        ' The request XML asks for the template connection for this database and application. For
        ' example, databaseid D and AppID A give <In type='0' did='D' AppID='A'/>. ErrDesc travels
        ' ByRef through the late-bound call, and any nonblank text aborts before Open.
        str_con = m_objLoginInfo.getTemplateConn(Constr, "<In type='0' did='" & templateDBID & "' AppID='" & applyId & "'/>", "", ErrDesc)
        If ErrDesc <> "" Then
            Exit Function
        End If
        m_sysConn.Open(str_con, "", "")
        '打开用户业务库
        If m_userConn.State = 1 Then
            m_userConn.Close()
        End If

        ' The user connection string comes from the login object's GetConn, using the same
        ' argument order as GetUserID below: input, error text, then two empty strings.
        str_con = m_objLoginInfo.GetConn(Constr, ErrDesc, "", "")
        If ErrDesc <> "" Then
            Exit Function
        End If
        m_userConn.Open(str_con, "", "")
        ' Any error text from this call lands in ErrDesc, but the function returns normally either
        ' way, so callers must check ErrDesc after a seemingly complete run.
        m_UserID = m_objLoginInfo.GetUserID(Constr, ErrDesc, "", "")
        xmlSourceServerConnect = Nothing
        Exit Function

' Any runtime error, including a failed Open, ends here with a system-error prefix followed by
' Err.Description. Connections already opened are not closed.
sysConnError:
        xmlSourceServerConnect = Nothing
        ErrDesc = "系统错误：取系统连接错误.错误描述为:" & Err.Description
    End Function
    '########################################################################################################################################################
    '函数名称 : ExecCommand
    '功    能 : 执行语句，返回受影响的行
    '参数说明 :
    '           1. 执行的SQL语句-------- Sql
    '           2. 连接对象------------  oConn
    '           3. 错误信息------------  ErrDesc
    '
    '返 回 值 : 受影响的行
    '说    明 :
    '########################################################################################################################################################
    Public Function ExecCommand(ByVal Sql As String, ByRef oConn As ADODB.Connection, ByRef ErrDesc As Object) As Object '返回受影响的行
        ' Runs Sql as command text on oConn with a 600-second timeout and returns what
        ' Command.Execute returns. That is a Recordset object, which ADO leaves closed for
        ' statements that return no rows. Provider messages are then gathered into ErrDesc.
        Dim cmd As New ADODB.Command
        Dim i As Short
        On Error GoTo Execommand_Error
        ErrDesc = ""
        With cmd
            .let_ActiveConnection(oConn)
            .CommandText = Sql
            .CommandType = ADODB.CommandTypeEnum.adCmdText
            .CommandTimeout = 600
            ExecCommand = .Execute()
        End With
        cmd = Nothing

        ' Every entry in oConn.Errors, warnings included, is appended with a ";" separator. With
        ' no entries, Count - 1 is -1 and the loop body never runs.
        For i = 0 To (oConn.Errors.Count - 1)
            ErrDesc = ErrDesc & oConn.Errors.Item(i).Description & ";"
        Next

        ' Clearing the collection keeps these messages from showing up again after the next
        ' command on the same connection.
        oConn.Errors.Clear()
        If ErrDesc <> "" Then
        End If
        Exit Function
Execommand_Error:
        cmd = Nothing
        ' On a runtime error the result is Nothing. Straight apostrophes in the message become the
        ' full-width ’, so the returned text contains no ' character.
        ErrDesc = "错误:" & Replace((Err.Description), "'", "’", , , CompareMethod.Text)
        Exit Function
    End Function
    '########################################################################################################################################################
    '函数名称 : getUserInfoAttrib
    '功    能 :  从用户信息字符串中获取登录用户信息字段
    '参数说明 :
    '           1. 用户信息字符串------------   strUserInfo
    '           2. 字段名--------------------   strAttribName
    '           3. 错误信息------------------   ErrDesc
    '
    '返 回 值 :  字段的值
    '说    明 :
    '	 	<UserInfo UserName='abcd' UserID='MIS001' UFTSID='5'
    '			UFDataDSN='UFDATA_001_2004' UFSystemDSN='UFSystem'/>
    '########################################################################################################################################################
    Public Function getUserInfoAttrib(ByVal strUserInfo As String, ByVal strAttribName As String, ByRef ErrDesc As Object) As String
        ' Parses with the MSXML 4.0 document class and returns the named attribute of the root
        ' element, with Null mapped to "". A parse failure sets ErrDesc and returns Nothing. On
        ' success ErrDesc is left untouched, so callers should clear it beforehand.
        Dim xmlua As New MSXML2.DOMDocument40
        Dim strRet As Object

        If xmlua.loadXML(strUserInfo) = False Then
            ErrDesc = "xml不能装载UserInfo。"
        Else
            strRet = xmlua.documentElement.getAttribute(strAttribName)
            getUserInfoAttrib = NullToString(strRet)
        End If
    End Function
    '########################################################################################################################################################
    '函数名称 : rsToElement
    '功    能 :  记录集转化为一组 XML节点 ，并将其插入到一个 XML节点中
    '参数说明 :
    '           1. 记录集------------ tRs
    '           2. XML节点------------ Root
    '           3. 节点名称-----------  sDetailName
    '
    '返 回 值 :  Null
    '说    明 :
    '########################################################################################################################################################
    Public Function rsToElement(ByRef tRs As ADODB.Recordset, ByRef Root As MSXML2.IXMLDOMElement, ByVal sDetailName As String) As Object
        ' Walks tRs from its current row to EOF and appends one child element per row to Root.
        ' Each element is named sDetailName and gets one attribute per field, with Null written as
        ' "". For example, a row Code=A1, Qty=Null with sDetailName "Item" becomes <Item Code="A1"
        ' Qty=""/>.
        Dim fld As ADODB.Field

        Do While Not tRs.EOF

            Dim itemTable As MSXML2.IXMLDOMElement
            ' Elements are created through Root.ownerDocument, so Root must already belong to a
            ' document. The recordset is left at EOF, so rewind it before reading it again.
            itemTable = Root.ownerDocument.createElement(sDetailName)
            For Each fld In tRs.Fields
                itemTable.setAttribute(fld.Name,
                                       NullToString(fld.Value))
            Next
            Root.appendChild(itemTable)
            tRs.MoveNext()
        Loop
    End Function
    '########################################################################################################################################################
    '函数名称 : VariantToNull
    '功    能 :  字段变空
    '参数说明 :
    '           1. 被判断的值------------ value
    '
    '返 回 值 :  Null
    '说    明 :  如果为空，则返回Null
    '########################################################################################################################################################
    Public Function VariantToNull(ByRef value As Object) As Object
        ' Maps Nothing, DBNull and empty text to DBNull.Value, and returns non-empty text
        ' unchanged. The DBNull test has to come before the comparison with "", because late-bound
        ' = between DBNull and a string raises an error.
        If IsNothing(value) Then
            VariantToNull = DBNull.Value
        ElseIf IsDBNull(value) Then
            VariantToNull = DBNull.Value
        ElseIf value = "" Then
            VariantToNull = DBNull.Value
        Else
            VariantToNull = value
        End If
    End Function
    '########################################################################################################################################################
    '函数名称 : VariantToZero
    '功    能 : 变空为0
    '参数说明 :
    '           1. 被判断的值--------- value

    '返 回 值 :
    '说    明 :  如果值为空，则返回零，否则返回原值
    '########################################################################################################################################################
    Public Function VariantToZero(ByRef value As Object) As Object
        ' Applies the same ordered tests as VariantToNull, but returns 0 instead of DBNull.Value
        ' for Nothing, DBNull or empty text.
        If IsNothing(value) Then
            VariantToZero = 0
        ElseIf IsDBNull(value) Then
            VariantToZero = 0
        ElseIf value = "" Then
            VariantToZero = 0
        Else
            VariantToZero = value
        End If
    End Function
    '########################################################################################################################################################
    '函数名称 : GetSubString
    '功    能 :  查找subString在mainString中最小长度的,并将其转化为 String 数组
    '参数说明 :
    '           1. 被查找的字符串--------- subString
    '           2. 主体字符串--------- MainString
    '           3. 保存被查找的字符串的数组--------- arrList
    '           4. 返回最少长度--------- GetSubString

    '返 回 值 :  Null
    '说    明 :
    '########################################################################################################################################################
    Public Function GetSubString(ByVal subString As String, ByVal MainString As String, ByRef arrList As Object) As Short
        ' Splits MainString on each exact (case-sensitive) occurrence of subString and puts the
        ' pieces in arrList. The return value is the index of the last piece, which equals the
        ' number of separators found. If either string is empty, it returns 0 and a one-slot array
        ' holding MainString.
        Dim i As Integer
        Dim intPos As Integer
        Dim arrTemp(0) As Object
        arrTemp(0) = MainString

        If MainString = "" Or subString = "" Then
            GetSubString = 0
            arrList = VB6.CopyArray(arrTemp)
            Exit Function
        End If
        intPos = Len(MainString)

        Dim TempString As String
        TempString = MainString

        ' Starts with two slots. When no separator is found at all, arrList keeps that second slot
        ' set to Nothing while the result is 0.
        ReDim Preserve arrTemp(i)
        ReDim Preserve arrTemp(i + 1)

        Do While intPos > 0

            intPos = InStr(1, TempString, subString, CompareMethod.Binary)
            If intPos = 0 Then
                arrTemp(i) = TempString
                GetSubString = i
                arrList = VB6.CopyArray(arrTemp)
                Exit Function
            End If

            ' Traced with "," on "a,b,c": piece "a" leaves "b,c", piece "b" leaves "c", and then
            ' no match stores "c" and returns 2. A trailing separator, as in "a,", ends with an
            ' empty last piece and returns 1.
            arrTemp(i) = Mid(TempString, 1, intPos - 1)
            ' The remainder is computed by length: the piece plus one separator is removed from
            ' the left. For example, 5 - 1 - 1 = 3 characters of "a,b,c" gives "b,c".
            TempString = Right(TempString, Len(TempString) - Len(arrTemp(i)) - Len(subString))
            i = i + 1
            ' The array grows by one slot per piece found, so the slot needed on the next pass
            ' always exists.
            If i > UBound(arrTemp) Then ReDim Preserve arrTemp(i)
        Loop
        arrList = VB6.CopyArray(arrTemp)
        Exit Function
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToString
    '功    能 :  变空为""
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :     “”
    '说    明 :  如果Null，则变为空。否则，返回原值
    '########################################################################################################################################################
    'null 变空
    Public Function NullToString(ByRef varValue As Object) As Object

        ' DBNull and Nothing both become "". Any other value comes back unchanged with its own
        ' type, so an Integer 5 stays 5 and is not converted to text.
        NullToString = IIf(IsDBNull(varValue), "", varValue)
        NullToString = IIf(IsNothing(NullToString), "", NullToString)
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToBool
    '功    能 :  变空为False
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :  False
    '说    明 :  如果Null，则变为False。否则，返回原值
    '########################################################################################################################################################
    'null为false
    Public Function NullToBool(ByRef varValue As Object) As Object

        ' DBNull and Nothing become False. Every other value passes through as is, so a string "x"
        ' is returned as "x", not as a Boolean.
        NullToBool = IIf(IsDBNull(varValue), False, varValue)
        NullToBool = IIf(IsNothing(NullToBool), False, NullToBool)
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToNumber
    '功    能 :  校验是否可以转为数字类型
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :  0
    '说    明 :  如果可以转为数字类型，则返回此数字类型，否则返回0
    '########################################################################################################################################################
    'null变零
    Public Function NullToNumber(ByRef varValue As Object) As Object

        ' Applies three successive passes: DBNull becomes 0, Nothing becomes 0, then anything
        ' IsNumeric rejects becomes 0. Numeric strings survive as strings, so "12" returns "12"
        ' and "abc" returns 0.
        NullToNumber = IIf(IsDBNull(varValue), 0, varValue)
        NullToNumber = IIf(IsNothing(NullToNumber), 0, NullToNumber)
        NullToNumber = IIf(IsNumeric(NullToNumber) = False, 0, NullToNumber)
    End Function

    Public Function EmptyToNull(ByRef varValue As Object) As Object

        ' Only Nothing becomes DBNull.Value. Empty strings and DBNull pass through unchanged,
        ' unlike VariantToNull.
        EmptyToNull = IIf(IsNothing(varValue), System.DBNull.Value, varValue)
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToDate
    '功    能 :  校验是否可以转为日期类型
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :  当前时候
    '说    明 :  如果为Null，则返回当前日期，否则返回格式化后的值
    '########################################################################################################################################################
    'null 变空日期
    Public Function NullToDate(ByRef varValue As Object) As Object
        ' Non-null input comes back as a String formatted year/month/day, while DBNull or Nothing
        ' yields Today as a Date. Callers therefore receive different types depending on the
        ' input.
        NullToDate = IIf(IsDBNull(varValue), Today, VB6.Format(varValue, "yyyy/mm/dd"))
        NullToDate = IIf(IsNothing(NullToDate), Today, NullToDate)
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToMoney
    '功    能 :  校验是否可以转为货币类型
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :  0.00
    '说    明 :  如果为Null，则返回0.00，否则返回格式化后的金额
    '########################################################################################################################################################
    'null变零金额
    Public Function NullToMoney(ByRef varValue As Object) As Object

        ' Non-null input is formatted with two decimals, so 12.5 gives "12.50". DBNull or Nothing
        ' gives the text "0.00".
        NullToMoney = IIf(IsDBNull(varValue), "0.00", VB6.Format(varValue, "0.00"))
        NullToMoney = IIf(IsNothing(NullToMoney), "0.00", NullToMoney)
    End Function
    '########################################################################################################################################################
    '函数名称 : NullToDateEx
    '功    能 :  校验是否可以转为日期类型
    '参数说明 :
    '           1. 被判断的值------ varValue
    '
    '返 回 值 :  当前时候
    '说    明 :  如果可以转为日期类型，则返回此日期类型，否则返回当前日期
    '########################################################################################################################################################
    'null 变空日期
    Public Function NullToDateEx(ByRef varValue As Object) As Object
        ' Unlike NullToDate, an input that IsDate accepts is returned as is, unformatted and with
        ' its original type. DBNull, Nothing and anything IsDate rejects all yield Today.
        If IsDBNull(varValue) = True Then
            NullToDateEx = Today
            Exit Function
        End If
        If IsNothing(varValue) = True Then
            NullToDateEx = Today
            Exit Function
        End If
        If IsDate(varValue) = False Then
            NullToDateEx = Today
        Else
            NullToDateEx = varValue
        End If
    End Function
    '########################################################################################################################################################
    '函数名称 : GetConn
    '功    能 :  获取连接
    '参数说明 :
    '           1. 连接信息--------------   strUserInfo
    '           2. 错误信息--------------   strErr
    '
    '返 回 值 :  ADODB.Connection 对象
    '说    明 :  这里的strErr返回是不一定有错误信息，有时为用户提示信息，开发时视情况处理
    '########################################################################################################################################################
    Public Function GetConn(ByVal strUserInfo As Object, ByRef strErr As String) As ADODB.Connection
        ' Gets a connection string from the login component's GetConn, passing user info, two
        ' empty strings, then error text. That order differs from the calls in GetUserID and
        ' GetSysConn. It then opens a client-side ADO connection with 600-second timeouts and
        ' returns it. The result is either the open connection, which the caller then owns and
        ' must close, or Nothing with strErr explaining why.
        On Error GoTo CreateConnError
        strErr = ""
        strErr = ""
        Dim cnnn As ADODB.Connection
        Dim strConn As String

        Dim CreateObjectTest As Object
        CreateObjectTest = CreateObject("U8DRP_LoginInfo.LoginInfoC")
        cnnn = New ADODB.Connection
        ' A nonblank strErr from the component returns Nothing immediately and keeps the
        ' component's text. As the header notes, that text may be a user prompt rather than a
        ' failure.
        strConn = CreateObjectTest.GetConn(strUserInfo, "", "", strErr)
        If Trim(strErr) <> "" Then
            Exit Function
        Else
            With cnnn
                .ConnectionString = strConn
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .ConnectionTimeout = 600
                .CommandTimeout = 600
                .Open()
            End With
            ' Open can succeed and still leave provider entries in Errors. Any entry at all makes
            ' this routine close and drop the connection and report a reconnect message instead.
            If cnnn.Errors.Count <> 0 Then
                If cnnn.State = 1 Then cnnn.Close()
                cnnn = Nothing
                strErr = "数据库连接错误，请重新登陆连接。"
            Else
                GetConn = cnnn
            End If

            CreateObjectTest = Nothing
            Exit Function
        End If
CreateConnError:
        ' A runtime error, such as Open failing, normally arrives with strErr blank. Its raw
        ' description is returned and logged under the procedure name "GetUserConn Function".
        If Trim(strErr) = "" Then
            strErr = Err.Description
            RaiseError(myUnhandledError, "GetUserConn Function")
        Else
            strErr = "数据库连接错误或未知系统错误，请重新登陆连接。"
        End If
        If Not cnnn Is Nothing Then
            If cnnn.State = 1 Then cnnn.Close()
            cnnn = Nothing
        End If
        CreateObjectTest = Nothing
        cnnn = Nothing
        GetConn = Nothing
    End Function
    '########################################################################################################################################################
    '函数名称 : GetEntConn
    '功    能 :  获取企业应用平台的连接
    '参数说明 :
    '           1. 连接信息--------------   strUserInfo
    '           2. 错误信息--------------   strErr
    '
    '返 回 值 :  ADODB.Connection 对象
    '说    明 :  这里的strErr返回是不一定有错误信息，有时为用户提示信息，开发时视情况处理
    '########################################################################################################################################################
    Public Function GetEntConn(ByVal strUserInfo As Object, ByRef strErr As String) As ADODB.Connection
        ' Follows the same steps as GetConn, except the connection string comes from the
        ' component's GetEntConn method. Its handler logs under the same procedure name as
        ' GetConn, so those log entries look identical for the two routines.
        On Error GoTo CreateConnError
        strErr = ""
        Dim cnnn As ADODB.Connection
        Dim strConn As String

        Dim CreateObjectTest As Object
        CreateObjectTest = CreateObject("U8DRP_LoginInfo.LoginInfoC")
        cnnn = New ADODB.Connection
        strConn = CreateObjectTest.GetEntConn(strUserInfo, "", "", strErr)
        If Trim(strErr) <> "" Then
            Exit Function
        Else
            With cnnn
                .ConnectionString = strConn
                .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .ConnectionTimeout = 600
                .CommandTimeout = 600
                .Open()
            End With
            ' As in GetConn, any entry left in Errors after Open is treated as failure: the
            ' connection is closed and a reconnect message is reported.
            If cnnn.Errors.Count <> 0 Then
                If cnnn.State = 1 Then cnnn.Close()
                cnnn = Nothing
                strErr = "数据库连接错误，请重新登陆连接。"
            Else
                GetEntConn = cnnn
            End If

            CreateObjectTest = Nothing
            Exit Function
        End If
CreateConnError:
        If Trim(strErr) = "" Then
            strErr = Err.Description
            RaiseError(myUnhandledError, "GetUserConn Function")
        Else
            strErr = "数据库连接错误或未知系统错误，请重新登陆连接。"
        End If
        If Not cnnn Is Nothing Then
            If cnnn.State = 1 Then cnnn.Close()
            cnnn = Nothing
        End If
        CreateObjectTest = Nothing
        cnnn = Nothing
        GetEntConn = Nothing
    End Function
    '########################################################################################################################################################
    '函数名称 : GetOrgID
    '功    能 :  从UserInfo信息字符串中获取登录用户的机构ID
    '参数说明 :
    '           1. 包含用户信息的XML字符串--------  UserInfo
    '           0. 获取数据的过程中产生的错误------ strErr
    '                <UserInfo UserName='abcd' UserID='KSSS' OrgID='0011' DataSourceName='U8_001' />
    '返 回 值 :  字符串：  登录到访问数据服务的用户所属机构ID
    '说    明 :  用户信息由系统在"登录模块"根据登录用户输入的信息中获取
    '########################################################################################################################################################
    Public Function GetOrgID(ByVal strUserInfo As String, ByRef strErr As String) As String
        ' Follows the same pattern as GetUserName but reads the root's OrgID attribute. An empty
        ' OrgID returns Nothing with a specific message. A parse failure falls into the handler
        ' and ends with the generic organisation-information message and a result of "".
        On Error GoTo GetOrgIDError
        strErr = ""
        Dim OrgID As String
        Dim xmlDomUserInfo As New MSXML2.DOMDocument
        Dim orgNode As MSXML2.IXMLDOMElement

        If xmlDomUserInfo.loadXML(strUserInfo) = False Then
            strErr = "输入的XML格式用户信息字符串不正确"
        Else
            orgNode = xmlDomUserInfo.documentElement
            ' A missing OrgID attribute arrives as DBNull and becomes "", so it takes the "specify
            ' an organisation ID" branch below.
            OrgID = IIf(IsDBNull(orgNode.getAttribute("OrgID")), "", orgNode.getAttribute("OrgID"))
            xmlDomUserInfo = Nothing
            orgNode = Nothing
            If OrgID = "" Then
                strErr = "请在用户信息字符串指定机构ID！"
                Exit Function
            Else
                GetOrgID = OrgID
                Exit Function
            End If
        End If
GetOrgIDError:
        If Trim(strErr) = "" Then
            strErr = Err.Description
            RaiseError(myUnhandledError, "GetOrgID Function")
        Else
            strErr = "获取机构信息错误或未知系统错误，请重新登陆连接。"
        End If
        xmlDomUserInfo = Nothing
        orgNode = Nothing
        GetOrgID = ""

    End Function
    ''' <summary>
    ''' Holds eight 16-bit fields in the order of the Win32 SYSTEMTIME layout, and GetLocalTime
    ''' fills them by reference. Reordering, adding or resizing a field would shift every value
    ''' after it. wDayOfWeek is filled but getMSElTime does not print it.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure
End Module
End Namespace
