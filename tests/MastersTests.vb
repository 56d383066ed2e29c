' Jobs of the masters area (season, stylish, buyer, company, UOM, parameters ... and the Rep...Mst look-ups),
' run over SOAP on the started site as users run them, checked on what came back and on what reached the stand-in.

''' <summary>A master job of the usual shape: save a posted row, read it back, delete it; each step optional.</summary>
Public Class MasterJob
    ''' <summary>
    ''' Only ToString uses Name, so xUnit shows each theory case by its job name instead of the type
    ''' name.
    ''' </summary>
    Public Name As String
    ''' <summary>
    ''' Pairs alternates column name and value, for example {"Season", "Summer 27", "SeasonId", 11,
    ''' "OpType", "Edit"}. It builds the posted row and is also the list of parameters SaveProc must
    ''' receive. A Nothing SaveMethod skips the save step.
    ''' </summary>
    Public SaveMethod As String, Table As String, Pairs As Object(), SaveProc As String
    ''' <summary>
    ''' This defaults to an empty array so the test can Concat it onto the document argument even
    ''' when no extra argument is set.
    ''' </summary>
    Public SaveArgs As (String, String)() = {}
    ''' <summary>
    ''' Some methods take their document as "XmlDoc" or another spelling, and WithDocArg replaces
    ''' this default for them.
    ''' </summary>
    Public DocArg As String = "xmlDoc"
    Public Gets As New List(Of GetStep)
    ''' <summary>
    ''' A Nothing DelMethod skips the delete step. DelParam includes the leading "@" and names the
    ''' parameter that must receive DelId.
    ''' </summary>
    Public DelMethod As String, DelArg As String, DelId As Integer, DelProc As String, DelParam As String

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>A retrieval: the web method, its arguments (argument name, value, the procedure parameter it becomes) and the procedure.</summary>
Public Class GetStep
    Public Method As String, Proc As String
    Public Args As (Arg As String, Value As Object, Param As String)()
End Class

<Collection("site")>
Public Class MastersTests
    Private Const WS = "WovenService"

    ' ---- helpers of this file -------------------------------------------------------------------

    ''' <summary>The last journalled call of a procedure, its parameter names compared without case.</summary>
    Private Shared Function Last(proc As String) As Dictionary(Of String, String)
        ' Copying into an OrdinalIgnoreCase dictionary lets a check written as "@Detail" or
        ' "@reason" find a parameter journalled as "@detail" or "@Reason".
        Return New Dictionary(Of String, String)(Site.LastCall(proc), StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function LastTwo(proc As String) As List(Of Dictionary(Of String, String))
        Dim all = Site.CallsOf(proc)
        ' Skip(Count - 2) keeps the final two calls in journal order. With fewer than two calls
        ' the count is zero or negative, so nothing is skipped.
        Return all.Skip(all.Count - 2).ToList()
    End Function

    ''' <summary>The number the stand-in gave the last new row: it numbers the calls that send 0 for a parameter, per procedure.</summary>
    Private Shared Function Numbered(proc As String, param As String) As String
        ' Each call whose param was "0" is counted. If rTypeSave has now been called three times
        ' with @TypeId "0", this gives "3". The helper is meaningful only right after the new-row
        ' call being checked.
        Return Text(Site.CallsOf(proc).Where(Function(c) c(param) = "0").Count())
    End Function

    Private Shared Function Calls(proc As String) As Integer
        Return Site.CallsOf(proc).Count
    End Function

    Private Shared Function Text(v As Object) As String
        ' The invariant culture keeps 12.5 as "12.5" whatever the machine's culture, matching the
        ' text the procedure received. A Nothing value gives "".
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Asserts that each column of a posted row reached the procedure as the parameter of that name.</summary>
    Private Shared Sub AssertSent(proc As String, pairs As Object())
        Dim sent = Last(proc)
        ' Pairs are read two at a time (i = 0, 2, 4 ...), and each column name gets "@" prepended.
        ' {"SeasonId", 11} checks @SeasonId = "11"; OpType is checked like any other column.
        For i = 0 To pairs.Length - 2 Step 2
            Assert.Equal(Text(pairs(i + 1)), sent("@" & CStr(pairs(i))))
        Next
    End Sub

    Private Shared Function J(name As String) As MasterJob
        Return New MasterJob With {.Name = name}
    End Function

    Private Shared Function G(method As String, proc As String, ParamArray args As (String, Object, String)()) As GetStep
        Return New GetStep With {.Method = method, .Proc = proc, .Args = args}
    End Function

    ''' <summary>
    ''' Save and Del set fields on the job they are given and return it. This lets them nest as
    ''' Del(Save(J(...), ...), ...) with WithGets chained between.
    ''' </summary>
    Private Shared Function Save(j As MasterJob, method As String, table As String, proc As String, ParamArray pairs As Object()) As MasterJob
        j.SaveMethod = method : j.Table = table : j.SaveProc = proc : j.Pairs = pairs
        Return j
    End Function

    Private Shared Function Del(j As MasterJob, method As String, arg As String, id As Integer, proc As String, param As String) As MasterJob
        j.DelMethod = method : j.DelArg = arg : j.DelId = id : j.DelProc = proc : j.DelParam = param
        Return j
    End Function

    ' ---- one test a job of the usual shape -----------------------------------------------------

    Public Shared Iterator Function MasterJobs() As IEnumerable(Of Object())
        ' MemberData passes each yielded array as the theory's argument list, so every job is
        ' wrapped in a one-element array. The season job saves id 11 as an edit, runs one
        ' retrieval without arguments, then deletes id 11.
        Yield {Del(Save(J("season"), "rSeasonSave", "tblSeasonMst", "rSeasonSave", "Season", "Summer 27", "SeasonId", 11, "OpType", "Edit").
            WithGets(G("RepSeasonMst", "ARepSeasonMst")), "rSeasonDel", "intSeasonId", 11, "rSeasonDel", "@SeasonId")}
        ' The web method and the procedure it must reach can have different names (rStylishSave
        ' reaches bStylishSave), which is why SaveProc is listed separately.
        Yield {Del(Save(J("stylish"), "rStylishSave", "tblStylishMst", "bStylishSave", "StylishDesc", "Slim fit", "StylishId", 12, "OpType", "Edit"),
            "rStylishDel", "intSeasonId", 12, "bStylishDelete", "@StylishId")}
        Yield {Del(Save(J("sampletype"), "rSampleTypeSave", "tblSampleTypeMst", "rSampleTypeSave", "SampleType", "Proto", "STypeId", 13, "OpType", "Edit"),
            "rSampleTypeDel", "lngSTypeId", 13, "rSampleTypeDel", "@STypeId")}
        Yield {Del(Save(J("type"), "rTypeSave", "tblTypeMst", "rTypeSave", "ItemType", "Button", "TypeId", 14, "Type", "T", "OpType", "Edit"),
            "rTypeDel", "intTypeId", 14, "rTypeDel", "@TypeId")}
        Yield {Del(Save(J("division"), "rDivisionSave", "tblDivisionMst", "rDivisionSave", "Division", "Knits", "DivId", 15, "OpType", "Edit"),
            "rDivisionDel", "intDivId", 15, "rDivisionDel", "@DivId")}
        Yield {Del(Save(J("content"), "rContentSave", "tblContentMst", "rContentSave", "Content", "Cotton 100", "ContentId", 16, "Type", "F", "OpType", "Edit").
            WithGets(G("RepContentMst", "ARepContentMst", ("cond", "F", "@Cond"))), "rContentDel", "intContentId", 16, "rContentDel", "@ContentId")}
        ' The count save carries extra columns (CntCns, Reed, Pick). AssertSent requires every one
        ' of them to reach rCountSave.
        Yield {Del(Save(J("count"), "rCountSave", "tblCountMst", "rCountSave", "Counts", "40s", "CntCns", "40x40", "Reed", "120", "Pick", "80", "CountId", 17, "OpType", "Edit").
            WithGets(G("RepCountMst", "aRepCountMst")), "rCountDel", "intCountId", 17, "rCountDel", "@CountId")}
        Yield {Del(Save(J("country"), "rCountrySave", "tblCountryMst", "rCountrySave", "Country", "Peru", "CountryId", 18, "Curr", "PEN", "Symbol", "S/",
                        "Exchange", "22.5", "IntegerPart", "Sol", "RealPart", "Centimo", "OpType", "Edit").
            WithGets(G("RepCountryMst", "aRepCountryMst")), "rCountryDelete", "intCountryId", 18, "rCountryDelete", "@CountryId")}
        Yield {Del(Save(J("cat"), "rCatSave", "tblCatMst", "RCategoryMstSave", "CatId", 19, "CatDesc", "Trims", "OpType", "Edit"),
            "rCatDelete", "intUOMId", 19, "rCatDelete", "@CatId")}
        Yield {Del(Save(J("uom"), "rUOMSave", "tblUOMMst", "RUOMMstSave", "UOMId", 20, "UOMCode", "DZ", "UOMDesc", "Dozen", "OpType", "Edit"),
            "rUOMDelete", "intUOMId", 20, "rUOMDelete", "@UOMId")}
        Yield {Del(Save(J("uomconv"), "rUOMConvSave", "tblUOMConvertMst", "R_UOMConvertMstSave", "UOMConverterId", 21, "Base_UOMID", 20, "Target_UOMId", 3,
                        "ToConvertOpr", "*", "ToConvertValue", 12, "OpType", "Edit"),
            "rUOMConvDelete", "IntUOMConverterId", 21, "rUOMConvDelete", "@UOMConverterId")}
        Yield {Del(Save(J("color"), "bColorSave", "tblColorMst", "bColorSave", "ColorCode", "NV", "ColorId", 22, "ColorDesc", "Navy", "OpType", "Edit").
            WithGets(G("RepColorMst", "bRepColorMst")), "bColorDelete", "intColorId", 22, "rColorDelete", "@ColorId")}
        Yield {Del(Save(J("tax"), "TaxSave", "tblTaxMst", "rTaxMstSave", "TaxId", 23, "TaxPer", 12.5, "SurPer", 2, "TaxName", "VAT", "SubTaxName", "VAT-A",
                        "SubType", "S", "OpType", "Edit").
            WithGets(G("RepTaxMst", "aRepTaxMst")), "TaxMstDel", "intTaxId", 23, "rTaxMstDel", "@TaxId")}
        ' Every posted company column, through BankId and OpType, is checked as a parameter of
        ' rCompanySave. The company job also runs two retrievals: one by company id and one
        ' without arguments.
        Yield {Del(Save(J("company"), "rCompanySave", "tblCompanyMst", "rCompanySave", "CompanyId", 24, "Company", "Loom Works", "ShCode", "LW",
                        "Addr1", "1 Mill Rd", "Addr2", "Block B", "Addr3", "Unit 4", "Area", "North", "City", "Tiruppur", "State", "TN", "Country", "India",
                        "Pincode", "641601", "Tel", "0421-1", "Cell", "98400", "Fax", "0421-2", "Person", "Ravi", "MailId", "ravi@lw.example",
                        "WebSite", "lw.example", "STaxNo", "ST1", "CTaxNo", "CT1", "AreaCode", "0421", "IACNo", "IAC1", "SBINo", "SB1", "RegNo", "R1",
                        "ESICode", "E1", "PFCode", "P1", "PanNo", "PAN1", "STINNo", "ST9", "WeekDays", 6, "ToMailId", "boss@lw.example",
                        "EmailPassword", "pw", "SMTPServer", "smtp.lw.example", "SSLRequired", "Y", "SMTPPort", "587", "VATNo", "V1", "BankId", 2,
                        "OpType", "Edit").
            WithGets(G("rCompanyDet", "rCompanyDet", ("lngCompanyId", 24, "@CompanyId")), G("RepCompanyMst", "ARepCompanyMst")),
            "rCompanyMstDelete", "intCompanyId", 24, "rCompanyMstDelete", "@CompanyId")}
        ' The yarn job has no delete step. It adds the strFilePathName argument the save method
        ' takes and reads the row back through YarnMstRet with lngYarnId 25 expected at @YarnId.
        Yield {Save(J("yarn"), "YarnMstSave", "tblYarnMst", "kYarnMstSave", "YarnID", 25, "TypeID", 1, "ContentID", 2, "CountID", 3, "YarnName", "40s combed",
                    "Color", "Ecru", "Rate", 210, "OpStock", 50, "StockQty", "50", "Active", "Y", "Unit", "KG", "SecUnit", "LB", "ItemCode", "Y40",
                    "UserCode", "U40", "OpType", "Edit").
            WithArgs(Site.Arg("strFilePathName", "")).WithGets(G("YarnMstRet", "kYarnMstDet", ("lngYarnId", 25, "@YarnId")))}
        ' The employee and flat-description saves take their document as "XmlDoc", so WithDocArg
        ' overrides the default "xmlDoc".
        Yield {Save(J("employeemaster"), "EmployeeMasterSave", "tblEmployeeMst", "vEmployeeMaster", "OpType", "Edit", "Empid", 26, "Empcode", "E026",
                    "EmpName", "Meena", "Fathersname", "Kumar", "Sex", "F", "Designation", "Tailor", "Category", "Staff", "Gross", "15000",
                    "Grade", "B", "Unitid", "2").WithDocArg("XmlDoc")}
        Yield {Save(J("flatdescmaster"), "FlatDescMasterSave", "tblFlatDesc", "vFaltDescMaster", "OpType", "Edit", "Descid", 27, "partid", 4,
                    "Description", "Collar flat").WithDocArg("XmlDoc")}
        ' The footer retrieval passes three arguments, and each must land on its own parameter.
        ' lngRetNo 28 must reach @lngRetNO, and the Type and strType values must stay apart.
        Yield {Save(J("footer"), "FooterSave", "tblAppMst", "KFooterSave", "IPONO", 28, "Type", "P", "OrderID", 9, "Print1", "Signed",
                    "Print2", "Checked", "Print3", "QA", "Print4", "Stores", "Print5", "GM").
            WithGets(G("FooterRet", "kFooterRet", ("lngRetNo", 28, "@lngRetNO"), ("Type", "P", "@Type"), ("strType", "PO", "@strType")))}
        ' The general job has no save step: it reads account 29 back and deletes it.
        Yield {Del(J("general").WithGets(G("rGeneralDet", "rGeneralDet", ("lngAccId", 29, "@AccId"))),
            "rGeneralMstDelete", "intAccId", 29, "rGeneralMstDelete", "@AccId")}
        ' These last jobs are retrieval-only. Each checks that its arguments reach the named
        ' procedure and come back in the answer.
        Yield {J("gendcdr").WithGets(G("GenDcdrRet", "GenDcdrRet", ("DcOutNo", 30, "@DcOutNo"), ("cond", "OUT", "@Cond")))}
        Yield {J("rim").WithGets(G("MultiPOTRimRetPrint", "KTrimMultiRetPrint", ("lngRetNo", 31, "@RetNO")))}
        Yield {J("common").WithGets(G("RepCommonMst", "ARepCommonMst", ("Cond", "BANK", "@Cond")))}
        Yield {J("buyerlogmst_multi").WithGets(G("RepBuyerLogMst_Multi", "aRepBuyerLogMst_MultiUser", ("UserId", 32, "@UserId")))}
        Yield {J("recordinyear").WithGets(G("CheckRecordInYear", "spCheckRecordInYear", ("Year", 2026, "@Year"), ("CompanyId", 33, "@CompanyId")))}
        Yield {J("rieveprocessname").WithGets(G("RetrieveProcessName", "USP_RetrieveProcessName", ("CostNo", 34, "@CostNo")))}
    End Function

    <Theory, MemberData(NameOf(MasterJobs))>
    Public Sub Master_job_saves_reads_and_deletes_through_its_procedures(job As MasterJob)
        If job.SaveMethod IsNot Nothing Then
            ' The posted document holds one row named after the job's table. Any extra arguments,
            ' such as strFilePathName for yarn, follow it.
            Dim args = {Site.Doc(job.DocArg, Site.Row(job.Table, job.Pairs))}.Concat(job.SaveArgs).ToArray()
            Assert.Equal("", Site.Call(WS, job.SaveMethod, args).Value)
            AssertSent(job.SaveProc, job.Pairs)
        End If
        For Each s In job.Gets
            ' Counting before and after the call shows the retrieval reached its procedure exactly
            ' once, whatever earlier tests left in the journal.
            Dim before = Calls(s.Proc)
            Dim result = Site.Call(WS, s.Method, s.Args.Select(Function(a) Site.Arg(a.Arg, a.Value)).ToArray())
            Assert.Equal(before + 1, Calls(s.Proc))
            ' NewDataSet is the default DataSet name. A retrieval without arguments must return
            ' one, while one with arguments is checked through its echoed values below.
            Assert.True(result.Descendants("NewDataSet").Any() OrElse s.Args.Any(), "no data set came back from " & s.Method)
            Dim sent = Last(s.Proc)
            For Each a In s.Args ' the stand-in answers with its input, so the retrieval's XML holds it
                Assert.Equal(Text(a.Value), sent(a.Param))
                ' TrimStart turns a parameter such as "@Cond" into the column name "Cond".
                Assert.Contains(Text(a.Value), Site.Values(result, a.Param.TrimStart("@"c)))
            Next
        Next
        If job.DelMethod IsNot Nothing Then
            Assert.Equal("", Site.Call(WS, job.DelMethod, Site.Arg(job.DelArg, job.DelId)).Value)
            ' The delete must answer "" and pass DelId as text to DelParam, for example 11 as
            ' @SeasonId "11".
            Assert.Equal(Text(job.DelId), Last(job.DelProc)(job.DelParam))
        End If
    End Sub

    ' ---- saves that hand back the number the procedure gives a new row ---------------------------

    Public Shared Iterator Function NumberingSaves() As IEnumerable(Of Object())
        ' Each case gives the job name, web method, procedure and id column, then the remaining
        ' columns. The id column is left out here because the test adds it with 0.
        Yield {"department", "SaveDepartment", "SPSaveDepartmentMst", "Dept_id", New Object() {"Description", "Cutting", "Optype", "New"}}
        Yield {"desgination", "SaveDesgination", "SPSaveDesignationMst", "Desg_id", New Object() {"Description", "Supervisor", "ManagFlag", "Y", "Optype", "New"}}
        Yield {"salescountry", "SaveSalesCountry", "spSaveSalesCountry", "CountryId", New Object() {"CountryName", "Chile", "Active", "Y", "CompanyId", 3,
               "CreatedBy", 4, "CreatedOn", "2026-01-02", "ModifiedBy", 5, "ModifiedOn", "2026-01-03", "Optype", "New"}}
    End Function

    <Theory, MemberData(NameOf(NumberingSaves))>
    Public Sub New_master_row_gets_the_number_its_procedure_gives(job As String, method As String, proc As String, idColumn As String, pairs As Object())
        ' The id column goes first with 0, which marks the row as new. AssertSent checks only the
        ' other pairs, and the answer must equal the number counted by Numbered.
        Dim row = Site.Row("tblMst", {idColumn, 0}.Concat(pairs).ToArray())
        Dim result = Site.Call(WS, method, Site.Doc("XmlDoc", row)).Value
        AssertSent(proc, pairs)
        ' the stand-in numbers a new row per procedure: the nth call with id 0 gets n
        Assert.Equal(Numbered(proc, "@" & idColumn), result)
    End Sub

    <Fact>
    Public Sub New_type_gets_the_number_its_procedure_gives()
        ' Unlike the theory above, TypeId 0 is among the checked pairs, so @TypeId "0" is asserted
        ' as well.
        Dim pairs = {"ItemType", "Elastic", "TypeId", 0, "Type", "T", "OpType", "New"}
        Dim result = Site.Call(WS, "rTypeSave", Site.Doc("xmlDoc", Site.Row("tblTypeMst", pairs))).Value
        AssertSent("rTypeSave", pairs)
        Assert.Equal(Numbered("rTypeSave", "@TypeId"), result)
    End Sub

    ' ---- jobs of their own shape -----------------------------------------------------------------

    <Fact>
    Public Sub Buyer_is_saved_with_its_banks_and_countries_listed_per_user_and_deleted()
        ' The buyer is posted as new (BuyerId 0, OpType New), together with one bank row and one
        ' country row.
        Dim buyer = Site.Row("tblBuyerMst", "Buyer", "North Star", "ShCode", "NS", "Addr1", "a1", "Addr2", "a2", "Addr3", "a3", "Area", "ar", "City", "Oslo",
            "State", "st", "Country", "Norway", "Pincode", "0150", "Tel", "t", "Cell", "c", "Fax", "f", "Person", "Ola", "MailId", "ola@ns.example",
            "WebSite", "ns.example", "STaxNo", "s", "CTaxNo", "ct", "AreaCode", "47", "IACNo", "i", "SBINo", "sb", "RegNo", "r", "AgentId", 1,
            "ImporterId", 2, "GBuyerId", 3, "LeadDays", 45, "SameAs", "N", "OpType", "New", "BuyerId", 0)
        Dim result = Site.Call(WS, "rBuyerSave", Site.Doc("xmlDoc", buyer,
            Site.Row("tblBankAssignDtl", "CompanyId", 1, "GenId", 5, "BankId", 6, "Slno", 1),
            Site.Row("tblcountryDtl", "CompanyId", 1, "CountryId", 18, "Slno", 1)))
        Assert.Equal("", result.Value)
        Assert.Equal("North Star", Last("rBuyerSave")("@Buyer"))
        Assert.Equal("45", Last("rBuyerSave")("@LeadDays"))
        ' The bank and country rows were posted without a BuyerId. Both assignment procedures must
        ' receive the number the buyer save produced.
        Dim newId = Numbered("rBuyerSave", "@BuyerId")
        Assert.Equal(newId, Last("RSaveBankAssign")("@BuyerId"))
        Assert.Equal("6", Last("RSaveBankAssign")("@BankId"))
        Assert.Equal(newId, Last("RSaveCountryAssgin")("@BuyerId"))
        Assert.Equal("18", Last("RSaveCountryAssgin")("@CountryId"))
        ' The same buyer row posted alone, without bank or country rows, must still answer "".
        Assert.Equal("", Site.Call(WS, "rBuyerSave", Site.Doc("xmlDoc", buyer)).Value)

        Assert.Equal("7", Site.Values(Site.Call(WS, "rBuyerDet", Site.Arg("lngBuyerId", 7)), "BuyerId").Single())
        Assert.Equal("7", Last("rBuyerDet")("@BuyerId"))
        Dim before = Calls("ARepBuyerMst")
        Assert.True(Site.Call(WS, "RepBuyerMst").Descendants("NewDataSet").Any())
        Assert.Equal(before + 1, Calls("ARepBuyerMst"))

        ' buyers in the user's log come flagged (BuyerControl 1), the others with 0
        Site.Query("INSERT INTO tblBuyerMst (BuyerId, Buyer, ShCode) VALUES (7701, 'Alpha', 'AL'), (7702, 'Beta', 'BE')")
        Site.Query("INSERT INTO tblBuyerLog (BuyerId, UserId, SLNO) VALUES (7702, 71, 1)")
        Dim rows = Site.Call(WS, "BuyerRet", Site.Arg("lngUserID", 71)).Descendants("tblBuyerDtl").
            Where(Function(e) {"Alpha", "Beta"}.Contains(e.Element("Buyer").Value)).ToDictionary(Function(e) e.Element("Buyer").Value, Function(e) e.Element("BuyerControl").Value)
        Assert.Equal("0", rows("Alpha"))
        Assert.Equal("1", rows("Beta"))

        Assert.Equal("", Site.Call(WS, "rBuyerMstDelete", Site.Arg("intBuyerId", 7)).Value)
        Assert.Equal("7", Last("rBuyerMstDelete")("@BuyerId"))
    End Sub

    <Fact>
    Public Sub Buyer_log_rows_are_saved_and_read_back_for_the_user()
        Dim result = Site.Call(WS, "BuyerLogSave", Site.Doc("xmlDoc",
            Site.Row("LogSave", "BuyerID", 801, "UserID", 81, "SLNO", 1, "OpType", "New"),
            Site.Row("LogSave", "BuyerID", 802, "UserID", 81, "SLNO", 2, "OpType", "New")), Site.Arg("GetFilePathName", ""))
        Assert.Equal("", result.Value)
        ' The two LogSave rows must reach kBuyerLogSave as two calls, in posting order, both with
        ' user 81.
        Dim saved = LastTwo("kBuyerLogSave")
        Assert.Equal({"801", "802"}, saved.Select(Function(c) c("@BuyerID")))
        Assert.All(saved, Sub(c) Assert.Equal("81", c("@UserID")))

        ' The Cond argument 81 must arrive at aRepBuyerLogMst as @UserId.
        Dim log = Site.Call(WS, "RepBuyerLogMst", Site.Arg("Cond", 81))
        Assert.Equal("81", Last("aRepBuyerLogMst")("@UserId"))
        Assert.Equal("81", Site.Values(log, "UserId").Single())
    End Sub

    <Fact>
    Public Sub Selected_buyers_of_a_user_come_in_log_order()
        Site.Query("INSERT INTO tblUserMst (UserId) VALUES (91)")
        Site.Query("INSERT INTO tblBuyerMst (BuyerId, Buyer, ShCode) VALUES (901, 'Gamma', 'GA'), (902, 'Delta', 'DE')")
        ' Delta (902) is logged with SLNO 1 and Gamma (901) with SLNO 2. The expected order Delta,
        ' Gamma follows SLNO, the reverse of BuyerId order.
        Site.Query("INSERT INTO tblBuyerLog (BuyerId, UserId, SLNO) VALUES (902, 91, 1), (901, 91, 2)")
        Dim result = Site.Call(WS, "SelBuyerRet", Site.Arg("lngUserID", 91))
        Assert.Equal({"Delta", "Gamma"}, Site.Values(result, "Buyer"))
        Assert.All(Site.Values(result, "BuyerControl"), Sub(v) Assert.Equal("1", v))
    End Sub

    <Fact>
    Public Sub Buyer_portfolio_is_saved_read_and_deleted()
        Dim doc = Site.Doc("XmlDoc",
            Site.Row("tblBuyerContactDtl", "BuyerId", 61, "ContactName", "Ana", "Department", "QA", "Phone", "p", "Mobile", "m", "Fax", "f", "MailId", "ana@b.example", "Slno", 1),
            Site.Row("tblBuyerNomDtl", "BuyerId", 61, "DescId", 3, "VendorId", "V9", "Slno", 1),
            Site.Row("tblBuyerCheckDtl", "BuyerId", 61, "TrackId", 4, "Stage", "PP", "PersonName", "Bo", "ThirdPerson", "SGS", "Days", 5, "Type", "A", "Slno", 1),
            Site.Row("tblBuyerLab", "BuyerId", 61, "GSM", "140", "Washing", "4", "Staning", "4", "ClrChang", "4-5", "WetRub", "3", "DryRub", "4",
                     "Shrink", "3%", "Shdmch", "ok", "Azo", "free", "Fht", "ok", "LedT", "no", "LF", "ok"))
        ' Only calls after this count are checked, so the D then U sequence belongs to this save
        ' alone.
        Dim before = Calls("bBuyerPortFolioRet")
        Assert.Equal("", Site.Call(WS, "bBuyerPortFolioSave", doc, Site.Arg("lngBuyid", 61)).Value)
        ' the old portfolio is cleared (D) before the rows go in and updated (U) after
        Assert.Equal({"D", "U"}, Site.CallsOf("bBuyerPortFolioRet").Skip(before).Select(Function(c) c("@Type")))
        ' Each posted table must reach its own procedure: contacts, nominated vendors, checks
        ' (ThirdPerson) and lab tests.
        Assert.Equal("Ana", Last("bBuyerContactDtlSave")("@ContactName"))
        Assert.Equal("V9", Last("bBuyerNomVendor")("@VendorId"))
        Assert.Equal("SGS", Last("bBuyerAppIns")("@ThirdPerson"))
        Assert.Equal("140", Last("bBuyerLabTest")("@GSM"))
        ' a contact without a fax is refused, and clearing the old portfolio is undone with it
        before = Calls("bBuyerPortFolioRet")
        Assert.Contains("Fax", Site.Call(WS, "bBuyerPortFolioSave", Site.Doc("XmlDoc", Site.Row("tblBuyerContactDtl", "BuyerId", 62, "ContactName", "Bo", "Department", "QA",
            "Phone", "p", "Mobile", "m", "MailId", "bo@b.example", "Slno", 1)), Site.Arg("lngBuyid", 62)).Value)
        Assert.Equal(before, Calls("bBuyerPortFolioRet"))

        Dim read = Site.Call(WS, "bBuyerPortFolioReterive", Site.Arg("lngBuyerId", 61))
        ' Each table in the answer must hold exactly one row, tagged with its own Type letter.
        For Each t In {("tblBuyerContactDtl", "C"), ("tblBuyerNomDtl", "N"), ("tblBuyerApp", "A"), ("tblBuyerIns", "I"), ("tblBuyerLab", "L")}
            Assert.Equal(t.Item2, read.Descendants(t.Item1).Single().Element("Type").Value)
        Next
        Assert.Equal("61", Last("bBuyerPortFolioRet")("@BuyerId"))

        Assert.Equal("", Site.Call(WS, "bBuyerPortFolioDelete", Site.Arg("lngBuyerId", 61)).Value)
        Assert.Equal("D", Last("bBuyerPortFolioRet")("@Type"))
        Assert.Equal("61", Last("bBuyerPortFolioRet")("@BuyerId"))
    End Sub

    <Fact>
    Public Sub Component_is_saved_listed_for_its_garment_and_deleted()
        Assert.Equal("", Site.Call(WS, "rComponentSave", Site.Doc("xmlDoc",
            Site.Row("tblComponentMst", "Component", "Sleeve", "ComponentId", 41, "Type", "M", "OpType", "Edit"))).Value)
        AssertSent("rComponentSave", {"Component", "Sleeve", "ComponentId", 41, "Type", "M", "OpType", "Edit"})
        Dim before = Calls("ARepComponentMst")
        Assert.True(Site.Call(WS, "RepComponentMst").Descendants("NewDataSet").Any())
        Assert.Equal(before + 1, Calls("ARepComponentMst"))

        ' the order's sizes, and only the main (CType M) components of the garment, in the garment's order
        Site.Query("INSERT INTO tblAssortDtl (OrderID, Asize, SizeSlno) VALUES (401, 'L', 2), (401, 'M', 1), (401, 'M', 1)")
        Site.Query("INSERT INTO tblComponentMst (ComponentID, Component, CType) VALUES (41, 'Sleeve', 'M'), (42, 'Label', 'T'), (43, 'Body', 'M')")
        Site.Query("INSERT INTO tblGarCompMst (GarmentID, ComponentID, Slno) VALUES (402, 41, 2), (402, 42, 1), (402, 43, 1)")
        Dim result = Site.Call(WS, "ComponentRet", Site.Arg("lngOrderID", 401), Site.Arg("lngGarmentId", 402))
        Assert.Equal({"M", "L"}, Site.Values(result, "Asize"))
        Assert.Equal({"Body", "Sleeve"}, Site.Values(result, "Component"))

        ' The tval argument must reach the procedure as @ctype.
        Assert.Equal("", Site.Call(WS, "rComponentDel", Site.Arg("intComponentId", 41), Site.Arg("tval", "M")).Value)
        Assert.Equal("41", Last("rComponentDel")("@ComponentId"))
        Assert.Equal("M", Last("rComponentDel")("@ctype"))
    End Sub

    <Fact>
    Public Sub Garment_is_saved_with_its_components_read_and_deleted_as_a_garment()
        ' The garment is new (GarmentId 0). Its two component rows carry no garment id of their
        ' own.
        Dim result = Site.Call(WS, "rGarmentSave", Site.Doc("xmlDoc",
            Site.Row("tblGarmentMst", "Garment", "Polo", "GarmentId", 0, "Type", "T", "Gender", "M", "DivID", 15, "OpType", "New"),
            Site.Row("tblGarCompMst", "ComponentId", 41), Site.Row("tblGarCompMst", "ComponentId", 43)), Site.Arg("GetFilePathName", ""))
        Assert.Equal("", result.Value)
        Assert.Equal("Polo", Last("rGarmentSave")("@Garment"))
        Dim newId = Numbered("rGarmentSave", "@GarmentId")
        Dim comps = LastTwo("rGarmentCompSave")
        Assert.Equal({"41", "43"}, comps.Select(Function(c) c("@ComponentId")))
        ' Both component calls must carry the number rGarmentSave produced, in the posted order 41
        ' then 43.
        Assert.All(comps, Sub(c) Assert.Equal(newId, c("@GarmentId")))

        Assert.Equal("51", Site.Values(Site.Call(WS, "GarmentMstRet", Site.Arg("lngGarmentId", 51)), "GarmentId").Single())
        Assert.Equal("TOP", Site.Values(Site.Call(WS, "RepGarmentMst", Site.Arg("Cond", "TOP")), "Cond").Single())
        Assert.Equal("TOP", Last("ARepGarmentMst")("@Cond"))

        ' Deleting a garment must reach rGarmentDel and must not add any rCountryDelete call.
        Dim countryDeletes = Calls("rCountryDelete")
        Assert.Equal("", Site.Call(WS, "rGarmentDel", Site.Arg("intGarmentId", 51)).Value)
        Assert.Equal("51", Last("rGarmentDel")("@GarmentId"))
        Assert.Equal(countryDeletes, Calls("rCountryDelete"))
    End Sub

    <Fact>
    Public Sub Colour_lookup_returns_colours_not_countries()
        Dim countries = Calls("aRepCountryMst")
        Dim colours = Calls("bRepColorMst")
        ' The call must add exactly one bRepColorMst call and leave the aRepCountryMst count
        ' unchanged.
        Site.Call(WS, "RepColorMst")
        Assert.Equal(colours + 1, Calls("bRepColorMst"))
        Assert.Equal(countries, Calls("aRepCountryMst"))
    End Sub

    <Fact>
    Public Sub Size_rows_are_saved_one_call_each()
        Assert.Equal("", Site.Call(WS, "bSizeSave", Site.Doc("xmlDoc",
            Site.Row("tblSizeMst", "Sizes", "S", "SizeId", 0, "SizeSlNo", 1, "OpType", "New"),
            Site.Row("tblSizeMst", "Sizes", "XL", "SizeId", 0, "SizeSlNo", 4, "OpType", "New"))).Value)
        ' Two posted size rows mean two HSizeMstSave calls, each with its own Sizes and SizeSlNo.
        Dim saved = LastTwo("HSizeMstSave")
        Assert.Equal({"S", "XL"}, saved.Select(Function(c) c("@Sizes")))
        Assert.Equal({"1", "4"}, saved.Select(Function(c) c("@SizeSlNo")))
    End Sub

    <Fact>
    Public Sub Diary_rows_are_saved_one_call_each()
        ' Each diary row has seven columns. The Count check below asserts every call sent exactly
        ' those seven parameters and no others.
        Dim row = Function(ev As String, id As Integer) Site.Row("tblDiary", "DDt", "2026-03-04", "DTime", "10:30", "Category", "Visit", "EvEnts", ev,
                                                                 "DID", id, "SecId", 2, "mode", "New")
        Assert.Equal("", Site.Call(WS, "MDiarySave", Site.Doc("XmlDoc", row("Buyer visit", 1), row("Audit", 2))).Value)
        Dim saved = LastTwo("MsaveDiary")
        Assert.Equal({"Buyer visit", "Audit"}, saved.Select(Function(c) c("@EvEnts")))
        Assert.All(saved, Sub(c) Assert.Equal(7, c.Count))
    End Sub

    <Fact>
    Public Sub Field_customisation_is_saved_and_read()
        ' Both rows carry a Content column with different values. Fab Content at KFabRepCustomSave
        ' and Trim Content at KTrimRepCustomSave show each row went to its own procedure.
        Dim doc = Site.Doc("XmlDoc",
            Site.Row("FabFldSave", "ID", 1, "FabType", "Fab Type", "Content", "Fab Content", "Weave", "Weave", "ItemCode", "Code", "UserCode", "UCode",
                     "Reference", "Ref", "Counts", "Count", "Color", "Colour", "Width", "Width"),
            Site.Row("TrimFldSave", "ID", 2, "OrderNo", "Order", "Style", "Style", "ItemType", "Type", "ItemDesc", "Desc", "Content", "Trim Content",
                     "Itcolor", "Colour", "Itsize", "Size", "ItStyle", "Item style", "ItemCode", "Code", "UserCode", "UCode"))
        Assert.Equal("", Site.Call(WS, "RepCustomSave", doc).Value)
        Assert.Equal("Fab Content", Last("KFabRepCustomSave")("@Content"))
        Assert.Equal("Trim Content", Last("KTrimRepCustomSave")("@Content"))
        Assert.Equal("Item style", Last("KTrimRepCustomSave")("@ItStyle"))
        Dim before = Calls("KFieldRet")
        Assert.True(Site.Call(WS, "RepCustom").Descendants("NewDataSet").Any())
        Assert.Equal(before + 1, Calls("KFieldRet"))
    End Sub

    <Fact>
    Public Sub Delete_history_gets_a_transaction_number()
        ' TranNo 0 asks for a new number, which must come back as the answer. The argument DOc
        ' must arrive unchanged as @HeaderDoc.
        Dim result = Site.Call(WS, "SaveDeleteHistory", Site.Arg("DOc", "<Hdr><No>5</No></Hdr>"), Site.Arg("TranNo", 0)).Value
        Assert.Equal("<Hdr><No>5</No></Hdr>", Last("MsaveDelhistory")("@HeaderDoc"))
        Assert.Equal(Numbered("MsaveDelhistory", "@TranNO"), result)
    End Sub

    <Fact>
    Public Sub History_row_of_the_posted_data_set_is_saved()
        Dim ds As New DataSet("History")
        Dim t = ds.Tables.Add("tblHistory")
        For Each c In {"UserId", "Form_Id", "Transaction_Type", "Transaction_Comments", "TrackChanges", "Reason"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("3", "17", "2", "Edited buyer", "Buyer: A -> B", "typo")
        ' SaveHistory answers "1". The check compares text, so 3 matches the posted "3", and
        ' "reason" matches the Reason column through the case-insensitive lookup.
        Assert.Equal("1", Site.Call(WS, "SaveHistory", Site.DataSetArg("DsHistory", ds)).Value)
        AssertSent("SaveHistory", {"UserId", 3, "Form_Id", 17, "Transaction_Type", 2, "Transaction_Comments", "Edited buyer",
                                   "TrackChanges", "Buyer: A -> B", "reason", "typo"})
    End Sub

    <Fact>
    Public Sub Memo_gets_its_numbers_back()
        ' A memo posted as New with both numbers 0 must answer "<MemANo>~<MemNo>", each number as
        ' counted by Numbered.
        Dim memo = Function(op As String, ano As Integer, no As Integer) Site.Doc("XmlDoc", Site.Row("tblMst", "MemANo", ano, "MemNo", no,
            "MemDt", "2026-05-06", "FromId", 1, "ToID", 2, "FromSec", "Cut", "ToSec", "Sew", "Message", "Bundle late", "Reference", "R7",
            "detail", "two bundles", "companyId", 3, "OpType", op))
        Dim result = Site.Call(WS, "kMemoSave", memo("New", 0, 0)).Value
        Assert.Equal(Numbered("kMemoSave", "@MemANo") & "~" & Numbered("kMemoSave", "@MemNo"), result)
        Assert.Equal("Bundle late", Last("kMemoSave")("@Message"))
        Assert.Equal("two bundles", Last("kMemoSave")("@Detail"))
        ' an edited memo keeps the numbers it was sent
        Assert.Equal("12~34", Site.Call(WS, "kMemoSave", memo("Edit", 12, 34)).Value)
    End Sub

    <Fact>
    Public Sub Company_parameters_are_saved_and_read()
        Dim cols = {"FabPoDays", "FabFstDays", "FabSndDays", "TrimPoDays", "TrimFstDays", "TrimSndDays", "FabCode", "TrimCode", "PackCode", "OtherCode",
                    "FabApp", "TrimApp", "FabPoAllow", "TrimPoAllow", "FabRecAllow", "TrimRecAllow", "FabIssAllow", "TrimIssAllow", "InvCode", "ProCode", "SampCode"}
        Dim more = {"FRecDays", "TRecDays", "OtherIssAllow", "ProEfficiency", "FabLockDays", "FabPOLockDays", "TrimLockDays", "TrimPOLockDays", "FabBuyCode",
                    "TrimBuycode", "FabPoCode", "TrimPocode", "FabPoNoPrefix", "TrimPoNoPrefix", "FAutoT", "TAutoT", "FSecStock", "TSecStock", "ProcApp",
                    "PreCostApp", "CostUnApproval", "BudgetApp", "InvAuto", "ProdSeq", "Pcs_UomId", "FabCostingApprovalRequired"}
        ' CompanyId "5" comes first, then each column with its 1-based position as text: FabPoDays
        ' "1" through SampCode "21". The distinct values show whether each column reached its own
        ' parameter.
        Dim pairs = {"CompanyId", CObj("5")}.Concat(cols.SelectMany(Function(c, i) {c, CObj(Text(i + 1))})).ToArray()
        Dim dtl = pairs.Concat({"OpType", "Edit"}).ToArray()
        Assert.Equal("", Site.Call(WS, "SaveParameterDtl", Site.Doc("XmlDoc", Site.Row("tblParameters", dtl))).Value)
        AssertSent("WParamereSaveDtl", dtl)
        ' The full row adds Finyear 2026 and the further columns numbered from "100" (FRecDays
        ' "100", TRecDays "101" ...). It is posted under the argument name "xmlDOC".
        Dim all = pairs.Concat({"Finyear", CObj(2026)}).Concat(more.SelectMany(Function(c, i) {c, CObj(Text(100 + i))})).ToArray()
        Assert.Equal("", Site.Call(WS, "SaveParameters", Site.Doc("xmlDOC", Site.Row("tblParameters", all))).Value)
        AssertSent("sSaveParameters", all)

        ' RetParameterDtl's lngEvalId must reach WParameterRet as @CompanyId, and come back in the
        ' CompanyId column.
        Assert.Equal("5", Site.Values(Site.Call(WS, "RetParameterDtl", Site.Arg("lngEvalId", 5)), "CompanyId").Single())
        Assert.Equal("5", Last("WParameterRet")("@CompanyId"))
        Assert.Equal("5", Site.Values(Site.Call(WS, "RetParameters", Site.Arg("CompanyID", 5)), "CompanyID").Single())
        Assert.Equal("5", Last("sReturnParameters")("@CompanyID"))
    End Sub

    ' ---- rules and branches the jobs rest on -------------------------------------------------------

    <Fact>
    Public Sub Edited_rows_keep_the_id_they_were_sent()
        ' A department posted as Edit with Dept_id 44 answers 44 itself instead of a new number.
        Assert.Equal("44", Site.Call(WS, "SaveDepartment", Site.Doc("XmlDoc",
            Site.Row("tblDept", "Dept_id", 44, "Description", "Sewing", "Optype", "Edit"))).Value)
        Assert.Equal("44", Last("SPSaveDepartmentMst")("@Dept_id"))
        ' an edited buyer assigns its countries to the id it was sent (a second table tblcountryDtl alone)
        Site.Call(WS, "rBuyerSave", Site.Doc("xmlDoc", Site.Row("tblBuyerMst", "Buyer", "B", "ShCode", "S", "Addr1", "", "Addr2", "", "Addr3", "",
            "Area", "", "City", "", "State", "", "Country", "", "Pincode", "", "Tel", "", "Cell", "", "Fax", "", "Person", "", "MailId", "", "WebSite", "",
            "STaxNo", "", "CTaxNo", "", "AreaCode", "", "IACNo", "", "SBINo", "", "RegNo", "", "AgentId", 0, "ImporterId", 0, "GBuyerId", 0,
            "LeadDays", 0, "SameAs", "", "OpType", "Edit", "BuyerId", 77),
            Site.Row("tblcountryDtl", "CompanyId", 1, "CountryId", 19, "Slno", 1)))
        Assert.Equal("77", Last("RSaveCountryAssgin")("@BuyerId"))
        Assert.Equal("19", Last("RSaveCountryAssgin")("@CountryId"))
    End Sub

    <Fact>
    Public Sub Posted_documents_without_rows_save_nothing()
        ' Empty documents must produce no procedure call. The three methods answer differently:
        ' "", "No Records Found" and "0".
        Dim before = Calls("rSeasonSave")
        Assert.Equal("", Site.Call(WS, "rSeasonSave", Site.Doc("xmlDoc")).Value)
        Assert.Equal(before, Calls("rSeasonSave"))
        Assert.Equal("No Records Found", Site.Call(WS, "bBuyerPortFolioSave", Site.Doc("XmlDoc"), Site.Arg("lngBuyid", 1)).Value)
        Dim departments = Calls("SPSaveDepartmentMst")
        Assert.Equal("0", Site.Call(WS, "SaveDepartment", Site.Doc("XmlDoc")).Value)
        Assert.Equal(departments, Calls("SPSaveDepartmentMst"))
    End Sub

    ''' <summary>Runs a call while the database refuses every procedure it doesn't hold (its journal is gone).</summary>
    Private Shared Function WhileDatabaseFails(run As Func(Of String)) As String
        ' Renaming the journal table makes the procedure calls fail. Finally renames it back even
        ' when run throws, so later tests in the serial "site" collection find it again.
        Site.Query("ALTER TABLE ProcCall RENAME TO ProcCallAway")
        Try
            Return run()
        Finally
            Site.Query("ALTER TABLE ProcCallAway RENAME TO ProcCall")
        End Try
    End Function

    Public Shared Iterator Function FailingSaves() As IEnumerable(Of Object())
        ' Each case gives the method, the prefix and suffix its error answer must have, and the
        ' call itself. An empty prefix or suffix matches any text, so YarnMstSave and BuyerLogSave
        ' need only end in "~", and SaveDeleteHistory only start with "Error: ".
        Yield {"rCountryDelete", "", "", New Func(Of String)(Function() Site.Call(WS, "rCountryDelete", Site.Arg("intCountryId", 1)).Value)}
        Yield {"YarnMstSave", "", "~", New Func(Of String)(Function() Site.Call(WS, "YarnMstSave", Site.Doc("xmlDoc", Site.Row("tblYarnMst",
            "YarnID", 1, "TypeID", 1, "ContentID", 1, "CountID", 1, "YarnName", "y", "Color", "c", "Rate", 1, "OpStock", 1, "StockQty", "1", "Active", "Y",
            "Unit", "KG", "SecUnit", "", "ItemCode", "", "UserCode", "", "OpType", "New")), Site.Arg("strFilePathName", "")).Value)}
        Yield {"BuyerLogSave", "", "~", New Func(Of String)(Function() Site.Call(WS, "BuyerLogSave", Site.Doc("xmlDoc",
            Site.Row("LogSave", "BuyerID", 1, "UserID", 1, "SLNO", 1, "OpType", "New")), Site.Arg("GetFilePathName", "")).Value)}
        Yield {"SaveDeleteHistory", "Error: ", "", New Func(Of String)(Function() Site.Call(WS, "SaveDeleteHistory", Site.Arg("DOc", "d"), Site.Arg("TranNo", 1)).Value)}
        Yield {"SaveDesgination", "", "", New Func(Of String)(Function() Site.Call(WS, "SaveDesgination", Site.Doc("XmlDoc",
            Site.Row("tblDesg", "Desg_id", 0, "Description", "d", "ManagFlag", "N", "Optype", "New"))).Value)}
        Yield {"bBuyerPortFolioDelete", "", "", New Func(Of String)(Function() Site.Call(WS, "bBuyerPortFolioDelete", Site.Arg("lngBuyerId", 1)).Value)}
    End Function

    <Theory, MemberData(NameOf(FailingSaves))>
    Public Sub Database_error_comes_back_as_text(method As String, prefix As String, suffix As String, run As Func(Of String))
        Dim result = WhileDatabaseFails(run)
        Assert.StartsWith(prefix, result)
        ' The database's error message is expected to name the ProcCall table, and the method must
        ' pass it back as text.
        Assert.Contains("ProcCall", result)
        Assert.EndsWith(suffix, result)
    End Sub
End Class

Public Module MasterJobSteps
    <Runtime.CompilerServices.Extension>
    Public Function WithGets(j As MasterJob, ParamArray steps As GetStep()) As MasterJob
        ' AddRange appends to the job's list, so a job can be given several retrievals in one call
        ' or across chained calls.
        j.Gets.AddRange(steps)
        Return j
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function WithDocArg(j As MasterJob, name As String) As MasterJob
        j.DocArg = name
        Return j
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function WithArgs(j As MasterJob, ParamArray args As (String, String)()) As MasterJob
        ' This replaces SaveArgs rather than appending, so only the last WithArgs call on a job
        ' counts.
        j.SaveArgs = args
        Return j
    End Function
End Module
