' Deletes or audits/un-audits one promotion record for the user described by UserInfo. Both
' methods take the same path: open a connection from UserInfo, read PPID and TimeStamp from the
' request's Data element, load the current row to enforce state and concurrency rules, then run
' the change on the same connection. The result is a Boolean, outXmlData is always an empty Ret
' element, and ErrDesc holds a validation message or a system-error message. Every failure jumps
' to the method's ErrorHandler label, which closes the connection and calls SetAbort; success
' closes it and calls SetComplete.
Option Strict Off
Option Explicit On
Imports ADODB
Imports MSXML2
Imports VB = Microsoft.VisualBasic
Imports System.Xml

Partial Public Class ClsPromotionPloy
    Inherits System.EnterpriseServices.ServicedComponent

    '/**********************************************************
    '功能说明：移除指定的促销活动
    '参数说明:
    '   UserInfo:用户登录信息
    '   inXmlData:用于移除的元数据,XMLElement。范例如下：
    '       <Data PPID=促销活动ID TimeStamp=''></Data>
    '   outXmlData:传出的数据(暂无用)
    '   ErrDesc:出错的描述信息
    '返回值：成功时为true,失败时为false
    '**********************************************************/
    Public Function DeletePromotionPloy(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim strErr As String
        On Error GoTo ErrorHandler

        Dim oConn As ADODB.Connection
        Dim xmlDoc As MSXML2.DOMDocument
        Dim rs As ADODB.Recordset
        Dim strSQL As String
        Dim oPPNode As MSXML2.IXMLDOMElement
        Dim strOrgID As String
        Dim strPPID, strTimeStamp As Object

        xmlDoc = New MSXML2.DOMDocument

        oConn = UDRP_Helpers.GetConn(UserInfo, strErr)
        ' The jump happens only when GetConn returns Nothing and also reports a message; a Nothing
        ' connection with an empty message is not caught here and surfaces later as a runtime
        ' error, handled by the system-error branch.
        If (oConn Is Nothing) AndAlso (strErr <> "") Then
            GoTo ErrorHandler
        End If

        'Get OrgID
        strOrgID = UDRP_Helpers.GetOrgID(UserInfo, strErr)
        If strErr <> "" Then
            GoTo ErrorHandler
        End If

        '----------------------------------
        '获取传入参数
        If Not (xmlDoc.loadXML(inXmlData)) Then
            strErr = "XML文档语法错误！"
            GoTo ErrorHandler
        End If
        oPPNode = xmlDoc.selectSingleNode("Data")
        If (oPPNode Is Nothing) Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrorHandler
        End If

        '获取 促销活动ID
        strPPID = IIf(IsDBNull(oPPNode.getAttribute("PPID")), "", Trim(oPPNode.getAttribute("PPID")))
        If (Trim(strPPID) = "") Then
            strErr = "无法获取 促销活动ID！"
            GoTo ErrorHandler
        End If

        '获取 促销活动时间戳
        strTimeStamp = IIf(IsDBNull(oPPNode.getAttribute("TimeStamp")), "", oPPNode.getAttribute("TimeStamp"))
        If (Trim(strTimeStamp) = "") Then
            strErr = "无法获取 促销活动时间戳！"
            GoTo ErrorHandler
        End If

        '检查选中的促销活动，检查记录是否为最新的！！
        strSQL = "select ftinAudit,fbitExport,fchrTimeStamp from PromotionPloy with(nolock) where fchrPromotionPloyID = '" & Replace(strPPID, "'", "''") & "'"
        rs = oConn.Execute(strSQL)
        On Error GoTo ErrorHandler

        If oConn.Errors.Count > 0 Then
            strErr = "内部错误：删除的促销活动失败。" & vbNewLine & "详细信息：" & oConn.Errors.Item(0).Description
            GoTo ErrorHandler
        End If
        If rs.RecordCount <> 1 Then
            strErr = "数据错误：要删除的促销活动记录不存在，或不唯一！"
            GoTo ErrorHandler
        End If
        ' Only an audit flag of exactly 1 blocks deletion; a record un-audited by
        ' AuditPromotionPloy holds 2 and can still be deleted, as can one that was never audited.
        If rs.Fields(0).Value = 1 Then
            strErr = "数据错误：该促销活动已审核，不能删除！"
            GoTo ErrorHandler
        End If
        If CBool(rs.Fields(1).Value) Then
            strErr = "数据错误：该促销活动已下发，不能删除！"
            GoTo ErrorHandler
        End If
        ' Optimistic concurrency: the caller must send back the stamp it last read, and any audit
        ' since then has written a new stamp, so a stale client is rejected here.
        If rs.Fields(2).Value <> strTimeStamp Then
            strErr = "并发错误：该促销活动不是最新状态，请重新进入！"
            GoTo ErrorHandler
        End If
        ' The check recordset is closed before the delete runs on the same connection.
        UDRP_Helpers.CloseRecordSet(rs)

        '移除选中的促销活动
        strSQL = "exec dt_U8RM_DeletePromotionPloy '" & Replace(strPPID, "'", "''") & "'"
        oConn.Execute(strSQL)
        On Error GoTo ErrorHandler
        ' Errors left in the connection's Errors collection after Execute are turned into a
        ' validation-style message, so they take the strErr branch of the handler rather than
        ' RaiseError.
        If oConn.Errors.Count > 0 Then
            strErr = "内部错误：促销活动删除失败。" & vbNewLine & "详细信息：" & oConn.Errors.Item(0).Description
            GoTo ErrorHandler
        End If

        'Success Proc
        oConn.Close()
        oConn = Nothing

        DeletePromotionPloy = True
        outXmlData = "<Ret MSG='' />"
        ErrDesc = ""
        Call SetComplete()

        Exit Function

ErrorHandler:
        If Not (oConn Is Nothing) Then
            oConn.Close()
            oConn = Nothing
        End If

        ' An empty strErr means the jump came from a runtime error rather than a check, so
        ' Err.Description is reported and RaiseError is called; a set strErr is returned as the
        ' user message without raising.
        If strErr = "" Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "DeletePromotionPloy Function")
        Else
            ErrDesc = Trim(strErr)
        End If
        DeletePromotionPloy = False
        ' outXmlData gets the same empty Ret element on failure as on success, so callers must
        ' rely on the return value and ErrDesc.
        outXmlData = "<Ret MSG='' />"
        Call SetAbort()
    End Function

    '/**********************************************************
    '功能说明：审核/取消审核指定的促销活动
    '参数说明:
    '   UserInfo:用户登录信息
    '   inXmlData:修正本身元数据,XMLElement。范例如下：
    '   <Data PPID=促销活动ID TimeStamp='' Audit='0|1'></Data>
    '   outXmlData:传出的数据
    '   ErrDesc:出错的描述信息
    '返回值：成功时为true,失败时为false
    '**********************************************************/
    Public Function AuditPromotionPloy(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim strErr As String
        On Error GoTo ErrorHandler

        Dim oConn As ADODB.Connection
        Dim xmlDoc As MSXML2.DOMDocument
        Dim rs As Recordset
        Dim strSQL As String

        Dim oPPNode As MSXML2.IXMLDOMElement
        Dim strPPID, strTimeStamp, Audit, strOrgID, UserID As Object

        xmlDoc = New MSXML2.DOMDocument

        oConn = UDRP_Helpers.GetConn(UserInfo, strErr)
        If (oConn Is Nothing) AndAlso (strErr <> "") Then
            GoTo ErrorHandler
        End If

        '获取OrgID,UserID
        If xmlDoc.loadXML(UserInfo) = False Then
            strErr = "XML文档语法错误！"
            GoTo ErrorHandler
        End If
        Dim xmlNode As MSXML2.IXMLDOMElement
        xmlNode = xmlDoc.documentElement
        strOrgID = IIf(IsDBNull(xmlNode.getAttribute("OrgID")), "", xmlNode.getAttribute("OrgID"))
        On Error GoTo ErrorHandler
        If strOrgID = "" Then
            strErr = "UserInfo 数据错误：无法取得 OrgID ！"
            GoTo ErrorHandler
        End If
        UserID = IIf(IsDBNull(xmlNode.getAttribute("uid")), "", xmlNode.getAttribute("uid"))
        On Error GoTo ErrorHandler
        If UserID = "" Then
            strErr = "UserInfo 数据错误：无法取得 uid ！"
            GoTo ErrorHandler
        End If

        '----------------------------------
        '获取传入参数
        If Not (xmlDoc.loadXML(inXmlData)) Then
            strErr = "XML文档语法错误！"
            GoTo ErrorHandler
        End If
        oPPNode = xmlDoc.selectSingleNode("Data")
        If (oPPNode Is Nothing) Then
            strErr = "传入的XML数据不正确，请与系统管理员联系！"
            GoTo ErrorHandler
        End If

        '获取 促销活动ID
        strPPID = IIf(IsDBNull(oPPNode.getAttribute("PPID")), "", Trim(oPPNode.getAttribute("PPID")))
        If (Trim(strPPID) = "") Then
            strErr = "无法获取 促销活动ID！"
            GoTo ErrorHandler
        End If

        '获取 促销活动时间戳
        strTimeStamp = IIf(IsDBNull(oPPNode.getAttribute("TimeStamp")), "", oPPNode.getAttribute("TimeStamp"))
        If (Trim(strTimeStamp) = "") Then
            strErr = "无法获取 促销活动时间戳！"
            GoTo ErrorHandler
        End If

        '获取审核操作类型
        Audit = IIf(IsDBNull(oPPNode.getAttribute("Audit")), "", oPPNode.getAttribute("Audit"))
        If Audit = "" Then
            strErr = "无法获取 审核操作类型！"
            GoTo ErrorHandler
        End If
        ' Only the exact strings "0" (un-audit) and "1" (audit) are accepted.
        If (Audit <> "0") And (Audit <> "1") Then
            strErr = "审核操作类型值错误！"
            GoTo ErrorHandler
        End If

        '检查选中的促销活动，检查记录是否为最新的！！
        strSQL = "exec dt_U8RM_GetPromotionPloyRecordsInfo '" & Replace(strPPID, "'", "''") & "','" & Replace(UserID, "'", "''") & "'"
        rs = oConn.Execute(strSQL)
        On Error GoTo ErrorHandler

        If oConn.Errors.Count > 0 Then
            strErr = "内部错误：审核的促销活动失败。" & vbNewLine & "详细信息：" & oConn.Errors.Item(0).Description
            GoTo ErrorHandler
        End If
        If rs.RecordCount <> 1 Then
            strErr = "数据错误：该促销活动记录不存在，或不唯一！"
            GoTo ErrorHandler
        End If
        If rs.Fields(2).Value <> strTimeStamp Then
            strErr = "并发错误：该促销活动不是最新状态，请重新进入！"
            GoTo ErrorHandler
        End If
        ' Un-audit is refused only when the state is 0; a state of 2 passes this check and is
        ' written as 2 again.
        If (Audit = "0") AndAlso (rs.Fields(1).Value = 0) Then
            strErr = "数据错误：该促销活动审核状态为未审核，不能取消审核！"
            GoTo ErrorHandler
        End If
        ' The audit checks run in a fixed order, and the first failing one sets the message, so a
        ' record missing several parts reports only the earliest.
        If Audit = "1" Then
            If (rs.Fields(1).Value = 1) Then
                strErr = "数据错误：该促销活动审核状态为已审核，不能再进行审核操作！"
                GoTo ErrorHandler
            ElseIf rs.Fields(3).Value <> 1 Then
                strErr = "数据错误：要审核的促销活动记录不存在，或不唯一！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(4).Value = 0) Then
                strErr = "不允许审核，缺少每日有效时段！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(5).Value = 0) Then
                strErr = "不允许审核，缺少促销门店！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(6).Value = 0) Then
                strErr = "不允许审核，缺少明细记录！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(7).Value + rs.Fields(8).Value = 0) _
                  Or (rs.Fields(9).Value + rs.Fields(10).Value <> rs.Fields(6).Value) Then
                strErr = "不允许审核，缺少条件！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(11).Value = 0) Then
                strErr = "不允许审核，缺少促销方案！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(12).Value = 0) Or (rs.Fields(13).Value <> rs.Fields(11).Value) Then
                strErr = "不允许审核，缺少促销方案明细！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(14).Value > 0) Then
                strErr = "不允许审核，某些明细行不属于任何促销方案！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(15).Value > 0) Then
                strErr = "不允许审核，缺少适用商品！"
                GoTo ErrorHandler
            ElseIf (rs.Fields(16).Value > 0) Then
                strErr = "不允许审核，缺少赠品范围！"
                GoTo ErrorHandler
            End If

        End If

        UDRP_Helpers.CloseRecordSet(rs)

        '审核选中的促销活动
        Dim ElTime As String
        ' The new stamp is written with the state change, so any client still holding the old
        ' stamp fails the concurrency check on its next call.
        ElTime = UDRP_Helpers.getMSElTime()

        '审核时同时更新时间戳
        strSQL = "declare @OperatorName nvarchar(50)" & vbNewLine
        ' Every statement of the batch below ends with vbNewLine; each "--" fragment comments out
        ' only the rest of its own line, so removing a line break would also disable the statement
        ' after it.
        strSQL = strSQL & "select @OperatorName = fchrOperatorName from Operator where fchrOperatorID = '" & Replace(UserID, "'", "''") & "'" & vbNewLine
        ' Un-audit stores 2 rather than 0; DeletePromotionPloy blocks only state 1, so an
        ' un-audited record can still be deleted.
        strSQL = strSQL & "update PromotionPloy set ftinAudit='" & IIf(Audit = "0", "2", "1") & "', fdtmAuditDate=getdate(), fchrVerifier=@OperatorName," & _
                                                        " fchrTimeStamp='" & ElTime & "' where fchrPromotionPloyID='" & Replace(strPPID, "'", "''") & "'" & "-- and fchrAccountID='" & Replace(strOrgID, "'", "''") & "'" & vbNewLine
        ' fdtmAuditDate was set by the previous statement, so the store rows normally take the
        ' audit time, with getdate() as a fallback when it is null.
        strSQL = strSQL & "update PromotionPloyStore set fdtmLastModifyTime = case when PP.fdtmAuditDate is null then getdate() else PP.fdtmAuditDate end" & _
                         " from PromotionPloyStore PPS inner join PromotionPloy PP on PP.fchrPromotionPloyID = PPS.fchrPromotionPloyID" & _
                         " where PP.fchrPromotionPloyID = '" & Replace(strPPID, "'", "''") & "'" & "-- and PP.fchrAccountID='" & Replace(strOrgID, "'", "''") & "'" & vbNewLine

        ' The history entry is saved with the same label for both audit and un-audit.
        strSQL = strSQL & "exec dt_U8RM_SavePromotionPloyHis '" & Replace(strPPID, "'", "''") & "','" & Replace(UserID, "'", "''") & "','审核'" & vbNewLine

        ' Old distribution rows for this record are always removed; only an audit adds new ones,
        ' one per store in PromotionPloyStore, with fbitExport set to 0.
        strSQL = strSQL & "delete from DistributeData where fchrQuoteID = '" & Replace(strPPID, "'", "''") & "'-- and fchrDataItem = 'PromotionPloy' and fchrAccountID = '" & Replace(strOrgID, "'", "''") & "'" & vbNewLine
        If Audit = "1" Then
            strSQL = strSQL & "insert into DistributeData(fchrAccountID,fchrStoreID,fdtmLastModifyTime,fbitExport,fchrQuoteID,fchrdetailID,fchrDataItem)" & vbNewLine
            strSQL = strSQL & "select fchrAccountID,fchrStoreID,getdate(),0,fchrPromotionPloyID,newid(),'PromotionPloy' from PromotionPloyStore where fchrPromotionPloyID = '" & Replace(strPPID, "'", "''") & "'"
        End If
        ' The whole batch is sent in one Execute call, and failures are picked up from the
        ' connection's Errors collection just below.
        oConn.Execute(strSQL)
        On Error GoTo ErrorHandler
        If oConn.Errors.Count > 0 Then
            strErr = "内部错误：促销活动审核/促销活动取消审核失败。" & vbNewLine & "详细信息：" & oConn.Errors.Item(0).Description
            GoTo ErrorHandler
        End If

        'Success Proc
        oConn.Close()
        oConn = Nothing

        AuditPromotionPloy = True
        outXmlData = "<Ret MSG='' />"
        ErrDesc = ""
        Call SetComplete()

        Exit Function

ErrorHandler:
        If Not (oConn Is Nothing) Then
            oConn.Close()
            oConn = Nothing
        End If

        ' As in DeletePromotionPloy, a runtime error is reported through Err.Description and
        ' RaiseError, while a failed check returns its own message.
        If strErr = "" Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "AuditPromotionPloy Function")
        Else
            ErrDesc = Trim(strErr)
        End If
        AuditPromotionPloy = False
        outXmlData = "<Ret MSG='' />"
        Call SetAbort()
    End Function

End Class
