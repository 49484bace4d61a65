' Tests drive the two promotion components through their XML entry points against a live SQL
' Server back-office database, and check the results in the returned XML and by querying the
' tables directly. Each test instance makes its own account GUID and its own code, so rows from
' one test never meet another's. Dispose removes that account's rows from both tables. Execute and
' Scalar open a fresh connection on each call and bind the account to @account.
Imports System.Data.SqlClient
Imports System.Xml
Imports U8RM_Promotion.U8RM_Promotion
Imports Xunit

''' <summary>
''' The promotion component's saves and loads as the back-office screens call them: the login XML
''' (its OrgID the account) and the form XML, on the back-office database of the login.
''' </summary>
Public Class PromotionTests
    Implements IDisposable

    Const BackOffice As String = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1"
    ' The promotion bundle form's template (21_Promotion.sql).
    Const PromotionTemplate As String = "8b3e5a1c-2f47-4d6e-9c1a-5e7d3b2a9f10"

    ''' <summary>
    ''' xUnit builds a new instance for every fact, so each test writes under, and cleans up, its
    ''' own account.
    ''' </summary>
    Private ReadOnly account As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' "U" plus the first 10 hex digits of a GUID gives an 11-character code, so the duplicate-code
    ''' check only trips on a test's own second save.
    ''' </summary>
    Private ReadOnly code As String = "U" & Guid.NewGuid().ToString("N").Substring(0, 10)

    Private ReadOnly Property UserInfo() As String
        Get
            ' Only OrgID varies between tests, and it chooses the account the components read and
            ' write under.
            Return "<u OrgID='" & account & "' uid='admin' name='admin'/>"
        End Get
    End Property

    ''' <summary>
    ''' Runs after every fact, including failed ones, and deletes only rows of this instance's
    ''' account.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Execute("DELETE FROM PromotionUnit WHERE fchrAccountID=@account", account)
        Execute("DELETE FROM Promotion WHERE fchrAccountID=@account", account)
    End Sub

    Private Shared Sub Execute(ByVal sql As String, ByVal accountID As String)
        Using conn As New SqlConnection(BackOffice), cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@account", accountID)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row; a COUNT(*) query always returns one
    ''' row, even when nothing matches.
    ''' </summary>
    Private Shared Function Scalar(ByVal sql As String, ByVal accountID As String) As Object
        Using conn As New SqlConnection(BackOffice), cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@account", accountID)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The ID and account fields are left empty for the component to fill in; only the mode is
    ''' varied, so validation can be tested.
    ''' </summary>
    Private Function UnitForm(ByVal mode As String) As String
        Return "<Data><Head><Row><fchrPromotionUnitID Value=''/><fchrAccountID Value=''/>" &
            "<fchrPromotionUnitCode Value='" & code & "'/><fchrPromotionUnitName Value='Half price'/>" &
            "<ftinPromotionUnitMode Value='" & mode & "'/><fchrMemo Value=''/><fchrTimeStamp Value=''/>" &
            "<fdtmLastModifyTime Value=''/></Row></Head></Data>"
    End Function

    ' A promotion method is saved, then found again by its code.
    <Fact>
    Public Sub PromotionUnitIsSavedAndLoadedByItsCode()
        Dim component As New ClsPromotionPloy()
        Dim outXml As Object = "", errDesc As Object = ""
        ' On success outXml comes back as the saved form with the new ID filled in, and errDesc
        ' serves as the failure message.
        Assert.True(component.SavePromotionUnit(UserInfo, UnitForm("2"), outXml, errDesc), CStr(errDesc))
        Dim saved As New XmlDocument()
        saved.LoadXml(CStr(outXml))
        Dim id As String = saved.SelectSingleNode("Data/Head/Row/fchrPromotionUnitID").Attributes("Value").Value
        Assert.NotEqual("", id)

        Dim found As Object = ""
        ' The lookup returns the unit's fields as attributes on the root element, not as Value
        ' attributes.
        Assert.True(component.GetPromotionUnitByKey(UserInfo, "<Data KeyWord='" & code & "'/>", found, errDesc), CStr(errDesc))
        Dim unit As New XmlDocument()
        unit.LoadXml(CStr(found))
        Assert.Equal(id, unit.DocumentElement.GetAttribute("fchrPromotionUnitID"))
        Assert.Equal("Half price", unit.DocumentElement.GetAttribute("fchrPromotionUnitName"))
        Assert.Equal("2", unit.DocumentElement.GetAttribute("fchrPromotionUnitMode"))
    End Sub

    <Fact>
    Public Sub PromotionUnitNeedsAKnownMode()
        Dim outXml As Object = "", errDesc As Object = ""
        ' Mode 9 must be rejected, and the count query confirms that no row was written.
        Assert.False(New ClsPromotionPloy().SavePromotionUnit(UserInfo, UnitForm("9"), outXml, errDesc))
        Assert.Equal("请选择 优惠方式！", errDesc)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PromotionUnit WHERE fchrAccountID=@account", account)))
    End Sub

    ''' <summary>
    ''' MainID selects the form template whose save routine handles the bundle.
    ''' </summary>
    Private Function BundleForm(ByVal name As String) As String
        Return "<Data MainID='" & PromotionTemplate & "'><Head><Row><fchrPromotionID Value=''/><fchrAccountID Value=''/>" &
            "<fnarPromotionCode Value='" & code & "'/><fnarPromotionName Value='" & name & "'/><ftinType Value='0'/>" &
            "<flotPrice Value='18.8'/><btnAddTime Value=''/></Row></Head></Data>"
    End Function

    ' A promotion bundle goes through the form template's save; its code may be used only once.
    <Fact>
    Public Sub PromotionBundleIsSavedOnceUnderItsCode()
        Dim component As New ClsPromotion()
        Dim outXml As Object = "", errDesc As Object = ""
        ' SavePromotion's return value is not checked here; an empty errDesc is the success
        ' signal.
        component.SavePromotion(UserInfo, BundleForm("Bundle"), outXml, errDesc)
        Assert.Equal("", errDesc)
        Dim saved As New XmlDocument()
        saved.LoadXml(CStr(outXml))
        Assert.NotEqual("", saved.SelectSingleNode("Data/Head/Row/fchrPromotionID").Attributes("Value").Value)
        Assert.Equal(18.8D, CDec(Scalar("SELECT flotPrice FROM Promotion WHERE fchrAccountID=@account", account)))

        ' The same code with a different name must be refused, which leaves exactly one row for
        ' the account.
        component.SavePromotion(UserInfo, BundleForm("Other name"), outXml, errDesc)
        Assert.Equal("促销组合编码重复，请重新输入！", errDesc)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM Promotion WHERE fchrAccountID=@account", account)))
    End Sub
End Class
