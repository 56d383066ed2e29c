' Merchandising and critical path (WovenService): each job over SOAP, with what reached the SQL Server stand-in.
<Collection("site")>
Public Class MerchandisingTests
    ''' <summary>
    ''' Every call in this class goes to the WovenService through Site.Call, and the reply comes
    ''' back as the response XElement that the tests read values from.
    ''' </summary>
    Private Shared Function CallW(method As String, ParamArray args As (String, String)()) As XElement
        Return Site.Call("WovenService", method, args)
    End Function

    ' ---- helpers: compact arguments ----

    ''' <summary>A posted document: "tblA: Col Col2=v | tblB: ..."; a column written without a value gets "1".</summary>
    Private Shared Function DocXml(spec As String) As String
        ' Builds the posted document from a spec. For example, "tblA: X Y=a_b | tblB: Z=3" becomes
        ' <Root><tblA><X>1</X><Y>a b</Y></tblA><tblB><Z>3</Z></tblB></Root>. When a table name
        ' repeats, as "tblPurDtl" does in the SalesSave test, it gives sibling rows with the same
        ' element name.
        Dim root As New XElement("Root")
        For Each part In spec.Split("|"c)
            ' Splitting on ":" also cuts values that contain a colon, such as CompleteTime=10:00.
            ' The table name is head(0), and the rest is joined back with ":" on the next loop so
            ' that those values survive whole.
            Dim head = part.Split(":"c)
            Dim row As New XElement(head(0).Trim())
            For Each col In String.Join(":", head.Skip(1)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' The limit of 2 keeps later "=" signs inside the value, so "Cond=1=1" yields Cond
                ' with the value "1=1". "Jun=" yields a value that is an empty string rather than
                ' "1".
                Dim kv = col.Split({"="c}, 2)
                ' Only values turn "_" into a space, as in Stock_low becoming "Stock low". Names
                ' such as F_GarmentId or Ref_CostNo keep their underscores, because they become
                ' element names.
                row.Add(New XElement(kv(0), If(kv.Length = 2, kv(1).Replace("_", " "), "1")))
            Next
            root.Add(row)
        Next
        ' DisableFormatting posts the document without indentation or line breaks, so no
        ' whitespace text sits between the elements.
        Return root.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>The same spec as a DataSet of text columns.</summary>
    Private Shared Function SpecDataSet(spec As String) As DataSet
        ' Reads the columns of each table from its first row only. Every column is a string
        ' column, because Columns.Add(name) is called with no type.
        Dim ds As New DataSet("Doc")
        For Each tbl In XElement.Parse(DocXml(spec)).Elements()
            If Not ds.Tables.Contains(tbl.Name.LocalName) Then
                Dim t = ds.Tables.Add(tbl.Name.LocalName)
                ' Any later row of the same table must carry the same columns in the same order,
                ' because its values are added by position at the next step.
                For Each c In tbl.Elements() : t.Columns.Add(c.Name.LocalName) : Next
            End If
            ' The values go in by element order, not by name. A row with more elements than the
            ' table has columns makes Rows.Add throw.
            ds.Tables(tbl.Name.LocalName).Rows.Add(tbl.Elements().Select(Function(c) CObj(c.Value)).ToArray())
        Next
        Return ds
    End Function

    ''' <summary>A typed table: each row as name, value pairs; the first row's values give the column types.</summary>
    Private Shared Function MakeTable(name As String, ParamArray rows As Object()()) As DataTable
        ' Rows are written as {"Name", value, "Name2", value2}. For example, {"TaskID", 1, "Days",
        ' 5} gives two Int32 columns.
        Dim t As New DataTable(name)
        ' The first row must hold a value that is not Nothing for each column, since each column's
        ' type comes from that value's GetType.
        For i = 0 To rows(0).Length - 2 Step 2
            t.Columns.Add(CStr(rows(0)(i)), rows(0)(i + 1).GetType())
        Next
        For Each r In rows
            ' Takes the values at odd positions 1, 3, 5 and so on. For example, a row of length 6
            ' gives pairs k = 0..2 and values r(1), r(3), r(5). The names in later rows are not
            ' read, so their values must follow the first row's column order.
            t.Rows.Add(Enumerable.Range(0, r.Length \ 2).Select(Function(k) r(2 * k + 1)).ToArray())
        Next
        Return t
    End Function

    ''' <summary>
    ''' Puts the tables into a DataSet named "Data". An ADO.NET DataTable can belong to only one
    ''' DataSet, so each table passed here must be a new one.
    ''' </summary>
    Private Shared Function MakeSet(ParamArray list As DataTable()) As DataSet
        Dim ds As New DataSet("Data")
        For Each t In list : ds.Tables.Add(t) : Next
        Return ds
    End Function

    ''' <summary>"name=value" is a plain argument, "name=@spec" a posted document, "name=%spec" a DataSet.</summary>
    Private Shared Function Args(list As String()) As (String, String)()
        ' Turns the compact argument strings into the name and value pairs that CallW sends. Every
        ' entry must contain "=", or kv(1) does not exist.
        Return list.Select(Function(a)
                               ' Splits at the first "=" only, so "strCond=BuyerId=2" sends
                               ' strCond with the value "BuyerId=2".
                               Dim kv = a.Split({"="c}, 2)
                               ' "@" posts the spec as a raw XML string. The tuple is built
                               ' directly here rather than through Site.Arg.
                               If kv(1).StartsWith("@") Then Return (kv(0), DocXml(kv(1).Substring(1)))
                               ' "%" sends the same spec as a DataSet of text columns, built by
                               ' SpecDataSet, through Site.DataSetArg.
                               If kv(1).StartsWith("%") Then Return Site.DataSetArg(kv(0), SpecDataSet(kv(1).Substring(1)))
                               Return Site.Arg(kv(0), kv(1))
                           End Function).ToArray()
    End Function

    ''' <summary>"proc @A=1 @B=x | proc2 @C=2": each procedure with the parameter values its last call carried.</summary>
    Private Shared Function Expected(spec As String) As IEnumerable(Of (Proc As String, Params As Dictionary(Of String, String)))
        ' Parses the expected-call spec. Each part separated by "|" is a procedure name followed
        ' by "@Name=value" words. For example, "rTrackDel @TrackId=9" gives ("rTrackDel",
        ' {"@TrackId": "9"}).
        Return spec.Split("|"c).Select(Function(part)
                                           ' RemoveEmptyEntries drops the spaces around "|". A
                                           ' part with only a name, such as "ARepTrackMst", gives
                                           ' an empty dictionary.
                                           Dim words = part.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                                           ' Keys keep their "@", because they are looked up that
                                           ' way in the logged calls. Values turn "_" into a space
                                           ' to match DocXml. A parameter named twice in one part
                                           ' would make ToDictionary throw.
                                           Return (words(0), words.Skip(1).Select(Function(w) w.Split({"="c}, 2)).ToDictionary(Function(kv) kv(0), Function(kv) kv(1).Replace("_", " ")))
                                       End Function).ToList()
    End Function

    Private Shared Function Sql(text As String, ParamArray values As Object()) As DataTable
        Return Site.Query(text, values)
    End Function

    Private Shared Function Scalar(text As String, ParamArray values As Object()) As Object
        ' Returns the first column of the first row. A query that returns no rows makes Rows(0)
        ' throw.
        Return Site.Query(text, values).Rows(0)(0)
    End Function

    ' ---- every procedure-backed method: called with good input, its procedures carry that input ----

    Public Shared ReadOnly Property Methods As IEnumerable(Of Object())
        Get
            ' Each row holds four items: the service method, its argument strings in the form read
            ' by Args, the procedures and parameters expected in the form read by Expected, and
            ' the return kind described on the theory below. The braced rows reach this List
            ' through the Add extension in MerchandisingRows. Some rows build their documents from
            ' the constants at the end of the class with Replace, so those constants must keep the
            ' exact substrings being replaced, such as "IPONO=0" and "OpType=New".
            Return New List(Of Object()) From {
                {"GetTA", {"TrackIdCond=1", "TrackCond=T", "StrCond=C", "StrTempType=B", "Company=3"}, "bTimeandAction @TrackIdCond=1 @TrackCond=T @TempType=B @CompanyId=3", "echo"},
                {"KAlertMessageSend", {"xmlDoc=@tblalertmsg: AlertMsg=Stock_low Alertpriority=2 AlertCrby=9 AlertSubj=Fabric AlertLifeTime=3 PAlertId=0 | tblalertmsgDtl: UserId=14"},
                    "kAlertHdrSave @AlMsg=Stock_low @AlPriority=2 @AlCrBy=9 @AlSubj=Fabric | kAlertDtlsave @UserId=14", "kAlertDtlsave @AltertId"},
                {"KAlertMessageSend", {"xmlDoc=@tblalertmsg: AlertMsg=No_users Alertpriority=1 AlertCrby=9 AlertSubj=Note AlertLifeTime=1 PAlertId=0"}, "kAlertHdrSave @AlMsg=No_users", "#"},
                {"TATemplateSave", {"Data=<TA><Day>5</Day></TA>", "StrDays=15", "StrMode=New"}, "vSaveTATemplates @HeaderDoc=<TA><Day>5</Day></TA> @TADays=15 @Mode=New", ""},
                {"TATemplateRet", {"StrDays=15"}, "vGetTATemplate @TADays=15", "echo"},
                {"ChartMsgInsert", {"xmlDoc=@tblalertmsg: UserId=21 FromUserId=9 Msg=hello"}, "ProcChatInsert @UserId=21 @FromUserId=9 @Msg=hello", ""},
                {"TCRet", {"lngCompID=4", "Type=X"}, "KTCRET @CompanyID=4 @IndType=X", "echo"},
                {"vGetTATemplatePrint", {"StrDays=20"}, "vGetTATemplate @TADays=20", "echo"},
                {"SheduleTA", {"Data=<Tasks/>", "TaNO=0", "Mode=New"}, "sSaveSheduleTA @Doc=<Tasks/> @TANO=0 @Mode=New", "#"},
                {"rTrackSave", {"xmlDoc=@tblTrackMst: TrackName=Washing TrackId=0 OpType=New"}, "rTrackSave @TrackName=Washing @TrackId=0 @OpType=New", ""},
                {"RepTrackMst", New String() {}, "ARepTrackMst", "none"},
                {"rTrackDel", {"intTrackId=9"}, "rTrackDel @TrackId=9", ""},
                {"SaveTrackAssignment", {"Data=<Tracks/>"}, "sSaveTrackAssignMent @Doc=<Tracks/>", ""},
                {"ApprovedSave", {"xmlDoc=@tblAppMst: SampNo=41 Approved=Y AppDt=2026-03-01 AppPerson=Rita AppRemarks=ok OpType=Edit", "StrFilePathName=x"},
                    "kAppSampSave @SampNo=41 @Approved=Y @AppPerson=Rita @OpType=Edit", ""},
                {"AssortDel", {"lngOrderid=61"}, "rAssortDelete @Orderid=61", ""},
                {"AssortRet", {"lngOrderid=61", "Optype=R"}, "rAssortRetrieve @Orderid=61 @Optype=R", "echo"},
                {"rAssortmentInsert", {"XmlDoc=@tblAssortHdr: Orderid=61 Color=Red ColorSlNo=1 Qty=10 OrderQty=100 Allow AssortType=R Rate=3 Optype=New ColorId=5 AssortId=0" &
                    " | tblAssortDtl: Optype=New Orderid=61 Color=Red ColorSlNo=1 Qty=10 OrderQty=100 ASize=M SizeSlNo=2 Ratio ColorId=5 SizeId=8"},
                    "rAssortHdrInsert @Orderid=61 @Color=Red @Qty=10 | rAssortDtlnsert @ASize=M @SizeId=8 | rAssortUpdate @Orderid=61 @Optype=New", ""},
                {"BookedOrder", {"StrSel=IpoNo", "strCond=BuyerId=2"}, "ProBookOrders @strSel=IpoNo @strcond=BuyerId=2", "echo"},
                {"BookedOrderPrint", {"StrProcName=BookedOrderRpt", "Field=IpoNo", "Cond=1=1", "OrderBy=IpoNo"}, "BookedOrderRpt @Field=IpoNo @Cond=1=1 @OrderBy=IpoNo", "echo"},
                {"SH_BuyerOrdAmend", {"StrCond=IpoNo=5"}, "SH_BuyerOrdAmend @StrCond=IpoNo=5", "echo"},
                {"zBuyerOrderCmnt", {"XmlDoc=@tblCommentHdr: CommentNo=0 CommentDt=2026-03-02 GarmentId=3 SeasonId=4 OrderNo=PO-5 Style=ST-5 ArtNo=A5 Type=B CompanyId BuyerId=2 Refer=r OpType=New" &
                    " | tblCommentDtl: TrackId=7 CommentDt=2026-03-02 SubmitDt=2026-03-03 AppDt=2026-03-04 Comments=fit_ok Remarks=- OpType=New"},
                    "zBuyerCmntsHdr @OrderNo=PO-5 @Style=ST-5 @BuyerId=2 | zBuyerCmntsDtl @TrackId=7 @Comments=fit_ok @OpType=New", "zBuyerCmntsDtl @CommentNo"},
                {"tBuyerOrderSaveV2", {"xmlDoc=@" & BuyerHdrV2 & " | " & BuyerDtlV2 & " | tblInstDtl: Inst=Fold Instype=P SLNO OpType=New | tblOrderProcMst: ProdProcessId=4 StylishId SLNO FromQuasanix=N OpType=New" &
                    " | tblOrderDocAttachDtl: DocName=spec.pdf DocType=PDF DefaultFile=Y FileUploadDt=2026-03-01 FileUploadby FileModifydDt=2026-03-01 FileModifyby SLNO OpType=New",
                    "xmlDoc1=@tblOrderCountryDtl: CountryID=6 Dest=Hamburg Rate=4 nQty=100 OrderSLNO ConSLNO DelDt=2026-05-01 OpType=New Remarks=-"},
                    "tSaveBuyerOrderMaster @StyleNo=SN-8 @TranType=BO | tSaveBuyerOrderDetail @OrderNo=PO-8 @ModelNo=M8 | KOrderCountry @CountryID=6 @Dest=Hamburg | kBuyInstSave @Inst=Fold" &
                    " | bOrderProcMstSave @ProdProcessId=4 | bOrderDocAttachDtlSave @DocName=spec.pdf", "tSaveBuyerOrderDetail @IPONO"},
                {"tBuyerOrderSaveV2", {"xmlDoc=@" & BuyerHdrV2.Replace("IPONO=0", "IPONO=88").Replace("OpType=New", "OpType=Edit") & " | " & BuyerDtlV2,
                    "xmlDoc1=@tblOrderCountryDtl: CountryID=6 Dest=Hamburg Rate=4 nQty=100 OrderSLNO ConSLNO DelDt=2026-05-01 OpType=New Remarks=-"},
                    "tSaveBuyerOrderMaster @IPONO=88 @StyleNo=SN-8", "tSaveBuyerOrderDetail @IPONO"},
                {"CAssortDel", {"lngIpono=7", "lngOrderid=62", "lngOrderSlno=1", "lngConSlno=2"}, "bCAssortDelete @Ipono=7 @OrderId=62 @OrderSlno=1 @ConSlno=2", ""},
                {"bCAssortRet", {"lngOrderid=62", "LngOrderSlno=1", "lngConSlno=2", "Optype=C"}, "bCAssortRetrieve @Orderid=62 @OrderSlno=1 @ConSlno=2 @Optype=C", "echo"},
                {"bCAssortmentInsert", {"XmlDoc=@tblAssortHdr: Optype=New Orderid=62 Ipono=7 OrderSlno ConSlno=2 Color=Blue ColorSlNo Qty=5 OrderQty=50 Allow AssortType=R Rate=2 CancelQty HoldQty=0 ShipQty=4 ColorId=6" &
                    " | tblAssortDtl: Orderid=62 Color=Blue ColorSlNo Qty=5 OrderQty=50 ASize=L SizeSlNo=3 Ratio Optype=New OrderSlno ConSlno=2 ColorId=6"},
                    "bCAssortHdrInsert @Orderid=62 @ShipQty=4 @ConSlno=2 | bCAssortDtlnsert @ASize=L | bCAssortUpdate @Ipono=7 @RowNo=1", ""},
                {"GetCMT", {"lngOrderID=33"}, "KCMTRET @OrderID=33", "echo"},
                {"ColorTranfer", {"orderid=33", "oldcol=Red", "newcol=Navy"}, "Callavel_ColorTransfer @Orderid=33 @OldColor=Red @NewColor=Navy", ""},
                {"CostHdrRet", {"lngCostno=5"}, "bCostHdrDet @CostNo=5", "echo"},
                {"CostDtlRet", {"lngCostno=5"}, "bCostDtlRet @CostNo=5 @Type=P", "echo"},
                {"CostPrintRet", {"lngCostno=5", "LngAmendNo=2"}, "KCostingPrint @CostNo=5 @AmendNo=2", "echo"},
                {"bCostSave", {"xmlDoc=@tblCostHdr: " & CostHdr & " | tblCostProcessDetails: SLNO ProcessName=Wash Amount=3 ProcessID=4 OpType=New", "Photo=AQID"},
                    "bCostSave @Style=ST-9 @Cur=USD @BuyerId=2 | kCostProcessSave @ProcessName=Wash @ProcessID=4", "kCostProcessSave @CostNo"},
                {"CostAmend", {"lngCostno=5"}, "kCostAmend @CostNo=5", ""},
                {"EnqRet", {"lngEnqNo=12"}, "kEnqRet @EnqNo=12", "echo"},
                {"kEnquirySave", {"xmlDoc=@tblEnqHdr: " & EnqHdr & " | tblEnqFabricDtl: SLNO FabType=W Content=Cotton Reference=R1 Design=D Counts=40s Width=58 Cons=1.2 Unit=M OpType=New"},
                    "kEnquiryHdrSave @Style=ST-12 @BuyerID=2 @OpType=New | kEnqFabricDtlSave @Content=Cotton @Counts=40s", "kEnqFabricDtlSave @EnqNo"},
                {"EnquiryDelete", {"lngEnqNo=12"}, "rEnqDel @EnqNo=12", ""},
                {"FactoryRet", {"lngFactoryId=8"}, "FactoryDet @FactoryId=8", "echo"},
                {"FactoryCostPrinting", {"lngCostNo=5", "lngAmendNo=0"}, "FactoryCostingPrint @CostNo=5 @AmendNo=0", "echo"},
                {"FactoryCostPrinting", {"lngCostNo=5", "lngAmendNo=2"}, "FactoryCostingPrintAmend @CostNo=5 @AmendNo=2", "echo"},
                {"FactoryCostAmend", {"lngCostno=5", "StrReason=price", "strAmendby=Rita"}, "KFactoryCostAmend @CostNo=5 @Amendby=Rita @AmendReason=price @AmendNo=0", "#"},
                {"FactoryCostingSummaryRet", {"lngCostno=5"}, "RFactoryCostReviewRet @CostNo=5", "echo"},
                {"FactoryOrderSheetReteriveForPrint", {"lngIpono=7", "lngWono=3"}, "FactoryOrderSheet @Ipono=7 @Wono=3", "echo"},
                {"bFactoryPreCostingSave", {"CosttDS=%tblPreCostHdr: " & PreCostHdr & " Approved=N FinFactoryPrice=4 Ref_CostNo=0 | tblPreCostFabricDtl: " & PreCostFabric, "FromCosting=0"},
                    "bFactoryCostingHdrSave @Style=ST-20 @FromCosting=0 @FinFactoryPrice=4 | bFactoryCostFabricDtlSave @FabId=17 @GroupList=G1", "bFactoryCostFabricDtlSave @CostNo"},
                {"GarmentCostRet", {"lngwono=3", "lngunitid=1", "lineid=2"}, "vGetGarmentCost @wono=3 @unitid=1 @lineid=2", "echo"},
                {"GeneralDcEntrySave", {"xmlDoc=@tblDcHdr: DcOutNo=0 OpType=New DcOutDt=2026-03-05 Remarks=r VendorId=12 CompanyId Ret=Y IsProcess=0 ProcDesc=0 Type=G Department=Stores SDcOutNo=0 CnclRmark=late" &
                    " | tblDcDtl: OutSNo ItemType=T ItemDesc=Thread nQty=40 Unit=Cone"},
                    "GeneralDcEntryHdrTbl @VendorId=12 @Department=Stores @OpType=New @CnclRmark=late | GeneralDcEntryDtlTbl @ItemDesc=Thread @nQty=40", ""},
                {"SaveGlobalBudget", {"XmlDoc=@tblBudgetHdr: BudgetId=0 BudgetDate=2026-01-01 CompanyId Year=2026 CreatedBy=3 CreatedOn=2026-01-01 ModifiedBy=3 ModifiedOn=2026-01-01 OpType=New" &
                    " | tblBudgetDtl: BudgetDtlId=0 Jan=1 Feb=2 Mar Apr May Jun= Jul Aug Sep Oct Nov Dec Total=12 BuyerId=2 MerchandiserId=5 SalesCountryId=6"},
                    "spSaveGlobalBudget @Year=2026 @Optype=New | spSaveGlobalBudgetDtl @Feb=2 @Jun=0 @MerchandiserId=5 @Optype=New", "spSaveGlobalBudgetDtl @BudgetId"},
                {"KnitCostRet", {"lngCostno=5"}, "rKnitCostRetrieve @CostNo=5", "echo"},
                {"SaveKnitCosting", {"XmlDoc=@tblKnitCostHdr: " & KnitHdr & " | tblKnitFabricDtl: " & KnitFabric & " | tblKnitTrimDtl: TrimId=9 SlNo Qty=2 Cons Rate Amount | tblKnitProcessDtl: Process=Dye Amount=3 InsertId ProcessId=5"},
                    "rKnitCostHdr @Style=K-1 @OpType=New | rCostFabricDtl @Component=Body @GSM=180 | rCostTrimDtl @TrimId=9 | rCostProcessDtl @ProcessText=Dye @SlNo=0", "rCostFabricDtl @CostNo"},
                {"KnitCostingDelete", {"lngCostNo=5"}, "rKnitCostDel @CostNo=5", ""},
                {"OCRPrint", {"lngOrderId=33"}, "bOrdercomplrpt @Orderid=33", "echo"},
                {"VOrderCancellationSave", {"xmlDoc=@tblCancelHdr: OpType=New CancelId=0 CancelDt=2026-03-06 Orderid=33 Reason=late TotQty=10 TotHoldQty=0 Cancelby=3" &
                    " | tblCancelDtl: ColorId=5 CancelQty=10 HoldQty=0 Slno | tblCancelSize: ColorId=5 ASize=M CancelQty=10 HoldQty=0 SizeSlno"},
                    "VOrderCancelHdrSave @Orderid=33 @Reason=late | VOrderCancelDtlSave @ColorId=5 @CancelQty=10 | VOrderCancelDtlSizeSave @ASize=M | bordCancelUpd @Type=1", "VOrderCancelDtlSave @CancelId"},
                {"OrderReconsEdit", {"lngOrderID=33"}, "KORREdit @OrderID=33", "echo"},
                {"OrderReconsSave", {"xmlDoc=@tblORHdr: OrderID=33 " & ReconHdr & " OpType=New | tblORDtl: ORderID=33 SLNO Expen=Courier AMT=5 CAMT=4 OpType=New"},
                    "kORhdrSave @OrderId=33 @SBDT=2026-02-01 @OpType=New | kORDTLSAVE @Expen=Courier @AMT=5", ""},
                {"OrderSheet", {"lngOrderID=33"}, "KOrderSheet @OrderID=33", "echo"},
                {"OrderSheetPrinting", {"LngIpono=7"}, "OrderSheetF4 @Ipono=7", "echo"},
                {"OrderSheetCntry", {"lngOrderID=33"}, "KOrderSheetCntry @OrderID=33", "echo"},
                {"OrderSheetReteriveForPrint", {"lngIpono=7"}, "OrderSheetPrint @Ipono=7", "echo"},
                {"OrderTranfer", {"lngCompanyId=1", "lngBuyerId=2", "lngIpono=7"}, "AOrderTransfer @CompanyId=1 @BuyerId=2 @Ipono=7", ""},
                {"PayHolidaySave", {"XmlDoc=@tblHoliday: Date=2026-01-26 Name=Republic_Day HolidayId=0"}, "HPayHolidaysave @Date=2026-01-26 @Name=Republic_Day @HolidayId=0", ""},
                {"PayHolidayDelete", {"XmlDoc=@Tbldel: HolidayId=3"}, "HPayHolidayDelete @HolidayId=3", ""},
                {"KPCostSave", {"xmlDoc=@tblCostHdr: OrderId=33 " & PCostHdr & " | tblCostProcessDetails: SLNO Amount=3 ProcessID=4 OpType=New"},
                    "KPCostSave @OrderId=33 @Courier=7 @Optype=New | kPCostProcessSave @ProcessID=4", "kPCostProcessSave @PCostNo"},
                {"GetPostCost", {"lngOrderID=33"}, "KProdPostCost @OrderID=33", "echo"},
                {"PreCostAmend", {"lngCostno=5", "StrReason=fabric", "strAmendby=Rita"}, "KpreCostAmend @CostNo=5 @Amendby=Rita @AmendReason=fabric", "#"},
                {"PreCostingPrinting", {"lngCostNo=5", "lngAmendNo=0"}, "PreCostingPrint @CostNo=5 @AmendNo=0", "echo"},
                {"PreCostingPrinting", {"lngCostNo=5", "lngAmendNo=1"}, "PreCostingPrintAmend @CostNo=5 @AmendNo=1", "echo"},
                {"PreCostingRet", {"lngCostno=5", "BoolFactory=false"}, "RPreCostingRet @CostNo=5", "echo"},
                {"PreCostingRet", {"lngCostno=5", "BoolFactory=true"}, "RFactoryCostingRet @CostNo=5", "echo"},
                {"bPreCostingSave", {"xmlDoc=@tblPreCostHdr: " & PreCostHdr & " | tblPreCostFabricDtl: " & PreCostFabric, "BoolFactory=false"},
                    "bPreCostingHdrSave @Style=ST-20 @AppFlag=N | bPreCostFabricDtlSave @FabId=17 @GroupList=G1", "bPreCostFabricDtlSave @CostNo"},
                {"PreCostingSummaryRet", {"lngCostno=5"}, "RPreCostReviewRet @CostNo=5", "echo"},
                {"QuasanixFactoryCostPrinting", {"lngCostNo=5", "lngAmendNo=0"}, "Quasanix_FactoryCostingPrint @CostNo=5", "echo"},
                {"QuasanixFactoryCostPrinting", {"lngCostNo=5", "lngAmendNo=3"}, "Quasanix_FactoryCostingPrintAmend @CostNo=5 @AmendNo=3", "echo"},
                {"kSampleSave", {"xmlDoc=@tblSampleHdr: " & SampleHdr & " | tblSampleAssort: OrdID=33 Colour=Red OrdQty=6 ASize=M SizeSlno ColorSlno OpType=New ColorId=5", "GetFilePathName=x", "Photo=AQID"},
                    "kSampleHdrSave @Style=S-41 @Purpose=Fit @OpType=New | kSampleAssortSave @Colour=Red @OrdQty=6", "kSampleHdrSave #"},
                {"SampleCrystalPrint", {"lngSampNo=41"}, "SamplingPrint @SampNo=41", "echo"},
                {"kSampleDispatchSave", {"xmlDoc=@tblSample_DispatchHdr: " & DispatchHdr & " | tblSample_DispatchDtl: SAssortDtlId=4 GBarCode=00123 Colour=Red Size=M TotalQty=6 BalanceQty=2 IssueQty=4 OpType=New", "GetFilePathName=x"},
                    "SP_SampleDispatchHdrSave @Buyer=Zara @Style=S-41 | SP_SampleDispatchDtlSave @GBarCode=123 @IssueQty=4", "SP_SampleDispatchDtlSave @DispatchId"},
                {"SampleDispatchTranRetrieve", {"lngSampDispatchId=4"}, "SP_SampleDispatchDetailsRet @DispatchId=4", "echo"},
                {"kSampleSizeSave", {"xmlDoc=@tblAssortHdr: ProgID=0 EntryDt=2026-03-07 BuyerID=2 SampNo=41 JobNo=3 OpType=New" &
                    " | tblAssortDtl: jobNo=3 SampNo=41 UserID=9 SLNo Color=Red ColorSlNo ASize=M SizeSlNo FinQTy=6 completeOn=2026-03-08 CompleteTime=10:00 Remarks=- RowType OpType=New", "lngSampNo=41"},
                    "kSampleSizehdrSave @SampNo=41 @jobNo=3 | kSampleSizeSave @Color=Red @FinQty=6 | KSampleSizeUpdate @Type=1", "kSampleSizeSave @ProgID"},
                {"SampleTranRetrieve", {"lngSampNo=41"}, "Bc_SampleDetailsRet @SampNo=41", "echo"},
                {"SelectGblBudgetHdr", {"Year=2026"}, "SelectGblBudgetHdr @Year=2026", "echo"},
                {"SelectGblBudgetDtl", {"BudgetId=4"}, "SelectGblBudgetDtl @BudgetId=4", "echo"},
                {"SupplierCostPrintRet", {"lngCostno=6"}, "BSuppCostPrint @SuppCostNo=6", "echo"},
                {"BSupplierCostingSave", {"xmlDoc=@tblSuppCostHdr: " & SuppCostHdr & " | tblSuppCostDtl: ProcessDesc=Embroidery AvgCost=2 SuppCost=3 Currc=INR Slno OpType=New"},
                    "BSupplierCostHdrSave @Orderid=33 @SupplierId=15 | BSupplierCostDtlSave @ProcessDesc=Embroidery | UpdateSuppCost @OrderId=33 @Type=1", "BSupplierCostDtlSave @SuppCostNo"},
                {"BSupplierCostingSave", {"xmlDoc=@tblSuppCostHdr: " & SuppCostHdr}, "BSupplierCostHdrSave @Orderid=33 | UpdateSuppCost @OrderId=33 @Type=1", "#"},
                {"SupplierCostNoRetrieve", {"strSuppCostNo=6"}, "rSupplierCostNoRet @SuppCostNo=6", "echo"},
                {"kTDSHEADSave", {"xmlDoc=@tblTDSHead: HeadName=Contract HType=C HSect=194C Period=M Slno TDSHeadsID=0 OpType=New"}, "kTdsHeadSAVE @HeadName=Contract @HSect=194C @OpType=New", ""},
                {"ToGetAssortQty", {"StrCond=OrderId=33"}, "rGetColorWise @StrCond=OrderId=33", "echo"}
            }
        End Get
    End Property

    ''' <summary>returns: "echo" the result holds the first procedure's values; "" nothing or an empty string; "#" a number;
    ''' "proc @P" the value that the last call of proc carried as @P; "none": the procedure takes no parameters.</summary>
    <Theory, MemberData(NameOf(Methods))>
    Public Sub Method_sends_its_input_to_its_procedures(method As String, input As String(), expect As String, returns As String)
        ' Parses the expected spec once. Its list order matters, because procs(0) is the procedure
        ' whose values an "echo" result must contain.
        Dim procs = Expected(expect).ToList()
        ' Counts the logged calls of each expected procedure before the call. Earlier tests have
        ' already logged calls to the same procedures, so only an increase shows that this method
        ' made a call.
        Dim before = procs.Select(Function(p) Site.CallsOf(p.Proc).Count).ToList()
        ' Args turns the compact strings into plain values, XML strings or DataSets before the
        ' call.
        Dim result = CallW(method, Args(input))
        For i = 0 To procs.Count - 1
            ' The message includes the whole response, so a failed call shows the error text the
            ' service returned instead of the save.
            Assert.True(Site.CallsOf(procs(i).Proc).Count > before(i), procs(i).Proc & " was not called; " & method & " returned " & result.ToString())
            ' Only the last call is compared. When a procedure runs once per posted row, the
            ' parameters listed must be those of the final row.
            Dim sent = Site.LastCall(procs(i).Proc)
            For Each p In procs(i).Params
                ' Compares as strings. Parameters left out of the spec are not checked at all.
                Assert.Equal(p.Value, sent(p.Key))
            Next
        Next
        ' When the reply is a list of <string> elements, the last one is the result. For example,
        ' <r><string>ok</string><string>5</string></r> gives "5". Otherwise the whole text of the
        ' reply is used, which is empty when nothing came back.
        Dim value = If(result.HasElements AndAlso result.Elements().All(Function(e) e.Name.LocalName = "string"), result.Elements().Last().Value, result.Value)
        Select Case returns
            Case "echo"
                ' For "echo", each value sent to the first procedure must appear in the result
                ' inside an element named after the parameter without "@". For example, GetTA must
                ' return a <TrackIdCond> whose value is 1.
                For Each p In procs(0).Params
                    Assert.Contains(p.Value, result.Descendants(p.Key.TrimStart("@"c)).Select(Function(e) e.Value))
                Next
            ' "none" checks only that the procedure was called, because it has no parameters to
            ' find in the result.
            Case "none"
            Case "" : Assert.Equal("", value)
            ' "kSampleHdrSave #" is listed here on purpose. Without it, Case Else would split it
            ' and look up a parameter named "#".
            Case "#", "kSampleHdrSave #" : Assert.True(Long.TryParse(value, Nothing) AndAlso CLng(value) > 0, "not a number: " & value)
            Case Else
                ' "proc @P" means the method returned the value that its last call of proc carried
                ' as @P. For example, KAlertMessageSend must return the @AltertId that
                ' kAlertDtlsave received.
                Dim link = returns.Split(" "c)
                Assert.Equal(Site.LastCall(link(0))(link(1)), value)
        End Select
    End Sub

    ' ---- time and action (critical path): the code's own SQL ----

    Private Shared ReadOnly Day1 As New Date(2026, 3, 1)

    ''' <summary>
    ''' Builds the DataSet posted as CriticalPathS: one Header row and, when withDetail is set, two
    ''' tasks with their users. Pass taNo 0 to insert and the existing number to update or delete.
    ''' Pass ipo for a bulk order, or sampNo with ipo 0 for a sample.
    ''' </summary>
    Private Shared Function CriticalPath(taNo As Integer, bulk As Boolean, ipo As Integer, sampNo As Integer, style As String, withDetail As Boolean) As DataSet
        ' ShipDate is Day1 plus 60 days, and the tests expect that value as the stored
        ' PlanBaseDate, not the PlanBasedOnDate of Day1.
        Dim ds = MakeSet(MakeTable("Header", New Object() {"CriticalPathNo", taNo, "CriticalPathDate", Day1, "CompanyID", 1, "BuyerID", 2, "OrderNo", "PO-70", "Style", style,
            "OrderTypeIsBulk", bulk, "IpoNo", ipo, "sampleID", sampNo, "PlanDateBasedOn", 1, "OrderDate", Day1, "ShipDate", Day1.AddDays(60), "PlanBasedOnDate", Day1,
            "PlanDateIsForward", False, "CreatorID", 3, "CreationDate", Day1, "LastUpdaterID", 3, "LastUpdationDate", Day1, "Closed", False, "Template", "T1"}))
        If withDetail Then
            ' Task 1 is colour-wise and takes 5 days, planned for Day1 plus 5. Task 2 depends on
            ' task 1, takes 4 days, and is planned for Day1 plus 9.
            ds.Tables.Add(MakeTable("Detail",
                New Object() {"TaskID", 1, "FirstPlannedDate", Day1.AddDays(5), "PlannedDate", Day1.AddDays(5), "Days", 5, "DependantTaskID", 0, "SerialNo", 1, "IsTaskColorWise", True},
                New Object() {"TaskID", 2, "FirstPlannedDate", Day1.AddDays(9), "PlannedDate", Day1.AddDays(9), "Days", 4, "DependantTaskID", 1, "SerialNo", 2, "IsTaskColorWise", False}))
            ' Assigns user 5 to task 1 and user 6 to task 2. These are the UserIDs that show up in
            ' the user rows read by UserRows.
            ds.Tables.Add(MakeTable("UserDetail", New Object() {"TaskID", 1, "UserID", 5}, New Object() {"TaskID", 2, "UserID", 6}))
        End If
        Return ds
    End Function

    Private Shared Function UserRows(taNo As Integer) As String()
        ' Formats each user row as "TrackID/ColorID/UserID/ActualDt". A NULL column turns into an
        ' empty string through Convert.ToString, so "2//6/..." means task 2 has no ColorID.
        Return Sql("SELECT TrackID, ColorID, UserID, ActualDt FROM tblCPuserdtl WHERE TANo = @p0 ORDER BY TrackID, ColorID", taNo).Rows.Cast(Of DataRow)().
            Select(Function(r) String.Join("/", r.ItemArray.Select(Function(v) Convert.ToString(v)))).ToArray()
    End Function

    ''' <summary>
    ''' Follows one critical path through insert, update and delete. It checks the header, the task
    ''' rows, the per-colour user rows and the order's TAStatus after each step.
    ''' </summary>
    <Fact>
    Public Sub Critical_path_of_a_bulk_order_is_inserted_updated_and_deleted()
        ' Gives order 701 two colours, 11 and 12. That is why the colour-wise task 1 must come
        ' back as two user rows.
        Sql("INSERT INTO tblOrderHdr (IpoNo, TAStatus) VALUES (701, 'N'); INSERT INTO ViewColorStylewise (IPOno, ColorID) VALUES (701, 11); INSERT INTO ViewColorStylewise (IPOno, ColorID) VALUES (701, 12)")
        ' The new TANo is the whole text of the reply.
        Dim taNo = CInt(CallW("InsertCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(0, True, 701, 0, "ST-70", True))).Value)
        ' "B" is the Type stored for a bulk order, as against "S" for a sample in the next test.
        ' PlanBaseDate matches the posted ShipDate.
        Assert.Equal("ST-70/B/S/B/2026-04-30 00:00:00", String.Join("/", Sql("SELECT Style, Type, PlanDtBasedOn, PlanDtType, PlanBaseDate FROM tblCPhdr WHERE TANo = @p0", taNo).Rows(0).ItemArray))
        ' LeadDays and First_PlannedDt come from Days and FirstPlannedDate. TaskGroup is "C" for
        ' the colour-wise task and "D" for the other.
        Assert.Equal({"1/5/2026-03-06 00:00:00/C", "2/4/2026-03-10 00:00:00/D"},
                     Sql("SELECT TrackId, LeadDays, First_PlannedDt, TaskGroup FROM tblCPdtl WHERE TANo = @p0 ORDER BY TrackId", taNo).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)))
        ' A colour-wise task gets one user row per colour of the order; the others keep theirs.
        Assert.Equal({"1/11/5/2026-03-06 00:00:00", "1/12/5/2026-03-06 00:00:00", "2//6/2026-03-10 00:00:00"}, UserRows(taNo))
        ' Saving a path sets the order's TAStatus from N to Y.
        Assert.Equal("Y", Scalar("SELECT TAStatus FROM tblOrderHdr WHERE IpoNo = 701"))

        ' The update posts the same TANo with a new style, and the reply must be the text "true".
        Assert.Equal("true", CallW("UpdateCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(taNo, True, 701, 0, "ST-71", True))).Value)
        Assert.Equal("ST-71/2026-04-30 00:00:00", String.Join("/", Sql("SELECT Style, PlanBaseDate FROM tblCPhdr WHERE TANo = @p0", taNo).Rows(0).ItemArray))
        ' The update must rebuild the user rows to the same three: two colours for task 1 and one
        ' row for task 2.
        Assert.Equal(3, UserRows(taNo).Length)

        ' Deleting needs only the header, so withDetail is False.
        Assert.Equal("true", CallW("DeleteCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(taNo, True, 701, 0, "ST-71", False))).Value)
        ' Adds up the rows left in all three tables. It is written as 0L because a boxed Integer 0
        ' would not equal the Long that the count query returns.
        Assert.Equal(0L, Scalar("SELECT (SELECT COUNT(*) FROM tblCPhdr WHERE TANo = @p0) + (SELECT COUNT(*) FROM tblCPdtl WHERE TANo = @p0) + (SELECT COUNT(*) FROM tblCPuserdtl WHERE TANo = @p0)", taNo))
        ' Deleting the path sets the order's TAStatus back to N.
        Assert.Equal("N", Scalar("SELECT TAStatus FROM tblOrderHdr WHERE IpoNo = 701"))
        ' as with SQL Server's identity, a deleted path's number is not given again
        Assert.True(CInt(CallW("InsertCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(0, True, 701, 0, "ST-72", True))).Value) > taNo)
    End Sub

    ''' <summary>
    ''' Uses a sample instead of an order. The header's Type is "S", task 1 keeps a single user row
    ''' even though it is colour-wise, and TAStatus changes on tblSampleHdr.
    ''' </summary>
    <Fact>
    Public Sub Critical_path_of_a_sample_marks_the_sample_and_keeps_one_user_row_a_task()
        Sql("INSERT INTO tblSampleHdr (SampNo, TAStatus) VALUES (72, 'N')")
        ' Passes ipo 0 and bulk False, which sends the save down the sample branch for sample 72.
        Dim taNo = CInt(CallW("InsertCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(0, False, 0, 72, "ST-72", True))).Value)
        Assert.Equal("S", Scalar("SELECT Type FROM tblCPhdr WHERE TANo = @p0", taNo))
        ' The sample has no colours, so task 1 gets one row with ColorID 0, while task 2 keeps a
        ' NULL ColorID.
        Assert.Equal({"1/0/5/2026-03-06 00:00:00", "2//6/2026-03-10 00:00:00"}, UserRows(taNo))
        Assert.Equal("Y", Scalar("SELECT TAStatus FROM tblSampleHdr WHERE SampNo = 72"))
    End Sub

    ''' <summary>
    ''' Seeds a user row for TANo 901 and then posts a Task row that matches it on Tano, TaskID,
    ''' ColorID and UserID.
    ''' </summary>
    <Fact>
    Public Sub UpdateTask_records_the_completion_of_a_users_task()
        Sql("INSERT INTO tblCPuserdtl (TANo, TrackID, ColorID, UserID) VALUES (901, 4, 0, 7)")
        ' Completed True must be stored as Status "Y". CompletedDate is Day1 plus 2 days and
        ' becomes ActualDt.
        CallW("UpdateTask", Site.DataSetArg("DS", MakeSet(MakeTable("Task",
            New Object() {"Tano", 901, "TaskID", 4, "ColorID", 0, "UserID", 7, "CompletedDate", Day1.AddDays(2), "Completed", True, "Remarks", "cut done"}))))
        Assert.Equal("2026-03-03 00:00:00/Y/cut done", String.Join("/", Sql("SELECT ActualDt, Status, Remarks FROM tblCPuserdtl WHERE TANo = 901").Rows(0).ItemArray))
    End Sub

    ''' <summary>
    ''' Posts two tasks and two WIP notes, and chooses a task by its index.
    ''' </summary>
    <Fact>
    Public Sub InsertWIP_writes_the_latest_progress_note_of_the_chosen_task()
        Dim ds = MakeSet(MakeTable("Task", New Object() {"Tano", 902, "TaskID", 3, "ColorID", 11, "UserID", 5}, New Object() {"Tano", 902, "TaskID", 4, "ColorID", 12, "UserID", 6}),
                         MakeTable("WIP", New Object() {"Comments", "started", "Slno", 1}, New Object() {"Comments", "half done", "Slno", 2}))
        ' TaskIndex 1 counts from zero, so the second Task row is chosen: TrackID 4, ColorID 12,
        ' UserID 6.
        CallW("InsertWIP", Site.DataSetArg("DS", ds), Site.Arg("TaskIndex", 1))
        ' The note written is the second WIP row, "half done" with Slno 2, and it goes under the
        ' chosen task's keys.
        Assert.Equal("4/12/6/half done/2", String.Join("/", Sql("SELECT TrackID, ColorID, UserID, WIP, Slno FROM tblCPhistorydtl WHERE TANo = 902").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub GetTaskAssignMent_lists_tracks_with_their_dependency_or_none()
        ' Track 501 has DependID 0, meaning no dependency. Track 502 depends on 501.
        Sql("INSERT INTO tblTrackMst (TrackId, TrackName) VALUES (501, 'Cutting'); INSERT INTO tblTrackMst (TrackId, TrackName) VALUES (502, 'Sewing');" &
            "INSERT INTO tblTrackAssign (TrackId, Type, DependID, Days, slNo) VALUES (501, 'B', 0, 2, 1); INSERT INTO tblTrackAssign (TrackId, Type, DependID, Days, slNo) VALUES (502, 'B', 501, 3, 2)")
        ' Keeps only tracks above 500 so that tracks seeded by other tests do not change the
        ' expected list.
        Dim rows = CallW("GetTaskAssignMent").Descendants("Table").Where(Function(t) CInt(t.Element("TrackId").Value) > 500).ToList()
        ' A track with no dependency gets an empty Depend. Otherwise Depend holds the name of the
        ' track it depends on.
        Assert.Equal({"Cutting/", "Sewing/Cutting"}, rows.Select(Function(t) t.Element("TrackName").Value & "/" & t.Element("Depend").Value))
    End Sub

    ' ---- retrievals that run the code's own SQL over rows of the schema ----

    <Fact>
    Public Sub BuyerCmntRet_returns_the_comment_header_and_dated_details()
        ' Seeds one comment header joined to its buyer, garment and season masters, plus one
        ' detail line whose track is in tblTrackMst.
        Sql("INSERT INTO tblBuyerMst (BuyerId, Buyer) VALUES (602, 'Zara'); INSERT INTO tblGarmentMst (GarmentId, Garment) VALUES (603, 'Shirt'); INSERT INTO tblSeasonMst (SeasonId, Season) VALUES (604, 'Summer');" &
            "INSERT INTO tblCommentHdr (CommentNo, BuyerId, GarmentId, SeasonId) VALUES (31, 602, 603, 604); INSERT INTO tblTrackMst (TrackId, TrackName) VALUES (605, 'Fit');" &
            "INSERT INTO tblCommentDtl (CommentNo, TrackId, CommentDt, SubmitDt, AppDt, Comments, Remarks, SlNo) VALUES (31, 605, '2026-03-05 00:00:00', '2026-03-06 00:00:00', '2026-03-07 00:00:00', 'fits', 'ok', 1)")
        Dim result = CallW("BuyerCmntRet", Site.Arg("IntCommentNo", 31))
        ' The header comes back as a single <Header> element carrying the master names in place of
        ' their IDs.
        Assert.Equal("Zara/Shirt/Summer", String.Join("/", {"Buyer", "Garment", "Season"}.Select(Function(c) result.Descendants("Header").Single().Element(c).Value)))
        ' Dates come back as dd/MM/yyyy text, so the stored CommentDt and SubmitDt appear with the
        ' day first, joined here by "/".
        Assert.Equal("Fit/05/03/2026/06/03/2026/fits", String.Join("/", {"TrackName", "CommentDt", "SubmitDt", "Comments"}.Select(Function(c) result.Descendants("Details").Single().Element(c).Value)))
    End Sub

    ''' <summary>
    ''' Set once the shared master rows are in place. Inserting them again under the same keys would
    ''' repeat them for every sample seeded in this class.
    ''' </summary>
    Private Shared samplesSeeded As Boolean

    ''' <summary>A sample with its assortment, fabric, trim, process and approval rows, and the masters they point to.</summary>
    Private Shared Sub SeedSample(sampNo As Integer, importerId As Integer)
        ' Only the first call inserts the company, buyers, garment, season, country, user,
        ' enquiry, cost, units, colour, fabric, trim and process masters. Each later call adds
        ' just its own sample rows.
        If Not samplesSeeded Then
            Sql("INSERT INTO tblCompanyMst (CompanyID, Company) VALUES (701, 'Callavel'); INSERT INTO tblBuyerMst (BuyerId, Buyer) VALUES (702, 'Zara'); INSERT INTO tblBuyerMst (BuyerId, Buyer) VALUES (712, 'Inditex');" &
                "INSERT INTO tblGarmentMst (GarmentId, Garment) VALUES (703, 'Shirt'); INSERT INTO tblSeasonMst (SeasonId, Season) VALUES (704, 'Summer'); INSERT INTO tblCountryMst (CountryID, Country) VALUES (706, 'India');" &
                "INSERT INTO tblUserMst (UserId, UserName) VALUES (707, 'rita'); INSERT INTO tblEnqHdr (EnqNo, EnqsNo, EnqDt) VALUES (708, 3, '2026-02-01 00:00:00'); INSERT INTO CostHdr (CostNo, CostsNo, CostDt) VALUES (709, 4, '2026-02-15 00:00:00');" &
                "INSERT INTO tblUomMst (UOMId, UOMDesc, UOMCode) VALUES (710, 'Pieces', 'PCS'); INSERT INTO KPurchaseUnit (TypeId, UnitName) VALUES (711, 'Unit A'); INSERT INTO tblColorMst (ColorId, ColorDesc) VALUES (713, 'Red');" &
                "INSERT INTO tblFabricMst (FabID, ItemCode, TypeID, WeavenID, ContentID, CountID, Rate, Width, OpStock, StockQty, GSM) VALUES (714, 'F-714', 717, 718, 719, 720, 2.5, '58', 10, 5, '180'); INSERT INTO tblTypeMst (TypeID, ItemType) VALUES (717, 'Woven');" &
                "INSERT INTO tblTypeMst (TypeID, ItemType) VALUES (718, 'Twill'); INSERT INTO tblContentMst (ContentID, Content) VALUES (719, 'Cotton'); INSERT INTO tblCountMst (CountID, Counts) VALUES (720, '40s');" &
                "INSERT INTO tblStylishMst (StylishId, StylishDesc) VALUES (715, 'Classic'); INSERT INTO tblGenMst (AccId, AccName) VALUES (716, 'Mills Ltd');" &
                "INSERT INTO tblTrimMst (TrimID, ItemDesc, TypeID, ContentID, ItemCode, ITColor, ITSize, ITStyle, OpStock, StockQty) VALUES (721, 'Button', 717, 719, 'T-721', 'White', '12L', 'Round', 100, 0); INSERT INTO tblProdProcessMst (ProdProcessId, ProdName) VALUES (722, 'Washing')")
            samplesSeeded = True
        End If
        ' @p0 is the sample number and @p1 its ImporterID. Passing 0 matches no row in
        ' tblBuyerMst, which is how a sample without an importer is seeded.
        Sql("INSERT INTO tblSampleHdr (SampNo, SamplesNo, SampDate, BuyerID, GarmentId, CountryID, CompId, Quantity, Style, UserId, EnqNo, CostNo, SeasonId, UOMId, SuppId," &
            " ImporterID, ReqTime, DelReqDate, Purpose) VALUES (@p0, 9, '2026-03-01 00:00:00', 702, 703, 706, 701, 6, 'S-41', 707, 708, 709, 704, 710, 711, @p1," &
            " '2026-03-01 10:30:00', '2026-03-10 00:00:00', 'Fit'); INSERT INTO tblSampleAssort (SampNo, ColorId, Colour, ASize, SizeSlNo, ColorSlNo, OrdQty) VALUES (@p0, 713, 'Red', 'M', 1, 1, 6);" &
            "INSERT INTO tblSampleFabricDtl (SampNo, FabID, Position, Fabric_ColorId, Garment_ColorId, Qty, Cons, UOMId, Allow, TotCons, StylishId, FromQuasanix, MainFabric, Source, SuppId, Remarks, Color, Unit, SLNO) VALUES (@p0, 714, 'Body', 713, 703, 6, 1.5, 710, 0.1, 1.6, 715, 'N', 'Y', 'L', 716, 'main', 'Red', 'M', 1);" &
            "INSERT INTO tblSampleTrims (SampNo, TrimID, Garment_ColorId, GrSize, Qty, Cons, Price, UOMId, Allow, TotCons, StylishId, FromQuasanix, Source, SuppId, Remarks, Unit, TSLNO) VALUES (@p0, 721, 703, 'M', 6, 1, 0.2, 710, 0, 1, 715, 'N', 'L', 716, 'button', 'Pcs', 1);" &
            "INSERT INTO tblSampleProdDtl (SampNo, ProdProcessID, SLNO) VALUES (@p0, 722, 1); INSERT INTO tblSampApp (SampNo, AppDesc, ExpDt, SLNO) VALUES (@p0, 'Lab dip', '2026-03-04', 1)", sampNo, importerId)
    End Sub

    ''' <summary>
    ''' Joins with "/" the named child values of the one element called table. Single throws when
    ''' the result holds none or more than one.
    ''' </summary>
    Private Shared Function Values(result As XElement, table As String, ParamArray columns As String()) As String
        Return String.Join("/", columns.Select(Function(c) result.Descendants(table).Single().Element(c).Value))
    End Function

    <Fact>
    Public Sub SampleRet_returns_the_sample_with_its_details_and_an_importer_only_where_there_is_one()
        ' Sample 41 points to importer 712 and sample 42 to none, so the same query is checked on
        ' both sides of the importer join.
        SeedSample(41, 712)
        SeedSample(42, 0)
        Dim result = CallW("SampleRet", Site.Arg("lngSampNo", 41))
        ' ReqTime comes back as the time of day only, taken from the seeded date and time.
        Assert.Equal("01/03/2026/Zara/Shirt/India/Callavel/Inditex/10:30:00/Fit", Values(result, "tblHeader", "SampDt", "Buyer", "Garment", "Country", "Company", "Importer", "ReqTime", "Purpose"))
        Assert.Equal("Red/M/6", Values(result, "tblSampleAssort", "Colour", "ASize", "OrdQty"))
        ' Stock is 15, which matches the seeded OpStock 10 plus StockQty 5. ItemType, Weaven,
        ' Content and Counts are looked up from the fabric's type, weave, content and count IDs.
        Assert.Equal("Woven/Cotton/Twill/40s/15", Values(result, "tblSampleFabricDtls", "ItemType", "Content", "Weaven", "Counts", "Stock"))
        Assert.Equal("Button/T-721", Values(result, "tblSampleTrims", "ItemDesc", "ItemCode"))
        ' The process and approval tables are checked together in one string.
        Assert.Equal("Washing/Lab dip", Values(result, "tblSampleProdProcess", "ProdName") & "/" & Values(result, "tblSampApp", "AppDesc"))
        ' The importer is an outer join: a sample without one still comes back, with an empty importer.
        Assert.Equal("Zara/", Values(CallW("SampleRet", Site.Arg("lngSampNo", 42)), "tblHeader", "Buyer", "Importer"))
    End Sub

    ''' <summary>
    ''' Checks the header, fabric, trim and importer tables of SampleTranRet. Each ID is replaced by
    ''' the name from its master.
    ''' </summary>
    <Fact>
    Public Sub SampleTranRet_returns_the_sample_joined_to_its_masters()
        SeedSample(43, 712)
        Dim result = CallW("SampleTranRet", Site.Arg("lngSampNo", 43))
        ' EnqDt and CostDt come from the enquiry and costing rows that the sample's EnqNo and
        ' CostNo point to.
        Assert.Equal("01/03/2026/Callavel/rita/01/02/2026/15/02/2026/Summer/Pieces/Unit A/10/03/2026/10:30:00",
                     Values(result, "tblHeader", "SampDate", "Company", "UserName", "EnqDt", "CostDt", "Season", "UOMDesc", "UnitName", "DelReqDate", "ReqTime"))
        ' Composition is the Content of the fabric's ContentID. ColorDesc comes from
        ' Fabric_ColorId, and Garment from Garment_ColorId, matched against the garment master.
        Assert.Equal("F-714/Red/Shirt/Cotton/180/Classic/Mills Ltd", Values(result, "tblSampleFabricDtls", "ItemCode", "ColorDesc", "Garment", "Composition", "GSM", "StylishDesc", "AccName"))
        Assert.Equal("T-721/PCS", Values(result, "tblSampleTrims", "ItemCode", "UomCode"))
        ' The importer comes back in its own table, tblImporter, rather than in the header.
        Assert.Equal("Inditex", Values(result, "tblImporter", "Importer"))
    End Sub

    ' ---- jobs that read the server's files ----

    Private Shared Function HostPath(ParamArray parts As String()) As String
        ' Builds a path under Site.Root's ".run/host" folder. Paths are given with "C:" as a part,
        ' so files the server reads or writes on its drive can be set up and inspected there.
        Return Path.Combine({Site.Root, ".run", "host"}.Concat(parts).ToArray())
    End Function

    ''' <summary>CreateXMLFile saves the document as C:\Target Transaction Files\COMFile.xml, a folder that the server has.</summary>
    Private Shared Sub CreateXmlFile(spec As String)
        ' The folder must exist before the call, because the job writes its file into it and does
        ' not create it.
        Directory.CreateDirectory(HostPath("C:", "Target Transaction Files"))
        ' The posted document becomes COMFile.xml, which BuyerOrderSave and SalesSave then read.
        CallW("CreateXMLFile", ("xmlDoc", DocXml(spec)))
    End Sub

    ''' <summary>
    ''' Covers two save paths: BuyerOrderSave from COMFile.xml and tBuyerOrderSave from
    ''' BuyerOrder.Xml. It then retrieves and deletes the second order.
    ''' </summary>
    <Fact>
    Public Sub Buyer_order_is_saved_from_the_server_files_retrieved_and_deleted()
        ' Makes sure tblOrderHdr has at least one row, so MAX(IpoNo) is not NULL. If 7400 is the
        ' highest IpoNo, the expected next number is 7401.
        Sql("INSERT INTO tblOrderHdr (IpoNo, TAStatus) VALUES (7400, 'N')")
        Dim nextIpo = CLng(Scalar("SELECT MAX(IpoNo) FROM tblOrderHdr")) + 1
        ' GetBuyerMaxNo must return one more than the highest IpoNo.
        Assert.Equal(nextIpo.ToString(), CallW("GetBuyerMaxNo").Value)
        CreateXmlFile("tblOrderMst: IpoDate=2026-03-01 CompId BuyerId=2 TotQty=100 FabType=W OpType=New | tblOrderDtl: OrderId=0 CompId BuyerId=2 GarmentIds=3 CountryId=6" &
                      " OrderNo=PO-74 Style=ST-74 OrderDt=2026-03-01 Unit=Pcs SeasonId=4 ShipDt=2026-05-01 Qty=100 Rate=4 Curr=USD ShipMode=Sea CatId=1 Dest=Hamburg ArtNo=A74 OpType=New")
        ' A "New" save with lngIPoNo 0 takes the next number, and both the header and the detail
        ' procedure must receive it.
        Assert.Equal("true", CallW("BuyerOrderSave", Site.Arg("strOptype", "New"), Site.Arg("lngIPoNo", 0)).Value)
        Assert.Equal(nextIpo.ToString(), Site.LastCall("rBuyerOrderHdrIns")("@IpoNo"))
        Assert.Equal(nextIpo.ToString() & "/PO-74/ST-74", String.Join("/", {"@IpoNo", "@OrderNo", "@Style"}.Select(Function(k) Site.LastCall("rBuyerOrderDtlIns")(k))))

        ' Writes the document that tBuyerOrderSave reads, as the job takes no arguments.
        File.WriteAllText(HostPath("C:", "BuyerOrder.Xml"), DocXml("tblBuyerHdr: IPONO=0 CompanyId BuyerId=2 IPODt=2026-03-01 PckDt=2026-04-01 UserId=3 TotalQty=100 WithLc=N" &
            " Term1=FOB Term2=- OrderType=B Sample=N OpType=New IsAmend=N GarmentType=W | tblBuyerDtl: OrderId=0 GarmentId=3 CompanyId BuyerId=2 SeasonId=4 CountryId=6 OrderNo=PO-75" &
            " Style=ST-75 ArtNo=A75 Qty=100 Rate=4 Curr=USD Unit=Pcs ShipMode=Sea OrderDt=2026-03-01 ShipDt=2026-05-01 FacDelDt=2026-04-20 Dest=Hamburg CatCode=C1 IsAmend=N" &
            " | tblInstDtl: Inst=Fold_flat SLNO OpType=New"))
        ' The reply is the IPO number given to the order, which the checks below expect both
        ' detail procedures to receive.
        Dim ipoNo = CallW("tBuyerOrderSave").Value
        Assert.Equal(ipoNo & "/PO-75", Site.LastCall("tSaveBuyerOrderDetail")("@IPONO") & "/" & Site.LastCall("tSaveBuyerOrderDetail")("@OrderNo"))
        ' "Fold_flat" was written to the file as "Fold flat", so the instruction reaches
        ' kBuyInstSave with its space.
        Assert.Equal(ipoNo & "/Fold flat", Site.LastCall("kBuyInstSave")("@IPONo") & "/" & Site.LastCall("kBuyInstSave")("@Inst"))
        ' an instruction row that can't be saved fails the whole order
        File.WriteAllText(HostPath("C:", "BuyerOrder.Xml"), File.ReadAllText(HostPath("C:", "BuyerOrder.Xml")).Replace("Inst>", "Note>"))
        ' Renaming <Inst> to <Note> leaves tblInstDtl without an Inst column. The whole save must
        ' then fail with that message, followed by "~".
        Assert.EndsWith("'Inst' does not belong to table tblInstDtl.~", CallW("tBuyerOrderSave").Value)

        Assert.Equal(ipoNo, CallW("tBuyerOrderRetrieve", Site.Arg("IPONO", ipoNo)).Descendants("IPONO").Single().Value)
        ' Deleting replies with empty text, and the procedure must receive the same IPONO.
        Assert.Equal("", CallW("tBuyerOrderDelete", Site.Arg("IPONO", ipoNo)).Value)
        Assert.Equal(ipoNo, Site.LastCall("tBuyerOrderDelete")("@IPONO"))
    End Sub

    ''' <summary>
    ''' Works only if the Target Transaction Files folder exists, because BuyerOrder_Ret writes
    ''' COMFile.xml into it.
    ''' </summary>
    <Fact>
    Public Sub BuyerOrder_Ret_writes_the_order_to_the_transaction_file_and_BuyerOrder_Delete_removes_it()
        Directory.CreateDirectory(HostPath("C:", "Target Transaction Files"))
        Dim result = CallW("BuyerOrder_Ret", Site.Arg("lngIPoNo", 88))
        Assert.Equal("88", result.Descendants("IPoNo").Single().Value)
        ' Checks the file on disk, not just the reply, for the order's IPoNo element.
        Assert.Contains("<IPoNo>88</IPoNo>", File.ReadAllText(HostPath("C:", "Target Transaction Files", "COMFile.xml")))
        ' The delete replies "true", and rBuyerOrderDel must receive the same number.
        Assert.Equal("true", CallW("BuyerOrder_Delete", Site.Arg("lngIPoNo", 88)).Value)
        Assert.Equal("88", Site.LastCall("rBuyerOrderDel")("@IPoNo"))
    End Sub

    ''' <summary>
    ''' Mirrors the buyer-order save for purchases: GetSalesMaxNo gives MAX(PoNo) + 1, and SalesSave
    ''' numbers a New purchase with it.
    ''' </summary>
    <Fact>
    Public Sub SalesSave_numbers_a_new_purchase_and_saves_its_lines_from_the_transaction_file()
        Sql("INSERT INTO tblPurHdr (PoNo) VALUES (3100)")
        Dim nextPo = CLng(Scalar("SELECT MAX(PoNo) FROM tblPurHdr")) + 1
        Assert.Equal(nextPo.ToString(), CallW("GetSalesMaxNo").Value)
        ' Has two tblPurDtl rows, so the lines can be checked for numbering in document order.
        CreateXmlFile("tblPurHdr: PoDate=2026-03-01 DelDate=2026-03-20 SupId=15 OpType=New | tblPurDtl: ItemId=31 Rate=2 nQty=10 Amount=20 Unit=Pcs | tblPurDtl: ItemId=32 Rate=3 nQty=5 Amount=15 Unit=Pcs")
        Assert.Equal("true", CallW("SalesSave", Site.Arg("strOptype", "New"), Site.Arg("lngPoNo", 0)).Value)
        Assert.Equal(nextPo & "/15", Site.LastCall("rPurhdrIns")("@PoNo") & "/" & Site.LastCall("rPurhdrIns")("@SupId"))
        Assert.Equal({nextPo & "/1/31", nextPo & "/2/32"}, Site.CallsOf("rPurDtlIns").Skip(Site.CallsOf("rPurDtlIns").Count - 2).Select(Function(c) c("@PoNo") & "/" & c("@PoSNo") & "/" & c("@ItemId")))
    End Sub

    ''' <summary>
    ''' Seeds two orders under IPO 7501 and one under 7502, so numbering must restart at 1 for each
    ''' IPO.
    ''' </summary>
    <Fact>
    Public Sub OrderSlnoInsert_numbers_the_orders_of_each_IPO_from_one()
        Sql("INSERT INTO tblOrderDtl (IpoNo, OrderId) VALUES (7501, 31); INSERT INTO tblOrderDtl (IpoNo, OrderId) VALUES (7501, 32); INSERT INTO tblOrderDtl (IpoNo, OrderId) VALUES (7502, 33)")
        CallW("OrderSlnoInsert")
        Assert.Equal({"7501/31/1", "7501/32/2", "7502/33/1"}, Site.CallsOf("TempSlnoInsert").Where(Function(c) c("@Ipono").StartsWith("750")).
                     Select(Function(c) c("@Ipono") & "/" & c("@OrderId") & "/" & c("@OrderSlno")).ToArray().Reverse().Take(3).Reverse())
    End Sub

    ' ---- error paths that the code checks ----

    Public Shared ReadOnly Property MissingTables As IEnumerable(Of Object())
        Get
            ' Each row gives the method, the name of its document argument, a document that lacks
            ' one of the method's two tables, and the procedure that must not be called.
            Return New List(Of Object()) From {
                {"rAssortmentInsert", "XmlDoc", "tblAssortHdr: Orderid=63 Color=Red ColorSlNo Qty OrderQty Allow AssortType=R Rate Optype=New ColorId AssortId", "rAssortHdrInsert"},
                {"bCAssortmentInsert", "XmlDoc", "tblAssortDtl: Orderid=64 Color=Blue ColorSlNo Qty OrderQty ASize=L SizeSlNo Ratio Optype=New OrderSlno ConSlno ColorId", "bCAssortDtlnsert"},
                {"zBuyerOrderCmnt", "XmlDoc", "tblCommentDtl: TrackId=7 CommentDt=2026-03-02 SubmitDt=2026-03-03 AppDt=2026-03-04 Comments=c Remarks=- OpType=New", "zBuyerCmntsDtl"}
            }
        End Get
    End Property

    <Theory, MemberData(NameOf(MissingTables))>
    Public Sub A_document_without_the_table_the_save_starts_from_returns_the_error_and_saves_nothing(method As String, arg As String, spec As String, proc As String)
        ' Counts the calls before the method runs, so the test proves that no new call was made.
        Dim before = Site.CallsOf(proc).Count
        ' The reply must carry the null-reference message instead of a saved number.
        Assert.Contains("Object reference", CallW(method, (arg, DocXml(spec))).Value)
        Assert.Equal(before, Site.CallsOf(proc).Count)
    End Sub

    ''' <summary>
    ''' Inserts a sample path with details, then posts an update for it with no details.
    ''' </summary>
    <Fact>
    Public Sub UpdateCriticalPath_without_details_rolls_back_and_returns_false()
        Dim taNo = CInt(CallW("InsertCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(0, False, 0, 73, "ST-73", True))).Value)
        ' The update must reply "false" and undo its changes.
        Assert.Equal("false", CallW("UpdateCriticalPath", Site.DataSetArg("CriticalPathS", CriticalPath(taNo, False, 0, 73, "ST-74", False))).Value)
        ' The header keeps ST-73, which shows that the new style ST-74 was rolled back.
        Assert.Equal("ST-73", Scalar("SELECT Style FROM tblCPhdr WHERE TANo = @p0", taNo))
        ' The two user rows from the insert remain: one per task, as a sample path has no colours.
        Assert.Equal(2, UserRows(taNo).Length)
    End Sub

    ' ---- rules the jobs rest on ----

    <Fact>
    Public Sub Editing_buyer_comments_deletes_the_details_before_writing_them_under_the_same_number()
        ' Posts CommentNo 31 with OpType Edit for both header and detail.
        Dim result = CallW("zBuyerOrderCmnt", ("XmlDoc", DocXml("tblCommentHdr: CommentNo=31 CommentDt=2026-03-02 GarmentId=3 SeasonId=4 OrderNo=PO-5 Style=ST-5 ArtNo=A5 Type=B" &
            " CompanyId BuyerId=2 Refer=r OpType=Edit | tblCommentDtl: TrackId=8 CommentDt=2026-03-02 SubmitDt=2026-03-03 AppDt=2026-03-04 Comments=refit Remarks=- OpType=Edit")))
        ' An edit replies with the same comment number rather than a new one.
        Assert.Equal("31", result.Value)
        ' The last two detail calls must be a Delete and then an Edit, both under number 31 for
        ' track 8, so the old lines are removed before the new ones are written.
        Assert.Equal({"31/8/Delete", "31/8/Edit"}, Site.CallsOf("zBuyerCmntsDtl").Skip(Site.CallsOf("zBuyerCmntsDtl").Count - 2).Select(Function(c) c("@CommentNo") & "/" & c("@TrackId") & "/" & c("@OpType")))
    End Sub

    <Fact>
    Public Sub An_approved_pre_costing_is_also_saved_as_factory_costing()
        ' Sets AppFlag and Approved to Y and changes the style to ST-21. That way the factory call
        ' checked below can only come from this save.
        Dim result = CallW("bPreCostingSave", ("xmlDoc", DocXml("tblPreCostHdr: " & PreCostHdr.Replace("AppFlag=N", "AppFlag=Y").Replace("Style=ST-20", "Style=ST-21") &
            " Approved=Y FinFactoryPrice=4 Ref_CostNo=0")), Site.Arg("BoolFactory", "false"))
        ' The pre-costing number is the last <string> of the reply and must be above zero.
        Assert.True(CLng(result.Elements().Last().Value) > 0)
        ' Approving the pre-costing also calls bFactoryCostingHdrSave, with FromCosting set to 1.
        Dim factory = Site.LastCall("bFactoryCostingHdrSave")
        Assert.Equal("ST-21/1/Y", factory("@Style") & "/" & factory("@FromCosting") & "/" & factory("@Approved"))
    End Sub

    ''' <summary>
    ''' Posts only a cancellation header with OpType Delete, for CancelId 55.
    ''' </summary>
    <Fact>
    Public Sub Deleting_an_order_cancellation_reopens_it_and_saves_no_lines()
        Dim before = Site.CallsOf("VOrderCancelDtlSave").Count
        Dim result = CallW("VOrderCancellationSave", ("xmlDoc", DocXml("tblCancelHdr: OpType=Delete CancelId=55 CancelDt=2026-03-06 Orderid=33 Reason=late TotQty=10 TotHoldQty=0 Cancelby=3")))
        ' The reply is the CancelId that was posted.
        Assert.Equal("55", result.Value)
        ' bordCancelUpd receives Type 0 here, while a new cancellation in the method table sends
        ' Type 1.
        Assert.Equal("55/0", Site.LastCall("bordCancelUpd")("@CancelId") & "/" & Site.LastCall("bordCancelUpd")("@Type"))
        Assert.Equal("Delete", Site.LastCall("VOrderCancelHdrSave")("@OpType"))
        ' No line procedure may run for a deletion.
        Assert.Equal(before, Site.CallsOf("VOrderCancelDtlSave").Count)
    End Sub

    ''' <summary>
    ''' Turns the shared enquiry header into an edit of enquiry 12 with a new fabric line.
    ''' </summary>
    <Fact>
    Public Sub Editing_an_enquiry_keeps_its_number()
        Dim result = CallW("kEnquirySave", ("xmlDoc", DocXml("tblEnqHdr: " & EnqHdr.Replace("EnqNo=0", "EnqNo=12").Replace("OpType=New", "OpType=Edit") &
            " | tblEnqFabricDtl: SLNO FabType=W Content=Linen Reference=R1 Design=D Counts=60s Width=58 Cons=1.2 Unit=M OpType=Edit")))
        ' An edit replies with the enquiry's own number.
        Assert.Equal("12", result.Value)
        ' The fabric line is saved under that same number, carrying its new content.
        Assert.Equal("12/Linen", Site.LastCall("kEnqFabricDtlSave")("@EnqNo") & "/" & Site.LastCall("kEnqFabricDtlSave")("@Content"))
    End Sub

    ' ---- posted columns of the larger documents ----

    Private Const BuyerHdrV2 = "tblBuyerHdr: IPONO=0 CompanyId BuyerId=2 IPODt=2026-03-01 PckDt=2026-04-01 UserId=3 TotalQty=100 WithLc=N Term1=FOB Term2=- IsAmend=N GarmentType=W Amendby=0" &
        " AmendReason=- F_GarmentId=3 F_SeasonId=4 Fabric=Twill StyleNo=SN-8 F_ImageId=0 F_CostNo=0 F_EnqNo=0 F_SampleNo=0 Composition_Id Division_Id SCountryId=6 OrderType=B Sample=N Label=L OpType=New"
    ''' <summary>
    ''' Column list of the buyer order detail table in tBuyerOrderSaveV2 documents. Names without a
    ''' value, such as CompanyId or StylishId, are posted as "1" by DocXml.
    ''' </summary>
    Private Const BuyerDtlV2 = "tblBuyerDtl: OrderId=0 CompanyId BuyerId=2 CountryId=6 OrderNo=PO-8 ModelNo=M8 ArtNo=A8 StylishId Qty=100 Rate=4 Exchange_Rate=80 Curr=USD Unit=Pcs ShipMode=Sea" &
        " OrderDt=2026-03-01 ShipDt=2026-05-01 FacDelDt=2026-04-20 Dest=Hamburg CatCode=C1 OrderSLNO IsAmend=N FabLockDt=2026-03-10 TrimLockDt=2026-03-15 GarmentDesc=Shirt"
    ''' <summary>
    ''' Header columns for bCostSave. The test expects the Style, Cur and BuyerId given here to
    ''' reach the bCostSave procedure.
    ''' </summary>
    Private Const CostHdr = "CostsNo=0 Finyear=2026 GarmentId=3 SeasonId=4 CountryId=6 CompanyId BuyerId=2 Cur=USD ExRate=80 TargetPrice=5 ArrivedPrice=5 CostDt=2026-03-01 EnqRef=E1 Style=ST-9" &
        " YarnCost FabricCost=2 TrimCost ProcessCost OverHeadPer OverHead RejectionPer Rejection InterestPer Interest Freight OthExp ProfitPer Profit AgentComPer AgentCom OrderNo=PO-9" &
        " AdjOper=+ AdjValue=0 Optype=New appxDelDt=2026-05-01 AppxQty=500 qtyUnit=Pcs FSource=L TSource=L Fabric=Twill Remarks=- Status=O ImporterID=0 DrawBak=N Label=L USerID=3" &
        " AppBy=0 AppDt=2026-03-01 AppFlag=N CostNo=0"
    ''' <summary>
    ''' Enquiry header columns. The edit test replaces "EnqNo=0" and "OpType=New", so those exact
    ''' substrings must stay. "EnqSNo=0" does not match the first replacement.
    ''' </summary>
    Private Const EnqHdr = "EnqNo=0 EnqSNo=0 Finyear=2026 EnqDt=2026-03-01 SeasonID=4 GarmentID=3 OrderNo=PO-12 Style=ST-12 ArtNo=A12 Curr=USD Dest=Hamburg CompanyID BuyerID=2 TargetPR=5" &
        " ConfirmPr=5 ConfirmDt=2026-03-05 Status=O TSource=L FSource=L Remarks=- AppxQty=500 AppxDelDt=2026-05-01 QtyUnit=Pcs Fabric=Twill CountryId=6 ImporterID=0 DrawBak=N Label=L" &
        " UserID=3 Reference=R OpType=New"
    ''' <summary>
    ''' Pre-costing header shared by bPreCostingSave and bFactoryPreCostingSave. The approval test
    ''' replaces "AppFlag=N" and "Style=ST-20", so each must appear exactly as written here.
    ''' </summary>
    Private Const PreCostHdr = "CostDt=2026-03-01 EnqNo=12 EnqDt=2026-02-01 CostSize=M OrderType=B GarmentId=3 SeasonId=4 BuyerId=2 CompanyId Curr=USD ArrivedPrice_Factory=4" &
        " TargetPrice_Factory=4 ArrivedPrice_Buyer=5 TargetPrice_Buyer=5 ArrivedPrice_PaidByQuasanix=5 Orderno=PO-20 Style=ST-20 FabricCost=2 TrimCost ProcessCost ProfitPer Profit" &
        " Qty=500 Qty_UOMId Fabric=Twill Status=O WithGSP=N Merch_UserId=3 App_UserId=0 AppFlag=N AppDt=2026-03-01 AppMode=M FinYear=2026 Fabric_AllowPer Group1_FGTotal Group2_FGTotal" &
        " Group3_FGTotal Group4_FGTotal Group1_FNTotal Group2_FNTotal Group3_FNTotal Group4_FNTotal Trims_GTotal Trims_NTotal Trims_AllowPer Process_GTotal Process_NTotal" &
        " Process_AllowPer Created_UserId=3 Modify_UserId=3 Modify_Date=2026-03-01 AdjOper=+ AdjValue=0 Amended=N CnfGroup=G1 ImageId=0 Optype=New DivId FactoryNameId=8 CostNo=0 CostSno=0 Amendedcount=0"
    ''' <summary>
    ''' One fabric line posted in both pre-costing saves. The tests expect its FabId 17 and
    ''' GroupList G1 to reach the fabric detail procedures.
    ''' </summary>
    Private Const PreCostFabric = "FabId=17 Cons=1.5 Cons_UOMId Rate=2 Rate_UOMId Currc=USD Cost_Dzn=36 MainFabric=Y GroupList=G1 Source=L SupplierId=15 Remarks=- FromQuasanix=0 StylishId Slno OpType=New"
    ''' <summary>
    ''' Knit costing header. Only Style and OpType are checked at the procedure, and the rest fill
    ''' the columns the save reads.
    ''' </summary>
    Private Const KnitHdr = "CompanyId BuyerId=2 GarmentId=3 OrderNo=PO-K Style=K-1 ArtNo=A CountryId=6 Curr=USD GarmentType=K SeasonId=4 ExRate=80 Refer=R TargetPrice=5 AcheivedPrice=5 OpType=New" &
        " FabricCost=2 TrimCost OverHeadPer OverHead RejectPer RejectAmt IntPer IntAmt OthExp Freight ProfitPer AgentComPer AgentCom AdjustAmt CostDt=2026-03-01 ProfitAmt FtCost" &
        " OtherCost NetTotal=4 TotGarCost=4 Fob=5 CostNo=0"
    ''' <summary>
    ''' Knit fabric line. The test expects Component "Body" and GSM 180 to reach rCostFabricDtl,
    ''' while the measurement columns are posted as "1".
    ''' </summary>
    Private Const KnitFabric = "Component=Body YarnType=Combed Fabric=Jersey GSM=180 ProcessAmt InsertId SlNo WastePer WasteAmt SqlPerMtr ChestInch ChestCms ChestExCms ChestCons BodyInch" &
        " BodyCms BodyExCms BodyCons SleaveInch SleaveCms SleaveExCms SleaveCons"
    ''' <summary>
    ''' Order reconciliation columns. All are posted as "1" except SBDT and SADT. The test checks
    ''' that SBDT reaches kORhdrSave.
    ''' </summary>
    Private Const ReconHdr = "FGConsCost FReqmtrs FOrd FSE FSEPER FREC FSERQ FRECPER Fiss GQCut GQIssSew GQIssPer GCutRejPer GISSFIN GSE GREJPER GSQTY GSES GFPREJPER GNREJ GNREJPER" &
        " SBDT=2026-02-01 SADT=2026-02-03 SDD SFLTP SFLTA SFDEVPER SPLTP SPLTA SPDEVPER SBORDQTY SASHIPQTY SEPER SENOTI SENOTB PSQTY PGARCOST PIVE PIDD TOTEXP totExpAct EDEVPLAN EPL" &
        " CGSAM CSE CNWM CNP CCMD CMT ACGSAM ACSE ACNWM ACNP ACCMD ACMT"
    ''' <summary>
    ''' Post-costing header for KPCostSave. The test expects Courier 7 and Optype New to reach the
    ''' procedure.
    ''' </summary>
    Private Const PCostHdr = "ExRate=80 ArrivedPrice=5 CostDt=2026-03-01 FabricCost=2 TrimCost ProcessCost OverHeadPer OverHead RejectionPer Rejection InterestPer Interest Freight OthExp" &
        " ProfitPer Profit AgentComPer AgentCom AdjOper=+ AdjValue=0 Optype=New Courier=7 ShipQty=500 qtyUnit=Pcs Remarks=- PCostNo=0"
    ''' <summary>
    ''' Sample header for kSampleSave. Style S-41 and Purpose Fit are the values checked at
    ''' kSampleHdrSave.
    ''' </summary>
    Private Const SampleHdr = "SampsNo=0 finyear=2026 SampNo=0 SampDate=2026-03-01 BuyerID=2 GarmentID=3 CountryID=6 CompID Quantity=6 Instructions=- PatternType=P Purpose=Fit FabricWash=N" &
        " GMTWash=N DelReqDate=2026-03-10 MFinished=N UserID=3 Style=S-41 WashDesc=- SBoth=N Others=- EnqNo=12 OrderID=0 Type=S OrderNO=PO-41 IpoNo=0 OrderDt=2026-03-01 FabType=W" &
        " SampleType=Proto GarmentType=W GSM=180 Wgt=0 ArtNo=A41 Reference=R ReqTime=10:00 ImporterID=0 AmendHis=- Label=L SeasonId=4 SuppId=15 OpType=New ModelNo=M41 UOMId" &
        " WITHGSP=N CostNo=0 Fabric=Twill PackingIns=- FabricOrigin=IN SampleSize=M CadRcdDate=2026-03-01 OriginalSampleReceiptDate=2026-03-01 FabricRcdTargetDate=2026-03-02" &
        " FabricRcdDate=2026-03-02 SampleSendingDate=2026-03-09 EmbroideryDesc=- PrintDesc=- DivId OrigSampleReq=N Approved=N"
    ''' <summary>
    ''' Supplier costing header, used both with a detail line and on its own. The test expects
    ''' Orderid 33 and SupplierId 15 at the header procedure, and OrderId 33 at UpdateSuppCost.
    ''' </summary>
    Private Const SuppCostHdr = "SuppCostNo=0 CostDt=2026-03-01 DelDt=2026-04-01 Orderid=33 AvgCost=2 SuppCost=3 ConfimCost=3 Confimby=4 ConfirmDt=2026-03-02 Unit=Pcs SupplierId=15 Approved=N OpType=New"
    ''' <summary>
    ''' Sample dispatch header. The test expects Buyer and Style to reach SP_SampleDispatchHdrSave.
    ''' </summary>
    Private Const DispatchHdr = "DispatchNo=0 DispatchId=0 DispatchDate=2026-03-09 DispatchToId=2 SCutSlipId=7 BuyerId=2 Buyer=Zara STypeId=1 SampleType=Proto SeasonId=4 Season=Summer" &
        " StyleId=41 Style=S-41 GarmentId=3 GarmentDescription=Shirt Company_id Fiscal_Year=2026 OpType=New"
End Class

''' <summary>
''' VB collection initializers call an Add method that takes the braced items as arguments. This
''' extension is what lets each {value, value, ...} in the theory-row lists become one Object() row.
''' </summary>
Module MerchandisingRows
    ''' <summary>Lets a list of theory rows be written as {value, value, ...} items.</summary>
    <Extension>
    Sub Add(list As List(Of Object()), ParamArray row As Object())
        ' ParamArray has already gathered the items into one array, which is stored as a single
        ' row.
        list.Add(row)
    End Sub
End Module
