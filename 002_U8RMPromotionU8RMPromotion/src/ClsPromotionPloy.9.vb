' Searches the caller's account for items whose type code, type name, code, name or auxiliary code
' contain a keyword, and returns one page of them as XML with each item's free-item value ranges.
' The request XML gives Key, PageNum and PageSize under a Data root. When items match, the method
' reads the price decimal-digit setting and the account's ten free-item titles once, then calls
' GetItemUserDefValueRange for each item on the page and appends the returned fragments under a
' new Data root carrying the paging attributes. Every failure path sets strErr or raises a runtime
' error, ends in myErrHandle and votes the COM+ transaction to abort; success votes commit.
Imports System.EnterpriseServices
Imports ADODB
Imports MSXML2
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class ClsPromotionPloy
    Inherits System.EnterpriseServices.ServicedComponent

    ' ErrDesc 输出参数，返回处理时的错误信息；outXmlData 输出参数，返回商品信息
    Public Function GetItemInfo(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        On Error GoTo myErrHandle
        Dim strErr As String = ""
        Dim XMLDom As New MSXML2.DOMDocument
        Dim Rs As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        Dim rstInfo As ADODB.Recordset
        Dim Conn As ADODB.Connection
        Dim resp As Boolean
        Dim strSQL As String
        Dim accId As String
        Dim iUnitDecDigValue As Object

        Dim iPageNum As Object
        Dim iPageSize As Object
        Dim iPageRows As Short
        Dim strKey As Object
        Dim strKeySql As String
        Dim itemtypeid As Object
        Dim iMaxLoop As Object

        Dim iLoop As Object
        Dim arrUserDef As Object
        Dim arrSubUserDef() As Object

        Dim AllUserDefDom As New DOMDocument
        Dim ItemDom As New DOMDocument
        Dim outXmlHead As IXMLDOMElement    'XML 根节点
        Dim outArray As Object
        Dim strItemXml As String

        ' GetConn and GetOrgID report failure through strErr, so a non-empty strErr sends control
        ' to the handler.
        Conn = UDRP_Helpers.GetConn(UserInfo, strErr)
        If Conn Is Nothing AndAlso strErr <> "" Then
            GoTo myErrHandle
        End If
        accId = UDRP_Helpers.GetOrgID(UserInfo, strErr)
        If strErr <> "" Then
            GoTo myErrHandle
        End If
        If Not XMLDom.loadXML(inXmlData) Then
            strErr = "XML文档语法错误！"
            GoTo myErrHandle
        End If
        Dim strKeyNode As IXMLDOMElement
        strKeyNode = XMLDom.selectSingleNode("Data")
        If strKeyNode Is Nothing Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo myErrHandle
        End If
        ' A missing attribute comes back as DBNull and maps to an empty string, so an absent Key
        ' matches everything through '%%'.
        strKey = IIf(IsDBNull(strKeyNode.getAttribute("Key")), "", Trim(strKeyNode.getAttribute("Key")))
        iPageNum = IIf(IsDBNull(strKeyNode.getAttribute("PageNum")), "", strKeyNode.getAttribute("PageNum"))
        If iPageNum = "" Then
            iPageNum = "1"
        Else
            If Not IsNumeric(iPageNum) Then
                strErr = "传入的页号[PageNum]不是数字！"
                GoTo myErrHandle
            End If
            ' CShort rounds, so "2.5" becomes 2 and fails this test; a value outside the Short
            ' range overflows, which jumps to myErrHandle with strErr still empty and is reported
            ' as a system error.
            If CShort(iPageNum) <> CDbl(iPageNum) Then
                strErr = "传入的页号[PageNum]不是整数！"
                GoTo myErrHandle
            End If
        End If
        iPageSize = IIf(IsDBNull(strKeyNode.getAttribute("PageSize")), "", strKeyNode.getAttribute("PageSize"))
        If iPageSize = "" Then
            iPageSize = "20"
        Else
            If Not IsNumeric(iPageSize) Then
                strErr = "传入的每页记录条数[PageSize]不是数字！"
                GoTo myErrHandle
            End If
            If CShort(iPageSize) <> CDbl(iPageSize) Then
                strErr = "传入的每页记录条数[PageSize]不是整数！"
                GoTo myErrHandle
            End If
        End If

        ' Single quotes are doubled so the keyword stays inside the SQL literal; for example,
        ' O'Neil becomes O''Neil.
        strKeySql = Replace(strKey, "'", "''")

        '商品，只返回可用
        '状态	Open	是	如果存在，则其上一级都不能为无效,如拷贝为 Close 也无效
        strSQL = "select i.fchrItemID from Item i with(nolock) " & vbNewLine
        strSQL = strSQL & "inner join ItemType t on t.fchrItemTypeID=i.fchrItemTypeID and t.fchrAccountID=i.fchrAccountID" & vbNewLine
        strSQL = strSQL & "where i.fchrAccountID='" & accId & "'" & vbNewLine
        '各级如果存在,则只要有一个为 无效 都不能使用
        strSQL = strSQL & "and i.fchrItemTypeID in (select fchrItemTypeID from RetailItemClassDetail where fchrAccountID='" & accId & "')" & vbNewLine
        '关键字：商品类型ID，商品类型名称，商品编码，商品名称，商品辅助码
        strSQL = strSQL & "and (t.fchrItemType like '%" & strKeySql & "%'" & vbNewLine
        strSQL = strSQL & " or t.fchrItemTypeName like '%" & strKeySql & "%'" & vbNewLine
        strSQL = strSQL & " or i.fchrItemCode like '%" & strKeySql & "%'" & vbNewLine
        strSQL = strSQL & " or i.fchrItemName like '%" & strKeySql & "%'" & vbNewLine
        strSQL = strSQL & " or i.fchrAddCode like '%" & strKeySql & "%')" & vbNewLine
        strSQL = strSQL & "order by t.fchrItemType,i.fchrItemCode"
        ' Only item IDs are fetched here. RecordCount on this recordset drives both the total
        ' reported and the paging below.
        Rs = Conn.Execute(strSQL)
        ' Provider errors are read from Conn.Errors, and the first one's text is passed back.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：按页取商品失败。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo myErrHandle
        End If

        ' With no matching rows, none of the setting, title or per-item work runs.
        If Rs.RecordCount > 0 Then
            '取单价小数位数
            strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & accId & "' and fchrParamterCode = 'PriceDecimalDigits'" & vbNewLine
            rs1 = Conn.Execute(strSQL)
            On Error GoTo myErrHandle
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取单价小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo myErrHandle
            End If
            iUnitDecDigValue = rs1.Fields(0).Value     '取单价小数位数
            ' An empty or null setting value is rejected before the numeric and integer checks.
            If (iUnitDecDigValue = "" Or IsDBNull(iUnitDecDigValue)) Then
                strErr = "系统参数[单价小数位数]设置不正确！"
                GoTo myErrHandle
            End If
            If Not IsNumeric(iUnitDecDigValue) Then
                strErr = "单价小数位数不是数字！"
                GoTo myErrHandle
            End If
            If CShort(iUnitDecDigValue) <> CDbl(iUnitDecDigValue) Then
                strErr = "单价小数位数不是整数！"
                GoTo myErrHandle
            End If

            UDRP_Helpers.CloseRecordSet(rs1)
            On Error GoTo myErrHandle

            '自由项信息
            ReDim arrUserDef(9)
            ReDim arrSubUserDef(1)
            ' Each of the ten slots starts as a placeholder pair of a title "未启用自由项n" (n from 1 to
            ' 10) and an empty archive ID, and stays that way unless UserDef supplies a row for
            ' that order.
            For iLoop = 0 To 9
                arrSubUserDef(0) = "未启用自由项" & CStr(iLoop + 1)
                arrSubUserDef(1) = ""
                arrUserDef(iLoop) = VB6.CopyArray(arrSubUserDef)
            Next

            '取自由项标题信息
            strSQL = "select fintOrder, fchrDefItemName, fchrDefItemID from UserDef with(nolock) where fchrAccountID = '" & accId & "'" & vbNewLine
            strSQL = strSQL & "order by fintOrder"
            rstInfo = Conn.Execute(strSQL)
            On Error GoTo myErrHandle
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo myErrHandle
            End If
            Do While Not rstInfo.EOF
                If IsDBNull(rstInfo.Fields(0).Value) Then  '自由项顺序
                    strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "错误原因：当前机构的自由项档案存在 fintOrder 为空的记录：" & IIf(IsDBNull(rstInfo.Fields(1).Value), "", rstInfo.Fields(1).Value) & "[" & IIf(IsDBNull(rstInfo.Fields(2).Value), "", rstInfo.Fields(2).Value) & "]！"
                    GoTo myErrHandle
                Else
                    ReDim arrSubUserDef(1)
                    arrSubUserDef(0) = IIf(IsDBNull(rstInfo.Fields(1).Value), "", rstInfo.Fields(1).Value)    '自由项名称
                    arrSubUserDef(1) = IIf(IsDBNull(rstInfo.Fields(2).Value), "", rstInfo.Fields(2).Value)    '自由项档案
                    ' fintOrder is one-based, so order 1 fills slot 0. An order outside 1 to 10
                    ' raises an index error that lands in myErrHandle.
                    arrUserDef(rstInfo.Fields(0).Value - 1) = VB6.CopyArray(arrSubUserDef.Clone)
                End If
                rstInfo.MoveNext()
            Loop
            On Error GoTo myErrHandle
            UDRP_Helpers.CloseRecordSet(rstInfo)

            On Error GoTo myErrHandle
            iPageNum = CShort(iPageNum)
            iPageRows = CShort(iPageSize)
            ' A page that starts past the last record falls back to page 1. For example, 45
            ' records at 20 per page: page 4 starts at 60, which is 45 or more, so page 1 is used;
            ' page 3 starts at 40 and is kept.
            If (iPageNum - 1) * iPageRows >= Rs.RecordCount Then iPageNum = 1

            outArray = "<Data/>"
            If Not AllUserDefDom.loadXML(outArray) Then
                strErr = "载入XML错误！"
                GoTo myErrHandle
            End If
            outXmlHead = AllUserDefDom.documentElement
            ' These attributes echo the effective paging, so the caller sees the page number after
            ' any fallback.
            outXmlHead.setAttribute("RecordTotal", CStr(Rs.RecordCount))    '记录总数
            outXmlHead.setAttribute("PageSize", iPageSize)                  '每页记录条数
            outXmlHead.setAttribute("PageNum", CStr(iPageNum))              '第几页
            outXmlHead.setAttribute("Key", strKey)
            ' Move skips the rows of earlier pages; page 3 of size 20 moves 40 rows forward.
            Rs.Move((iPageNum - 1) * iPageRows)
            ' Only the last page is short. With 45 records, page 3 gives 60 > 45, so 45 - 40 = 5
            ' rows are read; page 2 gives 40, which is not above 45, so 20 rows are read.
            iMaxLoop = IIf(iPageNum * iPageRows > Rs.RecordCount, Rs.RecordCount - (iPageNum - 1) * iPageRows, iPageRows)
            For iLoop = 1 To iMaxLoop
                ' Column 0 is fchrItemID from the item query, despite the variable's name. A null
                ' or empty ID aborts the whole request.
                itemtypeid = IIf(IsDBNull(Rs.Fields(0).Value), "", Rs.Fields(0).Value)
                If itemtypeid = "" Then
                    strErr = "查询商品记录出错！"
                    GoTo myErrHandle
                End If

                ' The shared title array and decimal digits are passed down for every item. The
                ' item's XML comes back in strItemXml, and either a non-empty strErr or a False
                ' result aborts the request.
                resp = GetItemUserDefValueRange(Conn, accId, itemtypeid, iUnitDecDigValue, arrUserDef, strItemXml, strErr)
                If strErr <> "" Then GoTo myErrHandle
                If Not resp Then
                    strErr = "根据商品ID取商品自由项取值信息！"
                    GoTo myErrHandle
                End If

                ' ItemDom is reused for every item, and each fragment's root element is moved
                ' under the Data root.
                ItemDom.loadXML(strItemXml)
                outXmlHead.appendChild(ItemDom.documentElement)
                Rs.MoveNext()
            Next
            On Error GoTo myErrHandle
        End If
        UDRP_Helpers.CloseRecordSet(Rs)
        ' The connection is closed before the result is serialised, because the output XML no
        ' longer depends on it.
        Conn.Close()
        Conn = Nothing
        GetItemInfo = True

        '输出xml数据
        outXmlData = outXmlHead.xml
        ItemDom = Nothing
        AllUserDefDom = Nothing
        ErrDesc = ""
        '// 成功完成，更改事务投票指示
        SetComplete()
        Exit Function

' Cleanup closes the connection whenever it was opened, whichever step failed.
myErrHandle:
        If Not Conn Is Nothing Then
            Conn.Close()
            Conn = Nothing
        End If
        '没有错误描述信息，触发函数错误
        If strErr = "" Then
            ErrDesc = "系统错误：" & Err.Description
            UDRP_Helpers.RaiseError(myUnhandledError, "GetItemInfo Function")
        Else
            ErrDesc = Trim(strErr)
        End If
        GetItemInfo = False
        ' On failure, the caller always receives this minimal Ret element in place of item data.
        outXmlData = "<Ret MSG='' />"
        '// 错误终止，更改事务投票指示
        SetAbort()
    End Function

End Class
