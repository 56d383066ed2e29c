' Trim stores and purchase (area stores-trim): each job over SOAP, then the error paths and rules the code checks.
<Collection("site")>
Public Class TrimStoresTests

    ''' <summary>
    ''' Formats a value with the invariant culture, as Site.Arg and Site.Row do, so an expected
    ''' value such as 0.35 becomes the same text "0.35" that the journal holds, whatever the
    ''' machine's culture.
    ''' </summary>
    Private Shared Function Text(value As Object) As String
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Calls a retrieval; each sent value must reach its procedure parameter and come back in the result.</summary>
    Private Shared Function Retrieve(method As String, proc As String, ParamArray sent As (Arg As String, Value As Object, Param As String)()) As XElement
        ' Each sent triple becomes an escaped string argument named by its Arg part. The Param
        ' part is used only by the checks below, so a triple with a null Param is still sent.
        Dim result = Site.Call("WovenService", method, sent.Select(Function(s) Site.Arg(s.Arg, s.Value)).ToArray())
        ' LastCall reads the journal after the request has returned, so it sees the call this
        ' request made. If the procedure was never journalled, the result is an empty dictionary
        ' and the indexing below throws KeyNotFoundException.
        Dim call1 = Site.LastCall(proc)
        ' Only triples that name a parameter are checked. For example, "Optype=Rpt" in a spec has
        ' no target, so it is sent but not asserted.
        For Each s In sent.Where(Function(x) x.Param IsNot Nothing)
            ' Journal values are strings keyed by the "@"-prefixed parameter name, so the sent
            ' value is compared as invariant text.
            Assert.Equal(Text(s.Value), call1(s.Param))
            ' "@PoNo" is looked up as an element named PoNo. A plain string converts to an XName
            ' with no namespace, so only elements in no namespace match. First throws when the
            ' result has no such element.
            Assert.Equal(Text(s.Value), result.Descendants(s.Param.TrimStart("@"c)).First().Value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the text of the result element. Site.Call returns an empty result element when the
    ''' reply has none, so a save that returns nothing reads as "".
    ''' </summary>
    Private Shared Function Save(method As String, ParamArray args As (String, String)()) As String
        Return Site.Call("WovenService", method, args).Value
    End Function

    ''' <summary>
    ''' Tests compare counts taken before and after a request because the journal is shared by every
    ''' test in the "site" collection and this class never clears it.
    ''' </summary>
    Private Shared Function Count(proc As String) As Integer
        Return Site.CallsOf(proc).Count
    End Function

    ' ---- retrieval-only jobs: one row a method (method, procedure, "arg=value>@Param|...") ----

    Public Shared Iterator Function Retrievals() As IEnumerable(Of Object())
        ' A spec is a "|"-separated list of "arg=value>@Param" pieces. Here Pono=501 is sent to
        ' GrTrims, and the row expects the last aTrimGrStatement call to have @PoNo "501" and the
        ' result to hold a PoNo element with text 501. Each row sends different numbers.
        Yield {"GrTrims", "aTrimGrStatement", "Pono=501>@PoNo"}
        Yield {"PurPlanTrimRetrive", "bPurPlanTrimRet", "lngOrderId=502>@OrderId|Optype=Ret>@OpType"}
        ' The Optype piece has no ">" target, so it is sent but not checked. Only @Ipono is
        ' asserted.
        Yield {"PurPlanTrimRptRetrive", "bPurPlanTrimRptRet", "lngIpono=503>@Ipono|Optype=Rpt"}
        Yield {"MultiQCTrimRecPrint", "KTrimMultiQcPrint", "lngQcNo=504>@QcNO"}
        Yield {"TrimBillPassNew", "kTrimBillPassNew", "lngRecNo=505>@RecNO|RecType=S>@Type"}
        Yield {"TrimBillPassEdit", "kTrimBillPassEdit", "lngBillNo=506>@BillNO"}
        Yield {"KTrimGenPurRet", "KTrimGenPurRet_New", "lngPono=507>@Pono"}
        Yield {"MultiPOTrimGenReturnPrint", "Sh_KFabGenRetPrint", "lngRetNo=508>@RetNO|REtType=G>@Type"}
        ' Three pieces are checked; strType=X is only sent.
        Yield {"TrimGreyFillOrderDtl", "KTrimGreyClubQty", "lngOrderID=509>@OrderID|Type=2>@Type|strcond=Color>@strCond|strType=X"}
        Yield {"TrimGreyIssNew", "KTrimGreyIssNew", "lngPONo=510>@PONo"}
        Yield {"TrimGreyIssEdit", "KTrimGreyIssEdit", "lngIssNo=511>@IssueNo"}
        Yield {"TrimIssPrint", "kTrimIssPrint", "lngIssNo=512>@IssueNO"}
        Yield {"KTrimProcRet", "KTrimProcRet", "lngPONO=513>@PONO"}
        Yield {"KTrimProcCombRet", "KTrimCombbProcRet", "lngPONO=514>@PONO"}
        Yield {"TrimProcessIssuePrint", "KTrimGreyIssPrint", "lngIssueNo=515>@issueNO"}
        Yield {"TrimPurNewRet", "rTrimPurRetNew", "lngOrderId=516>@OrderId"}
        Yield {"bTrimPurRet", "bTrimPurRetDel", "lngPono=517>@Pono|Optype=Ret>@Optype"}
        Yield {"TrimPurchaseCostDet", "rTrimPurCostDet", "lngOrderId=518>@OrderId"}
        Yield {"TrimReqPrinting", "BTrimReq", "LngIpono=519>@Ipono"}
        Yield {"TrimRequest", "TrimRequest", "strOrderId=520>@OrderId|IntColor=3>@intColor|strSource=Import>@StrSource|strItemType=Label>@strItemType|Approved=Y>@Approved"}
        Yield {"TrimRequestIPO", "TrimRequestIPO", "lngIPONO=521>@IPONO|lngType=1>@intType|strcond=Open>@strCond"}
        Yield {"TrimReturnEdit", "kTrimRetEdit", "lngRetNo=522>@RetNo|type=S>@Type"}
        Yield {"MultiTrimReturnEdit", "kMultiTrimRetEdit", "lngRetNo=523>@RetNo|type=M>@Type"}
        Yield {"bTrimSpecRetFormSampleReq", "bTrimSpecRetrieve", "lngIpono=524>@Ipono"}
    End Function

    ''' <summary>
    ''' The theory runs once per row yielded by Retrievals, each with its own method, procedure and
    ''' spec.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Retrievals))>
    Public Sub Retrieval_sends_its_arguments_and_returns_the_procedure_rows(method As String, proc As String, spec As String)
        ' The spec is split on "|", so a value cannot itself contain "|".
        Retrieve(method, proc, spec.Split("|"c).Select(Function(p)
                                                            ' Only the text before the first ">" is split on
                                                            ' "=", and only its second part is used as the
                                                            ' value. So "a=b=c" would send "b", and a value
                                                            ' cannot contain "=" or ">".
                                                            Dim argValue = p.Split(">"c)(0).Split("="c)
                                                            ' The value stays a string, so Text returns it
                                                            ' unchanged. The Param is the text after the first
                                                            ' ">", or Nothing when the piece has none.
                                                            Return (argValue(0), CObj(argValue(1)), If(p.Contains(">"), p.Split(">"c)(1), Nothing))
                                                        End Function).ToArray())
    End Sub

    ' ---- jobs with saves ----

    Private Shared Function RecDtl(trimId As Integer, qty As Double) As XElement
        ' SndActQty is qty divided by the SndConvQty of 10, so 144 gives 14.4 and 50 gives 5.
        ' Site.Row writes 14.4 with a dot because it formats with the invariant culture.
        Return Site.Row("tblTrimRecDtl", "POSLNO", 1, "TrimID", trimId, "RecSLNO", 1, "RecQty", qty, "Unit", "PCS", "FstUnit", "PCS",
                        "FstConvQty", 1, "FstActQty", qty, "SndUnit", "BOX", "SndConvQty", 10, "SndActQty", qty / 10, "ActQty", qty,
                        "PoNo", 7, "OpType", "New", "RowType", "R")
    End Function

    <Fact>
    Public Sub Trim_master_receipt_and_return_run_save_retrieve_print()
        ' The text returned by bTrimSave is taken as the new trim id and reused below as a string.
        ' It is posted under the journalled name BTrimSave, which differs only in letter case.
        Dim trimId = Save("bTrimSave", Site.Doc("xmlDoc", Site.Row("tblTrimMst", "Optype", "New", "Typeid", 2, "ContentId", 3, "ItemCode", "BTN-01",
            "UserCode", "U1", "ItemDesc", "Shirt button", "ItSize", "18L", "ItColor", "White", "ItStyle", "4H", "ItemType", "Button", "Unit", "PCS",
            "SecUnit", "GRS", "ConvCalc", 144, "StockReq", "Y", "Rate", 0.35, "OpStock", 10, "OpStockA", 6, "OpStockB", 4, "StockQty", 10,
            "Active", "Y", "UOMID", 1, "RateUOMID", 2, "CatId", 5, "Currency", "USD", "trimid", 0)))
        ' CInt throws on non-numeric text such as an error message, which fails the test. When the
        ' number is not positive, the returned text is shown as the failure message.
        Assert.True(CInt(trimId) > 0, trimId)
        Assert.Equal("Shirt button", Site.LastCall("BTrimSave")("@ItemDesc"))
        ' The posted 0.35 must reach @Rate as exactly "0.35", with no rounding or culture-specific
        ' separator.
        Assert.Equal("0.35", Site.LastCall("BTrimSave")("@Rate"))
        Retrieve("TrimMstRet", "bTrimDet", ("lngTrimid", trimId, "@TrimId"))
        ' The condition is sent as escaped text. The journal must hold it verbatim in @cond, and
        ' the result must contain a cond element with the same text.
        Retrieve("RepTrimMst", "aRepTrimMst", ("Cond", "ItemType='Button'", "@cond"))

        Retrieve("TrimRecNew", "kTrimRecNew", ("lngPONO", 7, "@PONO"), ("RecType", "S", "@Type"), ("Withallow", 1, "@WithAllow"))
        ' The returned receipt number keys every later check in this test: detail save, update,
        ' edit, print and the return against it.
        Dim recNo = Save("kTrimRecSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRecHdr", "RecSNo", 1, "finyear", 2026, "RecNo", 0, "PONO", 7, "RecDt", "2026-03-02", "DcDt", "2026-03-01",
                     "Remarks", "first lot", "DCNO", "DC-71", "Rectype", "S", "OpType", "New"), RecDtl(CInt(trimId), 144)), Site.Arg("Type", 0))
        Assert.Equal("DC-71", Site.LastCall("kTrimRecHdrSave")("@DcNo"))
        Assert.Equal(recNo, Site.LastCall("kTrimRecDtlsave")("@RecNo"))
        Assert.Equal(trimId, Site.LastCall("kTrimRecDtlsave")("@TrimID"))
        ' Values.ToArray compares parameters by position. CallsOf orders them by Ordinal before
        ' building the dictionary, so this expects recNo, 1 and PO 7 in that order.
        Assert.Equal({recNo, "1", "7"}, Site.LastCall("kTrimRecUpdate").Values.ToArray())
        ' RecType S reaches @Type for the single edit, and M for the multi edit that follows.
        Retrieve("TrimRecEdit", "kTrimRecEdit", ("lngRecNo", recNo, "@RecNO"), ("RecType", "S", "@Type"))
        Retrieve("MultiTrimRecEdit", "kMultiTrimRecEdit", ("lngRecNo", recNo, "@RecNO"), ("RecType", "M", "@Type"))
        Retrieve("TrimRecPrint", "kTrimRecPrint", ("lngRecNo", recNo, "@RecNO"))
        Retrieve("MultiPOTrimRecPrint", "KTrimMultiRecPrint", ("lngRecNo", recNo, "@RecNO"))

        Retrieve("TrimRetNew", "kTrimRetNew", ("lngRecNO", recNo, "@RecNO"), ("RecType", "S", "@Type"))
        Retrieve("MultiTrimRetNew", "kMultiTrimRetNew", ("lngRecNO", recNo, "@RecNO"), ("RecType", "M", "@Type"))
        ' The return points at the receipt just saved. Its detail RecSLNO 1 is the receipt line's
        ' RecSLNO.
        Dim retNo = Save("kTrimRetSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRetHdr", "RetSNo", 1, "Finyear", 2026, "RetNo", 0, "RecNO", recNo, "RetDt", "2026-03-05", "Purpose", "Damaged", "OpType", "New"),
            Site.Row("tblTrimRetDtl", "SLNO", 1, "RecSLNO", 1, "RetQty", 12, "Unit", "PCS", "ActRetQty", 12, "OpType", "New")), Site.Arg("Type", 0))
        Assert.Equal("Damaged", Site.LastCall("kTrimRetHdrSave")("@Purpose"))
        ' All seven parameters of the line save, in order: return number, SLNO, RecSLNO, quantity,
        ' unit, actual quantity and OpType.
        Assert.Equal({retNo, "1", "1", "12", "PCS", "12", "New"}, Site.LastCall("kTrimRetDtlsave").Values.ToArray())
        ' Unlike the receipt update, the third parameter is the receipt number, not a PO number.
        Assert.Equal({retNo, "1", recNo}, Site.LastCall("kTrimRetUpdate").Values.ToArray())
        Retrieve("TrimRetPrint", "kTrimRetPrint", ("lngRetNo", retNo, "@RetNO"))
    End Sub

    <Fact>
    Public Sub JTrim_receipt_saves_header_lines_and_balance()
        ' Job-work receipt with Rectype J. The same detail builder is used with trim 91 and
        ' quantity 50.
        Dim recNo = Save("kJTrimRecSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRecHdr", "RecSNo", 2, "finyear", 2026, "RecNo", 0, "PONO", 8, "RecDt", "2026-04-02", "DcDt", "2026-04-01",
                     "Remarks", "job work", "DCNO", "JDC-4", "Rectype", "J", "UnitID", 3, "UnitType", "Job", "OpType", "New"), RecDtl(91, 50)), Site.Arg("Type", 0))
        Assert.Equal("JDC-4", Site.LastCall("kJTrimRecHdrSave")("@DcNo"))
        Assert.Equal("Job", Site.LastCall("kJTrimRecHdrSave")("@Unittype"))
        Assert.Equal(recNo, Site.LastCall("kTrimRecDtlsave")("@RecNo"))
        Assert.Equal("91", Site.LastCall("kTrimRecDtlsave")("@TrimID"))
        ' The third parameter is "0" here, where kTrimRecUpdate received PO 7 in the first receipt
        ' test.
        Assert.Equal({recNo, "1", "0"}, Site.LastCall("kJTrimRecUpdate").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_qc_pass_runs_new_save_edit_print()
        Retrieve("TrimQcNew", "kTrimQcNew", ("lngRecNO", 61, "@RecNO"), ("RecType", "S", "@Type"))
        Retrieve("MultiTrimQcNew", "kMultiTrimQcNew", ("lngRecNO", 61, "@RecNO"), ("RecType", "M", "@Type"))
        ' The QC line splits 140 into A 130 and B 10, with 2 rejected. The returned QC number keys
        ' the edit and print retrievals.
        Dim qcNo = Save("kTrimQcSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimQcHdr", "QcsNo", 1, "Finyear", 2026, "QcNo", 0, "RecNO", 61, "QcDt", "2026-03-03", "Remarks", "ok", "OpType", "New"),
            Site.Row("tblTrimQcDtl", "SLNO", 1, "RecSLNO", 1, "qcQty", 140, "QcQtyA", 130, "QcQtyB", 10, "ExcessQty", 0, "Shortage", 4,
                     "Reason", "short", "Reject", 2, "Unit", "PCS", "ActQty", 140, "ActQcQtyA", 130, "ActQcQtyB", 10, "ActRejQty", 2,
                     "ActExcessQty", 0, "BinNo", "B-3", "RowType", "R", "OpType", "New")), Site.Arg("Type", 0))
        Assert.Equal("61", Site.LastCall("kTrimQcHdrSave")("@RecNo"))
        Assert.Equal(qcNo, Site.LastCall("kTrimQcDtlsave")("@QcNo"))
        Assert.Equal("B-3", Site.LastCall("kTrimQcDtlsave")("@BinNo"))
        ' The update gets the QC number, then 1, then the receipt number 61.
        Assert.Equal({qcNo, "1", "61"}, Site.LastCall("kTrimQcUpdate").Values.ToArray())
        Retrieve("TrimQcEdit", "kTrimQcEdit", ("lngQcNO", qcNo, "@QcNO"), ("RecType", "S", "@Type"))
        Retrieve("MultiTrimQcEdit", "kMultiTrimQcEdit", ("lngQcNO", qcNo, "@QcNO"), ("RecType", "M", "@Type"))
        Retrieve("TrimQcPrint", "kTrimQcPrint", ("lngQcNo", qcNo, "@QcNO"))
    End Sub

    <Fact>
    Public Sub Trim_bill_saves_header_and_lines()
        ' Unlike the receipt, return and QC saves, the bill save is sent without a Type argument.
        Dim billNo = Save("kTrimBILLSave", Site.Doc("xmlDoc",
            Site.Row("tblBillHdr", "BillsNo", 1, "Finyear", 2026, "BillNo", 0, "billDt", "2026-05-01", "PINO", "PI-88", "PIDt", "2026-04-28",
                     "PIAmt", 1200, "PaymentTerms", "30 days", "BillAmt", 1180, "AmtDiff", 20, "EnteredBy", 4, "PassedBy", "MD", "CheckedBY", "AC",
                     "Remarks", "r", "VendorID", 12, "CompanyID", 1, "OpType", "New"),
            Site.Row("tblBillDtl", "SLNO", 1, "RecNO", 61, "RecSLNO", 1, "ItemID", 91, "BillQty", 100, "Tax", 5, "OtherAmt", 0, "Rate", 11.8,
                     "VatPer", 5, "VatAmt", 59, "Amount", 1180, "OpType", "New")))
        Assert.Equal("PI-88", Site.LastCall("kTrimBillHdrSave")("@PINO"))
        ' Thirteen line parameters in journal order. Rate 11.8 and Amount 1180 (100 × 11.8) arrive
        ' as invariant text.
        Assert.Equal({billNo, "1", "61", "1", "91", "100", "5", "0", "11.8", "5", "59", "1180", "New"}, Site.LastCall("kTrimBillDtlsave").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_return_delete_updates_the_receipt_then_deletes()
        ' The count taken before the delete lets the next assertion prove exactly one update call
        ' was journalled.
        Dim before = Count("kTrimRetUpdate")
        Assert.Equal("", Save("TrimDeleteReturn", Site.Arg("lngRetNo", 33), Site.Arg("lngRecNo", 61), Site.Arg("Type", "0")))
        Assert.Equal(before + 1, Count("kTrimRetUpdate"))
        ' The second parameter is "0" on delete, where the save path sent "1".
        Assert.Equal({"33", "0", "61"}, Site.LastCall("kTrimRetUpdate").Values.ToArray())
        Assert.Equal("33", Site.LastCall("kTrimReturnDel")("@RetNo"))
    End Sub

    Private Shared Function IssueHdr(opType As String, issueNo As Integer) As XElement
        Return Site.Row("tblTrimIssueHdr", "IssuesNo", 1, "Finyear", 2026, "UnitId", 2, "CompanyId", 1, "Pupose", "Sampling", "IssueDt", "2026-06-01",
                        "RefNo", 44, "RefType", "O", "CurrUnit", 2, "ctype", "G", "OpType", opType, "IssueNo", issueNo)
    End Function

    Private Shared Function IssueDtl(trimId As Integer) As XElement
        Return Site.Row("tblTrimIssueDtl", "SlNo", 1, "TrimId", trimId, "Unit", "PCS", "nQty", 25, "IssQtyA", 20, "IssQtyB", 5, "SPNO", 9,
                        "StyleNo", "ST-9", "StylishId", 3, "Ref1", "a", "Ref2", "b", "Qty_UomId", 1)
    End Function

    <Fact>
    Public Sub Trim_general_issue_saves_then_retrieves()
        Dim issueNo = Save("SaveTrimGeneralIssues", Site.Doc("XmlDoc", IssueHdr("New", 0), IssueDtl(92)))
        Assert.Equal("Sampling", Site.LastCall("sInsertTrimGeneralIssuehdr")("@Pupose"))
        Assert.Equal({issueNo, "1", "92", "PCS", "25", "20", "5", "9", "ST-9", "3", "a", "b", "1"}, Site.LastCall("sInsertTrimIssueDtl").Values.ToArray())
        ' After saving lines, sUpdateTrimIssueDtl gets the issue number and "2".
        Assert.Equal({issueNo, "2"}, Site.LastCall("sUpdateTrimIssueDtl").Values.ToArray())
        ' The update receives the header's RefNo 44 and RefType O after the issue number and 1.
        Assert.Equal({issueNo, "1", "44", "O"}, Site.LastCall("KTrimGenIssUpdate").Values.ToArray())
        Retrieve("RetTrimGeneralIssue", "sReturnTrimGeneralIssue", ("IssueNo", issueNo, "@Issueno"))
    End Sub

    <Fact>
    Public Sub Trim_other_issue_saves_header_and_lines()
        Dim issueNo = Save("SaveTrimOtherIssues", Site.Doc("XmlDoc", IssueHdr("New", 0), IssueDtl(93)))
        Assert.Equal("G", Site.LastCall("sInsertTrimIssuehdr")("@CType"))
        ' The other-issue line save takes eight parameters ending in "0", fewer than the general
        ' issue's line save.
        Assert.Equal({issueNo, "1", "93", "PCS", "25", "20", "5", "0"}, Site.LastCall("sInsertotherTrimIssueDtl").Values.ToArray())
        Assert.Equal({issueNo, "2"}, Site.LastCall("sUpdateTrimIssueDtl").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_issue_retrieves_then_deletes()
        Retrieve("RetTrimIssue", "sReturnTrimIssue", ("IssueNo", 71, "@Issueno"))
        ' On delete, the detail update gets "1", and the reference update gets "0" with the posted
        ' reference 45 and W.
        Assert.Equal("", Save("DeleteTrimIssue", Site.Arg("IssueNo", 71), Site.Arg("lngRefNo", 45), Site.Arg("RefType", "W")))
        Assert.Equal({"71", "1"}, Site.LastCall("SUpdateTrimIssueDtl").Values.ToArray())
        Assert.Equal({"71", "0", "45", "W"}, Site.LastCall("KTrimGenIssUpdate").Values.ToArray())
        Assert.Equal("71", Site.LastCall("SDelTrimIssue")("@IssueNo"))
    End Sub

    <Fact>
    Public Sub Trim_grey_issue_saves_the_posted_document()
        Dim issueNo = Save("TrimGreyIssueSave", Site.Doc("XmlDoc",
            Site.Row("tblTrimIssHdr", "IssuesNo", 1, "Finyear", 2026, "UnitId", 2, "CompanyId", 1, "Purpose", "Dyeing", "IssueDt", "2026-06-02",
                     "Type", "G", "WoNo", 15, "PONO", 16, "CurrUnit", 2, "CType", "G", "OpType", "New", "IssueNo", 0),
            Site.Row("tblTrimIssDtl", "SlNo", 1, "TrimId", 94, "Unit", "MTR", "nQty", 30, "IssQtyA", 28, "IssQtyB", 2, "ActConvQty", 1,
                     "ActQtyA", 28, "ActQtyB", 2, "SpNo", 9, "POSlNo", 3, "OpType", "New")))
        Assert.Equal("Dyeing", Site.LastCall("KTrimGreyIssHdrSave")("@Purpose"))
        Assert.Equal({issueNo, "1", "94", "MTR", "30", "28", "2", "1", "28", "2", "9", "3", "New"}, Site.LastCall("KTrimGreyIssDtlSave").Values.ToArray())
        ' PONO 16 comes first and the issue number last, the reverse of the other issue updates.
        Assert.Equal({"16", "1", issueNo}, Site.LastCall("kTrimGreyIssueupdate").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_regular_issue_saves_header_and_lines()
        Dim issueNo = Save("TrimRegSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimIssueHdr", "IssueSNo", 1, "Finyear", 2026, "UnitId", 2, "CompanyId", 1, "Purpose", "Cutting", "IssueDt", "2026-06-03",
                     "Type", "R", "WoNo", 17, "RefNo", 18, "RefType", "W", "OpType", "New", "CurrUnit", 2, "cType", "R", "IssueNo", 0),
            Site.Row("tblTrimIssueDtl", "SlNo", 1, "TrimId", 95, "Unit", "PCS", "nQty", 40, "IssQtyA", 35, "IssQtyB", 5, "ActConvQty", 1,
                     "ActqtyA", 35, "ActQtyB", 5, "SpNo", 9, "FstConvQty", 1, "FstUnit", "PCS", "FstActQty", 40, "SndConvQty", 0, "SndUnit", "", "SndActQty", 0)))
        Assert.Equal("Cutting", Site.LastCall("rTrimIssueHdr")("@Purpose"))
        Assert.Equal(issueNo, Site.LastCall("rTrimIssueDtlSave")("@IssueNo"))
        Assert.Equal("95", Site.LastCall("rTrimIssueDtlSave")("@TrimId"))
        ' The regular issue update takes only the issue number and 1. On delete below, it takes
        ' "0".
        Assert.Equal({issueNo, "1"}, Site.LastCall("rTrimRegIssueUpdate").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_regular_issue_retrieves_then_deletes()
        Retrieve("TrimRegIssueRetNew", "rTrimIssueRetNew", ("lngWONO", 17, "@WoNo"))
        Retrieve("TrimRegIssuesRet", "rTrimRegIssueRet", ("lngIssueNo", 72, "@IssueNo"))
        Assert.Equal("", Save("TrimRegIssueDelete", Site.Arg("lngIssNo", 72)))
        Assert.Equal({"72", "0"}, Site.LastCall("rTrimRegIssueUpdate").Values.ToArray())
        Assert.Equal("72", Site.LastCall("rTrimIssueDelete")("@IssueNo"))
    End Sub

    ''' <summary>
    ''' Shared header for the trim and grey purchase saves. opType and poNo choose between creating
    ''' ("New", 0) and editing an existing PO ("Edit", number).
    ''' </summary>
    Private Shared Function PurHdr(opType As String, poNo As Integer) As XElement
        Return Site.Row("tblTrimPurHdr", "Finyear", 2026, "PoDt", "2026-02-01", "DelDt", "2026-03-01", "Potype", "R", "VendorID", 12, "Reference", "REF-5",
            "CompanyID", 1, "PurType", "L", "BDetails", "b", "MDetails", "m", "PDestination", "Chennai", "POrigin", "Delhi", "FShip1", "s1", "FShip2", "s2",
            "FPMTBY", "TT", "FTerms", "FOB", "FpTransmit", "mail", "FMode", "Road", "Curr", "INR", "Source", "L", "ProcessPoNo", 0, "TaxID", 1, "SurPer", 0,
            "TaxPer", 5, "TaxAmt", 50, "SurAmt", 0, "NetAmt", 1050, "Remarks", "urgent", "TotAmt", 1000, "ToUnit", 2, "Type", "T", "OrderID", 44,
            "ExRate", 1, "OpType", opType, "OtherTaxCap", "", "OtherTaxAmt", 0, "AdjCap", "", "RndAmt", 0, "SampleNO", 0, "ProcPurNo", "", "ProcPoNo", 0,
            "ETA", "", "ETD", "", "PartShip", "N", "TranShip", "N", "ExcessQty", "0", "DrawBack", "N", "TestRpt", "N", "EntryId", 4, "BankID", 2,
            "Process", "", "ToSupp", "", "PONo", poNo)
    End Function

    ''' <summary>
    ''' The table name lets one line feed both tblTrimPurDtl and tblGreyPurDtl. nQty 100 × nRate 10
    ''' gives Amount 1000, matching the header's TotAmt 1000, 5% TaxAmt 50 and NetAmt 1050.
    ''' </summary>
    Private Shared Function PurDtl(table As String, trimId As Integer) As XElement
        Return Site.Row(table, "OpType", "New", "TrimId", trimId, "ALLOW", 3, "SALLOW", 2, "WALLOW", 1, "nQty", 100, "nRate", 10, "Amount", 1000,
            "Unit", "PCS", "SDelDt", "2026-03-01", "SpNo", 9, "POSLNO", 1, "ActConvQty", 1, "FstConvQty", 1, "FstUnit", "PCS", "FstActQty", 100,
            "SndConvQty", 0, "SndUnit", "", "SndActQty", 0, "Color", "Navy", "Remarks", "line", "ASize", "M", "RowType", 1, "Pkg", "Box",
            "QtyPerPkg", 50, "UnitId", 2, "Already", 0)
    End Function

    ''' <summary>
    ''' The tests send a "head" row first and then the real tax, and assert that the last
    ''' rPoTaxDtlSave call carries the real tax name.
    ''' </summary>
    Private Shared Function TaxRow(name As String) As XElement
        Return Site.Row("tblPoTaxDtl", "TaxName1", name, "TaxName2", "", "PoType", "R", "TaxPer1", 5, "TaxPer2", 0, "TaxAmt1", 50, "TaxAmt2", 0, "SlNo", 1)
    End Function

    <Fact>
    Public Sub Trim_purchase_saves_retrieves_prints_and_deletes()
        Dim saved = Save("TrimPurchaseSave", Site.Doc("xmlDoc", PurHdr("New", 0), PurDtl("tblTrimPurDtl", 96), TaxRow("head"), TaxRow("GST")))
        ' The result has the form "#" plus the PO number, so "#12" splits to "", "12" and Last
        ' gives "12".
        Dim poNo = saved.Split("#"c).Last()
        ' Requires a single leading "#" and a positive number without leading zeros.
        Assert.Matches("^#[1-9][0-9]*$", saved)
        Assert.Equal("REF-5", Site.LastCall("rTrimPurHdrSave_new")("@Reference"))
        ' CallsOf turns a database null into Nothing, and Assert.Equal("", Nothing) fails. So
        ' @PurNo must be journalled as an empty string.
        Assert.Equal("", Site.LastCall("rTrimPurHdrSave_new")("@PurNo"))
        Assert.Equal(poNo, Site.LastCall("rTrimPurDtlSave_new")("@PONo"))
        Assert.Equal("Navy", Site.LastCall("rTrimPurDtlSave_new")("@Color"))
        Assert.Equal("GST", Site.LastCall("rPoTaxDtlSave")("@TaxName1"))
        Assert.Equal({poNo, "1"}, Site.LastCall("bTrimPurDtlUpdate").Values.ToArray())
        Retrieve("TrimPurchaseRet", "rTrimPurRet", ("lngPoNo", poNo, "@PoNo"))
        Retrieve("TrimPurchaseRetNew", "rTrimPurRetDummy", ("lngPoNo", poNo, "@PoNo"))
        Retrieve("TrimPurchasePrint", "rTrimPurchasePrint", ("lngPoNo", poNo, "@PoNo"))

        ' The edit path returns the PO number bare, without the "#" the create path adds.
        Assert.Equal(poNo, Save("TrimPurchaseSaveNew", Site.Doc("xmlDoc", PurHdr("Edit", CInt(poNo)), PurDtl("tblTrimPurDtl", 97), TaxRow("head"))))
        Dim updates = Site.CallsOf("bTrimPurDtlUpdateNew")
        ' The second-to-last update carries "0" and the last carries "1": the old lines are undone
        ' before the new ones are applied. The index throws if fewer than two calls exist.
        Assert.Equal({poNo, "0"}, updates(updates.Count - 2).Values.ToArray())
        ' Only four chosen parameters are compared, in the order the journal lists them.
        Assert.Equal({poNo, "97", "Box", "50"}, Site.LastCall("rTrimPurDtlSaveDummy").Where(Function(p) {"@PONo", "@TrimId", "@Pkg", "@QtyPerPkg"}.Contains(p.Key)).Select(Function(p) p.Value).ToArray())
        Assert.Equal({poNo, "1"}, Site.LastCall("bTrimPurDtlUpdateNew").Values.ToArray())

        ' The result of this third save path is not checked. Its PO number is read from the detail
        ' insert instead.
        Save("bTrimPurchaseSave", Site.Doc("XmlDoc",
            Site.Row("tbltrimPurHdr", "Pono", 0, "Optype", "New", "Podt", "2026-02-02", "Deldt", "2026-03-02", "Potype", "R", "VendorId", 13, "CompanyId", 1, "Purtype", "L", "Source", 1),
            Site.Row("tblTrimPurDtl", "Optype", "New", "TrimId", 98, "Allow", 2, "nQty", 60, "nRate", 4, "Amount", 240, "Unit", "PCS", "Tspno", 9, "PoSlno", 1)))
        Dim bPoNo = Site.LastCall("bTrimPurDtlInsert")("@Pono")
        Assert.Equal("13", Site.LastCall("bTrimPurHdrInsert")("@VendorId"))
        Assert.Equal("98", Site.LastCall("bTrimPurDtlInsert")("@TrimId"))
        ' This now reads the bTrimPurDtlUpdate call made by bTrimPurchaseSave, not the earlier one
        ' from TrimPurchaseSave.
        Assert.Equal({bPoNo, "1"}, Site.LastCall("bTrimPurDtlUpdate").Values.ToArray())

        Assert.Equal("", Save("TrimPurchaseDelete", Site.Arg("lngPoNo", poNo)))
        ' The delete undoes the first PO's lines with "0" before rPrTrimPurDel receives the same
        ' number.
        Assert.Equal({poNo, "0"}, Site.LastCall("bTrimPurDtlUpdate").Values.ToArray())
        Assert.Equal(poNo, Site.LastCall("rTrimPurDel")("@PoNo"))
    End Sub

    <Fact>
    Public Sub Trim_grey_purchase_saves_header_lines_and_taxes()
        Dim poNo = Save("KTrimGreyPurSave", Site.Doc("xmlDoc", PurHdr("New", 0), PurDtl("tblGreyPurDtl", 99), TaxRow("head"), TaxRow("VAT")))
        Assert.Equal("Chennai", Site.LastCall("rTrimPurHdrSave")("@PDestination"))
        ' The grey save sends its lines to KTrimProcDtlSave. The SALLOW 2 and WALLOW 1 from PurDtl
        ' must arrive unchanged.
        Assert.Equal({poNo, "99", "2", "1"}, Site.LastCall("KTrimProcDtlSave").Where(Function(p) {"@PONo", "@TrimId", "@SALLOW", "@WALLOW"}.Contains(p.Key)).Select(Function(p) p.Value).ToArray())
        Assert.Equal("VAT", Site.LastCall("rPoTaxDtlSave")("@TaxName1"))
        Assert.Equal({poNo, "1"}, Site.LastCall("KTrimGreyUpdate").Values.ToArray())
    End Sub

    ''' <summary>
    ''' Trim master data posted alongside a spec line with TrimId 0. The tests expect bTrimDetGet to
    ''' receive the description and the spec save to get a positive TrimId.
    ''' </summary>
    Private Shared Function SpecItem(desc As String) As XElement
        Return Site.Row("tblTrimDet", "TypeId", 2, "ContentId", 3, "UserCode", "U1", "ItemDesc", desc, "ItColor", "Red", "ItSize", "2CM",
                        "ItStyle", "Woven", "ItemType", "Label", "Unit", "PCS", "ConvCalc", 1, "TrimId", 0)
    End Function

    ''' <summary>
    ''' Estimate 515 is QtyPcs 500 × Cons 1 plus Allow 3% (15).
    ''' </summary>
    Private Shared Function SpecLine(extra As Boolean) As XElement
        Dim row = Site.Row("tblTrimSpec", "Optype", "New", "Approved", "N", "Orderid", 44, "Spno", 0, "Color", "Red", "ASize", "M", "QtyPcs", 500,
            "Cons", 1, "Allow", 3, "Estimate", 515, "Type", "T", "Source", "L", "Processtext", "", "Process", "", "Remarks", "main label",
            "VendorId", 12, "Slno", 1, "InsertId", 4, "Unit", "PCS", "TrimReqDt", "2026-02-10", "Divide", 1)
        ' The four extra elements are only added for the bTrimSpecSaveNew path, whose journal the
        ' test checks for them.
        If extra Then row.Add(New XElement("UnitId", 2), New XElement("Pkg", "Roll"), New XElement("QtyPerPkg", 100), New XElement("TotalQty", 515))
        Return row
    End Function

    <Fact>
    Public Sub Trim_spec_saves_retrieves_and_deletes()
        Assert.Equal("", Save("bTrimSpecSave", Site.Doc("XmlDoc", SpecLine(False), SpecItem("Main label"))))
        Assert.Equal("Main label", Site.LastCall("bTrimDetGet")("@ItemDesc"))
        Dim line = Site.LastCall("bTrimSpecSave")
        Assert.Equal({"New", "44", "main label"}, {line("@Optype"), line("@Orderid"), line("@Remarks")})
        Assert.True(CInt(line("@TrimId")) > 0)
        Retrieve("bTrimSpecRet", "bTrimSpecRet", ("lngIpono", 44, "@Ipono"))

        Assert.Equal("", Save("bTrimSpecSaveNew", Site.Doc("XmlDoc", SpecLine(True), SpecItem("Size label"))))
        Assert.Equal("Size label", Site.LastCall("bTrimDetGet")("@ItemDesc"))
        Assert.Equal({"2", "Roll", "100", "515"}, Site.LastCall("bTrimSpecSaveNew").Where(Function(p) {"@UnitId", "@Pkg", "@QtyPerPkg", "@TotalQty"}.Contains(p.Key)).Select(Function(p) p.Value).ToArray())
        ' Called directly because the result element is inspected, not its text. Optype "Any" is
        ' sent, but the journal must show "Ret" with an empty condition.
        Dim ret = Site.Call("WovenService", "bTrimSpecRetNew", Site.Arg("lngOrderid", 44), Site.Arg("Optype", "Any"))
        Assert.Equal({"44", "Ret", ""}, Site.LastCall("bTrimSpecRetDelNew").Values.ToArray())
        ' Single requires exactly one Orderid element in the whole result.
        Assert.Equal("44", ret.Descendants("Orderid").Single().Value)

        ' The Del row with DelId Z asks for no spec numbers to be deleted, as the spec-deletion
        ' test below checks.
        Assert.Equal("", Save("TrimSpecSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimSpec", "ItemDesc", "Care label", "ItColor", "White", "ItSize", "3CM", "ItStyle", "Printed", "ItemType", "Label",
                     "Qty_UOMID", 1, "Rate_UOMId", 1, "Currc", "INR", "Rate", 0.8, "TrimId", 0, "OrderId", 44, "Approved", "Y", "Ipono", 44, "SpNo", 5,
                     "InsertId", 4, "StylishId", 3, "Garment_ColorId", 6, "Garment_SizeId", 7, "QtyPcs", 500, "Cons", 1, "Allow", 2, "Estimate", 510,
                     "Cons_UOMID", 1, "Amount", 408, "Source", "L", "Suppliedby", "V", "VendorId", 12, "Remarks", "care", "TrimReqMadeDt", "2026-02-01",
                     "OpType", "Edit", "TrimReqDt", "2026-02-11", "Slno", 2),
            Site.Row("Del", "DelId", "Z"))))
        Assert.Equal("Care label", Site.LastCall("bTrimDetGet")("@ItemDesc"))
        Dim care = Site.LastCall("KTrimSpecSave")
        Assert.Equal({"6", "7", "care"}, {care("@Garment_ColorId"), care("@Garment_SizeId"), care("@Remarks")})
        Assert.True(CInt(care("@TrimId")) > 0)

        ' This method returns the text "true" rather than an empty string, and passes all three
        ' arguments to bTrimSpecRetDel in order.
        Assert.Equal("true", Save("bTrimSpecUpdDel", Site.Arg("lngOrderid", 44), Site.Arg("Optype", "Del"), Site.Arg("StrCond", "SpNo=5")))
        Assert.Equal({"44", "Del", "SpNo=5"}, Site.LastCall("bTrimSpecRetDel").Values.ToArray())
        Assert.Equal("", Save("rTrimSpecDel", Site.Arg("lngOrderid", 44)))
        Assert.Equal("44", Site.LastCall("rTrimSpecDel")("@Orderid"))
        ' rTrimSpecDel is reached from two methods with different keys: @Orderid from rTrimSpecDel
        ' and @Ipono from TrimSpecDel.
        Assert.Equal("", Save("TrimSpecDel", Site.Arg("StrIpono", 45)))
        Assert.Equal("45", Site.LastCall("rTrimSpecDel")("@Ipono"))
    End Sub

    <Fact>
    Public Sub MTrimSpecSavenew_sends_the_posted_spec_to_bTrimSpecSave()
        Dim before = Count("bTrimSpecSave")
        ' The posted spec must be forwarded to bTrimSpecSave as a single XML text in @DetailDoc,
        ' with both the item and the line inside.
        Assert.Equal("", Save("MTrimSpecSavenew", Site.Doc("XmlDoc", SpecLine(False), SpecItem("Hang tag"))))
        Assert.Equal("Hang tag", Site.LastCall("bTrimDetGet")("@ItemDesc"))
        Assert.Equal(before + 1, Count("bTrimSpecSave"))
        Dim sent = Site.LastCall("bTrimSpecSave")
        Assert.Equal("New", sent("@Optype"))
        Assert.Contains("<ItemDesc>Hang tag</ItemDesc>", sent("@DetailDoc"))
        Assert.Contains("<Remarks>main label</Remarks>", sent("@DetailDoc"))
    End Sub

    <Fact>
    Public Sub Trim_unit_return_saves_and_updates_the_balance()
        Dim saved = Save("VTrimUnitRetSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimUnitRetHdr", "RetNo", 0, "RetSno", 0, "RetDt", "2026-07-01", "DcNo", "UDC-2", "DcDt", "2026-07-01", "FinYear", 2026,
                     "Type", "U", "RefType", "W", "RefNo", 19, "UnitId", 3, "Wono", 19, "Orderid", 44, "CurrUnit", 2, "CType", "U", "Remarks", "back",
                     "CompanyId", 1, "Userid", 4, "OpType", "New"),
            Site.Row("tblTrimUnitRetDtl", "TrimId", 90, "nQty", 15, "Unit", "PCS", "LotNo", "L-1", "SpNo", 9, "BalNo", "BL-1", "Slno", 1)), Site.Arg("type", "U"))
        ' The result has the form "number~number". The part before "~" is the return number the
        ' line save receives.
        Dim retNo = saved.Split("~"c)(0)
        Assert.Matches("^[1-9][0-9]*~[1-9][0-9]*$", saved)
        Assert.Equal("UDC-2", Site.LastCall("VTrimUnitRetHdrSave")("@DcNo"))
        Assert.Equal({retNo, "90", "15", "PCS", "L-1", "9", "BL-1", "1"}, Site.LastCall("VTrimUnitRetDtlSave").Values.ToArray())
        ' For type U with RefType W, the update gets the return number followed by two zeros.
        Assert.Equal({retNo, "0", "0"}, Site.LastCall("VTrimUnitRetUpdate").Values.ToArray())
    End Sub

    ' ---- error paths the code checks ----

    <Fact>
    Public Sub Saves_given_a_document_without_tables_save_nothing()
        ' One header (or master) procedure per save below. None should gain a call when the posted
        ' document has no rows.
        Dim procs = {"kTrimRecHdrSave", "kTrimRetHdrSave", "kTrimQcHdrSave", "kTrimBillHdrSave", "VTrimUnitRetHdrSave", "BTrimSave"}
        ' A snapshot of each count, in the same order as procs, for comparison at the end.
        Dim before = procs.Select(AddressOf Count).ToArray()
        ' With no rows, Site.Doc posts just an empty Root element.
        Dim empty = Site.Doc("xmlDoc")
        Assert.Equal("", Save("kTrimRecSave", empty, Site.Arg("Type", 0)))
        Assert.Equal("", Save("kTrimRetSave", empty, Site.Arg("Type", 0)))
        Assert.Equal("", Save("kTrimQcSave", empty, Site.Arg("Type", 0)))
        ' The bill and trim-master saves answer "0" on an empty document, where the others answer
        ' "".
        Assert.Equal("0", Save("kTrimBILLSave", empty))
        Assert.Equal("", Save("VTrimUnitRetSave", empty, Site.Arg("type", "U")))
        Assert.Equal("0", Save("bTrimSave", empty))
        ' Equal arrays mean no listed procedure was journalled by any of the six requests.
        Assert.Equal(before, procs.Select(AddressOf Count).ToArray())
    End Sub

    <Fact>
    Public Sub Saves_without_their_detail_table_still_save_the_header()
        Dim lines = Count("kTrimRetDtlsave")
        Dim retNo = Save("kTrimRetSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRetHdr", "RetSNo", 1, "Finyear", 2026, "RetNo", 0, "RecNO", 62, "RetDt", "2026-03-06", "Purpose", "Excess", "OpType", "New")), Site.Arg("Type", 1))
        Assert.Equal("Excess", Site.LastCall("kTrimRetHdrSave")("@Purpose"))
        Assert.Equal(lines, Count("kTrimRetDtlsave"))
        ' With Type 1, the multi update procedure receives the return number, 1 and receipt 62.
        Assert.Equal({retNo, "1", "62"}, Site.LastCall("kMultiTrimRetUpdate").Values.ToArray())
    End Sub

    <Fact>
    Public Sub Saves_that_fail_return_the_error_text_and_roll_back()
        Dim trims = Count("BTrimSave")
        ' The master row lacks Typeid and the other columns. The returned text must name Typeid.
        Assert.Contains("Typeid", Save("bTrimSave", Site.Doc("xmlDoc", Site.Row("tblTrimMst", "Optype", "New", "ItemDesc", "no currency"))))
        ' An unchanged count means no BTrimSave call stayed journalled after the failure.
        Assert.Equal(trims, Count("BTrimSave"))

        Dim greyHeaders = Count("rTrimPurHdrSave")
        ' Without tax rows, the grey purchase save must return non-numeric text, and no header
        ' call may remain.
        Dim noTax = Save("KTrimGreyPurSave", Site.Doc("xmlDoc", PurHdr("New", 0), PurDtl("tblGreyPurDtl", 99)))
        Assert.False(IsNumeric(noTax), noTax)
        Assert.Equal(greyHeaders, Count("rTrimPurHdrSave"))

        Dim headers = Count("rTrimPurHdrSave_new")
        ' "Edit" with PO number 0 makes the trim purchase save answer exactly "Error".
        Assert.Equal("Error", Save("TrimPurchaseSave", Site.Doc("xmlDoc", PurHdr("Edit", 0), PurDtl("tblTrimPurDtl", 96), TaxRow("head"))))
        Assert.Equal(headers, Count("rTrimPurHdrSave_new"))
    End Sub

    ' ---- rules the jobs rest on ----

    <Fact>
    Public Sub Edits_undo_the_old_balance_before_saving_and_redo_it_after()
        ' An edit of existing receipt 81 with Type 1 must return 81 itself rather than a new
        ' number.
        Dim recNo = Save("kTrimRecSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimRecHdr", "RecSNo", 1, "finyear", 2026, "RecNo", 81, "PONO", 9, "RecDt", "2026-03-02", "DcDt", "2026-03-01",
                     "Remarks", "edit", "DCNO", "DC-81", "Rectype", "M", "OpType", "Edit"), RecDtl(91, 10)), Site.Arg("Type", 1))
        Assert.Equal("81", recNo)
        Dim multi = Site.CallsOf("kMultiTrimRecUpdate")
        ' The second-to-last multi update carries "0" (old balance undone) and the last carries
        ' "1" (new balance applied).
        Assert.Equal({"81", "0", "0"}, multi(multi.Count - 2).Values.ToArray())
        Assert.Equal({"81", "1", "0"}, multi.Last().Values.ToArray())

        Dim qcUpdates = Count("kMultiTrimQcUpdate")
        ' A Delete header with no lines must make exactly one multi QC update, with "0" and
        ' receipt 63.
        Save("kTrimQcSave", Site.Doc("xmlDoc", Site.Row("tblTrimQcHdr", "QcsNo", 1, "Finyear", 2026, "QcNo", 82, "RecNO", 63, "QcDt", "2026-03-03",
                                                         "Remarks", "", "OpType", "Delete")), Site.Arg("Type", 1))
        Assert.Equal(qcUpdates + 1, Count("kMultiTrimQcUpdate"))
        Assert.Equal({"82", "0", "63"}, Site.LastCall("kMultiTrimQcUpdate").Values.ToArray())

        ' Editing general issue 83 undoes and redoes the reference update, deletes the old lines,
        ' and returns 83.
        Assert.Equal("83", Save("SaveTrimGeneralIssues", Site.Doc("XmlDoc", IssueHdr("Edit", 83), IssueDtl(92))))
        Dim issueUpdates = Site.CallsOf("KTrimGenIssUpdate")
        Assert.Equal({"83", "0", "44", "O"}, issueUpdates(issueUpdates.Count - 2).Values.ToArray())
        Assert.Equal({"83", "1", "44", "O"}, issueUpdates.Last().Values.ToArray())
        Assert.Equal("83", Site.LastCall("sDelTrimIssueDtl")("@IssueNo"))
        ' The update before the last one is indexed from the current count. It must carry "1",
        ' while the final one carries "2" after the new lines.
        Assert.Equal({"83", "1"}, Site.CallsOf("sUpdateTrimIssueDtl")(Count("sUpdateTrimIssueDtl") - 2).Values.ToArray())
    End Sub

    <Fact>
    Public Sub Trim_spec_save_deletes_the_listed_spec_numbers_unless_Z()
        ' Builds a spec document whose Del row carries the given DelId, so the two saves below
        ' differ only in that value.
        Dim spec = Function(delId As String) Site.Doc("xmlDoc",
            Site.Row("tblTrimSpec", "ItemDesc", "Tag", "ItColor", "", "ItSize", "", "ItStyle", "", "ItemType", "Tag", "Qty_UOMID", 1, "Rate_UOMId", 1,
                     "Currc", "INR", "Rate", 1, "TrimId", 5, "OrderId", 46, "Approved", "N", "Ipono", 46, "SpNo", 0, "InsertId", 4, "StylishId", 3,
                     "Garment_ColorId", 0, "Garment_SizeId", 0, "QtyPcs", 1, "Cons", 1, "Allow", 0, "Estimate", 1, "Cons_UOMID", 1, "Amount", 1,
                     "Source", "L", "Suppliedby", "V", "VendorId", 12, "Remarks", "", "TrimReqMadeDt", "", "OpType", "New", "TrimReqDt", "", "Slno", 1),
            Site.Row("Del", "DelId", delId))
        Dim queries = Count("rExecuteQry")
        Save("TrimSpecSave", spec("Z"))
        ' DelId Z must not reach rExecuteQry at all.
        Assert.Equal(queries, Count("rExecuteQry"))
        Save("TrimSpecSave", spec("11,'12'"))
        ' The listed numbers end up unquoted, so "11,'12'" becomes "(11,12)" in a statement that
        ' begins with a space.
        Assert.Equal(" Delete From tblTrimSpec Where SpNo in (11,12)", Site.LastCall("rExecuteQry")("@StrText"))
    End Sub

    <Fact>
    Public Sub Return_type_and_reference_pick_the_procedures()
        ' Type "1" must pick the multi update procedure for the delete. The delete's own result is
        ' not checked.
        Site.Call("WovenService", "TrimDeleteReturn", Site.Arg("lngRetNo", 34), Site.Arg("lngRecNo", 64), Site.Arg("Type", "1"))
        Assert.Equal({"34", "0", "64"}, Site.LastCall("kMultiTrimRetUpdate").Values.ToArray())

        Save("VTrimUnitRetSave", Site.Doc("xmlDoc",
            Site.Row("tblTrimUnitRetHdr", "RetNo", 0, "RetSno", 0, "RetDt", "", "DcNo", "", "DcDt", "", "FinYear", 2026, "Type", "R", "RefType", "P",
                     "RefNo", 47, "UnitId", 3, "Wono", 0, "Orderid", 44, "CurrUnit", 2, "CType", "U", "Remarks", "", "CompanyId", 1, "Userid", 4, "OpType", "New")), Site.Arg("type", "R"))
        ' With Type R and RefType P, the posted RefNo 47 reaches the update as @Pono.
        Assert.Equal("47", Site.LastCall("VTrimUnitRetUpdate")("@Pono"))
    End Sub
End Class
