' Fabric stores and purchase (area stores-fabric): each job's web methods over SOAP, and what reached the database.
<Collection("site")>
Public Class FabricStoresTests

    ''' <summary>
    ''' Sends a call to the WovenService through Site.Call. Every test here except the ExportServ
    ''' row in Retrievals goes through this helper, so the service name is fixed in one place.
    ''' </summary>
    Private Shared Function Woven(method As String, ParamArray args As (String, String)()) As XElement
        Return Site.Call("WovenService", method, args)
    End Function

    ''' <summary>
    ''' Builds one named argument for a web method by handing name and value to Site.Arg. The tuple
    ''' it returns is what Woven and Site.Call take in their ParamArray.
    ''' </summary>
    Private Shared Function A(name As String, value As Object) As (String, String)
        Return Site.Arg(name, value)
    End Function

    ''' <summary>The first value of a column anywhere in a returned document.</summary>
    Private Shared Function Col(result As XElement, name As String) As String
        ' Descendants walks the returned document in document order, so the column found is the
        ' first element with that local name at any depth. Namespaces are ignored because only
        ' LocalName is compared. If nothing matches, Col returns Nothing, and an Assert.Equal
        ' against an expected string then fails.
        Dim e = result.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = name)
        Return If(e Is Nothing, Nothing, e.Value)
    End Function

    ''' <summary>Asserts that a retrieval sent each value to its procedure and got it back in the returned document.</summary>
    Private Shared Sub AssertSentAndEchoed(result As XElement, proc As String, ParamArray pairs As String())
        ' The procedure's parameters are read from the last call Site recorded for it. This
        ' assumes the web method under test was the most recent caller of that procedure.
        Dim sent = Site.LastCall(proc)
        ' The pairs alternate parameter name and expected value, so the loop steps by two and
        ' stops at Length-2. A trailing unpaired name is ignored, and an empty list asserts
        ' nothing. For example, {"@RecNO","611","@Type","G"} gives two checks.
        For i = 0 To pairs.Length - 2 Step 2
            Assert.Equal(pairs(i + 1), sent(pairs(i)))
            ' The same value must come back in the result under the parameter name without its
            ' "@". So "@RecNO" is looked up as the column "RecNO".
            Assert.Equal(pairs(i + 1), Col(result, pairs(i).TrimStart("@"c)))
        Next
    End Sub

    ' ---- Jobs whose methods only retrieve or print: one row a method ----

    Public Shared ReadOnly Property Retrievals As IEnumerable(Of Object())
        Get
            ' Each row holds the service, the web method, the stored procedure it should call, the
            ' posted arguments as name=value pairs joined by "|", and the expected procedure
            ' parameters in the same form. Only the parameters listed in the last field are
            ' checked, so a posted argument with no listed counterpart is sent but not asserted.
            ' Where a parameter appears with no matching argument, as @PoType=F for
            ' PoTaxFabricRet, the method is expected to supply that value itself.
            Return {
                New Object() {"WovenService", "FabGenRecPrint", "kFabGenRecPrint", "lngGrNO=611|RecType=G", "@RecNO=611|@Type=G"},
                New Object() {"WovenService", "MultiPOFabGenRecPrint", "sh_kFabMultiGenRecPrint", "lngGrNO=612|RecType=G", "@RecNO=612|@Type=G"},
                New Object() {"WovenService", "FabGenIssuePrint", "kfabGenIssPrint", "lngIssueNO=613|Type=G", "@IssueNo=613|@Type=G"},
                New Object() {"WovenService", "FabGenQcPrint", "kFabGenQcPrint", "lngQcNo=614|QcType=G", "@QcNO=614|@Type=G"},
                New Object() {"WovenService", "MultiPOFabGenQcPrint", "Sh_KFabGenQCPrint", "lngQcNo=615|QcType=G", "@QcNO=615|@Type=G"},
                New Object() {"WovenService", "FabGenQcPrintTakka", "KFabGenQCPrintTakka", "lngQcNo=616|QcType=G", "@QcNO=616|@Type=G"},
                New Object() {"WovenService", "MultiPOFabGenQcPrintTakka", "Sh_KFabGenQCPrintTakka", "lngQcNo=617|QcType=G", "@QcNO=617|@Type=F"},
                New Object() {"WovenService", "MultiPOFabGenReturnPrint", "Sh_KFabGenRetPrint", "lngRetNo=618|REtType=G", "@RetNO=618|@Type=G"},
                New Object() {"WovenService", "FabIssueNew", "kfabIssNew", "lngWONO=619|WithColor=Y", "@WONO=619|@Cond=Y"},
                New Object() {"WovenService", "FabIssuePrint", "kFabIssPrint", "lngIssueNo=620", "@IssueNO=620"},
                New Object() {"WovenService", "FabRegQcPrintTakka", "KFabQCPrintTakka", "lngQcNo=621|QcType=R", "@QcNO=621"},
                New Object() {"WovenService", "MultiPOFabRegQcPrintTakka", "KFabMultiQCPrintTakka", "lngQcNo=622|QcType=R", "@QcNO=622"},
                New Object() {"WovenService", "FabReturnNew", "kfabReturnNew", "lngGRNO=623|type=R", "@RecNo=623|@Type=R"},
                New Object() {"WovenService", "MultiFabReturnNew", "kMultifabReturnNew", "lngGRNO=624|type=R", "@RecNo=624|@Type=R"},
                New Object() {"WovenService", "FabReturnEdit", "kfabReturnEdit", "lngRetNo=625|type=R", "@RetNo=625|@Type=R"},
                New Object() {"WovenService", "MultiFabReturnEdit", "kMultifabReturnEdit", "lngRetNo=626|type=R", "@RetNo=626|@Type=R"},
                New Object() {"WovenService", "FabricPropSpecRetrieve", "HPropFabSpecRet", "strOrderId=627", "@OrderId=627"},
                New Object() {"WovenService", "FabricPurchasePrint", "rFabPurchasePrint", "lngPoNo=628|lngcompanyId=3", "@PoNo=628|@CompanyID=3"},
                New Object() {"WovenService", "FabricReqPrinting", "BFabricReq", "LngIpono=629", "@Ipono=629"},
                New Object() {"WovenService", "FabricRequest", "FabricRequest", "strOrderId=630|intcolor=4|strSource=Import|Approved=Y",
                              "@OrderId=630|@IntColor=4|@strSource=Import|@Approved=Y"},
                New Object() {"WovenService", "FabricRequestIPO", "FabricRequestIPO", "lngIPONO=631|lngType=2|strcond=open", "@IPONO=631|@intType=2|@strCond=open"},
                New Object() {"WovenService", "tFabricSpecFabricIDsFromSample", "tFabricSpecFabricIDsFromSample", "OrderId=632", "@Orderid=632"},
                New Object() {"WovenService", "GreyFabIssuePrint", "kFabGreyIssPrint", "lngIssueNo=633", "@IssueNO=633"},
                New Object() {"WovenService", "GreyFillOrderDtl", "KGreyClubQty", "lngOrderID=634|Type=1|strcond=all|strType=X", "@OrderID=634|@Type=1|@strCond=all"},
                New Object() {"WovenService", "GreyIssEdit", "kGreyIssEdit", "lngIssueNo=635", "@IssueNO=635"},
                New Object() {"WovenService", "GreyIssueNew", "kGreyIssNew", "lngPONO=636", "@PONO=636"},
                New Object() {"WovenService", "GrFabric", "rFabGrStatement", "Pono=FP-637", "@PoNo=FP-637"},
                New Object() {"WovenService", "PoTaxFabricRet", "rPoTaxPoDtlRet", "lngPoNo=638", "@PoNo=638|@PoType=F"},
                New Object() {"WovenService", "PurPlanFabRetrive", "bPurPlanFabRet", "lngOrderId=639|Optype=Edit", "@OrderId=639|@OpType=Edit"},
                New Object() {"WovenService", "PurPlanFabRptRetrive", "bFabPurplanRptRet", "lngIpono=640|Optype=Edit", "@Ipono=640"},
                New Object() {"WovenService", "MultiQCFabRecPrint", "KFabMultiQcPrint", "lngQcNo=641", "@QcNO=641"},
                New Object() {"ExportServ", "StockCheck", "KFabIssueStockCheck", "lngIssNo=642|lngWONo=77|OpType=Edit", "@IssueNO=642|@WONO=77|@OpType=Edit"}}
        End Get
    End Property

    ''' <summary>
    ''' The test runs once per Retrievals row. Each run checks both that the procedure received the
    ''' values and that the result carries them back.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Retrievals))>
    Public Sub Retrieval_sends_its_arguments_and_returns_the_rows(service As String, method As String, proc As String, args As String, sent As String)
        ' Each "name=value" piece is split at "=" and only the first two parts are used. A value
        ' containing "=" or "|" would therefore be cut short. "lngGrNO=611|RecType=G" becomes the
        ' arguments ("lngGrNO","611") and ("RecType","G").
        Dim result = Site.Call(service, method, args.Split("|"c).Select(Function(p) A(p.Split("="c)(0), p.Split("="c)(1))).ToArray())
        ' SelectMany flattens "@RecNO=611|@Type=G" into {"@RecNO","611","@Type","G"}, which is the
        ' alternating layout AssertSentAndEchoed expects.
        AssertSentAndEchoed(result, proc, sent.Split("|"c).SelectMany(Function(p) p.Split("="c)).ToArray())
    End Sub

    ' ---- Jobs with saves: run as users do ----

    Private Shared Function ReceiptDoc(po As Integer, opType As String, recNo As Long) As (String, String)
        ' Posts the receipt as a header, one detail line and one takka row. All three share the
        ' same opType. recNo is 0 for a new receipt and the existing number for an edit. PONO on
        ' the header is what the later update call is checked against.
        Return Site.Doc("xmlDoc",
            Site.Row("tblFabRecHdr", "sRecNo", 3, "FinYear", 2026, "RecNo", recNo, "PONO", po, "RecDt", "2026-03-01", "DcDt", "2026-02-28",
                     "Remarks", "first lot", "DCNO", "DC-41", "Type", "R", "OpType", opType),
            Site.Row("tblFabRecDtl", "PoNo", po, "POSLNO", 1, "FabID", 55, "RecSLNO", 1, "RecQty", 120.5, "BalNo", "B7", "Width", "58",
                     "Unit", "MTR", "OpType", opType, "RowType", 1),
            Site.Row("tblRecTakaDtl", "RecSLno", 1, "Shade", "S2", "TotalTakka", 4, "TotalQty", 120.5, "TakkaSno", 1, "OpType", opType))
    End Function

    <Fact>
    Public Sub Fab_receipt_is_saved_retrieved_printed_and_returned()
        Dim po = 4101
        ' The "new receipt" retrieval for a purchase order is expected to pass the allowance
        ' argument on as @WithAllow alongside the order and type.
        AssertSentAndEchoed(Woven("FabRetNew", A("lngPONO", po), A("RecType", "R"), A("WithAllow", 5)), "kFabRecptNew", "@PONO", "4101", "@Type", "R", "@WithAllow", "5")

        ' The save returns the new receipt number as the whole value of the result. Type 0 selects
        ' the single-order path. Type 1 routes the updates to the multi procedures, as the edit
        ' test further down shows.
        Dim recNo = Woven("kFabRecSave", ReceiptDoc(po, "New", 0), A("Type", 0)).Value
        Assert.True(CLng(recNo) > 0)
        Assert.Equal("DC-41", Site.LastCall("kFabRecpHdrSave")("@DcNo"))
        Dim dtl = Site.LastCall("kFabrecDtlsave")
        ' The detail and takka saves must carry the number the header save produced, not the 0
        ' that was posted. This shows the new number is passed down to the child rows.
        Assert.Equal({recNo, "120.5", "B7"}, {dtl("@RecNo"), dtl("@RecQty"), dtl("@BalNo")})
        Assert.Equal({recNo, "S2"}, {Site.LastCall("kFabrecTakasave")("@RecNo"), Site.LastCall("kFabrecTakasave")("@Shade")})
        Dim upd = Site.LastCall("kFabRecUpdate")
        ' After a new save the order balance update runs with IntType 1 for this receipt and its
        ' purchase order 4101.
        Assert.Equal({recNo, "1", "4101"}, {upd("@RecNO"), upd("@IntType"), upd("@PONO")})

        ' The edit, multi-edit and print retrievals are all keyed on the number just returned by
        ' the save.
        AssertSentAndEchoed(Woven("FabRetEdit", A("lngGrNO", recNo), A("RecType", "R")), "kFabRecEdit", "@RecNO", recNo, "@Type", "R")
        AssertSentAndEchoed(Woven("MultiFabRetEdit", A("lngGrNO", recNo), A("RecType", "R")), "kMultiFabRecEdit", "@RecNO", recNo, "@Type", "R")
        AssertSentAndEchoed(Woven("FabRecPrint", A("lngRecNo", recNo)), "kFabRecPrint", "@RecNO", recNo)
        AssertSentAndEchoed(Woven("MultiPOFabRecPrint", A("lngRecNo", recNo)), "SH_KFabMultiRecPrint", "@RecNO", recNo)

        Dim retNo = Woven("kFabRetSave", Site.Doc("xmlDoc",
            Site.Row("tblFabRetHdr", "RetsNo", 1, "Finyear", 2026, "RetNo", 0, "RecNO", recNo, "RetDt", "2026-03-09", "Purpose", "shade mismatch", "OpType", "New"),
            Site.Row("tblFabRetDtl", "SLNO", 1, "RecSLNO", 1, "RetQty", 20, "Unit", "MTR", "OpType", "New")), A("Type", 0)).Value
        Assert.True(CLng(retNo) > 0)
        Assert.Equal({recNo, "shade mismatch"}, {Site.LastCall("kFabRetHdrSave")("@RecNo"), Site.LastCall("kFabRetHdrSave")("@Purpose")})
        Assert.Equal({retNo, "20"}, {Site.LastCall("kFabretDtlsave")("@RetNo"), Site.LastCall("kFabretDtlsave")("@RetQty")})
        Dim retUpd = Site.LastCall("kFabRetUpdate")
        ' The return update links the new return to its receipt with IntType 1, mirroring the
        ' receipt update above.
        Assert.Equal({retNo, "1", recNo}, {retUpd("@RetNO"), retUpd("@IntType"), retUpd("@RecNO")})
        AssertSentAndEchoed(Woven("FabRetPrint", A("lngRetNo", retNo)), "kFabRetPrint", "@RetNO", retNo)
        AssertSentAndEchoed(Woven("MultiPOFabRetPrint", A("lngRecNo", retNo)), "KFabMultiRetPrint", "@RecNO", retNo)
    End Sub

    <Fact>
    Public Sub FabApp_approves_a_purchase_order()
        Dim result = Woven("FabAppSave", Site.Doc("xmlDoc", Site.Row("tblFabApp", "PONo", 4102, "Approved", "Y", "AppDt", "2026-03-05", "AppUserID", 7, "Type", "F")))
        ' Approval returns an empty value when it succeeds. The posted row is then checked field
        ' by field at the procedure.
        Assert.Equal("", result.Value)
        Dim sent = Site.LastCall("kFabAppSave")
        Assert.Equal({"4102", "Y", "2026-03-05", "7", "F"}, {sent("@PONo"), sent("@Approved"), sent("@AppDt"), sent("@AppUserID"), sent("@Type")})
    End Sub

    <Fact>
    Public Sub FabClose_closes_a_purchase_order()
        ' Closing uses the same tblFabApp table name as approval, but with POCLOSE in place of the
        ' approval fields.
        Dim result = Woven("FabCLoseSave", Site.Doc("xmlDoc", Site.Row("tblFabApp", "PONo", 4103, "POCLOSE", "Y", "Type", "F")))
        Assert.Equal("", result.Value)
        Dim sent = Site.LastCall("kFabCLoseSave")
        Assert.Equal({"4103", "Y", "F"}, {sent("@PONo"), sent("@POCLOSe"), sent("@Type")})
    End Sub

    <Fact>
    Public Sub FabBill_saves_a_bill_with_its_lines_under_the_new_number()
        ' Unlike the receipt, return and QC saves, the bill save takes no Type argument. It
        ' returns the new bill number.
        Dim billNo = Woven("kFabBILLSave", Site.Doc("xmlDoc",
            Site.Row("tblBillHdr", "BillSNo", 5, "Finyear", 2026, "BillNo", 0, "billDt", "2026-04-02", "PINO", "PI-77", "PIDt", "2026-03-30", "PIAmt", 1500,
                     "PaymentTerms", "30 days", "BillAmt", 1480, "AmtDiff", 20, "EnteredBy", 9, "PassedBy", "MK", "CheckedBY", "RS", "Remarks", "fabric bill",
                     "VendorID", 31, "CompanyID", 2, "OpType", "New"),
            Site.Row("tblBillDtl", "SLNO", 1, "RecNO", 812, "RecSLNO", 1, "ItemID", 44, "Billqty", 100, "Rate", 14.8, "VatPer", 5, "VatAmt", 74,
                     "Tax", 0, "OtherAmt", 0, "Amount", 1480, "OpType", "New"))).Value
        Assert.True(CLng(billNo) > 0)
        Assert.Equal({"PI-77", "1500", "31"}, {Site.LastCall("kFabBillHdrSave")("@PINO"), Site.LastCall("kFabBillHdrSave")("@PIAmt"), Site.LastCall("kFabBillHdrSave")("@VendorID")})
        Dim dtl = Site.LastCall("kFabBillDtlsave")
        ' The bill number returned to the caller is the one each bill line is saved under. Rate
        ' 14.8 and amount 1480 reach the procedure as "14.8" and "1480".
        Assert.Equal({billNo, "812", "14.8", "1480"}, {dtl("@BillNo"), dtl("@RecNO"), dtl("@Rate"), dtl("@Amount")})
    End Sub

    Private Shared Function IssueDoc(type As String, opType As String, issueNo As Long) As (String, String)
        ' The type argument selects which order the issue updates. "R" updates the work order
        ' through kFabIssUpdate, and "Y" updates purchase order 4104 through kGreyIssUpdate, as
        ' checked further down. issueNo is 0 for a new issue.
        Return Site.Doc("xmlDoc",
            Site.Row("tblFabIssHdr", "IssueSno", 2, "finyear", 2026, "IssueNo", issueNo, "PONO", 4104, "WONO", 902, "IssueDt", "2026-03-11", "Remarks", "to cutting",
                     "ToUnit", "U2", "CompanyID", 1, "Type", type, "CurrUnit", 1, "CType", "C", "OpType", opType),
            Site.Row("tblFabIssDtl", "POSLNO", 1, "SLNO", 1, "FabID", 55, "SPNO", 8, "nQty", 300, "IssQtyA", 290, "IssQtyB", 10, "LOTNo", "L9",
                     "Unit", "MTR", "BOMRECD", 1, "RowType", "1", "OpType", opType),
            Site.Row("tblIssTakaDtl", "SLno", 1, "Shade", "S1", "TotalTakka", 6, "TotalQty", 300, "TakkaSLno", 1, "OpType", opType))
    End Function

    <Fact>
    Public Sub FabI_issue_is_saved_checked_against_stock_and_retrieved()
        Dim issueNo = Woven("kFabIssSave", IssueDoc("R", "New", 0)).Value
        Assert.True(CLng(issueNo) > 0)
        Assert.Equal({"902", "to cutting"}, {Site.LastCall("kFabIssHdrSave")("@WONO"), Site.LastCall("kFabIssHdrSave")("@Remarks")})
        Dim dtl = Site.LastCall("kFabIssDtlsave")
        Assert.Equal({issueNo, "290", "L9"}, {dtl("@IssueNo"), dtl("@IssQtyA"), dtl("@LOTNo")})
        Assert.Equal({issueNo, "S1"}, {Site.LastCall("kFabIssTakasave")("@IssueNo"), Site.LastCall("kFabIssTakasave")("@Shade")})
        Assert.Equal({"902", "1", issueNo}, {Site.LastCall("kFabIssUpdate")("@WONO"), Site.LastCall("kFabIssUpdate")("@IntType"), Site.LastCall("kFabIssUpdate")("@IssueNo")})
        ' Once the issue is saved, the stock check is run for the same issue number.
        Assert.Equal(issueNo, Site.LastCall("kFabIssCheckStockQty")("@IssueNO"))
        AssertSentAndEchoed(Woven("FabIssEdit", A("lngIssueNo", issueNo)), "kFabIssEdit", "@IssueNO", issueNo)
    End Sub

    ''' <summary>A purchase order header as both purchase saves read it; the columns not named here are sent as 0.</summary>
    Private Shared Function PurHdr(reference As String, opType As String) As XElement
        ' Both the fabric and the grey purchase saves send their header through kFabPurHdr, so
        ' both tests build it here. PONo is posted as 0 and the save is expected to return the
        ' real number.
        Dim row = Site.Row("tblFabPurHdr", "PONo", 0, "PurNo", "FP/26/9", "FinYear", 2026, "PoDt", "2026-03-01", "DelDt", "2026-04-01",
                           "VendorID", 31, "Reference", reference, "Curr", "INR", "NetAmt", 2960, "OpType", opType)
        ' The names are split on single spaces. Each string piece must end with a space, or the
        ' last name of one piece would join the first name of the next.
        For Each c In ("Potype CompanyID PurType BDetails MDetails PDestination POrigin FShip1 FShip2 FPMTBY FTerms FpTransmit FMode Source ProcessPoNo " &
                       "TaxID SurPer TaxPer TaxAmt SurAmt Remarks TotAmt ToUnit Type OrderID ExRate ETA ETD PartShip TranShip ExcessQty DrawBack TestRpt " &
                       "BankID Process ToSupp EntryId").Split(" "c)
            ' Every listed column is sent as "0", so each field the header save reads is present
            ' in the document.
            row.Add(New XElement(c, "0"))
        Next
        Return row
    End Function

    Private Shared Function TaxRow(name As String) As XElement
        ' Each purchase test posts two tax rows, a "heading" row and a named tax. The assertions
        ' read only the last tax save, so they check that the second row reached rPoTaxDtlSave
        ' under the new PO number.
        Return Site.Row("tblPoTaxDtl", "TaxName1", name, "TaxName2", "-", "PoType", "F", "TaxPer1", 5, "TaxPer2", 0, "TaxAmt1", 148, "TaxAmt2", 0, "SlNo", 1)
    End Function

    <Fact>
    Public Sub FabPur_order_is_saved_and_retrieved()
        Dim poNo = Woven("kFabPurSave", Site.Doc("xmlDoc", PurHdr("ref-fab", "New"),
            Site.Row("tblFabPurDtl", "POSLNO", 1, "FabID", 55, "SPNO", 8, "ALLOW", 3, "Rate", 14.8, "nQty", 200, "Amount", 2960, "Unit", "MTR",
                     "SDelDt", "2026-03-20", "OpType", "New", "RowType", 1),
            TaxRow("heading"), TaxRow("GST"))).Value
        Assert.True(CLng(poNo) > 0)
        Assert.Equal({"ref-fab", "2960"}, {Site.LastCall("kFabPurHdr")("@Reference"), Site.LastCall("kFabPurHdr")("@NetAmt")})
        Assert.Equal({poNo, "200", "2026-03-20"}, {Site.LastCall("kFabPurDtlsave")("@PONo"), Site.LastCall("kFabPurDtlsave")("@nQty"), Site.LastCall("kFabPurDtlsave")("@SDelDt")})
        Assert.Equal({poNo, "GST"}, {Site.LastCall("rPoTaxDtlSave")("@PoNo"), Site.LastCall("rPoTaxDtlSave")("@TaxName1")})
        ' After saving, the order's detail update runs with Type 1 for the new PO number.
        Assert.Equal({poNo, "1"}, {Site.LastCall("rFabPurDtlUpdate")("@PONO"), Site.LastCall("rFabPurDtlUpdate")("@Type")})
        AssertSentAndEchoed(Woven("FabPurRet", A("lngPoNo", poNo)), "kFabPurRet", "@PONO", poNo)
    End Sub

    Private Shared Function QcDoc(recNo As Integer, opType As String, qcNo As Long) As (String, String)
        ' The QC save reads its document from an argument named "xmldoc" in lower case, unlike the
        ' other saves. The empty-document test keeps to the same name. The detail row splits QcQty
        ' 118 into 110 A-grade and 8 B-grade, with a 2.5 shortage.
        Return Site.Doc("xmldoc",
            Site.Row("tblFabQcHdr", "QcSNo", 4, "Finyear", 2026, "QcNo", qcNo, "RecNO", recNo, "QcDt", "2026-03-03", "Remarks", "passed", "OpType", opType),
            Site.Row("tblFabQcDtl", "SLNO", 1, "RecSLNO", 1, "QcQty", 118, "QcQtyA", 110, "QcQtyB", 8, "ExcessQty", 0, "Shortage", 2.5, "Reason", "holes",
                     "Reject", 1, "Unit", "MTR", "BinNo", "BIN-3", "OpType", opType, "RowType", "1"),
            Site.Row("tblQcTakaDtl", "QcSlno", 1, "Shade", "S2", "TotalTakka", 4, "TotalQty", 118, "TakkaSno", 1, "OpType", opType))
    End Function

    <Fact>
    Public Sub FabQc_pass_is_retrieved_saved_edited_and_printed()
        Dim recNo = 815
        ' Both the single and the multi "new QC" retrievals take the receipt number and type. Each
        ' is checked against its own procedure.
        AssertSentAndEchoed(Woven("FabQcNew", A("lngRecNo", recNo), A("RecType", "R")), "kFabQcNew", "@RecNO", "815", "@Type", "R")
        AssertSentAndEchoed(Woven("MultiFabQcNew", A("lngRecNo", recNo), A("RecType", "R")), "kMultiFabQcNew", "@RecNO", "815", "@Type", "R")

        ' With Type 0 the save uses the plain update procedure. With Type 1 it uses
        ' kMultiFabQcUpdate, which is tested further down.
        Dim qcNo = Woven("kFabQcSave", QcDoc(recNo, "New", 0), A("Type", 0)).Value
        Assert.True(CLng(qcNo) > 0)
        Assert.Equal("815", Site.LastCall("kFabQcHdrSave")("@RecNo"))
        Dim dtl = Site.LastCall("kFabQcDtlsave")
        ' Decimal values reach the procedure as their invariant text, so Shortage 2.5 is sent as
        ' "2.5".
        Assert.Equal({qcNo, "118", "8", "2.5", "BIN-3"}, {dtl("@QcNo"), dtl("@QcQty"), dtl("@QcQtyB"), dtl("@Shortage"), dtl("@BinNo")})
        Assert.Equal({qcNo, "S2"}, {Site.LastCall("kFabQcTakaSave")("@QcNo"), Site.LastCall("kFabQcTakaSave")("@Shade")})
        ' The QC update ties the new QC number to receipt 815 with IntType 1.
        Assert.Equal({qcNo, "1", "815"}, {Site.LastCall("kFabQcUpdate")("@QcNO"), Site.LastCall("kFabQcUpdate")("@IntType"), Site.LastCall("kFabQcUpdate")("@RecNO")})

        AssertSentAndEchoed(Woven("FabQcEdit", A("lngQcNo", qcNo), A("QcType", "R")), "kFabQcEdit", "@QcNO", qcNo, "@Type", "R")
        AssertSentAndEchoed(Woven("MultiFabQcEdit", A("lngQcNo", qcNo), A("QcType", "R")), "kMultiFabQcEdit", "@QcNO", qcNo, "@Type", "R")
        AssertSentAndEchoed(Woven("FabQcPrint", A("lngQcNo", qcNo)), "kFabQcPrint", "@QcNO", qcNo)
    End Sub

    <Fact>
    Public Sub Fabric_master_is_saved_retrieved_and_reported()
        ' The master save takes a file path argument next to the document. It is posted empty
        ' here, and the save still returns a positive fabric id.
        Dim fabId = Woven("FabricMstSave", Site.Doc("xmlDoc", Site.Row("tblFabricMst", "TypeID", 2, "ItemCode", "POP-60", "ContentID", 3, "Width", 58, "CountID", 4,
            "WeavenID", "PL", "Color", "Navy", "Rate", 92.5, "OpStock", 100, "OpStockA", 90, "OpStockB", 10, "StockQty", 100, "Active", "Y", "Unit", "MTR",
            "SecUnit", "KG", "UserCode", "U1", "WidthUnit", "IN", "LstUpdtOn", "2026-03-01", "Reference", "poplin", "GSM", 110, "RateUOMId", 1, "UOMId", 1,
            "OpType", "New", "Fabid", 0)), A("strFilePathName", "")).Value
        Assert.True(CLng(fabId) > 0)
        Dim sent = Site.LastCall("kFabricMstSave")
        Assert.Equal({"POP-60", "Navy", "92.5", "110"}, {sent("@ItemCode"), sent("@Color"), sent("@Rate"), sent("@GSM")})

        AssertSentAndEchoed(Woven("FabricMstRet", A("lngFabId", fabId)), "kFabricMstDet", "@FabId", fabId)
        AssertSentAndEchoed(Woven("RepFabricMst", A("cond", "Active='Y'")), "aRepFabricMst", "@Cond", "Active='Y'")
        ' This print retrieval maps recId to @FabricIssue_id, not to a receipt id.
        AssertSentAndEchoed(Woven("FabricPrintRetrive", A("recId", 73)), "FabricIssuePrint", "@FabricIssue_id", "73")
    End Sub

    <Fact>
    Public Sub FabricGeneralIssue_is_saved_retrieved_and_deleted()
        ' A general issue is posted against a reference: RefNo 4105 with RefType "P". Those values
        ' are what the stock and reference updates are later checked against.
        Dim issueNo = Woven("FabricGeneralIssueHdrInsert", Site.Doc("xmlDoc",
            Site.Row("tblFabIssueHdr", "IssuesNo", 6, "Finyear", 2026, "IssueDt", "2026-03-12", "Remarks", "general", "CompanyId", 1, "ToUnit", "U3",
                     "RefNo", 4105, "Wono", 903, "RefType", "P", "OpType", "New", "CurrUnit", 1, "CType", "C", "IssueNo", 0),
            Site.Row("tblFabIssueDtl", "SlNo", 1, "FabId", 55, "nQty", 40, "IssQtyA", 38, "IssQtyB", 2, "Unit", "MTR", "LotNo", "L4", "POSLNO", 1, "SPNO", 8),
            Site.Row("tblIssTakaDtl", "SLno", 1, "Shade", "S5", "TotalTakka", 2, "TotalQty", 40, "TakkaSLno", 1, "OpType", "New"))).Value
        Assert.True(CLng(issueNo) > 0)
        Assert.Equal({"general", "903"}, {Site.LastCall("aFabIssueHdrInsert")("@Remarks"), Site.LastCall("aFabIssueHdrInsert")("@Wono")})
        Assert.Equal({issueNo, "38", "L4"}, {Site.LastCall("aFabIssueDtlInsert")("@IssueNo"), Site.LastCall("aFabIssueDtlInsert")("@IssQtyA"), Site.LastCall("aFabIssueDtlInsert")("@LotNo")})
        Assert.Equal({issueNo, "S5"}, {Site.LastCall("kFabIssTakasave")("@IssueNo"), Site.LastCall("kFabIssTakasave")("@Shade")})
        ' The stock update runs for the new issue with Type 1.
        Assert.Equal({issueNo, "1"}, {Site.LastCall("aFabIssueStockUpdate")("@IssueNo"), Site.LastCall("aFabIssueStockUpdate")("@Type")})
        Dim upd = Site.LastCall("KGenIssUpdate")
        ' The reference update carries the issue, intType 1 and the posted reference number and
        ' type.
        Assert.Equal({issueNo, "1", "4105", "P"}, {upd("@IssueNo"), upd("@intType"), upd("@RefNo"), upd("@RefType")})

        AssertSentAndEchoed(Woven("FabricGeneralIssueRetrive", A("lngIssueNo", issueNo)), "aFabIssueDtlRetrive", "@IssueNo", issueNo)

        ' Deleting returns an empty value. It is given the reference again because the reversal
        ' call needs it.
        Assert.Equal("", Woven("FabricGeneralIssueDelete", A("lngIssueNo", issueNo), A("lngRefNo", 4105), A("RefType", "P")).Value)
        upd = Site.LastCall("KGenIssUpdate")
        ' The delete posts the same reference update with intType 0. This is the counterpart of
        ' the 1 sent when the issue was saved.
        Assert.Equal({issueNo, "0", "4105", "P"}, {upd("@IssueNo"), upd("@intType"), upd("@RefNo"), upd("@RefType")})
        Assert.Equal(issueNo, Site.LastCall("aFabIssueDelete")("@IssueNo"))
    End Sub

    <Fact>
    Public Sub FabricIssue_is_saved_with_its_lines_under_the_new_id()
        ' This issue save uses its own header and detail tables and procedures. It returns the new
        ' FabricIssue_id.
        Dim id = Woven("FabricIssueSave", Site.Doc("xmlDoc",
            Site.Row("tblFabricIssueHdr", "Company_id", 1, "Remarks", "sample room", "Issue_To", "Cutting", "Gdn_date", "2026-03-13", "Gdn_no", 51,
                     "Created_by", 4, "Created_on", "2026-03-13", "Modified_by", 4, "Modified_on", "2026-03-13", "Fiscal_Year", "2026", "OpType", "New", "FabricIssue_id", 0),
            Site.Row("tblFabricIssueDtl", "Challan_Ref", "CH-8", "FabRecId", 21, "FabRecDtlid", 22, "Qty_Received", 50, "Issue_Qty", 12.5,
                     "Issue_To_Ipo", "IPO-5", "Issue_To_Style", "ST-1", "Remarks", "swatch", "Fbarcode", "FB0001", "Optype", "New"))).Value
        Assert.True(CLng(id) > 0)
        Assert.Equal({"Cutting", "51"}, {Site.LastCall("uspFabricIssueHeaderSave")("@Issue_To"), Site.LastCall("uspFabricIssueHeaderSave")("@Gdn_no")})
        Dim dtl = Site.LastCall("uspFabricIssueDetailSave")
        ' The detail line is saved under the id the header save produced.
        Assert.Equal({id, "12.5", "FB0001"}, {dtl("@FabricIssue_id"), dtl("@Issue_Qty"), dtl("@Fbarcode")})
    End Sub

    <Fact>
    Public Sub FabricReceipt_is_saved_and_printed()
        ' The receipt save returns the new FabRecId. The detail row carries buyer, order and
        ' fabric descriptors, which go to uspFabricRecDetailSave.
        Dim id = Woven("FabricReceiptSave", Site.Doc("xmlDoc",
            Site.Row("tblFabricRecHdr", "ChallanRef", "CH-9", "SupplierId", 31, "Company_id", 1, "Remarks", "sampling", "Grn_date", "2026-03-14", "GatePass", "GP-2",
                     "Grn_no", 61, "Receiveddate", "2026-03-14", "Created_by", 4, "Created_on", "2026-03-14", "Modified_by", 4, "Modified_on", "2026-03-14",
                     "Fiscal_Year", "2026", "OpType", "New", "FabRecId", 0),
            Site.Row("tblFabricRecDtl", "BuyerId", 8, "BuyerGrp", 2, "Style", "ST-2", "Ipo_No", "IPO-6", "Orderid", 77, "Orderref", "OR-1", "ModelRef", "M1",
                     "DivisionId", 1, "Seasonid", 2, "HOD", "HK", "Sample_Type", "Proto", "Fabric_Type", 1, "FabComp", 2, "GSM", 140, "Width", 58, "Color", "Red",
                     "NoofRoll", 3, "Qty_Received", 75, "Rate", 80, "uomid", 1, "Store_No", "S-1", "Remarks", "roll", "Sno", 1, "Optype", "New",
                     "FabricTypeNew", "Twill", "Fbarcode", "FB0002"))).Value
        Assert.True(CLng(id) > 0)
        Assert.Equal({"CH-9", "GP-2"}, {Site.LastCall("uspFabricRecHeaderSave")("@ChallanRef"), Site.LastCall("uspFabricRecHeaderSave")("@GatePass")})
        Dim dtl = Site.LastCall("uspFabricRecDetailSave")
        ' @SwatImage is expected to be "00" even though the posted detail row has no such column,
        ' so the save supplies it.
        Assert.Equal({id, "75", "Twill", "00"}, {dtl("@FabRecid"), dtl("@Qty_Received"), dtl("@FabricTypeNew"), dtl("@SwatImage")})
        AssertSentAndEchoed(Woven("FabricReceiptPrintRetrive", A("recId", id)), "FabricReceiptPrint", "@FabRecId", id)
    End Sub

    <Fact>
    Public Sub FabricSpec_is_saved_retrieved_and_deleted()
        ' This spec row is posted with a Del row beside it. The Del row lists the spec numbers to
        ' remove.
        Dim specRow = Site.Row("tblFabSpec", "Approved", "N", "Ipono", 701, "SpNo", 1, "InsertId", 1, "FabId", 55, "Fabric_ColorId", 3, "Ref1", "shell",
            "StylishId", 2, "OrderId", 77, "Garment_ColorId", 4, "Garment_SizeId", 5, "Pos", "body", "QtyPcs", 500, "Cons", 1.4, "Allow", 3, "Estimate", 721,
            "Qty_UOMID", 1, "Rate", 92.5, "Rate_UOMId", 1, "Amount", 66692.5, "Currc", "INR", "Source", "Local", "Suppliedby", "Buyer", "VendorId", 31,
            "Remarks", "main", "FabReqMadeDt", "2026-03-01", "OpType", "New", "FabReqDt", "2026-03-10")
        Assert.Equal("", Woven("FabricSpecSave", Site.Doc("xmlDoc", specRow, Site.Row("Del", "DelId", "5,'9'"))).Value)
        Dim sent = Site.LastCall("KFabSpecSave")
        Assert.Equal({"701", "1.4", "body", "2026-03-10"}, {sent("@Ipono"), sent("@Cons"), sent("@Pos"), sent("@FabReqDt")})
        ' The delete list "5,'9'" is expected to arrive with its quotes removed, inside an IN
        ' clause run through rExecuteQry. The expected text includes a leading space.
        Assert.Equal(" Delete From tblFabSpec Where SpNo in (5,9)", Site.LastCall("rExecuteQry")("@StrText"))
        AssertSentAndEchoed(Woven("FabricSpecRetrieve", A("StrIpono", 701)), "bFabSpecRetrieve", "@Ipono", "701")

        ' This save returns "1". Its tblCntCns rows are saved one call each after the spec row.
        Assert.Equal("1", Woven("tFabricSpec", Site.Doc("xmlDoc",
            Site.Row("tblFabSpec", "OrderId", 77, "ProcessId", 2, "SpNo", 1, "InsertedId", 1, "Cons", 1.4, "FabId", 55, "Color", "Navy", "Position", "body",
                     "Width", 58, "Estimate", 721, "VendorId", 31, "QtyPcs", 500, "Remarks", "main", "OpType", "New"),
            Site.Row("tblCntCns", "OrderId", 77, "InsertedId", 1, "Asize", "S", "Qty", 200),
            Site.Row("tblCntCns", "OrderId", 77, "InsertedId", 1, "Asize", "M", "Color", "Navy", "Qty", 250))).Value)
        ' a later row may carry an element that an earlier one left out (a null in the client's DataSet)
        Assert.Equal({"S", Nothing}, {Site.LastCalls("tCntCns", 2)(0)("@ASize"), Site.LastCalls("tCntCns", 2)(0)("@Color")})
        ' The spec row values reach tFabricSpec as posted, with OrderId 77 and ProcessId 2.
        Assert.Equal({"77", "2", "Navy", "body"}, {Site.LastCall("tFabricSpec")("@OrderId"), Site.LastCall("tFabricSpec")("@ProcessId"), Site.LastCall("tFabricSpec")("@Color"), Site.LastCall("tFabricSpec")("@Position")})
        ' The last tCntCns call is the second posted row, so it carries size M and quantity 250.
        Assert.Equal({"M", "250"}, {Site.LastCall("tCntCns")("@ASize"), Site.LastCall("tCntCns")("@Qty")})
        AssertSentAndEchoed(Woven("tFabricSpecRet", A("OrderId", 77), A("ProcessId", 2)), "tFabricSpecRet", "@OrderId", "77", "@ProcessId", "2")

        ' The spec delete returns an empty value and passes the order number on as @Ipono.
        Assert.Equal("", Woven("FabricSpecDel", A("StrIpono", 701)).Value)
        Assert.Equal("701", Site.LastCall("rFabricSpecDel")("@Ipono"))
    End Sub

    <Fact>
    Public Sub FabSpec_is_retrieved_and_deleted()
        AssertSentAndEchoed(Woven("bFabSpecRet", A("lngIpono", 702)), "bFabricSpecRet", "@Ipono", "702")
        ' This delete returns "1", while rFabSpecDel below returns an empty value.
        Assert.Equal("1", Woven("tFabSpecDelete", A("OrderId", 78), A("ProcessId", 3)).Value)
        Assert.Equal({"78", "3"}, {Site.LastCall("tFabricSpecDelete")("@OrderId"), Site.LastCall("tFabricSpecDelete")("@ProcessId")})
        Assert.Equal("", Woven("rFabSpecDel", A("lngOrderid", 78)).Value)
        Assert.Equal("78", Site.LastCall("rFabSpecDel")("@Orderid"))
    End Sub

    Private Shared Function UnitReturnDoc(type As String, refType As String) As (String, String)
        ' type and refType are the two inputs the unit-return tests vary. RefNo 4106 is the
        ' purchase order that should reach the update only in the return-against-purchase case.
        Return Site.Doc("xmlDoc",
            Site.Row("tblFabUnitRetHdr", "RetNo", 0, "RetSno", 0, "RetDt", "2026-03-15", "DcNo", "DC-70", "DcDt", "2026-03-15", "FinYear", 2026, "Type", type,
                     "RefType", refType, "RefNo", 4106, "UnitId", 2, "Wono", 904, "Orderid", 77, "CurrUnit", 1, "CType", "C", "Remarks", "excess", "CompanyId", 1,
                     "Userid", 4, "OpType", "New"),
            Site.Row("tblFabUnitRetDtl", "FabId", 55, "nQty", 14, "Unit", "MTR", "LotNo", "L4", "SpNo", 8, "BalNo", "B2", "Slno", 1))
    End Function

    <Fact>
    Public Sub FabUnit_return_is_saved_under_its_new_numbers()
        ' The save returns two numbers joined by "~". The first is the return number that the
        ' detail and update calls carry.
        Dim result = Woven("VFabUnitRetSave", UnitReturnDoc("R", "P"), A("type", "R")).Value.Split("~"c)
        Assert.True(CLng(result(0)) > 0 AndAlso CLng(result(1)) > 0)
        Assert.Equal({"DC-70", "4106"}, {Site.LastCall("VFabUnitRetHdrSave")("@DcNo"), Site.LastCall("VFabUnitRetHdrSave")("@RefNo")})
        Dim dtl = Site.LastCall("VFabUnitRetDtlSave")
        Assert.Equal({result(0), "14", "B2"}, {dtl("@RetNo"), dtl("@nQty"), dtl("@BalNo")})
        ' For type R against reference P, the update is sent @Type "0" and the reference number
        ' 4106 as @Pono.
        Assert.Equal({result(0), "0", "4106"}, {Site.LastCall("VFabUnitRetUpdate")("@RetNO"), Site.LastCall("VFabUnitRetUpdate")("@Type"), Site.LastCall("VFabUnitRetUpdate")("@Pono")})
    End Sub

    <Fact>
    Public Sub GreyDeleteIssue_reverses_the_order_and_deletes_the_issue()
        ' Deleting a grey issue returns an empty value. It takes both the issue and its purchase
        ' order, because the reversal needs the order.
        Assert.Equal("", Woven("GreyDeleteIssue", A("lngIssNo", 912), A("lngPONo", 4107)).Value)
        Dim upd = Site.LastCall("kGreyIssUpdate")
        ' The reversal is the grey issue update with IntType 0 for order 4107 and issue 912.
        Assert.Equal({"4107", "0", "912"}, {upd("@PONO"), upd("@IntType"), upd("@IssueNo")})
        Assert.Equal("912", Site.LastCall("kGreyIssueDel")("@IssueNo"))
    End Sub

    <Fact>
    Public Sub GreyPur_order_is_saved_and_retrieved()
        ' The grey PO shares the header builder and header procedure with the fabric PO. Only the
        ' detail table, detail procedure and update procedure differ.
        Dim poNo = Woven("kGreyPurSave", Site.Doc("xmlDoc", PurHdr("ref-grey", "New"),
            Site.Row("tblGreyPurDtl", "POSLNO", 1, "FabID", 56, "SPNO", 9, "SALLOW", 2, "WALLOW", 4, "Rate", 40, "nQty", 74, "Amount", 2960, "Unit", "MTR",
                     "SDelDt", "2026-03-21", "RowType", "1", "OpType", "New"),
            TaxRow("heading"), TaxRow("VAT"))).Value
        Assert.True(CLng(poNo) > 0)
        Assert.Equal("ref-grey", Site.LastCall("kFabPurHdr")("@Reference"))
        Dim dtl = Site.LastCall("kGreyPurDtlsave")
        Assert.Equal({poNo, "2", "4"}, {dtl("@PONo"), dtl("@SALLOW"), dtl("@WALLOW")})
        Assert.Equal({poNo, "VAT"}, {Site.LastCall("rPoTaxDtlSave")("@PoNo"), Site.LastCall("rPoTaxDtlSave")("@TaxName1")})
        ' The grey save ends with KFabGreyUpdate for the new PO with Type 1, in place of
        ' rFabPurDtlUpdate.
        Assert.Equal({poNo, "1"}, {Site.LastCall("KFabGreyUpdate")("@PONO"), Site.LastCall("KFabGreyUpdate")("@Type")})
        AssertSentAndEchoed(Woven("GreyPurRet", A("lngPoNo", poNo)), "kGreyPurRet", "@PONO", poNo)
    End Sub

    <Fact>
    Public Sub JFab_job_work_receipt_is_saved_with_its_lines_and_rolls()
        ' The job-work receipt posts UnitID and UnitType on the header. Its detail and takka rows
        ' go through the same procedures as the plain fabric receipt.
        Dim recNo = Woven("kJFabRecSave", Site.Doc("xmlDoc",
            Site.Row("tblFabRecHdr", "RecsNo", 7, "Finyear", 2026, "RecNo", 0, "PONO", 4108, "RecDt", "2026-03-16", "DcDt", "2026-03-16", "Remarks", "dyed",
                     "DCNO", "DC-88", "Type", "J", "OpType", "New", "UnitID", 5, "UnitType", "D"),
            Site.Row("tblFabRecDtl", "PoNo", 4108, "POSLNO", 1, "FabID", 57, "RecSLNO", 1, "RecQty", 64, "BalNo", "B9", "Unit", "MTR", "OpType", "New", "RowType", 1),
            Site.Row("tblRecTakaDtl", "RecSLno", 1, "Shade", "S3", "TotalTakka", 2, "TotalQty", 64, "TakkaSno", 1, "OpType", "New")), A("Type", 0)).Value
        Assert.True(CLng(recNo) > 0)
        Assert.Equal({"DC-88", "5", "D"}, {Site.LastCall("kJFabRecpHdrSave")("@DcNo"), Site.LastCall("kJFabRecpHdrSave")("@UnitId"), Site.LastCall("kJFabRecpHdrSave")("@UnitType")})
        Assert.Equal({recNo, "64"}, {Site.LastCall("kFabrecDtlsave")("@RecNo"), Site.LastCall("kFabrecDtlsave")("@RecQty")})
        Assert.Equal({recNo, "S3"}, {Site.LastCall("kFabrecTakasave")("@RecNo"), Site.LastCall("kFabrecTakasave")("@Shade")})
        Dim upd = Site.LastCall("kJFabRecUpdate")
        ' The job-work update has its own procedure but the same parameters as kFabRecUpdate.
        Assert.Equal({recNo, "1", "4108"}, {upd("@RecNO"), upd("@IntType"), upd("@PONO")})
    End Sub

    <Fact>
    Public Sub PropFabricSpec_clears_the_order_then_saves_each_row()
        ' Site keeps calls from earlier tests, so the count is taken first and only calls made
        ' after it are examined. If 3 calls already exist, Skip(3) leaves just this save's calls.
        Dim before = Site.CallsOf("HPropFabSpecSave").Count
        ' Both rows share everything except SlNo and Description, so the order of the saved calls
        ' can be checked on those two fields.
        Dim rowOf = Function(slNo As Integer, description As String) Site.Row("tblFabSpec", "OrderId", 79, "Description", description, "Cons", 1.2, "Color", "Black",
            "QtyPcs", 300, "Estimate", 360, "VendorId", 31, "Remarks", "proposed", "ProcessText", "dyeing", "Process", "D", "Unit", "MTR", "SlNo", slNo)
        ' This save reads its document from an argument named "XmlDoc", with a capital X.
        Assert.Equal("", Woven("PropFabricSpecSave", Site.Doc("XmlDoc", rowOf(1, "shell"), rowOf(2, "lining"))).Value)
        Assert.Equal("79", Site.LastCall("HPropDetSave")("@OrderId"))
        Dim saved = Site.CallsOf("HPropFabSpecSave").Skip(before).ToList()
        ' One HPropFabSpecSave call is expected per posted row, in the order posted.
        Assert.Equal({"shell", "lining"}, saved.Select(Function(c) c("@Description")))
        Assert.Equal({"1", "2"}, saved.Select(Function(c) c("@SlNo")))
    End Sub

    ' ---- Rules and branches the jobs rest on ----

    <Fact>
    Public Sub Editing_a_receipt_reverses_its_balances_before_saving_and_multi_receipts_use_their_own_update()
        ' An edit of receipt 820 produces two updates of the same order. LastCalls returns them
        ' oldest first. The first, with IntType 0, reverses the old balances, and the second, with
        ' IntType 1, applies the saved ones.
        Woven("kFabRecSave", ReceiptDoc(4109, "Edit", 820), A("Type", 0))
        Dim updates = Site.LastCalls("kFabRecUpdate", 2)
        Assert.Equal({"820", "0", "4109"}, {updates(0)("@RecNO"), updates(0)("@IntType"), updates(0)("@PONO")})
        Assert.Equal({"820", "1", "4109"}, {updates(1)("@RecNO"), updates(1)("@IntType"), updates(1)("@PONO")})

        Dim plain = Site.CallsOf("kFabRecUpdate").Count
        ' An edit returns the existing receipt number, "821", not a new one.
        Assert.Equal("821", Woven("kFabRecSave", ReceiptDoc(4109, "Edit", 821), A("Type", 1)).Value)
        ' With Type 1 the plain update procedure is not called at all, so its count stays as it
        ' was.
        Assert.Equal(plain, Site.CallsOf("kFabRecUpdate").Count)
        Dim multi = Site.LastCalls("kMultiFabRecUpdate", 2)
        ' The multi update is sent PONO "0" even though the header posted 4109. Only the receipt
        ' number identifies what it updates.
        Assert.Equal({"821", "0", "0"}, {multi(0)("@RecNO"), multi(0)("@IntType"), multi(0)("@PONO")})
        Assert.Equal({"821", "1", "0"}, {multi(1)("@RecNO"), multi(1)("@IntType"), multi(1)("@PONO")})
    End Sub

    <Fact>
    Public Sub Multi_qc_and_multi_returns_update_through_their_own_procedures()
        ' Type 1 routes the QC update to kMultiFabQcUpdate with the new QC number and receipt 816.
        Dim qcNo = Woven("kFabQcSave", QcDoc(816, "New", 0), A("Type", 1)).Value
        Assert.Equal({qcNo, "1", "816"}, {Site.LastCall("kMultiFabQcUpdate")("@QcNO"), Site.LastCall("kMultiFabQcUpdate")("@IntType"), Site.LastCall("kMultiFabQcUpdate")("@RecNO")})
        ' The return is posted with a header only. The multi update still runs with IntType 1 for
        ' receipt 817.
        Dim retNo = Woven("kFabRetSave", Site.Doc("xmlDoc",
            Site.Row("tblFabRetHdr", "RetsNo", 1, "Finyear", 2026, "RetNo", 0, "RecNO", 817, "RetDt", "2026-03-09", "Purpose", "torn", "OpType", "New")), A("Type", 1)).Value
        Assert.Equal({retNo, "1", "817"}, {Site.LastCall("kMultiFabRetUpdate")("@RetNO"), Site.LastCall("kMultiFabRetUpdate")("@IntType"), Site.LastCall("kMultiFabRetUpdate")("@RecNO")})
    End Sub

    <Fact>
    Public Sub A_grey_issue_updates_its_purchase_order_and_a_fabric_issue_its_work_order()
        ' Issue type "Y" sends the update to the grey procedure, keyed on purchase order 4104 from
        ' the header, not on the work order.
        Dim issueNo = Woven("kFabIssSave", IssueDoc("Y", "New", 0)).Value
        Dim upd = Site.LastCall("kGreyIssUpdate")
        Assert.Equal({"4104", "1", issueNo}, {upd("@PONO"), upd("@IntType"), upd("@IssueNo")})
        Dim plain = Site.CallsOf("kFabIssUpdate").Count
        ' An edit of issue 915 with type "R" makes two work order updates. The first, with IntType
        ' 0, reverses and the second, with IntType 1, reapplies. Both carry work order 902.
        Woven("kFabIssSave", IssueDoc("R", "Edit", 915))
        Dim calls = Site.CallsOf("kFabIssUpdate").Skip(plain).ToList()
        Assert.Equal({"0", "1"}, calls.Select(Function(c) c("@IntType")))
        Assert.All(calls, Sub(c) Assert.Equal({"902", "915"}, {c("@WONO"), c("@IssueNo")}))
    End Sub

    <Theory>
    <InlineData("R", "P", "4106")>
    <InlineData("R", "W", "0")>
    <InlineData("I", "P", "0")>
    Public Sub A_unit_return_passes_its_purchase_order_on_only_for_a_return_against_a_purchase(type As String, refType As String, pono As String)
        ' The same type is posted both in the header row and as a separate argument. Only the
        ' combination of R with reference P is expected to pass 4106 through. The other cases send
        ' "0".
        Woven("VFabUnitRetSave", UnitReturnDoc(type, refType), A("type", type))
        Assert.Equal(pono, Site.LastCall("VFabUnitRetUpdate")("@Pono"))
    End Sub

    <Fact>
    Public Sub A_spec_save_deletes_nothing_when_the_delete_list_is_Z()
        ' The rExecuteQry count is taken first so that any delete query from this save would show
        ' as an increase.
        Dim deletes = Site.CallsOf("rExecuteQry").Count
        Dim row = Site.Row("tblFabSpec", "OrderId", 80, "Ipono", 703, "SpNo", 2, "OpType", "Edit")
        ' Every column the spec save reads is given "0", so the row is complete apart from the
        ' keys set above.
        For Each c In "Approved InsertId FabId Fabric_ColorId Ref1 StylishId Garment_ColorId Garment_SizeId Pos QtyPcs Cons Allow Estimate Qty_UOMID Rate Rate_UOMId Amount Currc Source Suppliedby VendorId Remarks FabReqMadeDt FabReqDt".Split(" "c)
            row.Add(New XElement(c, "0"))
        Next
        Assert.Equal("", Woven("FabricSpecSave", Site.Doc("xmlDoc", row, Site.Row("Del", "DelId", "Z"))).Value)
        Assert.Equal("703", Site.LastCall("KFabSpecSave")("@Ipono"))
        ' With "Z" as the delete list no query is run, while the spec row itself is still saved.
        Assert.Equal(deletes, Site.CallsOf("rExecuteQry").Count)
    End Sub

    ' ---- Error paths the code checks ----

    Public Shared ReadOnly Property SavesWithoutTables As IEnumerable(Of Object())
        Get
            ' Each row gives the save method, the header procedure it would call, the value
            ' returned for a document with no tables, and whether the method takes the Type
            ' argument. Some saves return "0" and others return an empty value.
            Return {
                New Object() {"kFabRecSave", "kFabRecpHdrSave", "", True},
                New Object() {"kFabRetSave", "kFabRetHdrSave", "", True},
                New Object() {"kFabQcSave", "kFabQcHdrSave", "0", True},
                New Object() {"kJFabRecSave", "kJFabRecpHdrSave", "", True},
                New Object() {"kFabBILLSave", "kFabBillHdrSave", "0", False},
                New Object() {"kFabIssSave", "kFabIssHdrSave", "", False},
                New Object() {"kFabPurSave", "kFabPurHdr", "", False},
                New Object() {"kGreyPurSave", "kFabPurHdr", "", False},
                New Object() {"FabAppSave", "kFabAppSave", "", False},
                New Object() {"FabCLoseSave", "kFabCLoseSave", "", False},
                New Object() {"FabricIssueSave", "uspFabricIssueHeaderSave", "0", False},
                New Object() {"FabricReceiptSave", "uspFabricRecHeaderSave", "0", False}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(SavesWithoutTables))>
    Public Sub A_posted_document_without_tables_saves_nothing(method As String, headerProc As String, expected As String, hasType As Boolean)
        Dim before = Site.CallsOf(headerProc).Count
        ' Saves with a Type argument get Type 0 beside the empty document. The others get the
        ' document alone.
        Dim args = If(hasType, {Site.Doc("xmlDoc"), A("Type", 0)}, {Site.Doc("xmlDoc")})
        ' The QC save reads "xmldoc" in lower case, so its empty document is posted under that
        ' name.
        If method = "kFabQcSave" Then args(0) = Site.Doc("xmldoc")
        Assert.Equal(expected, Woven(method, args).Value)
        ' An unchanged count shows that the header procedure was never called for an empty
        ' document.
        Assert.Equal(before, Site.CallsOf(headerProc).Count)
    End Sub

    <Fact>
    Public Sub Saves_without_their_optional_detail_tables_save_the_header_alone()
        ' Both counts are taken first so the test can show that no detail or takka save happened
        ' for these calls.
        Dim details = Site.CallsOf("kFabrecDtlsave").Count
        Dim takas = Site.CallsOf("kFabIssTakasave").Count
        Dim recNo = Woven("kFabRecSave", Site.Doc("xmlDoc", Site.Row("tblFabRecHdr", "sRecNo", 3, "FinYear", 2026, "RecNo", 0, "PONO", 4110, "RecDt", "2026-03-01",
            "DcDt", "2026-03-01", "Remarks", "header only", "DCNO", "DC-90", "Type", "R", "OpType", "New")), A("Type", 0)).Value
        Assert.True(CLng(recNo) > 0)
        Assert.Equal("header only", Site.LastCall("kFabRecpHdrSave")("@Remarks"))
        Assert.Equal(details, Site.CallsOf("kFabrecDtlsave").Count)
        ' Even with only a header, the receipt update still runs for the new number.
        Assert.Equal(recNo, Site.LastCall("kFabRecUpdate")("@RecNO"))

        Dim issueNo = Woven("FabricGeneralIssueHdrInsert", Site.Doc("xmlDoc",
            Site.Row("tblFabIssueHdr", "IssuesNo", 6, "Finyear", 2026, "IssueDt", "2026-03-12", "Remarks", "no bales", "CompanyId", 1, "ToUnit", "U3",
                     "RefNo", 4111, "Wono", 905, "RefType", "P", "OpType", "New", "CurrUnit", 1, "CType", "C", "IssueNo", 0),
            Site.Row("tblFabIssueDtl", "SlNo", 1, "FabId", 55, "nQty", 40, "IssQtyA", 40, "IssQtyB", 0, "Unit", "MTR", "LotNo", "L5", "POSLNO", 1, "SPNO", 8))).Value
        Assert.Equal({issueNo, "L5"}, {Site.LastCall("aFabIssueDtlInsert")("@IssueNo"), Site.LastCall("aFabIssueDtlInsert")("@LotNo")})
        ' With no tblIssTakaDtl row in the general issue, no takka save is made while the detail
        ' line is still saved.
        Assert.Equal(takas, Site.CallsOf("kFabIssTakasave").Count)
    End Sub

    <Fact>
    Public Sub tFabricSpec_returns_the_error_text_when_the_spec_table_is_missing()
        ' The document holds tblCntCns but no tblFabSpec row.
        Dim before = Site.CallsOf("tFabricSpec").Count
        Dim result = Woven("tFabricSpec", Site.Doc("xmlDoc", Site.Row("tblCntCns", "OrderId", 81, "InsertedId", 1, "Asize", "L", "Color", "Red", "Qty", 10))).Value
        ' The save returns the text of the .NET null reference error instead of a number, and it
        ' never reaches tFabricSpec.
        Assert.Contains("Object reference", result)
        Assert.Equal(before, Site.CallsOf("tFabricSpec").Count)
    End Sub
End Class
