' Other purchase, processes, DC in/out, bills, budgets, lots, jobs, machines and tax details (WovenService):
' each job called over SOAP as its users run it, checked on what came back and on what reached the stand-in.
<Collection("site")>
Public Class OtherStoresTests

    ''' <summary>A posted row: each column named in cols (space-separated) holds "1" unless pairs give it a value.</summary>
    Private Shared Function R(table As String, cols As String, ParamArray pairs As Object()) As XElement
        ' R builds a row from Site.Row(table, pairs) and then fills the gaps. For example,
        ' R("tblLOT", "SHIPQTY BOMREC", "SHIPQTY", 552) keeps SHIPQTY at 552 and adds BOMREC as
        ' "1". Each column the procedure reads therefore gets a value without every test having to
        ' list it.
        Dim e = Site.Row(table, pairs)
        ' RemoveEmptyEntries makes double spaces harmless. An empty cols string adds no columns at
        ' all, which the Head rows of ProcessAssignSave rely on to post only their pairs.
        For Each c In cols.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' The name match ignores case, so a pair named "Optype" stops the column "OpType" from
            ' being added a second time. On an element with no children, All returns True, so
            ' every listed column is added.
            If e.Elements().All(Function(x) Not String.Equals(x.Name.LocalName, c, StringComparison.OrdinalIgnoreCase)) Then e.Add(New XElement(c, "1"))
        Next
        Return e
    End Function

    ''' <summary>Posts the rows as the method's XmlDocument argument (named docName) and returns the result's text.</summary>
    Private Shared Function Save(method As String, docName As String, ParamArray rows As XElement()) As String
        ' Only the text of the result is returned. Callers compare it with "" for methods that
        ' return nothing, or parse it as the new document number with CLng.
        Return Site.Call("WovenService", method, Site.Doc(docName, rows)).Value
    End Function

    ''' <summary>
    ''' A spec such as "lngDcNO=46;strType=460" becomes two named arguments with string values.
    ''' Empty pieces are dropped, so "" sends no arguments. The leading "~" is stripped, so marked
    ''' arguments are still sent. A piece with no "=" would throw IndexOutOfRangeException on the
    ''' (1) index.
    ''' </summary>
    Private Shared Function Args(spec As String) As (String, String)()
        Return spec.Split(";"c).Where(Function(s) s <> "").Select(Function(s) Site.Arg(s.Split("="c)(0).TrimStart("~"c), s.Split("="c)(1))).ToArray()
    End Function

    ''' <summary>The values a spec sends that must reach the database ("~name=value" is sent but unused by the method).</summary>
    Private Shared Function Sent(spec As String) As IEnumerable(Of String)
        ' Sent("lngWONO=67;~strType=T67") yields only "67". The marked value is sent by Args but
        ' is not required at the procedure or in the result.
        Return spec.Split(";"c).Where(Function(s) s <> "" AndAlso Not s.StartsWith("~")).Select(Function(s) s.Split("="c)(1))
    End Function

    ' ---- Retrieval jobs: each method hands its arguments to its procedure and returns the rows it answers.
    Public Shared Iterator Function Retrievals() As IEnumerable(Of Object())
        ' With an empty spec, no argument is sent and Sent yields nothing. For this row the test
        ' checks only that the procedure was called exactly once.
        Yield {"GetAllTaxDet", "rTaxDetRet", ""}
        ' Each row's values carry its own number, such as 33 or F34, and Assert.Contains matches
        ' whole strings. So "46" cannot pass by matching "460", and a value from another row
        ' cannot be mistaken for this one.
        Yield {"BillPassEdit", "kBillPassEdit", "lngBillNo=31"}
        Yield {"BillPassNew", "kBillPassNew", "lngRecNo=32;RecType=T32"}
        Yield {"BudRetEdit", "kBudgetEdit", "lngBudgetNo=33"}
        Yield {"BudRetNew", "kBudgetNew", "lngOrderID=34;Style=S34;Type=F34"}
        Yield {"KBudgetRate", "kBudgetRate", "lngIPONO=35;strStyle=S35;Type=F35"}
        Yield {"RetDcOutToIN", "sReturnDcOutdtl", "DcOutNo=38;StrRetType=R38"}
        Yield {"RETLOT", "KLOTRET", "lngWONO=39"}
        Yield {"GarmentBillPassEdit", "VGarmentBillPassEdit", "lngBillNo=40"}
        Yield {"GarmentBillPassNew", "VGarmentBillPassNew", "lngDcinNo=41"}
        Yield {"GarProcessEdit", "KGarProcessEdit", "lngPoNo=42"}
        Yield {"GarProcessNew", "KGarProcNew", "lngWoNo=43"}
        ' The strType value 460 is distinct from lngDcNO 46, so the two arguments cannot be
        ' swapped without a failure showing which one went missing.
        Yield {"GPDCINEdit", "KGPDCINEdit", "lngDcNO=46;strType=460"}
        Yield {"GPDCINNew", "KGPDCINNew", "lngPONO=47"}
        Yield {"GPDCOUTEdit", "KGPDCOUTEdit", "lngDcNO=48;Strtype=480"}
        Yield {"GPDCOUTNew", "KGPDCOUTNew", "lngPONO=49"}
        Yield {"IPOQTY", "KFabIPOQTY", "lngorderID=50;lngFabId=500"}
        Yield {"MachineDtlRet", "vGetMachineDtl", "lngUnitid=51"}
        Yield {"MoveMachines", "vMoveMachines", "timestudyid=52;Unitid=520;Lineid=521"}
        Yield {"SH_OtherRecieptPrint", "SH_OtherRecieptPrint", "lngGrNo=55"}
        Yield {"PDCINEdit", "KPDCINEdit", "lngDcNO=58"}
        Yield {"PDCINNew", "KPDCINNew", "lngPONO=59"}
        Yield {"PDCOUTEdit", "KPDCOUTEdit", "lngDcNO=60;StrType=T60"}
        Yield {"PDCOUTNew", "KPDCOUTNew", "lngPONO=61;StrType=T61"}
        ' PoTaxDetRet and PoTaxProcessRet call the same procedure. The check at the end of the
        ' theory makes both pass PoType "T".
        Yield {"PoTaxDetRet", "rPoTaxPoDtlRet", "lngPoNo=62"}
        Yield {"PoTaxProcessRet", "rPoTaxPoDtlRet", "lngPoNo=63"}
        Yield {"PrevRate", "kFabPrevRate", "lngfabID=64;Type=T64"}
        Yield {"PrintDcIn", "SDcInPrint", "DcOutNo=65;CompanyID=650;VendorId=651"}
        Yield {"PrintDcOUt", "SDcOutPrint", "DcOutNo=66;CompanyID=660;VendorId=661"}
        ' Only the work order number must reach kWOProcRet and come back. strType is sent because
        ' the method takes it.
        Yield {"ProcRet", "kWOProcRet", "lngWONO=67;~strType=T67"}
        Yield {"ProcBillPassEdit", "kProcBillPassEdit", "lngBillNo=68;strType=T68"}
        Yield {"ProcBillPassNew", "kProcBillPassNew", "lngDcinNo=69;strType=T69"}
        Yield {"ProcessDescRetrieve", "BLoadProcessDesc", "strOrderId=74"}
        ' intType is sent as "750" and must appear both in the procedure's parameters and among
        ' the returned values.
        Yield {"ProcessUpdateClose", "KProcessUpdateClose", "lngOrderID=75;intType=750"}
        Yield {"PurUpd", "kPurchaseUpdate", "lngPONo=76"}
        Yield {"KRateRet", "kRateRet", "lngOrderID=77"}
        Yield {"RecUpd", "kReceiptUpdate", "lngRecNo=78"}
        Yield {"StockCheck", "KFabIssueStockCheck", "lngIssNo=79;lngWONo=790;OpType=O79"}
    End Function

    <Theory, MemberData(NameOf(Retrievals))>
    Public Sub Retrieval_sends_its_arguments_and_returns_the_rows_of_its_procedure(method As String, proc As String, spec As String)
        ' The count is taken relative to before the call. Other tests in this class call the same
        ' procedures (rPoTaxPoDtlRet twice in this theory alone), so an absolute count would
        ' depend on test order.
        Dim before = Site.CallsOf(proc).Count
        Dim result = Site.Call("WovenService", method, Args(spec))
        ' Exactly one more call proves the method reaches its procedure once, neither skipping it
        ' nor calling it twice.
        Assert.Equal(before + 1, Site.CallsOf(proc).Count)
        ' Only parameter values are compared, not their names, so a sent value is found whatever
        ' parameter it reached.
        Dim reached = Site.LastCall(proc).Values.ToList()
        ' Only leaf elements are collected, so a value nested at any depth of the returned rows
        ' counts, while container elements do not add their concatenated text.
        Dim returned = result.Descendants().Where(Function(d) Not d.HasElements).Select(Function(d) d.Value).ToList()
        For Each v In Sent(spec)
            ' Each sent value must reach the last call of the procedure.
            Assert.Contains(v, reached)
            ' The same value must also appear in the rows the method returned, so a method that
            ' drops the procedure's answer fails here.
            Assert.Contains(v, returned)
        Next
        If proc = "rPoTaxPoDtlRet" Then Assert.Equal("T", Site.LastCall(proc)("@PoType"))
    End Sub

    ' ---- Deletion jobs: the balance update (flag 0) runs first where the method has one, then the delete.
    Public Shared Iterator Function Deletions() As IEnumerable(Of Object())
        ' DelWoIns has no balance procedure. Its empty updateProc skips the IntType check, and its
        ' type "N" makes the check at the end of the theory read @Type from rWoInsDelete.
        Yield {"DelWoIns", "rWoInsDelete", "", "lngWoNo=90;~strType=78", "N"}
        Yield {"DeleteIssue", "kFabIssueDel", "kFabIssUpdate", "lngIssNo=91;lngWONo=910", ""}
        ' DeleteQc appears twice: a Type of 0 picks kTrimQcUpdate, and a Type of 1 picks
        ' kMultiTrimQcUpdate. The value itself is marked "~", so the test proves the choice
        ' through which procedure received the numbers.
        Yield {"DeleteQc", "kTrimQcDel", "kTrimQcUpdate", "lngQCNo=92;lngRecNo=920;~Type=0", ""}
        Yield {"DeleteQc", "kTrimQcDel", "kMultiTrimQcUpdate", "lngQCNo=93;lngRecNo=930;~Type=1", ""}
        ' DeleteReceipt and DeleteReturn follow the same split: Type 0 goes to the single update
        ' procedure, and Type 1 goes to the Multi one.
        Yield {"DeleteReceipt", "kTrimRecDel", "kTrimRecUpdate", "lngRecNo=94;lngPONo=940;~Type=0", ""}
        Yield {"DeleteReceipt", "kTrimRecDel", "kMultiTrimRecUpdate", "lngRecNo=95;lngPONo=950;~Type=1", ""}
        Yield {"DeleteReturn", "kFabReturnDel", "kFabRetUpdate", "lngRetNo=96;lngRecNo=960;~Type=0", ""}
        Yield {"DeleteReturn", "kFabReturnDel", "kMultiFabRetUpdate", "lngRetNo=97;lngRecNo=970;~Type=1", ""}
    End Function

    <Theory, MemberData(NameOf(Deletions))>
    Public Sub Deletion_updates_the_balances_and_deletes_the_document(method As String, proc As String, updateProc As String, spec As String, type As String)
        ' Every deletion in the list returns empty text.
        Dim result = Site.Call("WovenService", method, Args(spec))
        Assert.Equal("", result.Value)
        ' The parameters of the delete and the update are pooled, so each sent number may reach
        ' either procedure. For example, lngWONo=910 can go to kFabIssUpdate rather than
        ' kFabIssueDel.
        Dim reached = Site.LastCall(proc).Values.Concat(Site.LastCall(updateProc).Values).ToList()
        For Each v In Sent(spec)
            Assert.Contains(v, reached)
        Next
        ' IntType 0 is the reversing flag. Saves book with 1, edits send 0 and then 1, and deletes
        ' send only 0.
        If updateProc <> "" Then Assert.Equal("0", Site.LastCall(updateProc)("@IntType"))
        If type <> "" Then Assert.Equal(type, Site.LastCall(proc)("@Type")) ' a char goes over SOAP as its code: 78 is "N"
    End Sub

    ' ---- Save jobs: a new document is numbered by its header procedure and its detail rows are saved under that number.
    <Fact>
    Public Sub KBudgetSave_saves_a_new_budget_with_its_fabric_trim_and_process_rows()
        ' A new budget is posted with BudgetNo 0 and Optype "New". The returned text is the number
        ' the header procedure gave it, and every detail row must then carry that number.
        Dim no = Save("KBudgetSave", "xmlDoc",
            R("tblBudgetHdr", "OrderId Cur ExRate ArrivedPrice BudgetDt FabricCost TrimCost ProcessCost OverHeadPer OverHead RejectionPer Rejection InterestPer Interest Freight OthExp ProfitPer Profit AgentComPer AgentCom AdjOper AdjValue Remarks IPONO Style Type",
              "Optype", "New", "BudgetNo", 0, "OrderId", 501, "Style", "ST-501", "FabricCost", 12.5),
            R("tblBFabricDtl", "ItemID Estqty Rate Amount SPNO SLNO OpType", "ItemID", 502),
            R("tblBTrimDtl", "ItemID Estqty Rate Amount SPNO SLNO OpType", "ItemID", 503),
            R("tblBProcDtl", "Process ProcessID Amount SLNO OpType", "Process", "Wash 504"))
        ' The header procedure has the same name as the web method. R fills the header's other
        ' columns with "1".
        Dim hdr = Site.LastCall("KBudgetSave")
        ' OrderId 501 reaches the header as "@OrderID", so the parameter name and the posted
        ' column differ only in case.
        Assert.Equal("501", hdr("@OrderID"))
        Assert.Equal("ST-501", hdr("@Style"))
        Assert.Equal("12.5", hdr("@FabricCost"))
        ' CLng throws on non-numeric text, so this also requires a plain number as the result. It
        ' must be above 0, not the posted 0.
        Assert.True(CLng(no) > 0)
        ' Array equality compares element by element: the fabric row is saved under the new budget
        ' number with its own ItemID 502.
        Assert.Equal({no, "502"}, {Site.LastCall("kBudgetFabricDtl")("@BudgetNo"), Site.LastCall("kBudgetFabricDtl")("@ItemID")})
        Assert.Equal({no, "503"}, {Site.LastCall("kBudgetTrimDtl")("@BudgetNo"), Site.LastCall("kBudgetTrimDtl")("@ItemID")})
        Assert.Equal({no, "Wash 504"}, {Site.LastCall("kBudgetProcessDtl")("@BudgetNo"), Site.LastCall("kBudgetProcessDtl")("@Process")})
    End Sub

    <Fact>
    Public Sub VGarmentBILLSave_returns_the_bill_and_serial_numbers_and_saves_the_rows_under_the_bill()
        ' The header is posted with BillNo 0 and SBillNo 0. The method answers with two numbers
        ' joined by "~".
        Dim result = Save("VGarmentBILLSave", "xmlDoc",
            R("tblBillHdr", "billDt PINO PIDt PIAmt PaymentTerms BillAmt AmtDiff EnteredBy PassedBy CheckedBY VendorID CompanyID Type ProcessID Finyear",
              "BillNo", 0, "SBillNo", 0, "OpType", "New", "Remarks", "garment bill 511", "PINO", "PI-511"),
            R("tblBillDtl", "SLNO DcInNo DcinSlNo PoNo PoSlNo Rate Amount BillQty Remarks OpType", "DcInNo", 512, "BillQty", 513))
        Dim hdr = Site.LastCall("VGarmentBillPassHdrSave")
        Assert.Equal({"garment bill 511", "PI-511"}, {hdr("@Remarks"), hdr("@PINO")})
        ' Splitting "no~serial" must give exactly two parts. Only the first, the bill number, is
        ' traced into the detail row below.
        Dim nos = result.Split("~"c)
        Assert.Equal(2, nos.Length)
        Dim dtl = Site.LastCall("VGarmentBillPassDtlSave")
        ' Detail row values DcInNo 512 and BillQty 513 must arrive unchanged beside the new bill
        ' number.
        Assert.Equal({nos(0), "512", "513"}, {dtl("@BillNo"), dtl("@DcInNo"), dtl("@BillQty")})
    End Sub

    <Fact>
    Public Sub kProcBILLSave_numbers_a_new_process_bill_and_saves_its_rows()
        ' kProcBILLSave returns the bill number itself, unlike VGarmentBILLSave, which returns two
        ' numbers.
        Dim no = Save("kProcBILLSave", "xmlDoc",
            R("tblBillHdr", "SBillNo Finyear billDt PINO PIDt PIAmt PaymentTerms BillAmt AmtDiff EnteredBy PassedBy CheckedBY VendorID CompanyID Type ProcessID",
              "BillNo", 0, "OpType", "New", "Remarks", "process bill 521"),
            R("tblBillDtl", "SLNO DcinNO DcinSLNO ItemID Billqty Rate Amount SpNo Remarks OpType", "ItemID", 522))
        Assert.Equal("process bill 521", Site.LastCall("kProcBillHdrSave")("@Remarks"))
        Assert.Equal({no, "522"}, {Site.LastCall("kProcBillDtlsave")("@BillNo"), Site.LastCall("kProcBillDtlsave")("@ItemID")})
    End Sub

    <Fact>
    Public Sub GarProcessPOSave_saves_the_order_its_rows_and_updates_the_purchase_process()
        ' Besides the header and detail rows, the garment process order also updates the purchase
        ' process under the same number.
        Dim no = Save("GarProcessPOSave", "xmlDoc",
            R("tblPoHdr", "PurNo Finyear PoDt DelDt ProcessID RefNo DeliverTo Remarks VendorID CompanyID Amount Type AppUserID Approved AppDt",
              "PoNo", 0, "OpType", "New", "ProcessDesc", "Garment wash 531"),
            R("tblPoDtl", "SLNO WONO ItemDesc Qty Rate Amount Unit OpType DcOutQty DcInQty RetQty", "color", "Navy 532"))
        Assert.Equal("Garment wash 531", Site.LastCall("kGProcPohdrSave")("@ProcessDesc"))
        ' The detail row posts "color" in lower case and the procedure receives it as "@Color", so
        ' the lookup uses the procedure's spelling.
        Assert.Equal({no, "Navy 532"}, {Site.LastCall("kGProcPurDtlSave")("@PoNo"), Site.LastCall("kGProcPurDtlSave")("@Color")})
        ' UpdateTblPurProc must run with the new order number. The delete test near the end shows
        ' it does not run for OpType "Delete".
        Assert.Equal(no, Site.LastCall("UpdateTblPurProc")("@PoNo"))
    End Sub

    <Fact>
    Public Sub ProcessPOSave_numbers_a_new_process_order_and_saves_its_rows()
        Dim no = Save("ProcessPOSave", "xmlDoc",
            R("tblPoHdr", "PurNo Finyear PoDt DelDt ProcessID RefNo DeliverTo Remarks VendorID CompanyID Amount Type AppUserID Approved AppDt",
              "PoNo", 0, "OpType", "New", "ProcessDesc", "Dyeing 541"),
            R("tblPoDtl", "SLNO OrderId SPNO fabID ItemDesc Qty Rate Amount DcOutQty DcInQty ShrinkQty Unit OpType", "color", "Red 542"))
        ' ProcessPOSave writes header and detail rows but makes no UpdateTblPurProc check, unlike
        ' the garment variant.
        Assert.Equal("Dyeing 541", Site.LastCall("kProcPohdrSave")("@ProcessDesc"))
        Assert.Equal({no, "Red 542"}, {Site.LastCall("kProcPurDtlSave")("@PoNo"), Site.LastCall("kProcPurDtlSave")("@Color")})
    End Sub

    <Fact>
    Public Sub LOTSave_closes_the_lot_of_a_work_order()
        ' LOTSave answers with empty text. The posted OpType "Close" and the ship quantity pass
        ' straight to kLOTSAVE.
        Dim result = Save("LOTSave", "xmlDoc",
            R("tblLOT", "GarCons BOMREC BOMISS BOMBAL ISSCUT ISSQTY ISSBAL SEWQTY SEWBAL CHECKQTY CHECKBAL FINQTY FINBAL SHIPQTY SHIPBAL SampQty LineReject TotShipQty BalQty Fresh Defect WashReject FinReject Incomplete QSampPcs FinGoodPcs OTotQty",
              "WONO", 551, "SHIPQTY", 552, "OpType", "Close"))
        Assert.Equal("", result)
        Dim lot = Site.LastCall("kLOTSAVE")
        Assert.Equal({"551", "552", "Close"}, {lot("@WONO"), lot("@SHIPQTY"), lot("@OpType")})
    End Sub

    <Fact>
    Public Sub MachDCINSave_numbers_a_machine_dc_in_and_saves_its_machines()
        ' The document argument is named as each method declares it, "xmldoc" here, since Save
        ' passes docName as the argument name.
        Dim no = Save("MachDCINSave", "xmldoc",
            R("tblDcHdr", "DcOutNo DcInDt UserID", "DcInNo", 0, "OpType", "New", "Remarks", "machines back 561"),
            R("tblDcDtl", "SLNO SrNo Remarks OpType", "MachineID", 562))
        Assert.Equal("machines back 561", Site.LastCall("kMDCInhdrsave")("@Remarks"))
        Assert.Equal({no, "562"}, {Site.LastCall("kMDCInDtlSave")("@DcInNo"), Site.LastCall("kMDCInDtlSave")("@MachineID")})
    End Sub

    <Fact>
    Public Sub MachDCOutSave_numbers_a_machine_dc_out_and_saves_its_machines()
        ' MachDCOutSave takes a second argument, strType "M", alongside the document. Save cannot
        ' pass it, so the call is built directly.
        Dim no = Site.Call("WovenService", "MachDCOutSave", Site.Doc("xmldoc",
            R("tblDcHdr", "DcOutDt FromUnit Remarks UserID CarriedBy", "DcOutNo", 0, "OpType", "New", "ToUnit", 571, "Transport", "Van 571"),
            R("tblDcDtl", "FromUnit toUnit SLNO SrNo Remarks OpType RowType", "MachineID", 572)), Site.Arg("strType", "M")).Value
        Dim hdr = Site.LastCall("kMDCOuthdrsave")
        ' ToUnit 571 and Transport "Van 571" come from pairs; R fills the other header columns
        ' with "1".
        Assert.Equal({"571", "Van 571"}, {hdr("@ToUnit"), hdr("@Transport")})
        Assert.Equal({no, "572"}, {Site.LastCall("kMDCOutDtlSave")("@DcOutNo"), Site.LastCall("kMDCOutDtlSave")("@MachineID")})
    End Sub

    <Fact>
    Public Sub MachineMasterSave_saves_a_machine()
        ' A machine is a single row. The method returns empty text, and the posted OpType "New"
        ' reaches HMachineMaster unchanged.
        Dim result = Save("MachineMasterSave", "XmlDoc",
            R("tblMachineMst", "MachTypeId MachineId Way PurchaseDt ExpDt Store", "OpType", "New", "MachineName", "Overlock 581", "Brand", "Juki", "Model", "MO-581"))
        Assert.Equal("", result)
        Dim m = Site.LastCall("HMachineMaster")
        Assert.Equal({"Overlock 581", "Juki", "MO-581", "New"}, {m("@MachineName"), m("@Brand"), m("@Model"), m("@OpType")})
    End Sub

    <Fact>
    Public Sub MachineServiceSave_saves_the_service_and_its_parts_under_the_service_number()
        ' The service header is posted with ServiceId 0 and two part rows. The method returns
        ' empty text, so the new number is checked through the part rows instead.
        Dim result = Save("MachineServiceSave", "xmlDoc",
            R("tblServiceHdr", "ServiceDate RequestId RespPerId ServPerId", "ServiceId", 0, "OpType", "New", "TotalCost", 591),
            R("tblServiceDtl", "UnitId LineId MachineId PartId DescId Nos Cost ServiceType Remarks", "RefNo", "REF-592"),
            R("tblServiceDtl", "UnitId LineId MachineId PartId DescId Nos Cost ServiceType Remarks", "RefNo", "REF-593"))
        Assert.Equal("", result)
        Assert.Equal("591", Site.LastCall("HMachServiceHdrSave")("@TotalCost"))
        ' The last two detail calls, in call order, must follow document order: REF-592 first,
        ' then REF-593.
        Dim parts = Site.LastCalls("HMachServiceDtlSave", 2)
        Assert.Equal({"REF-592", "REF-593"}, parts.Select(Function(p) p("@RefNo")))
        ' Both parts share one ServiceId, and it is not the posted 0, so the header's new number
        ' replaced it in each part.
        Assert.Single(parts.Select(Function(p) p("@ServiceId")).Distinct())
        Assert.NotEqual("0", parts(0)("@ServiceId"))
    End Sub

    <Fact>
    Public Sub MachineTypeSave_saves_a_machine_type()
        ' The Table value "T" is a pair, while the column list adds only MachineId as "1".
        Dim result = Save("MachineTypeSave", "XmlDoc", R("tblMachineType", "MachineId", "Machine", "Flatlock 601", "OpType", "New", "Table", "T"))
        Assert.Equal("", result)
        Dim m = Site.LastCall("HMachineType")
        Assert.Equal({"Flatlock 601", "New", "T"}, {m("@Machine"), m("@OpType"), m("@Table")})
    End Sub

    <Fact>
    Public Sub JobCompSave_saves_the_completion_of_a_sample_job()
        ' JobCompSave also takes a file path argument. No assertion is made about files here, only
        ' about the row reaching kJobCompSave.
        Dim result = Site.Call("WovenService", "JobCompSave", Site.Doc("xmlDoc",
            R("tblJobCompMst", "JobStartDate JCompDate JStorage OpType", "SampNo", 611, "Status", "Done", "JRemarks", "packed 611")), Site.Arg("StrFilePathName", "")).Value
        Assert.Equal("", result)
        Dim j = Site.LastCall("kJobCompSave")
        Assert.Equal({"611", "Done", "packed 611"}, {j("@SampNo"), j("@Status"), j("@JRemarks")})
    End Sub

    <Fact>
    Public Sub JobSave_and_kJobSave_save_a_sample_job_and_its_process_rows()
        ' JobSave writes the job header through kJobSampSave. The process rows are saved by a
        ' separate method, kJobSave, which is called below with the same SampNo.
        Dim result = Site.Call("WovenService", "JobSave", Site.Doc("xmlDoc",
            R("tblJobMst", "JobDate AcceptedOn OpType", "SampNo", 621, "RevivedBy", "Anna")), Site.Arg("StrFilePathName", "")).Value
        Assert.Equal("", result)
        Assert.Equal({"621", "Anna"}, {Site.LastCall("kJobSampSave")("@SampNo"), Site.LastCall("kJobSampSave")("@RevivedBy")})
        Assert.Equal("", Save("kJobSave", "xmlDoc",
            R("tblJobDtl", "jobNo UserID StartFlag StartDate StartTime EndFlag EndDate EndTime Remarks OpType", "SampNo", 621, "SLNo", 1, "ProcDetails", "Cutting"),
            R("tblJobDtl", "jobNo UserID StartFlag StartDate StartTime EndFlag EndDate EndTime Remarks OpType", "SampNo", 621, "SLNo", 2, "ProcDetails", "Stitching")))
        ' Two detail rows yield two kJobDtlSave calls in document order, each carrying the SampNo
        ' 621 posted on its row.
        Dim rows = Site.LastCalls("kJobDtlSave", 2)
        Assert.Equal({"Cutting", "Stitching"}, rows.Select(Function(r) r("@ProcDetails")))
        Assert.Equal({"621", "621"}, rows.Select(Function(r) r("@SampNo")))
    End Sub

    <Fact>
    Public Sub ProcDCInSave_numbers_a_process_dc_in_and_updates_the_order_balance()
        ' The process DC in has three tables: header, detail and takka rows. The detail and takka
        ' rows are saved under the new number, and the order balance is then booked with IntType
        ' 1.
        Dim no = Save("ProcDCInSave", "xmldoc",
            R("tblDcHdr", "Finyear VendorID DcInDt CompanyId UserID ProcessID Type CurrUnit CType", "DcInNo", 0, "OpType", "New", "Remarks", "proc in 631", "sDcInNo", "DC/631"),
            R("tblDcDtl", "DcInSLNO SDcOutNo PoNo POSlNo SpNo ITemID ExcessQty ShrinkQty RetQty Unit OpType", "DcQty", 632),
            R("tblProcInTakkaDtl", "DcInSlNo TotalTakka TotalQty TakkaSno OpType", "Shade", "B633"))
        ' The posted column "sDcInNo" reaches the procedure as "@sDCInNo".
        Assert.Equal({"proc in 631", "DC/631"}, {Site.LastCall("kPDCInhdrsave")("@Remarks"), Site.LastCall("kPDCInhdrsave")("@sDCInNo")})
        Assert.Equal({no, "632"}, {Site.LastCall("kPDCInDtlSave")("@DcInNo"), Site.LastCall("kPDCInDtlSave")("@DcQty")})
        Assert.Equal({no, "B633"}, {Site.LastCall("kFabDCINTakaSave")("@DcInNo"), Site.LastCall("kFabDCINTakaSave")("@Shade")})
        ' IntType 1 books the new receipt against the order. The edit tests later show a 0 sent
        ' first to reverse the old one.
        Assert.Equal({no, "1"}, {Site.LastCall("kPDCInUpdate")("@DcInNO"), Site.LastCall("kPDCInUpdate")("@IntType")})
    End Sub

    <Fact>
    Public Sub ProcDCOutSave_numbers_a_process_dc_out_and_updates_the_order_balance()
        ' ProcDCOutSave takes strType "P" next to the document, so it is called directly rather
        ' than through Save.
        Dim no = Site.Call("WovenService", "ProcDCOutSave", Site.Doc("xmldoc",
            R("tblDcHdr", "sDcOutNo Finyear VendorID DcOutDt CompanyId UserID ProcessID type CurrUnit CType", "DcOutNo", 0, "OpType", "New", "Remarks", "proc out 641"),
            R("tblDcDtl", "DcSLNO PoNo POSlNo SpNo ITemID Unit OpType", "DcQty", 642),
            R("tblProcOutTakkaDtl", "DcSlNo TotalTakka TotalQty TakkaSno OpType", "Shade", "B643")), Site.Arg("strType", "P")).Value
        Assert.Equal("proc out 641", Site.LastCall("kPDCOuthdrsave")("@Remarks"))
        Assert.Equal({no, "642"}, {Site.LastCall("kPDCOutDtlSave")("@DcOutNo"), Site.LastCall("kPDCOutDtlSave")("@DcQty")})
        Assert.Equal({no, "B643"}, {Site.LastCall("kFabDCOUTTakaSave")("@DcOutNo"), Site.LastCall("kFabDCOUTTakaSave")("@Shade")})
        ' The balance update follows the same rule as DC in: the new number with IntType 1.
        Assert.Equal({no, "1"}, {Site.LastCall("kPDCOUTUpdate")("@DcOutNO"), Site.LastCall("kPDCOUTUpdate")("@IntType")})
    End Sub

    <Fact>
    Public Sub ProdDCInSave_numbers_a_garment_process_dc_in_and_updates_the_balance()
        ' The garment process DC in has no takka table, and its balance goes through
        ' kGPDCInUpdate.
        Dim no = Save("ProdDCInSave", "xmldoc",
            R("tblDcHdr", "Finyear VendorID DcInDt CompanyId UserID ProcessID Type CurrUnit cType", "DcInNo", 0, "OpType", "New", "Remarks", "garment in 651", "sDcInNo", "DC/651"),
            R("tblDcDtl", "DcInSLNO SDcOutNo PoNo SlNo RetQty Unit OpType", "DcQty", 652))
        Assert.Equal({"garment in 651", "DC/651"}, {Site.LastCall("kGPDCInhdrsave")("@Remarks"), Site.LastCall("kGPDCInhdrsave")("@sDCInNo")})
        Assert.Equal({no, "652"}, {Site.LastCall("kGPDCInDtlSave")("@DcInNo"), Site.LastCall("kGPDCInDtlSave")("@DcQty")})
        Assert.Equal({no, "1"}, {Site.LastCall("kGPDCInUpdate")("@DcInNO"), Site.LastCall("kGPDCInUpdate")("@IntType")})
    End Sub

    <Fact>
    Public Sub ProdDCOutSave_numbers_a_garment_process_dc_out_and_updates_the_balance()
        ' The garment process DC out mirrors the DC in: header, detail rows under the new number,
        ' then the balance with IntType 1.
        Dim no = Save("ProdDCOutSave", "xmldoc",
            R("tblDcHdr", "Finyear sDcOutNo VendorID DcOutDt CompanyId UserID ProcessID type CurrUnit Ctype", "DcOutNo", 0, "OpType", "New", "Remarks", "garment out 661"),
            R("tblDcDtl", "DcSLNO PoNo SlNo Unit OpType", "DcQty", 662))
        Assert.Equal("garment out 661", Site.LastCall("kGPDCOuthdrsave")("@Remarks"))
        Assert.Equal({no, "662"}, {Site.LastCall("kGPDCOutDtlSave")("@DcOutNo"), Site.LastCall("kGPDCOutDtlSave")("@DcQty")})
        Assert.Equal({no, "1"}, {Site.LastCall("kGPDCOUTUpdate")("@DcOutNO"), Site.LastCall("kGPDCOUTUpdate")("@IntType")})
    End Sub

    <Fact>
    Public Sub PurTC_replaces_the_terms_and_conditions_of_a_company()
        ' Two term rows for the same company and IndType. The method returns empty text.
        Dim result = Save("PurTC", "xmlDoc",
            R("tblTermsAndCond", "SLNO", "IndType", "PO", "CompanyID", 671, "Description", "Pay in 30 days", "IND", "1"),
            R("tblTermsAndCond", "SLNO", "IndType", "PO", "CompanyID", 671, "Description", "Deliver by sea", "IND", "2"))
        Assert.Equal("", result)
        ' Three calls are expected in order: one Delete carrying the company and type of the first
        ' row, then one Save per row. Posting the same terms twice therefore leaves one set rather
        ' than two.
        Dim calls = Site.LastCalls("kTermsAndCond", 3)
        Assert.Equal({"Delete", "Save", "Save"}, calls.Select(Function(c) c("@OpType")))
        Assert.Equal({"671", "PO"}, {calls(0)("@CompanyID"), calls(0)("@IndType")})
        ' Skip(1) drops the Delete call, so the descriptions are checked on the two Save calls in
        ' document order.
        Assert.Equal({"Pay in 30 days", "Deliver by sea"}, calls.Skip(1).Select(Function(c) c("@Description")))
    End Sub

    <Fact>
    Public Sub VehMOvSave_saves_each_vehicle_movement()
        ' The column list is shared by both rows, so only VehNo and the driver differ between
        ' them.
        Dim cols = "VehTranId VOT VIT DriverID Prog Traveller TravellerID TranType Type TotHrs SecId VehMDt VEHINDT StartKM EndKM FuelRefil Mode"
        Dim result = Save("VehMOvSave", "XmlDoc", R("tblVehMov", cols, "VehNo", "TN-681", "Driver", "Ravi"), R("tblVehMov", cols, "VehNo", "TN-682", "Driver", "Mani"))
        Assert.Equal("", result)
        ' Each vehicle row makes its own MsaveVehmov call, in document order.
        Dim calls = Site.LastCalls("MsaveVehmov", 2)
        Assert.Equal({"TN-681", "TN-682"}, calls.Select(Function(c) c("@VehNo")))
        Assert.Equal({"Ravi", "Mani"}, calls.Select(Function(c) c("@Driver")))
    End Sub

    ' ---- Jobs of several methods, run as their users do: save, then retrieve, then delete.
    Private Const DcInHdr = "DcOutNo Finyear VehicleNo DcInDt WoNo WoDt VendorId CompanyId UserId Cancelled SupDcNo SupDcDt Closed Type Currunit CType Secid SecApp SecComents VehPer Person Department Ret Procdesc"
    Private Const DcOutHdr = "Finyear VehicleNo DcOutDt WoNo WoDt VendorId CompanyId Ret UserId Cancelled IsProcess ProcDesc Closed Type Secid SecApp SecComents VehPer Person Department Dcinno CurrUnit CType"

    <Fact>
    Public Sub Dc_in_is_saved_retrieved_and_cancelled()
        ' A new DC in is posted with DcInNo 0 and SDcInNo 0. The result is the new DC in number.
        Dim no = Save("SaveDcIn", "XmlDoc",
            R("tblDcInHdr", DcInHdr, "DcInNo", 0, "SDcInNo", 0, "OpType", "New", "Remarks", "dc in 701", "DcOutNo", 700),
            R("tblDcInDtl", "OutSno InSno ItemType nQty Unit Rate", "ItemDesc", "Cones 702"))
        Assert.Equal({"dc in 701", "700"}, {Site.LastCall("SSaveDcInhdr")("@Remarks"), Site.LastCall("SSaveDcInhdr")("@DcOutNo")})
        Dim dtl = Site.LastCall("SSaveDcindtl")
        ' The detail row posts no DcOutNo, yet its call must carry the header's 700, so the header
        ' value is passed down to each detail.
        Assert.Equal({"700", "Cones 702", "New"}, {dtl("@DcOutNo"), dtl("@ItemDesc"), dtl("@OpType")})
        ' Saving books the DC in with Type "2" under the detail's DcInNo. The cancel below sends
        ' Type "1" for the same number.
        Assert.Equal({dtl("@DcInNo"), "2"}, {Site.LastCall("SUpdateDcIndtl")("@DcInNo"), Site.LastCall("SUpdateDcIndtl")("@Type")})
        Assert.True(CLng(no) > 0)
        ' RetDcIn must return a single DcInNo element holding the saved number.
        Assert.Equal(no, Site.Call("WovenService", "RetDcIn", Site.Arg("DcInNo", no)).Descendants("DcInNo").Single().Value)
        Assert.Equal(no, Site.LastCall("SDcInRet")("@DcInNo"))
        ' Cancelling returns empty text. It first undoes the booking with Type "1", then hands the
        ' number and the reason to SDcInDel.
        Assert.Equal("", Site.Call("WovenService", "DeleteDcIN", Site.Arg("DcInNo", no), Site.Arg("Remarks", "returned twice")).Value)
        Assert.Equal({no, "1"}, {Site.LastCall("SUpdateDcIndtl")("@DcInNo"), Site.LastCall("SUpdateDcIndtl")("@Type")})
        Assert.Equal({no, "returned twice"}, {Site.LastCall("SDcInDel")("@DcInNo"), Site.LastCall("SDcInDel")("@Remarks")})
    End Sub

    <Fact>
    Public Sub Dc_out_is_saved_retrieved_and_cancelled()
        ' DcOutHdr has no DcOutNo column; the pair supplies DcOutNo 0 for a new DC out.
        Dim no = Save("SaveDcOut", "XmlDoc",
            R("tblDcOutHdr", DcOutHdr, "DcOutNo", 0, "SDcoutNo", 0, "OpType", "New", "Remarks", "dc out 711"),
            R("tblDcOutDtl", "OutSno ItemType nQty Unit RetQty Rate insno", "ItemDesc", "Needles 712"))
        Assert.Equal("dc out 711", Site.LastCall("rDcOutHdrSave")("@Remarks"))
        Assert.Equal("Needles 712", Site.LastCall("rDcOutDtlSave")("@ItemDesc"))
        Assert.True(CLng(no) > 0)
        ' RetDcOut takes a condition, and the returned rows must echo it in a Cond element beside
        ' the DC out number.
        Dim found = Site.Call("WovenService", "RetDcOut", Site.Arg("DcOutNo", no), Site.Arg("cond", "Open"))
        Assert.Equal({no, "Open"}, {found.Descendants("DcOutNo").Single().Value, found.Descendants("Cond").Single().Value})
        ' insno is sent as the number 3 and reaches rDcOutDel as "3", together with the number and
        ' the reason.
        Assert.Equal("", Site.Call("WovenService", "DeleteDcOut", Site.Arg("DcOutNo", no), Site.Arg("Remarks", "not sent"), Site.Arg("insno", 3)).Value)
        Dim del = Site.LastCall("rDcOutDel")
        Assert.Equal({no, "not sent", "3"}, {del("@DcoutNo"), del("@Remarks"), del("@insno")})
    End Sub

    <Fact>
    Public Sub General_master_is_saved_with_its_banks_and_categories_then_listed()
        ' A new account is posted with AccId 0 and one bank row and one category row. The method
        ' returns empty text.
        Dim result = Save("rGenMstSave", "xmlDoc",
            R("tblGenMst", "ShCode Addr1 Addr2 Addr3 Area City State Country Pincode Tel Cell Fax Person MailId WebSite STaxNo CTaxNo AreaCode IACNo SBINo RegNo UnitPerProd STINNo Type SwiftCode EUROIBANCode GBPIBANCode USDIBANCode AccNo VATNo CompanyId",
              "AccId", 0, "OpType", "New", "AccName", "Loom House 721", "AccType", "S"),
            R("tblBankAssignDtl", "CompanyId BuyerId Slno", "BankId", 722),
            R("tblCategoryAssignDtl", "AccType", "CatId", 723))
        Assert.Equal("", result)
        Assert.Equal("Loom House 721", Site.LastCall("rGenMstSave")("@AccName"))
        Dim bank = Site.LastCall("RSaveBankAssign"), cat = Site.LastCall("RSaveCategoryAssign")
        Assert.Equal("722", bank("@BankId"))
        Assert.Equal("723", cat("@CatId"))
        ' The bank and category rows carry the same GenId, and it is not the posted 0, so both are
        ' saved under the account's new id.
        Assert.Equal(bank("@GenId"), cat("@GenId"))
        Assert.NotEqual("0", bank("@GenId"))
        ' RepGenMst passes the condition text through unchanged to ARepGenMst and echoes it in the
        ' result.
        Dim list = Site.Call("WovenService", "RepGenMst", Site.Arg("cond", "AccType='S'"))
        Assert.Equal("AccType='S'", list.Descendants("Cond").Single().Value)
        Assert.Equal("AccType='S'", Site.LastCall("ARepGenMst")("@Cond"))
    End Sub

    <Fact>
    Public Sub General_purchase_is_saved_with_its_rows_and_taxes_then_retrieved()
        Dim tax = "TaxName2 PoType TaxPer1 TaxPer2 TaxAmt1 TaxAmt2 SlNo"
        ' Both tax rows go to rPoTaxDtlSave. The last call must be the second row ("CST"), so rows
        ' are saved in document order.
        Dim no = Save("kGenPurSave", "xmlDoc",
            R("tblFabPurHdr", "PurNo FinYear PoDt DelDt Potype VendorID Reference CompanyID PurType BDetails MDetails PDestination POrigin FShip1 FShip2 FPMTBY FTerms FpTransmit FMode Curr Source ProcessPoNo TaxID SurPer TaxPer TaxAmt SurAmt NetAmt TotAmt ToUnit Type OrderID SampNo ExRate ETA ETD PartShip TranShip ExcessQty DrawBack TestRpt BankID Process ToSupp EntryId",
              "PONo", 0, "OpType", "New", "Remarks", "general po 731"),
            R("tblGreyPurDtl", "POSLNO SPNO SALLOW WALLOW Rate nQty Amount Unit SDelDt OpType", "FabID", 732),
            R("tblPoTaxDtl", tax, "TaxName1", "VAT"), R("tblPoTaxDtl", tax, "TaxName1", "CST"))
        Assert.Equal("general po 731", Site.LastCall("kGenPurHdr")("@Remarks"))
        Assert.Equal({no, "732"}, {Site.LastCall("kGenPurDtlsave")("@PONo"), Site.LastCall("kGenPurDtlsave")("@FabID")})
        Assert.Equal({no, "CST"}, {Site.LastCall("rPoTaxDtlSave")("@PoNo"), Site.LastCall("rPoTaxDtlSave")("@TaxName1")})
        ' GenPurRet is called with the new number and must return it in a single PONO element.
        Assert.Equal(no, Site.Call("WovenService", "GenPurRet", Site.Arg("lngPoNo", no)).Descendants("PONO").Single().Value)
        Assert.Equal(no, Site.LastCall("kGenPurRet")("@PONO"))
    End Sub

    <Fact>
    Public Sub Other_purchase_is_saved_with_its_rows_and_taxes_then_retrieved_and_printed()
        Dim tax = "TaxName2 PoType TaxPer1 TaxPer2 TaxAmt1 TaxAmt2 SlNo"
        ' The other purchase has the same shape as the general one: header, detail rows and two
        ' tax rows under the new PONo.
        Dim no = Save("kOthPurSave", "xmlDoc",
            R("tblOthPurHdr", "PoDt DelDt Potype VendorID CompanyID PurType Curr TaxID SurPer TaxPer TaxAmt SurAmt NetAmt TotAmt ToUnit Type",
              "PONo", 0, "OpType", "New", "Remarks", "other po 741"),
            R("tblOthPurDtl", "POSLNO TSPNO Rate nQty Amount Unit OpType", "TrimID", 742),
            R("tblPoTaxDtl", tax, "TaxName1", "VAT"), R("tblPoTaxDtl", tax, "TaxName1", "Excise"))
        Assert.Equal("other po 741", Site.LastCall("kOthPurHdr")("@Remarks"))
        Assert.Equal({no, "742"}, {Site.LastCall("kOthPurDtlsave")("@PONo"), Site.LastCall("kOthPurDtlsave")("@TrimID")})
        Assert.Equal({no, "Excise"}, {Site.LastCall("rPoTaxDtlSave")("@PoNo"), Site.LastCall("rPoTaxDtlSave")("@TaxName1")})
        Assert.Equal(no, Site.Call("WovenService", "OthPurRet", Site.Arg("lngPoNo", no)).Descendants("PONO").Single().Value)
        Assert.Equal(no, Site.LastCall("kOthPurRet")("@PONO"))
        ' Printing uses its own procedure, kOthPurPrint, and must return the same single PONO.
        Assert.Equal(no, Site.Call("WovenService", "OthPurPrint", Site.Arg("lngPoNo", no)).Descendants("PONO").Single().Value)
        Assert.Equal(no, Site.LastCall("kOthPurPrint")("@PONO"))
    End Sub

    ''' <summary>
    ''' Both method names must meet the same contract, and each row runs the whole theory once.
    ''' </summary>
    Public Shared Iterator Function OtherReceiptSaves() As IEnumerable(Of Object())
        Yield {"kOthRecSave"}
        Yield {"kOthRecSave1"}
    End Function

    <Theory, MemberData(NameOf(OtherReceiptSaves))>
    Public Sub Other_receipt_is_saved_against_its_order_then_retrieved(method As String)
        ' DCNO includes the method name, so each run's header can be told apart at kOthRecHdrSave.
        Dim no = Save(method, "xmlDoc",
            R("tblOthRecHdr", "RecsNo Finyear RecDt DcDt Remarks", "RecNo", 0, "PONO", 751, "DCNO", "DC-" & method, "OpType", "New"),
            R("tblOthRecDtl", "POSLNO TrimID RecSLNO Unit PONO OpType", "RecQty", 752))
        Assert.Equal({"751", "DC-" & method}, {Site.LastCall("kOthRecHdrSave")("@PONo"), Site.LastCall("kOthRecHdrSave")("@DcNo")})
        Assert.Equal({no, "752"}, {Site.LastCall("kOthRecDtlsave")("@RecNo"), Site.LastCall("kOthRecDtlsave")("@RecQty")})
        Dim upd = Site.LastCall("kOthRecUpdate")
        ' The booking update carries the new receipt number, IntType 1, and the order 751 taken
        ' from the header, since the detail row posts PONO only as "1".
        Assert.Equal({no, "1", "751"}, {upd("@RecNO"), upd("@IntType"), upd("@PONO")})
        ' OthRetEdit looks up by receipt number, and OthRetNew looks up by order number.
        Assert.Equal(no, Site.Call("WovenService", "OthRetEdit", Site.Arg("lngGrNo", no)).Descendants("RecNO").Single().Value)
        Assert.Equal("751", Site.Call("WovenService", "OthRetNew", Site.Arg("lngPoNo", 751)).Descendants("PONO").Single().Value)
        Assert.Equal("751", Site.LastCall("kOthRetNew")("@PONO"))
    End Sub

    <Fact>
    Public Sub Process_master_and_work_order_processes_are_saved_then_retrieved()
        ' ProcessMstSave returns empty text and passes the process name to zProcessMst.
        Assert.Equal("", Save("ProcessMstSave", "xmlDoc",
            R("tblProcessMst", "ProcessId ShCode Type JobWork POAllow RecAllow IssueAllow SpecName PoName RecName RetName QcName IssName PoApp GarmentType", "Process", "Embroidery 761", "OpType", "New")))
        Assert.Equal("Embroidery 761", Site.LastCall("zProcessMst")("@Process"))
        ' Two process rows for work order 762. R fills OpType with "1", since only WONO, SLNO and
        ' ProdProcessID are pairs.
        Assert.Equal("", Save("ProcessSave", "xmlDoc",
            R("tblProcHdr", "OpType", "WONO", 762, "SLNO", 1, "ProdProcessID", 11), R("tblProcHdr", "OpType", "WONO", 762, "SLNO", 2, "ProdProcessID", 12)))
        Dim calls = Site.LastCalls("kWOProcSave", 4)
        ' Four calls in order: a Delete carrying the first row's ProdProcessID 11, one call per
        ' row with the posted OpType "1", and a closing Update with ProdProcessID 0. All of them
        ' carry WONo 762.
        Assert.Equal({"Delete", "1", "1", "Update"}, calls.Select(Function(c) c("@OpType")))
        Assert.Equal({"11", "11", "12", "0"}, calls.Select(Function(c) c("@ProdProcessID")))
        Assert.All(calls, Sub(c) Assert.Equal("762", c("@WONo")))
        ' lngType 1 is sent to ProcessNew as well, but only the order id is traced here.
        Assert.Equal("762", Site.Call("WovenService", "ProcessNew", Site.Arg("lngOrderId", 762), Site.Arg("lngType", 1)).Descendants("OrderId").Single().Value)
        Assert.Equal("762", Site.LastCall("KProcessNew")("@OrderId"))
        Assert.Equal("763", Site.Call("WovenService", "ProcessEdit", Site.Arg("lngPoNo", 763), Site.Arg("lngType", 1)).Descendants("PoNo").Single().Value)
        ' ProcessEdit passes lngType through as "@lngType" beside the PoNo.
        Assert.Equal({"763", "1"}, {Site.LastCall("KProcessEdit")("@PoNo"), Site.LastCall("KProcessEdit")("@lngType")})
    End Sub

    <Fact>
    Public Sub Process_assignment_is_saved_retrieved_and_deleted()
        ' The Head row has an empty column list, so it carries only OrderId and Optype. Each
        ' tblProcessAssign row holds just a process id and a type.
        Assert.Equal("", Save("ProcessAssignSave", "XmlDoc",
            R("Head", "", "OrderId", 771, "Optype", "New"), R("tblProcessAssign", "", "ProcessID", 5, "Type", "F"), R("tblProcessAssign", "", "ProcessID", 6, "Type", "G")))
        Assert.Equal({"5", "6"}, Site.LastCalls("rProcessAssignSave", 2).Select(Function(c) c("@ProcessId")))
        ' After the rows are saved, the order is updated with Type "Y". Deleting the assignment
        ' later updates it with "N".
        Assert.Equal({"771", "Y"}, {Site.LastCall("rProcessAssignUpdate")("@OrderId"), Site.LastCall("rProcessAssignUpdate")("@Type")})
        Assert.Equal("771", Site.Call("WovenService", "ProcessAssignRet", Site.Arg("lngOrderId", 771)).Descendants("OrderId").Single().Value)
        Assert.Equal("771", Site.LastCall("rProcessAssignRet")("@OrderId"))
        ' The order id is sent as the string "771" here, and the procedure still receives "771".
        Assert.Equal("", Site.Call("WovenService", "ProcessAssignDelete", Site.Arg("lngOrderId", "771")).Value)
        Assert.Equal("771", Site.LastCall("rProcessAssignDelete")("@Orderid"))
        Assert.Equal({"771", "N"}, {Site.LastCall("rProcessAssignUpdate")("@OrderId"), Site.LastCall("rProcessAssignUpdate")("@Type")})
        ' tProcessAssignSave takes the order id on the row itself and writes one call per row,
        ' without a Head row.
        Assert.Equal("", Save("tProcessAssignSave", "XmlDoc", R("tblProcessAssign", "", "OrderID", 772, "ProcessID", 7, "Type", "F", "OpType", "New")))
        Dim t = Site.LastCall("tProcessAssignSave")
        Assert.Equal({"772", "7", "F", "New"}, {t("@Orderid"), t("@ProcessId"), t("@Type"), t("@OpType")})
        Assert.Equal("772", Site.Call("WovenService", "tProcessAssignRet", Site.Arg("OrderId", 772)).Descendants("OrderId").Single().Value)
        Assert.Equal("772", Site.LastCall("tProcessAssignRet")("@OrderId"))
    End Sub

    <Fact>
    Public Sub Purchase_is_retrieved_through_its_transfer_file_then_deleted()
        ' Purchase_Ret writes the rows to c:\Target Transaction Files\COMFile.xml and reads them back: the start makes the folder.
        Dim found = Site.Call("WovenService", "Purchase_Ret", Site.Arg("lngPoNo", 781))
        Assert.Equal("781", found.Descendants("PoNo").Single().Value)
        Assert.Equal("781", Site.LastCall("rPurRetreive")("@PoNo"))
        ' Purchase_Delete answers with a boolean, which comes back as the text "true".
        Assert.Equal("true", Site.Call("WovenService", "Purchase_Delete", Site.Arg("lngPoNo", 781)).Value)
        Assert.Equal("781", Site.LastCall("rPurDel")("@PoNo"))
    End Sub

    <Fact>
    Public Sub Purchase_plan_is_saved_with_its_reminder_mails_then_deleted()
        ' A mail detail row with Refid 790 is inserted first. The posted mail row has no Refid,
        ' yet its saved call must carry 790.
        Site.Query("INSERT INTO tblcmnfiremaildtl (Refid) VALUES (@p0)", 790)
        Dim plan = "PlanDt PlanPoDays PlanPoDt PlanFstRecDays PlanFstRecDt PlanSndRecDays PlanSndRecDt PoDeptRcdDt PurLockDt RcdUser Spno"
        Assert.Equal("", Save("PurPlanSave", "XmlDoc",
            R("tblPurPlanDtl", plan, "OrderId", 791, "Type", "F", "OpType", "Save", "ItemId", 11),
            R("tblPurPlanDtl", plan, "OrderId", 791, "Type", "F", "OpType", "Save", "ItemId", 12),
            R("tblcmnfiremaildtl", "slno RPerson SentBefore Sup", "TMail", "buyer@example.com"),
            R("tblcmnfiremailhdr", "Process RefType FMail Body DateToSent Remarks", "Subject", "PO due")))
        ' Each plan row gives one aPurPlanInsert call, in document order.
        Assert.Equal({"11", "12"}, Site.LastCalls("aPurPlanInsert", 2).Select(Function(c) c("@ItemId")))
        ' The plan save makes two aPurPlanDelete calls: "Del" and then "Upd".
        Assert.Equal({"Del", "Upd"}, Site.LastCalls("aPurPlanDelete", 2).Select(Function(c) c("@Optype")))
        Dim mail = Site.LastCall("mpsavefiremaildtl")
        ' Reftype "F791" is the plan Type "F" followed by the OrderId 791.
        Assert.Equal({"buyer@example.com", "790", "F791"}, {mail("@TMail"), mail("@Refid"), mail("@Reftype")})
        Assert.Equal("PO due", Site.LastCall("mpsavefiremailhdr")("@Subject"))
        Assert.Equal("", Site.Call("WovenService", "PurPlanDelete", Site.Arg("lngOrderId", 791), Site.Arg("StrType", "F")).Value)
        Dim del = Site.LastCall("aPurPlanDelete")
        ' PurPlanDelete passes the order, the type and the OpType "Del" to the same procedure the
        ' save uses.
        Assert.Equal({"791", "F", "Del"}, {del("@OrderId"), del("@Type"), del("@OpType")})
    End Sub

    ' ---- Error paths that the code checks: an empty document, missing detail tables, a missing optional table.
    <Fact>
    Public Sub KBudgetSave_of_a_document_without_tables_writes_nothing_and_returns_0()
        ' The count is taken first so the check below can prove the header procedure was not
        ' called.
        Dim before = Site.CallsOf("KBudgetSave").Count
        ' The document is passed as raw XML text, a bare Root with no tables. The method must
        ' answer "0" and write nothing.
        Assert.Equal("0", Site.Call("WovenService", "KBudgetSave", ("xmlDoc", "<Root />")).Value)
        Assert.Equal(before, Site.CallsOf("KBudgetSave").Count)
    End Sub

    ''' <summary>
    ''' Each row is a save method with only its header, plus the header and detail procedures used
    ''' to prove the detail procedure was skipped.
    ''' </summary>
    Public Shared Iterator Function HeaderOnlySaves() As IEnumerable(Of Object())
        Yield {"MachDCINSave", "xmldoc", R("tblDcHdr", "DcOutNo DcInDt UserID", "DcInNo", 0, "OpType", "New", "Remarks", "no machines 801"), "kMDCInhdrsave", "kMDCInDtlSave"}
        Yield {"kProcBILLSave", "xmlDoc", R("tblBillHdr", "SBillNo Finyear billDt PINO PIDt PIAmt PaymentTerms BillAmt AmtDiff EnteredBy PassedBy CheckedBY VendorID CompanyID Type ProcessID",
              "BillNo", 0, "OpType", "New", "Remarks", "no rows 802"), "kProcBillHdrSave", "kProcBillDtlsave"}
        Yield {"ProdDCOutSave", "xmldoc", R("tblDcHdr", "Finyear sDcOutNo VendorID DcOutDt CompanyId UserID ProcessID type CurrUnit Ctype", "DcOutNo", 0, "OpType", "New", "Remarks", "no rows 803"),
              "kGPDCOuthdrsave", "kGPDCOutDtlSave"}
    End Function

    <Theory, MemberData(NameOf(HeaderOnlySaves))>
    Public Sub Save_without_its_detail_table_saves_the_header_and_returns_its_number(method As String, docName As String, header As XElement, hdrProc As String, dtlProc As String)
        ' The detail call count is taken before the save and must be unchanged after it.
        Dim details = Site.CallsOf(dtlProc).Count
        Dim no = Save(method, docName, header)
        ' Without detail rows the header is still numbered. The result must be a positive number,
        ' not the posted 0.
        Assert.True(CLng(no) > 0)
        ' The Remarks value posted on the header must reach the header procedure.
        Assert.Equal(header.Element("Remarks").Value, Site.LastCall(hdrProc)("@Remarks"))
        Assert.Equal(details, Site.CallsOf(dtlProc).Count)
    End Sub

    <Fact>
    Public Sub ProcessSave_without_process_rows_writes_nothing()
        Dim before = Site.CallsOf("kWOProcSave").Count
        ' With no tblProcHdr rows, kWOProcSave is never called, not even for the Delete that opens
        ' a save with rows.
        Assert.Equal("", Save("ProcessSave", "xmlDoc", R("tblOther", "WONO")))
        Assert.Equal(before, Site.CallsOf("kWOProcSave").Count)
    End Sub

    <Fact>
    Public Sub General_master_without_banks_saves_its_categories_only()
        Dim banks = Site.CallsOf("RSaveBankAssign").Count
        ' This edits account 811. Its GenId is the posted AccId rather than a new number, and
        ' AccType is filled by R with "1".
        Assert.Equal("", Save("rGenMstSave", "xmlDoc",
            R("tblGenMst", "ShCode Addr1 Addr2 Addr3 Area City State Country Pincode Tel Cell Fax Person MailId WebSite STaxNo CTaxNo AreaCode IACNo SBINo RegNo UnitPerProd STINNo Type SwiftCode EUROIBANCode GBPIBANCode USDIBANCode AccNo VATNo CompanyId AccType",
              "AccId", 811, "OpType", "Edit", "AccName", "Dye Works 811"),
            R("tblCategoryAssignDtl", "AccType", "CatId", 812)))
        ' With no bank table, RSaveBankAssign is not called, while the category row is still saved
        ' under 811.
        Assert.Equal(banks, Site.CallsOf("RSaveBankAssign").Count)
        Assert.Equal({"811", "812"}, {Site.LastCall("RSaveCategoryAssign")("@GenId"), Site.LastCall("RSaveCategoryAssign")("@CatId")})
    End Sub

    ' ---- Rules the jobs rest on: an edit keeps its number and first reverses what the old document booked; a delete books nothing back.
    <Fact>
    Public Sub KBudgetSave_edit_keeps_the_posted_budget_number()
        ' An edit returns the posted BudgetNo 821 rather than a new number. A new budget returns a
        ' fresh positive one.
        Assert.Equal("821", Save("KBudgetSave", "xmlDoc",
            R("tblBudgetHdr", "OrderId Cur ExRate ArrivedPrice BudgetDt FabricCost TrimCost ProcessCost OverHeadPer OverHead RejectionPer Rejection InterestPer Interest Freight OthExp ProfitPer Profit AgentComPer AgentCom AdjOper AdjValue Remarks IPONO Style Type",
              "Optype", "Edit", "BudgetNo", 821),
            R("tblBProcDtl", "Process ProcessID Amount SLNO OpType", "ProcessID", 822)))
        Assert.Equal({"821", "822"}, {Site.LastCall("kBudgetProcessDtl")("@BudgetNo"), Site.LastCall("kBudgetProcessDtl")("@ProcessID")})
    End Sub

    <Fact>
    Public Sub Dc_in_edit_reopens_the_challan_and_replaces_its_rows()
        ' An edit of DC in 831 answers "0", not the number as a new save does.
        Assert.Equal("0", Save("SaveDcIn", "XmlDoc",
            R("tblDcInHdr", DcInHdr, "DcInNo", 831, "SDcInNo", 9, "OpType", "Edit", "Remarks", "recounted"),
            R("tblDcInDtl", "OutSno InSno ItemType nQty Unit Rate", "ItemDesc", "Cones 832")))
        ' The old rows are deleted first, then the new row is saved under 831 with OpType "Edit".
        Assert.Equal("831", Site.LastCall("sDcDelInDtl")("@DcInNo"))
        Assert.Equal({"831", "Edit"}, {Site.LastCall("SSaveDcindtl")("@DcInNo"), Site.LastCall("SSaveDcindtl")("@OpType")})
        ' The booking is undone with Type "1" and made again with Type "2": first 1, then 2.
        Assert.Equal({"1", "2"}, Site.LastCalls("SUpdateDcIndtl", 2).Select(Function(c) c("@Type")))
    End Sub

    <Fact>
    Public Sub Dc_out_edit_replaces_the_rows_of_the_posted_challan()
        ' An edit answers with the posted SDcoutNo 9, not with DcOutNo 841.
        Assert.Equal("9", Save("SaveDcOut", "XmlDoc",
            R("tblDcOutHdr", DcOutHdr, "DcOutNo", 841, "SDcoutNo", 9, "OpType", "Edit", "Remarks", "recounted"),
            R("tblDcOutDtl", "OutSno ItemType nQty Unit RetQty Rate insno", "ItemDesc", "Needles 842")))
        ' The old rows of 841 are deleted before the new row is saved under the same number.
        Assert.Equal("841", Site.LastCall("rDcOutDtlDel")("@DcOutNo"))
        Assert.Equal({"841", "Needles 842"}, {Site.LastCall("rDcOutDtlSave")("@DcOutNo"), Site.LastCall("rDcOutDtlSave")("@ItemDesc")})
    End Sub

    <Fact>
    Public Sub Other_receipt_edit_reverses_the_old_receipt_before_booking_the_new()
        Assert.Equal("851", Save("kOthRecSave", "xmlDoc",
            R("tblOthRecHdr", "RecsNo Finyear RecDt DcDt Remarks DCNO", "RecNo", 851, "PONO", 852, "OpType", "Edit"),
            R("tblOthRecDtl", "POSLNO TrimID RecSLNO Unit PONO OpType", "RecQty", 853)))
        ' The old receipt is reversed with IntType 0 and the new one booked with 1, both under
        ' receipt 851.
        Dim upd = Site.LastCalls("kOthRecUpdate", 2)
        Assert.Equal({"0", "1"}, upd.Select(Function(c) c("@IntType")))
        Assert.Equal({"851", "851"}, upd.Select(Function(c) c("@RecNO")))
    End Sub

    <Fact>
    Public Sub Process_dc_in_edit_reverses_the_old_balance_and_a_delete_books_none_back()
        Dim hdr = "Finyear sDcInNo VendorID DcInDt CompanyId UserID ProcessID Type CurrUnit CType Remarks"
        ' An edit with no detail rows still returns 861 and sends 0 and then 1 to kPDCInUpdate.
        Assert.Equal("861", Save("ProcDCInSave", "xmldoc", R("tblDcHdr", hdr, "DcInNo", 861, "OpType", "Edit")))
        Assert.Equal({"0", "1"}, Site.LastCalls("kPDCInUpdate", 2).Select(Function(c) c("@IntType")))
        ' A Delete returns its own number, 862, and its last balance call carries IntType 0, only
        ' undoing the booking.
        Assert.Equal("862", Save("ProcDCInSave", "xmldoc", R("tblDcHdr", hdr, "DcInNo", 862, "OpType", "Delete")))
        Assert.Equal({"862", "0"}, {Site.LastCall("kPDCInUpdate")("@DcInNO"), Site.LastCall("kPDCInUpdate")("@IntType")})
    End Sub

    <Fact>
    Public Sub Garment_process_dc_edit_reverses_the_old_balance_first()
        Assert.Equal("871", Save("ProdDCInSave", "xmldoc",
            R("tblDcHdr", "sDcInNo Finyear VendorID DcInDt CompanyId UserID ProcessID Type CurrUnit cType Remarks", "DcInNo", 871, "OpType", "Edit")))
        ' The garment DC in edit follows the same order: reverse with 0, then book with 1.
        Assert.Equal({"0", "1"}, Site.LastCalls("kGPDCInUpdate", 2).Select(Function(c) c("@IntType")))
        Assert.Equal("872", Site.Call("WovenService", "ProcDCOutSave", Site.Doc("xmldoc",
            R("tblDcHdr", "sDcOutNo Finyear VendorID DcOutDt CompanyId UserID ProcessID type CurrUnit CType Remarks", "DcOutNo", 872, "OpType", "Edit")), Site.Arg("strType", "P")).Value)
        ' The process DC out edit, with strType "P", also sends 0 and then 1 to kPDCOUTUpdate.
        Assert.Equal({"0", "1"}, Site.LastCalls("kPDCOUTUpdate", 2).Select(Function(c) c("@IntType")))
    End Sub

    <Fact>
    Public Sub Process_assignment_edit_clears_the_old_assignment_first()
        Dim deletes = Site.CallsOf("rProcessAssignDelete").Count
        ' An edit of order 881 must clear the old assignment with exactly one rProcessAssignDelete
        ' call before saving the new row.
        Assert.Equal("", Save("ProcessAssignSave", "XmlDoc", R("Head", "", "OrderId", 881, "Optype", "Edit"), R("tblProcessAssign", "", "ProcessID", 8, "Type", "F")))
        Assert.Equal(deletes + 1, Site.CallsOf("rProcessAssignDelete").Count)
        Assert.Equal("881", Site.LastCall("rProcessAssignDelete")("@Orderid"))
        Assert.Equal({"881", "8"}, {Site.LastCall("rProcessAssignSave")("@OrderId"), Site.LastCall("rProcessAssignSave")("@ProcessId")})
    End Sub

    <Fact>
    Public Sub Purchase_plan_lock_inserts_locked_rows_without_clearing_the_plan()
        Dim deletes = Site.CallsOf("aPurPlanDelete").Count
        ' A Lock row must not call aPurPlanDelete. It is inserted with OpType "Lock" beside the
        ' existing plan.
        Assert.Equal("", Save("PurPlanSave", "XmlDoc",
            R("tblPurPlanDtl", "PlanDt PlanPoDays PlanPoDt PlanFstRecDays PlanFstRecDt PlanSndRecDays PlanSndRecDt PoDeptRcdDt PurLockDt RcdUser Spno ItemId", "OrderId", 891, "Type", "T", "OpType", "Lock")))
        Assert.Equal(deletes, Site.CallsOf("aPurPlanDelete").Count)
        Assert.Equal({"891", "Lock"}, {Site.LastCall("aPurPlanInsert")("@OrderId"), Site.LastCall("aPurPlanInsert")("@OpType")})
    End Sub

    <Fact>
    Public Sub Deleting_a_machine_service_or_a_garment_process_order_writes_the_header_only()
        Dim parts = Site.CallsOf("HMachServiceDtlSave").Count
        ' A service Delete posts a detail row whose columns are all "1". The header gets ServiceId
        ' 901 with OpType "Delete", and no part is saved.
        Assert.Equal("", Save("MachineServiceSave", "xmlDoc",
            R("tblServiceHdr", "ServiceDate RequestId RespPerId ServPerId TotalCost", "ServiceId", 901, "OpType", "Delete"),
            R("tblServiceDtl", "UnitId LineId MachineId PartId DescId Nos Cost ServiceType Remarks RefNo")))
        Assert.Equal({"901", "Delete"}, {Site.LastCall("HMachServiceHdrSave")("@ServiceId"), Site.LastCall("HMachServiceHdrSave")("@OpType")})
        Assert.Equal(parts, Site.CallsOf("HMachServiceDtlSave").Count)
        Dim updates = Site.CallsOf("UpdateTblPurProc").Count
        ' A garment process order Delete returns the posted 902 and skips UpdateTblPurProc.
        Assert.Equal("902", Save("GarProcessPOSave", "xmlDoc",
            R("tblPoHdr", "PurNo Finyear PoDt DelDt ProcessID ProcessDesc RefNo DeliverTo Remarks VendorID CompanyID Amount Type AppUserID Approved AppDt", "PoNo", 902, "OpType", "Delete")))
        Assert.Equal("902", Site.LastCall("kGProcPohdrSave")("@PoNo"))
        Assert.Equal(updates, Site.CallsOf("UpdateTblPurProc").Count)
    End Sub

    <Fact>
    Public Sub rPurProcessLoad_loads_the_processes_of_a_garment_type()
        ' GarmentType is sent as the number AscW("K"c) = 75. The procedure receives "K" and the
        ' result echoes "K", the same char-as-code rule used for the deletions.
        Dim result = Site.Call("WovenService", "rPurProcessLoad", Site.Arg("GarmentType", AscW("K"c)))
        Assert.Equal("K", Site.LastCall("rPurProcessLoad")("@GarmentType"))
        Assert.Equal("K", result.Descendants("GarmentType").Single().Value)
    End Sub
End Class
