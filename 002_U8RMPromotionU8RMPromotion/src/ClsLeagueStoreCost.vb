' Saves a league-store cost record from an XML document as one COM+ transaction. SaveLeagueCost
' loads the input and calls HaveSameValue to reject repeated item rows before any database write.
' It then updates or inserts the LeagueStoreCost header, taking a new code from GetfchrCodeNO when
' none is given. Next it deletes the record's Condition, Detail and Apply child rows and inserts
' them again from the XML. Every failure path goes to one handler that fills ErrDesc, raises an
' error and votes abort; the success path votes complete, so header and child writes commit or
' roll back together.
Imports MSXML2
Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

''' <summary>
''' TransactionOption.Required makes COM+ run each call inside a transaction, and that transaction's
''' outcome follows the SetComplete or SetAbort vote. ComClass and ProgId expose the class to COM
''' callers under the fixed identifiers below.
''' </summary>
<ComClass(ClsLeagueStoreCost.ClassId, ClsLeagueStoreCost.InterfaceId, ClsLeagueStoreCost.EventsId), Transaction(TransactionOption.Required), ProgId("U8RM_Promotion.ClsLeagueStoreCost")> Public Class ClsLeagueStoreCost
    Inherits ServicedComponent

    ''' <summary>
    ''' These constants are passed to ComClass so the COM class, interface and event identities stay
    ''' the same across builds.
    ''' </summary>
    Public Const ClassId As String = "66666CB3-97BF-18A1-B92E-BD350AB7EAFE"
    Public Const InterfaceId As String = "DE661664-7F63-41D3-1816-9DE8D226AA0C"
    Public Const EventsId As String = "66666CB3-97BF-18A1-B92E-BD350AB7EAFE"

    Private Const ErrUnknown As String = "未知错误"


    ''' <summary>
    ''' Source name handed to UDRP_Helpers.RaiseError when SaveLeagueCost fails.
    ''' </summary>
    Private Const myUnhandledError As String = "U8RM_Promotion.ClsLeagueStoreCost"

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Activate()
    End Sub

    ''' <summary>
    ''' The body has no Return, so the function yields False and COM+ never pools instances.
    ''' </summary>
    Protected Overrides Function CanBePooled() As Boolean
    End Function

    Protected Overrides Sub Deactivate()
    End Sub

    ''' <summary>
    ''' Returns an error message naming the first pair of rows that share an fchrItemID, or "" when
    ''' no pair does. It reloads the Data/Data node into its own document so that childNodes.item(0)
    ''' is that element and its children are the rows.
    ''' </summary>
    Public Overloads Function HaveSameValue(ByVal objXmlDoc As DOMDocument) As Object
        Dim XmlDoc As New DOMDocument
        Dim XmlChildNode As IXMLDOMElement
        Dim ls_FieldName As Object
        '定义临时变量
        Dim li_row As Short
        Dim ls_value As String
        Dim li_count As Integer
        Dim mycol As ArrayList
        Dim mynewCol As ArrayList
        Dim li_result As Short

        mynewCol = New ArrayList
        mycol = New ArrayList

        XmlChildNode = objXmlDoc.selectSingleNode("Data/Data")
        If Not XmlChildNode Is Nothing Then
            XmlDoc.loadXML(XmlChildNode.xml)
        End If

        ' li_count starts at the row count and counts down inside the loop. li_row only bounds the
        ' number of passes, so rows are read from last to first.
        li_count = CType(XmlDoc.childNodes.item(0).childNodes.length, Integer)

        For li_row = CType(0, Short) To CType(CType(CType(XmlDoc.childNodes.item(0).childNodes.length, Integer) - 1, Integer), Short)
            ' The row is picked by li_count - 1, not by li_row. RowState "2" marks a deleted row
            ' (see the comment below), and such a row joins no comparison.
            ls_FieldName = XmlDoc.childNodes.item(0).childNodes.item(li_count - 1).attributes.getNamedItem("RowState")
            Dim strtype As String = ""
            If Not ls_FieldName Is Nothing Then
                strtype = ls_FieldName.text
            End If
            If Not strtype = "2" Then
                '不是删除
                ls_FieldName = XmlDoc.childNodes.item(0).childNodes.item(li_count - 1).selectSingleNode("fchrItemID")
                If Not ls_FieldName Is Nothing Then
                    ' A DBNull attribute value becomes "". Empty item IDs are never collected, so
                    ' several blank rows are never reported as duplicates.
                    ls_value = IIf(IsDBNull(ls_FieldName.getAttribute("Value")), "", ls_FieldName.getAttribute("Value"))
                    If ls_value <> "" Then
                        mynewCol.Add(ls_value)
                        mycol.Add(ls_value)
                    End If
                End If
            End If
            li_count = li_count - 1
        Next
        ' mycol starts as a copy of mynewCol. Dropping its head on each pass leaves only the
        ' values after position li_row, so each pair is found once.
        For li_row = 0 To mynewCol.Count - 1
            mycol.RemoveAt(0)
            If mycol.Contains(mynewCol.Item(li_row)) = True Then
                ' IndexOf gives the offset of the match after the current value. Example:
                ' collected values A, B, A give a first pass where mycol is B, A, the offset is 1,
                ' and the message names rows 1 and 0+2+1=3. The numbers count positions in the
                ' collected list, not positions in the XML.
                li_result = mycol.IndexOf(mynewCol.Item(li_row))
                Return "例外商品第|#" & li_row + 1 & "|#行和第" & li_row + 2 + li_result & "行商品重复请删除一个！"
            End If
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Saves one cost record from strInXML for the user in UserInfo. The function sets no return
    ''' value, so callers learn of a failure through ErrDesc and the error raised in err_handle. A
    ''' fresh header gets a new GUID key; an existing one is updated in place.
    ''' </summary>
    Public Function SaveLeagueCost(ByVal UserInfo As String, ByVal strInXML As Object, ByRef strOutXML As Object, ByRef ErrDesc As Object)

        ' Any runtime error from here on jumps to err_handle, where Err.Description becomes
        ' ErrDesc because strErr is still empty or unchanged.
        On Error GoTo err_handle

        Dim objSave As New UFIDA.U8.DRP.Lib.Business.U8DRP_Template.SaveC
        Dim objXMLDoc As New DOMDocument, XmlDoc As New DOMDocument
        Dim XmlChildNode As IXMLDOMElement, XmlNewChildNode As IXMLDOMElement
        Dim objNodeList As IXMLDOMNodeList
        '定义临时变量
        Dim li_row As Short
        Dim mLoginInfo As Object
        '定义变量
        Dim Cnn As SqlConnection
        Dim Cnn_NET As String
        Dim strErr As String
        Dim fchrLeagueStoreCostID As String, fchrCode As String
        Dim fchrMaker As String
        Dim fchrMemo As String, objXMLDoc_range As String
        Dim fchrItemID As String, fchrAccountID As String, fintRound As String
        Dim fdecdiscountrate As String, fdecdiscountrate1 As String, flotCostPrice As String
        Dim flotDiscountMoney As String, flotCostPrice1 As String
        Dim fchrItemRangeSQL4Back As String, fchrItemRangeSQLText As String
        Dim sql As Object, fchrLeagueStoreCostDetailID As String
        Dim fchrItemSQL As String, CopyStoreText As String, CostStoreText As String
        Dim li_count As Integer, ls_item As String
        Dim AryStoreDefineIDs() As String, li_count1 As Integer, li_row1 As Short
        Dim str As Object, strresult As String
        Dim myguid As Guid
        '处理过程

        '检查是否装载成功
        If objXMLDoc.loadXML(strInXML) = False Then
            '用错误标识，表示格式不规范
            strErr = "传入的参数错误！"
            GoTo err_handle

        End If


        ' Duplicates are checked before the connection is opened, so a rejected document writes
        ' nothing.
        Dim columnnoone As String = HaveSameValue(objXMLDoc)
        If columnnoone <> "" Then
            strErr = columnnoone
            GoTo err_handle
        End If

        strErr = ""
        ' The connection string comes from a late-bound login object built from UserInfo. All
        ' statements below run on this one connection inside the component's transaction.
        mLoginInfo = CreateObject("U8DRP_LoginInfo.LoginInfoC")
        Cnn_NET = mLoginInfo.getConn_NET(UserInfo, "", "", ErrDesc)
        Cnn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(Cnn_NET)

        If Not objXMLDoc Is Nothing Then

            ' The organisation ID is written into every header, condition and detail row as
            ' fchrAccountID.
            fchrAccountID = UDRP_Helpers.GetOrgID(UserInfo, strErr)
            If strErr <> "" Then
                GoTo err_handle
            End If
            ' The head row is reloaded into XmlDoc so the lookups below can use paths relative to
            ' "Row".
            XmlChildNode = objXMLDoc.selectSingleNode("Data/Head/Row")
            If Not XmlChildNode Is Nothing Then
                XmlDoc.loadXML(XmlChildNode.xml)
            End If
            '处理编码
            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrCode")
            fchrCode = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))

            ' A blank code or the placeholder text "自动添加..." asks for a generated code such as
            ' "CB" + yyyyMMdd + "0001". A failure there comes back through strErr.
            If fchrCode = "" Or fchrCode = "自动添加..." Then


                fchrCode = GetfchrCodeNO(Cnn, strErr)

                If strErr <> "" Then
                    GoTo err_handle
                End If
            End If
            ' Single quotes are doubled because each value is spliced into a quoted SQL string
            ' literal.
            fchrCode = Replace(fchrCode, "'", "''")

            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrStoreDefineIDs")
            ' The raw store-ID list is kept in CopyStoreText for parsing later. A quote-doubled
            ' copy of it (objXMLDoc_range) is stored on the header.
            CopyStoreText = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))

            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrMemo")
            fchrMemo = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))
            fchrMemo = Replace(fchrMemo, "'", "''")

            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrMaker")
            fchrMaker = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))
            fchrMaker = Replace(fchrMaker, "'", "''")

            ' fchrStoreText is optional. When the node is missing, CostStoreText keeps its unset
            ' value.
            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrStoreText")
            If Not XmlNewChildNode Is Nothing Then
                CostStoreText = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))
                CostStoreText = Replace(CostStoreText, "'", "''")
            End If


            XmlNewChildNode = XmlDoc.selectSingleNode("Row/fchrLeagueStoreCostID")
            objXMLDoc_range = CopyStoreText.Replace("'", "''")
            If Not XmlNewChildNode Is Nothing Then
                fchrLeagueStoreCostID = IIf(IsDBNull(XmlNewChildNode.getAttribute("Value")), "", XmlNewChildNode.getAttribute("Value"))
                fchrLeagueStoreCostID = Replace(fchrLeagueStoreCostID, "'", "''")
            End If

            ' A non-empty fchrLeagueStoreCostID means the header already exists, so its fields are
            ' updated and fdtmLastModifyTime is reset to the server time.
            If Not fchrLeagueStoreCostID Is Nothing And fchrLeagueStoreCostID <> "" Then

                sql = " update  [LeagueStoreCost] set fchrCode='" & fchrCode & "', " & vbCrLf
                sql = sql & " [fchrMaker]='" & fchrMaker & "',[fchrStoreDefineIDs]='" & objXMLDoc_range & "' ,[fchrStoreText]='" & CostStoreText & "',[fchrMemo]='" & fchrMemo & "',[fdtmLastModifyTime]=getdate() " & vbCrLf
                sql = sql & "  ,[fchrAccountID]='" & fchrAccountID & "' where fchrLeagueStoreCostID='" & fchrLeagueStoreCostID & "'" & vbCrLf
                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)
            End If


            ' With no ID node or an empty ID, a new GUID becomes the key and a new header is
            ' inserted, cast to uniqueidentifier. This key is then used by every child insert
            ' below.
            If (XmlNewChildNode Is Nothing Or fchrLeagueStoreCostID Is Nothing) Or fchrLeagueStoreCostID = "" Then
                myguid = System.Guid.NewGuid()
                fchrLeagueStoreCostID = myguid.ToString()
                sql = " INSERT INTO [dbo].[LeagueStoreCost]([fchrLeagueStoreCostID],[fchrCode],[fchrMaker],[fchrStoreDefineIDs] ,[fchrStoreText],[fchrMemo],[fdtmLastModifyTime] ,[fchrAccountID] ,[fchrTimeStamp])" & vbCrLf

                sql = sql & "VALUES (" & "CAST('" & fchrLeagueStoreCostID & "'  as uniqueidentifier)" & ",'" & fchrCode & "','" & fchrMaker & "','" & objXMLDoc_range & "','" & CostStoreText & "','" & fchrMemo & "',getdate(),'" & fchrAccountID & "',getdate())" & vbCrLf

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)

            End If


            ' The three child tables are cleared in one batch before they are rebuilt. A save
            ' therefore replaces all child rows of the record instead of merging them.
            sql = "delete from  LeagueStoreCostCondition  where fchrLeagueStoreCostID='" & fchrLeagueStoreCostID & "'" & vbCrLf
            sql = sql & "  delete from  LeagueStoreCostDetail   where fchrLeagueStoreCostID='" & fchrLeagueStoreCostID & "'" & vbCrLf
            sql = sql & "  delete from  LeagueStoreCostApply   where fchrLeagueStoreCostID='" & fchrLeagueStoreCostID & "'" & vbCrLf


            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)


            ' The store list is expected to be wrapped: its first and last characters are dropped,
            ' then each comma-separated item loses its own first and last character. Example:
            ' "('g1','g2')" becomes "'g1','g2'", and the items become g1 and g2. Each item gets
            ' one LeagueStoreCostApply row.
            If Not CopyStoreText = "" Then
                '有没有子表数据
                CopyStoreText = CopyStoreText.Substring(1, CopyStoreText.Length - 2)
                If CopyStoreText.Contains(",") Then
                    AryStoreDefineIDs = CopyStoreText.Split(",")
                    li_count1 = AryStoreDefineIDs.Length
                    For li_row1 = CType(0, Short) To CType(CType(AryStoreDefineIDs.Length - 1, Integer), Short)
                        ls_item = AryStoreDefineIDs(li_row1).Substring(1, AryStoreDefineIDs(li_row1).Length - 2).Replace("'", "''")

                        sql = " INSERT INTO [dbo].[LeagueStoreCostApply]([fchrLeagueStoreCostID],[fchrStoreDefineID],[fdtmLastModifyTime] ,[fchrAccountID] ,[fchrTimeStamp])" & vbCrLf
                        sql = sql & "VALUES (" & "CAST('" & fchrLeagueStoreCostID & "'  as uniqueidentifier)" & ",CAST('" & ls_item & "'  as uniqueidentifier),getdate(),'" & fchrAccountID & "',getdate())" & vbCrLf
                        UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)
                    Next
                    On Error GoTo err_handle

                End If
                ' CopyStoreText is not changed by the branch above, so exactly one of the two
                ' branches runs. A single item here is unwrapped the same way.
                If Not CopyStoreText.Contains(",") Then
                    ls_item = CopyStoreText.Substring(1, CopyStoreText.Length - 2).Replace("'", "''")

                    sql = " INSERT INTO [dbo].[LeagueStoreCostApply]([fchrLeagueStoreCostID],[fchrStoreDefineID],[fdtmLastModifyTime] ,[fchrAccountID] ,[fchrTimeStamp])" & vbCrLf
                    sql = sql & "VALUES (" & "CAST('" & fchrLeagueStoreCostID & "'  as uniqueidentifier)" & ",CAST('" & ls_item & "'  as uniqueidentifier),getdate(),'" & fchrAccountID & "',getdate())" & vbCrLf
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)

                    On Error GoTo err_handle
                End If

            End If
            ' The detail rows in Data/Data are reloaded and walked in document order. Each row can
            ' produce one condition row, one detail row, or both.
            XmlChildNode = objXMLDoc.selectSingleNode("Data/Data")
            If Not XmlChildNode Is Nothing Then
                XmlDoc.loadXML(XmlChildNode.xml)
            End If

            li_count = XmlDoc.childNodes.item(0).childNodes.length

            For li_row = CType(0, Short) To CType(CType(CType(li_count, Integer) - 1, Integer), Short)
                '取结构字段
                sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fchrItemSQL")


                str = XmlDoc.childNodes.item(0).childNodes.item(li_row).attributes.getNamedItem("RowState")
                strresult = ""
                If Not str Is Nothing Then
                    strresult = str.text
                End If
                ' Rows with RowState "2" are skipped entirely, so they produce neither a condition
                ' row nor a detail row.
                If Not strresult = "2" Then

                    If Not sql Is Nothing Then
                        fchrItemSQL = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                        ' A condition row is written only when the row carries a non-empty
                        ' fchrItemSQL.
                        If fchrItemSQL <> "" Then
                            ' The text sequences "&gt" and "&lt" are turned back into the
                            ' comparison operators ">" and "<" before the text is stored.
                            fchrItemSQL = fchrItemSQL.Replace("&gt", ">")
                            fchrItemSQL = fchrItemSQL.Replace("&lt", "<")
                            fchrItemSQL = fchrItemSQL.Replace("'", "''")
                            ' The value of fchrItemRangeSQL is kept in the variable
                            ' fchrLeagueStoreCostDetailID and gets the same operator restoring and
                            ' quote doubling.
                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fchrItemRangeSQL")
                            fchrLeagueStoreCostDetailID = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))

                            fchrLeagueStoreCostDetailID = fchrLeagueStoreCostDetailID.Replace("&gt", ">")
                            fchrLeagueStoreCostDetailID = fchrLeagueStoreCostDetailID.Replace("&lt", "<")
                            fchrLeagueStoreCostDetailID = fchrLeagueStoreCostDetailID.Replace("'", "''")
                            ' The second stored form of the range text reads flotPrice wherever
                            ' the first form reads flotQuotePrice.
                            fchrItemRangeSQL4Back = fchrLeagueStoreCostDetailID.Replace("flotQuotePrice", "flotPrice")

                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fchrItemRangeSQLText")
                            fchrItemRangeSQLText = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                            fchrItemRangeSQLText = Replace(fchrItemRangeSQLText, "'", "''")

                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fintRound")
                            If Not sql Is Nothing Then
                                fintRound = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                                fintRound = Replace(fintRound, "'", "''")
                            Else
                                ' When the fintRound node is missing, 8 is used. A present but
                                ' empty value is stored as an empty literal.
                                fintRound = "8"
                            End If
                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fdecDiscountRate")
                            ' Each optional amount ends up either as the SQL keyword null or as a
                            ' decimal(28,6) cast. Thousands separators are removed first, so
                            ' "1,234.5" becomes CAST('1234.5' as decimal(28,6)).
                            fdecdiscountrate = "null"
                            If Not sql Is Nothing Then
                                fdecdiscountrate = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                                If fdecdiscountrate <> "" Then
                                    fdecdiscountrate = fdecdiscountrate.Replace(",", "").Replace("'", "''")
                                    fdecdiscountrate = " CAST('" & fdecdiscountrate & "' as decimal(28,6))"
                                Else
                                    fdecdiscountrate = "null"
                                End If
                            End If

                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fchrMemo")
                            fchrMemo = ""
                            If Not sql Is Nothing Then
                                fchrMemo = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                                fchrMemo = Replace(fchrMemo, "'", "''")

                            End If

                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("flotDiscountMoney")
                            flotDiscountMoney = "null"
                            If Not sql Is Nothing Then
                                flotDiscountMoney = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                                If flotDiscountMoney <> "" Then
                                    flotDiscountMoney = flotDiscountMoney.Replace(",", "").Replace("'", "''")
                                    flotDiscountMoney = " CAST('" & flotDiscountMoney & "' as decimal(28,6))"
                                Else

                                    flotDiscountMoney = "null"
                                End If
                            End If

                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("flotCostPrice")
                            flotCostPrice = "null"
                            If Not sql Is Nothing Then
                                flotCostPrice = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))
                                If flotCostPrice <> "" Then
                                    flotCostPrice = flotCostPrice.Replace(",", "").Replace("'", "''")

                                    flotCostPrice = " CAST('" & flotCostPrice & "' as decimal(28,6))"
                                Else

                                    flotCostPrice = "null"
                                End If
                            End If


                            ' At least one of discount rate, discount money and cost price must be
                            ' given. The row number in the message is the row's position in the
                            ' XML, counting deleted rows. Jumping to err_handle aborts the
                            ' transaction, so the header and the earlier deletes are rolled back
                            ' too.
                            If fdecdiscountrate = "null" And flotCostPrice = "null" And flotDiscountMoney = "null" Then
                                '如果同时为空，产生错误：


                                strErr = "第" & li_row + 1 & "行:折扣率% ,折扣额 ,成本价 不能同时为空！"
                                GoTo err_handle
                            End If


                            ' The condition row stores the range text in two forms, the text
                            ' description and the item SQL, all against the header key.
                            sql = " INSERT INTO [dbo].[LeagueStoreCostCondition]([fchrLeagueStoreCostID],[fchrItemRangeSQL],[fchrItemRangeSQL4Back]" & vbCrLf
                            sql = sql & ",[fchrItemRangeSQLText],[fchrItemSQL] ,[fdecDiscountRate],[flotDiscountMoney],[fintRound],[flotCostPrice]" & vbCrLf
                            sql = sql & ",[fchrMemo] ,[fdtmLastModifyTime],[fchrAccountID],[fchrTimeStamp])  VALUES(" & vbCrLf
                            sql = sql & "CAST('" & fchrLeagueStoreCostID & "'  as uniqueidentifier) , '" & fchrLeagueStoreCostDetailID & "','" & fchrItemRangeSQL4Back & "','" & fchrItemRangeSQLText & "','" & fchrItemSQL & vbCrLf
                            sql = sql & "'," & fdecdiscountrate & "," & flotDiscountMoney & ",'" & fintRound & "'," & flotCostPrice & "," & vbCrLf


                            sql = sql & "'" & fchrMemo & "',getdate(),'" & fchrAccountID & "',getdate())" & vbCrLf

                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)
                        End If
                    End If

                    ' The detail insert does not depend on the condition branch. It runs for any
                    ' row that is not deleted and has a non-empty fchrItemID.
                    sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fchrItemID")

                    If Not sql Is Nothing Then
                        fchrItemID = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))

                        If Not fchrItemID = "" Then
                            fchrItemID = fchrItemID.Replace("'", "''")
                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("flotCostPrice1")
                            ' Here a missing or empty value defaults to 0 rather than null,
                            ' because both columns are always written through a decimal cast.
                            flotCostPrice1 = "0"
                            If Not sql Is Nothing Then
                                flotCostPrice1 = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))

                                flotCostPrice1 = flotCostPrice1.Replace(",", "").Replace("'", "''")
                                If flotCostPrice1 = "" Then
                                    flotCostPrice1 = "0"
                                End If
                            End If
                            sql = XmlDoc.childNodes.item(0).childNodes.item(CType(li_row, Integer)).selectSingleNode("fdecdiscountrate1")

                            fdecdiscountrate1 = "0"

                            If Not sql Is Nothing Then
                                fdecdiscountrate1 = IIf(IsDBNull(sql.getAttribute("Value")), "", sql.getAttribute("Value"))

                                fdecdiscountrate1 = fdecdiscountrate1.Replace(",", "").Replace("'", "''")
                                If fdecdiscountrate1 = "" Then
                                    fdecdiscountrate1 = "0"
                                End If
                            End If

                            ' Unlike the header, which stores fchrAccountID as plain text, the
                            ' detail row casts it and the item ID to uniqueidentifier. A value
                            ' that is not a GUID raises an error and leads to abort.
                            sql = " INSERT INTO [LeagueStoreCostDetail]([fchrLeagueStoreCostID],[fdecdiscountrate] ,[flotCostPrice] ,[fchrItemID]" & vbCrLf
                            sql = sql & ",[fchrAccountID] ,[fchrTimeStamp]) VALUES (" & "CAST('" & fchrLeagueStoreCostID & "'  as uniqueidentifier) " & ", CAST('" & fdecdiscountrate1 & "' as decimal(28,6))" & ",CAST('" & flotCostPrice1 & "' as decimal(28,6))" & vbCrLf
                            sql = sql & ",CAST('" & fchrItemID & "'  as uniqueidentifier)" & ",CAST('" & fchrAccountID & "'  as uniqueidentifier),getdate())" & vbCrLf
                            UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, sql)

                        End If


                    End If
                End If

            Next

            '清理初始化
            SetComplete()
            ' Leaving here keeps the success path from falling into err_handle after the
            ' transaction has been voted complete.
            Exit Function
        End If


' This handler is reached either by an explicit GoTo with strErr set, or by a runtime error with
' strErr still blank. Err.Description is used only in the second case.
err_handle:
        objXMLDoc = Nothing
        XmlDoc = Nothing
        objSave = Nothing
        objNodeList = Nothing
        XmlNewChildNode = Nothing
        sql = Nothing
        XmlChildNode = Nothing
        If Trim(strErr) = "" Then
            ErrDesc = Err.Description
        Else
            ErrDesc = strErr
        End If

        ' The error is raised with this class's source name, and then the transaction is voted for
        ' rollback, so no header or child write from this call survives.
        UDRP_Helpers.RaiseError(myUnhandledError, "SaveLeagueCost Function")
        SetAbort()

    End Function

    ''' <summary>
    ''' Builds the next header code as "CB", then today's date as yyyyMMdd, then a four-digit
    ''' sequence. The sequence is the last four characters of today's highest existing code plus
    ''' one. On any error it returns "" and puts the message in ErrDesc, which SaveLeagueCost
    ''' receives through strErr.
    ''' </summary>
    Public Function GetfchrCodeNO(ByVal Cnn As SqlConnection, ByRef ErrDesc As Object) As Object

        '处理过程

        On Error GoTo err_handle

        Dim loXMLDoc As New DOMDocument
        Dim lo_datatable As DataTable
        Dim li_year As Short, li_commcode As Short


        Dim lsYear As String, lsMonth As String, lsFchrBomCodeNo As String
        Dim sql As String, ls_foot As String
        Dim loDate As DateTime = DateTime.Now

        ' Despite the variable's name, lsYear holds the full date in yyyyMMdd form.
        lsYear = loDate.ToString("yyyyMMdd")

        ' The date sits in the 8 characters before the last 4 of the code, so only codes from
        ' today match. NOLOCK lets the read see rows that are not yet committed. Sorting by
        ' fchrCode descending puts the highest sequence first.
        sql = "SELECT TOP 1 fchrCode FROM LeagueStoreCost WITH (NOLOCK) WHERE LEFT(RIGHT(fchrCode, 12),8)='" & lsYear & "' ORDER BY fchrCode DESC"
        lo_datatable = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(Cnn, sql)

        ' With no code yet today, or a null code, the count starts from 0, so the first code of
        ' the day ends in 0001.
        If lo_datatable.Rows.Count = 0 Then
            li_commcode = 0
        Else

            If IsDBNull(lo_datatable.Rows(0)("fchrCode")) Then
                li_commcode = 0
            Else
                ls_foot = lo_datatable.Rows(0)("fchrCode").ToString()
                ls_foot = Right(ls_foot, 4)

                ' The last four characters must be numeric; otherwise the conversion fails and the
                ' handler returns "". Example: a tail of "0007" gives 7, and the new code ends in
                ' "0008".
                li_commcode = CType(ls_foot, Short)
            End If

        End If

        li_year = CType(li_commcode + 1, Short)

        lsMonth = CType(li_year, String)
        ' PadLeft only widens the value. After "9999" the next value is 10000, which stays five
        ' digits, and the Short type holds it without overflow.
        lsMonth = lsMonth.PadLeft(4, "0")
        lsFchrBomCodeNo = "CB" & lsYear & lsMonth

        GetfchrCodeNO = lsFchrBomCodeNo
        lo_datatable = Nothing
        Exit Function

err_handle:
        lo_datatable = Nothing

        ErrDesc = Err.Description
        Return ""

    End Function
    ''' <summary>
    ''' Votes to roll back the COM+ transaction, and only when the call is running inside one.
    ''' </summary>
    Private Sub SetAbort()
        '----- roll back the transaction if a failure occurs

        If ContextUtil.IsInTransaction Then
            ContextUtil.SetAbort()
        End If

    End Sub

    ''' <summary>
    ''' Votes to commit the COM+ transaction, and only when the call is running inside one.
    ''' </summary>
    Private Sub SetComplete()
        '----- commit the transaction

        If ContextUtil.IsInTransaction Then
            ContextUtil.SetComplete()
        End If

    End Sub
End Class
