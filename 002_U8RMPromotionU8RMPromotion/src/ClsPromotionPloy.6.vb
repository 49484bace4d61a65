' Builds XML for promotion screens from item and promotion records, inside a ServicedComponent.
' GetPromotionPloyHis is the public entry point. It opens a connection from UserInfo and resolves
' the account ID. It then checks the PPHisID and PPID attributes on the Data root of inXmlData and
' passes them to GetPromotionPloyHisInfo. It ends with SetComplete on success and SetAbort on
' failure. GetItemUserDefValueRange is not called from GetPromotionPloyHis; it turns one item row
' and the allowed values of its enabled free items into a SubCondRow fragment. Both report
' expected failures through a message string and a False result.
Imports System.EnterpriseServices

Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent

    ''' <summary>
    ''' Needs sPriceBit to convert with CInt, and arrUserDefCaption to hold at least ten zero-based
    ''' entries, each indexable as (0) caption and (1) DB id. On success outXmlData receives only
    ''' the SubCondRow element's XML.
    ''' </summary>
    Private Function GetItemUserDefValueRange(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal ItemID As String, ByVal sPriceBit As String, _
                                              ByVal arrUserDefCaption As Object, ByRef outXmlData As Object, ByRef strErr As String) As Boolean
        Dim cmpIdx As Object
        Dim objXmlDoc As New MSXML2.DOMDocument
        Dim objXmlElm As MSXML2.IXMLDOMElement
        Dim objXmlSubElm As MSXML2.IXMLDOMElement
        Dim objXmlOpExp As MSXML2.IXMLDOMElement
        Dim objXmlOptElm As MSXML2.IXMLDOMElement

        Dim rsItemDef As ADODB.Recordset
        Dim rsFreeItemValue As ADODB.Recordset
        Dim strSQL As Object

        On Error GoTo ErrHand

        If Not objXmlDoc.loadXML("<Data/>") Then
            strErr = "载入XML错误！"
            GoTo ErrHand
        End If
        objXmlElm = objXmlDoc.documentElement

        strSQL = "select I.fchrPKID, I.fchrItemID," & vbNewLine
        strSQL = strSQL & "I.fchrItemCode,I.fchrItemName,I.fchrUnit,IT.fchrItemType,IT.fchrItemTypeName," & vbNewLine
        strSQL = strSQL & "I.fbitFree1,I.fbitFree2,I.fbitFree3,I.fbitFree4,I.fbitFree5," & vbNewLine
        strSQL = strSQL & "I.fbitFree6,I.fbitFree7,I.fbitFree8,I.fbitFree9,I.fbitFree10," & vbNewLine
        ' Formats the list price on the server with sPriceBit decimals. For example, sPriceBit "2"
        ' gives decimal(28,2), so 12.345 becomes "12.35". A non-numeric sPriceBit makes CInt raise
        ' an error, which lands in ErrHand.
        strSQL = strSQL & "cast(cast(I.flotPrice as decimal(28," & CStr(CInt(sPriceBit)) & ")) as varchar(35)) as fchrPrice,I.fchrSpec" & vbNewLine
        strSQL = strSQL & "from Item I with(nolock)" & vbNewLine
        strSQL = strSQL & "inner join ItemType IT on IT.fchrItemTypeID = I.fchrItemTypeID and IT.fchrAccountID = I.fchrAccountID" & vbNewLine
        strSQL = strSQL & "where I.fchrItemID = '" & Replace(ItemID, "'", "''") & "' and I.fchrAccountID = '" & Replace(AccountID, "'", "''") & "'"
        rsItemDef = Conn.Execute(strSQL)
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据商品ID，取其可用自由项取值信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo ErrHand
        End If
        ' The item must resolve to exactly one row; a missing or duplicated item ends with False
        ' and this message.
        If rsItemDef.RecordCount <> 1 Then
            strErr = "内部错误：根据商品ID，取其可用自由项取值信息失败！" & vbNewLine & _
                     "商品记录不存在，或不唯一！"
            GoTo ErrHand
        End If

        objXmlSubElm = objXmlDoc.createNode(1, "SubCondRow", "")
        objXmlSubElm.setAttribute("fchrDPriceID", "")
        objXmlSubElm.setAttribute("fchrItemID", ItemID)
        ' Field indexes follow the SELECT column order: 2–6 are code, name, unit and type fields,
        ' 7–16 are fbitFree1–10, 17 is fchrPrice and 18 is fchrSpec. Reordering the select list
        ' breaks these mappings.
        objXmlSubElm.setAttribute("fchrItemCode", IIf(IsDBNull(rsItemDef.Fields(2).value), "", rsItemDef.Fields(2).value))
        objXmlSubElm.setAttribute("fchrItemName", IIf(IsDBNull(rsItemDef.Fields(3).value), "", rsItemDef.Fields(3).value))
        objXmlSubElm.setAttribute("fchrItemUnit", IIf(IsDBNull(rsItemDef.Fields(4).value), "", rsItemDef.Fields(4).value))
        objXmlSubElm.setAttribute("fchrItemTypeCode", IIf(IsDBNull(rsItemDef.Fields(5).value), "", rsItemDef.Fields(5).value))
        objXmlSubElm.setAttribute("fchrItemTypeName", IIf(IsDBNull(rsItemDef.Fields(6).value), "", rsItemDef.Fields(6).value))
        objXmlSubElm.setAttribute("fbitFree1", IIf(IsDBNull(rsItemDef.Fields(7).value), "", rsItemDef.Fields(7).value))
        objXmlSubElm.setAttribute("fbitFree2", IIf(IsDBNull(rsItemDef.Fields(8).value), "", rsItemDef.Fields(8).value))
        objXmlSubElm.setAttribute("fbitFree3", IIf(IsDBNull(rsItemDef.Fields(9).value), "", rsItemDef.Fields(9).value))
        objXmlSubElm.setAttribute("fbitFree4", IIf(IsDBNull(rsItemDef.Fields(10).value), "", rsItemDef.Fields(10).value))
        objXmlSubElm.setAttribute("fbitFree5", IIf(IsDBNull(rsItemDef.Fields(11).value), "", rsItemDef.Fields(11).value))
        objXmlSubElm.setAttribute("fbitFree6", IIf(IsDBNull(rsItemDef.Fields(12).value), "", rsItemDef.Fields(12).value))
        objXmlSubElm.setAttribute("fbitFree7", IIf(IsDBNull(rsItemDef.Fields(13).value), "", rsItemDef.Fields(13).value))
        objXmlSubElm.setAttribute("fbitFree8", IIf(IsDBNull(rsItemDef.Fields(14).value), "", rsItemDef.Fields(14).value))
        objXmlSubElm.setAttribute("fbitFree9", IIf(IsDBNull(rsItemDef.Fields(15).value), "", rsItemDef.Fields(15).value))
        objXmlSubElm.setAttribute("fbitFree10", IIf(IsDBNull(rsItemDef.Fields(16).value), "", rsItemDef.Fields(16).value))

        ' All ten value-ID attributes are written empty, so the row always carries every key
        ' whether or not the free item is enabled.
        objXmlSubElm.setAttribute("fchrFree1ValueID", "")
        objXmlSubElm.setAttribute("fchrFree2ValueID", "")
        objXmlSubElm.setAttribute("fchrFree3ValueID", "")
        objXmlSubElm.setAttribute("fchrFree4ValueID", "")
        objXmlSubElm.setAttribute("fchrFree5ValueID", "")
        objXmlSubElm.setAttribute("fchrFree6ValueID", "")
        objXmlSubElm.setAttribute("fchrFree7ValueID", "")
        objXmlSubElm.setAttribute("fchrFree8ValueID", "")
        objXmlSubElm.setAttribute("fchrFree9ValueID", "")
        objXmlSubElm.setAttribute("fchrFree10ValueID", "")

        ' The promotion price starts as the item's list price, already formatted by the query.
        objXmlSubElm.setAttribute("flotPromotionPrice", IIf(IsDBNull(rsItemDef.Fields(17).value), "", rsItemDef.Fields(17).value))
        objXmlSubElm.setAttribute("ftinSpecial", "0")
        objXmlSubElm.setAttribute("fchrSpec", IIf(IsDBNull(rsItemDef.Fields(18).value), "", rsItemDef.Fields(18).value))

        ' cmpIdx + 6 maps free item 1 to field 7 and free item 10 to field 16. A Null flag counts
        ' as False, so no Select is built for it.
        For cmpIdx = 1 To 10
            If IIf(IsDBNull(rsItemDef.Fields(cmpIdx + 6).value), False, rsItemDef.Fields(cmpIdx + 6).value) Then

                objXmlOpExp = objXmlDoc.createNode(1, "Select", "")
                objXmlOpExp.setAttribute("ID", "fchrFree" & cmpIdx & "ValueID")
                ' The caption array is zero-based: free item 3 reads arrUserDefCaption(2)(0) for
                ' Name and arrUserDefCaption(2)(1) for DBID.
                objXmlOpExp.setAttribute("Name", arrUserDefCaption(cmpIdx - 1)(0))
                objXmlOpExp.setAttribute("DBID", arrUserDefCaption(cmpIdx - 1)(1))
                '根据自由项及对应值，取分录列表
                strSQL = "if 0 = (select count(0) from ItemAllotAnalysis IAA with(nolock)" & vbNewLine
                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = IAA.fchrDefItemID and U.fchrAccountID = IAA.fchrAccountID" & vbNewLine
                strSQL = strSQL & "where IAA.fchrAccountID = '" & Replace(AccountID, "'", "''") & "' and IAA.fchrItemID = '" & Replace(ItemID, "'", "''") & "' and U.fintOrder = '" & CStr(cmpIdx) & "'" & vbNewLine
                strSQL = strSQL & ")" & vbNewLine
                ' The UserDef with fintOrder equal to cmpIdx is matched for this free item. If the
                ' item has no ItemAllotAnalysis rows for it, every value of that user-defined item
                ' in the account is offered.
                strSQL = strSQL & "select UV.fchrValueID,UV.fchrValueCode,UV.fchrValueName from UserDefValues UV with(nolock)" & vbNewLine
                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = UV.fchrDefItemID and U.fchrAccountID = UV.fchrAccountID" & vbNewLine
                strSQL = strSQL & "where UV.fchrAccountID = '" & Replace(AccountID, "'", "''") & "' and U.fintOrder = '" & CShort(cmpIdx) & "'" & vbNewLine
                strSQL = strSQL & "order by UV.fchrValueName" & vbNewLine
                strSQL = strSQL & "else" & vbNewLine
                ' Otherwise only the values allotted to this item in ItemAllotAnalysis are
                ' offered. Both branches return ID, code and name, sorted by name.
                strSQL = strSQL & "select UV.fchrValueID,UV.fchrValueCode,UV.fchrValueName from ItemAllotAnalysis IAA with(nolock)" & vbNewLine
                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = IAA.fchrDefItemID and U.fchrAccountID = IAA.fchrAccountID" & vbNewLine
                strSQL = strSQL & "inner join UserDefValues UV on UV.fchrValueID = IAA.fchrValueID and UV.fchrAccountID = IAA.fchrAccountID" & vbNewLine
                strSQL = strSQL & "where IAA.fchrAccountID = '" & Replace(AccountID, "'", "''") & "' and IAA.fchrItemID = '" & Replace(CStr(rsItemDef.Fields(1).value), "'", "''") & "' and U.fintOrder = '" & CStr(cmpIdx) & "'" & vbNewLine
                strSQL = strSQL & "order by UV.fchrValueName"
                rsFreeItemValue = Conn.Execute(strSQL)
                If Conn.Errors.Count > 0 Then
                    strErr = "内部错误根据商品ID，取其可用自由项取值信息失败！" & vbNewLine & _
                             "详细信息：" & Conn.Errors(0).Description
                    GoTo ErrHand
                End If

                ' An empty-valued "全部" option always comes first, so each list offers a
                ' no-restriction choice even when the query returns no rows.
                objXmlOptElm = objXmlDoc.createNode(1, "option", "")
                objXmlOptElm.setAttribute("value", "")
                objXmlOptElm.text = "全部"
                objXmlOpExp.appendChild(objXmlOptElm)
                Do While Not rsFreeItemValue.EOF
                    objXmlOptElm = objXmlDoc.createNode(1, "option", "")
                    ' Option value is the value ID (field 0) and its text is the value name (field
                    ' 2); the code in field 1 is not used.
                    objXmlOptElm.setAttribute("value", IIf(IsDBNull(rsFreeItemValue.Fields(0).value), "", rsFreeItemValue.Fields(0).value))
                    objXmlOptElm.text = IIf(IsDBNull(rsFreeItemValue.Fields(2).value), "", rsFreeItemValue.Fields(2).value)
                    objXmlOpExp.appendChild(objXmlOptElm)

                    rsFreeItemValue.MoveNext()
                Loop

                ' Closed inside the loop because the same variable is reassigned by the next
                ' enabled free item's query.
                CloseRecordSet(rsFreeItemValue)

                objXmlSubElm.appendChild(objXmlOpExp)
            End If
        Next

        CloseRecordSet(rsItemDef)

        ' The row is attached under the Data root, but only the row's own XML is handed back, not
        ' the Data wrapper.
        objXmlElm.appendChild(objXmlSubElm)

        outXmlData = objXmlSubElm.xml
        GetItemUserDefValueRange = True
        Exit Function
ErrHand:
        GetItemUserDefValueRange = False

        ' A specific message set before the jump is kept; only an empty strErr is replaced with
        ' the runtime error text.
        If Trim(strErr) = "" Then strErr = "内部错误：根据商品ID，取其可用自由项取值信息失败！" & vbNewLine & _
                                           "详细信息：" & Err.Description
    End Function
    ''' <summary>
    ''' Expects input like &lt;Data PPHisID="…" PPID="…"/&gt;. Both attributes must be present and
    ''' non-blank after trimming. On success outXmlData is whatever GetPromotionPloyHisInfo
    ''' produced.
    ''' </summary>
    Public Function GetPromotionPloyHis(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        '功    能：取一个指定的促销政策的历史定义
        Dim Conn As ADODB.Connection
        Dim vAnsy As Boolean
        Dim AccountID As Object
        Dim strErr As String
        Dim objXmlDoc As New MSXML2.DOMDocument
        Dim objXmlElm As MSXML2.IXMLDOMElement
        Dim arrPromotionPloyHisID As Object
        Dim arrPromotionPloyID As String

        On Error GoTo ErrHand

        Conn = GetConn(UserInfo, strErr)
        ' A Nothing connection is treated as a failure only when GetConn also reported a message.
        If Conn Is Nothing And strErr <> "" Then
            GoTo ErrHand
        End If

        AccountID = GetOrgID(UserInfo, strErr)
        If strErr <> "" Then GoTo ErrHand

        If Not objXmlDoc.loadXML(inXmlData) Then
            strErr = "XML文档语法错误！"
            GoTo ErrHand
        End If
        objXmlElm = objXmlDoc.selectSingleNode("Data")

        If objXmlElm Is Nothing Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrHand
        End If

        ' getAttribute yields Null for a missing attribute, which is why presence is checked
        ' before trimming.
        If IsDBNull(objXmlElm.getAttribute("PPHisID")) Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrHand
        End If

        arrPromotionPloyHisID = Trim(objXmlElm.getAttribute("PPHisID"))
        If arrPromotionPloyHisID = "" Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrHand
        End If

        If IsDBNull(objXmlElm.getAttribute("PPID")) Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrHand
        End If

        arrPromotionPloyID = Trim(objXmlElm.getAttribute("PPID"))
        If arrPromotionPloyID = "" Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrHand
        End If

        ' Both the message and the return value are checked. A False result with an empty strErr
        ' still fails, and is reported below as a system error built from Err.Description.
        vAnsy = GetPromotionPloyHisInfo(Conn, AccountID, arrPromotionPloyID, arrPromotionPloyHisID, outXmlData, strErr)
        If strErr <> "" Then GoTo ErrHand
        If Not vAnsy Then GoTo ErrHand


        GetPromotionPloyHis = True
        ErrDesc = ""

        ' Closed before SetComplete so the connection is released on the success path as well;
        ' ErrHand does the same for failures.
        Conn.Close()
        Conn = Nothing

        SetComplete()
        Exit Function
ErrHand:
        If Not Conn Is Nothing Then
            Conn.Close()
            Conn = Nothing
        End If
        ' Errors with no prepared message are prefixed "系统错误" and passed to RaiseError, while
        ' prepared messages are only trimmed.
        If strErr = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "GetPromotionPloyHis Function")
        Else
            ErrDesc = Trim(strErr)
        End If

        GetPromotionPloyHis = False
        ' On any failure the output is replaced by a Ret element whose MSG attribute carries
        ' ErrDesc.
        outXmlData = "<Ret MSG='" & ErrDesc & "'/>"
        ' Pairs with SetComplete on the success path, so each exit from this method ends with
        ' exactly one of the two calls.
        SetAbort()
    End Function
End Class
