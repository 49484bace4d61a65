' Checks whether the item-range conditions of several promotion entries overlap, returning for
' each entry the orders of the entries it overlaps with. CheckItemRange reads Order/Where pairs
' from the input XML and validates them. It then queries the item view once per pair of entries
' and writes the result as Row elements under a Data root. Any failure jumps to a shared exit
' block, which closes the connection and aborts the serviced transaction.
Imports ADODB
Imports MSXML2
Imports UFIDA.U8.U8DRP.UDRPTemplate.UDRPCommonMethod
Imports U8DRPSvrMenu
Imports System.EnterpriseServices
Imports U8DRPParameter
Imports UDCWorksEngine.AppError

Partial Public Class ClsPromotionPloy
    Inherits ServicedComponent



    Public Function CheckItemRange(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean

        ' Runtime errors, such as a CShort overflow, also land in PROC_EXIT with sErrDesc still
        ' empty, so they are reported as system errors.
        On Error GoTo PROC_EXIT

        Dim adoConn As Connection

        Dim XMLDOM_inXML As New DOMDocument
        Dim XMLDOM_TmpXml As New DOMDocument
        Dim XMLDOM_TmpXml1 As New DOMDocument

        Dim XMLRoot_inXML As IXMLDOMElement
        Dim XMLRoot_TmpXml As IXMLDOMElement

        Dim RootNode_inXML As IXMLDOMElement
        Dim Node_inXML As IXMLDOMElement

        Dim rs As Recordset

        Dim sSql As Object
        Dim sOrder As String
        Dim sErrDesc As String

        Dim Orders As Object
        Dim Conds As Object
        Dim CrossList As Object
        Dim sWhere As String
        Dim sWhere1 As String
        Dim sTmp As String
        Dim sRow As String
        Dim lCount As Object
        Dim iRow1 As Object
        Dim iRow2 As Object

        sWhere = ""
        adoConn = UDRP_Helpers.GetConn(UserInfo, sErrDesc)
        ' This only exits when there is no connection and a message was returned.
        If adoConn Is Nothing And sErrDesc <> "" Then
            GoTo PROC_EXIT
        End If

        ' The account ID limits every overlap query to the current organisation.
        sOrder = UDRP_Helpers.GetOrgID(UserInfo, sErrDesc)
        If sErrDesc <> "" Then
            GoTo PROC_EXIT
        End If

        If XMLDOM_inXML.loadXML(inXmlData) = False Then
            sErrDesc = "XML文档语法错误！"
        Else
            RootNode_inXML = XMLDOM_inXML.documentElement
            sSql = "<Data/>"
            If XMLDOM_TmpXml.loadXML(sSql) = False Then
                sErrDesc = "载入XML错误！"
                GoTo PROC_EXIT
            Else
                ' Despite its name, this holds the root of the output Data document, not the
                ' input.
                XMLRoot_inXML = XMLDOM_TmpXml.documentElement
                ' An input root without children skips all checks, and the call succeeds with an
                ' empty Data element.
                If RootNode_inXML.childNodes.length > 0 Then
                    lCount = RootNode_inXML.childNodes.length - 1
                    ReDim Orders(lCount)
                    ReDim Conds(lCount)
                    ReDim CrossList(lCount)
                    '取数据并判断合法性
                    For iRow1 = 0 To lCount
                        Node_inXML = RootNode_inXML.childNodes.item(iRow1)
                        Orders(iRow1) = IIf(IsDBNull(Node_inXML.getAttribute("Order")) = True, "", Trim(Node_inXML.getAttribute("Order")))

                        If Orders(iRow1) = "" Then
                            sErrDesc = "传入的顺序号[Order]不能为空！"
                            GoTo PROC_EXIT
                        End If

                        If IsNumeric(Orders(iRow1)) = False Then
                            sErrDesc = "传入的顺序号[Order]不是数字！"
                            GoTo PROC_EXIT
                        End If

                        ' This rejects fractions: "2.5" converts to 2 by CShort but to 2.5 by
                        ' CDbl, so the values differ. Values outside the Short range raise an
                        ' overflow and take the system-error path.
                        If CShort(Orders(iRow1)) <> CDbl(Orders(iRow1)) Then
                            sErrDesc = "传入的顺序号[Order]不是整数！"
                            GoTo PROC_EXIT
                        End If

                        Conds(iRow1) = IIf(IsDBNull(Node_inXML.getAttribute("Where")) = True, "", Trim(Node_inXML.getAttribute("Where")))

                        If Conds(iRow1) = "" Then
                            sErrDesc = "传入的适用商品范围条件SQL[Where]不能为空！"
                            GoTo PROC_EXIT
                        End If

                        CrossList(iRow1) = ""
                    Next

                    ' Each unordered pair is tested once (i < j), so n entries cost n(n-1)/2
                    ' queries.
                    For iRow1 = 0 To lCount - 1
                        For iRow2 = iRow1 + 1 To lCount
                            ' The ### marker is stripped from both conditions before they are
                            ' ANDed into one query.
                            sWhere = Replace(Conds(iRow2), "###", "")
                            sWhere1 = Replace(Conds(iRow1), "###", "")
                            ' The conditions are inserted verbatim as SQL fragments, and only the
                            ' account ID has its quotes doubled.
                            sTmp = "select 0 as AAA from vw_U8RM_ItemProView with(nolock) where fchrAccountID = '" & Replace(sOrder, "'", "''") & "'" _
                                    & IIf(sWhere1 = "", "", " and (" & sWhere1 & ")") _
                                    & IIf(sWhere = "", "", " and (" & sWhere & ")") & vbNewLine

                            rs = adoConn.Execute(sTmp)

                            If adoConn.Errors.Count > 0 Then
                                sErrDesc = "内部错误：判断适用商品范围是否有重叠失败。" & vbNewLine & _
                                          "详细信息：" & adoConn.Errors(0).Description
                                GoTo PROC_EXIT
                            End If

                            ' A positive row count means at least one item satisfies both
                            ' conditions. The overlap is then recorded symmetrically on both
                            ' entries.
                            If rs.RecordCount > 0 Then
                                CrossList(iRow1) = CrossList(iRow1) & Orders(iRow2) & ","
                                CrossList(iRow2) = CrossList(iRow2) & Orders(iRow1) & ","
                            End If

                            UDRP_Helpers.CloseRecordSet(rs)
                            ' This re-arms the error handler after each pair.
                            On Error GoTo PROC_EXIT
                        Next
                    Next

                    For iRow1 = 0 To lCount
                        sRow = "<Row/>"
                        Call XMLDOM_TmpXml1.loadXML(sRow)
                        XMLRoot_TmpXml = XMLDOM_TmpXml1.documentElement

                        XMLRoot_TmpXml.setAttribute("Order", Orders(iRow1))

                        If Len(CrossList(iRow1)) = 0 Then XMLRoot_TmpXml.setAttribute("Cross", "")

                        ' This drops the trailing comma. With orders 1, 2 and 3 where only 1 and 3
                        ' overlap, the rows get Cross="3", Cross="" and Cross="1".
                        If Len(CrossList(iRow1)) > 0 Then XMLRoot_TmpXml.setAttribute("Cross", Left(CrossList(iRow1), Len(CrossList(iRow1)) - 1))

                        ' Rows are appended in input order, one per input node.
                        XMLRoot_inXML.appendChild(XMLDOM_TmpXml1.documentElement)
                    Next

                End If

                adoConn.Close()
                adoConn = Nothing

                CheckItemRange = True
                outXmlData = XMLRoot_inXML.xml

                XMLDOM_TmpXml1 = Nothing
                XMLDOM_TmpXml = Nothing

                ErrDesc = ""
                SetComplete()
                Exit Function

            End If
        End If

PROC_EXIT:
        If Not adoConn Is Nothing Then
            adoConn.Close()
            adoConn = Nothing
        End If

        If sErrDesc = "" Then
            ErrDesc = "系统错误：" & Err.Description
            Call UDRP_Helpers.RaiseError(myUnhandledError, "CheckItemRange Function")
        Else
            ErrDesc = Trim(sErrDesc)
        End If

        CheckItemRange = False
        ' On failure the caller receives a fixed placeholder instead of partial results, and the
        ' detail is carried in ErrDesc.
        outXmlData = "<Ret MSG='' />"
        SetAbort()
    End Function

End Class
