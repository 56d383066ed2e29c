' The pass-through data methods: SQL text and procedures named by the caller, and the USP_ savers.
<Collection("site")>
Public Class GenericDataTests
    ''' <summary>
    ''' The q and i prefixes are declared inside the Value element, which is typed as an XML Schema
    ''' string. The service then reads the element's text as a string value.
    ''' </summary>
    Private Const XsiString = "xmlns:q=""http://www.w3.org/2001/XMLSchema"" xmlns:i=""http://www.w3.org/2001/XMLSchema-instance"" i:type=""q:string"""

    ''' <summary>A SqlParameter() argument with one parameter, as a SOAP client sends it.</summary>
    Private Shared Function OneParameter(name As String, value As String) As (String, String)
        ' The pair is (argument name, inner XML). The name and value are pasted in without
        ' escaping, so only plain text such as "@BuyerCode" and "B-17" belongs here.
        Return ("Parameters", "<SqlParameter><ParameterName>" & name & "</ParameterName><Value " & XsiString & ">" & value & "</Value></SqlParameter>")
    End Function

    ''' <summary>
    ''' Columns.Add(name) makes String columns. Each row array must give its values in the order the
    ''' columns were listed.
    ''' </summary>
    Private Shared Function Table(name As String, columns As String(), ParamArray rows As Object()()) As DataTable
        Dim t As New DataTable(name)
        For Each c In columns
            t.Columns.Add(c)
        Next
        For Each r In rows
            t.Rows.Add(r)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Each case inserts the name method &amp; service, for example "ExecuteQuery_MWovenService".
    ''' Every case therefore leaves its own recognisable row in a table that all cases share.
    ''' </summary>
    <Theory>
    <InlineData("ExportServ", "ExecuteQuery")>
    <InlineData("WovenService", "ExecuteQuery_M")>
    <InlineData("WovenService", "ReturnDatasetFromQuery")>
    Public Sub Query_methods_return_the_rows_that_the_sql_selects(service As String, method As String)
        ' IF NOT EXISTS lets every case, and every test class in the shared "site" collection,
        ' reuse one Colour table. All rows carry Id 31, so the check uses Contains rather than an
        ' exact list.
        Site.Query("CREATE TABLE IF NOT EXISTS Colour (Id INT, Name TEXT)")
        Site.Query("INSERT INTO Colour VALUES (@p0, @p1)", 31, method & service)
        Dim result = Site.Call(service, method, Site.Arg("StrQry", "SELECT Name FROM Colour WHERE Id = 31"))
        Assert.Contains(method & service, Site.Values(result, "Name"))
    End Sub

    <Fact>
    Public Sub ExecuteQueryNew_runs_its_sql_in_a_committed_transaction()
        ' ExecuteQueryNew answers the text "True". The follow-up read goes over a separate
        ' Site.Query, so it can find Monsoon only if the service's work was committed.
        Assert.Equal("True", Site.Call("WovenService", "ExecuteQueryNew", Site.Arg("StrQry", "CREATE TABLE Season9 (Name TEXT); INSERT INTO Season9 VALUES ('Monsoon')")).Value)
        Assert.Equal("Monsoon", CStr(Site.Query("SELECT Name FROM Season9").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ChkRecords_tells_whether_the_query_finds_rows()
        Site.Query("CREATE TABLE IF NOT EXISTS Lot (LotNo INT)")
        Site.Query("INSERT INTO Lot VALUES (8)")
        ' ChkRecords answers lowercase "true"/"false", unlike ExecuteQueryNew's "True". This test
        ' inserts no row with LotNo 9, so the second query is expected to find nothing.
        Assert.Equal("true", Site.Call("WovenService", "ChkRecords", Site.Arg("StrQry", "SELECT * FROM Lot WHERE LotNo = 8")).Value)
        Assert.Equal("false", Site.Call("WovenService", "ChkRecords", Site.Arg("StrQry", "SELECT * FROM Lot WHERE LotNo = 9")).Value)
    End Sub

    <Fact>
    Public Sub RemoteQuery_runs_on_the_connection_the_caller_names()
        ' The site's own connection string is reused. With UseWeb "false" the method is given the
        ' connection text ending in "Initial Catalog=" and the database name as separate
        ' arguments.
        Dim connection = Site.Setting("ConnectionString")
        Dim result = Site.Call("WovenService", "RemoteQuery", Site.Arg("StrQry", "SELECT 'remote' AS Answer"), Site.Arg("UseWeb", "false"),
                               Site.Arg("Connection", connection & ";Initial Catalog="), Site.Arg("DataBase", "Woven"))
        Assert.Equal({"remote"}, Site.Values(result, "Answer"))
    End Sub

    <Theory>
    <InlineData("WovenService", "FillDatasetFromProcedure")>
    <InlineData("ExportServ", "FillDatasetFromProcedure")>
    <InlineData("WovenService", "ReturnDatasetFromProcedure")>
    Public Sub Procedure_methods_call_the_named_procedure_without_parameters(service As String, method As String)
        ' The procedure name carries the service and method, for example
        ' "rStyleRetWovenServiceFillDatasetFromProcedure". Assert.Single then counts only this
        ' case's call, even though journalled calls pile up across tests.
        Dim result = Site.Call(service, method, Site.Arg("ProcedureName", "rStyleRet" & service & method))
        Assert.Single(Site.CallsOf("rStyleRet" & service & method))
        Assert.DoesNotContain("Error", result.ToString())
    End Sub

    <Fact>
    Public Sub Procedure_methods_pass_a_parameter_array_on_to_the_procedure()
        ' OneParameter sends a one-element SqlParameter array. LastCall shows what value reached
        ' @BuyerCode, and the result's BuyerCode column holds the same text because the
        ' procedure's answer echoes its input.
        Dim result = Site.Call("WovenService", "FillDatasetFromProcedure", Site.Arg("ProcedureName", "rBuyerRet"), OneParameter("@BuyerCode", "B-17"))
        Assert.Equal("B-17", Site.LastCall("rBuyerRet")("@BuyerCode"))
        Assert.Equal({"B-17"}, Site.Values(result, "BuyerCode"))
        Site.Call("WovenService", "ReturnDatasetFromProcedure", Site.Arg("ProcedureName", "rBuyerList"), OneParameter("@BuyerCode", "B-18"))
        Assert.Equal("B-18", Site.LastCall("rBuyerList")("@BuyerCode"))
        ' ExecuteProcedure answers an empty string when the procedure runs. B-17, B-18 and B-19
        ' each go to a different procedure, so each LastCall check can match only its own call.
        Assert.Equal("", Site.Call("WovenService", "ExecuteProcedure", Site.Arg("ProcedureName", "rBuyerDel"), OneParameter("@BuyerCode", "B-19")).Value)
        Assert.Equal("B-19", Site.LastCall("rBuyerDel")("@BuyerCode"))
    End Sub

    <Fact>
    Public Sub Execute_methods_run_procedures_and_sql_without_parameters()
        ' These methods are called by the names they are exposed under ("Ecec..."). An empty Value
        ' means no error, and the SQL argument here is named "Query" rather than "StrQry".
        Assert.Equal("", Site.Call("WovenService", "EcecuteProcedure", Site.Arg("ProcedureName", "rStockRefresh")).Value)
        Assert.Single(Site.CallsOf("rStockRefresh"))
        Assert.Equal("", Site.Call("WovenService", "EcecuteQuery", Site.Arg("Query", "CREATE TABLE Gauge (G INT); INSERT INTO Gauge VALUES (12)")).Value)
        Assert.Equal(12L, CLng(Site.Query("SELECT G FROM Gauge").Rows(0)(0)))
        Dim result = Site.Call("WovenService", "FillDatasetFromQuery", Site.Arg("Query", "SELECT G FROM Gauge"))
        Assert.Equal({"12"}, Site.Values(result, "G"))
    End Sub

    <Fact>
    Public Sub Rejected_sql_comes_back_as_the_methods_error_text_or_table()
        ' Failures come back inside the answer rather than as SOAP faults. EcecuteQuery returns
        ' the error text as its Value, while FillDatasetFromQuery and RemoteQuery return one row
        ' with a Message column, which Single() requires.
        Assert.Contains("NoSuchTable", Site.Call("WovenService", "EcecuteQuery", Site.Arg("Query", "DELETE FROM NoSuchTable")).Value)
        Assert.Contains("NoSuchTable", Site.Values(Site.Call("WovenService", "FillDatasetFromQuery", Site.Arg("Query", "SELECT * FROM NoSuchTable")), "Message").Single())
        ' With UseWeb "true" and empty Connection and DataBase, the rejected SQL is still reported
        ' as a Message row naming the table.
        Assert.Contains("NoSuchTable", Site.Values(Site.Call("WovenService", "RemoteQuery", Site.Arg("StrQry", "SELECT * FROM NoSuchTable"),
                                                        Site.Arg("UseWeb", "true"), Site.Arg("Connection", ""), Site.Arg("DataBase", "")), "Message").Single())
    End Sub

    <Fact>
    Public Sub FillDatasetFromProcedureForTAStatusLogin_sends_the_user_and_status()
        ' The integer 14 reaches the procedure's @UserID as the text "14". StrStatus comes back in
        ' the result's Status column.
        Dim result = Site.Call("WovenService", "FillDatasetFromProcedureForTAStatusLogin", Site.Arg("StrProcName", "vTAStatusLogin"), Site.Arg("IntUserId", 14), Site.Arg("StrStatus", "Open"))
        Assert.Equal("14", Site.LastCall("vTAStatusLogin")("@UserID"))
        Assert.Equal({"Open"}, Site.Values(result, "Status"))
    End Sub

    <Fact>
    Public Sub Common_Columns_Update_calls_the_procedure_with_the_named_parameters()
        ' The parameter names are supplied by the caller: Update_ID goes to the parameter named by
        ' Parameter_Name1, and Update_Type to the one named by Parameter_Name2. So 71 and 1 arrive
        ' as @Po_Id "71" and @IntOptype "1".
        Site.Call("WovenService", "Common_Columns_Update", Site.Arg("ProcedureName", "USP_Update_Ordered_FabSpec"), Site.Arg("Parameter_Name1", "@Po_Id"),
                  Site.Arg("Parameter_Name2", "@IntOptype"), Site.Arg("Update_ID", 71), Site.Arg("Update_Type", 1))
        Dim sent = Site.LastCall("USP_Update_Ordered_FabSpec")
        Assert.Equal({"71", "1"}, {sent("@Po_Id"), sent("@IntOptype")})
    End Sub

    <Fact>
    Public Sub MasterSave_sends_the_document_to_the_named_procedure()
        ' The data set is posted whole, and the currency row must arrive inside the @GetDoc XML
        ' the procedure receives.
        Dim ds As New DataSet("Doc")
        ds.Tables.Add(Table("tblCurrencyMst", {"CurrId", "Currency"}, New Object() {"0", "INR"}))
        Assert.Equal("", Site.Call("WovenService", "MasterSave", Site.Arg("ProcName", "USP_tblCurrencyMst"), Site.DataSetArg("GetDocXMll", ds),
                                   Site.Arg("AutoGenrateId", 0), Site.Arg("OpType", "New")).Value)
        Dim sent = Site.LastCall("USP_tblCurrencyMst")
        Assert.Contains("<Currency>INR</Currency>", sent("@GetDoc"))
        Assert.Equal("New", sent("@OpType"))
    End Sub

    <Theory>
    <InlineData("HeaderAndDetail_Save", "tblKnitHdr", "tblKnitDtl")>
    <InlineData("BasicTrimTemplate_HeaderAndDetail_Save", "tblTrimTemplateHdr", "tblTrimTemplateDtl")>
    Public Sub Header_and_detail_savers_number_the_header_and_carry_its_number_into_the_details(method As String, header As String, detail As String)
        ' The header row and both detail rows start with DocId "0". The method sends the header to
        ' USP_<header> with @AutoGenrateId "0" and returns the number that step produced. That
        ' number must then appear in the DocId of both detail rows sent to USP_<detail>, and be
        ' passed as that call's @AutoGenrateId.
        Dim ds As New DataSet("Doc")
        ds.Tables.Add(Table(header, {"DocId", "Remarks"}, New Object() {"0", "first"}))
        ds.Tables.Add(Table(detail, {"DocId", "Qty"}, New Object() {"0", "4"}, New Object() {"0", "6"}))
        Dim number = Site.Call("WovenService", method, Site.DataSetArg("GetDS", ds), Site.Arg("MaxIDColName", "DocId"), Site.Arg("OpType", "Edit")).Value
        Assert.Equal(Site.LastCall("USP_" & header)("@AutoGenrateId"), "0")
        Dim detailCall = Site.LastCall("USP_" & detail)
        Assert.Equal(number, detailCall("@AutoGenrateId"))
        Assert.Equal(2, XDocument.Parse(detailCall("@GetDoc")).Descendants(detail).Count(Function(r) r.Element("DocId").Value = number))
        ' The OpType posted is "Edit". HeaderAndDetail_Save is expected to send "New" for the
        ' details, while BasicTrimTemplate_HeaderAndDetail_Save passes "Edit" through.
        Assert.Equal(If(method = "HeaderAndDetail_Save", "New", "Edit"), detailCall("@OpType"))
    End Sub

    <Fact>
    Public Sub Trims_HeaderAndDetail_Save_numbers_the_purchase_and_updates_the_ordered_trims()
        Dim ds As New DataSet("Doc")
        ds.Tables.Add(Table("tblTrimPurchaseHdr", {"Trim_Po_Id", "Terms_Template_Id", "DocAttachId", "Remarks"}, New Object() {"0", "0", "0", "po"}))
        ds.Tables.Add(Table("tblTrimPurchaseDtl", {"Trim_Po_Id", "TrimId"}, New Object() {"0", "55"}))
        ' The returned purchase number must reach both the detail save and the follow-up
        ' USP_Update_Ordered_TrimSpec call. The follow-up also gets @IntOptype "1".
        Dim number = Site.Call("WovenService", "Trims_HeaderAndDetail_Save", Site.DataSetArg("GetDS", ds), Site.Arg("OpType", "New")).Value
        Assert.Equal(number, Site.LastCall("USP_tblTrimPurchaseDtl")("@AutoGenrateId"))
        Dim update = Site.LastCall("USP_Update_Ordered_TrimSpec")
        Assert.Equal({number, "1"}, {update("@Trim_Po_Id"), update("@IntOptype")})
    End Sub

    <Fact>
    Public Sub TestMethod_answers_its_fixed_text()
        ' The posted season row only fills the xmlDoc argument; the answer checked is the method's
        ' fixed sentence.
        Assert.Equal("sam is a good boy", Site.Call("WovenService", "TestMethod", Site.Doc("xmlDoc", Site.Row("tblSeasonMst", "Season", "x"))).Value)
    End Sub
End Class
