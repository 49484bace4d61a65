' Loads one promotion ploy and everything attached to it from the database, and serializes it into
' a single XML string for the caller. GetPromotionPloyInfo runs a chain of queries on the caller's
' ADO connection: header, time periods, stores, scheme groups with their detail links, and then
' each detail row with its price or step conditions. Each result set is grafted onto a DOM built
' from a fixed skeleton. The account's price and quantity decimal places and the ten user-defined
' item titles are read before the detail rows are built, because the condition queries and the
' free-item selects depend on them. Every failure sets strErr and jumps to the single L1 exit,
' which returns False; only the complete path writes outXmlData and returns True.
Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports ADODB

Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent 'For Transaction Support

    ''' <summary>
    ''' Returns True and sets outXmlData to the serialized document only when every query and check
    ''' succeeds. Any other outcome returns False with strErr describing the cause and leaves
    ''' outXmlData untouched. The connection belongs to the caller and is neither opened nor closed
    ''' here. PromotionPloyID and AccountID are ByVal, so the quote escaping below changes only the
    ''' local copies.
    ''' </summary>
    Private Function GetPromotionPloyInfo(ByVal Conn As Connection, ByVal AccountID As String, ByVal PromotionPloyID As String, ByRef outXmlData As Object, ByRef strErr As String) As Boolean
        ' i is declared Object so that one variable can serve as the counter for the ten default
        ' titles and, later, as the free-item number 1 to 10. That number is used in field
        ' offsets, attribute names and SQL text.
        Dim i As Object
        Dim strSQL As Object        'SQL语句
        Dim strTemp As String
        Dim strXml As Object
        Dim objXmlDom As New MSXML2.DOMDocument
        ' Node roles: ReNode1 is the current container (Head, Period, Store, Group or the inner
        ' Data); ReNode8 is the Row being filled; ReNode2 is a SubRow or the SubCond of a detail
        ' row; ReNode3 is a SubCondRow; ReNode5 is a free-item Select, and ReNode6 is one of its
        ' option elements.
        Dim ReNode1, ReNode2, ReNode3, ReNode5, ReNode6, ReNode8 As MSXML2.IXMLDOMElement
        ' Record set roles: rsTemp0 holds the header and rsTemp1 the periods, and later each
        ' free-item value list. rsTemp2 holds stores, rsTemp3 groups, rsTemp6 the details linked
        ' to one group and rsTemp4 the detail rows. rsTemp5 holds the two decimal-digit settings,
        ' rsTemp7 the user-defined item titles and rsTemp8 the conditions of one detail row.
        Dim rsTemp0, rsTemp1, rsTemp2, rsTemp3, rsTemp4, rsTemp5, rsTemp6, rsTemp7, rsTemp8 As ADODB.Recordset
        ' arrLevelList holds ten entries, one per free item, each a two-element array of display
        ' title and definition ID. arrLevelInfo is the scratch array that is copied into those
        ' entries.
        Dim arrLevelList, arrLevelInfo As Object
        ' Holds minutes since midnight for a period boundary; the columns are converted with
        ' CShort, so they must fit in the Short range.
        Dim ColValue As Short
        ' vatPriceLimit is the number of price decimal places and vatAccountLimit the number of
        ' quantity decimal places. Both are read from the setting table and spliced as n into
        ' decimal(28,n) casts in the condition queries.
        Dim vatAccountLimit, vatPriceLimit As Object
        ' Runtime errors anywhere below land on L1, which returns False. These include a failed
        ' cast of a null bit field, an out-of-range array index and a read from an empty record
        ' set.
        On Error GoTo L1

        ' Doubling single quotes keeps the IDs intact inside the quoted SQL literals below. The
        ' same escaping is applied to IDs read back from the database before they are spliced into
        ' the later queries.
        PromotionPloyID = Replace(PromotionPloyID, "'", "''")
        AccountID = Replace(AccountID, "'", "''")

        ' Style 121 in varchar(10) keeps only the yyyy-mm-dd part of the start and end dates,
        ' while the audit and modify times use varchar(30) to keep the time. fchrMaker falls back
        ' to the maker when no last editor is recorded, and the verifier is blanked for unaudited
        ' ploys.
        strSQL = "select fchrPromotionPloyID,fchrAccountID,fchrPromotionPloyCode,fchrPromotionPloyName,fchrPromotionPloyTitle," & vbNewLine
        strSQL = strSQL & "convert(varchar(10),fdtmStartDate,121) as fchrStartDate," & vbNewLine
        strSQL = strSQL & "convert(varchar(10),fdtmEndDate,121) as fchrEndDate," & vbNewLine
        strSQL = strSQL & "fbitMultiPeriod,fbitPeriodCanBeModifyByStore,ftinVipPriceRule," & vbNewLine
        strSQL = strSQL & "fchrMemo,case when fchrLastEditor is null or fchrLastEditor='' then fchrMaker else fchrLastEditor end as fchrMaker," & vbNewLine
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN '1' ELSE '0' END AS fchrAudit," & vbNewLine
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN '已审核' ELSE '未审核' END AS fchrAuditCN," & vbNewLine
        strSQL = strSQL & "convert(varchar(30),fdtmAuditDate,121) as fchrAuditDate," & vbNewLine
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN fchrVerifier ELSE '' END AS fchrVerifier," & vbNewLine
        strSQL = strSQL & "fchrOpinion,fbitExport," & vbNewLine
        strSQL = strSQL & "convert(varchar(30),fdtmLastModifyTime,121) as fchrLastModifyTime,fchrTimeStamp,fbitAllowDiscountCard,ftinPromotionUnitOrder " & vbNewLine
        ' Everything after the double dash is a SQL line comment, so the account clause is not
        ' part of the filter and rows are matched on the ploy ID alone. The same pattern recurs in
        ' the period, store, group, detail and condition queries. In those queries a following
        ' vbNewLine ends the comment before the order by.
        strSQL = strSQL & "from PromotionPloy with(nolock) where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and " _
            & "fchrAccountID = '" & AccountID & "'"
        rsTemp0 = Conn.Execute(CType(strSQL, String))
        On Error GoTo L1
        ' ADO provider errors are read from Conn.Errors after Execute. None of the three failure
        ' branches jumps explicitly: each sets strErr and falls out of the If straight to L1. More
        ' than one row for the same ID is refused rather than one being picked. RecordCount
        ' depends on the cursor ADO opens; when the provider reports -1, EOF alone decides.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbNewLine _
                & "详细信息：" & Conn.Errors(0).Description
        ElseIf rsTemp0.EOF = True Or rsTemp0.RecordCount = 0 Then
            strErr = "根据促销活动ID，取促销活动信息失败！该促销活动可能已经被删除。"
        ElseIf rsTemp0.RecordCount > 1 Then
            strErr = "根据促销活动ID，取促销活动信息失败！存在促销活动ID相同的多条记录。"
        Else
            ' 构造Data框架
            strXml = "<Data MainID='" & "4e62dc66-657f-4526-8a13-f7aeaa80a725" & "'>" _
                    & "<Head><Row>"
            strXml = strXml & "<fchrPromotionPloyID Value=''/>"
            strXml = strXml & "<fchrAccountID Value=''/>"
            strXml = strXml & "<fchrPromotionPloyCode Value=''/>"
            strXml = strXml & "<fchrPromotionPloyName Value=''/>"
            strXml = strXml & "<fchrPromotionPloyTitle Value=''/>"
            strXml = strXml & "<fdtmStartDate Value=''/>"
            strXml = strXml & "<fdtmEndDate Value=''/>"
            strXml = strXml & "<fbitMultiPeriod Value=''/>"
            strXml = strXml & "<fbitPeriodCanBeModifyByStore Value=''/>"
            strXml = strXml & "<ftinVipPriceRule Value=''/>"
            strXml = strXml & "<fchrMemo Value=''/>"
            strXml = strXml & "<fchrMaker Value=''/>"
            strXml = strXml & "<ftinAudit Value=''/>"
            strXml = strXml & "<fdtmAuditDate Value=''/>"
            strXml = strXml & "<fchrVerifier Value=''/>"
            strXml = strXml & "<fchrOpinion Value=''/>"
            strXml = strXml & "<fbitExport Value=''/>"
            strXml = strXml & "<fdtmLastModifyTime Value=''/>"
            strXml = strXml & "<fchrTimeStamp Value=''/>"
            strXml = strXml & "<fbitAllowDiscountCard Value=''/>"
            strXml = strXml & "<ftinPromotionUnitOrder Value=''/>"
            strXml = strXml & "</Row><Period></Period><Store></Store><Group></Group></Head><Data></Data></Data>"
            ' 原始数据载入xml doc
            If objXmlDom.loadXML(strXml) = False Then
                ' loadXML returns False instead of raising on malformed text; the skeleton is a
                ' literal, so this branch is reached only if that literal is edited into invalid
                ' XML.
                strErr = "载入XML错误！"
                GoTo L1
            End If
            '填充基本信息
            Dim curNode As MSXML2.IXMLDOMElement
            curNode = objXmlDom.documentElement
            ReNode1 = curNode.selectSingleNode("/Data/Head")
            ' The ploy ID, account ID and timestamp are written twice: once as attributes on the
            ' Head element and again as Value attributes of the matching elements inside Head/Row.
            ReNode1.setAttribute("fchrPromotionPloyID", rsTemp0.Fields("fchrPromotionPloyID").Value)
            If rsTemp0.Fields("fchrPromotionPloyID").Value = "" Then
            End If
            ReNode1.setAttribute("fchrAccountID", rsTemp0.Fields("fchrAccountID").Value)
            ReNode1.setAttribute("fchrTimeStamp", rsTemp0.Fields("fchrTimeStamp").Value)
            ' ReNode8 points at the header Row here so that each field element can be found by
            ' name. The same variable is reused for the newly created Row elements further down.
            ReNode8 = curNode.selectSingleNode("/Data/Head/Row")
            ' 促销活动信息
            ReNode1 = ReNode8.selectSingleNode("fchrPromotionPloyID")
            ' Each header field is written as a Value attribute on its skeleton element. Database
            ' nulls become an empty string, so the element always has a Value even when the column
            ' is null.
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrPromotionPloyID").Value), "", rsTemp0.Fields("fchrPromotionPloyID").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrAccountID")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrAccountID").Value), "", rsTemp0.Fields("fchrAccountID").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrPromotionPloyCode")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrPromotionPloyCode").Value), "", rsTemp0.Fields("fchrPromotionPloyCode").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrPromotionPloyName")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrPromotionPloyName").Value), "", rsTemp0.Fields("fchrPromotionPloyName").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrPromotionPloyTitle")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrPromotionPloyTitle").Value), "", rsTemp0.Fields("fchrPromotionPloyTitle").Value))
            ReNode1 = ReNode8.selectSingleNode("fdtmStartDate")
            ' The skeleton elements named fdtmStartDate and fdtmEndDate receive the yyyy-mm-dd
            ' text from the fchrStartDate and fchrEndDate aliases. In the same way, ftinAudit
            ' receives the '1'/'0' text that the query produced as fchrAudit.
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrStartDate").Value), "", rsTemp0.Fields("fchrStartDate").Value))
            ReNode1 = ReNode8.selectSingleNode("fdtmEndDate")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrEndDate").Value), "", rsTemp0.Fields("fchrEndDate").Value))
            ReNode1 = ReNode8.selectSingleNode("fbitMultiPeriod")
            ' Bit columns are mapped to "1" or "0" through IIf, which converts the field value to
            ' Boolean. A null in a bit column therefore raises a cast error and ends at L1 instead
            ' of producing an empty Value.
            ReNode1.setAttribute("Value", IIf(rsTemp0.Fields("fbitMultiPeriod").Value, "1", "0"))
            ReNode1 = ReNode8.selectSingleNode("fbitPeriodCanBeModifyByStore")
            ReNode1.setAttribute("Value", IIf(rsTemp0.Fields("fbitPeriodCanBeModifyByStore").Value, "1", "0"))
            ReNode1 = ReNode8.selectSingleNode("ftinVipPriceRule")
            ' ftinVipPriceRule is numeric, so it is converted explicitly to text before being set;
            ' a null becomes an empty string.
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("ftinVipPriceRule").Value), "", CType(rsTemp0.Fields("ftinVipPriceRule").Value, String)))
            ReNode1 = ReNode8.selectSingleNode("fchrMemo")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrMemo").Value), "", rsTemp0.Fields("fchrMemo").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrMaker")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrMaker").Value), "", rsTemp0.Fields("fchrMaker").Value))
            ReNode1 = ReNode8.selectSingleNode("ftinAudit")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrAudit").Value), "", rsTemp0.Fields("fchrAudit").Value))
            ReNode1 = ReNode8.selectSingleNode("fdtmAuditDate")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrAuditDate").Value), "", rsTemp0.Fields("fchrAuditDate").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrVerifier")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrVerifier").Value), "", rsTemp0.Fields("fchrVerifier").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrOpinion")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrOpinion").Value), "", rsTemp0.Fields("fchrOpinion").Value))
            ReNode1 = ReNode8.selectSingleNode("fbitExport")
            ReNode1.setAttribute("Value", IIf(rsTemp0.Fields("fbitExport").Value, "1", "0"))
            ReNode1 = ReNode8.selectSingleNode("fdtmLastModifyTime")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrLastModifyTime").Value), "", rsTemp0.Fields("fchrLastModifyTime").Value))
            ReNode1 = ReNode8.selectSingleNode("fchrTimeStamp")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fchrTimeStamp").Value), "", rsTemp0.Fields("fchrTimeStamp").Value))
            ReNode1 = ReNode8.selectSingleNode("fbitAllowDiscountCard")
            ' Unlike the bit columns above, fbitAllowDiscountCard is not mapped to "1"/"0". A null
            ' becomes empty, and any other value is passed to setAttribute exactly as the provider
            ' returns it.
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("fbitAllowDiscountCard").Value), "", rsTemp0.Fields("fbitAllowDiscountCard").Value))
            ReNode1 = ReNode8.selectSingleNode("ftinPromotionUnitOrder")
            ReNode1.setAttribute("Value", IIf(IsDBNull(rsTemp0.Fields("ftinPromotionUnitOrder").Value), "", rsTemp0.Fields("ftinPromotionUnitOrder").Value))

            ' The header record set is closed before the connection runs the next query; each
            ' later stage closes its own record set the same way on the success path.
            UDRP_Helpers.CloseRecordSet(rsTemp0)
            ' 取促销时段信息
            strSQL = "select fchrPPPeriodID,fintStartTime,fintEndTime from PromotionPloyPeriod with(nolock)" & vbNewLine
            ' Periods are selected for this ploy and ordered by start time, so the Rows under
            ' Head/Period come out in chronological order.
            strSQL = strSQL & "where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and " _
                   & "fchrAccountID = '" & AccountID & "'" & vbNewLine
            strSQL = strSQL & "order by fintStartTime"
            rsTemp1 = Conn.Execute(CType(strSQL, String))
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销时段 信息失败！" & vbNewLine _
                    & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            ' A ploy with no period rows is treated as an error. Stores and groups, by contrast,
            ' may be empty and simply leave their containers without Rows.
            If rsTemp1.EOF = True Or rsTemp1.RecordCount = 0 Then
                strErr = "根据促销活动ID，取 促销时段 信息失败！该促销活动的 促销时段 不存在！"
                GoTo L1
            End If

            ReNode1 = curNode.selectSingleNode("/Data/Head/Period")

            ' Each period becomes a Row appended to Head/Period, carrying its ID and its start and
            ' end times as text.
            Do While rsTemp1.EOF = False
                ReNode8 = objXmlDom.createNode(1, "Row", "")
                ReNode8.setAttribute("fchrPPPeriodID", IIf(IsDBNull(rsTemp1.Fields("fchrPPPeriodID").Value), "", rsTemp1.Fields("fchrPPPeriodID").Value))
                ColValue = CShort(rsTemp1.Fields("fintStartTime").Value)
                ' Times are stored as minutes since midnight and formatted as zero-padded hours
                ' and minutes. For 545, 545 \ 60 = 9 and 545 Mod 60 = 5, so Right("009",2) and
                ' Right("005",2) give "09:05". A value of 1440 gives "24:00".
                ReNode8.setAttribute("fintStartTime", Right("00" & CStr(ColValue \ 60), 2) & ":" & Right("00" & CStr(ColValue Mod 60), 2))
                ColValue = CShort(rsTemp1.Fields("fintEndTime").Value)
                ReNode8.setAttribute("fintEndTime", Right("00" & CStr(ColValue \ 60), 2) & ":" & Right("00" & CStr(ColValue Mod 60), 2))
                ReNode1.appendChild(ReNode8)
                rsTemp1.MoveNext()
            Loop

            On Error GoTo L1
            UDRP_Helpers.CloseRecordSet(rsTemp1)
            ' 取促销门店信息
            strSQL = "select PPS.fchrPPStoreID,PPS.fchrStoreID,S.fchrStoreCode,S.fchrStoreName," & vbNewLine
            strSQL = strSQL & "case S.fchrStoreType when '01' then '直营店' when '02' then '加盟店' when '03' then '直营专柜' when '04' then '代销专柜' else '' end as fchrStoreTypeCN," & vbNewLine
            strSQL = strSQL & "PPS.fbitMustBeExec,PPS.fbitStopExec,convert(varchar(10),PPS.fdtmStopTime,121) as fchrStopTime,PPS.fbitExport," & vbNewLine
            strSQL = strSQL & "convert(varchar(30),PPS.fdtmLastModifyTime,121) as fchrLastModifyTime,PPS.fchrTimeStamp,PPS.fbitDoubleScreen " & vbNewLine
            strSQL = strSQL & "from PromotionPloyStore PPS with(nolock)" & vbNewLine
            ' Because of the inner join and the conditions on fbitUsed and fbitExport, stores that
            ' are unused, not exported or missing from StoreDefine are left out silently rather
            ' than raising an error.
            strSQL = strSQL & "inner join StoreDefine S on S.fchrStoreDefineID = PPS.fchrStoreID" & vbNewLine
            strSQL = strSQL & "where S.fbitUsed = 1 and S.fbitExport = 1 and PPS.fchrPromotionPloyID = '" & PromotionPloyID & "'-- and " _
                    & "PPS.fchrAccountID = '" & AccountID & "'" & vbNewLine
            ' Store rows come out grouped by store type and, within a type, ordered by store code.
            strSQL = strSQL & "order by S.fchrStoreType, S.fchrStoreCode"
            rsTemp2 = Conn.Execute(CType(strSQL, String))
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销门店 信息失败！" & vbNewLine _
                    & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If

            ReNode1 = curNode.selectSingleNode("/Data/Head/Store")

            ' Each store becomes a Row under Head/Store, carrying the link ID, the store ID, code,
            ' name, type label, stop time and timestamp as attributes.
            Do While rsTemp2.EOF = False
                ReNode8 = objXmlDom.createNode(1, "Row", "")
                ReNode8.setAttribute("fchrPPStoreID", IIf(IsDBNull(rsTemp2.Fields("fchrPPStoreID").Value), "", rsTemp2.Fields("fchrPPStoreID").Value))
                ReNode8.setAttribute("fchrStoreID", IIf(IsDBNull(rsTemp2.Fields("fchrStoreID").Value), "", rsTemp2.Fields("fchrStoreID").Value))
                ReNode8.setAttribute("fchrStoreCode", IIf(IsDBNull(rsTemp2.Fields("fchrStoreCode").Value), "", rsTemp2.Fields("fchrStoreCode").Value))
                ReNode8.setAttribute("fchrStoreName", IIf(IsDBNull(rsTemp2.Fields("fchrStoreName").Value), "", rsTemp2.Fields("fchrStoreName").Value))
                ReNode8.setAttribute("fchrStoreType", IIf(IsDBNull(rsTemp2.Fields("fchrStoreTypeCN").Value), "", rsTemp2.Fields("fchrStoreTypeCN").Value))
                ' The store bit columns fbitMustBeExec, fbitStopExec, fbitExport and
                ' fbitDoubleScreen are mapped to "1"/"0". As with the header, a null in any of
                ' them raises and ends at L1.
                ReNode8.setAttribute("fbitMustBeExec", IIf(rsTemp2.Fields("fbitMustBeExec").Value, "1", "0"))
                ReNode8.setAttribute("fbitStopExec", IIf(rsTemp2.Fields("fbitStopExec").Value, "1", "0"))
                ReNode8.setAttribute("fdtmStopTime", IIf(IsDBNull(rsTemp2.Fields("fchrStopTime").Value), "", rsTemp2.Fields("fchrStopTime").Value))
                ReNode8.setAttribute("fbitExport", IIf(rsTemp2.Fields("fbitExport").Value, "1", "0"))
                ReNode8.setAttribute("fchrTimeStamp", IIf(IsDBNull(rsTemp2.Fields("fchrTimeStamp").Value), "", rsTemp2.Fields("fchrTimeStamp").Value))
                ReNode8.setAttribute("fbitDoubleScreen", IIf(rsTemp2.Fields("fbitDoubleScreen").Value, "1", "0"))
                ReNode1.appendChild(ReNode8)
                rsTemp2.MoveNext()
            Loop

            On Error GoTo L1
            UDRP_Helpers.CloseRecordSet(rsTemp2)
            ' 取促销方案主表信息
            strSQL = "select fchrPromotionUnitGroupID,fchrPromotionUnitGroupName,fchrPromotionUnitGroupMemo" & vbNewLine
            strSQL = strSQL & "from PromotionUnitGroup with(nolock) where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and " _
                    & "fchrAccountID = '" & AccountID & "'" & vbNewLine
            strSQL = strSQL & "order by fchrPromotionUnitGroupName"
            rsTemp3 = Conn.Execute(CType(strSQL, String))
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销方案主表 信息失败！" & vbNewLine _
                    & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If

            ReNode1 = curNode.selectSingleNode("/Data/Head/Group")

            ' For each group the group ID is written first and then validated. The details linked
            ' to the group are then read, and the finished Row is appended to Head/Group.
            Do While rsTemp3.EOF = False
                ReNode8 = objXmlDom.createNode(1, "Row", "")
                ReNode8.setAttribute("fchrPromotionUnitGroupID", IIf(IsDBNull(rsTemp3.Fields("fchrPromotionUnitGroupID").Value), "", rsTemp3.Fields("fchrPromotionUnitGroupID").Value))

                ' A group without an ID cannot be linked to its details, so the whole load stops
                ' here, and the group's name is put into strErr.
                If IsDBNull(rsTemp3.Fields("fchrPromotionUnitGroupID").Value) Or rsTemp3.Fields("fchrPromotionUnitGroupID").Value = "" Then
                    strErr = "内部错误：根据促销活动ID，取 促销方案子表 信息失败！" _
                        & "数据错误：促销方案[" & rsTemp3.Fields("fchrPromotionUnitGroupName").Value & "]的主表ID为空！"
                    GoTo L1
                End If
                ' The details linked to a group are read through PromotionUnitGroupDetail and
                ' joined to PromotionPloyDetail for their order and memo. A link whose detail row
                ' no longer exists drops out of the inner join. SubRows follow the detail
                ' fintOrder, and a null memo comes back as an empty string.
                strSQL = "select PGD.fchrPromotionUnitGroupDetailID,PPD.fintOrder,isnull(PPD.fchrMemo,'') as  fchrMemo,PGD.fchrPPDetailID from PromotionUnitGroupDetail PGD with(nolock)" & vbNewLine
                strSQL = strSQL & "inner join PromotionPloyDetail PPD on PPD.fchrPPDetailID = PGD.fchrPPDetailID where PGD.fchrPromotionUnitGroupID = '" & Replace(rsTemp3.Fields("fchrPromotionUnitGroupID").Value, "'", "''") & "' -- and " _
                        & "PGD.fchrAccountID = '" & AccountID & "'" & vbNewLine
                strSQL = strSQL & "order by PPD.fintOrder"
                rsTemp6 = Conn.Execute(CType(strSQL, String))
                On Error GoTo L1
                If Conn.Errors.Count > 0 Then
                    strErr = "内部错误：根据促销活动ID，取 促销方案子表 信息失败！" & vbNewLine _
                        & "详细信息：" & Conn.Errors(0).Description
                    GoTo L1
                End If
                ' Each link becomes a SubRow child of the group Row. It carries the link ID, the
                ' detail's order and memo, and the detail ID that ties it to a Row under the inner
                ' Data element.
                Do While rsTemp6.EOF = False
                    ReNode2 = objXmlDom.createNode(1, "SubRow", "")
                    ReNode2.setAttribute("fchrPromotionUnitGroupDetailID", IIf(IsDBNull(rsTemp6.Fields("fchrPromotionUnitGroupDetailID").Value), "", rsTemp6.Fields("fchrPromotionUnitGroupDetailID").Value))
                    ReNode2.setAttribute("fintOrder", IIf(IsDBNull(rsTemp6.Fields("fintOrder").Value), "", CType(rsTemp6.Fields("fintOrder").Value, String)))
                    ReNode2.setAttribute("fchrMemo", IIf(IsDBNull(rsTemp6.Fields("fchrMemo").Value), "", CType(rsTemp6.Fields("fchrMemo").Value, String)))
                    ReNode2.setAttribute("fchrPPDetailID", IIf(IsDBNull(rsTemp6.Fields("fchrPPDetailID").Value), "", rsTemp6.Fields("fchrPPDetailID").Value))
                    ReNode8.appendChild(ReNode2)
                    rsTemp6.MoveNext()
                Loop
                On Error GoTo L1
                UDRP_Helpers.CloseRecordSet(rsTemp6)

                ' The group name and memo are set as attributes after the SubRows are appended;
                ' attributes are unordered relative to child elements, so the output is the same
                ' either way.
                ReNode8.setAttribute("fchrPromotionUnitGroupName", IIf(IsDBNull(rsTemp3.Fields("fchrPromotionUnitGroupName").Value), "", rsTemp3.Fields("fchrPromotionUnitGroupName").Value))
                ReNode8.setAttribute("fchrMemo", IIf(IsDBNull(rsTemp3.Fields("fchrPromotionUnitGroupMemo").Value), "", rsTemp3.Fields("fchrPromotionUnitGroupMemo").Value))

                ReNode1.appendChild(ReNode8)
                rsTemp3.MoveNext()

            Loop

            On Error GoTo L1
            UDRP_Helpers.CloseRecordSet(rsTemp3)
            ' 取促销方案子表其它的信息
            strSQL = "select PPD.fchrPPDetailID,PPD.fchrPromotionUnitID,PU.fchrPromotionUnitCode,PU.fchrPromotionUnitName,PU.ftinPromotionUnitMode," & vbNewLine
            ' fchrGroupList is produced per detail row by the database function
            ' dbo.f_GetPromotionUnitGroupListField, and its result is copied into the XML
            ' unchanged. The memo and the four containment fields are wrapped in isnull, so they
            ' arrive as empty strings instead of nulls.
            strSQL = strSQL & "PPD.ftinPromotionUnitCondition,PPD.fchrItemRangeSQL,PPD.fchrItemRangeSQL4Back,PPD.fchrItemRangeSQLText,PPD.fchrProViewSQL,dbo.f_GetPromotionUnitGroupListField(PPD.fchrPPDetailID) as fchrGroupList,PPD.fintOrder,PPD.fchrAnaSQL,PPD.fintAssignMode,PPD.fbitOnlyVip,PPD.fchrWeekDays,isnull(PPD.fchrMemo,'') as fchrMemo,isnull(PPD.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PPD.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PPD.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PPD.fchrContItemSQL,'') as fchrContItemSQL " & vbNewLine
            ' Detail rows are joined to PromotionUnit for the unit code, name and mode, so a
            ' detail whose unit no longer exists is omitted. Rows are ordered by fintOrder.
            strSQL = strSQL & " from PromotionPloyDetail PPD with(nolock) inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID where PPD.fchrPromotionPloyID = '" & PromotionPloyID & "'-- and PPD.fchrAccountID = '" & AccountID & "'" & vbNewLine
            strSQL = strSQL & "order by PPD.fintOrder"

            rsTemp4 = Conn.Execute(CType(strSQL, String))
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！" & vbNewLine _
                    & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            ' The two decimal-digit settings and the free-item titles are needed only while
            ' building the conditions of detail rows, so they are read only when the detail query
            ' reported rows.
            If rsTemp4.RecordCount > 0 Then
                ' 在构造XML时，需要按照小数位数的定义进行定义
                strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & AccountID & "'" _
                    & " and fchrParamterCode = 'PriceDecimalDigits'" & vbNewLine
                ' The setting row is looked up by a fixed parameter code for this account.
                ' Fields(0) is read directly, so if no row exists, reading from the empty record
                ' set raises and the load ends at L1.
                rsTemp5 = Conn.Execute(CType(strSQL, String))

                On Error GoTo L1
                If Conn.Errors.Count > 0 Then
                    strErr = "内部错误：取单价小数位数失败！所在模块：[GetItemUserDefValueRange] " _
                        & "根据商品ID，取其可用自由项取值信息。" & vbNewLine _
                        & "详细信息：" & Conn.Errors(0).Description
                    GoTo L1
                Else
                    vatPriceLimit = rsTemp5.Fields(0).Value
                    If vatPriceLimit = "" Or IsDBNull(vatPriceLimit) Then
                        strErr = "系统参数[单价小数位数]设置不正确！"
                        GoTo L1
                    End If
                    If IsNumeric(vatPriceLimit) = False Then
                        strErr = "单价小数位数不是数字！"
                        GoTo L1
                    Else
                        ' The setting must be a whole number within the Short range. CShort
                        ' rounds, so "2" gives 2 against 2.0 and passes, while "2.5" gives 2
                        ' against 2.5 and fails with the not-integer message. SQL Server further
                        ' accepts only 0 to 28 as the scale in decimal(28,n); a larger value makes
                        ' the condition query fail through Conn.Errors.
                        If CShort(vatPriceLimit) <> CDbl(vatPriceLimit) Then
                            strErr = "单价小数位数不是整数！"
                            GoTo L1
                        End If
                    End If
                End If
                UDRP_Helpers.CloseRecordSet(rsTemp5)
                On Error GoTo L1
                ' The quantity digits go through the same read and checks. The step conditions use
                ' them to format the minimum quantity, step quantity and present number.
                strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & AccountID & "'" _
                    & " and fchrParamterCode = 'QuantityDecimalDigits'" & vbNewLine
                rsTemp5 = Conn.Execute(CType(strSQL, String))
                On Error GoTo L1
                If Conn.Errors.Count > 0 Then
                    strErr = "内部错误：取数量小数位数失败！所在模块：[GetItemUserDefValueRange] " _
                        & "根据商品ID，取其可用自由项取值信息。" & vbNewLine _
                        & "详细信息：" & Conn.Errors(0).Description
                    GoTo L1
                Else
                    vatAccountLimit = rsTemp5.Fields(0).Value
                    If vatAccountLimit = "" Or IsDBNull(vatAccountLimit) Then
                        strErr = "系统参数[数量小数位数]设置不正确！"
                        GoTo L1
                    End If
                    If IsNumeric(vatAccountLimit) = False Then
                        strErr = "数量小数位数不是数字！"
                        GoTo L1
                    Else
                        If CShort(vatAccountLimit) <> CDbl(vatAccountLimit) Then
                            strErr = "数量小数位数不是整数！"
                            GoTo L1
                        End If
                    End If
                End If
                UDRP_Helpers.CloseRecordSet(rsTemp5)
                On Error GoTo L1
                ' Ten default entries are prepared first so that free items without a UserDef row
                ' still get a title (the default text followed by the item's number) and an empty
                ' definition ID. Clone gives each slot its own array; storing arrLevelInfo itself
                ' would make all ten slots share one array.
                arrLevelList = New Object(9) {}
                arrLevelInfo = New Object(1) {}
                For i = 0 To 9
                    arrLevelInfo(0) = "未启用自由项" & CStr(i + 1)
                    arrLevelInfo(1) = ""
                    arrLevelList(i) = arrLevelInfo.Clone()
                Next

                ' Titles are loaded for the whole account in fintOrder order, and each row
                ' overwrites the default slot at its own order number.
                strSQL = "select fintOrder, fchrDefItemName, fchrDefItemID from UserDef with(nolock)" _
                        & " where fchrAccountID = '" & AccountID & "'" & vbNewLine
                strSQL = strSQL & "order by fintOrder"
                rsTemp7 = Conn.Execute(CType(strSQL, String))
                On Error GoTo L1
                If Conn.Errors.Count > 0 Then
                    strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] " _
                        & "根据商品ID，取其可用自由项取值信息。" & vbNewLine _
                        & "详细信息：" & Conn.Errors(0).Description
                    GoTo L1
                Else
                    Do Until rsTemp7.EOF = True
                        ' A null fintOrder cannot be mapped to a slot, so the load stops, and the
                        ' message names the offending definition and its ID.
                        If IsDBNull(rsTemp7.Fields(0).Value) Then
                            strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] " _
                                & "根据商品ID，取其可用自由项取值信息。" & vbNewLine _
                                & "错误原因：当前机构的自由项档案存在 fintOrder 为空的记录：" _
                                & IIf(IsDBNull(rsTemp7.Fields(1).Value), "", rsTemp7.Fields(1).Value) _
                                & "[" _
                                & IIf(IsDBNull(rsTemp7.Fields(2).Value), "", rsTemp7.Fields(2).Value) _
                                & "]！"
                            GoTo L1
                        End If
                        ' A fresh two-element array is created for every row before cloning, so
                        ' later rows cannot alter slots filled earlier.
                        arrLevelInfo = New Object(1) {}
                        arrLevelInfo(0) = IIf(IsDBNull(rsTemp7.Fields(1).Value), "", rsTemp7.Fields(1).Value)
                        arrLevelInfo(1) = IIf(IsDBNull(rsTemp7.Fields(2).Value), "", rsTemp7.Fields(2).Value)
                        ' fintOrder is one-based: order 3 fills arrLevelList(2). An order outside
                        ' 1 to 10 falls outside the array bounds, raises an error and ends at L1.
                        ' When two rows share an order, the later row's values remain in the slot.
                        arrLevelList(rsTemp7.Fields(0).Value - 1) = arrLevelInfo.Clone
                        rsTemp7.MoveNext()
                    Loop
                End If
                On Error GoTo L1
                UDRP_Helpers.CloseRecordSet(rsTemp7)
                On Error GoTo L1
            End If

            ' Detail rows go under the inner Data element, one Row each. Each field is a child
            ' element carrying a Value attribute, matching the header Row layout rather than the
            ' attribute-only layout of the Period, Store and Group rows.
            ReNode1 = curNode.selectSingleNode("/Data/Data")
            While rsTemp4.EOF = False
                ReNode8 = objXmlDom.createNode(1, "Row", "")
                ReNode2 = objXmlDom.createNode(1, "fchrPPDetailID", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(0).Value), "", rsTemp4.Fields(0).Value))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrPromotionUnitID", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(1).Value), "", rsTemp4.Fields(1).Value))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrPromotionUnitCode", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(2).Value), "", rsTemp4.Fields(2).Value))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrPromotionUnitName", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(3).Value), "", rsTemp4.Fields(3).Value))
                ReNode8.appendChild(ReNode2)
                ' The output element is named fchrPromotionUnitMode although the column is
                ' ftinPromotionUnitMode. Readers of the XML must use the element name written
                ' here.
                ReNode2 = objXmlDom.createNode(1, "fchrPromotionUnitMode", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(4).Value), "", CType(rsTemp4.Fields(4).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "ftinPromotionUnitCondition", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(5).Value), "", CType(rsTemp4.Fields(5).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fintAssignMode", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(13).Value), "", CType(rsTemp4.Fields(13).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fbitOnlyVip", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(14).Value), "", CType(rsTemp4.Fields(14).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrWeekDays", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(15).Value), "", CType(rsTemp4.Fields(15).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrMemo", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(16).Value), "", CType(rsTemp4.Fields(16).Value, String)))
                ReNode8.appendChild(ReNode2)

                ' The four containment SQL fields are already wrapped in isnull in the query, so
                ' the IsDBNull tests here never take their empty-string branch.
                ReNode2 = objXmlDom.createNode(1, "fchrContItemSQLText", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(17).Value), "", CType(rsTemp4.Fields(17).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrContItemRangeSQL", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(18).Value), "", CType(rsTemp4.Fields(18).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrContItemRangeSQLBack", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(19).Value), "", CType(rsTemp4.Fields(19).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrContItemSQL", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(20).Value), "", CType(rsTemp4.Fields(20).Value, String)))
                ReNode8.appendChild(ReNode2)

                ' The stored SQL texts are written verbatim as attribute values; MSXML escapes
                ' quotes, ampersands and angle brackets when serializing, so the text reads back
                ' exactly as stored.
                ReNode2 = objXmlDom.createNode(1, "fchrItemRangeSQL", "")
                strTemp = IIf(IsDBNull(rsTemp4.Fields(6).Value), "", rsTemp4.Fields(6).Value)
                ReNode2.setAttribute("Value", strTemp)
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrItemRangeSQL4Back", "")
                strTemp = IIf(IsDBNull(rsTemp4.Fields(7).Value), "", rsTemp4.Fields(7).Value)
                ReNode2.setAttribute("Value", strTemp)
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrItemRangeSQLText", "")
                strTemp = IIf(IsDBNull(rsTemp4.Fields(8).Value), "", rsTemp4.Fields(8).Value)
                ReNode2.setAttribute("Value", strTemp)
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrProViewSQL", "")
                strTemp = IIf(IsDBNull(rsTemp4.Fields(9).Value), "", rsTemp4.Fields(9).Value)
                ReNode2.setAttribute("Value", strTemp)
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrGroupList", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(10).Value), "", rsTemp4.Fields(10).Value))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fintOrder", "")
                ReNode2.setAttribute("Value", IIf(IsDBNull(rsTemp4.Fields(11).Value), "", CType(rsTemp4.Fields(11).Value, String)))
                ReNode8.appendChild(ReNode2)
                ReNode2 = objXmlDom.createNode(1, "fchrAnaSQL", "")
                strTemp = IIf(IsDBNull(rsTemp4.Fields(12).Value), "", rsTemp4.Fields(12).Value.ToString)
                ReNode2.setAttribute("Value", strTemp)
                ReNode8.appendChild(ReNode2)
                ' SubCond collects this detail's condition rows. It is created before the checks
                ' so that either branch below can append SubCondRow children to it.
                ReNode2 = objXmlDom.createNode(1, "SubCond", "")

                ' A detail without an ID cannot be used to fetch its conditions, and a null unit
                ' mode cannot select a branch, so either case stops the whole load with a
                ' data-error message.
                If IsDBNull(rsTemp4.Fields(0).Value) Or rsTemp4.Fields(0).Value = "" Then
                    strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！" _
                        & "所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" _
                        & vbNewLine _
                        & "错误原因：数据错误：促销活动明细的行ID为空！"
                    GoTo L1
                End If

                If IsDBNull(rsTemp4.Fields(4).Value) Then
                    strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！" _
                        & "所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" _
                        & vbNewLine _
                        & "错误原因：数据错误：促销活动明细关联到的促销方式优惠方式为空！"
                    GoTo L1
                End If

                ' The unit mode chooses the condition table. "1" reads fixed promotion prices per
                ' item from PromotionConditionDPrice, and "2" to "5" read threshold steps from
                ' PromotionConditionDStep. Any other mode leaves SubCond empty. With Option Strict
                ' Off, a numeric field value is compared with these strings after conversion.
                Select Case rsTemp4.Fields(4).Value
                    Case "1"
                        ' 促销价
                        strSQL = "select PCP.fchrDPriceID,PCP.fchrItemID," & vbNewLine
                        strSQL = strSQL & "I.fchrItemCode,I.fchrItemName,I.fchrUnit,IT.fchrItemType,IT.fchrItemTypeName," & vbNewLine
                        strSQL = strSQL & "I.fbitFree1,I.fbitFree2,I.fbitFree3,I.fbitFree4,I.fbitFree5," & vbNewLine
                        strSQL = strSQL & "I.fbitFree6,I.fbitFree7,I.fbitFree8,I.fbitFree9,I.fbitFree10," & vbNewLine
                        strSQL = strSQL & "PCP.fchrFree1ValueID,PCP.fchrFree2ValueID,PCP.fchrFree3ValueID,PCP.fchrFree4ValueID,PCP.fchrFree5ValueID," & vbNewLine
                        strSQL = strSQL & "PCP.fchrFree6ValueID,PCP.fchrFree7ValueID,PCP.fchrFree8ValueID,PCP.fchrFree9ValueID,PCP.fchrFree10ValueID," & vbNewLine

                        ' The promotion price is cast to decimal(28,n) using the account's price
                        ' digits before becoming text, so it is rounded to that precision. With n
                        ' = 2, a stored 12.5 is returned as "12.50".
                        strSQL = strSQL & "cast(cast(PCP.flotPromotionPrice as decimal(28," & vatPriceLimit & ")) as varchar(35)) as fchrPromotionPrice," & vbNewLine
                        ' A null ftinSpecial is returned as 100, and a null item spec as an empty
                        ' string, so neither attribute is written from a null.
                        strSQL = strSQL & "isnull(PCP.ftinSpecial,100) as ftinSpecial," & vbNewLine
                        strSQL = strSQL & "isnull(I.fchrSpec,'') as fchrSpec," & vbNewLine

                        strSQL = strSQL & "V1.fchrValueName as fchrValueName1,V2.fchrValueName as fchrValueName2,V3.fchrValueName as fchrValueName3," & vbNewLine
                        strSQL = strSQL & "V4.fchrValueName as fchrValueName4,V5.fchrValueName as fchrValueName5,V6.fchrValueName as fchrValueName6," & vbNewLine
                        strSQL = strSQL & "V7.fchrValueName as fchrValueName7,V8.fchrValueName as fchrValueName8,V9.fchrValueName as fchrValueName9," & vbNewLine
                        strSQL = strSQL & "V10.fchrValueName as fchrValueName10,PCP.flotMinQuantity,PCP.flotMaxQuantity " & vbNewLine
                        strSQL = strSQL & "from PromotionConditionDPrice PCP with(nolock)" & vbNewLine
                        ' Item and item type are inner joins, so price rows for a deleted item or
                        ' item type are dropped without error. The ten value lookups are left
                        ' joins, so an unset or unknown value ID yields a null name rather than
                        ' removing the row.
                        strSQL = strSQL & "inner join Item I with(nolock) on I.fchrItemID = PCP.fchrItemID and I.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "inner join ItemType IT with(nolock) on IT.fchrItemTypeID = I.fchrItemTypeID and IT.fchrAccountID = I.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V1 with(nolock) on V1.fchrValueID = PCP.fchrFree1ValueID and V1.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V2 with(nolock) on V2.fchrValueID = PCP.fchrFree2ValueID and V2.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V3 with(nolock) on V3.fchrValueID = PCP.fchrFree3ValueID and V3.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V4 with(nolock) on V4.fchrValueID = PCP.fchrFree4ValueID and V4.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V5 with(nolock) on V5.fchrValueID = PCP.fchrFree5ValueID and V5.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V6 with(nolock) on V6.fchrValueID = PCP.fchrFree6ValueID and V6.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V7 with(nolock) on V7.fchrValueID = PCP.fchrFree7ValueID and V7.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V8 with(nolock) on V8.fchrValueID = PCP.fchrFree8ValueID and V8.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V9 with(nolock) on V9.fchrValueID = PCP.fchrFree9ValueID and V9.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "left join UserDefValues V10 with(nolock) on V10.fchrValueID = PCP.fchrFree10ValueID and V10.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                        strSQL = strSQL & "where PCP.fchrPPDetailID = '" & Replace(rsTemp4.Fields(0).Value, "'", "''") & "'-- and " _
                            & "PCP.fchrAccountID = '" & AccountID & "'" & vbNewLine
                        ' Price rows are ordered by item type, item code, the ten value names and
                        ' then the quantity bounds, so rows for the same item with different
                        ' free-item values sit next to each other.
                        strSQL = strSQL & "order by IT.fchrItemType,I.fchrItemCode," & vbNewLine
                        strSQL = strSQL & "V1.fchrValueName,V2.fchrValueName,V3.fchrValueName,V4.fchrValueName,V5.fchrValueName," & vbNewLine
                        strSQL = strSQL & "V6.fchrValueName,V7.fchrValueName,V8.fchrValueName,V9.fchrValueName,V10.fchrValueName,PCP.flotMinQuantity,PCP.flotMaxQuantity"
                        rsTemp8 = Conn.Execute(CType(strSQL, String))
                        On Error GoTo L1
                        If Conn.Errors.Count > 0 Then
                            strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（促销价） 信息失败！" & vbNewLine _
                                    & "详细信息：" & Conn.Errors(0).Description
                            GoTo L1
                        End If

                        ' Each price row becomes a SubCondRow carrying the price ID, the item
                        ' fields, the ten free-item value IDs, the formatted price, ftinSpecial
                        ' and the spec.
                        Do While rsTemp8.EOF = False
                            ReNode3 = objXmlDom.createNode(1, "SubCondRow", "")
                            ReNode3.setAttribute("fchrDPriceID", IIf(IsDBNull(rsTemp8.Fields("fchrDPriceID").Value), "", rsTemp8.Fields("fchrDPriceID").Value))
                            ReNode3.setAttribute("fchrItemID", IIf(IsDBNull(rsTemp8.Fields("fchrItemID").Value), "", rsTemp8.Fields("fchrItemID").Value))
                            ReNode3.setAttribute("fchrItemCode", IIf(IsDBNull(rsTemp8.Fields("fchrItemCode").Value), "", rsTemp8.Fields("fchrItemCode").Value))
                            ReNode3.setAttribute("fchrItemName", IIf(IsDBNull(rsTemp8.Fields("fchrItemName").Value), "", rsTemp8.Fields("fchrItemName").Value))
                            ReNode3.setAttribute("fchrItemUnit", IIf(IsDBNull(rsTemp8.Fields("fchrUnit").Value), "", rsTemp8.Fields("fchrUnit").Value))
                            ReNode3.setAttribute("fchrItemTypeCode", IIf(IsDBNull(rsTemp8.Fields("fchrItemType").Value), "", rsTemp8.Fields("fchrItemType").Value))
                            ReNode3.setAttribute("fchrItemTypeName", IIf(IsDBNull(rsTemp8.Fields("fchrItemTypeName").Value), "", rsTemp8.Fields("fchrItemTypeName").Value))
                            ReNode3.setAttribute("fchrFree1ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree1ValueID").Value), "", rsTemp8.Fields("fchrFree1ValueID").Value))
                            ReNode3.setAttribute("fchrFree2ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree2ValueID").Value), "", rsTemp8.Fields("fchrFree2ValueID").Value))
                            ReNode3.setAttribute("fchrFree3ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree3ValueID").Value), "", rsTemp8.Fields("fchrFree3ValueID").Value))
                            ReNode3.setAttribute("fchrFree4ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree4ValueID").Value), "", rsTemp8.Fields("fchrFree4ValueID").Value))
                            ReNode3.setAttribute("fchrFree5ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree5ValueID").Value), "", rsTemp8.Fields("fchrFree5ValueID").Value))
                            ReNode3.setAttribute("fchrFree6ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree6ValueID").Value), "", rsTemp8.Fields("fchrFree6ValueID").Value))
                            ReNode3.setAttribute("fchrFree7ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree7ValueID").Value), "", rsTemp8.Fields("fchrFree7ValueID").Value))
                            ReNode3.setAttribute("fchrFree8ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree8ValueID").Value), "", rsTemp8.Fields("fchrFree8ValueID").Value))
                            ReNode3.setAttribute("fchrFree9ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree9ValueID").Value), "", rsTemp8.Fields("fchrFree9ValueID").Value))
                            ReNode3.setAttribute("fchrFree10ValueID", IIf(IsDBNull(rsTemp8.Fields("fchrFree10ValueID").Value), "", rsTemp8.Fields("fchrFree10ValueID").Value))

                            ReNode3.setAttribute("flotPromotionPrice", IIf(IsDBNull(rsTemp8.Fields("fchrPromotionPrice").Value), "", rsTemp8.Fields("fchrPromotionPrice").Value))
                            ReNode3.setAttribute("ftinSpecial", IIf(IsDBNull(rsTemp8.Fields("ftinSpecial").Value), "", CType(rsTemp8.Fields("ftinSpecial").Value, String)))
                            ReNode3.setAttribute("fchrSpec", IIf(IsDBNull(rsTemp8.Fields("fchrSpec").Value), "", CType(rsTemp8.Fields("fchrSpec").Value, String)))

                            ' The item ID is needed to look up the item's allowed free-item
                            ' values, so a price row without one stops the load.
                            If IsDBNull(rsTemp8.Fields("fchrItemID").Value) Or rsTemp8.Fields("fchrItemID").Value = "" Then
                                strErr = "内部错误：根据商品ID，取 商品的自由项取值内容 信息失败！" _
                                            & "所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" _
                                            & vbNewLine _
                                            & "错误原因：数据错误：促销活动明细的商品ID为空！"
                                GoTo L1
                            End If
                            ' For each of the ten free items, the item's flag column at position i
                            ' + 6 decides whether a Select is built: fbitFree1 is at index 7 and
                            ' fbitFree10 at index 16. Only a null flag jumps to L2; any non-null
                            ' flag value leads to a Select.
                            For i = 1 To 10
                                If IsDBNull(rsTemp8.Fields(i + 6).Value) Then
                                    GoTo L2
                                End If
                                ' The Select records which value attribute it controls
                                ' (fchrFree1ValueID through fchrFree10ValueID) and takes its title
                                ' and definition ID from arrLevelList, with free item i using slot
                                ' i - 1.
                                ReNode5 = objXmlDom.createNode(1, "Select", "")
                                ReNode5.setAttribute("ID", "fchrFree" & CStr(i) & "ValueID")
                                ReNode5.setAttribute("Name", arrLevelList(i - 1)(0))
                                ReNode5.setAttribute("DBID", arrLevelList(i - 1)(1))

                                ' The batch first counts how many times this free item has been
                                ' allotted to this item in ItemAllotAnalysis. With no allotments
                                ' it lists every value defined for the free item; otherwise it
                                ' lists only the allotted values. Both branches return ID, code
                                ' and name ordered by name, so the reader below handles either.
                                strSQL = "if 0 = (select count(0) from ItemAllotAnalysis IAA with(nolock)" & vbNewLine
                                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = IAA.fchrDefItemID and U.fchrAccountID = IAA.fchrAccountID" & vbNewLine _
                                        & "where IAA.fchrAccountID = '" & AccountID & "' and IAA.fchrItemID = '" & Replace(rsTemp8.Fields(1).Value, "'", "''") _
                                        & "' and U.fintOrder = '" & CStr(i) & "'" & vbNewLine
                                strSQL = strSQL & ")" & vbNewLine
                                strSQL = strSQL & "select UV.fchrValueID,UV.fchrValueCode,UV.fchrValueName from UserDefValues UV with(nolock)" & vbNewLine
                                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = UV.fchrDefItemID and U.fchrAccountID = UV.fchrAccountID" & vbNewLine _
                                        & "where UV.fchrAccountID = '" & AccountID & "' and U.fintOrder = '" & CShort(i) & "'" & vbNewLine
                                strSQL = strSQL & "order by UV.fchrValueName" & vbNewLine
                                strSQL = strSQL & "else" & vbNewLine
                                strSQL = strSQL & "select UV.fchrValueID,UV.fchrValueCode,UV.fchrValueName from ItemAllotAnalysis IAA with(nolock)" & vbNewLine
                                strSQL = strSQL & "inner join UserDef U on U.fchrDefItemID = IAA.fchrDefItemID and U.fchrAccountID = IAA.fchrAccountID" & vbNewLine
                                strSQL = strSQL & "inner join UserDefValues UV on UV.fchrValueID = IAA.fchrValueID and UV.fchrAccountID = IAA.fchrAccountID" & vbNewLine _
                                        & "where IAA.fchrAccountID = '" & AccountID & "' and IAA.fchrItemID = '" & Replace(rsTemp8.Fields(1).Value, "'", "''") _
                                        & "' and U.fintOrder = '" & CStr(i) & "'" & vbNewLine
                                strSQL = strSQL & "order by UV.fchrValueName"

                                ' rsTemp1 was closed after the periods and is reused here. It is
                                ' opened once for every flagged free item of every price row, so
                                ' the number of queries grows with price rows times flagged free
                                ' items.
                                rsTemp1 = Conn.Execute(CType(strSQL, String))
                                On Error GoTo L1
                                If Conn.Errors.Count > 0 Then
                                    strErr = "内部错误：根据促销活动ID，取 商品的自由项取值 信息失败！" & vbNewLine _
                                        & "详细信息：" & Conn.Errors(0).Description
                                    GoTo L1
                                End If

                                ' The first option always has an empty value and the text 全部. An
                                ' empty value is also what a null value ID becomes on the
                                ' SubCondRow.
                                ReNode6 = objXmlDom.createNode(1, "option", "")
                                ReNode6.setAttribute("value", "")
                                ReNode6.text = "全部"
                                ReNode5.appendChild(ReNode6)

                                ' Each returned value becomes an option whose value attribute is
                                ' the value ID and whose text is the value name; nulls in either
                                ' become empty strings.
                                Do Until rsTemp1.EOF = True
                                    ReNode6 = objXmlDom.createNode(1, "option", "")
                                    ReNode6.setAttribute("value", IIf(IsDBNull(rsTemp1.Fields(0).Value), "", rsTemp1.Fields(0).Value))
                                    ReNode6.text = IIf(IsDBNull(rsTemp1.Fields(2).Value), "", rsTemp1.Fields(2).Value)
                                    ReNode5.appendChild(ReNode6)
                                    rsTemp1.MoveNext()
                                Loop
                                On Error GoTo L1
                                UDRP_Helpers.CloseRecordSet(rsTemp1)
                                ReNode3.appendChild(ReNode5)
' L2 is the skip target for free items whose flag is null. It sits just before Next, so the loop
' continues with the next i, and no Select or query is made for the skipped item.
L2:
                            Next
                            ' The SubCondRow is appended to SubCond only after all of its Selects
                            ' have been built.
                            ReNode2.appendChild(ReNode3)
                            rsTemp8.MoveNext()
                        Loop
                        On Error GoTo L1
                        UDRP_Helpers.CloseRecordSet(rsTemp8)
                    Case "2", "3", "4", "5"
                        ' 非促销价
                        strSQL = "select PCS.fchrDStepID,PCS.fbitOnlyVip," & vbNewLine
                        ' Each threshold column is filled only when the detail's condition or the
                        ' unit's mode uses it; otherwise it comes back as an empty string. The
                        ' lines starting with a double dash are SQL comments that end at
                        ' vbNewLine, so only the case expressions between them form columns.
                        strSQL = strSQL & "--case when PCS.flotMinMoney is null then '' else cast(PCS.flotMinMoney as varchar(35)) end as fchrMinMoney," & vbNewLine
                        ' Condition codes choose the threshold columns. For condition 7, min
                        ' money, step money and min quantity are filled and step quantity is
                        ' empty; for condition 12 only min quantity and step quantity are filled.
                        ' Quantities are cast to decimal(28,n) with the quantity digits, so with n
                        ' = 3 a min quantity of 2 reads "2.000".
                        strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then cast(PCS.flotMinMoney as varchar(35)) else '' end as fchrMinMoney," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotStepMoney is null then '' else cast(PCS.flotStepMoney as varchar(35)) end as fchrStepMoney," & vbNewLine
                        strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (3,7,15) then cast(PCS.flotStepMoney as varchar(35)) else '' end as fchrStepMoney," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotMinQuantity is null then '' else cast(cast(PCS.flotMinQuantity as decimal(28," & vatAccountLimit & ")) as varchar(35)) end as fchrMinQuantity," & vbNewLine
                        strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then cast(cast(PCS.flotMinQuantity as decimal(28," & vatAccountLimit & ")) as varchar(35)) else '' end as fchrMinQuantity," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotStepQuantity is null then '' else cast(cast(PCS.flotStepQuantity as decimal(28," & vatAccountLimit & ")) as varchar(35)) end as fchrStepQuantity," & vbNewLine
                        strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (12,13,15) then cast(cast(PCS.flotStepQuantity as decimal(28," & vatAccountLimit & ")) as varchar(35)) else '' end as fchrStepQuantity," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotDiscountRate is null then '' else cast(PCS.flotDiscountRate as varchar(8)) end as fchrDiscountRate," & vbNewLine
                        ' The unit mode chooses the benefit columns: 2 fills the discount rate and
                        ' 3 the discount amount. Modes 4 and 5 fill the add money, present number,
                        ' the three present range texts and the analysis SQL. Only mode 5 fills
                        ' the notice.
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 2 then cast(PCS.flotDiscountRate as varchar(8)) else '' end as fchrDiscountRate," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotDiscount is null then '' else cast(PCS.flotDiscount as varchar(16)) end as fchrDiscount," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 3 then cast(PCS.flotDiscount as varchar(16)) else '' end as fchrDiscount," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotAddMoney is null then '' else cast(PCS.flotAddMoney as varchar(35)) end as fchrAddMoney," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then cast(PCS.flotAddMoney as varchar(35)) else '' end as fchrAddMoney," & vbNewLine
                        strSQL = strSQL & "--case when PCS.flotPresentNum is null then '' else cast(cast(PCS.flotPresentNum as decimal(28," & vatAccountLimit & ")) as varchar(35)) end as fchrPresentNum," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then cast(cast(PCS.flotPresentNum as decimal(28," & vatAccountLimit & ")) as varchar(35)) else '' end as fchrPresentNum," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL else '' end as fchrPresentRangeSQL," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL4Back else '' end as fchrPresentRangeSQL4Back," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQLText else '' end as fchrPresentRangeSQLText," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 5 then PCS.fchrNotice else '' end as fchrNotice," & vbNewLine
                        strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrAnaSQL else '' end as fchrAnaSQL," & vbNewLine
                        strSQL = strSQL & "isnull(PCS.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PCS.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PCS.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PCS.fchrContItemSQL,'') as fchrContItemSQL," & vbNewLine
                        strSQL = strSQL & "isnull(PCS.fchrPresentNumSQL,'') as fchrPresentNumSQL,isnull(PCS.fchrPresentNumAnaSQL,'') as fchrPresentNumAnaSQL,isnull(PCS.fchrPresentNumSQLText,'') as fchrPresentNumSQLText " & vbNewLine
                        strSQL = strSQL & "from PromotionConditionDStep PCS with(nolock)" & vbNewLine
                        strSQL = strSQL & "inner join PromotionPloyDetail PPD on PPD.fchrPPDetailID = PCS.fchrPPDetailID" & vbNewLine
                        strSQL = strSQL & "inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID" & vbNewLine
                        strSQL = strSQL & "where PCS.fchrPPDetailID = '" & Replace(rsTemp4.Fields(0).Value, "'", "''") & "'-- and " _
                            & "PCS.fchrAccountID = '" & AccountID & "'" & vbNewLine
                        ' Steps are ordered by the minimum money and then the minimum quantity
                        ' that apply to the condition. Inapplicable thresholds sort as 0, so for a
                        ' quantity-only condition such as 4 the order comes from min quantity
                        ' alone.
                        strSQL = strSQL & "order by case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then PCS.flotMinMoney else 0 end," & vbNewLine
                        strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then PCS.flotMinQuantity else 0 end"
                        rsTemp8 = Conn.Execute(CType(strSQL, String))
                        On Error GoTo L1
                        If Conn.Errors.Count > 0 Then
                            strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（非促销价） 信息失败！" & vbNewLine _
                                    & "详细信息：" & Conn.Errors(0).Description
                            GoTo L1
                        End If

                        ' Each step becomes a SubCondRow under the flot-prefixed attribute names,
                        ' carrying text that the query has already formatted.
                        Do While rsTemp8.EOF = False
                            ReNode3 = objXmlDom.createNode(1, "SubCondRow", "")
                            ReNode3.setAttribute("fchrDStepID", IIf(IsDBNull(rsTemp8.Fields("fchrDStepID").Value), "", rsTemp8.Fields("fchrDStepID").Value))
                            ReNode3.setAttribute("fbitOnlyVip", IIf(rsTemp8.Fields("fbitOnlyVip").Value, "1", "0"))

                            If (rsTemp8.Fields("fbitOnlyVip").Value >= 0 And rsTemp8.Fields("fbitOnlyVip").Value <= 2) Then
                                ReNode3.setAttribute("fbitOnlyVip", rsTemp8.Fields("fbitOnlyVip").Value)
                            Else
                                ReNode3.setAttribute("fbitOnlyVip", "0")
                            End If


                            ReNode3.setAttribute("fbitOnlyVip", rsTemp8.Fields("fbitOnlyVip").Value)
                            ' The case expressions return an empty string, not null, when a
                            ' threshold does not apply. A stored null in an applicable column
                            ' still casts to null, and IIf turns it into an empty string here.
                            ReNode3.setAttribute("flotMinMoney", IIf(IsDBNull(rsTemp8.Fields("fchrMinMoney").Value), "", rsTemp8.Fields("fchrMinMoney").Value))
                            ReNode3.setAttribute("flotStepMoney", IIf(IsDBNull(rsTemp8.Fields("fchrStepMoney").Value), "", rsTemp8.Fields("fchrStepMoney").Value))
                            ReNode3.setAttribute("flotMinQuantity", IIf(IsDBNull(rsTemp8.Fields("fchrMinQuantity").Value), "", rsTemp8.Fields("fchrMinQuantity").Value))
                            ReNode3.setAttribute("flotStepQuantity", IIf(IsDBNull(rsTemp8.Fields("fchrStepQuantity").Value), "", rsTemp8.Fields("fchrStepQuantity").Value))
                            ReNode3.setAttribute("flotDiscountRate", IIf(IsDBNull(rsTemp8.Fields("fchrDiscountRate").Value), "", rsTemp8.Fields("fchrDiscountRate").Value))
                            ReNode3.setAttribute("flotDiscount", IIf(IsDBNull(rsTemp8.Fields("fchrDiscount").Value), "", rsTemp8.Fields("fchrDiscount").Value))
                            ReNode3.setAttribute("flotAddMoney", IIf(IsDBNull(rsTemp8.Fields("fchrAddMoney").Value), "", rsTemp8.Fields("fchrAddMoney").Value))
                            ReNode3.setAttribute("flotPresentNum", IIf(IsDBNull(rsTemp8.Fields("fchrPresentNum").Value), "", rsTemp8.Fields("fchrPresentNum").Value))


                            ' The present range texts arrive as empty strings from the query for
                            ' modes other than 4 and 5, and are written unchanged.
                            strTemp = IIf(IsDBNull(rsTemp8.Fields("fchrPresentRangeSQL").Value), "", rsTemp8.Fields("fchrPresentRangeSQL").Value)
                            ReNode3.setAttribute("fchrPresentRangeSQL", strTemp)

                            strTemp = IIf(IsDBNull(rsTemp8.Fields("fchrPresentRangeSQL4Back").Value), "", rsTemp8.Fields("fchrPresentRangeSQL4Back").Value)
                            ReNode3.setAttribute("fchrPresentRangeSQL4Back", strTemp)

                            strTemp = IIf(IsDBNull(rsTemp8.Fields("fchrPresentRangeSQLText").Value), "", rsTemp8.Fields("fchrPresentRangeSQLText").Value)
                            ReNode3.setAttribute("fchrPresentRangeSQLText", strTemp)


                            ReNode3.setAttribute("fchrNotice", IIf(IsDBNull(rsTemp8.Fields("fchrNotice").Value), "", rsTemp8.Fields("fchrNotice").Value))
                            ReNode3.setAttribute("fchrAnaSQL", IIf(IsDBNull(rsTemp8.Fields("fchrAnaSQL").Value), "", rsTemp8.Fields("fchrAnaSQL").Value))

                            ReNode3.setAttribute("fchrContItemSQLText", IIf(IsDBNull(rsTemp8.Fields("fchrContItemSQLText").Value), "", rsTemp8.Fields("fchrContItemSQLText").Value))
                            ReNode3.setAttribute("fchrContItemRangeSQL", IIf(IsDBNull(rsTemp8.Fields("fchrContItemRangeSQL").Value), "", rsTemp8.Fields("fchrContItemRangeSQL").Value))
                            ReNode3.setAttribute("fchrContItemRangeSQLBack", IIf(IsDBNull(rsTemp8.Fields("fchrContItemRangeSQLBack").Value), "", rsTemp8.Fields("fchrContItemRangeSQLBack").Value))
                            ReNode3.setAttribute("fchrContItemSQL", IIf(IsDBNull(rsTemp8.Fields("fchrContItemSQL").Value), "", rsTemp8.Fields("fchrContItemSQL").Value))
                            ReNode2.appendChild(ReNode3)
                            rsTemp8.MoveNext()
                        Loop
                        On Error GoTo L1
                        UDRP_Helpers.CloseRecordSet(rsTemp8)
                End Select
                ' SubCond is appended to the detail Row whether or not it received any SubCondRow.
                ' The Row then goes under the inner Data element, in detail order.
                ReNode8.appendChild(ReNode2)
                ReNode1.appendChild(ReNode8)
                rsTemp4.MoveNext()
            End While

            On Error GoTo L1
            UDRP_Helpers.CloseRecordSet(rsTemp4)
            ' xml serializes the whole DOM, skeleton and all appended rows, into one string. This
            ' is the only place outXmlData is assigned.
            outXmlData = objXmlDom.xml
            ' Exit Function is needed to skip the L1 block, which would otherwise run next and
            ' return False.
            GetPromotionPloyInfo = True
            Exit Function


        End If
' All failures converge here, both the explicit GoTo jumps after a check and runtime errors routed
' by On Error.
L1:
        GetPromotionPloyInfo = False
        ' A message set by an explicit check is kept. Only when strErr is blank, meaning a runtime
        ' error got here, is the generic message built from Err.Description. strErr is ByRef, so
        ' non-blank text passed in by the caller is also kept on a runtime error.
        If Trim(strErr) = "" Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbNewLine _
                & "详细信息：" & Err.Description
        End If
    End Function
End Class
