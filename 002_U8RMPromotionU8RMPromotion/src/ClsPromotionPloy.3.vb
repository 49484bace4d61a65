' Both public functions look up a promotion plan by the PPID attribute of an XML request and
' return its data through outXmlData. Each opens a connection with GetConn and resolves the
' organization with GetOrgID from UserInfo. It then parses the request and hands the connection,
' organization and PPID to an info helper. On success it closes the connection and calls
' SetComplete. Every failure jumps to the Undo label, which closes the connection, fills ErrDesc,
' writes a Ret error element and calls SetAbort.
Option Strict Off
Option Explicit On

Imports ADODB
Imports MSXML2
Imports U8DRP_Common.UDRP_IOData
Imports U8DRP_Common
Imports System.EnterpriseServices

Partial Public Class ClsPromotionPloy
    Inherits System.EnterpriseServices.ServicedComponent

    ''' <summary>
    ''' Passed to RaiseError as the source name when an unexpected runtime error reaches the cleanup
    ''' code.
    ''' </summary>
    Private Const myUnhandledError As String = "U8RM_Promotion.ClsPromotionPloy"

    '促销方案(旧)
    Public Function GetPromotionPloy(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim Cn As ADODB.Connection
        Dim str_out As String, vOrgID As Object, vPPID As String, blnRet As Boolean
        Dim XmlDoc As MSXML2.DOMDocument = New MSXML2.DOMDocument
        Dim IXmlDoc As MSXML2.IXMLDOMDocument2 = XmlDoc
        ' Any runtime error jumps to Undo with str_out still empty, which is how the cleanup code
        ' tells a system error from a validation message.
        On Error GoTo Undo

        Cn = GetConn(UserInfo, str_out)
        If Cn Is Nothing AndAlso str_out <> "" Then GoTo Undo

        vOrgID = GetOrgID(UserInfo, str_out)
        If str_out <> "" Then GoTo Undo

        ' loadXML returns False on malformed text instead of raising an error, so the syntax
        ' message is set here and control falls through to Undo.
        If Not IXmlDoc.loadXML(CType(inXmlData, String)) Then
            str_out = "XML文档语法错误！"
        Else
            ' A bare "Data" path from the document node matches only a root element named Data.
            Dim IXmlEle As MSXML2.IXMLDOMElement = IXmlDoc.selectSingleNode("Data")
            If IXmlEle Is Nothing Then
                str_out = "传入的XML数据不正确，请与系统管理员联系！"
            Else
                ' A missing PPID attribute comes back as Null, so it is rejected before Trim is
                ' applied.
                If IsDBNull(IXmlEle.getAttribute("PPID")) Then
                    str_out = "传入的XML数据不正确，请与系统管理员联系！"
                Else
                    vPPID = Trim(IXmlEle.getAttribute("PPID"))
                    If vPPID = "" Then
                        str_out = "传入的XML数据不正确，请与系统管理员联系！"
                    Else
                        ' The helper writes the plan XML into outXmlData and reports problems
                        ' through str_out, which is checked before its return value.
                        blnRet = GetPromotionPloyInfo(Cn, vOrgID, vPPID, outXmlData, str_out)
                        If str_out <> "" Then GoTo Undo

                        If blnRet Then
                            GetPromotionPloy = True
                            ErrDesc = ""
                            Cn.Close()
                            Cn = Nothing
                            SetComplete()
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If
' Reached both by GoTo and by falling through from any validation branch, so the connection is
' closed only if one was obtained.
Undo:
        If Not Cn Is Nothing Then
            Cn.Close()
            Cn = Nothing
        End If

        ' An empty message means nothing set str_out, so the error text comes from Err instead.
        If str_out = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "GetPromotionPloy Function")
        Else
            ErrDesc = Trim(str_out)
        End If

        GetPromotionPloy = False
        ' Callers get failures as a Ret element whose MSG attribute holds the same text as
        ' ErrDesc.
        outXmlData = "<Ret MSG='" & ErrDesc & "'/>"
        SetAbort()
    End Function
    '促销方案(新)
    Public Function GetNewPromotionPloy(ByVal UserInfo As String, ByVal inXmlData As Object, ByRef outXmlData As Object, ByRef ErrDesc As Object) As Boolean
        Dim Cn As ADODB.Connection
        Dim str_out As String, vOrgID As Object, vPPID As String, blnRet As Boolean
        Dim XmlDoc As MSXML2.DOMDocument = New MSXML2.DOMDocument
        Dim IXmlDoc As MSXML2.IXMLDOMDocument2 = XmlDoc
        On Error GoTo Undo

        Cn = GetConn(UserInfo, str_out)
        If Cn Is Nothing AndAlso str_out <> "" Then GoTo Undo

        vOrgID = GetOrgID(UserInfo, str_out)
        If str_out <> "" Then GoTo Undo

        If Not IXmlDoc.loadXML(CType(inXmlData, String)) Then
            str_out = "XML文档语法错误！"
        Else
            Dim IXmlEle As MSXML2.IXMLDOMElement = IXmlDoc.selectSingleNode("Data")
            If IXmlEle Is Nothing Then
                str_out = "传入的XML数据不正确，请与系统管理员联系！"
            Else
                If IsDBNull(IXmlEle.getAttribute("PPID")) Then
                    str_out = "传入的XML数据不正确，请与系统管理员联系！"
                Else
                    vPPID = Trim(IXmlEle.getAttribute("PPID"))
                    If vPPID = "" Then
                        str_out = "传入的XML数据不正确，请与系统管理员联系！"
                    Else
                        ' This is the only step that differs from GetPromotionPloy, which calls
                        ' GetPromotionPloyInfo instead.
                        blnRet = GetnewPromotionPloyInfo(Cn, vOrgID, vPPID, outXmlData, str_out)
                        If str_out <> "" Then GoTo Undo

                        If blnRet Then
                            GetNewPromotionPloy = True
                            ErrDesc = ""
                            Cn.Close()
                            Cn = Nothing
                            SetComplete()
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If
Undo:
        If Not Cn Is Nothing Then
            Cn.Close()
            Cn = Nothing
        End If

        If str_out = "" Then
            ErrDesc = "系统错误：" & Err.Description
            RaiseError(myUnhandledError, "GetPromotionPloy Function")
        Else
            ErrDesc = Trim(str_out)
        End If

        GetNewPromotionPloy = False
        outXmlData = "<Ret MSG='" & ErrDesc & "'/>"
        SetAbort()
    End Function

End Class
