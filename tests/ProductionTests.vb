' Specs, BOM, work orders and production (WovenService): each job run over SOAP as its users run it,
' checked on what came back and on what reached the SQL Server stand-in.
<Collection("site")>
Public Class ProductionTests

    ''' <summary>
    ''' Every job in this class goes to the WovenService endpoint, so each test passes only the
    ''' method name and its named arguments.
    ''' </summary>
    Private Shared Function Call_(method As String, ParamArray args As (Name As String, Xml As String)()) As XElement
        Return Site.Call("WovenService", method, args)
    End Function

    ''' <summary>
    ''' Gathers Site.Arg and Site.Doc results into one array, so a whole argument list fits inside a
    ''' single MemberData row and can later be spread into Call_.
    ''' </summary>
    Private Shared Function A(ParamArray args As (String, String)()) As (String, String)()
        Return args
    End Function

    Private Shared Sub Seed(sql As String, ParamArray values As Object())
        Site.Query(sql, values)
    End Sub

    ''' <summary>
    ''' Reads column 0 of row 0 and turns it into invariant-culture text, so numbers compare as
    ''' plain strings such as "4" or "1.5" whatever the machine's culture. The query must return at
    ''' least one row.
    ''' </summary>
    Private Shared Function Scalar(sql As String, ParamArray values As Object()) As String
        Return Convert.ToString(Site.Query(sql, values).Rows(0)(0), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>"@P=v|@Q=w": each parameter's text as the procedure received it.</summary>
    Private Shared Sub AssertSent(procName As String, expected As String)
        ' Only the most recent call to the procedure is checked. That is why tests assert right
        ' after the job that made the call, before another test or a later step calls the same
        ' procedure again.
        Dim sent = Site.LastCall(procName)
        ' The split on "=" is limited to two parts, so only the first "=" separates name from
        ' value. For example "@strcond=OrderId=5" gives the name "@strcond" and the value
        ' "OrderId=5".
        For Each pair In expected.Split("|"c)
            Dim kv = pair.Split({"="c}, 2)
            ' The value must match exactly as text. A trimmed, renamed or reformatted argument
            ' fails here, which is how the tables pin down the trimming and renaming the service
            ' does.
            Assert.Equal(kv(1), sent(kv(0)))
        Next
    End Sub

    ' ---------------------------------------------------------------- retrievals through one procedure

    Public Shared ReadOnly Property Retrievals As IEnumerable(Of Object())
        Get
            ' Each row holds the SOAP method, the procedure it must reach, the arguments posted,
            ' and the parameters that procedure must receive. The SOAP argument names and the
            ' parameter names often differ (lngwono becomes @wono, yerNumber becomes @YearNum or
            ' @Yer), so the expected text records the procedure's own names. Padded inputs such as
            ' " ST9 " are expected trimmed. ToGetColorSizeProcess posts one text "44,S" that must
            ' arrive split into @OrderId=44 and @Type=S at the same procedure ToGetColorSizeDet
            ' uses.
            Return New List(Of Object()) From {
                New Object() {"BalanceCutQtyRet", "vGetBalCutQty", A(Site.Arg("lngwono", 11), Site.Arg("lngunitid", 2), Site.Arg("Style", "ST1"), Site.Arg("Color", "Red"), Site.Arg("Size", "M"), Site.Arg("Lotno", "L1"), Site.Arg("Tblno", "T1"), Site.Arg("Comid", 3)), "@wono=11|@unitid=2|@Style=ST1|@Color=Red|@Size=M|@Lotno=L1|@Tblno=T1|@Comid=3"},
                New Object() {"BomRawMat", "KBomRawMat", A(Site.Arg("lngWONO", 19), Site.Arg("con", "Open")), "@WONO=19|@con=Open"},
                New Object() {"UpdateClose", "KUpdateClose", A(Site.Arg("lngOrderID", 20), Site.Arg("intType", 1)), "@OrderID=20|@IntType=1"},
                New Object() {"ColorSizeRet", "bColorSizeRet", A(Site.Arg("lngOrderid", 21), Site.Arg("Optype", "A"), Site.Arg("StrCond", "c1")), "@Orderid=21|@Optype=A|@StrCond=c1"},
                New Object() {"ColorSizeRetSum", "bSpecOrderColorSizeRetSum", A(Site.Arg("lngIpono", 22), Site.Arg("SizeIds", "1,2"), Site.Arg("StrCond", "c2"), Site.Arg("StrOptype", "S")), "@Ipono=22|@SizeIds=1,2|@StrCond=c2|@OpType=S"},
                New Object() {"DlyProdColorRet", "rDlyProdColorRet", A(Site.Doc("xmlDoc", Site.Row("tblProdHdr", "ProdNo", 7, "CurProdProcessId", 2, "PrevProdProcessId", 1, "WoNo", 31, "FstProc", "Y"))), "@ProdNo=7|@CurProdProcessId=2|@PrevProdProcessId=1|@WoNo=31|@FstProc=Y"},
                New Object() {"DlyProdSizeRet", "rDlyProdSizeRet", A(Site.Doc("xmlDoc", Site.Row("tblProdHdr", "ProdNo", 8, "Color", "Navy", "CurProdProcessId", 3, "PrevProdProcessId", 2, "WoNo", 32, "FstProc", "N"))), "@ProdNo=8|@Color=Navy|@WoNo=32|@FstProc=N|@CurProdProcessId=3|@PrevProdProcessId=2"},
                New Object() {"bDocColorSizeRet", "bDocColorSizeRet", A(Site.Arg("lngOrderid", 23), Site.Arg("Optype", "D"), Site.Arg("StrCond", "c3")), "@Orderid=23|@Optype=D|@StrCond=c3"},
                New Object() {"bDocColSizeRet", "bDocAssort", A(Site.Arg("lngOrderid", 24), Site.Arg("lngDocid", 5)), "@Orderid=24|@DocId=5"},
                New Object() {"HourChatRet", "vGetHourWiseProdChat", A(Site.Arg("lngwono", 26), Site.Arg("lngunitid", 1), Site.Arg("Datevalue", "2026-01-02"), Site.Arg("Segment", "S1"), Site.Arg("Operationid", 4)), "@wono=26|@unitid=1|@Datevalue=2026-01-02|@Segment=S1|@Operationid=4"},
                New Object() {"HourwiseComProdRet", "vGetHourWiseComProd", A(Site.Arg("lngwono", 27), Site.Arg("lngunitid", 1), Site.Arg("Datevalue", "2026-01-03"), Site.Arg("Operationid", 5), Site.Arg("segment", "S2"), Site.Arg("color", "Red"), Site.Arg("size", "XL")), "@wono=27|@Datevalue=2026-01-03|@Operationid=5|@Segment=S2|@color=Red|@size=XL"},
                New Object() {"HourwiseProdRet", "vGetHourWiseProd", A(Site.Arg("lngwono", 28), Site.Arg("lngunitid", 2), Site.Arg("Datevalue", "2026-01-04"), Site.Arg("Operationid", 6), Site.Arg("segment", "S3")), "@wono=28|@unitid=2|@Datevalue=2026-01-04|@Operationid=6|@Segment=S3"},
                New Object() {"LineStatusRet", "vGetLineStatus", A(Site.Arg("lngUnitid", 30), Site.Arg("MonthNumber", 5), Site.Arg("yerNumber", 2026)), "@Unitid=30|@MonthNum=5|@YearNum=2026"},
                New Object() {"OptrDtlRet", "vGetOptrDtl", A(Site.Arg("lngUnitid", 31), Site.Arg("lngOperationid", 2), Site.Arg("Style", " ST9 ")), "@Unitid=31|@operationid=2|@Style=ST9"},
                New Object() {"OptrPerformRet", "vGetOptrPerform", A(Site.Arg("lngUnitid", 32), Site.Arg("lngOptrid", 2), Site.Arg("MonthNumber", 6), Site.Arg("yerNumber", 2026), Site.Arg("lngLineid", 3)), "@Unitid=32|@Optrid=2|@Mnth=6|@Yer=2026|@lineid=3"},
                New Object() {"OrderFinished", "ProOrderFinished", A(Site.Arg("strCond", "OrderId=5")), "@strcond=OrderId=5"},
                New Object() {"GetProdDet", "bGetProdDtl", A(Site.Arg("lngOrderID", 34)), "@OrderID=34"},
                New Object() {"GetProdLOT", "KWOLOT", A(Site.Arg("lngWONO", 35)), "@WONO=35"},
                New Object() {"SampleCutSlipTranRetrieve", "SP_SampleCutSlipDetailsRet", A(Site.Arg("lngSampCutSlipId", 37)), "@SCutSlipId=37"},
                New Object() {"ServiceDtlRet", "HMachServiceRet", A(Site.Arg("ServiceId", 38)), "@ServiceId=38"},
                New Object() {"SpecRet", "kfabpurdtl", A(Site.Arg("Type", 1), Site.Arg("lngIPONO", 39), Site.Arg("lngOrderId", 2), Site.Arg("strCond", "c4"), Site.Arg("strSource", "src"), Site.Arg("ProcType", "P")), "@IPONO=39|@OrderId=2|@StrCond=c4|@StrSource=src|@Type=1|@ProcType=P"},
                New Object() {"bSpecOrderColorSizeRet", "bSpecOrderColorSizeRet", A(Site.Arg("LngIpono", 40), Site.Arg("StrCond", "c5")), "@Ipono=40|@StrCond=c5"},
                New Object() {"TimeStudyRet", "VGetTimeandStudy", A(Site.Arg("lngtimestudyid", 41)), "@timestudyid=41"},
                New Object() {"TimeStudyRet_Rpt", "VGetTimeandStudyRpt", A(Site.Arg("lngtimestudyid", 42)), "@timestudyid=42"},
                New Object() {"ToGetColorSizeDet", "rGetColorSizeProcess", A(Site.Arg("lngOrderId", 43), Site.Arg("strType", "C")), "@OrderId=43|@Type=C"},
                New Object() {"ToGetColorSizeProcess", "rGetColorSizeProcess", A(Site.Arg("StrSendText", "44,S")), "@OrderId=44|@Type=S"},
                New Object() {"UnitStatusRet", "vGetUnitStatus", A(Site.Arg("lngUnitid", 45), Site.Arg("MonthNumber", 7), Site.Arg("yerNumber", 2026)), "@Unitid=45|@PlanMonth=7|@Yer=2026"},
                New Object() {"UnitwiseStatusRet", "vGetUnitMachDtl", A(Site.Arg("lnglineid", 46)), "@lineid=46"},
                New Object() {"WorkOrderRequest", "WorkOrderRequest", A(Site.Arg("lngWONO", 50), Site.Arg("Type", "2")), "@WONO=50|@Type=2"},
                New Object() {"kBomISsNew", "rBomFabIssRetNew", A(Site.Arg("lngWONO", 18), Site.Arg("Type", 1)), "@Wono=18|@Type=1"}
            }
        End Get
    End Property

    ''' <summary>
    ''' One case per Retrievals row: the arguments are checked on the way in, and each expected
    ''' parameter value is checked again in the returned rows.
    ''' </summary>
    <Theory, MemberData(NameOf(Retrievals))>
    Public Sub Retrieval_sends_its_arguments_and_returns_the_procedure_rows(method As String, procName As String, args As (String, String)(), expected As String)
        ' The pairs are rebuilt into a fresh array so they can be passed as the ParamArray of
        ' Call_.
        Dim result = Call_(method, args.Select(Function(a) (a.Item1, a.Item2)).ToArray())
        ' This first checks what the procedure received, before anything is read from the returned
        ' XML.
        AssertSent(procName, expected)
        For Each pair In expected.Split("|"c)
            Dim kv = pair.Split({"="c}, 2)
            ' Each parameter must show up exactly once in the result, under its name without "@"
            ' and with the same text. For example "@WONO=35" needs one WONO element holding "35",
            ' which shows that the procedure's rows reach the caller unchanged.
            Assert.Equal(kv(1), Site.Values(result, kv(0).TrimStart("@"c)).Single())
        Next
    End Sub

    ''' <summary>
    ''' kLoadComp takes no arguments, so its call is counted instead of checked parameter by
    ''' parameter.
    ''' </summary>
    <Fact>
    Public Sub LoadComp_returns_the_components_of_kLoadComp()
        ' Other tests in the "site" collection may also call kLoadComp, so the count is taken
        ' before the call. The test then expects exactly one more call, not a total.
        Dim before = Site.CallsOf("kLoadComp").Count
        Dim result = Call_("LoadComp")
        ' The reply holds a single NewDataSet element, which is the shape a serialized DataSet
        ' with no name of its own takes.
        Assert.Equal("NewDataSet", result.Elements().Single().Name.LocalName)
        Assert.Equal(before + 1, Site.CallsOf("kLoadComp").Count)
    End Sub

    ' ---------------------------------------------------------------- saves of one posted row

    Public Shared ReadOnly Property OneRowSaves As IEnumerable(Of Object())
        Get
            ' Each row gives the SOAP method, the name of its XML argument (its casing varies
            ' between "XmlDoc" and "xmlDoc"), the procedure, the one posted row, and a sample of
            ' the parameters that row must fill.
            Return New List(Of Object()) From {
                New Object() {"OperationSave", "XmlDoc", "HOperationSave", Site.Row("tblOperation", "OperationID", 1, "OprGroup", "Sewing", "OprSubgroup", "Collar", "Operation", "Hem",
                    "Qty60", 60, "Rate60", 1.1, "Qty70", 70, "Rate70", 1.2, "Qty80", 80, "Rate80", 1.3, "Qty90", 90, "Rate90", 1.4, "Qty100", 100, "Rate100", 1.5, "STM", 0.5, "MachineID", 3,
                    "OpType", "New", "TailorNos", 2, "HelperNos", 1, "CheckerNos", 1, "Helperwages", 100, "TailorWages", 200, "CheckerWages", 150),
                    "@Operation=Hem|@OprGroup=Sewing|@Qty100=100|@Rate100=1.5|@MachineID=3|@OpType=New|@CheckerWages=150"},
                New Object() {"PartMasterSave", "XmlDoc", "vPartMaster", Site.Row("tblPart", "OpType", "New", "partid", 0, "Partname", "Needle", "Cost", 5, "Description", "DBx1"),
                    "@OpType=New|@partid=0|@PartName=Needle|@Cost=5|@Description=DBx1"},
                New Object() {"StartEffSave", "XmlDoc", "vStartEff", Site.Row("tblStartEff", "OpType", "New", "StartEffid", 0, "Group", "Shirts", "SubGroup", "Formal", "Garmentid", 3, "Style", "ST4",
                    "FirstDay", 40, "SecondDay", 50, "ThirdDay", 60, "ForthDay", 70, "FifthDay", 80),
                    "@Group=Shirts|@SubGroup=Formal|@Garmentid=3|@Style=ST4|@FirstDay=40|@FifthDay=80"},
                New Object() {"ThreadSave", "XmlDoc", "HThreadSave", Site.Row("tblThread", "Thread", "Poly 40", "ThreadId", 6, "OpType", "Edit"), "@Thread=Poly 40|@ThreadId=6|@OpType=Edit"},
                New Object() {"ProdProcessSave", "xmlDoc", "rProdProcessMstSave", Site.Row("tblProdProcess", "ProdProcessID", 0, "ProdName", "Cutting", "ProdCode", "CUT", "ProdPurchase", "N", "Type", "P",
                    "LeadDays", 2, "Slno", 1, "DepdProcessid", 0, "Defal", "Y", "PaidByQuasanix", "N", "Active", "Y"),
                    "@ProdProcessId=0|@ProdName=Cutting|@ProdCode=CUT|@LeadDays=2|@Active=Y"}
            }
        End Get
    End Property

    ''' <summary>
    ''' One case per OneRowSaves row: the row is posted alone inside a document, and only the listed
    ''' columns are checked on the procedure.
    ''' </summary>
    <Theory, MemberData(NameOf(OneRowSaves))>
    Public Sub Save_sends_the_posted_row_to_its_procedure(method As String, argName As String, procName As String, row As XElement, expected As String)
        Dim result = Call_(method, Site.Doc(argName, row))
        ' An empty reply means the save reported no error. Errors come back as text, as
        ' Errors_come_back_as_text_and_undo_the_save shows.
        Assert.Equal("", result.Value)
        AssertSent(procName, expected)
    End Sub

    <Fact>
    Public Sub ProdProcessRet_lists_the_processes_of_rProdProcessRet()
        ' As with kLoadComp, calls are counted before and after, so calls made by other tests
        ' don't matter.
        Dim before = Site.CallsOf("rProdProcessRet").Count
        Dim result = Call_("ProdProcessRet")
        Assert.Equal("Details", result.Elements().Single().Name.LocalName)
        Assert.Equal(before + 1, Site.CallsOf("rProdProcessRet").Count)
    End Sub

    <Fact>
    Public Sub TargetSave_posts_each_day_target_for_the_plan()
        ' Two target rows go in one document, while the plan id comes as a separate argument and
        ' not from the rows.
        Dim result = Call_("TargetSave", Site.Doc("xmlDoc", Site.Row("tblTarget", "Target", 120, "plandt", "2026-03-04"),
                                                   Site.Row("tblTarget", "Target", 130, "plandt", "2026-03-05")), Site.Arg("prodid", 77))
        Assert.Equal("", result.Value)
        ' Filtering on plan 77 keeps out VTargetSave calls made by TargetSaveMove and other tests.
        Dim calls = Site.CallsOf("VTargetSave").Where(Function(c) c("@ProdPlanID") = "77").ToList()
        ' One call per posted row, in document order, and each call carries the shared plan id.
        Assert.Equal({"120", "130"}, calls.Select(Function(c) c("@Target")))
        ' The row's plandt field must arrive as @pnldt.
        Assert.Equal({"2026-03-04", "2026-03-05"}, calls.Select(Function(c) c("@pnldt")))
    End Sub

    <Fact>
    Public Sub TargetSaveMove_moves_the_plan_to_new_dates_and_line_and_posts_the_targets_again()
        Seed("INSERT INTO tblProdPlannerHdr (ProdPlanID, StartDt, EndDt) VALUES (378, '2026-01-01', '2026-01-05');
              INSERT INTO tblProdPlannerLineDtl (ProdPlanID, LineId) VALUES (378, 1); INSERT INTO tblDayWisePlanQty (ProdPlanID) VALUES (378)")
        Dim result = Call_("TargetSaveMove", Site.Doc("xmlDoc", Site.Row("tblTarget", "ProdPlanID", 378, "Target", 90, "plandt", "2026-03-04")),
                           Site.Arg("newline", 4), Site.Arg("stdt", "2026-03-01"), Site.Arg("enddt", "2026-03-09"))
        ' "Moved" is the success text of this job, unlike the empty reply the plain saves return.
        Assert.Equal("Moved", result.Value)
        Dim plan = Site.Query("SELECT StartDt, EndDt FROM tblProdPlannerHdr WHERE ProdPlanID = 378").Rows(0)
        Assert.Equal("2026-03-01", plan(0))
        Assert.Equal("2026-03-09", plan(1))
        ' The plan's line is replaced by the newline argument, 4.
        Assert.Equal("4", Scalar("SELECT LineId FROM tblProdPlannerLineDtl WHERE ProdPlanID = 378"))
        ' The old day-wise quantities are all removed before the targets are posted again.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM tblDayWisePlanQty WHERE ProdPlanID = 378"))
        ' The target row's own ProdPlanID, 378, is the one sent, since this job takes no prodid
        ' argument.
        AssertSent("VTargetSave", "@ProdPlanID=378|@Target=90|@pnldt=2026-03-04")
    End Sub

    <Fact>
    Public Sub ServiceReqSave_saves_the_request_and_its_lines_under_the_new_request_number()
        ' One header posted as new with RequestId 0 and one line. The line has no RequestId of its
        ' own.
        Dim result = Call_("ServiceReqSave", Site.Doc("xmlDoc",
            Site.Row("tblServiceReqHdr", "RequestId", 0, "OpType", "New", "RequestDate", "2026-03-04", "RespPerId", 2, "ApprovedDate", "2026-03-05", "Approved", "Y", "ApprovedBy", 3, "TotalCost", 500),
            Site.Row("tblServiceReqDtl", "UnitId", 1, "LineId", 2, "MachineId", 3, "RefNo", "R17", "PartId", 4, "DescId", 5, "Nos", 2, "Cost", 250, "Approved", "Y", "ServiceType", "Repair", "Remarks", "belt")))
        Assert.Equal("", result.Value)
        AssertSent("HServiceReqHdrSave", "@RequestId=0|@OpType=New|@RequestDate=2026-03-04|@TotalCost=500")
        AssertSent("HServiceReqDtlSave", "@MachineId=3|@RefNo=R17|@Cost=250|@ServiceType=Repair|@Remarks=belt")
        ' The line is saved under the request number the header save produced, so a value above 0
        ' shows it did not take the posted 0.
        Assert.True(CLng(Site.LastCall("HServiceReqDtlSave")("@RequestId")) > 0)
    End Sub

    <Fact>
    Public Sub VTimeAndStudySave_saves_master_and_operations_under_the_new_study_id()
        ' A master row and one operation row; the job's reply is the new study id.
        Dim id = Call_("VTimeAndStudySave", Site.Doc("XmlDoc",
            Site.Row("tblTimeAndStudyHdr", "TimeStudyID", 0, "optype", "New", "Garmentid", 1, "Orderid", 2, "Orderno", "O2", "Style", "ST7", "TimeStudyDt", "2026-01-01", "UserID", 1,
                     "Qty", 100, "TotAllmach", 5, "ComOnePices", 2, "DayProd", 300, "DayRequired", 3, "ConThreadPices", 1, "TotConThread", 100, "pcmc", 2, "Efficiency", 70,
                     "OneSetReqMach", 4, "Utilised", 80, "spi", 10, "Target", 500, "Manual", 1, "CostPerPcs", 3, "Workhr", 8, "totcostperhr", 50, "ShiftHours", 8, "WorkDays", 26),
            Site.Row("tblTimeAndStudyDtl", "Optype", "New", "OperationID", 3, "Slno", 1, "MachTypeID", 2, "MachineID", 4, "NeedleDesc", "DBx1", "Target", 60, "PcsPerHr", 60,
                     "StitchLength", 2, "Spi", 10, "NeedleFactor", 1, "ThreadConsum", 2, "ConeLen", 5000, "Type", "M", "TotNos", 2, "Wages", 300, "Rate", 2, "Grade", "A",
                     "ThreadID", 1, "Costperhr", 20, "Sec", 30, "Allowance", 10, "Freq", 1))).Value
        Assert.True(CLng(id) > 0)
        AssertSent("VSaveTimeAndStudyMaster", "@Style=ST7|@Efficiency=70|@WorkDays=26")
        ' The operation carries the same id the job returned, which ties the detail to its new
        ' master.
        AssertSent("VSaveTimeAndStudyDetail", "@TimeStudyID=" & id & "|@OperationID=3|@NeedleDesc=DBx1|@Sec=30")
    End Sub

    <Fact>
    Public Sub kSampleCutSlipSave_saves_the_slip_fabrics_and_assortment_under_the_new_slip_id()
        ' Header, one fabric and one assortment row. All three are new and the header is posted
        ' with id 0.
        Dim id = Call_("kSampleCutSlipSave", Site.Doc("xmlDoc",
            Site.Row("tblSample_CutSlipHdr", "SCutSlipNo", 0, "SCutSlipId", 0, "SCutslipDate", "2026-02-01", "BuyerId", 1, "STypeId", 2, "StylishId", 3, "GarmentID", 4,
                     "Company_id", 1, "Fiscal_Year", "2025-26", "BoxNo", "B1", "OpType", "New"),
            Site.Row("tblSample_CutSlipFabricDtl", "SFabId", 5, "Brcode", "00123", "FabricType", "Woven", "FabricQuaility", "A", "FabricComposition", "Cotton", "GSM", "120",
                     "Width", "58", "Color", "Red", "HOD", "H", "OpType", "New"),
            Site.Row("TblSample_CutSlipAssortDtl", "SColorID", 1, "Colour", "Red", "Qty", 12, "Size", "M", "Abarcode", "AB1", "OpType", "New")), Site.Arg("GetFilePathName", "")).Value
        Assert.True(CLng(id) > 0)
        AssertSent("SP_SampleCutSlipHdrSave", "@SCutslipDate=2026-02-01|@Fiscal_Year=2025-26|@BoxNo=B1")
        ' The barcode posted as "00123" arrives as "123", so the service turns it into a number on
        ' the way. Both detail procedures get the slip id the job returned.
        AssertSent("SP_SampleCutSlipFabricDtlSave", "@SCutSlipId=" & id & "|@Brcode=123|@FabricComposition=Cotton")
        AssertSent("SP_SampleCutSlipAssortDtl", "@SCutSlipId=" & id & "|@Colour=Red|@Qty=12|@Size=M")
    End Sub

    ' ---------------------------------------------------------------- specs, defaults, measurements, patterns

    <Fact>
    Public Sub Default_job_saves_and_retrieves_a_garment_type_defaults()
        ' DefaultSave returns empty text on success, and takes an extra GetFilePathName argument
        ' posted here as empty.
        Assert.Equal("", Call_("DefaultSave", Site.Doc("xmlDoc", Site.Row("tblDefDtl", "ItemID", 520, "Type", "F", "GarmentType", "Blazer")), Site.Arg("GetFilePathName", "")).Value)
        Dim saves = Site.CallsOf("kDefaultSave").Where(Function(c) c("@GarmentType") = "Blazer").ToList()
        ' For each row, the garment type's defaults are deleted first and the row is then saved.
        ' So two calls arrive in that order with the same ItemID.
        Assert.Equal({"Delete", "Save"}, saves.Select(Function(c) c("@OpType")))
        Assert.All(saves, Sub(c) Assert.Equal("520", c("@ItemID")))
        ' What kDefaultSave keeps (tblLoadDtl) and the masters it points at.
        Seed("INSERT INTO tblTypeMst (TypeID, ItemType) VALUES (501, 'Yarn'), (502, 'Fabric'), (503, 'Plain'), (504, 'Button');
              INSERT INTO tblContentMst (ContentID, Content) VALUES (501, 'Linen'); INSERT INTO tblCountMst (CountID, Counts) VALUES (501, '60s');
              INSERT INTO tblYarnMst (YarnID, YarnName, ItemCode, Width, Color, Rate, TypeID, ContentID, CountID) VALUES (510, 'Slub', 'Y510', '2', 'Ecru', 1.5, 501, 501, 501);
              INSERT INTO tblFabricMst (FabID, WeavenID, ItemCode, GSM, Color, Rate, TypeID, ContentID, CountID) VALUES (520, 503, 'F520', '180', 'Sand', 2.5, 502, 501, 501);
              INSERT INTO tblTrimMst (TrimID, ItemDesc, TypeID, ContentID, ItemCode, ITColor, ITSize, ITStyle) VALUES (530, 'Horn button', 504, 501, 'T530', 'Brown', '24L', 'Round');
              INSERT INTO tblProdProcessMst (ProdProcessId, ProdName, ProdPurchase) VALUES (540, 'Pressing', 'N');
              INSERT INTO tblLoadDtl (ItemID, GarType, Type, SLNo) VALUES (510, 'Blazer', 'Y', 1), (520, 'Blazer', 'F', 2), (530, 'Blazer', 'T', 3), (540, 'Blazer', 'P', 4)")
        ' DefaultDetails is keyed by garment type, not by id, and joins tblLoadDtl to each master
        ' by item type: Y to yarn, F to fabric, T to trim, P to process.
        Dim details = Call_("DefaultDetails", Site.Arg("strType", "Blazer"))
        Assert.Equal("Slub", Site.Values(details, "YarnName").Single())
        Assert.Equal({"F520"}, details.Descendants("tblDefaultFabricDetails").Elements("ItemCode").Select(Function(e) e.Value))
        ' The fabric's WeavenID, 503, is read back as the type name "Plain", so weave names come
        ' from tblTypeMst.
        Assert.Equal("Plain", Site.Values(details, "Weaven").Single())
        Assert.Equal("Horn button", Site.Values(details, "ItemDesc").Single())
        Assert.Equal("Pressing", Site.Values(details, "ProdName").Single())

        ' This job reports success as "1" and not as empty text.
        Assert.Equal("1", Call_("tDefaultDetail", Site.Doc("xmlDoc", Site.Row("tblDefaultDtl", "GarmentId", 561, "ItemId", 520, "Type", "F", "SlNo", 1, "Optype", "New"))).Value)
        AssertSent("tDefaultDtl", "@GarmentId=561|@ItemId=520|@Type=F|@SlNo=1|@OpType=New")
        ' What tDefaultDtl keeps (tblDefaultDtl), as DefaultRet reads it with the fabric and trim views.
        Seed("INSERT INTO tblDefaultDtl (GarmentID, ItemID, Type, SLNo) VALUES (561, 520, 'F', 1), (561, 510, 'Y', 2), (561, 530, 'T', 3), (561, 540, 'P', 4);
              INSERT INTO FabricMst (FabID, ItemType, TypeID, Content, ContentID, WeavenType, WeavenID, ItemCode, Color, Counts, CountID, GSM) VALUES (520, 'Fabric', 502, 'Linen', 501, 'Plain', 503, 'F520', 'Sand', '60s', 501, '180');
              INSERT INTO QryTrimMst (TrimID, ItemType, TypeID, Content, ContentID, ItemCode, ItemDesc, ITColor, ITSize, ITStyle) VALUES (530, 'Button', 504, 'Linen', 501, 'T530', 'Horn button', 'Brown', '24L', 'Round')")
        ' DefaultRet reads tblDefaultDtl for garment 561 and fills each section from its source:
        ' fabric from FabricMst, trim from QryTrimMst, yarn and process from their masters.
        Dim saved = Call_("DefaultRet", Site.Arg("lngGarmentNo", 561))
        Assert.Equal("520", saved.Descendants("tblSampleFabricDetails").Elements("fabId").Single().Value)
        Assert.Equal("510", Site.Values(saved, "YarnID").Single())
        Assert.Equal("530", saved.Descendants("tblSampleTrims").Elements("TrimID").Single().Value)
        Assert.Equal("Pressing", saved.Descendants("tblProcess").Elements("ProdName").Single().Value)

        ' The detail listing and the delete also answer by GarmentId, and the delete, like the
        ' save, returns "1".
        Assert.Equal("561", Site.Values(Call_("tDefaultDtlRet", Site.Arg("GarmentId", 561)), "GarmentId").Single())
        AssertSent("tDefaultDtlRet", "@GarmentId=561")
        Assert.Equal("1", Call_("tDefaultDelete", Site.Arg("GarmentId", 561)).Value)
        AssertSent("tDefaultDelete", "@GarmentId=561")
    End Sub

    <Fact>
    Public Sub Yarnspec_job_saves_retrieves_and_deletes_the_yarn_spec()
        ' The spec row and its counts row go together in one document; success is "1".
        Assert.Equal("1", Call_("tYarnSpec", Site.Doc("xmlDoc",
            Site.Row("tblYarnSpec", "OrderId", 579, "ProcessId", 2, "SpNo", 1, "InsertedId", 0, "Cons", 1.2, "YarnId", 3, "Color", "Red", "Position", "Body", "Width", 40,
                     "Estimate", 100, "VendorId", 5, "QtyPcs", 80, "Remarks", "r", "OpType", "New"),
            Site.Row("tblcounts", "OrderId", 579, "InsertedId", 0, "Asize", "M", "Color", "Red", "Qty", 80))).Value)
        ' The counts row's Asize must arrive as @ASize, in the procedure's own casing.
        AssertSent("tYarnSpec", "@OrderId=579|@ProcessId=2|@Cons=1.2|@Position=Body|@QtyPcs=80|@OpType=New")
        AssertSent("tYarnCounts", "@OrderId=579|@ASize=M|@Color=Red|@Qty=80")
        Dim spec = Call_("tYarnSpecRet", Site.Arg("OrderId", 579), Site.Arg("ProcessId", 2))
        Assert.Equal("579", Site.Values(spec, "OrderId").Single())
        AssertSent("tYarnSpecRet", "@OrderId=579|@ProcessId=2")
        ' The argument is posted as "ORderId" and still arrives as @OrderId, so the argument name
        ' is not matched by case.
        Assert.Equal("1", Call_("tYarnSpecDelete", Site.Arg("ORderId", 579), Site.Arg("ProcessId", 2)).Value)
        AssertSent("tYarnSpecDelete", "@OrderId=579|@ProcessId=2")
    End Sub

    <Fact>
    Public Sub Measurement_job_saves_a_grid_and_retrieves_its_sizes_rows_and_cells()
        ' Two edited cells of the same component row, sizes M and L, go in one post.
        Call_("MeasurementSave", Site.Doc("xmlDoc",
            Site.Row("Measurement", "OrderID", 662, "GarmentID", 1, "ComponentID", 663, "SizeCaption", "M", "SizeText", "40", "RowSlno", 1, "SizeSlno", 1, "WashType", "B", "OpType", "Edit"),
            Site.Row("Measurement", "OrderID", 662, "GarmentID", 1, "ComponentID", 663, "SizeCaption", "L", "SizeText", "42", "RowSlno", 1, "SizeSlno", 2, "WashType", "B", "OpType", "Edit")),
            Site.Arg("GetFilePathName", ""))
        Dim saves = Site.CallsOf("kMeasurementSave").Where(Function(c) c("@OrderID") = "662").ToList()
        ' Before the cells are saved, one Delete call clears the order's grid. It carries the
        ' first row's values, which is why "40" shows up twice.
        Assert.Equal({"Delete", "Edit", "Edit"}, saves.Select(Function(c) c("@OpType")))
        Assert.Equal({"40", "40", "42"}, saves.Select(Function(c) c("@SizeText")))
        ' What kMeasurementSave keeps, with the order's sizes and the component master.
        Seed("INSERT INTO tblAssortDtl (OrderID, ASize, SizeSlNo) VALUES (662, 'M', 1), (662, 'L', 2); INSERT INTO tblComponentMst (ComponentID, Component) VALUES (663, 'Chest');
              INSERT INTO tblMeasurementDtl (OrderID, ComponentID, RowSlNo, SizeSlNo, WashType, SizeCaption, SizeText) VALUES (662, 663, 1, 1, 'B', 'M', '40'), (662, 663, 1, 2, 'B', 'L', '42'), (662, 663, 1, 1, 'A', 'M', '39')")
        ' strtype "BWASH" chooses wash type B. The 'A' row with "39" is then left out, which
        ' leaves "40" and "42".
        Dim grid = Call_("MeasurementRet", Site.Arg("lngOrderID", 662), Site.Arg("lngGarmentId", 1), Site.Arg("strtype", "BWASH"))
        ' Size columns come from the order's assortment in SizeSlNo order, not from the
        ' measurement rows.
        Assert.Equal({"M", "L"}, grid.Descendants("tblAssortSize").Elements("Asize").Select(Function(e) e.Value))
        Assert.Equal("Chest", grid.Descendants("tblRowSize").Elements("Component").Single().Value)
        Assert.Equal({"40", "42"}, grid.Descendants("tblMeasurementRet").Elements("SizeText").Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub Pattern_job_saves_a_pattern_with_its_fabrics_and_markers_and_retrieves_it()
        ' Every header field that PatternSave reads is listed so that each one gets the value "1".
        Dim names = {"PatternDate", "buyerID", "GarmentId", "CountryID", "JNewPat", "JAmendPat", "JShrink", "JGrading", "JDuplication", "JTrimming", "JTracing", "JDiscradvice",
                     "SPattern", "SRPattern", "SSpecUse", "SFabricRef", "SPurpose", "SStatus", "SOriginalApprov", "SGarmentWash", "SSketchAvl", "SBGSpecial", "SBGNormal", "SSHWarp",
                     "SSHWeft", "SSHMulti", "SSHNil", "SSHWarPP", "SSHWEFTP", "SSHMULTIP", "IIntertype", "IInterPlace", "IinterGrain", "ISpecialInst", "IAmendMent", "IDeliveryOn",
                     "OOtherInst", "MFinished", "JobNo", "jobDate", "JTobeCompDate", "JTobeCompTime", "JRevived", "JStorage", "JCompDate", "JRemarks", "UserID", "Notes",
                     "SSizeSet", "EnqNo", "OrderID", "Type", "CompID", "OrderNO", "IpoNo", "OrderDt", "GarmentType", "StrUSer", "ReqTime", "Label"}
        ' The names are flattened into alternating name/value pairs, and then the fields whose
        ' values matter here are appended: Style, OpType and PatternNo 0 for a new pattern.
        Dim pairs = names.SelectMany(Function(n) New Object() {n, "1"}).Concat({"Style", "PT-9", "OpType", "New", "PatternNo", 0}).ToArray()
        Dim no = Call_("PatternSave", Site.Doc("xmlDoc", Site.Row("tblPatternHdr", pairs),
            Site.Row("tblFabRef", "PatSLNO", 1, "Content", "Cotton", "Weaven", "Twill", "Position", "Body", "cutWidth", "58", "Cons", 1.5, "Warp", "1", "Weft", "2", "Multi", "3", "Nil", "4",
                     "Reference", "Ref", "Remarks", "r", "OpType", "New"),
            Site.Row("tblMark", "PatSLNO", 1, "Content", "Cotton", "Weaven", "Twill", "Wastage", 2, "FusShrink", 1, "SewShrink", 1, "ConsPerPc", 1.4, "OpType", "New")),
            Site.Arg("strFilePathName", "")).Value
        Assert.True(CLng(no) > 0)
        AssertSent("kPatternSave", "@Style=PT-9|@OpType=New|@PatternNo=0")
        ' The fabric reference and marker rows are saved under the number the job returned, sent
        ' as the parameter @PAtNo.
        AssertSent("kPatFabRef", "@PAtNo=" & no & "|@Weaven=Twill|@CutWidth=58|@Cons=1.5")
        AssertSent("kMark", "@PAtNo=" & no & "|@Weaven=Twill|@ConsPerPc=1.4")
        ' Reading the pattern back by that number returns it under PatternNO.
        Assert.Equal(no, Site.Values(Call_("PatternRet", Site.Arg("lngPatNo", no)), "PatternNO").Single())
        AssertSent("kPatternRet", "@PatternNO=" & no)
    End Sub

    <Fact>
    Public Sub Inst_job_saves_a_work_order_instructions_and_retrieves_them()
        ' Two instruction rows for one work order and type.
        Assert.Equal("", Call_("InstSave", Site.Doc("xmlDoc",
            Site.Row("tblInstHdr", "WONO", 270, "Type", "W", "SLNO", 1, "Ins1", "Wash cold", "Ins2", "Press"),
            Site.Row("tblInstHdr", "WONO", 270, "Type", "W", "SLNO", 2, "Ins1", "Fold", "Ins2", "Pack"))).Value)
        ' The old instructions are deleted once per post, not once per row.
        Assert.Single(Site.CallsOf("rWoInsDel").Where(Function(c) c("@WONo") = "270"))
        AssertSent("rWoInsDel", "@WONo=270|@Type=W")
        Dim saves = Site.CallsOf("kInstSave").Where(Function(c) c("@WONo") = "270").ToList()
        ' Then there is one kInstSave call per row, in document order, with SLNO arriving as
        ' @SLNo.
        Assert.Equal({"Wash cold", "Fold"}, saves.Select(Function(c) c("@Ins1")))
        Assert.Equal({"1", "2"}, saves.Select(Function(c) c("@SLNo")))
        Dim inst = Call_("InstRet", Site.Arg("lngWONO", 270), Site.Arg("strType", "W"))
        Assert.Equal("270", Site.Values(inst, "WONO").Single())
        AssertSent("kInstRet", "@WONO=270|@Type=W")
    End Sub

    ' ---------------------------------------------------------------- BOM

    <Fact>
    Public Sub Bom_job_retrieves_new_and_saved_receipts_prints_and_deletes_a_receipt()
        ' The padded type " F " must arrive trimmed as "F"; the reply echoes the receipt number
        ' under Issueno.
        Assert.Equal("615", Site.Values(Call_("kBomRecNew", Site.Arg("IssueNo", 615), Site.Arg("Type", " F ")), "Issueno").Single())
        AssertSent("KBomRecNew", "@Issueno=615|@Type=F")
        Assert.Equal("614", Site.Values(Call_("kBomRecEdit", Site.Arg("RecNo", 614), Site.Arg("Type", "T")), "BomRecNo").Single())
        AssertSent("KBomRecEdit", "@BomRecNo=614|@Type=T")
        Assert.Equal("612", Site.Values(Call_("BomPrint", Site.Arg("lngNo", 612), Site.Arg("Type", 2)), "lngNo").Single())
        AssertSent("KBomPrint", "@lngNo=612|@Type=2")
        ' Deleting a receipt returns empty text. StrType 5 is a fabric receipt, so the receipt
        ' first comes off the BOM through rBOMFabRecUpdate with Type 0 and is then deleted.
        Assert.Equal("", Call_("KBomRecDel", Site.Arg("lngRecNo", 613), Site.Arg("StrType", 5)).Value)
        AssertSent("rBOMFabRecUpdate", "@SplNo=613|@Type=0")
        AssertSent("KBomRecDel", "@BomRecNo=613")
    End Sub

    <Fact>
    Public Sub Bomi_job_retrieves_a_saved_issue_and_deletes_it()
        Assert.Equal("617", Site.Values(Call_("kBomIssEdit", Site.Arg("lngBomIssNo", 617), Site.Arg("Type", 3)), "BomIssNo").Single())
        AssertSent("kBomIssEdit", "@BomIssNo=617|@Type=3")
        ' StrType 3 is a trim issue. The issue comes off through rBOMTrimIssueUpdate with Type 0,
        ' then KBomIssDel deletes it and also gets the type.
        Assert.Equal("", Call_("KBomIssDel", Site.Arg("lngIssueNo", 616), Site.Arg("StrType", 3)).Value)
        AssertSent("rBOMTrimIssueUpdate", "@SplNo=616|@Type=0")
        AssertSent("KBomIssDel", "@BomIssNo=616|@Type=3")
    End Sub

    ''' <summary>
    ''' Builds a BOMIssueRetSave post for work order 674. The same number fills both BOMIssNo and
    ''' BOMRecNo, so whichever one the type uses, it is set. nQty is 10 plus the type, for example
    ''' 13 for type 3, so each type's detail can be told apart. Remarks is "r" followed by the type.
    ''' </summary>
    Private Shared Function BomTransaction(type As Integer, opType As String, no As Integer) As XElement
        Return Call_("BOMIssueRetSave", Site.Doc("xmlDoc",
            Site.Row("tblBOMIssueHdr", "Type", type, "IssueDt", "2026-03-04", "WoNo", 674, "Remarks", "r" & type, "OpType", opType, "BOMIssNo", no, "IssueNo", 8, "BOMRecNo", no),
            Site.Row("tblBOMIssueDtl", "SlNo", 1, "nQty", 10 + type, "ItemId", 4, "SpNo", 2)))
    End Function

    <Fact>
    Public Sub Omissue_job_saves_a_fabric_issue_under_its_new_number_and_posts_it_to_the_bom()
        ' Type 1 is a fabric issue, posted as new with number 0; the reply is the new issue
        ' number.
        Dim no = BomTransaction(1, "New", 0).Value
        Assert.True(CLng(no) > 0)
        ' Type 1 reaches the issue header procedure with @Type=F.
        AssertSent("rBOMIssueHdrSave", "@IssueDt=2026-03-04|@WoNo=674|@Remarks=r1|@Type=F")
        AssertSent("rBOMIssueDtlSave", "@BOMIssNo=" & no & "|@nQty=11|@ItemId=4|@SpNo=2")
        ' After the save, the new issue is posted onto the BOM with Type 1; Type 0 takes a
        ' transaction off.
        AssertSent("rBOMFabIssueUpdate", "@SplNo=" & no & "|@Type=1")
    End Sub

    <Fact>
    Public Sub Omtransaction_job_takes_an_issue_off_the_bom_and_deletes_it()
        ' Type 3 is a trim issue. It is first taken off the BOM with Type 0 and then deleted.
        Assert.Equal("", Call_("BOMTransactionDelete", Site.Doc("XmlDoc", Site.Row("tblBOMIssueHdr", "BOMIssNo", 675, "Type", 3))).Value)
        AssertSent("rBOMTrimIssueUpdate", "@SplNo=675|@Type=0")
        AssertSent("rBOMIssueDelete", "@SplNo=675")
        ' a return (2, 4) and a receipt (5, 6) go to their own delete procedures
        Call_("BOMTransactionDelete", Site.Doc("XmlDoc", Site.Row("tblBOMIssueHdr", "BOMIssNo", 676, "Type", 2)))
        AssertSent("rBOMRetDelete", "@SplNo=676")
        Call_("BOMTransactionDelete", Site.Doc("XmlDoc", Site.Row("tblBOMIssueHdr", "BOMIssNo", 677, "Type", 5)))
        AssertSent("rBOMRecDelete", "@SplNo=677")
    End Sub

    <Fact>
    Public Sub Fbom_job_retrieves_fabric_and_trim_lines_and_saves_their_actual_consumption()
        ' FBomDtlRet splits the work order's BOM into a fabric table and a trim table. Each table
        ' is tagged by the OpType that fetched it.
        Dim bom = Call_("FBomDtlRet", Site.Arg("lngWono", 725))
        Assert.Equal("F", bom.Descendants("tblBomFabricDtl").Elements("OpType").Single().Value)
        Assert.Equal("T", bom.Descendants("tblBomTrimDtl").Elements("OpType").Single().Value)
        ' The split comes from two bFBomRet calls for the same work order, F first and then T.
        Assert.Equal({"F", "T"}, Site.CallsOf("bFBomRet").Where(Function(c) c("@WoNo") = "725").Select(Function(c) c("@OpType")))
        ' Fabric and trim rows post in one document, and each goes to its own update procedure.
        Assert.Equal("", Call_("bFBomSave", Site.Doc("XmlDoc",
            Site.Row("tblBomFabricDtl", "Wono", 725, "ActCons", 1.5, "ActTotQty", 150, "BomSlno", 1, "Status", "F"),
            Site.Row("tblBomTrimDtl", "Wono", 725, "ActCons", 2.25, "ActTotQty", 225, "BomSlno", 2, "Status", "T"))).Value)
        AssertSent("bFBOMFabUpd", "@Wono=725|@ActCons=1.5|@ActTotQty=150|@BomSlno=1|@Status=F")
        AssertSent("bFBOMTrimUpd", "@Wono=725|@ActCons=2.25|@ActTotQty=225|@BomSlno=2|@Status=T")
    End Sub

    ''' <summary>Order 'orderId': one trim for Red/M (cons 0.0125, allow 5%, packs of 12), one for every piece (cons 1.2, allow 5%).</summary>
    Private Shared Sub SeedTrims(orderId As Integer)
        ' The second spec has an empty colour and size, so it covers the whole assortment: 1250
        ' Red/M plus 250 Blue/L makes 1500 pieces. Divide 12 on the first spec means packs; Divide
        ' 0 on the second means none.
        Seed("INSERT INTO tblTrimSpec (OrderId, SpNo, TrimId, Color, ASize, Cons, Allow, Divide, Unit, InsertId, QtyPcs, Estimate) VALUES
              (@p0, 1, 9, 'Red', 'M', 0.0125, 5, 12, 'Pkt', 1, 0, 0), (@p0, 2, 8, '', '', 1.2, 5, 0, 'Pcs', 2, 0, 0);
              INSERT INTO tblAssortDtl (OrderID, ColorId, Color, ASize, SizeId, SizeSlNo, Qty) VALUES (@p0, 1, 'Red', 'M', 11, 1, 1250), (@p0, 2, 'Blue', 'L', 12, 2, 250)", orderId)
    End Sub

    <Fact>
    Public Sub RegenerateOrder_sets_each_trim_spec_quantity_and_estimate_from_the_assortment()
        ' Order 776 is used only by this test, so the specs it reads back are the ones seeded
        ' here.
        SeedTrims(776)
        Assert.Equal("", Call_("RegenerateOrder", Site.Arg("lngOrderId", 776)).Value)
        AssertSent("rRegenOrderFabric", "@OrderId=776")
        ' The rows are ordered by SpNo so that row 0 is the Red/M trim and row 1 is the trim for
        ' all pieces.
        Dim specs = Site.Query("SELECT QtyPcs, Estimate FROM tblTrimSpec WHERE OrderId = 776 ORDER BY SpNo").Rows
        ' Red/M: 1250 pieces x 0.013 + 5% = 17.06, in packs of 12: 2. All pieces: 1500 x 1.2 + 5% = 1890.
        Assert.Equal({1250.0, Math.Ceiling(1250 * 0.013 * 1.05 / 12)}, {CDbl(specs(0)(0)), CDbl(specs(0)(1))})
        ' 1500 x 1.2 x 1.05 gives 1890. The stored estimate is rounded to 6 places so that
        ' floating-point residue does not break the comparison.
        Assert.Equal({1500.0, 1500 * 1.2 * 1.05}, {CDbl(specs(1)(0)), Math.Round(CDbl(specs(1)(1)), 6)})
    End Sub

    <Fact>
    Public Sub RegenerateBOM_posts_each_trim_total_of_the_work_order()
        SeedTrims(777)
        ' The work order covers 1200 Red/M and 240 Blue/L, a total of 1440 and less than the
        ' assortment, so its totals differ from RegenerateOrder's.
        Seed("INSERT INTO tblWoDtl (WoNo, OrderId, Color, ColorId, ASize, SizeId, WOQty) VALUES (775, 777, 'Red', 1, 'M', 11, 1200), (775, 777, 'Blue', 2, 'L', 12, 240)")
        ' The post names the work order, its order and its unit; the trim quantities come from the
        ' tables seeded above.
        Assert.Equal("", Call_("RegenerateBOM", Site.Doc("XmlDoc", Site.Row("tblWo", "WoNo", 775, "OrderId", 777, "UnitId", 1))).Value)
        AssertSent("rRegenFabricBOM", "@WoNo=775")
        ' Filtering on work order 775 leaves the two posts this call made, one per trim spec in
        ' SpNo order.
        Dim posts = Site.CallsOf("bBomTrimUpd").Where(Function(c) c("@WoNo") = "775").ToList()
        ' Red/M: 1200 x 0.013 / 12 = 1.3, rounded up: 2. All lines: 1440 x 1.2 = 1728.
        Assert.Equal({"1200", "1440"}, posts.Select(Function(c) c("@QtyPcs")))
        ' No allowance is added here, unlike RegenerateOrder. Math.Ceiling(1.3) gives "2" after
        ' ToString.
        Assert.Equal({Math.Ceiling(1200 * 0.013 / 12).ToString(), "1728"}, posts.Select(Function(c) c("@TotalQty")))
        Assert.Equal({"9", "8"}, posts.Select(Function(c) c("@TrimId")))
    End Sub

    ' ---------------------------------------------------------------- work orders

    ''' <summary>Order 'orderId' in Red (colour 1): sizes M and L ordered 100 and 80.</summary>
    Private Shared Sub SeedOrder(orderId As Integer)
        ' OrderNo is built from the id, so order 860 becomes "ORD860", which WorkOrderRet later
        ' returns.
        Seed("INSERT INTO tblOrderDtl (IpoNo, OrderId, OrderNo, Color, ColorId, FactoryPrice, Factory_Delivery_Date, BuyerPrice, ShipDt) VALUES (@p0, @p0, 'ORD' || @p0, 'Red', 1, 4.5, '2026-05-01', 6.25, '2026-05-10');
              INSERT INTO tblAssortDtl (OrderID, ColorId, Color, ASize, SizeId, SizeSlNo, Qty) VALUES (@p0, 1, 'Red', 'M', 11, 1, 100), (@p0, 1, 'Red', 'L', 12, 2, 80)", orderId)
    End Sub

    ''' <summary>The lines that rWorkOrderDtl keeps for a work order: M 90 and L 70 of the order.</summary>
    Private Shared Sub SeedWorkOrderLines(woNo As Long, orderId As Integer)
        ' Both lines are entered rows (RowType 'E') at rate 3.5, with allowances 5 and 4. They
        ' leave balances of 100 − 90 = 10 and 80 − 70 = 10 against SeedOrder.
        Seed("INSERT INTO tblWoDtl (WoNo, OrderId, Color, ColorId, ASize, SizeId, WOQty, AllowQty, Allow, Rate, RowType, Factory_Delivery_Date) VALUES
              (@p0, @p1, 'Red', 1, 'M', 11, 90, 5, 5, 3.5, 'E', '2026-05-01'), (@p0, @p1, 'Red', 1, 'L', 12, 70, 4, 5, 3.5, 'E', '2026-05-01')", woNo, orderId)
    End Sub

    ''' <summary>
    ''' Builds a WorkOrderSave post: a header in the given mode and operation for the order, plus
    ''' one M line of 90 with allowance 5. Ipono is set to the order id, as the orders are seeded
    ''' with IpoNo equal to OrderId.
    ''' </summary>
    Private Shared Function WorkOrderDoc(mode As String, opType As String, woNo As Long, orderId As Integer) As (String, String)
        Return Site.Doc("XmlDoc",
            Site.Row("tblWoHdr", "Mode", mode, "OpType", opType, "WoNo", woNo, "Orderid", orderId, "WoDt", "2026-04-01", "DelDt", "2026-05-01", "UnitId", 2, "WoQty", 160,
                     "DeliverId", 3, "Type", "U", "DeliverIdT", 4, "TypeT", "V", "SuppCostNo", 5, "ConfimCost", 6, "Ipono", orderId),
            Site.Row("tblWoDtl", "OrderId", orderId, "Qty", 100, "WoQty", 90, "AllowQty", 5, "Allow", 5, "Rate", 3.5, "Color", "Red", "ColorId", 1, "ASize", "M", "SizeId", 11,
                     "ColorSlNo", 1, "SizeSlNo", 1, "RowType", 1, "Factory_Delivery_Date", "2026-05-01"))
    End Function

    <Fact>
    Public Sub Workorder_job_saves_retrieves_prints_and_deletes_a_work_order()
        SeedOrder(860)
        ' A new work order has no number yet, so it reads the order by Ipono alone.
        Dim fresh = Call_("WorkOrderDetNew", Site.Arg("lngIpono", 860))
        ' Sizes come back in SizeSlNo order, and each size's quantity sits in a column named "A"
        ' plus the size, for example AM and AL.
        Assert.Equal({"M", "L"}, Site.Values(fresh, "ASize"))
        Assert.Equal({"100", "80", "6.25"}, {Site.Values(fresh, "AM").Single(), Site.Values(fresh, "AL").Single(), Site.Values(fresh, "Buyer_Price").Single()})

        ' Saving with WoNo 0 and OpType New returns the new number as the reply's text.
        Dim woNo = CLng(Call_("WorkOrderSave", WorkOrderDoc("Normal", "New", 0, 860)).Value)
        Assert.True(woNo > 0)
        ' The header is sent with the posted WoNo 0, while the line below already carries the new
        ' number, so the header save must run first.
        AssertSent("rWorkOrderHdr", "@WoNo=0|@Orderid=860|@WoDt=2026-04-01|@WoQty=160|@Optype=New|@Ipono=860")
        AssertSent("rWorkOrderDtl", "@WoNo=" & woNo & "|@OrderId=860|@WoQty=90|@Color=Red|@ASize=M|@SizeId=11|@Optype=New")
        ' IntType 1 posts the work order onto the order's assortment; the delete further down
        ' sends 0 to take it off.
        AssertSent("rUpdateAssort", "@WoNo=" & woNo & "|@IntType=1")

        ' The saved lines are written into tblWoDtl directly so that WorkOrderRet has entered rows
        ' to read for this new number.
        SeedWorkOrderLines(woNo, 860)
        Dim saved = Call_("WorkOrderRet", Site.Arg("lngWoNo", woNo), Site.Arg("lngIpono", 860), Site.Arg("StrMode", "Normal"))
        ' The Details rows are keyed by Type. T is the order quantity, E the entered quantity, A
        ' the allowance and B the balance. ToDictionary fails on a repeated type, so each type
        ' appears once.
        Dim rows = saved.Descendants("Details").ToDictionary(Function(e) e.Element("Type").Value)
        Assert.Equal({"100", "80"}, {rows("T").Element("AM").Value, rows("T").Element("AL").Value})
        Assert.Equal({"90", "70", "3.5", "ORD860"}, {rows("E").Element("AM").Value, rows("E").Element("AL").Value, rows("E").Element("Rate").Value, rows("E").Element("OrderNo").Value})
        Assert.Equal({"5", "4"}, {rows("A").Element("AM").Value, rows("A").Element("AL").Value})
        ' Balance is the order quantity less the entered one: 100 − 90 = 10 for M and 80 − 70 = 10
        ' for L.
        Assert.Equal({"10", "10"}, {rows("B").Element("AM").Value, rows("B").Element("AL").Value})
        ' Nos counts production entries for the work order. None exist yet, which is why the
        ' delete at the end can go ahead.
        Assert.Equal("0", Site.Values(saved, "Nos").Single())

        Assert.Equal(woNo.ToString(), Site.Values(Call_("WorkOrderHdrRet", Site.Arg("lngWONO", woNo)), "WoNo").Single())
        ' WorkOrderPrint takes the procedure name as an argument and passes it WONO, Type and
        ' Status.
        Assert.Equal(woNo.ToString(), Site.Values(Call_("WorkOrderPrint", Site.Arg("StrProcName", "rWoPrint"), Site.Arg("StrWONO", woNo), Site.Arg("StrType", "W"), Site.Arg("StrStatus", "O")), "Wono").Single())
        AssertSent("rWoPrint", "@Wono=" & woNo & "|@Type=W|@Status=O")

        ' The delete undoes the save in this order: the assortment comes off (IntType 0), the
        ' process assignments are cleared (intType 0), then the work order is deleted.
        Assert.Equal("", Call_("WorkOrderDelete", Site.Arg("lngWoNo", woNo)).Value)
        AssertSent("rUpdateAssort", "@WoNo=" & woNo & "|@IntType=0")
        AssertSent("rWoProcessAssign", "@WoNo=" & woNo & "|@intType=0")
        AssertSent("rWorkOrderDel", "@WoNo=" & woNo)
    End Sub

    <Fact>
    Public Sub WorkOrderRet_CutSlip_puts_each_size_quantity_under_its_size_column()
        SeedOrder(960)
        SeedWorkOrderLines(959, 960)
        ' CutSlipNo 0 means no slip has been saved yet, so the sizes are read from the work order
        ' lines and the order.
        Dim slip = Call_("WorkOrderRet_CutSlip", Site.Arg("lngWoNo", 959), Site.Arg("lngOrderId", 960), Site.Arg("CutSlipNo", 0))
        ' The same T/E/B keyed layout as WorkOrderRet; there is no allowance row to check here.
        Dim rows = slip.Descendants("Details").ToDictionary(Function(e) e.Element("Type").Value)
        Assert.Equal({"100", "80"}, {rows("T").Element("AM").Value, rows("T").Element("AL").Value})
        Assert.Equal({"90", "70", "Red"}, {rows("E").Element("AM").Value, rows("E").Element("AL").Value, rows("E").Element("Color").Value})
        Assert.Equal({"10", "10"}, {rows("B").Element("AM").Value, rows("B").Element("AL").Value})
        Assert.Equal({"M", "L"}, Site.Values(slip, "ASize"))
        ' A saved cut slip reads its quantities through mRetSizewisedetRet_Ex.
        Dim saved = Call_("WorkOrderRet_CutSlip", Site.Arg("lngWoNo", 959), Site.Arg("lngOrderId", 960), Site.Arg("CutSlipNo", 3))
        ' The size columns are the Details elements whose names start with "A". In the entered row
        ' they must hold the saved 90 and 70.
        Assert.Equal({"90", "70"}, saved.Descendants("Details").Where(Function(e) e.Element("Type").Value = "E").Elements().Where(Function(e) e.Name.LocalName.StartsWith("A")).Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub A_size_that_the_work_order_lacks_shows_the_order_quantity_and_0_entered()
        SeedOrder(970)
        ' Only the L line exists, so M has no work order line at all.
        Seed("INSERT INTO tblWoDtl (WoNo, OrderId, Color, ColorId, ASize, SizeId, WOQty, AllowQty, Allow, Rate, RowType, Factory_Delivery_Date) VALUES (969, 970, 'Red', 1, 'L', 12, 60, 3, 5, 3.5, 'E', '2026-05-01')")
        Dim workOrder = Call_("WorkOrderRet", Site.Arg("lngWoNo", 969), Site.Arg("lngIpono", 970), Site.Arg("StrMode", "Normal"))
        ' Both reads must fill the missing size the same way: the order quantity in T, 0 in E, and
        ' the whole order quantity as balance.
        For Each read In {workOrder, Call_("WorkOrderRet_CutSlip", Site.Arg("lngWoNo", 969), Site.Arg("lngOrderId", 970), Site.Arg("CutSlipNo", 0))}
            Dim rows = read.Descendants("Details").ToDictionary(Function(e) e.Element("Type").Value)
            Assert.Equal({"100", "80"}, {rows("T").Element("AM").Value, rows("T").Element("AL").Value})
            Assert.Equal({"0", "60"}, {rows("E").Element("AM").Value, rows("E").Element("AL").Value})
            ' Balance for M is 100 − 0 = 100, and for L it is 80 − 60 = 20.
            Assert.Equal({"100", "20"}, {rows("B").Element("AM").Value, rows("B").Element("AL").Value})
        Next
        ' the colour's rate stands in its entered row, though its first size has no line
        Assert.Equal("3.5", workOrder.Descendants("Details").Single(Function(e) e.Element("Type").Value = "E").Element("Rate").Value)
    End Sub

    ' ---------------------------------------------------------------- daily production

    <Fact>
    Public Sub Dailyprod_job_saves_a_day_under_the_next_number_and_deletes_a_day_off_the_work_order()
        ' Work order 181 has cut 100 and stitched 50 for Red/M. Production entry 1805 recorded 30
        ' stitched and 2 returned.
        Seed("INSERT INTO tblWoDtl (WoNo, OrderId, Color, ColorId, ASize, SizeId, WOQty, CutQty, StitchQty) VALUES (181, 60, 'Red', 1, 'M', 11, 100, 100, 50);
              INSERT INTO tblDailyProdDtl (ProdNo, WoNo, Color, ASize, ProdProcessId, nQty, RetQty) VALUES (1805, 181, 'Red', 'M', 2, 30, 2)")
        ' The expected number is the highest ProdNo already stored plus one, taken just before the
        ' save. Rows left by other tests are counted too.
        Dim nextNo = CLng(Scalar("SELECT MAX(ProdNo) FROM tblDailyProdDtl")) + 1
        ' CurColName and PrevColNameRet name the tblWoDtl columns that the job adjusts for the
        ' current process and for returns to the previous one.
        Dim no = Call_("DailyProdSave", Site.Doc("xmlDoc",
            Site.Row("tblProdHdr", "WoNo", 181, "ProdProcessId", 2, "CurColName", "StitchQty", "PrevColNameRet", "CutQty", "Optype", "New", "ProdNo", 0, "Color", "Red", "ProdDt", "2026-03-04", "Remarks", "day 1"),
            Site.Row("tblProdDtl", "ASize", "M", "nQty", 25, "SlNo", 1, "RetQty", 1))).Value
        Assert.Equal(nextNo.ToString(), no)
        AssertSent("rDlyProdDtlSave", "@ProdNo=" & no & "|@WoNo=181|@Color=Red|@ASize=M|@nQty=25|@RetQty=1|@ProdDt=2026-03-04|@Remarks=day 1")

        ' The delete takes only the header, with the day's ProdNo, work order, process and the two
        ' column names.
        Assert.Equal("", Call_("DailyProdDel", Site.Doc("XmlDoc",
            Site.Row("tblProdHdr", "WoNo", 181, "ProdProcessId", 2, "CurColName", "StitchQty", "PrevColNameRet", "CutQty", "ProdNo", 1805))).Value)
        AssertSent("rDlyProdDtlDel", "@ProdNo=1805")
        Dim line = Site.Query("SELECT StitchQty, CutQty FROM tblWoDtl WHERE WoNo = 181").Rows(0)
        ' Deleting entry 1805 takes its nQty off the current column and its RetQty off the
        ' previous one: stitched 50 − 30 = 20, cut 100 − 2 = 98.
        Assert.Equal({50.0 - 30, 100.0 - 2}, {CDbl(line(0)), CDbl(line(1))})
    End Sub

    ''' <summary>
    ''' Builds a day's header for work order 273 at process 272, between processes 271 and 274.
    ''' NextProc "N" makes a delete check process 274 for entries first; "Y" skips that check.
    ''' </summary>
    Private Shared Function NewDayHeader(opType As String, prodNo As Long, Optional nextProc As String = "N") As XElement
        Return Site.Row("tblProdHdr", "ProdDt", "2026-03-04", "Remarks", "line 1", "WoNo", 273, "Type", "I", "VendorId", 0, "DelDt", "2026-03-05", "OpType", opType, "EntryType", 1,
                        "ProdProcessId", 272, "CurrUnitID", 1, "IssuedTo", 3, "Preworker", 10, "Absworker", 1, "ProdNo", prodNo, "PrevProdProcessId", 271, "FirstProc", "N",
                        "NextProc", nextProc, "NextProdProcessId", 274)
    End Function

    <Fact>
    Public Sub Newdailyprod_job_saves_a_day_by_colour_and_size_and_deletes_it()
        ' The day posts a header, one colour row and one size row. ColorCond is passed empty.
        Dim no = Call_("NewDailyProdSave", Site.Doc("xmlDoc", NewDayHeader("New", 0),
            Site.Row("tblProdColor", "LineId", 7, "Color", "Red", "ColorSlNo", 1, "TotQty", 40, "RetQty", 0, "nRate", 1.5, "Amount", 60, "WoNo", 273, "Wrkd", 8),
            Site.Row("tblProdSize", "Color", "Red", "ColorSlNo", 1, "ASize", "M", "SizeSlNo", 1, "nQty", 40)), Site.Arg("ColorCond", "")).Value
        Assert.True(CLng(no) > 0)
        ' The header goes out with ProdNo 0, and every later call carries the number the job
        ' returned.
        AssertSent("rDlyProdHdrSave", "@ProdDt=2026-03-04|@WoNo=273|@Preworker=10|@ProdNo=0")
        AssertSent("rDlyProdColorDtlSave", "@ProdNo=" & no & "|@LineId=7|@TotQty=40|@Amount=60")
        AssertSent("rDlyProdSizeDtlSave", "@ProdNo=" & no & "|@ASize=M|@nQty=40")
        ' After the details, the sizes are posted to the work order with IntType 1. The current
        ' and previous processes are then updated, and the work order's production date is posted
        ' last.
        AssertSent("rDlyProdSizeUpdate", "@ProdNo=" & no & "|@IntType=1")
        AssertSent("rDlyProdColorPrevUpdate", "@ProdNo=" & no & "|@CurProdProcessId=272|@PrevProdProcessId=271|@IntType=1")
        AssertSent("rPostProdDt", "@WoNo=273")

        ' Deleting the same day reverses the size posting with IntType 0 before the day is
        ' removed.
        Assert.Equal("", Call_("NewDailyProdDel", Site.Doc("XmlDoc", NewDayHeader("Delete", CLng(no))), Site.Arg("ColorCond", "")).Value)
        AssertSent("rDlyProdSizeUpdate", "@ProdNo=" & no & "|@IntType=0")
        AssertSent("rDlyProdDelete", "@ProdNo=" & no)
    End Sub

    <Fact>
    Public Sub ProdProcessSummary_lists_the_processes_entered_and_the_work_order_lines()
        ' One process master, one entry under it and one work order line, so that each part of the
        ' summary has exactly one row.
        Seed("INSERT INTO tblProdProcessMst (ProdProcessId, ProdName, ProdPurchase) VALUES (352, 'Buttoning', 'N');
              INSERT INTO tblDailyProdDtl (ProdNo, WoNo, Color, ASize, ProdProcessId, nQty, RetQty) VALUES (3501, 351, 'Red', 'M', 352, 12, 0);
              INSERT INTO tblWoDtl (WoNo, OrderId, Color, ColorId, ASize, SizeId, WOQty) VALUES (351, 60, 'Red', 1, 'M', 11, 75)")
        ' The summary is read by work order alone.
        Dim summary = Call_("ProdProcessSummary", Site.Arg("lngWoNo", 351))
        Assert.Equal("Buttoning", summary.Descendants("ProcessMst").Elements("ProdName").Single().Value)
        Assert.Equal("75", summary.Descendants("tblWoDtl").Elements("WOQty").Single().Value)
    End Sub

    <Fact>
    Public Sub Upd_job_posts_a_purchase_order_lines_back_and_forth_inside_kFabPurSave()
        ' UpdDtl works on the connection and transaction that kFabPurSave opens (see the report).
        Dim names = {"PurNo", "FinYear", "PoDt", "DelDt", "Potype", "VendorID", "Reference", "CompanyID", "PurType", "BDetails", "MDetails", "PDestination", "POrigin",
                     "FShip1", "FShip2", "FPMTBY", "FTerms", "FpTransmit", "FMode", "Curr", "Source", "ProcessPoNo", "TaxID", "SurPer", "TaxPer", "TaxAmt", "SurAmt", "NetAmt",
                     "Remarks", "TotAmt", "ToUnit", "Type", "OrderID", "ExRate", "ETA", "ETD", "PartShip", "TranShip", "ExcessQty", "DrawBack", "TestRpt", "BankID", "Process",
                     "ToSupp", "EntryId"}
        ' The header fields are all set to "1", with purchase order 447 posted as an edit, so the
        ' reply is the same number.
        Dim pairs = names.SelectMany(Function(n) New Object() {n, "1"}).Concat({"PONo", 447, "OpType", "Edit"}).ToArray()
        Assert.Equal("447", Call_("kFabPurSave", Site.Doc("xmlDoc", Site.Row("tblFabPurHdr", pairs), Site.Row("tblPoTaxDtl", "SlNo", 1))).Value)
        ' Inside the save, the order's lines are first taken off (Type 0) and then posted back
        ' (Type 1) for the same purchase order.
        Assert.Equal({"0", "1"}, Site.CallsOf("rFabPurDtlUpdate").Where(Function(c) c("@PONO") = "447").Select(Function(c) c("@Type")))
    End Sub

    ' ---------------------------------------------------------------- error paths the code checks

    <Fact>
    Public Sub Errors_come_back_as_text_and_undo_the_save()
        ' Inline SQL rejected by the database: DailyProdDel returns its message.
        Seed("INSERT INTO tblWoDtl (WoNo, Color, ASize, CutQty) VALUES (182, 'Red', 'M', 100)")
        ' CurColName names a column that tblWoDtl does not have, so the inline update fails in the
        ' database and the error text comes back as the reply.
        Dim message = Call_("DailyProdDel", Site.Doc("XmlDoc",
            Site.Row("tblProdHdr", "WoNo", 182, "ProdProcessId", 2, "CurColName", "NoSuchQty", "PrevColNameRet", "CutQty", "ProdNo", 1806))).Value
        Assert.Contains("NoSuchQty", message)
        ' The failing update stops the job before rDlyProdDtlDel, so entry 1806 is never deleted.
        Assert.Empty(Site.CallsOf("rDlyProdDtlDel").Where(Function(c) c("@ProdNo") = "1806"))

        ' A study without its operations: the message ends in "~" and the master save is undone.
        Dim study = Call_("VTimeAndStudySave", Site.Doc("XmlDoc", Site.Row("tblTimeAndStudyHdr", "TimeStudyID", 0, "optype", "New", "Garmentid", 1, "Orderid", 2, "Orderno", "O2",
            "Style", "NoOps", "TimeStudyDt", "2026-01-01", "UserID", 1, "Qty", 1, "TotAllmach", 1, "ComOnePices", 1, "DayProd", 1, "DayRequired", 1, "ConThreadPices", 1, "TotConThread", 1,
            "pcmc", 1, "Efficiency", 1, "OneSetReqMach", 1, "Utilised", 1, "spi", 1, "Target", 1, "Manual", 1, "CostPerPcs", 1, "Workhr", 1, "totcostperhr", 1, "ShiftHours", 1, "WorkDays", 1))).Value
        Assert.EndsWith("~", study)
        ' No master save for "NoOps" is recorded, so the master save was rolled back together with
        ' the failed detail step.
        Assert.Empty(Site.CallsOf("VSaveTimeAndStudyMaster").Where(Function(c) c("@Style") = "NoOps"))

        ' A work order header without its Mode: the message ends in "~".
        Dim wo = Call_("WorkOrderSave", Site.Doc("XmlDoc", Site.Row("tblWoHdr", "OpType", "New", "WoNo", 0))).Value
        Assert.Contains("Mode", wo)
        Assert.EndsWith("~", wo)

        ' tDefaultDetail without its table returns the exception's message instead of "1".
        Assert.NotEqual("1", Call_("tDefaultDetail", Site.Doc("xmlDoc", Site.Row("tblOther", "GarmentId", 1))).Value)
    End Sub

    <Fact>
    Public Sub Posted_documents_without_the_expected_table_save_nothing()
        ' A document with no rows in the expected table returns "Records Not Found" instead of an
        ' empty success.
        Assert.Equal("Records Not Found", Call_("RegenerateBOM", ("XmlDoc", "<Root />")).Value)
        Dim measures = Site.CallsOf("kMeasurementSave").Count
        ' MeasurementSave with only another table returns the text of a null-reference error and
        ' makes no procedure call, as the count before and after shows.
        Assert.Equal("Object reference not set to an instance of an object", Call_("MeasurementSave", Site.Doc("xmlDoc", Site.Row("tblOther", "OrderID", 1)), Site.Arg("GetFilePathName", "")).Value)
        Assert.Equal(measures, Site.CallsOf("kMeasurementSave").Count)
        Dim defaults = Site.CallsOf("kDefaultSave").Count
        ' DefaultSave in the same case returns empty text, as it does on success, and also saves
        ' nothing. Only the unchanged call count tells the two apart.
        Assert.Equal("", Call_("DefaultSave", Site.Doc("xmlDoc", Site.Row("tblOther", "ItemID", 1)), Site.Arg("GetFilePathName", "")).Value)
        Assert.Equal(defaults, Site.CallsOf("kDefaultSave").Count)
    End Sub

    ' ---------------------------------------------------------------- rules the jobs rest on

    <Fact>
    Public Sub A_day_is_not_deleted_once_the_next_process_has_entries()
        ' Entry 2790 is under process 274, the next process named by NewDayHeader, for the same
        ' work order 273.
        Seed("INSERT INTO tblDailyProdDtl (ProdNo, WoNo, Color, ASize, ProdProcessId, nQty, RetQty) VALUES (2790, 273, 'Red', 'M', 274, 10, 0)")
        ' With NextProc "N", that entry blocks the delete, and the reply says so.
        Assert.Equal("Next Process Has Been Made", Call_("NewDailyProdDel", Site.Doc("XmlDoc", NewDayHeader("Delete", 2789)), Site.Arg("ColorCond", "")).Value)
        Assert.Empty(Site.CallsOf("rDlyProdDelete").Where(Function(c) c("@ProdNo") = "2789"))
        ' Entries further on still allow it when the day is not checked against the next process.
        Assert.Equal("", Call_("NewDailyProdDel", Site.Doc("XmlDoc", NewDayHeader("Delete", 2789, "Y")), Site.Arg("ColorCond", "")).Value)
        AssertSent("rDlyProdDelete", "@ProdNo=2789")
        ' The blocking entry is removed so that later tests in the shared collection don't find
        ' work order 273 blocked.
        Site.Query("DELETE FROM tblDailyProdDtl WHERE ProdNo = 2790")
    End Sub

    <Fact>
    Public Sub WorkOrderRet_counts_the_production_entries_that_stop_a_delete()
        SeedOrder(1060)
        SeedWorkOrderLines(1059, 1060)
        ' Two entries, one per size, give Nos "2". Any count above zero is what stops a delete.
        Seed("INSERT INTO tblDailyProdDtl (ProdNo, WoNo, Color, ASize, ProdProcessId, nQty, RetQty) VALUES (10591, 1059, 'Red', 'M', 2, 5, 0), (10592, 1059, 'Red', 'L', 2, 5, 0)")
        Assert.Equal("2", Site.Values(Call_("WorkOrderRet", Site.Arg("lngWoNo", 1059), Site.Arg("lngIpono", 1060), Site.Arg("StrMode", "Normal")), "Nos").Single())
    End Sub

    <Fact>
    Public Sub A_work_order_saved_outside_Normal_mode_updates_the_order_quantities()
        ' The call count is taken first, since earlier work orders in the collection may already
        ' have called bWoQtyUpd.
        Dim before = Site.CallsOf("bWoQtyUpd").Count
        ' Mode "Normal" with an edit posts the assortment again, keeps the posted number 1160 and
        ' leaves bWoQtyUpd alone.
        Dim woNo = Call_("WorkOrderSave", WorkOrderDoc("Normal", "Edit", 1160, 1160)).Value
        Assert.Equal("1160", woNo)
        AssertSent("rUpdateAssort", "@WoNo=1160|@IntType=1")
        Assert.Equal(before, Site.CallsOf("bWoQtyUpd").Count)
        ' Mode "Split" runs the same save and in addition updates the order quantities through
        ' bWoQtyUpd.
        Assert.Equal("1160", Call_("WorkOrderSave", WorkOrderDoc("Split", "Edit", 1160, 1160)).Value)
        AssertSent("bWoQtyUpd", "@WoNo=1160")
    End Sub

    Public Shared ReadOnly Property BomTransactionTypes As IEnumerable(Of Object())
        Get
            ' Each row gives the transaction type, its header procedure and number parameter, its
            ' detail procedure, its BOM update procedure, and whether it counts as fabric (F) or
            ' trim (T). Types 2 and 4 are returns, 3 an issue, and 5 and 6 receipts. Type 1 is
            ' covered by the Omissue test.
            Return New List(Of Object()) From {
                New Object() {2, "rBOMRetHdrSave", "@BOMRetNo", "rBOMRetDtlSave", "rBOMFabRetUpdate", "F"},
                New Object() {3, "rBOMIssueHdrSave", "@BOMIssNo", "rBOMIssueDtlSave", "rBOMTrimIssueUpdate", "T"},
                New Object() {4, "rBOMRetHdrSave", "@BOMRetNo", "rBOMRetDtlSave", "rBOMTrimRetUpdate", "T"},
                New Object() {5, "rBOMRecHdrSave", "@BOMRecNo", "rBOMRecDtlSave", "rBOMFabRecUpdate", "F"},
                New Object() {6, "rBOMRecHdrSave", "@BOMRecNo", "rBOMRecDtlSave", "rBOMTrimRecUpdate", "T"}
            }
        End Get
    End Property

    <Theory, MemberData(NameOf(BomTransactionTypes))>
    Public Sub The_transaction_type_picks_the_procedures_and_an_edit_first_takes_the_old_one_off(type As Integer, hdrProc As String, noParam As String, dtlProc As String, updProc As String, kind As String)
        ' The number is "68" followed by the type, for example 683 for type 3, posted as an edit.
        ' The job returns it unchanged.
        Assert.Equal("68" & type, BomTransaction(type, "Edit", CInt("68" & type)).Value)
        AssertSent(hdrProc, noParam & "=68" & type & "|@Type=" & kind & "|@Remarks=r" & type)
        ' The detail carries the same number, and its nQty is 10 plus the type, for example 13.
        AssertSent(dtlProc, noParam & "=68" & type & "|@nQty=" & (10 + type))
        ' An edit first takes the old transaction off the BOM (Type 0) and then posts it again
        ' (Type 1), in that order and under the same number.
        Assert.Equal({"0", "1"}, Site.CallsOf(updProc).Where(Function(c) c("@SplNo") = "68" & type).Select(Function(c) c("@Type")))
    End Sub

    <Fact>
    Public Sub MeasurementRet_reads_wash_type_A_unless_BWASH_is_asked()
        Seed("INSERT INTO tblComponentMst (ComponentID, Component) VALUES (763, 'Waist');
              INSERT INTO tblMeasurementDtl (OrderID, ComponentID, RowSlNo, SizeSlNo, WashType, SizeCaption, SizeText) VALUES (762, 763, 1, 1, 'A', 'M', '31'), (762, 763, 1, 1, 'B', 'M', '32')")
        ' "AWASH" chooses wash type A, so of the two seeded cells only "31" comes back.
        Dim grid = Call_("MeasurementRet", Site.Arg("lngOrderID", 762), Site.Arg("lngGarmentId", 1), Site.Arg("strtype", "AWASH"))
        Assert.Equal("31", grid.Descendants("tblMeasurementRet").Elements("SizeText").Single().Value)
        ' The row data also reports the wash type it was read with.
        Assert.Equal("A", grid.Descendants("tblRowSize").Elements("WashType").Single().Value)
    End Sub

    <Fact>
    Public Sub A_service_request_deleted_sends_no_lines()
        ' Counted first, so that only calls made by this delete would raise the count.
        Dim before = Site.CallsOf("HServiceReqDtlSave").Count
        ' A Delete header with a line row posted beside it.
        Call_("ServiceReqSave", Site.Doc("xmlDoc",
            Site.Row("tblServiceReqHdr", "RequestId", 219, "OpType", "Delete", "RequestDate", "2026-03-04", "RespPerId", 2, "ApprovedDate", "", "Approved", "N", "ApprovedBy", 0, "TotalCost", 0),
            Site.Row("tblServiceReqDtl", "UnitId", 1)))
        AssertSent("HServiceReqHdrSave", "@RequestId=219|@OpType=Delete")
        ' With OpType Delete only the header procedure runs; the posted line is never sent.
        Assert.Equal(before, Site.CallsOf("HServiceReqDtlSave").Count)
    End Sub
End Class
