' Loads one saved history snapshot of a promotion from SQL Server through ADODB and returns it as
' an MSXML document string. GetPromotionPloyHisInfo first parses a fixed XML skeleton. It then
' fills that skeleton by running queries in order: header, periods, stores, groups with their
' member lines, and finally detail lines, each with condition rows chosen by the promotion unit
' mode. Every ID placed in a query passes through EscapeSqlLiteral. The account's decimal-digit
' settings are read before the detail loop, because the condition queries build their decimal
' casts from them. Any failed step sets strErr and jumps to one handler that returns False;
' outXmlData is only assigned after every step has succeeded.
Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports UFIDA.U8.U8DRP.Common.Template
Imports UFIDA.U8.U8DRP.Common
Imports System.Xml

Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent

#Region "access for standard interfaces"

    '更改了 GetPromotionPloyHisInfo 方法，使其只读入相应的程序判断需要的信息量
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GetPromotionPloyHisInfo(ByVal Conn As ADODB.Connection, ByVal AccountID As String, ByVal PromotionPloyID As String, ByVal PromotionPloyHisID As String, ByRef outXmlData As Object, ByRef strErr As String) As Boolean
        ' Builds the XML for the history record named by PromotionPloyHisID. It returns True with
        ' the XML text in outXmlData, or False with a message in strErr. The caller's connection
        ' is used as it is and is never opened or closed here, and on the success path every
        ' recordset opened here is released through UDRP_Helpers.CloseRecordSet.
        Dim iIndex As Object
        ' The three decimal-digit settings are filled only when the detail query returns rows, and
        ' they are spliced as text into decimal(28,n) casts in the condition queries.
        Dim strMoneyDigits As String
        Dim vPriceDigits As Object
        Dim strQtyDigits As String
        ' arrUserDef ends up with ten [name, id] pairs, one per user-defined item slot, indexed by
        ' the UserDef fintOrder minus one.
        Dim arrItem As Object, arrUserDef As Object
        ' Holds a period boundary read as a count of minutes and shown as HH:MM; a Short covers a
        ' full day of 1440 minutes.
        Dim iMinutes As Short
        ' Every element built below is appended into this document, and its xml property becomes
        ' the output.
        Dim xmlDoc As New MSXML2.DOMDocument
        ' From here on, any runtime error jumps to L1, including errors raised by Execute and by
        ' field reads. The later repeats of this statement keep the same handler.
        On Error GoTo L1
        ' VB applies the As clause to every name in the list, so all of these are elements.
        ' xmlParent is reused as the container currently being filled, and xmlRow and xmlSub hold
        ' the row being built.
        Dim xmlDataRow, xmlData, xmlField, xmlRow, xmlSub, xmlRoot, xmlHeadRow, xmlParent As MSXML2.IXMLDOMElement
        ' rs holds the current top-level query, rsSub the per-row child queries, rsSetting one
        ' decimal setting at a time, and rsUserDef the user-defined item titles.
        Dim rs, rsSetting, rsSub, rsUserDef As ADODB.Recordset
        ' The header columns are read back by position, so this select order fixes the indexes:
        ' for example, fchrTimeStamp is field 19 and fchrPromotionPloyHisID is field 20. Inserting
        ' or moving a column shifts every later index in the mapping below.
        Dim strSQL As Object = "select fchrPromotionPloyID,fchrAccountID,fchrPromotionPloyCode,fchrPromotionPloyName,fchrPromotionPloyTitle," & vbCrLf
        Dim strXML As Object

        ' Style 121 cut to varchar(10) leaves only the yyyy-mm-dd part of each date.
        strSQL = strSQL & "convert(varchar(10),fdtmStartDate,121) as fchrStartDate," & vbCrLf
        strSQL = strSQL & "convert(varchar(10),fdtmEndDate,121) as fchrEndDate," & vbCrLf
        strSQL = strSQL & "fbitMultiPeriod,fbitPeriodCanBeModifyByStore,ftinVipPriceRule," & vbCrLf
        ' fchrMaker shows the last editor when one is recorded, and otherwise falls back to the
        ' original maker.
        strSQL = strSQL & "fchrMemo,case when fchrLastEditor is null or fchrLastEditor='' then fchrMaker else fchrLastEditor end as fchrMaker," & vbCrLf
        ' fchrAudit, at field 12, is the '1'/'0' text that feeds ftinAudit. The Chinese audit
        ' label that follows it occupies field 13.
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN '1' ELSE '0' END AS fchrAudit," & vbCrLf
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN '已审核' ELSE '未审核' END AS fchrAuditCN," & vbCrLf
        strSQL = strSQL & "convert(varchar(30),fdtmAuditDate,121) as fchrAuditDate," & vbCrLf
        ' The verifier is blanked unless the record is audited, so an unaudited record never shows
        ' a verifier.
        strSQL = strSQL & "CASE ftinAudit WHEN 1 THEN fchrVerifier ELSE '' END AS fchrVerifier," & vbCrLf
        strSQL = strSQL & "fchrOpinion,fbitExport," & vbCrLf
        ' varchar(30) with style 121 keeps the full date and time down to milliseconds.
        strSQL = strSQL & "convert(varchar(30),fdtmLastModifyTime,121) as fchrLastModifyTime,fchrTimeStamp," & vbCrLf
        strSQL = strSQL & "fchrPromotionPloyHisID,fchrOperator,fchrAction" & vbCrLf
        strSQL = strSQL & ",fbitAllowDiscountCard ,ftinPromotionUnitOrder,fbitAllowPointPay ,fchrStopGiftItemID,fchrStopGiftItemName " & vbCrLf
        ' Only the history ID filters this query. Everything after the -- is an SQL comment, so
        ' PromotionPloyID and AccountID do not narrow the header row. The with(nolock) hint reads
        ' without shared locks, so uncommitted rows can be returned.
        strSQL = strSQL & "from PromotionPloy_His with(nolock) where fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'-- and fchrPromotionPloyID = '" & EscapeSqlLiteral(PromotionPloyID) & "'-- and fchrAccountID = '" & EscapeSqlLiteral(AccountID) & "'"
        rs = Conn.Execute(strSQL)
        On Error GoTo L1
        ' This check follows each query: any entry left in the connection's Errors collection
        ' counts as failure, and the first error's description is copied into strErr.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo L1
        ElseIf rs.EOF Or rs.RecordCount = 0 Then
            strErr = "根据促销活动ID，取促销活动信息失败！该促销活动可能已经被删除。"
            GoTo L1
        ElseIf rs.RecordCount > 1 Then
            strErr = "根据促销活动ID，取促销活动信息失败！存在促销活动ID相同的多条记录。"
            GoTo L1
        End If

        ' In the skeleton, Head/Row has one child per header column, each with an empty Value
        ' attribute. Period, Store, Group and the inner Data start empty and are filled by later
        ' steps. A child name that does not match a lookup below makes selectSingleNode return
        ' Nothing, and the following setAttribute then fails into L1.
        strXML = "<Data MainID='4e62dc66-657f-4526-8a13-f7aeaa80a725'><Head><Row>"
        strXML = strXML & "<fchrPromotionPloyID Value=''/>"
        strXML = strXML & "<fchrAccountID Value=''/>"
        strXML = strXML & "<fchrPromotionPloyCode Value=''/>"
        strXML = strXML & "<fchrPromotionPloyName Value=''/>"
        strXML = strXML & "<fchrPromotionPloyTitle Value=''/>"
        strXML = strXML & "<fdtmStartDate Value=''/>"
        strXML = strXML & "<fdtmEndDate Value=''/>"
        strXML = strXML & "<fbitMultiPeriod Value=''/>"
        strXML = strXML & "<fbitPeriodCanBeModifyByStore Value=''/>"
        strXML = strXML & "<ftinVipPriceRule Value=''/>"
        strXML = strXML & "<fchrMemo Value=''/>"
        strXML = strXML & "<fchrMaker Value=''/>"
        strXML = strXML & "<ftinAudit Value=''/>"
        strXML = strXML & "<fdtmAuditDate Value=''/>"
        strXML = strXML & "<fchrVerifier Value=''/>"
        strXML = strXML & "<fchrOpinion Value=''/>"
        strXML = strXML & "<fbitExport Value=''/>"
        strXML = strXML & "<fdtmLastModifyTime Value=''/>"
        strXML = strXML & "<fchrTimeStamp Value=''/>"
        strXML = strXML & "<fchrPromotionPloyHisID Value=''/>"
        strXML = strXML & "<fchrOperator Value=''/>"
        strXML = strXML & "<fchrAction Value=''/>"
        ' The extra spaces before Value are plain whitespace between the element name and the
        ' attribute, so the document still parses and lookups by name still match.
        strXML = strXML & "<fbitAllowDiscountCard  Value=''/>"
        strXML = strXML & "<ftinPromotionUnitOrder  Value=''/>"
        strXML = strXML & "<fbitAllowPointPay  Value=''/>"
        strXML = strXML & "<fchrStopGiftItemID  Value=''/>"
        strXML = strXML & "<fchrStopGiftItemName  Value=''/>"
        strXML = strXML & "</Row><Period></Period><Store></Store><Group></Group></Head><Data></Data></Data>"
        ' loadXML returns False on malformed text, and that is reported before any data is
        ' written.
        If Not xmlDoc.loadXML(strXML) Then
            strErr = "载入XML错误！"
            GoTo L1
        End If

        ' All later lookups use absolute XPath paths from this root, so they do not depend on
        ' which node xmlParent last pointed to.
        xmlRoot = xmlDoc.documentElement
        ' The history ID, promotion ID, account ID and timestamp are written as attributes on Head
        ' itself, in addition to their Value entries under Head/Row.
        xmlParent = xmlRoot.selectSingleNode("/Data/Head")
        xmlParent.setAttribute("fchrPromotionPloyHisID", rs.Fields(20).Value)
        If rs.Fields(20).Value = "" Then
        End If
        xmlParent.setAttribute("fchrPromotionPloyID", rs.Fields(0).Value)
        If rs.Fields(0).Value = "" Then
        End If
        xmlParent.setAttribute("fchrAccountID", rs.Fields(1).Value)
        xmlParent.setAttribute("fchrTimeStamp", rs.Fields(19).Value)
        ' Each Head/Row child below receives its column's value, with DBNull written as an empty
        ' string.
        xmlHeadRow = xmlRoot.selectSingleNode("/Data/Head/Row")
        xmlParent = xmlHeadRow.selectSingleNode("fchrPromotionPloyID")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(0).Value), "", rs.Fields(0).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrAccountID")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(1).Value), "", rs.Fields(1).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrPromotionPloyCode")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(2).Value), "", rs.Fields(2).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrPromotionPloyName")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(3).Value), "", rs.Fields(3).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrPromotionPloyTitle")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(4).Value), "", rs.Fields(4).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fdtmStartDate")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(5).Value), "", rs.Fields(5).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fdtmEndDate")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(6).Value), "", rs.Fields(6).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fbitMultiPeriod")
        ' Bit columns are written as "1" or "0" according to their truth value.
        xmlParent.setAttribute("Value", IIf(rs.Fields(7).Value, "1", "0"))
        xmlParent = xmlHeadRow.selectSingleNode("fbitPeriodCanBeModifyByStore")
        xmlParent.setAttribute("Value", IIf(rs.Fields(8).Value, "1", "0"))
        xmlParent = xmlHeadRow.selectSingleNode("ftinVipPriceRule")
        ' CStr turns the numeric rule value into text for the attribute.
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(9).Value), "", CStr(rs.Fields(9).Value)))
        xmlParent = xmlHeadRow.selectSingleNode("fchrMemo")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(10).Value), "", rs.Fields(10).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrMaker")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(11).Value), "", rs.Fields(11).Value))
        xmlParent = xmlHeadRow.selectSingleNode("ftinAudit")
        ' This takes the '1'/'0' text built in SQL, so an unaudited record yields "0".
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(12).Value), "", rs.Fields(12).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fdtmAuditDate")
        ' This reads field 14, past the label at field 13. From here on, each field index is one
        ' more than the element's position in the Row template.
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(14).Value), "", rs.Fields(14).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrVerifier")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(15).Value), "", rs.Fields(15).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrOpinion")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(16).Value), "", rs.Fields(16).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fbitExport")
        xmlParent.setAttribute("Value", IIf(rs.Fields(17).Value, "1", "0"))
        xmlParent = xmlHeadRow.selectSingleNode("fdtmLastModifyTime")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(18).Value), "", rs.Fields(18).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrTimeStamp")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(19).Value), "", rs.Fields(19).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrPromotionPloyHisID")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(20).Value), "", rs.Fields(20).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrOperator")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(21).Value), "", rs.Fields(21).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrAction")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(22).Value), "", rs.Fields(22).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fbitAllowDiscountCard")
        ' These three flags are copied as the driver returns them, not mapped to "1"/"0" like the
        ' bit columns above; only DBNull is replaced with an empty string.
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(23).Value), "", rs.Fields(23).Value))
        xmlParent = xmlHeadRow.selectSingleNode("ftinPromotionUnitOrder")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(24).Value), "", rs.Fields(24).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fbitAllowPointPay")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(25).Value), "", rs.Fields(25).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrStopGiftItemID")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(26).Value), "", rs.Fields(26).Value))
        xmlParent = xmlHeadRow.selectSingleNode("fchrStopGiftItemName")
        xmlParent.setAttribute("Value", IIf(IsDBNull(rs.Fields(27).Value), "", rs.Fields(27).Value))
        ' The header recordset is released before rs is reassigned to the next query.
        UDRP_Helpers.CloseRecordSet(rs)

        ' Periods are sorted by start time, so the Period rows come out in ascending order.
        strSQL = "select fchrPPPeriodID,fintStartTime,fintEndTime from PromotionPloyPeriod_His with(nolock)" & vbCrLf
        strSQL = strSQL & "where fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
        strSQL = strSQL & "order by fintStartTime"
        rs = Conn.Execute(strSQL)
        On Error GoTo L1
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销时段 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo L1
        ElseIf rs.EOF Or rs.RecordCount = 0 Then
            strErr = "根据促销活动ID，取 促销时段 信息失败！该促销活动的 促销时段 不存在！"
            GoTo L1
        End If
        ' Each period becomes an attribute-only Row under Head/Period.
        xmlParent = xmlRoot.selectSingleNode("/Data/Head/Period")
        Do While Not rs.EOF
            xmlRow = xmlDoc.createNode(1, "Row", "")
            xmlRow.setAttribute("fchrPPPeriodID", IIf(IsDBNull(rs.Fields(0).Value), "", rs.Fields(0).Value))
            ' Example: 570 minutes gives 570 \ 60 = 9 and 570 Mod 60 = 30, and Right("00" & …, 2)
            ' pads these to "09:30". A DBNull value, or one beyond the Short range, raises a
            ' conversion error that goes to L1.
            iMinutes = rs.Fields(1).Value
            xmlRow.setAttribute("fintStartTime", Right("00" & CStr(iMinutes \ 60), 2) & ":" & Right("00" & CStr(iMinutes Mod 60), 2))
            iMinutes = rs.Fields(2).Value
            ' The end time uses the same conversion; for example, 1320 becomes "22:00".
            xmlRow.setAttribute("fintEndTime", Right("00" & CStr(iMinutes \ 60), 2) & ":" & Right("00" & CStr(iMinutes Mod 60), 2))
            xmlParent.appendChild(xmlRow)
            rs.MoveNext()
        Loop
        On Error GoTo L1
        UDRP_Helpers.CloseRecordSet(rs)

        ' Store rows are joined to StoreDefine. Only stores with fbitUsed = 1 and fbitExport = 1
        ' appear, sorted by store type and then by code.
        strSQL = "select PPS.fchrPPStoreID,PPS.fchrStoreID,S.fchrStoreCode,S.fchrStoreName," & vbCrLf
        ' SQL maps the store type code to a Chinese label, and unknown codes give ''. That label,
        ' not the code, is what fchrStoreType receives.
        strSQL = strSQL & "case S.fchrStoreType when '01' then '直营店' when '02' then '加盟店' when '03' then '直营专柜' when '04' then '代销专柜' else '' end as fchrStoreTypeCN," & vbCrLf
        strSQL = strSQL & "PPS.fbitMustBeExec,PPS.fbitStopExec,convert(varchar(10),PPS.fdtmStopTime,121) as fchrStopTime,PPS.fbitExport," & vbCrLf
        ' fchrTimeStamp is the constant '' in SQL, so each store row's timestamp attribute comes
        ' out empty.
        strSQL = strSQL & "convert(varchar(30),PPS.fdtmLastModifyTime,121) as fchrLastModifyTime,'' as fchrTimeStamp,fbitDoubleScreen,PPS.fchrAccountID " & vbCrLf
        strSQL = strSQL & "from PromotionPloyStore_His PPS with(nolock)" & vbCrLf
        strSQL = strSQL & "inner join StoreDefine S on S.fchrStoreDefineID = PPS.fchrStoreID" & vbCrLf
        strSQL = strSQL & "where S.fbitUsed = 1 and S.fbitExport = 1 and PPS.fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
        strSQL = strSQL & "order by S.fchrStoreType, S.fchrStoreCode"
        rs = Conn.Execute(strSQL)
        On Error GoTo L1
        ' There is no row-count check here, so a history record with no matching stores simply
        ' gets an empty Store element.
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销门店 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo L1
        End If
        xmlParent = xmlRoot.selectSingleNode("/Data/Head/Store")
        Do While Not rs.EOF
            xmlRow = xmlDoc.createNode(1, "Row", "")
            xmlRow.setAttribute("fchrPPStoreID", IIf(IsDBNull(rs.Fields(0).Value), "", rs.Fields(0).Value))
            xmlRow.setAttribute("fchrStoreID", IIf(IsDBNull(rs.Fields(1).Value), "", rs.Fields(1).Value))
            xmlRow.setAttribute("fchrStoreCode", IIf(IsDBNull(rs.Fields(2).Value), "", rs.Fields(2).Value))
            xmlRow.setAttribute("fchrStoreName", IIf(IsDBNull(rs.Fields(3).Value), "", rs.Fields(3).Value))
            xmlRow.setAttribute("fchrStoreType", IIf(IsDBNull(rs.Fields(4).Value), "", rs.Fields(4).Value))
            xmlRow.setAttribute("fbitMustBeExec", IIf(rs.Fields(5).Value, "1", "0"))
            xmlRow.setAttribute("fbitStopExec", IIf(rs.Fields(6).Value, "1", "0"))
            xmlRow.setAttribute("fdtmStopTime", IIf(IsDBNull(rs.Fields(7).Value), "", rs.Fields(7).Value))
            ' Field 9, the last-modify time, sits between fbitExport and the timestamp, which is
            ' why the next read uses index 10.
            xmlRow.setAttribute("fbitExport", IIf(rs.Fields(8).Value, "1", "0"))
            xmlRow.setAttribute("fchrTimeStamp", IIf(IsDBNull(rs.Fields(10).Value), "", rs.Fields(10).Value))
            xmlRow.setAttribute("fbitDoubleScreen", IIf(rs.Fields(11).Value, "1", "0"))
            xmlRow.setAttribute("fchrAccountID", IIf(IsDBNull(rs.Fields(12).Value), "", rs.Fields(12).Value))
            ' Stores are appended in query order, so the type-then-code sort carries through to
            ' the XML.
            xmlParent.appendChild(xmlRow)
            rs.MoveNext()
        Loop
        On Error GoTo L1
        UDRP_Helpers.CloseRecordSet(rs)

        ' Groups are sorted by name, and having none is allowed.
        strSQL = "select fchrPromotionUnitGroupID,fchrPromotionUnitGroupName,fchrPromotionUnitGroupMemo" & vbCrLf
        strSQL = strSQL & "from PromotionUnitGroup_His with(nolock) where fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
        strSQL = strSQL & "order by fchrPromotionUnitGroupName"
        rs = Conn.Execute(strSQL)
        On Error GoTo L1
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动历史ID，取 促销活动历史记录之促销方案主表 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo L1
        End If
        ' Each group Row collects its member SubRows before it is attached to Head/Group.
        xmlParent = xmlRoot.selectSingleNode("/Data/Head/Group")
        Do While Not rs.EOF
            xmlRow = xmlDoc.createNode(1, "Row", "")
            xmlRow.setAttribute("fchrPromotionUnitGroupID", IIf(IsDBNull(rs.Fields(0).Value), "", rs.Fields(0).Value))
            ' This ID check runs after the attribute has been written. A null or empty group ID
            ' aborts the whole load, and the message names the group.
            If IsDBNull(rs.Fields(0).Value) Or rs.Fields(0).Value = "" Then
                strErr = "内部错误：根据促销活动历史ID，取 促销活动历史记录之促销方案子表 信息失败！数据错误：促销方案[" & rs.Fields(1).Value & "]的主表ID为空！"
                GoTo L1
            End If
            ' For each group, a second query lists its member detail lines in fintOrder order. The
            ' join matches both the detail ID and the history ID, so lines from other snapshots
            ' that share a detail ID are excluded.
            strSQL = "select PGD.fchrPromotionUnitGroupDetailID,PPD.fintOrder,PGD.fchrPPDetailID,ISNULL(PPD.fchrMemo,'') AS fchrMemo  from PromotionUnitGroupDetail_His PGD with(nolock)" & vbCrLf
            strSQL = strSQL & "inner join PromotionPloyDetail_His PPD on PPD.fchrPPDetailID = PGD.fchrPPDetailID and PPD.fchrPromotionPloyHisID = PGD.fchrPromotionPloyHisID" & vbCrLf
            ' The group ID from the outer recordset is escaped in the same way as the history ID
            ' before it is embedded.
            strSQL = strSQL & "where PGD.fchrPromotionUnitGroupID = '" & EscapeSqlLiteral(rs.Fields(0).Value) & "' and PPD.fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
            strSQL = strSQL & "order by PPD.fintOrder"
            rsSub = Conn.Execute(strSQL)
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：根据促销活动ID，取 促销方案子表 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            Do While Not rsSub.EOF
                xmlSub = xmlDoc.createNode(1, "SubRow", "")
                xmlSub.setAttribute("fchrPromotionUnitGroupDetailID", IIf(IsDBNull(rsSub.Fields(0).Value), "", rsSub.Fields(0).Value))
                ' A DBNull order becomes ""; otherwise CStr writes the number as text.
                xmlSub.setAttribute("fintOrder", IIf(IsDBNull(rsSub.Fields(1).Value), "", CStr(rsSub.Fields(1).Value)))
                xmlSub.setAttribute("fchrPPDetailID", IIf(IsDBNull(rsSub.Fields(2).Value), "", rsSub.Fields(2).Value))
                xmlRow.appendChild(xmlSub)
                rsSub.MoveNext()
            Loop
            On Error GoTo L1
            ' rsSub is closed before the next group reuses it, while the outer rs keeps its
            ' position.
            UDRP_Helpers.CloseRecordSet(rsSub)
            ' The name and memo are set after the SubRows are added, which does not change the
            ' resulting XML, because attributes have no order relative to child elements.
            xmlRow.setAttribute("fchrPromotionUnitGroupName", IIf(IsDBNull(rs.Fields(1).Value), "", rs.Fields(1).Value))
            xmlRow.setAttribute("fchrMemo", IIf(IsDBNull(rs.Fields(2).Value), "", rs.Fields(2).Value))
            xmlParent.appendChild(xmlRow)
            rs.MoveNext()
        Loop
        On Error GoTo L1
        UDRP_Helpers.CloseRecordSet(rs)

        ' Detail columns are also read by position, from 0 to 25. fchrGroupList comes from
        ' f_GetPromotionUnitGroupListField_His for this history ID and detail line. The
        ' PromotionUnit join supplies the unit code, name and mode, and the mode (field 4) chooses
        ' the condition branch below.
        strSQL = "select  PPD.fchrPPDetailID,PPD.fchrPromotionUnitID,PU.fchrPromotionUnitCode,PU.fchrPromotionUnitName,PU.ftinPromotionUnitMode," & vbCrLf
        strSQL = strSQL & "PPD.ftinPromotionUnitCondition,PPD.fchrItemRangeSQL,PPD.fchrItemRangeSQL4Back,PPD.fchrItemRangeSQLText,fchrProViewSQL,dbo.f_GetPromotionUnitGroupListField_His('" & EscapeSqlLiteral(PromotionPloyHisID) & "', PPD.fchrPPDetailID) as fchrGroupList,PPD.fintOrder,PPD.fchrAnaSQL,PPD.fintAssignMode,PPD.fbitOnlyVip,PPD.fchrWeekDays,isnull(PPD.fchrMemo,'') AS fchrMemo  " & vbCrLf
        strSQL = strSQL & " ,isnull(PPD.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PPD.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PPD.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PPD.fchrContItemSQL,'') as fchrContItemSQL  ,isnull(PPD.fchrVIPCardClassNames,'') as fchrVIPCardClassNames,isnull(PPD.fchrVipCardClassIDs,'') as fchrVipCardClassIDs,PPD.fintVIPBirth,PPD.fintComptMethod,PPD.fbitSelectLargess  " & vbCrLf
        strSQL = strSQL & "from PromotionPloyDetail_His PPD with(nolock) inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID   where PPD.fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
        strSQL = strSQL & "order by PPD.fintOrder"
        rs = Conn.Execute(strSQL)
        On Error GoTo L1
        If Conn.Errors.Count > 0 Then
            strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
            GoTo L1
        End If

        ' The digit settings and user-defined titles load only when there is at least one detail
        ' line. With none, the digit variables stay unset, but the detail loop does not run, so no
        ' cast is ever built from them.
        If rs.RecordCount > 0 Then
            ' One setting row is expected per account and code. If none exists, reading Fields(0)
            ' at EOF raises an error, and L1 reports it with the generic message.
            strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & EscapeSqlLiteral(AccountID) & "' and fchrParamterCode = 'PriceDecimalDigits'" & vbCrLf
            rsSetting = Conn.Execute(strSQL)
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取单价小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            ' The setting must be non-blank, numeric and whole. "2" passes; "abc" fails IsNumeric;
            ' "2.5" fails because CShort rounds it to 2, which differs from CDbl's 2.5.
            vPriceDigits = rsSetting.Fields(0).Value
            If vPriceDigits = "" Or IsDBNull(vPriceDigits) Then
                strErr = "系统参数[单价小数位数]设置不正确！"
                GoTo L1
            End If
            If Not IsNumeric(vPriceDigits) Then
                strErr = "单价小数位数不是数字！"
                GoTo L1
            End If
            If CShort(vPriceDigits) <> CDbl(vPriceDigits) Then
                strErr = "单价小数位数不是整数！"
                GoTo L1
            End If
            ' The setting recordset is closed before rsSetting is reused for the next setting
            ' code.
            UDRP_Helpers.CloseRecordSet(rsSetting)
            On Error GoTo L1

            ' Quantity digits go into the casts for minimum, step and maximum quantity and for the
            ' present number.
            strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & EscapeSqlLiteral(AccountID) & "' and fchrParamterCode = 'QuantityDecimalDigits'" & vbCrLf
            rsSetting = Conn.Execute(strSQL)
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取数量小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            strQtyDigits = rsSetting.Fields(0).Value
            If strQtyDigits = "" Or IsDBNull(strQtyDigits) Then
                strErr = "系统参数[数量小数位数]设置不正确！"
                GoTo L1
            End If
            If Not IsNumeric(strQtyDigits) Then
                strErr = "数量小数位数不是数字！"
                GoTo L1
            End If
            If CShort(strQtyDigits) <> CDbl(strQtyDigits) Then
                strErr = "数量小数位数不是整数！"
                GoTo L1
            End If
            UDRP_Helpers.CloseRecordSet(rsSetting)
            On Error GoTo L1

            ' Money digits go into the casts for minimum, step and maximum money, the discount
            ' amount and the added money.
            strSQL = "select fchrValue from setting with(nolock) where fchrAccountID = '" & EscapeSqlLiteral(AccountID) & "' and fchrParamterCode = 'MoneyDecimalDigits'" & vbCrLf
            rsSetting = Conn.Execute(strSQL)
            On Error GoTo L1
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取金额小数位数失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            strMoneyDigits = rsSetting.Fields(0).Value
            If strMoneyDigits = "" Or IsDBNull(strMoneyDigits) Then
                strErr = "系统参数[金额小数位数]设置不正确！"
                GoTo L1
            End If
            If Not IsNumeric(strMoneyDigits) Then
                strErr = "金额小数位数不是数字！"
                GoTo L1
            End If
            If CShort(strMoneyDigits) <> CDbl(strMoneyDigits) Then
                strErr = "金额小数位数不是整数！"
                GoTo L1
            End If
            UDRP_Helpers.CloseRecordSet(rsSetting)
            On Error GoTo L1

            ' All ten slots start with the placeholder name "未启用自由项N" (N from 1 to 10) and an
            ' empty ID, so a slot with no UserDef row keeps the placeholder.
            arrUserDef = New Object(9) {}
            arrItem = New Object(1) {}
            For iIndex = 0 To 9
                arrItem(0) = "未启用自由项" & CStr(iIndex + 1)
                arrItem(1) = ""
                ' Clone gives each slot its own two-element array, so the next iteration's changes
                ' to arrItem do not alter slots that are already filled.
                arrUserDef(iIndex) = arrItem.Clone()
            Next
            ' Titles are read per account in fintOrder order.
            strSQL = "select fintOrder, fchrDefItemName, fchrDefItemID from UserDef with(nolock) where fchrAccountID = '" & EscapeSqlLiteral(AccountID) & "'" & vbCrLf
            strSQL = strSQL & "order by fintOrder"
            rsUserDef = Conn.Execute(strSQL)
            If Conn.Errors.Count > 0 Then
                strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                GoTo L1
            End If
            ' Each UserDef row overwrites slot fintOrder − 1; for example, fintOrder 3 fills
            ' arrUserDef(2). A null order aborts with the item's name and ID. An order outside
            ' 1–10 raises an index error that goes to L1. With duplicate orders, the row read last
            ' wins.
            Do While Not rsUserDef.EOF
                If IsDBNull(rsUserDef.Fields(0).Value) Then
                    strErr = "内部错误：取自由项标题失败！所在模块：[GetItemUserDefValueRange] 根据商品ID，取其可用自由项取值信息。" & vbCrLf & "错误原因：当前机构的自由项档案存在 fintOrder 为空的记录：" & IIf(IsDBNull(rsUserDef.Fields(1).Value), "", rsUserDef.Fields(1).Value) & "[" & IIf(IsDBNull(rsUserDef.Fields(2).Value), "", rsUserDef.Fields(2).Value) & "]！"
                    GoTo L1
                End If
                ' A fresh array is created per row, so slots already stored are not shared.
                arrItem = New Object(1) {}
                arrItem(0) = IIf(IsDBNull(rsUserDef.Fields(1).Value), "", rsUserDef.Fields(1).Value)
                arrItem(1) = IIf(IsDBNull(rsUserDef.Fields(2).Value), "", rsUserDef.Fields(2).Value)
                arrUserDef(rsUserDef.Fields(0).Value - 1) = arrItem.Clone()
                rsUserDef.MoveNext()
            Loop
            On Error GoTo L1
            UDRP_Helpers.CloseRecordSet(rsUserDef)
            On Error GoTo L1
        End If

        xmlParent = xmlRoot.selectSingleNode("/Data/Data")
        ' Each detail line becomes a Row under /Data/Data. Its child elements follow the order
        ' written below, not the query's column order; for example, fintAssignMode (field 13) is
        ' written before fchrItemRangeSQL (field 6).
        Do While Not rs.EOF
            xmlRow = xmlDoc.createNode(1, "Row", "")
            xmlSub = xmlDoc.createNode(1, "fchrPPDetailID", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(0).Value), "", rs.Fields(0).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrPromotionUnitID", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(1).Value), "", rs.Fields(1).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrPromotionUnitCode", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(2).Value), "", rs.Fields(2).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrPromotionUnitName", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(3).Value), "", rs.Fields(3).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrPromotionUnitMode", "")
            ' The mode from field 4 is stored under the element name fchrPromotionUnitMode.
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(4).Value), "", CStr(rs.Fields(4).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "ftinPromotionUnitCondition", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(5).Value), "", CStr(rs.Fields(5).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fintAssignMode", "")
            ' Numeric and flag columns go through CStr so that the attribute receives text.
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(13).Value), "", CStr(rs.Fields(13).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fbitOnlyVip", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(14).Value), "", CStr(rs.Fields(14).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrWeekDays", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(15).Value), "", CStr(rs.Fields(15).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrItemRangeSQL", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(6).Value), "", rs.Fields(6).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrAnaSQL", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(12).Value), "", rs.Fields(12).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrItemRangeSQL4Back", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(7).Value), "", rs.Fields(7).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrItemRangeSQLText", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(8).Value), "", rs.Fields(8).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrProViewSQL", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(9).Value), "", rs.Fields(9).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrGroupList", "")
            ' The group list is the text produced by the SQL function, copied as it is.
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(10).Value), "", rs.Fields(10).Value))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fintOrder", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(11).Value), "", CStr(rs.Fields(11).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrMemo", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(16).Value), "", CStr(rs.Fields(16).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrContItemSQLText", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(17).Value), "", CStr(rs.Fields(17).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrContItemRangeSQL", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(18).Value), "", CStr(rs.Fields(18).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrContItemRangeSQLBack", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(19).Value), "", CStr(rs.Fields(19).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrContItemSQL", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(20).Value), "", CStr(rs.Fields(20).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrVIPCardClassNames", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(21).Value), "", CStr(rs.Fields(21).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fchrVipCardClassIDs", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(22).Value), "", CStr(rs.Fields(22).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "fintVIPBirth", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(23).Value), "", CStr(rs.Fields(23).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "SubCond", "")
            xmlSub = xmlDoc.createNode(1, "fintComptMethod", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(24).Value), "", CStr(rs.Fields(24).Value)))
            xmlRow.appendChild(xmlSub)
            xmlSub = xmlDoc.createNode(1, "SubCond", "")
            xmlSub = xmlDoc.createNode(1, "fbitSelectLargess", "")
            xmlSub.setAttribute("Value", IIf(IsDBNull(rs.Fields(25).Value), "", CStr(rs.Fields(25).Value)))
            xmlRow.appendChild(xmlSub)
            ' The SubCond element created here is the one the Select Case fills with condition
            ' data, and it is attached to the Row after the branch.
            xmlSub = xmlDoc.createNode(1, "SubCond", "")
            ' The ID and mode checks run after the Row's fields are built but before it is
            ' attached. Failing either one discards the whole document, because outXmlData is only
            ' assigned on success.
            If IsDBNull(rs.Fields(0).Value) Or rs.Fields(0).Value = "" Then
                strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！所在模块：[GetPromotionPloyHisInfo] 根据促销活动ID，取 促销活动 信息。" & vbCrLf & "错误原因：数据错误：促销活动明细的行ID为空！"
                GoTo L1
            End If
            If IsDBNull(rs.Fields(4).Value) Then
                strErr = "内部错误：根据促销活动ID，取 促销活动子表 信息失败！所在模块：[GetPromotionPloyHisInfo] 根据促销活动ID，取 促销活动 信息。" & vbCrLf & "错误原因：数据错误：促销活动明细关联到的促销方式优惠方式为空！"
                GoTo L1
            End If
            ' Mode "1" loads promotion price rows, and modes "2" to "5" load step rows. Any other
            ' mode matches no branch, so an empty SubCond is still attached.
            Select Case rs.Fields(4).Value
                Case "1"
                    ' Price query column positions: 0–6 are item and type data, 7–16 are free-item
                    ' flags, 17–26 are free value IDs, 27 is the price, 28 is the special value,
                    ' 29 is the spec, 30–39 are value names, and 40–41 are the minimum and maximum
                    ' quantity.
                    strSQL = "select PCP.fchrDPriceID,PCP.fchrItemID," & vbCrLf
                    strSQL = strSQL & "I.fchrItemCode,I.fchrItemName,I.fchrUnit,IT.fchrItemType,IT.fchrItemTypeName," & vbCrLf
                    strSQL = strSQL & "I.fbitFree1,I.fbitFree2,I.fbitFree3,I.fbitFree4,I.fbitFree5," & vbCrLf
                    strSQL = strSQL & "I.fbitFree6,I.fbitFree7,I.fbitFree8,I.fbitFree9,I.fbitFree10," & vbCrLf
                    strSQL = strSQL & "PCP.fchrFree1ValueID,PCP.fchrFree2ValueID,PCP.fchrFree3ValueID,PCP.fchrFree4ValueID,PCP.fchrFree5ValueID," & vbCrLf
                    strSQL = strSQL & "PCP.fchrFree6ValueID,PCP.fchrFree7ValueID,PCP.fchrFree8ValueID,PCP.fchrFree9ValueID,PCP.fchrFree10ValueID," & vbCrLf
                    ' The price becomes text at the account's price digits. For example, with
                    ' vPriceDigits "2", a price of 12.5 becomes "12.50". A null ftinSpecial is
                    ' reported as 100.
                    strSQL = strSQL & "cast(cast(PCP.flotPromotionPrice as decimal(28," & vPriceDigits & ")) as varchar(35)) as fchrPromotionPrice," & vbCrLf
                    strSQL = strSQL & "isnull(PCP.ftinSpecial,100) ftinSpecial," & vbCrLf
                    strSQL = strSQL & "isnull(I.fchrSpec,'') fchrSpec," & vbCrLf
                    strSQL = strSQL & "V1.fchrValueName as fchrValueName1,V2.fchrValueName as fchrValueName2,V3.fchrValueName as fchrValueName3," & vbCrLf
                    strSQL = strSQL & "V4.fchrValueName as fchrValueName4,V5.fchrValueName as fchrValueName5,V6.fchrValueName as fchrValueName6," & vbCrLf
                    strSQL = strSQL & "V7.fchrValueName as fchrValueName7,V8.fchrValueName as fchrValueName8,V9.fchrValueName as fchrValueName9," & vbCrLf
                    strSQL = strSQL & "V10.fchrValueName as fchrValueName10,PCP.flotMinQuantity,PCP.flotMaxQuantity " & vbCrLf
                    ' Price rows are tied to the header by history ID, and to Item and ItemType
                    ' under the header's account. The inner joins drop prices whose item or item
                    ' type is not found. The ten left joins turn each free value ID into its name,
                    ' giving NULL when an ID is unset or not matched.
                    strSQL = strSQL & "from PromotionConditionDPrice_His PCP with(nolock)" & vbCrLf
                    strSQL = strSQL & "inner join PromotionPloy_His PP with(nolock) on PP.fchrPromotionPloyHisID = PCP.fchrPromotionPloyHisID" & vbCrLf
                    strSQL = strSQL & "inner join Item I with(nolock) on I.fchrItemID = PCP.fchrItemID and I.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "inner join ItemType IT with(nolock) on IT.fchrItemTypeID = I.fchrItemTypeID and IT.fchrAccountID = I.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V1 with(nolock) on V1.fchrValueID = PCP.fchrFree1ValueID and V1.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V2 with(nolock) on V2.fchrValueID = PCP.fchrFree2ValueID and V2.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V3 with(nolock) on V3.fchrValueID = PCP.fchrFree3ValueID and V3.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V4 with(nolock) on V4.fchrValueID = PCP.fchrFree4ValueID and V4.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V5 with(nolock) on V5.fchrValueID = PCP.fchrFree5ValueID and V5.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V6 with(nolock) on V6.fchrValueID = PCP.fchrFree6ValueID and V6.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V7 with(nolock) on V7.fchrValueID = PCP.fchrFree7ValueID and V7.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V8 with(nolock) on V8.fchrValueID = PCP.fchrFree8ValueID and V8.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V9 with(nolock) on V9.fchrValueID = PCP.fchrFree9ValueID and V9.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "left join UserDefValues V10 with(nolock) on V10.fchrValueID = PCP.fchrFree10ValueID and V10.fchrAccountID = PP.fchrAccountID" & vbCrLf
                    strSQL = strSQL & "where PCP.fchrPPDetailID = '" & EscapeSqlLiteral(rs.Fields(0).Value) & "' and PP.fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
                    ' Rows are sorted by item type and code, then by the ten value names, then by
                    ' quantity bounds, so repeated items are grouped together.
                    strSQL = strSQL & "order by IT.fchrItemType,I.fchrItemCode," & vbCrLf
                    strSQL = strSQL & "V1.fchrValueName,V2.fchrValueName,V3.fchrValueName,V4.fchrValueName,V5.fchrValueName," & vbCrLf
                    strSQL = strSQL & "V6.fchrValueName,V7.fchrValueName,V8.fchrValueName,V9.fchrValueName,V10.fchrValueName,PCP.flotMinQuantity,PCP.flotMaxQuantity"
                    rsSub = Conn.Execute(strSQL)
                    On Error GoTo L1
                    If Conn.Errors.Count > 0 Then
                        strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（促销价） 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                        GoTo L1
                    End If
                    ' In this mode, the rows go inside a Data element with fixed paging attributes
                    ' (page size 5000, page 1 of 1), and that element itself goes into SubCond.
                    xmlData = xmlDoc.createNode(1, "Data", "")
                    xmlData.setAttribute("PageSize", "5000")
                    xmlData.setAttribute("PageIndex", "1")
                    xmlData.setAttribute("PageCount", "1")
                    xmlData.setAttribute("RecordCount", "8")
                    xmlData.setAttribute("LevelSet", "")
                    Do While Not rsSub.EOF
                        xmlDataRow = xmlDoc.createNode(1, "Row", "")
                        ' Some element names differ from the column names: fchrUnit is written as
                        ' fchrItemUnit, and fchrItemType as fchrItemTypeCode.
                        xmlField = xmlDoc.createNode(1, "fchrDPriceID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(0).Value), "", rsSub.Fields(0).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(1).Value), "", rsSub.Fields(1).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemCode", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(2).Value), "", rsSub.Fields(2).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemName", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(3).Value), "", rsSub.Fields(3).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemUnit", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(4).Value), "", rsSub.Fields(4).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemTypeCode", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(5).Value), "", rsSub.Fields(5).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrItemTypeName", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(6).Value), "", rsSub.Fields(6).Value))
                        xmlDataRow.appendChild(xmlField)
                        ' The value IDs are read from fields 17 to 26, past the ten flag columns
                        ' at 7 to 16.
                        xmlField = xmlDoc.createNode(1, "fchrFree1ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(17).Value), "", rsSub.Fields(17).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree2ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(18).Value), "", rsSub.Fields(18).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree3ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(19).Value), "", rsSub.Fields(19).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree4ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(20).Value), "", rsSub.Fields(20).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree5ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(21).Value), "", rsSub.Fields(21).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree6ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(22).Value), "", rsSub.Fields(22).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree7ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(23).Value), "", rsSub.Fields(23).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree8ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(24).Value), "", rsSub.Fields(24).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree9ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(25).Value), "", rsSub.Fields(25).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrFree10ValueID", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(26).Value), "", rsSub.Fields(26).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "flotPromotionPrice", "")
                        ' This is the price text already formatted by the SQL cast, copied without
                        ' further conversion.
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(27).Value), "", rsSub.Fields(27).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "ftinSpecial", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(28).Value), "", rsSub.Fields(28).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrSpec", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(29).Value), "", rsSub.Fields(29).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName1", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(30).Value), "", rsSub.Fields(30).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName2", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(31).Value), "", rsSub.Fields(31).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName3", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(32).Value), "", rsSub.Fields(32).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName4", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(33).Value), "", rsSub.Fields(33).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName5", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(34).Value), "", rsSub.Fields(34).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName6", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(35).Value), "", rsSub.Fields(35).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName7", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(36).Value), "", rsSub.Fields(36).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName8", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(37).Value), "", rsSub.Fields(37).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName9", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(38).Value), "", rsSub.Fields(38).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlField = xmlDoc.createNode(1, "fchrValueName10", "")
                        xmlField.setAttribute("Value", IIf(IsDBNull(rsSub.Fields(39).Value), "", rsSub.Fields(39).Value))
                        xmlDataRow.appendChild(xmlField)
                        xmlData.appendChild(xmlDataRow)
                        ' A null or empty item ID aborts the whole load, even though its row has
                        ' already been added to the Data element.
                        If IsDBNull(rsSub.Fields(1).Value) Or rsSub.Fields(1).Value = "" Then
                            strErr = "内部错误：根据商品ID，取 商品的自由项取值内容 信息失败！所在模块：[GetPromotionPloyInfo] 根据促销活动ID，取 促销活动 信息。" & vbCrLf & "错误原因：数据错误：促销活动明细的商品ID为空！"
                            GoTo L1
                        End If
                        rsSub.MoveNext()
                    Loop
                    On Error GoTo L1
                    ' The filled Data element is attached to SubCond only after all price rows
                    ' have been read.
                    xmlSub.appendChild(xmlData)
                    UDRP_Helpers.CloseRecordSet(rsSub)
                Case "2", "3", "4", "5"
                    ' Each threshold column is filled only for the condition codes listed in its
                    ' CASE, and is '' otherwise. For example, condition 7 fills minimum money,
                    ' step money, minimum quantity, maximum quantity and maximum money, but leaves
                    ' step quantity ''. Condition 12 fills only minimum quantity, step quantity
                    ' and maximum quantity.
                    strSQL = "select PCS.fchrDStepID,PCS.fbitOnlyVip," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then cast(cast(PCS.flotMinMoney as decimal(28," & strMoneyDigits & ")) as varchar(35)) else '' end as fchrMinMoney," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (3,7,15) then  cast(cast(PCS.flotStepMoney as decimal(28," & strMoneyDigits & ")) as varchar(35)) else '' end as fchrStepMoney," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then cast(cast(PCS.flotMinQuantity as decimal(28," & strQtyDigits & ")) as varchar(35)) else '' end as fchrMinQuantity," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (12,13,15) then cast(cast(PCS.flotStepQuantity as decimal(28," & strQtyDigits & ")) as varchar(35)) else '' end as fchrStepQuantity," & vbCrLf
                    ' Reward columns depend on the unit mode: 2 gives a discount rate, 3 a
                    ' discount amount, 4 and 5 the added money, present number and present-range
                    ' SQL, and 5 also a notice. The discount rate is cast straight to varchar(8),
                    ' with no digit setting applied.
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 2 then cast(PCS.flotDiscountRate as varchar(8)) else '' end as fchrDiscountRate," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 3 then cast(cast(PCS.flotDiscount as decimal(28," & strMoneyDigits & ")) as varchar(16)) else '' end as fchrDiscount," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then cast(cast(PCS.flotAddMoney as decimal(28," & strMoneyDigits & ")) as varchar(35)) else '' end as fchrAddMoney," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then cast(cast(PCS.flotPresentNum as decimal(28," & strQtyDigits & ")) as varchar(35)) else '' end as fchrPresentNum," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL else '' end as fchrPresentRangeSQL," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQL4Back else '' end as fchrPresentRangeSQL4Back," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrPresentRangeSQLText else '' end as fchrPresentRangeSQLText," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode = 5 then PCS.fchrNotice else '' end as fchrNotice," & vbCrLf
                    strSQL = strSQL & "case when PU.ftinPromotionUnitMode in (4,5) then PCS.fchrAnaSQL else '' end as fchrAnaSQL," & vbCrLf
                    strSQL = strSQL & "isnull(PCS.fchrContItemSQLText,'') as fchrContItemSQLText,isnull(PCS.fchrContItemRangeSQL,'') as fchrContItemRangeSQL,isnull(PCS.fchrContItemRangeSQLBack,'') as fchrContItemRangeSQLBack,isnull(PCS.fchrContItemSQL,'') as fchrContItemSQL,isnull(PCS.fchrVIPCardClassNames,'') as fchrVIPCardClassNames,isnull(PCS.fchrVipCardClassIDs,'') as fchrVipCardClassIDs,PCS.fintVIPBirth," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then cast(cast(PCS.flotMaxQuantity as decimal(28," & strQtyDigits & ")) as varchar(35)) else '' end as flotMaxQuantity," & vbCrLf
                    ' The maximum money column is aliased flotMaxMone. It is read by position 23,
                    ' so the alias text does not affect the XML attribute name.
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then cast(cast(PCS.flotMaxMoney as decimal(28," & strMoneyDigits & ")) as varchar(35)) else '' end as flotMaxMone,PCS.fintComptMethod," & vbCrLf
                    strSQL = strSQL & "isnull(PCS.fchrPresentNumSQL,'') as fchrPresentNumSQL,isnull(PCS.fchrPresentNumAnaSQL,'') as fchrPresentNumAnaSQL,isnull(PCS.fchrPresentNumSQLText,'') as fchrPresentNumSQLText " & vbCrLf
                    strSQL = strSQL & "from PromotionConditionDStep_His PCS with(nolock)" & vbCrLf
                    strSQL = strSQL & "inner join PromotionPloyDetail_His PPD on PPD.fchrPPDetailID = PCS.fchrPPDetailID and PPD.fchrPromotionPloyHisID = PCS.fchrPromotionPloyHisID" & vbCrLf
                    strSQL = strSQL & "inner join PromotionUnit PU on PU.fchrPromotionUnitID = PPD.fchrPromotionUnitID" & vbCrLf
                    strSQL = strSQL & "where PCS.fchrPPDetailID = '" & EscapeSqlLiteral(rs.Fields(0).Value) & "' and PPD.fchrPromotionPloyHisID = '" & EscapeSqlLiteral(PromotionPloyHisID) & "'" & vbCrLf
                    ' Steps are sorted by minimum money and then by minimum quantity, using 0 for
                    ' whichever one the condition code does not use. As a result, steps ascend by
                    ' their active threshold.
                    strSQL = strSQL & "order by case when PPD.ftinPromotionUnitCondition in (1,3,5,7,13,15) then PCS.flotMinMoney else 0 end," & vbCrLf
                    strSQL = strSQL & "case when PPD.ftinPromotionUnitCondition in (4,5,7,12,13,15) then PCS.flotMinQuantity else 0 end"
                    ' The detail ID from the outer row and the history ID are both escaped before
                    ' they are embedded.
                    rsSub = Conn.Execute(strSQL)
                    On Error GoTo L1
                    If Conn.Errors.Count > 0 Then
                        strErr = "内部错误：根据促销活动ID，取 促销活动明细条件设置（非促销价） 信息失败！" & vbCrLf & "详细信息：" & Conn.Errors(0).Description
                        GoTo L1
                    End If
                    ' Each step becomes an attribute-only SubCondRow directly under SubCond, with
                    ' no Data wrapper, unlike the price mode.
                    Do While Not rsSub.EOF
                        xmlData = xmlDoc.createNode(1, "SubCondRow", "")
                        xmlData.setAttribute("fchrDStepID", IIf(IsDBNull(rsSub.Fields(0).Value), "", rsSub.Fields(0).Value))
                        ' The VIP-only flag is copied as the driver returns it, with no DBNull
                        ' replacement.
                        xmlData.setAttribute("fbitOnlyVip", rsSub.Fields(1).Value)
                        xmlData.setAttribute("flotMinMoney", IIf(IsDBNull(rsSub.Fields(2).Value), "", rsSub.Fields(2).Value))
                        xmlData.setAttribute("flotStepMoney", IIf(IsDBNull(rsSub.Fields(3).Value), "", rsSub.Fields(3).Value))
                        xmlData.setAttribute("flotMinQuantity", IIf(IsDBNull(rsSub.Fields(4).Value), "", rsSub.Fields(4).Value))
                        xmlData.setAttribute("flotStepQuantity", IIf(IsDBNull(rsSub.Fields(5).Value), "", rsSub.Fields(5).Value))
                        xmlData.setAttribute("flotDiscountRate", IIf(IsDBNull(rsSub.Fields(6).Value), "", rsSub.Fields(6).Value))
                        xmlData.setAttribute("flotDiscount", IIf(IsDBNull(rsSub.Fields(7).Value), "", rsSub.Fields(7).Value))
                        xmlData.setAttribute("flotAddMoney", IIf(IsDBNull(rsSub.Fields(8).Value), "", rsSub.Fields(8).Value))
                        xmlData.setAttribute("flotPresentNum", IIf(IsDBNull(rsSub.Fields(9).Value), "", rsSub.Fields(9).Value))
                        xmlData.setAttribute("fchrPresentRangeSQL", IIf(IsDBNull(rsSub.Fields(10).Value), "", rsSub.Fields(10).Value))
                        xmlData.setAttribute("fchrPresentRangeSQL4Back", IIf(IsDBNull(rsSub.Fields(11).Value), "", rsSub.Fields(11).Value))
                        xmlData.setAttribute("fchrPresentRangeSQLText", IIf(IsDBNull(rsSub.Fields(12).Value), "", rsSub.Fields(12).Value))
                        xmlData.setAttribute("fchrNotice", IIf(IsDBNull(rsSub.Fields(13).Value), "", rsSub.Fields(13).Value))
                        xmlData.setAttribute("fchrAnaSQL", IIf(IsDBNull(rsSub.Fields(14).Value), "", rsSub.Fields(14).Value))
                        xmlData.setAttribute("fchrContItemSQLText", IIf(IsDBNull(rsSub.Fields(15).Value), "", rsSub.Fields(15).Value))
                        xmlData.setAttribute("fchrContItemRangeSQL", IIf(IsDBNull(rsSub.Fields(16).Value), "", rsSub.Fields(16).Value))
                        xmlData.setAttribute("fchrContItemRangeSQLBack", IIf(IsDBNull(rsSub.Fields(17).Value), "", rsSub.Fields(17).Value))
                        xmlData.setAttribute("fchrContItemSQL", IIf(IsDBNull(rsSub.Fields(18).Value), "", rsSub.Fields(18).Value))
                        xmlData.setAttribute("fchrVIPCardClassNames", IIf(IsDBNull(rsSub.Fields(19).Value), "", rsSub.Fields(19).Value))
                        xmlData.setAttribute("fchrVipCardClassIDs", IIf(IsDBNull(rsSub.Fields(20).Value), "", rsSub.Fields(20).Value))
                        ' fintVIPBirth defaults to "0" when null, while the other step attributes
                        ' default to "".
                        xmlData.setAttribute("fintVIPBirth", IIf(IsDBNull(rsSub.Fields(21).Value), "0", rsSub.Fields(21).Value))
                        xmlData.setAttribute("flotMaxQuantity", IIf(IsDBNull(rsSub.Fields(22).Value), "", rsSub.Fields(22).Value))
                        ' The flotMaxMoney attribute takes its value from the flotMaxMone column
                        ' at position 23.
                        xmlData.setAttribute("flotMaxMoney", IIf(IsDBNull(rsSub.Fields(23).Value), "", rsSub.Fields(23).Value))
                        xmlData.setAttribute("fintComptMethod", IIf(IsDBNull(rsSub.Fields(24).Value), "", rsSub.Fields(24).Value))
                        xmlData.setAttribute("fchrPresentNumSQL", IIf(IsDBNull(rsSub.Fields(25).Value), "", rsSub.Fields(25).Value))
                        xmlData.setAttribute("fchrPresentNumAnaSQL", IIf(IsDBNull(rsSub.Fields(26).Value), "", rsSub.Fields(26).Value))
                        xmlData.setAttribute("fchrPresentNumSQLText", IIf(IsDBNull(rsSub.Fields(27).Value), "", rsSub.Fields(27).Value))
                        xmlSub.appendChild(xmlData)
                        rsSub.MoveNext()
                    Loop
                    On Error GoTo L1
                    UDRP_Helpers.CloseRecordSet(rsSub)
            End Select
            ' SubCond is attached to the detail Row first, and then the Row is attached to
            ' /Data/Data, so each detail line carries its own conditions.
            xmlRow.appendChild(xmlSub)
            xmlParent.appendChild(xmlRow)
            rs.MoveNext()
        Loop
        On Error GoTo L1
        ' The detail recordset is closed only after every line and its child queries are done,
        ' because it drives the outer loop.
        UDRP_Helpers.CloseRecordSet(rs)
        ' outXmlData is assigned only here. On any failure, it keeps whatever value the caller
        ' passed in.
        outXmlData = xmlDoc.xml
        GetPromotionPloyHisInfo = True
        Exit Function

' Every failure path lands here. A specific message set earlier is kept, and only a blank one is
' replaced with generic text plus Err.Description.
L1:
        GetPromotionPloyHisInfo = False
        ' Trim makes a message made up only of spaces count as blank, so it is also replaced.
        If Trim(strErr) = "" Then
            strErr = "内部错误：根据促销活动ID，取促销活动信息失败！" & vbCrLf & "详细信息：" & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Prepares a value for use inside a single-quoted SQL literal. CStr converts it to text, each
    ''' ' is doubled, and carriage returns and line feeds are removed; for example, "A'B" followed
    ''' by vbCrLf becomes "A''B". CStr of DBNull raises an error, which the calling function's
    ''' handler catches.
    ''' </summary>
    Private Function EscapeSqlLiteral(ByVal Value As Object) As String
        Return Replace(Replace(Replace(CStr(Value), "'", "''"), vbCr, ""), vbLf, "")
    End Function

#End Region

End Class
