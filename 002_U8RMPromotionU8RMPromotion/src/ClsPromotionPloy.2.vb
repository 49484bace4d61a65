' Saves, deletes and looks up promotion-method records in the PromotionUnit table for the caller's
' account, each public method taking a user-info string and an XML request and returning output
' XML plus error text through ByRef parameters. Every method opens a connection with GetConn,
' resolves the account ID with GetOrgID, builds SQL text with single quotes doubled, and checks
' cn.Errors after each Execute. Any failure jumps to that method's FuncReturn label, which closes
' the connection, fills ErrDesc, returns False and calls SetAbort, while success calls
' SetComplete. Saving uses the fchrTimeStamp value as an optimistic-concurrency token that the
' caller must send back on the next save. Rows in PromotionPloyDetail that reference a method
' block its deletion and block changing its discount mode.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Xml
Imports System.EnterpriseServices

Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent

#Region " 促销管理：促销方式档案 "

    '保存促销方式档案
    Public Function SavePromotionUnit(ByVal UserInfo As String, _
                                      ByVal inXmlData As Object, _
                                      ByRef outXmlData As Object, _
                                      ByRef ErrDesc As Object) As Boolean
        ' Runtime errors here, such as CShort failing on a non-numeric mode, also land in
        ' FuncReturn with strError still empty, so they are reported as system errors and passed
        ' to RaiseError.
        On Error GoTo FuncReturn

        Dim cn As ADODB.Connection
        Dim strError As String

        Dim XMLDoc As New MSXML2.DOMDocument
        Dim xmlNode As MSXML2.IXMLDOMElement
        Dim strSQL As String
        Dim rstTemp As ADODB.Recordset
        Dim strTempValue As Object

        cn = GetConn(UserInfo, strError)
        ' Only a Nothing connection together with non-empty error text stops here.
        If cn Is Nothing AndAlso strError <> "" Then GoTo FuncReturn

        '设置XML文档
        If XMLDoc.loadXML(inXmlData) = False Then
            strError = "XML文档语法错误！" : GoTo FuncReturn
        End If

        Dim strAccountID As String      '账套ID
        Dim nodeList As MSXML2.IXMLDOMNodeList
        Dim i As Integer

        ' The account ID comes from UserInfo rather than the request, and every statement below
        ' filters or stamps rows with it, so one account never reads or writes another's rows.
        strAccountID = GetOrgID(UserInfo, strError)
        If strError <> "" Then GoTo FuncReturn

        xmlNode = XMLDoc.selectSingleNode("root/Data")          '单据头
        ' When the request is wrapped in root/Data, the document is reloaded from just the Data
        ' element so the "Data/Head/Row/..." paths below resolve. Otherwise the request is
        ' expected to already have Data as its root.
        If Not xmlNode Is Nothing Then XMLDoc.loadXML(xmlNode.xml)

        '自动加入账套ID属性及值
        nodeList = XMLDoc.getElementsByTagName("fchrAccountID")
        ' Every fchrAccountID element is overwritten with the server-side account ID, so the
        ' returned XML carries the real account even if the client sent something else. If there
        ' are no such elements, nothing changes.
        For i = 0 To nodeList.length - 1
            xmlNode = nodeList.item(i)
            xmlNode.setAttribute("Value", strAccountID)
        Next

        Dim strPromotionUnitID As Object      '促销方式ID
        Dim strObjID As Object                '新增时生成的促销方式ID
        Dim strPromotionUnitCode As Object    '促销方式编码
        Dim strPromotionUnitName As Object    '促销方式名称
        Dim shortUnitMode As Short          '优惠方式
        Dim strMemo As String                 '备注
        Dim strLastModifyTime As String       '修改日期
        Dim objTimeStamp As Object            '时间戳
        Dim strDBTimeStamp As String          '数据库中的时间戳
        Dim shortDBMode As Short            '原优惠方式
        Dim shortDBUnitCount As Short       '被使用次数

        '取主表关键字
        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrPromotionUnitCode")
        If xmlNode Is Nothing Then strError = "传入的 促销方式编码 参数错误，请确认信息！" : GoTo FuncReturn
        ' A missing Value attribute reads as Null and becomes an empty string, which the next line
        ' rejects.
        strPromotionUnitCode = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))
        If strPromotionUnitCode = "" Then strError = "请输入 促销方式编码" : GoTo FuncReturn

        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrPromotionUnitName")
        If xmlNode Is Nothing Then strError = "传入的 促销方式名称 参数错误，请确认信息！" : GoTo FuncReturn
        strPromotionUnitName = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))
        If strPromotionUnitName = "" Then strError = "请输入 促销方式名称" : GoTo FuncReturn

        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/ftinPromotionUnitMode")
        If xmlNode Is Nothing Then strError = "传入的 优惠方式 参数错误，请确认信息！" : GoTo FuncReturn
        strTempValue = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))
        If strTempValue = "" Then strError = "请选择 优惠方式！" : GoTo FuncReturn
        ' The mode must parse as a Short and then fall in 1 to 5, the same values the CASE in
        ' GetPromotionUnitByKey labels. For example "3" passes, "7" fails the range check, and
        ' "abc" raises an error that is reported as a system error.
        shortUnitMode = CShort(strTempValue)
        On Error GoTo FuncReturn
        If Not (shortUnitMode = 1 Or shortUnitMode = 2 Or shortUnitMode = 3 Or shortUnitMode = 4 Or shortUnitMode = 5) Then
            strError = "请选择 优惠方式！" : GoTo FuncReturn
        End If

        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrMemo")
        If xmlNode Is Nothing Then strError = "传入的 备注 参数错误，请确认信息！" : GoTo FuncReturn
        ' The memo node must exist, but an empty or missing Value is allowed and stored as an
        ' empty string.
        strMemo = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))

        '时间戳       TS-- 数据库中的时间戳 （DB TimeStamp）
        '        objTS-- 传入XML的时间戳  （XML TimeStamp）
        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrTimeStamp")
        If xmlNode Is Nothing Then strError = "传入的 时间戳 参数错误，请确认信息！" : GoTo FuncReturn
        ' For a new record the timestamp may be empty; it is required only when an ID is present.
        objTimeStamp = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))
        shortDBMode = -1

        '不能删除 促销方式 ID 节点（ReadTime，ReadNewTime判断要用）
        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrPromotionUnitID")
        If xmlNode Is Nothing Then strError = "传入的 促销方式ID 参数错误，请确认信息！" : GoTo FuncReturn
        ' An empty ID means the record is inserted under a newly generated ID. A non-empty ID
        ' means the existing row is updated.
        strPromotionUnitID = IIf(IsDBNull(xmlNode.getAttribute("Value")), "", xmlNode.getAttribute("Value"))

        If strPromotionUnitID <> "" Then
            ' Updates need the timestamp the client read so the concurrency check below has
            ' something to compare.
            If objTimeStamp = "" Then
                strError = "Save：需要并发控制，但是没有传入一个时间戳。" : GoTo FuncReturn
            End If
            '修改时 判断 促销方式的状态（被使用次数） 优惠方式是否符合
            strSQL = "SELECT fchrTimeStamp, ftinPromotionUnitMode, " & _
                            "(SELECT count(0) FROM PromotionPloyDetail with(nolock) " & _
                            "WHERE fchrAccountID='" & strAccountID & "' AND fchrPromotionUnitID='" & Replace(CStr(strPromotionUnitID), "'", "''") & "') AS RefNum " & _
                        "FROM PromotionUnit with(nolock) " & _
                        "WHERE fchrAccountID='" & strAccountID & "' " & _
                            "AND fchrPromotionUnitID='" & Replace(CStr(strPromotionUnitID), "'", "''") & "'"
            ' Returns at most one row: the stored timestamp, the stored mode, and how many
            ' PromotionPloyDetail rows in this account reference this method.
            rstTemp = cn.Execute(strSQL)
            On Error GoTo FuncReturn
            If cn.Errors.Count > 0 Then
                strError = "取促销方式'时间戳、优惠方式、被引用次数'失败！" & vbCrLf & _
                        "详细信息：" & cn.Errors(0).Description
                GoTo FuncReturn
            End If
            ' No row means the record was deleted after the client loaded it.
            If rstTemp.EOF Then
                strError = "该记录可能已经被删除，数据无法修改。" : GoTo FuncReturn
            End If
            strDBTimeStamp = rstTemp.Fields(0).Value
            ' Example: the client loaded the record at timestamp T1, then another save wrote T2;
            ' T1 no longer equals T2, so this save is refused and the user must reload.
            If strDBTimeStamp <> objTimeStamp Then
                strError = "此促销方式不是最新状态，请重新进入！" : GoTo FuncReturn
            End If
            shortDBMode = rstTemp.Fields(1).Value
            shortDBUnitCount = rstTemp.Fields(2).Value
            ' Changing the mode is allowed only while nothing references the method. For example,
            ' stored mode 2 with 3 references and requested mode 1 is refused, while requested
            ' mode 2, or any mode with 0 references, passes.
            If shortDBUnitCount > 0 And Not (shortUnitMode = shortDBMode) Then
                strError = "当前操作正试图改变已被使用的促销方式的优惠方式，这是被禁止的！请重新进入。"
                GoTo FuncReturn
            End If
            CloseRecordSet(rstTemp)
        Else
            ' GetGUID supplies the key for the new row; it is later written back into the output
            ' XML.
            strObjID = GetGUID(cn)
        End If

        ' One value serves as both the last-modified time and the new concurrency token, so every
        ' successful save changes the token.
        strLastModifyTime = getMSElTime()

        '保存促销方式正式表
        If strPromotionUnitID <> "" Then
            '修改的时候 时间戳标示记录修改时刻
            strSQL = "UPDATE PromotionUnit " & _
                               "SET fchrPromotionUnitCode = '" & Replace(CStr(strPromotionUnitCode), "'", "''") & "', " & _
                                   "fchrPromotionUnitName = '" & Replace(CStr(strPromotionUnitName), "'", "''") & "', " & _
                                   "ftinPromotionUnitMode = " & shortUnitMode & ", " & _
                                   "fchrMemo = '" & Replace(strMemo, "'", "''") & "', " & _
                                   "fdtmLastModifyTime = '" & strLastModifyTime & "', " & _
                                   "fchrTimeStamp = '" & strLastModifyTime & "' " & _
                               "WHERE fchrAccountID='" & strAccountID & "' " & _
                                   "AND fchrPromotionUnitID='" & Replace(CStr(strPromotionUnitID), "'", "''") & "'"
        Else
            strSQL = "INSERT INTO PromotionUnit" & _
                              "(fchrAccountID,fchrPromotionUnitID,fchrPromotionUnitCode,fchrPromotionUnitName,ftinPromotionUnitMode,fchrMemo,fdtmLastModifyTime,fchrTimeStamp) " & _
                           "VALUES('" & strAccountID & "','" & strObjID & _
                                    "','" & Replace(CStr(strPromotionUnitCode), "'", "''") & "','" & _
                                    Replace(CStr(strPromotionUnitName), "'", "''") & "'," & shortUnitMode & _
                                    ",'" & Replace(strMemo, "'", "''") & "','" & strLastModifyTime & _
                                    "','" & strLastModifyTime & "')"
            '新增的时候 时间戳标示记录插入时刻
            '由于作为关键字，时间戳要足够精确
        End If
        ' A failure here either raises a runtime error, reported as a system error, or leaves
        ' entries in cn.Errors, reported with the first entry's description.
        cn.Execute(strSQL)
        On Error GoTo FuncReturn
        If cn.Errors.Count > 0 Then
            '保存主表失败
            strError = "保存促销方式失败！" & vbCrLf & "详细信息：" & cn.Errors(0).Description
            GoTo FuncReturn
        End If

        '判断是否重复
        If strPromotionUnitID <> "" Then
            ' The duplicate-code check runs after the write and excludes the row just written by
            ' its ID, so only a different row in the same account with the same code counts.
            strSQL = "SELECT fchrPromotionUnitID " & _
                        "FROM PromotionUnit with(nolock) " & _
                        "WHERE fchrAccountID='" & strAccountID & "' " & _
                            "AND fchrPromotionUnitCode='" & Replace(CStr(strPromotionUnitCode), "'", "''") & _
                            "' AND fchrPromotionUnitID<>'" & Replace(CStr(strPromotionUnitID), "'", "''") & "'"
        Else
            ' For an insert, the new row is excluded through strObjID, because strPromotionUnitID
            ' is still empty.
            strSQL = "SELECT fchrPromotionUnitID " & _
                        "FROM PromotionUnit with(nolock) " & _
                        "WHERE fchrAccountID='" & strAccountID & "' " & _
                            "AND fchrPromotionUnitCode='" & Replace(CStr(strPromotionUnitCode), "'", "''") & _
                            "' AND fchrPromotionUnitID<>'" & strObjID & "'"
        End If
        rstTemp = cn.Execute(strSQL)
        On Error GoTo FuncReturn
        If cn.Errors.Count > 0 Then
            strError = "判断促销方式编码是否重复失败！" & vbCrLf & "详细信息：" & cn.Errors(0).Description
            GoTo FuncReturn
        End If
        ' A duplicate sends control to FuncReturn after the row has already been written, so the
        ' error path's SetAbort is what is left to undo it.
        If (rstTemp.RecordCount > 0) Then
            strError = "促销方式编码重复！"
            GoTo FuncReturn
        End If
        CloseRecordSet(rstTemp)

        '输出参数处理
        xmlNode = XMLDoc.documentElement
        ' The new timestamp and zeroed AffirmPass and AuditPass flags are set as attributes on the
        ' Data root of the returned document.
        xmlNode.setAttribute("fchrTimeStamp", strLastModifyTime)
        xmlNode.setAttribute("AffirmPass", 0)     '弃审
        xmlNode.setAttribute("AuditPass", 0)      '审核

        If strPromotionUnitID <> "" Then
            ' fchrPKValue and PrimaryKey both carry the record's key, which is either the existing
            ' ID or the newly generated one.
            xmlNode.setAttribute("fchrPKValue", strPromotionUnitID)
            xmlNode.setAttribute("PrimaryKey", strPromotionUnitID)
        Else
            xmlNode.setAttribute("fchrPKValue", strObjID)
            xmlNode.setAttribute("PrimaryKey", strObjID)
            ' Writing the new ID into the row's ID node lets the client send it back, so the next
            ' save becomes an update rather than a second insert.
            xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrPromotionUnitID")
            xmlNode.setAttribute("Value", strObjID)
        End If

        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fdtmLastModifyTime")
        xmlNode.setAttribute("Value", strLastModifyTime)
        xmlNode = XMLDoc.selectSingleNode("Data/Head/Row/fchrTimeStamp")
        ' Echoing the new timestamp lets the client's next save pass the concurrency check. For
        ' example, the T2 written here becomes the timestamp expected next time.
        xmlNode.setAttribute("Value", strLastModifyTime)

        ' The connection is closed before SetComplete, and cn is cleared so the error handler
        ' won't close it again.
        cn.Close() : cn = Nothing

        outXmlData = XMLDoc.xml
        ErrDesc = ""
        SavePromotionUnit = True
        SetComplete()

        Exit Function
' Empty strError means an unexpected runtime error, which gets Err.Description plus RaiseError. A
' validation message is only trimmed. In both cases the partly edited document is still returned
' in outXmlData.
FuncReturn:
        If Not cn Is Nothing Then cn.Close() : cn = Nothing
        If strError = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "SavePromotionUnit Function")
            '用来抛出一个自定义消息
        Else
            ErrDesc = Trim(strError)
        End If
        outXmlData = XMLDoc.xml
        SavePromotionUnit = False
        SetAbort()
    End Function

    '删除促销方式档案
    Public Function DeletePromotionUnit(ByVal UserInfo As String, _
                                     ByVal inXmlData As Object, _
                                     ByRef outXmlData As Object, _
                                     ByRef ErrDesc As Object) As Boolean
        On Error GoTo FuncReturn

        Dim cn As ADODB.Connection
        Dim strError As String

        Dim XMLDoc As New MSXML2.DOMDocument
        Dim xmlNode As MSXML2.IXMLDOMElement
        Dim strSQL As String
        Dim rstTemp As ADODB.Recordset

        cn = GetConn(UserInfo, strError)
        If cn Is Nothing AndAlso strError <> "" Then GoTo FuncReturn

        Dim strAccountID As String
        strAccountID = GetOrgID(UserInfo, strError)
        If strError <> "" Then GoTo FuncReturn

        '设置XML文档
        If XMLDoc.loadXML(inXmlData) = False Then
            strError = "XML文档语法错误！" : GoTo FuncReturn
        End If

        ' The request must have Data as its root, and the method's ID is read from its PUID
        ' attribute.
        xmlNode = XMLDoc.selectSingleNode("Data")
        If xmlNode Is Nothing Then
            strError = "传入的XML数据不正确，请与系统管理员联系！" : GoTo FuncReturn
        End If

        '删除 促销方式档案时，前台进行了如下判断：
        '1、外键，如果 促销方式被使用，是不能删除的

        Dim strPUID As String    ' 促销方式ID

        '取 促销方式 被引用次数
        If IsDBNull(xmlNode.getAttribute("PUID")) Then
            ' A missing PUID becomes an empty ID, so both queries below then match only rows whose
            ' ID is empty.
            strPUID = ""
        Else
            strPUID = Trim(xmlNode.getAttribute("PUID"))
        End If
        ' The count query returns one row. The EOF, zero-row and multi-row branches report any
        ' other result, and only the single-row branch checks the reference count.
        strSQL = "SELECT count(0) FROM PromotionPloyDetail with(nolock) " & _
                 "WHERE fchrAccountID='" & strAccountID & "' " & _
                    "AND fchrPromotionUnitID='" & Replace(strPUID, "'", "''") & "'"
        rstTemp = cn.Execute(strSQL)
        On Error GoTo FuncReturn
        If cn.Errors.Count > 0 Then
            strError = "取 促销方式 被引用次数 失败！" & vbCrLf & "详细信息：" & cn.Errors(0).Description
            GoTo FuncReturn
        End If
        If rstTemp.EOF Then
            strError = "取 促销方式 被引用次数 失败！记录数为 0 ！" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount = 0 Then
            strError = "取 促销方式 被引用次数 失败！记录数为 0 ！" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount > 1 Then
            strError = "取 促销方式 被引用次数 失败！记录数 大于 1 ！" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount = 1 Then
            ' Any reference, for example a count of 2, refuses the delete before the DELETE
            ' statement runs.
            If rstTemp.Fields(0).Value > 0 Then
                strError = "该促销方式已被使用，不能删除！" : GoTo FuncReturn
            End If
        End If
        CloseRecordSet(rstTemp)

        ' The delete is scoped to the caller's account, so an ID from another account matches
        ' nothing.
        strSQL = "DELETE FROM PromotionUnit " & _
                 "WHERE fchrAccountID='" & strAccountID & "' " & _
                 "AND fchrPromotionUnitID='" & Replace(strPUID, "'", "''") & "'"
        cn.Execute(strSQL)
        On Error GoTo FuncReturn
        If cn.Errors.Count > 0 Then
            strError = "删除 促销方式 失败！" & vbCrLf & "详细信息：" & cn.Errors(0).Description
            GoTo FuncReturn
        End If

        cn.Close() : cn = Nothing

        ErrDesc = ""
        ' Success returns an empty MSG attribute. On failure, the error text is placed in MSG
        ' instead.
        outXmlData = "<Ret MSG=''/>"
        DeletePromotionUnit = True
        SetComplete()

        Exit Function
FuncReturn:
        If Not cn Is Nothing Then cn.Close() : cn = Nothing
        If strError = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "DeletePromotionUnit Function")
        Else
            ErrDesc = Trim(strError)
        End If
        outXmlData = "<Ret MSG='" & ErrDesc & "'/>"
        DeletePromotionUnit = False
        SetAbort()
    End Function

    '根据关键字取 促销方式 累加信息
    Public Function GetPromotionUnitByKey(ByVal UserInfo As String, _
                                       ByVal inXmlData As Object, _
                                       ByRef outXmlData As Object, _
                                       ByRef ErrDesc As Object) As Boolean
        On Error GoTo FuncReturn

        Dim cn As ADODB.Connection
        Dim strError As String

        Dim XMLDoc As New MSXML2.DOMDocument
        Dim xmlNode As MSXML2.IXMLDOMElement
        Dim strSQL As String
        Dim rstTemp As ADODB.Recordset

        cn = GetConn(UserInfo, strError)
        If cn Is Nothing AndAlso strError <> "" Then GoTo FuncReturn

        Dim strAccountID As String
        strAccountID = GetOrgID(UserInfo, strError)
        If strError <> "" Then GoTo FuncReturn

        '设置XML文档
        If XMLDoc.loadXML(inXmlData) = False Then
            strError = "XML文档语法错误！" : GoTo FuncReturn
        End If

        xmlNode = XMLDoc.selectSingleNode("Data")
        If xmlNode Is Nothing Then
            strError = "传入的XML数据不正确，请与系统管理员联系！" : GoTo FuncReturn
        End If

        Dim strKeyWord As String        '搜索关键字

        ' A missing KeyWord becomes an empty string, which makes the LIKE pattern '%%' and matches
        ' every active code in the account.
        If IsDBNull(xmlNode.getAttribute("KeyWord")) Then
            strKeyWord = ""             '关键字
        Else
            strKeyWord = Trim(xmlNode.getAttribute("KeyWord"))
        End If

        '根据编码关键字，取促销方式档案
        strSQL = "SELECT fchrPromotionUnitID, fchrPromotionUnitCode, fchrPromotionUnitName, ftinPromotionUnitMode, " & _
                    "CASE ftinPromotionUnitMode " & _
                        "WHEN 1 THEN '促销价' " & _
                        "WHEN 2 THEN '折扣率' " & _
                        "WHEN 3 THEN '折扣额' " & _
                        "WHEN 4 THEN '赠品' " & _
                        "WHEN 5 THEN '赠券' " & _
                        "ELSE '' " & _
                    "END AS fchrPromotionUnitModeCN " & _
                 "FROM PromotionUnit with(nolock) " & _
                 "WHERE fchrAccountID='" & strAccountID & "' " & _
                    "AND fchrPromotionUnitCode like '%" & Replace(strKeyWord, "'", "''") & "%' " & _
                    "AND fbitNoUsed=0"
        rstTemp = cn.Execute(strSQL)
        On Error GoTo FuncReturn
        If cn.Errors.Count > 0 Then
            strError = "根据促销方式编码关键字取促销方式信息失败！" & vbCrLf & _
                    "详细信息：" & cn.Errors(0).Description
            GoTo FuncReturn
        End If
        ' Exactly one match is required. For example, keyword "01" matching both "P01" and "P010"
        ' fails as multiple records, and the caller must give a more specific keyword.
        If rstTemp.EOF Then
            strError = "没有找到促销方式编码 LIKE '%" & strKeyWord & "%' 的记录。" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount = 0 Then
            strError = "没有找到促销方式编码 LIKE '%" & strKeyWord & "%' 的记录。" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount > 1 Then
            strError = "找到多条促销方式编码 LIKE '%" & strKeyWord & "%' 的记录。" : GoTo FuncReturn
        ElseIf rstTemp.RecordCount = 1 Then
            ' The mode column is returned under the attribute name fchrPromotionUnitMode, and
            ' ReturnInfo='1' marks a successful lookup.
            outXmlData = "<PromotionUnit ReturnInfo='1' " & _
                                        "fchrPromotionUnitID='" & rstTemp.Fields(0).Value & _
                                        "' fchrPromotionUnitCode='" & rstTemp.Fields(1).Value & _
                                        "' fchrPromotionUnitName='" & rstTemp.Fields(2).Value & _
                                        "' fchrPromotionUnitMode='" & rstTemp.Fields(3).Value & "'/>"
        End If
        CloseRecordSet(rstTemp)
        cn.Close() : cn = Nothing

        ErrDesc = ""
        GetPromotionUnitByKey = True
        SetComplete()

        Exit Function
FuncReturn:
        If Not cn Is Nothing Then cn.Close() : cn = Nothing
        If strError = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "GetPromotionUnitByKey Function")
        Else
            ErrDesc = Trim(strError)
        End If
        ' Every failure path returns ReturnInfo='0', and the reason is placed in ErrDesc.
        outXmlData = "<PromotionUnit ReturnInfo='0'/>"
        GetPromotionUnitByKey = False
        SetAbort()
    End Function

#End Region

End Class
