' Reads one promotion campaign and the records attached to it through an ADO connection, and
' returns them as a single MSXML document string. A fixed XML skeleton is loaded first. The head
' row, time periods, stores, scheme groups and detail rows are then filled in that order, each
' from its own query. Each detail row also gets condition data from a further query, chosen by its
' promotion mode. Every failure, whether a checked condition or a runtime error, jumps to one
' handler that returns False with a message in strErr.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Xml
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports U8DRP_Template.Template
Imports U8DRP_Common

Partial Public Class ClsPromotionPloy
	Inherits ServicedComponent

#Region "附加功能实现体"
    ''' <summary>
    ''' Returns True and puts the serialized document into outXmlData, or returns False with a
    ''' message in strErr. outXmlData is assigned only on the success path, so on failure the
    ''' caller's variable keeps whatever it held. Both IDs arrive ByVal, so the quote-doubling below
    ''' changes only the local copies. A new document is built on every call and no state is kept
    ''' between calls.
    ''' </summary>
    Private Function GetnewPromotionPloyInfo(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionPloyID As String, ByRef outXmlData As Object, ByRef strErr As String) As Boolean

        ' Every node added below is created through this one document with createNode(1, ...),
        ' where 1 is the DOM element node type. All nodes therefore belong to the tree that is
        ' serialized at the end.
        Dim ObjDoc As MSXML2.DOMDocument = New MSXML2.DOMDocument
        Dim ObjRoot As MSXML2.IXMLDOMElement
        Dim ObjEle As MSXML2.IXMLDOMElement
        Dim ObjTmpEle As MSXML2.IXMLDOMElement
        Dim ObjClassEle As MSXML2.IXMLDOMElement
        Dim ObjHead As MSXML2.IXMLDOMElement
        Dim ObjCondEle As MSXML2.IXMLDOMElement
        Dim ObjCondRowEle As MSXML2.IXMLDOMElement
        Dim ObjCondFieldEle As MSXML2.IXMLDOMElement

        ' trs is reused in turn for the head, period, store, group and detail queries. Each result
        ' is passed to CloseRecordSet before the variable is reassigned.
        Dim trs As Recordset
        Dim strsql As Object
        ' Despite its name, trs_UnitPoint serves several unrelated reads: the group detail links,
        ' the price-digit setting and the mode 1 price rows. What it holds depends on where in the
        ' method it is read.
        Dim trs_UnitPoint As Recordset
        ' The three ...PointDig values hold the raw setting text for price, quantity and money
        ' decimals. Once validated, they are spliced directly into the SQL as the scale of
        ' decimal(28, n) casts; a price setting of "2" produces decimal(28,2).
        Dim UnitPointDig As Object
        Dim trs_QuantityPoint As Recordset
        Dim QuantityPointDig As Object
        Dim trs_MoneyPoint As Recordset
        Dim MoneyPointDig As Object
        Dim trs_Unit As Recordset
        Dim strTemp As String
        Dim strTmp As Object
        ' Holds a period bound in minutes while it is split into hours and minutes; being a Short,
        ' it accepts values up to 32767.
        Dim iTmpHour As Short

        ' Reused to normalize Boolean-looking detail values into "1"/"0" text before they are
        ' written as attributes.
        Dim strTmpIsSetAuxiliary As String


        ' From here on, any runtime error lands in FuncError with strErr still empty, such as a
        ' missing XML node or a bad conversion of a NULL. The handler then supplies the generic
        ' message plus Err.Description. The later On Error lines re-arm this same handler.
        On Error GoTo FuncError
        ' Doubling single quotes lets the IDs sit inside the quoted SQL literals. An input such as
        ' ab'c becomes ab''c, which SQL Server reads back as ab'c.
        PromotionPloyID = Replace(PromotionPloyID, "'", "''")
        AccountID = Replace(AccountID, "'", "''")
        ' The code below reads the head query's columns by ordinal: 0 ID, 1 account, 2 code, 3
        ' name, 4 title, 5–6 dates, 7–8 the two period bits, 9 VIP price rule, 10 memo, 11 maker,
        ' 12 audit flag, 13 audit label, 14 audit date, 15 verifier, 16 opinion, 17 export bit, 18
        ' last modify time, 19 timestamp, and 20–24 the remaining flags and stop-gift item.
        ' Inserting a column shifts every later index.
        strsql = "select fchrPromotionPloyID,fchrAccountID,fchrPromotionPloyCode,fchrPromotionPloyName,fchrPromotionPloyTitle," & vbNewLine
        ' Style 121 renders as yyyy-mm-dd hh:mi:ss.mmm. Converting to varchar(10) keeps only the
        ' yyyy-mm-dd part, while the varchar(30) conversions further down keep the full time.
        strsql = strsql & "convert(varchar(10),fdtmStartDate,121) as fchrStartDate," & vbNewLine
        strsql = strsql & "convert(varchar(10),fdtmEndDate,121) as fchrEndDate," & vbNewLine
        strsql = strsql & "fbitMultiPeriod,fbitPeriodCanBeModifyByStore,ftinVipPriceRule," & vbNewLine
        ' The maker reported is the last editor when one is recorded. It falls back to the
        ' original maker when that column is NULL or empty.
        strsql = strsql & "fchrMemo,case when fchrLastEditor is null or fchrLastEditor='' then fchrMaker else fchrLastEditor end as fchrMaker," & vbNewLine
        ' Only ftinAudit = 1 counts as audited. Any other value, NULL included, yields '0' and the
        ' not-audited label, and the verifier is blanked unless the row is audited.
        strsql = strsql & "CASE ftinAudit WHEN 1 THEN '1' ELSE '0' END AS fchrAudit," & vbNewLine
        strsql = strsql & "CASE ftinAudit WHEN 1 THEN '已审核' ELSE '未审核' END AS fchrAuditCN," & vbNewLine
        strsql = strsql & "convert(varchar(30),fdtmAuditDate,121) as fchrAuditDate," & vbNewLine
        strsql = strsql & "CASE ftinAudit WHEN 1 THEN fchrVerifier ELSE '' END AS fchrVerifier," & vbNewLine
        strsql = strsql & "fchrOpinion,fbitExport," & vbNewLine
        strsql = strsql & "convert(varchar(30),fdtmLastModifyTime,121) as fchrLastModifyTime,fchrTimeStamp,fbitAllowDiscountCard,ftinPromotionUnitOrder,fbitAllowPointPay ,fchrStopGiftItemID,fchrStopGiftItemName " & vbNewLine
        ' In T-SQL the text after -- is a line comment, so the account condition is inert and the
        ' row is matched on the campaign ID alone. Nothing follows on this line, so the statement
        ' still ends cleanly.
        strsql = strsql & "from PromotionPloy with(nolock) where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and fchrAccountID = '" & AccountID & "'"
        ' Each Execute result is checked in the same order: first any entries in the connection's
        ' Errors collection, then the row count the query must produce.
        trs = Conn.Execute(strsql)
        On Error GoTo FuncError
        ' Any entry in Conn.Errors aborts the load, with the first entry's description as detail.
        ' FuncError keeps the specific strErr set here rather than overwriting it.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo FuncError
        ElseIf trs.EOF Or trs.RecordCount = 0 Then
            ' The head row must exist exactly once: no row means the campaign was deleted, and
            ' more than one means duplicate IDs. These RecordCount tests rely on the recordset
            ' reporting a real count, since ADO reports -1 when it cannot.
            strErr = "根据促销活动ID，取促销活动信息失败！该促销活动可能已经被删除。"
            GoTo FuncError
        ElseIf trs.RecordCount > 1 Then
            strErr = "根据促销活动ID，取促销活动信息失败！存在促销活动ID相同的多条记录。"
            GoTo FuncError
        End If

        ' The skeleton fixes the document's shape. Head carries one Row with an empty Value
        ' element per head field, plus empty Period, Store and Group containers, and the inner
        ' Data element receives the detail rows. Fields are later located by element name, so each
        ' name here must match the selectSingleNode call that fills it. The MainID attribute is
        ' constant text copied through unchanged.
        strTmp = "<Data MainID='4e62dc66-657f-4526-8a13-f7aeaa80a725'><Head><Row>"
        strTmp = strTmp & "<fchrPromotionPloyID Value=''/>"
        strTmp = strTmp & "<fchrAccountID Value=''/>"
        strTmp = strTmp & "<fchrPromotionPloyCode Value=''/>"
        strTmp = strTmp & "<fchrPromotionPloyName Value=''/>"
        strTmp = strTmp & "<fchrPromotionPloyTitle Value=''/>"
        strTmp = strTmp & "<fdtmStartDate Value=''/>"
        strTmp = strTmp & "<fdtmEndDate Value=''/>"
        strTmp = strTmp & "<fbitMultiPeriod Value=''/>"
        strTmp = strTmp & "<fbitPeriodCanBeModifyByStore Value=''/>"
        strTmp = strTmp & "<ftinVipPriceRule Value=''/>"
        strTmp = strTmp & "<fchrMemo Value=''/>"
        strTmp = strTmp & "<fchrMaker Value=''/>"
        strTmp = strTmp & "<ftinAudit Value=''/>"
        strTmp = strTmp & "<fdtmAuditDate Value=''/>"
        strTmp = strTmp & "<fchrVerifier Value=''/>"
        strTmp = strTmp & "<fchrOpinion Value=''/>"
        strTmp = strTmp & "<fbitExport Value=''/>"
        strTmp = strTmp & "<fdtmLastModifyTime Value=''/>"
        strTmp = strTmp & "<fchrTimeStamp Value=''/>"
        strTmp = strTmp & "<fbitAllowDiscountCard Value=''/>"
        strTmp = strTmp & "<ftinPromotionUnitOrder Value=''/>"
        strTmp = strTmp & "<fbitAllowPointPay Value=''/>"
        strTmp = strTmp & "<fchrStopGiftItemID Value=''/>"
        strTmp = strTmp & "<fchrStopGiftItemName Value=''/>"
        strTmp = strTmp & "</Row><Period></Period><Store></Store><Group></Group></Head><Data></Data></Data>"
        ' loadXML returns False on malformed text. Because the skeleton is constant, this can fail
        ' only if the string above is edited into invalid XML.
        If ObjDoc.loadXML(strTmp) = False Then
            strErr = "载入XML错误！"
            GoTo FuncError
        End If
        ObjRoot = ObjDoc.documentElement

        ' The Head element also gets the ID, account and timestamp as attributes, duplicating
        ' values that are written again inside Row.
        ObjEle = ObjRoot.selectSingleNode("/Data/Head")
        ObjEle.setAttribute("fchrPromotionPloyID", trs.Fields(0).Value)
        If trs.Fields(0).Value = "" Then
        End If
        ObjEle.setAttribute("fchrAccountID", trs.Fields(1).Value)
        ObjEle.setAttribute("fchrTimeStamp", trs.Fields(19).Value)

        ' Each head field is found by element name under Row and written as its Value attribute,
        ' with NULL mapped to an empty string. A name with no matching element returns Nothing,
        ' and the following setAttribute then raises into FuncError.
        ObjHead = ObjRoot.selectSingleNode("/Data/Head/Row")
        ObjEle = ObjHead.selectSingleNode("fchrPromotionPloyID")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(0).Value), "", trs.Fields(0).Value))

        ObjEle = ObjHead.selectSingleNode("fchrAccountID")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(1).Value), "", trs.Fields(1).Value))

        ObjEle = ObjHead.selectSingleNode("fchrPromotionPloyCode")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(2).Value), "", trs.Fields(2).Value))

        ObjEle = ObjHead.selectSingleNode("fchrPromotionPloyName")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(3).Value), "", trs.Fields(3).Value))

        ObjEle = ObjHead.selectSingleNode("fchrPromotionPloyTitle")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(4).Value), "", trs.Fields(4).Value))

        ObjEle = ObjHead.selectSingleNode("fdtmStartDate")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(5).Value), "", trs.Fields(5).Value))

        ObjEle = ObjHead.selectSingleNode("fdtmEndDate")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(6).Value), "", trs.Fields(6).Value))

        ObjEle = ObjHead.selectSingleNode("fbitMultiPeriod")
        ' Bit columns are written as "1" or "0" by their truth value, not through the NULL test,
        ' so these columns must not be NULL. A DBNull cannot be converted to Boolean and raises.
        ObjEle.setAttribute("Value", IIf(trs.Fields(7).Value, "1", "0"))

        ObjEle = ObjHead.selectSingleNode("fbitPeriodCanBeModifyByStore")
        ObjEle.setAttribute("Value", IIf(trs.Fields(8).Value, "1", "0"))

        ObjEle = ObjHead.selectSingleNode("ftinVipPriceRule")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(9).Value), "", trs.Fields(9).Value))

        ObjEle = ObjHead.selectSingleNode("fchrMemo")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(10).Value), "", trs.Fields(10).Value))

        ObjEle = ObjHead.selectSingleNode("fchrMaker")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(11).Value), "", trs.Fields(11).Value))

        ObjEle = ObjHead.selectSingleNode("ftinAudit")
        ' ftinAudit receives column 12, the '1'/'0' text built by the CASE, not the raw tinyint.
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(12).Value), "", trs.Fields(12).Value))

        ' Column 13, the audit label, is not written to the document; the audit date comes from
        ' column 14.
        ObjEle = ObjHead.selectSingleNode("fdtmAuditDate")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(14).Value), "", trs.Fields(14).Value))

        ObjEle = ObjHead.selectSingleNode("fchrVerifier")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(15).Value), "", trs.Fields(15).Value))

        ObjEle = ObjHead.selectSingleNode("fchrOpinion")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(16).Value), "", trs.Fields(16).Value))

        ObjEle = ObjHead.selectSingleNode("fbitExport")
        ObjEle.setAttribute("Value", IIf(trs.Fields(17).Value, "1", "0"))

        ObjEle = ObjHead.selectSingleNode("fdtmLastModifyTime")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(18).Value), "", trs.Fields(18).Value))


        ObjEle = ObjHead.selectSingleNode("fchrTimeStamp")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(19).Value), "", trs.Fields(19).Value))

        ObjEle = ObjHead.selectSingleNode("fbitAllowDiscountCard")
        ' These three columns go through the NULL test instead of the truth-value conversion. NULL
        ' becomes "", and a non-NULL value is written as its own converted text rather than "1" or
        ' "0".
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(20).Value), "", trs.Fields(20).Value))

        ObjEle = ObjHead.selectSingleNode("ftinPromotionUnitOrder")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(21).Value), "", trs.Fields(21).Value))

        ObjEle = ObjHead.selectSingleNode("fbitAllowPointPay")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(22).Value), "", trs.Fields(22).Value))


        ObjEle = ObjHead.selectSingleNode("fchrStopGiftItemID")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(23).Value), "", trs.Fields(23).Value))

        ObjEle = ObjHead.selectSingleNode("fchrStopGiftItemName")
        ObjEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(24).Value), "", trs.Fields(24).Value))

        ' The head recordset is closed before trs is reused for periods. By this point the
        ' document holds the complete head row.
        CloseRecordSet(trs)
        '-----------载入促销时段--------------
        strsql = "select fchrPPPeriodID,fintStartTime,fintEndTime from PromotionPloyPeriod with(nolock)" & vbNewLine
        ' The vbNewLine after the -- comment keeps the following order by clause on its own line.
        ' Without it, the comment would swallow the ordering.
        strsql = strsql & "where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and fchrAccountID = '" & AccountID & "'" & vbNewLine
        strsql = strsql & "order by fintStartTime"
        trs = Conn.Execute(strsql)
        On Error GoTo FuncError
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销时段 信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo FuncError
        ElseIf trs.EOF Or trs.RecordCount = 0 Then
            ' A campaign must have at least one period, so an empty result aborts the whole load.
            ' Stores and groups, by contrast, may be empty.
            strErr = "根据促销活动ID，取 促销时段 信息失败！该促销活动的 促销时段 不存在！"
            GoTo FuncError
        End If

        ObjEle = ObjRoot.selectSingleNode("/Data/Head/Period")
        ' Periods are added as Row elements carrying attributes, in the start-time order returned
        ' by the query.
        Do While Not trs.EOF
            ObjTmpEle = ObjDoc.createNode(1, "Row", "")
            ObjTmpEle.setAttribute("fchrPPPeriodID", IIf(IsDBNull(trs.Fields(0).Value), "", trs.Fields(0).Value))
            ' Start and end times are stored as minutes and formatted as HH:MM. For example, 570
            ' gives 570 \ 60 = 9 and 570 Mod 60 = 30, which Right("00" & n, 2) pads to "09:30".
            ' Right keeps only two digits, so hours above 99 would lose their leading digits. A
            ' NULL minute value cannot be assigned to the Short and raises.
            iTmpHour = trs.Fields(1).Value
            ObjTmpEle.setAttribute("fintStartTime", Right("00" & iTmpHour \ 60, 2) & ":" & Right("00" & iTmpHour Mod 60, 2))
            iTmpHour = trs.Fields(2).Value
            ObjTmpEle.setAttribute("fintEndTime", Right("00" & iTmpHour \ 60, 2) & ":" & Right("00" & iTmpHour Mod 60, 2))
            ObjEle.appendChild(ObjTmpEle)
            trs.MoveNext()
        Loop
        On Error GoTo FuncError
        CloseRecordSet(trs)
        '-----------载入促销活动门店--------------
        strsql = "select PPS.fchrPPStoreID,PPS.fchrStoreID,S.fchrStoreCode,S.fchrStoreName," & vbNewLine
        ' The store type code is mapped to a text label, and codes other than 01–04 give an empty
        ' label. It is this label, not the code, that is written as fchrStoreType.
        strsql = strsql & "case S.fchrStoreType when '01' then '直营店' when '02' then '加盟店' when '03' then '直营专柜' when '04' then '代销专柜' else '' end as fchrStoreTypeCN," & vbNewLine
        strsql = strsql & "PPS.fbitMustBeExec,PPS.fbitStopExec,convert(varchar(10),PPS.fdtmStopTime,121) as fchrStopTime,PPS.fbitExport," & vbNewLine
        ' Store columns are read by ordinal: 0 link ID, 1 store ID, 2 code, 3 name, 4 type label,
        ' 5–6 execution bits, 7 stop date, 8 export bit, 9 last modify time, 10 timestamp, 11
        ' double-screen bit, 12 account. Column 9 is not written below.
        strsql = strsql & "convert(varchar(30),PPS.fdtmLastModifyTime,121) as fchrLastModifyTime,PPS.fchrTimeStamp,PPS.fbitDoubleScreen,PPS.fchrAccountID " & vbNewLine
        strsql = strsql & "from PromotionPloyStore PPS with(nolock)" & vbNewLine
        strsql = strsql & "inner join StoreDefine S on S.fchrStoreDefineID = PPS.fchrStoreID" & vbNewLine
        ' Only stores with fbitUsed = 1 and fbitExport = 1 survive the inner join, so linked
        ' stores that are disabled or not exported are left out. An empty result is accepted and
        ' leaves Store empty. Rows come sorted by store type, then code.
        strsql = strsql & "where S.fbitUsed = 1 and S.fbitExport = 1 and PPS.fchrPromotionPloyID = '" & PromotionPloyID & "'-- and PPS.fchrAccountID = '" & AccountID & "'" & vbNewLine
        strsql = strsql & "order by S.fchrStoreType, S.fchrStoreCode"
        trs = Conn.Execute(strsql)
        On Error GoTo FuncError
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销门店 信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo FuncError
        End If

        ObjEle = ObjRoot.selectSingleNode("/Data/Head/Store")
        Do While Not trs.EOF
            ObjTmpEle = ObjDoc.createNode(1, "Row", "")
            ObjTmpEle.setAttribute("fchrPPStoreID", IIf(IsDBNull(trs.Fields(0).Value), "", trs.Fields(0).Value))
            ObjTmpEle.setAttribute("fchrStoreID", IIf(IsDBNull(trs.Fields(1).Value), "", trs.Fields(1).Value))
            ObjTmpEle.setAttribute("fchrStoreCode", IIf(IsDBNull(trs.Fields(2).Value), "", trs.Fields(2).Value))
            ObjTmpEle.setAttribute("fchrStoreName", IIf(IsDBNull(trs.Fields(3).Value), "", trs.Fields(3).Value))
            ObjTmpEle.setAttribute("fchrStoreType", IIf(IsDBNull(trs.Fields(4).Value), "", trs.Fields(4).Value))
            ' The store bits use the same truth-value conversion as the head bits, so they
            ' likewise must not be NULL.
            ObjTmpEle.setAttribute("fbitMustBeExec", IIf(trs.Fields(5).Value, "1", "0"))
            ObjTmpEle.setAttribute("fbitStopExec", IIf(trs.Fields(6).Value, "1", "0"))
            ObjTmpEle.setAttribute("fdtmStopTime", IIf(IsDBNull(trs.Fields(7).Value), "", trs.Fields(7).Value))
            ObjTmpEle.setAttribute("fbitExport", IIf(trs.Fields(8).Value, "1", "0"))
            ObjTmpEle.setAttribute("fchrTimeStamp", IIf(IsDBNull(trs.Fields(10).Value), "", trs.Fields(10).Value))
            ObjTmpEle.setAttribute("fbitDoubleScreen", IIf(trs.Fields(11).Value, "1", "0"))
            ObjTmpEle.setAttribute("fchrAccountID", IIf(IsDBNull(trs.Fields(12).Value), "", trs.Fields(12).Value))
            ObjEle.appendChild(ObjTmpEle)

            trs.MoveNext()
        Loop
        On Error GoTo FuncError
        CloseRecordSet(trs)
        '-----------载入方案分组--------------
        strsql = "select fchrPromotionUnitGroupID,fchrPromotionUnitGroupName,fchrPromotionUnitGroupMemo" & vbNewLine
        ' Groups may be empty. For each group, a nested query inside the loop fills its detail
        ' links, so every group row costs one extra query.
        strsql = strsql & "from PromotionUnitGroup with(nolock) where fchrPromotionPloyID = '" & PromotionPloyID & "'-- and fchrAccountID = '" & AccountID & "'" & vbNewLine
        strsql = strsql & "order by fchrPromotionUnitGroupName"
        trs = Conn.Execute(strsql)
        On Error GoTo FuncError
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销方案主表 信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo FuncError
        End If

        ObjEle = ObjRoot.selectSingleNode("/Data/Head/Group")
        Do While Not trs.EOF
            '-----------载入分组子表--------------
            ObjTmpEle = ObjDoc.createNode(1, "Row", "")
            ' The group Row gets its ID before the nested read and its name and memo after it. It
            ' is attached to Group only once it is complete.
            ObjTmpEle.setAttribute("fchrPromotionUnitGroupID", IIf(IsDBNull(trs.Fields(0).Value), "", trs.Fields(0).Value))
            ' A group without an ID cannot be used to look up its links, so it aborts the load;
            ' the error names the group using its name column.
            If IsDBNull(trs.Fields(0).Value) Or trs.Fields(0).Value = "" Then
                strErr = "内部错误：根据促销活动ID，取 促销方案子表 信息失败！数据错误：促销方案[" & trs.Fields(1).Value & "]的主表ID为空！"
                GoTo FuncError
            End If
            strsql = "select PGD.fchrPromotionUnitGroupDetailID,PPD.fintOrder,isnull(PPD.fchrMemo,'') as fchrMemo,PGD.fchrPPDetailID from PromotionUnitGroupDetail PGD with(nolock)" & vbNewLine
            ' The group ID read from the database is quote-doubled as well, because it is spliced
            ' into this query's literal. Links are joined to detail rows so that each SubRow
            ' carries the detail's order and memo, and they are sorted by that order.
            strsql = strsql & "inner join PromotionPloyDetail PPD on PPD.fchrPPDetailID = PGD.fchrPPDetailID where PGD.fchrPromotionUnitGroupID = '" & Replace(trs.Fields(0).Value, "'", "''") & "' -- and PGD.fchrAccountID = '" & AccountID & "'" & vbNewLine
            strsql = strsql & "order by PPD.fintOrder"

            trs_UnitPoint = Conn.Execute(strsql)
            On Error GoTo FuncError
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销方案子表 信息失败！" & vbNewLine & _
                         "详细信息：" & Conn.Errors(0).Description
                GoTo FuncError
            End If

            ' Each link becomes a SubRow with attributes under the group Row. A group with no
            ' links keeps a Row that has only its own attributes.
            Do While Not trs_UnitPoint.EOF
                ObjClassEle = ObjDoc.createNode(1, "SubRow", "")
                ObjClassEle.setAttribute("fchrPromotionUnitGroupDetailID", IIf(IsDBNull(trs_UnitPoint.Fields(0).Value), "", trs_UnitPoint.Fields(0).Value))
                ObjClassEle.setAttribute("fintOrder", IIf(IsDBNull(trs_UnitPoint.Fields(1).Value), "", trs_UnitPoint.Fields(1).Value))
                ObjClassEle.setAttribute("fchrMemo", IIf(IsDBNull(trs_UnitPoint.Fields(2).Value), "", trs_UnitPoint.Fields(2).Value))
                ObjClassEle.setAttribute("fchrPPDetailID", IIf(IsDBNull(trs_UnitPoint.Fields(3).Value), "", trs_UnitPoint.Fields(3).Value))
                ObjTmpEle.appendChild(ObjClassEle)
                trs_UnitPoint.MoveNext()
            Loop
            On Error GoTo FuncError
            CloseRecordSet(trs_UnitPoint)

            ObjTmpEle.setAttribute("fchrPromotionUnitGroupName", IIf(IsDBNull(trs.Fields(1).Value), "", trs.Fields(1).Value))
            ObjTmpEle.setAttribute("fchrMemo", IIf(IsDBNull(trs.Fields(2).Value), "", trs.Fields(2).Value))
            ObjEle.appendChild(ObjTmpEle)

            trs.MoveNext()
        Loop
        On Error GoTo FuncError
        CloseRecordSet(trs)

        '-----------载入明细--------------
        strsql = "select PPD.fchrPPDetailID,PPD.fchrPromotionUnitID,PU.fchrPromotionUnitCode,PU.fchrPromotionUnitName,PU.ftinPromotionUnitMode," & vbNewLine
        ' Detail columns are read by ordinal: 0 detail ID, 1–4 unit ID, code, name and mode, 5
        ' condition, 6–9 item range and view SQL texts, 10 group list, 11 order, 12 analysis SQL,
        ' 13 assign mode, 14 VIP-only flag, 15 week days, 16 memo, 17–20 container item SQL texts,
        ' 21–22 VIP card classes, 23 VIP birth, 24 compute method, 25 select-largess flag. The
        ' group list comes from the database function f_GetPromotionUnitGroupListField for each
        ' detail.
        strsql = strsql & "PPD.ftinPromotionUnitCondition,PPD.fchrItemRangeSQL,PPD.fchrItemRangeSQL4Back,PPD.fchrItemRangeSQLText,PPD.fchrProViewSQL,dbo.f_GetPromotionUnitGroupListField(PPD.fchrPPDetailID) as fchrGroupList,PPD.fintOrder,PPD.fchrAnaSQL,PPD.fintAssignMode,PPD.fbitOnlyVip,PPD.fchrWeekDays,isnull(PPD.fchrMemo,'') as fchrMemo,isnull(PPD.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PPD.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PPD.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PPD.fchrContItemSQL,'') as fchrContItemSQL ,isnull(PPD.fchrVIPCardClassNames,'') as fchrVIPCardClassNames,isnull(PPD.fchrVipCardClassIDs,'') as fchrVipCardClassIDs,PPD.fintVIPBirth ,PPD.fintComptMethod ,PPD.fbitSelectLargess" & vbNewLine
        strsql = strsql & " from PromotionPloyDetail PPD with(nolock) inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID where PPD.fchrPromotionPloyID = '" & PromotionPloyID & "'-- and PPD.fchrAccountID = '" & AccountID & "'" & vbNewLine
        strsql = strsql & "order by PPD.fintOrder"
        trs = Conn.Execute(strsql)
        On Error GoTo FuncError
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！" & vbNewLine & _
                     "详细信息：" & Conn.Errors(0).Description
            GoTo FuncError
        End If

        ' The three decimal settings are read only when the campaign has detail rows. The
        ' condition queries inside the detail loop splice them into their casts, so that loop
        ' depends on this block having run.
        If trs.RecordCount > 0 Then

            strsql = "select fchrValue from setting with(nolock) where fchrAccountID = '" & AccountID & "' and fchrParamterCode = 'PriceDecimalDigits'" & vbNewLine
            trs_UnitPoint = Conn.Execute(strsql)
            On Error GoTo FuncError
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取单价小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbNewLine & _
                         "详细信息：" & Conn.Errors(0).Description
                GoTo FuncError
            End If
            ' The setting row must exist. Reading Fields(0) of an empty result raises, which ends
            ' in FuncError with the generic message.
            UnitPointDig = trs_UnitPoint.Fields(0).Value
            If UnitPointDig = "" Or IsDBNull(UnitPointDig) Then
                strErr = "系统参数[单价小数位数]设置不正确！"
                GoTo FuncError
            End If
            If Not IsNumeric(UnitPointDig) Then
                strErr = "单价小数位数不是数字！"
                GoTo FuncError
            End If
            ' A whole number passes because its Short and Double forms match: "2" gives 2 and 2.0.
            ' "2.5" fails, because CShort rounds it to 2 while CDbl keeps 2.5. A value beyond the
            ' Short range raises inside CShort and also ends in FuncError.
            If CShort(UnitPointDig) <> CDbl(UnitPointDig) Then
                strErr = "单价小数位数不是整数！"
                GoTo FuncError
            End If

            CloseRecordSet(trs_UnitPoint)

            On Error GoTo FuncError
            strsql = "select fchrValue from setting with(nolock) where fchrAccountID = '" & AccountID & "' and fchrParamterCode = 'QuantityDecimalDigits'" & vbNewLine
            ' The quantity digits feed the decimal(28, n) casts of minimum, step, maximum and
            ' present quantities in the step query. They pass the same three checks as the price
            ' digits.
            trs_QuantityPoint = Conn.Execute(strsql)
            On Error GoTo FuncError
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取数量小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbNewLine & _
                         "详细信息：" & Conn.Errors(0).Description
                GoTo FuncError
            End If
            QuantityPointDig = trs_QuantityPoint.Fields(0).Value
            If QuantityPointDig = "" Or IsDBNull(QuantityPointDig) Then
                strErr = "系统参数[数量小数位数]设置不正确！"
                GoTo FuncError
            End If
            If Not IsNumeric(QuantityPointDig) Then
                strErr = "数量小数位数不是数字！"
                GoTo FuncError
            End If
            If CShort(QuantityPointDig) <> CDbl(QuantityPointDig) Then
                strErr = "数量小数位数不是整数！"
                GoTo FuncError
            End If

            CloseRecordSet(trs_QuantityPoint)

            On Error GoTo FuncError
            strsql = "select fchrValue from setting with(nolock) where fchrAccountID = '" & AccountID & "' and fchrParamterCode ='MoneyDecimalDigits'" & vbNewLine
            ' The money digits feed the casts of minimum, step and maximum money, discount and
            ' added money in the step query.
            trs_MoneyPoint = Conn.Execute(strsql)
            On Error GoTo FuncError
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取金额小数位数失败！。" & vbNewLine & _
                         "详细信息：" & Conn.Errors(0).Description
                GoTo FuncError
            End If
            MoneyPointDig = trs_MoneyPoint.Fields(0).Value
            If MoneyPointDig = "" Or IsDBNull(MoneyPointDig) Then
                strErr = "系统参数[金额小数位数]设置不正确！"
                GoTo FuncError
            End If
            If Not IsNumeric(MoneyPointDig) Then
                strErr = "金额小数位数不是数字！"
                GoTo FuncError
            End If
            If CShort(MoneyPointDig) <> CDbl(MoneyPointDig) Then
                strErr = "金额小数位数不是整数！"
                GoTo FuncError
            End If

            CloseRecordSet(trs_MoneyPoint)
            On Error GoTo FuncError
            Dim aryBtn, aryTmp, Idx As Object
            ReDim aryBtn(9)
            ReDim aryTmp(1)
            For Idx = 0 To 9
                aryTmp(0) = "未启用自由项" & CStr(Idx + 1)
                aryTmp(1) = ""
                aryBtn(Idx) = aryTmp.Clone
            Next

            'for 自由项
            strTemp = "select fintOrder, fchrDefItemName, fchrDefItemID from UserDef with(nolock) where fchrAccountID = '" & AccountID & "'" & vbNewLine
            strTemp = strTemp & "order by fintOrder"
            trs_MoneyPoint = Conn.Execute(strTemp)
            On Error GoTo FuncError
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbNewLine & _
                         "详细信息：" & Conn.Errors(0).Description
                GoTo FuncError
            End If

            Do While Not trs_MoneyPoint.EOF
                If IsDBNull(trs_MoneyPoint.Fields(0).Value) Then
                    strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbNewLine & _
                             "错误原因：当前机构的自由项档案存在 fintOrder 为空的记录：" & IIf(IsDBNull(trs_MoneyPoint.Fields(1).Value), "", trs_MoneyPoint.Fields(1).Value) & "[" & IIf(IsDBNull(trs_MoneyPoint.Fields(2).Value), "", trs_MoneyPoint.Fields(2).Value) & "]！"
                    GoTo FuncError
                End If
                ReDim aryTmp(1)
                aryTmp(0) = IIf(IsDBNull(trs_MoneyPoint.Fields(1).Value), "", trs_MoneyPoint.Fields(1).Value)
                aryTmp(1) = IIf(IsDBNull(trs_MoneyPoint.Fields(2).Value), "", trs_MoneyPoint.Fields(2).Value)
                aryBtn(trs_MoneyPoint.Fields(0).Value - 1) = aryTmp.Clone
                trs_MoneyPoint.MoveNext()
            Loop
            On Error GoTo FuncError
            CloseRecordSet(trs_MoneyPoint)
            On Error GoTo FuncError

        End If

        ObjEle = ObjRoot.selectSingleNode("/Data/Data")
        ' Detail rows go under the inner /Data/Data element in the query's fintOrder order. Each
        ' field becomes a child element with a Value attribute, unlike the attribute-only Period
        ' and Store rows. The children are written in a different order from the columns, which
        ' matters only to consumers that read them by position.
        Do While Not trs.EOF
            '-----------载入明细--------------
            ObjTmpEle = ObjDoc.createNode(1, "Row", "")
            ObjClassEle = ObjDoc.createNode(1, "fchrPPDetailID", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(0).Value), "", trs.Fields(0).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrPromotionUnitID", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(1).Value), "", trs.Fields(1).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrPromotionUnitCode", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(2).Value), "", trs.Fields(2).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrPromotionUnitName", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(3).Value), "", trs.Fields(3).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ' The element named fchrPromotionUnitMode carries the unit's ftinPromotionUnitMode
            ' from column 4.
            ObjClassEle = ObjDoc.createNode(1, "fchrPromotionUnitMode", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(4).Value), "", trs.Fields(4).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "ftinPromotionUnitCondition", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(5).Value), "", trs.Fields(5).Value))
            ObjTmpEle.appendChild(ObjClassEle)


            ObjClassEle = ObjDoc.createNode(1, "fintAssignMode", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(13).Value), "", trs.Fields(13).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fbitOnlyVip", "")
            ' Bit values arrive as Boolean and convert to the text True or False. The
            ' case-insensitive checks turn those into "1" and "0", any other text is kept as it
            ' is, and NULL stays "".
            strTmpIsSetAuxiliary = IIf(IsDBNull(trs.Fields(14).Value), "", trs.Fields(14).Value)
            If strTmpIsSetAuxiliary.ToLower = "false" Then strTmpIsSetAuxiliary = "0"
            If strTmpIsSetAuxiliary.ToLower = "true" Then strTmpIsSetAuxiliary = "1"
            ObjClassEle.setAttribute("Value", strTmpIsSetAuxiliary)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrWeekDays", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(15).Value), "", trs.Fields(15).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrMemo", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(16).Value), "", trs.Fields(16).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrContItemSQLText", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(17).Value), "", trs.Fields(17).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrContItemRangeSQL", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(18).Value), "", trs.Fields(18).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrContItemRangeSQLBack", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(19).Value), "", trs.Fields(19).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrContItemSQL", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(20).Value), "", trs.Fields(20).Value))
            ObjTmpEle.appendChild(ObjClassEle)


            ObjClassEle = ObjDoc.createNode(1, "fchrVIPCardClassNames", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(21).Value), "", trs.Fields(21).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrVipCardClassIDs", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(22).Value), "", trs.Fields(22).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fintVIPBirth", "")
            ' Unlike the other detail fields, VIP birth and compute method default to "0" rather
            ' than "" when NULL.
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(23).Value), "0", trs.Fields(23).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fintComptMethod", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(24).Value), "0", trs.Fields(24).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fbitSelectLargess", "")
            ' A NULL select-largess flag becomes "0" before normalization, so the attribute is
            ' "0", "1", or the raw text of some other value.
            strTmpIsSetAuxiliary = IIf(IsDBNull(trs.Fields(25).Value), "0", trs.Fields(25).Value).ToString
            If strTmpIsSetAuxiliary.ToLower = "false" Then strTmpIsSetAuxiliary = "0"
            If strTmpIsSetAuxiliary.ToLower = "true" Then strTmpIsSetAuxiliary = "1"
            ObjClassEle.setAttribute("Value", strTmpIsSetAuxiliary)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrItemRangeSQL", "")
            ' The item range and view SQL texts are stored as attribute values. MSXML escapes
            ' quotes, angle brackets and ampersands in them when the document is serialized.
            strTemp = IIf(IsDBNull(trs.Fields(6).Value), "", trs.Fields(6).Value)
            ObjClassEle.setAttribute("Value", strTemp)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrItemRangeSQL4Back", "")
            strTemp = IIf(IsDBNull(trs.Fields(7).Value), "", trs.Fields(7).Value)
            ObjClassEle.setAttribute("Value", strTemp)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrItemRangeSQLText", "")
            strTemp = IIf(IsDBNull(trs.Fields(8).Value), "", trs.Fields(8).Value)
            ObjClassEle.setAttribute("Value", strTemp)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrProViewSQL", "")
            strTemp = IIf(IsDBNull(trs.Fields(9).Value), "", trs.Fields(9).Value)
            ObjClassEle.setAttribute("Value", strTemp)
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrGroupList", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(10).Value), "", trs.Fields(10).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fintOrder", "")
            ObjClassEle.setAttribute("Value", IIf(IsDBNull(trs.Fields(11).Value), "", trs.Fields(11).Value))
            ObjTmpEle.appendChild(ObjClassEle)

            ObjClassEle = ObjDoc.createNode(1, "fchrAnaSQL", "")
            strTemp = IIf(IsDBNull(trs.Fields(12).Value), "", trs.Fields(12).Value.ToString)
            ObjClassEle.setAttribute("Value", strTemp)
            ObjTmpEle.appendChild(ObjClassEle)


            ' SubCond is created before the mode is inspected and appended to the Row afterwards.
            ' A mode that matches no Case therefore still yields an empty SubCond element.
            ObjClassEle = ObjDoc.createNode(1, "SubCond", "")

            ' These integrity checks run after the simple fields are already on the Row. Failing
            ' them discards the whole result, because outXmlData is assigned only at the end.
            If IsDBNull(trs.Fields(0).Value) Or trs.Fields(0).Value = "" Then
                strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" & vbNewLine & _
                         "错误原因：数据错误：促销活动明细的行ID为空！"
                GoTo FuncError
            End If
            If IsDBNull(trs.Fields(4).Value) Then
                strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" & vbNewLine & _
                         "错误原因：数据错误：促销活动明细关联到的促销方式优惠方式为空！"
                GoTo FuncError
            End If
            ' The mode is compared with string cases under late binding, so a tinyint 1 matches
            ' "1". Mode 1 loads a per-item promotion price list, and modes 2 to 5 load step
            ' conditions. Any other value adds no condition data.
            Select Case trs.Fields(4).Value
                Case "1"
                    '-----------载入促销价--------------
                    strsql = "select PCP.fchrDPriceID,PCP.fchrItemID," & vbNewLine
                    ' Price columns used below: 0 price row ID, 1 item ID, 2–3 item code and name,
                    ' 4 unit, 5–6 item type code and name, 17–26 the ten free value IDs, 27 price
                    ' text, 28 special, 29 spec, 30–39 the ten value names, and 40–41 min and max
                    ' quantity.
                    strsql = strsql & "I.fchrItemCode,I.fchrItemName,I.fchrUnit,IT.fchrItemType,IT.fchrItemTypeName," & vbNewLine
                    strsql = strsql & "I.fbitFree1,I.fbitFree2,I.fbitFree3,I.fbitFree4,I.fbitFree5," & vbNewLine
                    strsql = strsql & "I.fbitFree6,I.fbitFree7,I.fbitFree8,I.fbitFree9,I.fbitFree10," & vbNewLine
                    strsql = strsql & "PCP.fchrFree1ValueID,PCP.fchrFree2ValueID,PCP.fchrFree3ValueID,PCP.fchrFree4ValueID,PCP.fchrFree5ValueID," & vbNewLine
                    strsql = strsql & "PCP.fchrFree6ValueID,PCP.fchrFree7ValueID,PCP.fchrFree8ValueID,PCP.fchrFree9ValueID,PCP.fchrFree10ValueID," & vbNewLine
                    ' The price is rounded in SQL to the configured number of decimals and
                    ' returned as text. With a price digit setting of 2, a stored 12.5 comes back
                    ' as "12.50".
                    strsql = strsql & "cast(cast(PCP.flotPromotionPrice as decimal(28," & UnitPointDig & ")) as varchar(35)) as fchrPromotionPrice," & vbNewLine
                    ' A NULL special value is reported as 100.
                    strsql = strsql & "isnull(PCP.ftinSpecial,100) as ftinSpecial," & vbNewLine
                    strsql = strsql & "isnull(I.fchrSpec,'') as fchrSpec," & vbNewLine
                    strsql = strsql & "V1.fchrValueName as fchrValueName1,V2.fchrValueName as fchrValueName2,V3.fchrValueName as fchrValueName3," & vbNewLine
                    strsql = strsql & "V4.fchrValueName as fchrValueName4,V5.fchrValueName as fchrValueName5,V6.fchrValueName as fchrValueName6," & vbNewLine
                    strsql = strsql & "V7.fchrValueName as fchrValueName7,V8.fchrValueName as fchrValueName8,V9.fchrValueName as fchrValueName9," & vbNewLine
                    strsql = strsql & "V10.fchrValueName as fchrValueName10,PCP.flotMinQuantity,PCP.flotMaxQuantity " & vbNewLine
                    strsql = strsql & "from PromotionConditionDPrice PCP with(nolock)" & vbNewLine
                    ' Item and item type are inner-joined within the same account, so price rows
                    ' whose item or type is missing for that account are dropped. The ten
                    ' UserDefValues joins are left joins, so an unmatched free value just yields a
                    ' NULL name, which is written as "".
                    strsql = strsql & "inner join Item I with(nolock) on I.fchrItemID = PCP.fchrItemID and I.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "inner join ItemType IT with(nolock) on IT.fchrItemTypeID = I.fchrItemTypeID and IT.fchrAccountID = I.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V1 with(nolock) on V1.fchrValueID = PCP.fchrFree1ValueID and V1.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V2 with(nolock) on V2.fchrValueID = PCP.fchrFree2ValueID and V2.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V3 with(nolock) on V3.fchrValueID = PCP.fchrFree3ValueID and V3.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V4 with(nolock) on V4.fchrValueID = PCP.fchrFree4ValueID and V4.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V5 with(nolock) on V5.fchrValueID = PCP.fchrFree5ValueID and V5.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V6 with(nolock) on V6.fchrValueID = PCP.fchrFree6ValueID and V6.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V7 with(nolock) on V7.fchrValueID = PCP.fchrFree7ValueID and V7.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V8 with(nolock) on V8.fchrValueID = PCP.fchrFree8ValueID and V8.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V9 with(nolock) on V9.fchrValueID = PCP.fchrFree9ValueID and V9.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "left join UserDefValues V10 with(nolock) on V10.fchrValueID = PCP.fchrFree10ValueID and V10.fchrAccountID = PCP.fchrAccountID" & vbNewLine
                    strsql = strsql & "where PCP.fchrPPDetailID = '" & Replace(trs.Fields(0).Value, "'", "''") & "'-- and PCP.fchrAccountID = '" & AccountID & "'" & vbNewLine
                    ' Rows come out grouped by item type and item code, then ordered by the ten
                    ' value names and the quantity bounds.
                    strsql = strsql & "order by IT.fchrItemType,I.fchrItemCode," & vbNewLine
                    strsql = strsql & "V1.fchrValueName,V2.fchrValueName,V3.fchrValueName,V4.fchrValueName,V5.fchrValueName," & vbNewLine
                    strsql = strsql & "V6.fchrValueName,V7.fchrValueName,V8.fchrValueName,V9.fchrValueName,V10.fchrValueName,PCP.flotMinQuantity,PCP.flotMaxQuantity"
                    trs_UnitPoint = Conn.Execute(strsql)
                    On Error GoTo FuncError
                    If Conn.Errors.Count > 0 Then
                        strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（促销价） 信息失败！" & vbNewLine & _
                                 "详细信息：" & Conn.Errors(0).Description
                        GoTo FuncError
                    End If
                    ' One Data wrapper per mode 1 detail holds all of its price rows. Its paging
                    ' attributes are fixed literals; none is derived from the rows read below.
                    ObjCondEle = ObjDoc.createNode(1, "Data", "")
                    ObjCondEle.setAttribute("PageSize", "5000")
                    ObjCondEle.setAttribute("PageIndex", "1")
                    ObjCondEle.setAttribute("PageCount", "1")
                    ObjCondEle.setAttribute("RecordCount", "8")
                    ObjCondEle.setAttribute("LevelSet", "")
                    Do While Not trs_UnitPoint.EOF
                        ' Each price row becomes a Row of child elements with Value attributes,
                        ' the same layout used for the detail rows themselves.
                        ObjCondRowEle = ObjDoc.createNode(1, "Row", "")
                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrDPriceID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(0).Value), "", trs_UnitPoint.Fields(0).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(1).Value), "", trs_UnitPoint.Fields(1).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemCode", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(2).Value), "", trs_UnitPoint.Fields(2).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemName", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(3).Value), "", trs_UnitPoint.Fields(3).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ' The unit and type columns are written under element names that differ
                        ' from their column names: fchrItemUnit holds I.fchrUnit, and
                        ' fchrItemTypeCode holds IT.fchrItemType.
                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemUnit", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(4).Value), "", trs_UnitPoint.Fields(4).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemTypeCode", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(5).Value), "", trs_UnitPoint.Fields(5).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrItemTypeName", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(6).Value), "", trs_UnitPoint.Fields(6).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ' 自由项
                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree1ValueID", "")
                        ' The free value IDs start at column 17 because the ten item bit columns
                        ' occupy positions 7 to 16 of the select list.
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(17).Value), "", trs_UnitPoint.Fields(17).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree2ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(18).Value), "", trs_UnitPoint.Fields(18).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree3ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(19).Value), "", trs_UnitPoint.Fields(19).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree4ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(20).Value), "", trs_UnitPoint.Fields(20).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree5ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(21).Value), "", trs_UnitPoint.Fields(21).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree6ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(22).Value), "", trs_UnitPoint.Fields(22).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree7ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(23).Value), "", trs_UnitPoint.Fields(23).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree8ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(24).Value), "", trs_UnitPoint.Fields(24).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree9ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(25).Value), "", trs_UnitPoint.Fields(25).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrFree10ValueID", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(26).Value), "", trs_UnitPoint.Fields(26).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "flotPromotionPrice", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(27).Value), "", trs_UnitPoint.Fields(27).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "ftinSpecial", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(28).Value), "", trs_UnitPoint.Fields(28).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrSpec", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(29).Value), "", trs_UnitPoint.Fields(29).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName1", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(30).Value), "", trs_UnitPoint.Fields(30).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName2", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(31).Value), "", trs_UnitPoint.Fields(31).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName3", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(32).Value), "", trs_UnitPoint.Fields(32).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName4", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(33).Value), "", trs_UnitPoint.Fields(33).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName5", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(34).Value), "", trs_UnitPoint.Fields(34).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName6", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(35).Value), "", trs_UnitPoint.Fields(35).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName7", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(36).Value), "", trs_UnitPoint.Fields(36).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName8", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(37).Value), "", trs_UnitPoint.Fields(37).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName9", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(38).Value), "", trs_UnitPoint.Fields(38).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "fchrValueName10", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(39).Value), "", trs_UnitPoint.Fields(39).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "flotMinQuantity", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(40).Value), "", trs_UnitPoint.Fields(40).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondFieldEle = ObjDoc.createNode(1, "flotMaxQuantity", "")
                        ObjCondFieldEle.setAttribute("Value", IIf(IsDBNull(trs_UnitPoint.Fields(41).Value), "", trs_UnitPoint.Fields(41).Value))
                        ObjCondRowEle.appendChild(ObjCondFieldEle)

                        ObjCondEle.appendChild(ObjCondRowEle)

                        ' An empty item ID aborts the load. The check runs after the Row is
                        ' attached, but the abort discards the whole document anyway.
                        If IsDBNull(trs_UnitPoint.Fields(1).Value) Or trs_UnitPoint.Fields(1).Value = "" Then
                            strErr = "内部错误：根据商品ID，取 商品的自由项取值内容 信息失败！所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" & vbNewLine & _
                                     "错误原因：数据错误：促销活动明细的商品ID为空！"
                            GoTo FuncError
                        End If
                        trs_UnitPoint.MoveNext()
                    Loop
                    On Error GoTo FuncError
                    ' The Data wrapper is attached even when no price rows were read, leaving an
                    ' empty Data element with its paging attributes under SubCond.
                    ObjClassEle.appendChild(ObjCondEle)
                    CloseRecordSet(trs_UnitPoint)
                ' Step columns are read by ordinal: 0 step ID, 1 VIP-only flag, 2–5 min and step
                ' money and quantity, 6 discount rate, 7 discount, 8 added money, 9 present
                ' quantity, 10–12 present range SQL texts, 13 notice, 14 analysis SQL, 15–18
                ' container item SQL texts, 19–20 VIP card classes, 21 VIP birth, 22 max quantity,
                ' 23 max money, 24 compute method, 25–27 present-quantity SQL texts.
                Case "2", "3", "4", "5"
                    '-----------载入非促销价--------------
                    strsql = "select PCS.fchrDStepID,PCS.fbitOnlyVip," & vbNewLine
                    ' The detail's condition code decides which thresholds are filled; the rest
                    ' come back as ''. Money bounds need code 1, 3, 5, 7, 13 or 15; step money
                    ' needs 3, 7 or 15; quantity bounds need 4, 5, 7, 12, 13 or 15; step quantity
                    ' needs 12, 13 or 15. For condition 13, the min money, min quantity and step
                    ' quantity are filled and the step money is blank.
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then cast(cast(PCS.flotMinMoney as decimal(28," & MoneyPointDig & "))  as varchar(35)) else '' end as fchrMinMoney," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (3,7,15) then cast(cast(PCS.flotStepMoney as decimal(28," & MoneyPointDig & ")) as varchar(35)) else '' end as fchrStepMoney," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then cast(cast(PCS.flotMinQuantity as decimal(28," & QuantityPointDig & ")) as varchar(35)) else '' end as fchrMinQuantity," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (12,13,15) then cast(cast(PCS.flotStepQuantity as decimal(28," & QuantityPointDig & ")) as varchar(35)) else '' end as fchrStepQuantity," & vbNewLine
                    ' The unit mode decides which benefit columns are filled. Mode 2 fills the
                    ' discount rate and mode 3 the discount. Modes 4 and 5 fill the added money,
                    ' present quantity, present range SQL and analysis SQL, and only mode 5 fills
                    ' the notice. The rate is cast straight to varchar(8) without decimal
                    ' rounding.
                    strsql = strsql & "case when PU.ftinPromotionUnitMode = 2 then cast(PCS.flotDiscountRate as varchar(8)) else '' end as fchrDiscountRate," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode = 3 then cast(cast(PCS.flotDiscount as decimal(28," & MoneyPointDig & ")) as varchar(16)) else '' end as fchrDiscount," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then cast(cast(PCS.flotAddMoney as decimal(28," & MoneyPointDig & ")) as varchar(35)) else '' end as fchrAddMoney," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then cast(cast(PCS.flotPresentNum as decimal(28," & QuantityPointDig & ")) as varchar(35)) else '' end as fchrPresentNum," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL else '' end as fchrPresentRangeSQL," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL4Back else '' end as fchrPresentRangeSQL4Back," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQLText else '' end as fchrPresentRangeSQLText," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode = 5 then PCS.fchrNotice else '' end as fchrNotice," & vbNewLine
                    strsql = strsql & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrAnaSQL else '' end as fchrAnaSQL," & vbNewLine
                    strsql = strsql & "isnull(PCS.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PCS.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PCS.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PCS.fchrContItemSQL,'') as fchrContItemSQL," & vbNewLine
                    strsql = strsql & "isnull(PCS.fchrVIPCardClassNames,'') as fchrVIPCardClassNames,isnull(PCS.fchrVipCardClassIDs,'') as fchrVipCardClassIDs,PCS.fintVIPBirth," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then cast(cast(PCS.flotMaxQuantity as decimal(28," & QuantityPointDig & ")) as varchar(35)) else '' end as flotMaxQuantity," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then cast(cast(PCS.flotMaxMoney as decimal(28," & MoneyPointDig & ")) as varchar(35)) else '' end as flotMaxMoney,PCS.fintComptMethod," & vbNewLine
                    strsql = strsql & "isnull(PCS.fchrPresentNumSQL,'') as fchrPresentNumSQL,isnull(PCS.fchrPresentNumAnaSQL,'') as fchrPresentNumAnaSQL,isnull(PCS.fchrPresentNumSQLText,'') as fchrPresentNumSQLText " & vbNewLine
                    strsql = strsql & "from PromotionConditionDStep PCS with(nolock)" & vbNewLine
                    strsql = strsql & "inner join PromotionPloyDetail PPD on PPD.fchrPPDetailID = PCS.fchrPPDetailID" & vbNewLine
                    strsql = strsql & "inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID" & vbNewLine
                    ' This step query filters on the detail ID alone, with no account condition.
                    strsql = strsql & "where PCS.fchrPPDetailID = '" & Replace(trs.Fields(0).Value, "'", "''") & "'" & vbNewLine
                    ' Steps are sorted by minimum money, then by minimum quantity, each used only
                    ' when the condition uses it. A key the condition does not use sorts as 0, so
                    ' for a quantity-only condition such as 4 the order comes from the minimum
                    ' quantity.
                    strsql = strsql & "order by case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then PCS.flotMinMoney else 0 end," & vbNewLine
                    strsql = strsql & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then PCS.flotMinQuantity else 0 end"
                    trs_Unit = Conn.Execute(strsql)
                    On Error GoTo FuncError
                    If Conn.Errors.Count > 0 Then
                        strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（非促销价） 信息失败！" & vbNewLine & _
                                 "详细信息：" & Conn.Errors(0).Description
                        GoTo FuncError
                    End If
                    ' Each step becomes a SubCondRow with attributes, appended directly to SubCond
                    ' without the Data wrapper used for prices.
                    Do While Not trs_Unit.EOF
                        ObjCondEle = ObjDoc.createNode(1, "SubCondRow", "")
                        ObjCondEle.setAttribute("fchrDStepID", IIf(IsDBNull(trs_Unit.Fields(0).Value), "", trs_Unit.Fields(0).Value))
                        If trs_Unit.Fields(1).Value >= 0 Then
                            ObjCondEle.setAttribute("fbitOnlyVip", trs_Unit.Fields(1).Value)
                        Else
                            ObjCondEle.setAttribute("fbitOnlyVip", "0")
                        End If
                        ObjCondEle.setAttribute("flotMinMoney", IIf(IsDBNull(trs_Unit.Fields(2).Value), "", trs_Unit.Fields(2).Value))
                        ObjCondEle.setAttribute("flotStepMoney", IIf(IsDBNull(trs_Unit.Fields(3).Value), "", trs_Unit.Fields(3).Value))
                        ObjCondEle.setAttribute("flotMinQuantity", IIf(IsDBNull(trs_Unit.Fields(4).Value), "", trs_Unit.Fields(4).Value))
                        ObjCondEle.setAttribute("flotStepQuantity", IIf(IsDBNull(trs_Unit.Fields(5).Value), "", trs_Unit.Fields(5).Value))
                        ObjCondEle.setAttribute("flotDiscountRate", IIf(IsDBNull(trs_Unit.Fields(6).Value), "", trs_Unit.Fields(6).Value))
                        ObjCondEle.setAttribute("flotDiscount", IIf(IsDBNull(trs_Unit.Fields(7).Value), "", trs_Unit.Fields(7).Value))
                        ObjCondEle.setAttribute("flotAddMoney", IIf(IsDBNull(trs_Unit.Fields(8).Value), "", trs_Unit.Fields(8).Value))
                        ObjCondEle.setAttribute("flotPresentNum", IIf(IsDBNull(trs_Unit.Fields(9).Value), "", trs_Unit.Fields(9).Value))
                        ' The present range texts pass through the String variable strTemp after
                        ' NULL has been mapped to "", so the attribute always receives text.
                        strTemp = IIf(IsDBNull(trs_Unit.Fields(10).Value), "", trs_Unit.Fields(10).Value)
                        ObjCondEle.setAttribute("fchrPresentRangeSQL", strTemp)
                        strTemp = IIf(IsDBNull(trs_Unit.Fields(11).Value), "", trs_Unit.Fields(11).Value)
                        ObjCondEle.setAttribute("fchrPresentRangeSQL4Back", strTemp)
                        strTemp = IIf(IsDBNull(trs_Unit.Fields(12).Value), "", trs_Unit.Fields(12).Value)
                        ObjCondEle.setAttribute("fchrPresentRangeSQLText", strTemp)
                        ObjCondEle.setAttribute("fchrNotice", IIf(IsDBNull(trs_Unit.Fields(13).Value), "", trs_Unit.Fields(13).Value))
                        ObjCondEle.setAttribute("fchrAnaSQL", IIf(IsDBNull(trs_Unit.Fields(14).Value), "", trs_Unit.Fields(14).Value))

                        ObjCondEle.setAttribute("fchrContItemSQLText", IIf(IsDBNull(trs_Unit.Fields(15).Value), "", trs_Unit.Fields(15).Value))
                        ObjCondEle.setAttribute("fchrContItemRangeSQL", IIf(IsDBNull(trs_Unit.Fields(16).Value), "", trs_Unit.Fields(16).Value))
                        ObjCondEle.setAttribute("fchrContItemRangeSQLBack", IIf(IsDBNull(trs_Unit.Fields(17).Value), "", trs_Unit.Fields(17).Value))
                        ObjCondEle.setAttribute("fchrContItemSQL", IIf(IsDBNull(trs_Unit.Fields(18).Value), "", trs_Unit.Fields(18).Value))

                        ObjCondEle.setAttribute("fchrVIPCardClassNames", IIf(IsDBNull(trs_Unit.Fields(19).Value), "", trs_Unit.Fields(19).Value))
                        ObjCondEle.setAttribute("fchrVipCardClassIDs", IIf(IsDBNull(trs_Unit.Fields(20).Value), "", trs_Unit.Fields(20).Value))
                        ' At step level a NULL VIP birth is written as "", whereas the detail
                        ' level writes "0".
                        ObjCondEle.setAttribute("fintVIPBirth", IIf(IsDBNull(trs_Unit.Fields(21).Value), "", trs_Unit.Fields(21).Value))
                        ObjCondEle.setAttribute("flotMaxQuantity", IIf(IsDBNull(trs_Unit.Fields(22).Value), "", trs_Unit.Fields(22).Value))
                        ObjCondEle.setAttribute("flotMaxMoney", IIf(IsDBNull(trs_Unit.Fields(23).Value), "", trs_Unit.Fields(23).Value))
                        ObjCondEle.setAttribute("fintComptMethod", IIf(IsDBNull(trs_Unit.Fields(24).Value), "", trs_Unit.Fields(24).Value))
                        ObjCondEle.setAttribute("fchrPresentNumSQL", IIf(IsDBNull(trs_Unit.Fields(25).Value), "", trs_Unit.Fields(25).Value))
                        ObjCondEle.setAttribute("fchrPresentNumAnaSQL", IIf(IsDBNull(trs_Unit.Fields(26).Value), "", trs_Unit.Fields(26).Value))
                        ObjCondEle.setAttribute("fchrPresentNumSQLText", IIf(IsDBNull(trs_Unit.Fields(27).Value), "", trs_Unit.Fields(27).Value))
                        ObjClassEle.appendChild(ObjCondEle)
                        trs_Unit.MoveNext()
                    Loop
                    On Error GoTo FuncError
                    CloseRecordSet(trs_Unit)

            End Select

            ' SubCond is attached to the detail Row, and the Row to the inner Data element, only
            ' after its conditions are complete.
            ObjTmpEle.appendChild(ObjClassEle)
            ObjEle.appendChild(ObjTmpEle)
            trs.MoveNext()
        Loop

        On Error GoTo FuncError
        CloseRecordSet(trs)

        ' The whole tree is serialized to text through the xml property. This is the only place
        ' outXmlData is assigned.
        outXmlData = ObjDoc.xml

        GetnewPromotionPloyInfo = True

        Exit Function
' Reached by GoTo after a check has set strErr, or by a runtime error with strErr still empty.
FuncError:
        GetnewPromotionPloyInfo = False
        ' Trim makes a whitespace-only message count as empty, so the generic text with
        ' Err.Description replaces it. A message set by a failing check is kept as it is.
        If Trim(strErr) = "" Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbNewLine & _
                     "详细信息：" & Err.Description
        End If

    End Function
#End Region

End Class
