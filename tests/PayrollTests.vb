' The payroll service (PayRollServ): each job over SOAP, and what reached the SQL Server stand-in.
<Collection("site")>
Public Class PayrollTests
    ''' <summary>
    ''' Every call made through [Call] goes to this service name, so each test in the class
    ''' exercises the same service.
    ''' </summary>
    Private Const Svc = "PayRollServ"

    ''' <summary>
    ''' A posted employee document: one header table followed by four detail tables, split on "|".
    ''' Tests derive variants with String.Replace on the exact substrings "EmpId=0;OpType=New",
    ''' "CompanyId=9;" and "LeaveId=2;", so each must stay present and appear only once. A cell
    ''' written as "LeftDate=" parses to an empty value, not to the "1" that a bare column gets.
    ''' </summary>
    Private Const Employee = "PayEmployeeMst:EmpId=0;OpType=New;EmpPrevType=S;EmpType=S;Empcode=E0042;EmpName=Lakshmi R;CatId=1;CompanyId=9;" &
        "DeptId=2;DesgId=3;EmailID=l@unit1.in;DOB=1990-04-02;Sex=F;MStatus=M;EmpFhName=Raman;BloodGroup=O+;Taddress=1 Main St;TCity=Tiruppur;" &
        "TCountry=India;TArea=North;TState=TN;TPhone=1;TPin=641601;PAddress=1 Main St;Pcity=Tiruppur;Pcountry=India;PArea=North;PState=TN;" &
        "PPhone=1;PPin=641601;DOJ=2019-06-01;Grade=G2;Paymentmode=Bank;PostedUnit=Unit 1;LeftFlag=N;LeftDate=;ReasonForLeft=;Gross=15000;" &
        "IGross=15000;Qualification=BSc;Education=BSc;Experiance=5;PFNo=TN/123;ESINo=E99;ConDate=2019-12-01;Dispensary=D1;VPF=0;BankName=SBI;" &
        "BankAccNo=123;BankBranch=Town;InsentiveFlag=N;LoanAppFlag=N;SettlementFlag=N;ActiveFlag=Y;CardNo=C42;UnitType=K;TaxFlag=N;OTFlag=Y;" &
        "PfFlag=Y;PanNo=ABCDE1234F|PayEmpFamilyDtl:FamilyName=Raman;Age=60;Relation=Father;ESIFlag=Y;PFFlag=Y;Slno=1;OpType=New|" &
        "PayEmpLeaveDtl:LeaveId=2;LeaveAllowed=12;OpType=New|PayEmpAllowDtl:EmpId=0;PayId=5;amount=300;SlNo=1;OpType=New|" &
        "PayEmpPayDtl:PayId=1;percentage=50;amount=7500;SlNo=1;OprGov=N;OpType=New"

    ''' <summary>
    ''' Header cells for the TDS work documents. There is no table prefix, so callers put "tblHdr:"
    ''' in front. The bare columns such as DA or HRA each get the value "1" from ParseRow. The two
    ''' detail tables follow after "|".
    ''' </summary>
    Private Const TdsWork = "TDSWorkId=0;EmpId=12;FYear=2025-26;CrDt=2026-01-05;LstMDt=2026-01-05;LstMby=2;Basic=20000;DA;HRA;Conv;Bonus;" &
        "LeaveWage;Gross=30000;ActHraRec;ActRentPaid;ActFourtyDA;TotalTaxInC;CessAmt;TotalTaxPay;SurChar;NoofMonth=12;ProcMonth;FPayPeriodId;" &
        "TPayPeriodId;TDSPMAmt;LessHRA;TaxonSlab;DedAggAmt;OpType=New|tblDtl:EmpId=12;TDSHeadsId=3;Amount=50000|tblInc:F_EmpId=12;F_PayId=1;Amount=20000;Slno=1"

    ''' <summary>
    ''' A tax-year document: the header, one slab row, then an insurance row. The Delete variant in
    ''' the last test replaces "FYear=2025-26;OpType=New|tblTaxSetting". That text also occurs at
    ''' the end of the slab row, before "|tblTaxSettingIns", so the header and the slab row both
    ''' become OpType=Delete.
    ''' </summary>
    Private Const TaxYear = "tblTaxhdr:TaxYrId=0;ResMedclaim=15000;ResInvestment=150000;Maxconvallowed=9600;ACTHRA=1;MedAllowCeiling=15000;" &
        "SurPer=10;CessPer=3;FYear=2025-26;OpType=New|tblTaxSetting:TaxID=1;GendeR=M;Minvalue=250001;Maxvalue=500000;Formula=x;SlNo=1;" &
        "TaxPer=5;FYear=2025-26;OpType=New|tblTaxSettingIns:Ins=LIC;Slno=1"

    ''' <summary>A posted document from "tblA:Col=v;Col2|tblB:..."; a column given without a value gets 1.</summary>
    Private Shared Function D(arg As String, spec As String) As (String, String)
        ' Splits the spec on "|", turns each piece into one row element, and hands the rows to
        ' Site.Doc under the argument name. The argument name keeps the exact casing each service
        ' method is called with, for example "XmlDoc", "xmlDoc" or "xmldoc". Because of the split,
        ' no value in a spec can contain "|".
        Return Site.Doc(arg, spec.Split("|"c).Select(Function(t) ParseRow(t)).ToArray())
    End Function

    Private Shared Function ParseRow(spec As String) As XElement
        ' The table name ends at the first colon. Without a colon, IndexOf gives -1: the cells
        ' then read the whole spec, and Substring(0, -1) below throws ArgumentOutOfRangeException.
        Dim colon = spec.IndexOf(":"c)
        Dim pairs As New List(Of Object)
        ' Cells split on ";", so values cannot contain a semicolon. A trailing ";" would add an
        ' empty cell, which becomes a column with an empty name and the value "1".
        For Each cell In spec.Substring(colon + 1).Split(";"c)
            ' Only the first "=" separates name from value. "Cond=EmpId = 12" therefore yields the
            ' column Cond with the value "EmpId = 12".
            Dim eq = cell.IndexOf("="c)
            pairs.Add(If(eq < 0, cell, cell.Substring(0, eq)))
            ' A bare column gets "1" so that it still carries a value, for example "TotPF" becomes
            ' TotPF="1". "Col=" keeps the empty string.
            pairs.Add(If(eq < 0, "1", cell.Substring(eq + 1)))
        Next
        ' The pairs are flattened as name, value, name, value, in posted order, because that is
        ' the order Site.Row receives them in.
        Return Site.Row(spec.Substring(0, colon), pairs.ToArray())
    End Function

    ''' <summary>Plain arguments from name, value, name, value ...</summary>
    Private Shared Function Args(nameValues As String()) As (String, String)()
        ' Pairs element 2i with element 2i+1, so six strings make three arguments. With an odd
        ' count, the integer division drops the last, unpaired name.
        Return Enumerable.Range(0, nameValues.Length \ 2).Select(Function(i) Site.Arg(nameValues(2 * i), nameValues(2 * i + 1))).ToArray()
    End Function

    Private Shared Function [Call](method As String, ParamArray arguments As (String, String)()) As XElement
        ' Brackets are needed because Call is a Visual Basic keyword. The arguments are (name,
        ' value) tuples, in the order they are given.
        Return Site.Call(Svc, method, arguments)
    End Function

    ''' <summary>Asserts "Proc @Param=value": the last journalled call of Proc carried that value.</summary>
    Private Shared Sub Sent(check As String)
        ' Parses "Proc @Param=value". The procedure name runs up to the first space, and the
        ' parameter runs from that space to the first "=". Neither name may contain a space or
        ' "=", but the expected value may.
        Dim space = check.IndexOf(" "c), eq = check.IndexOf("="c)
        ' Worked through for "HRptDlyAttn @Cond=AttDate = '2026-01-05'": the space is at 11 and
        ' the first "=" at 17. The key is Substring(12, 5) = "@Cond", so the "@" stays part of the
        ' key. The expected value is everything after index 17. The comparison is textual, so
        ' "26.5" must match the journalled text exactly.
        Assert.Equal(check.Substring(eq + 1), Site.LastCall(check.Substring(0, space))(check.Substring(space + 1, eq - space - 1)))
    End Sub

    ''' <summary>A report row: method, "Proc @Param=value" that it must send, then its arguments (name, value ...) in their declared order.</summary>
    Private Shared Function R(method As String, check As String, ParamArray nameValues As String()) As Object()
        ' Packs one theory row as three objects that match the theory's parameters: the method,
        ' the check, and the ParamArray as a String().
        Return {method, check, nameValues}
    End Function

    Public Shared ReadOnly Property Retrievals As IEnumerable(Of Object())
        Get
            Return {
                R("DailyAttnDetailsRet", "HRptDlyAttn @Cond=AttDate = '2026-01-05'", "Cond", "AttDate = '2026-01-05'", "CountCond", "Status = 'P'"),
                R("DailyAttnDetailsRetGroup", "HRptDlyAttnGroup @GroupCond=DeptId = 4", "CountCond", "Status = 'A'", "GroupCond", "DeptId = 4"),
                R("DailyAttnDetailsRetGroupHalf", "HRptDlyAttnGroupHalf @GroupCond=DeptId = 5", "CountCond", "Status = 'H'", "GroupCond", "DeptId = 5"),
                R("RetDOJ", "KDOJ @EmpID=1042", "CompanyId", "1", "PayPeriodID", "3", "EmpID", "1042"),
                R("EmployeeHelp", "HEmployeeHelpNew @LoanCond=Active = 'Y'", "EmpId", "1042", "PayPeriodId", "3", "LoanCond", "Active = 'Y'", "Actuals", "Y", "Earnings", "E", "Deductions", "D"),
                R("kFixedPayheadEarn", "KFixedPayheadEarn @Type=Fixed", "lngPayPeriodId", "3", "Type", "Fixed", "CompanyID", "1"),
                R("kLeaveProcess", "KPayLeave @Type=Staff", "lngPayPeriodId", "3", "Type", "Staff", "CompanyID", "1"),
                R("LeaveProcess", "HPayLeave @EmpID=1043", "lngPayPeriodId", "3", "EmpId", "1043"),
                R("RetManPower", "KManPower @PayPeriodID=7", "CompanyId", "1", "PayPeriodID", "7"),
                R("PayAllowRetrieve", "HPayAllowRetrieve @StrCond=EmpType = 'S'", "PayPeriodId", "3", "StrCond", "EmpType = 'S'"),
                R("PayDlyAttRetrieve", "HPayDlyAttnRetrieve @AttDate=2026-01-06", "AttDate", "2026-01-06"),
                R("PayESIRegRet", "HPayESIRegRet @StrCond=ESINo <> ''", "StrCond", "ESINo <> ''", "Type", "M", "PayCond", "x"),
                R("PayForm6Ret", "HRptForm6 @StrCond=PFNo <> ''", "StrCond", "PFNo <> ''", "RptType", "1", "Year", "2025", "Type", "A"),
                R("PayForm7Ret", "HRptForm7 @SelYear=2024", "StrCond", "x", "RptType", "2", "Year", "2024", "Type", "B"),
                R("PayForm3ARet", "HRptForm3A @Order=EmpCode", "StrCond", "x", "Year", "2025", "Type", "C", "Order", "EmpCode"),
                R("PayForm6ARet", "HRptForm6A @CompanyId=4", "CompanyId", "4", "StrCond", "x", "Year", "2025", "type", "D"),
                R("PayFormBonusRet", "bBonusRpt @BPer=8.33", "Year", "2025", "StrCond", "x", "Strcond1", "y", "IntCompanyId", "1", "BPer", "8.33"),
                R("PayheadDeduct", "HPayheaddeduct @EmpID=1044", "lngPayPeriodId", "3", "EmpId", "1044"),
                R("kPayheadDeduct", "KPayheaddeduct @Type=Worker", "lngPayPeriodId", "3", "Type", "Worker", "CompanyID", "1"),
                R("kPayheadEarn", "KPayheadEarn @companyID=2", "lngPayPeriodId", "3", "Type", "Staff", "CompanyID", "2"),
                R("PayIncRetrieve", "HPayIncrementRetrieve @StrCond=IncPer > 0", "StrCond", "IncPer > 0"),
                R("PayOTAmountCal", "HRptOtherOT @EmpId=1045", "CompanyId", "1", "PayPeriodId", "3", "EmpId", "1045"),
                R("PayParRetrieve", "HPayparRetrieve @CompanyId=6", "CompanyId", "6"),
                R("PayPFRegRet", "HPayPFRegRet @Cond=PFAmt > 0", "StrCond", "x", "Cond", "PFAmt > 0", "Type", "R"),
                R("PaySlipRet", "HRptPaySlipStaff @StrCond=EmpId = 1042", "lngcompanyId", "1", "StrCond", "EmpId = 1042", "Type", "S", "StrProcName", "HRptPaySlipStaff"),
                R("PaySlipRetDesign", "HRptDesignPaySlip @StrFields=Basic,HRA", "lngcompanyId", "1", "StrCond", "x", "Type", "S", "StrFields", "Basic,HRA"),
                R("PayUltiSalRetrieve", "HPayUltimateSal @StrCond=Gross > 10000", "StrCond", "Gross > 10000"),
                R("PayWeeklyAttnRpt", "HWeeklyWagesRpt @EmpCond=DeptId = 2", "StrCond", "DeptId = 2", "DateCond", "AttDate >= '2026-01-01'"),
                R("GetTable", "payrpttypenew @Id=12", "type", "Earn", "Id", "12")}
        End Get
    End Property

    <Theory, MemberData(NameOf(Retrievals))>
    Public Sub Report_passes_its_arguments_to_its_procedure_and_returns_the_rows(method As String, check As String, nameValues As String())
        ' The arguments go in declared order, because Args keeps the array order.
        Dim result = [Call](method, Args(nameValues))
        ' First checks that the last journalled call of the procedure carried the value.
        Sent(check)
        ' Takes the parameter name between "@" and the first "=". For "KDOJ @EmpID=1042" that
        ' gives "EmpID".
        Dim param = check.Substring(check.IndexOf("@"c) + 1).Split("="c)(0)
        ' The answer must hold exactly one element with that name, carrying the checked value, for
        ' example a single <EmpID>1042</EmpID>. Single() throws if the rows hold none or several.
        Assert.Equal(check.Substring(check.IndexOf("="c) + 1), result.Descendants(param).Single().Value)
    End Sub

    ''' <summary>
    ''' Each row gives the method, the document argument name, the document spec, and one or more
    ''' checks separated by "|". A method that writes through two procedures, such as ARSMappingSave
    ''' or PayIncrementSave, gets one check for each of them.
    ''' </summary>
    Public Shared ReadOnly Property Saves As IEnumerable(Of Object())
        Get
            Return {
                New Object() {"AAARSImportData", "XmlDoc", "tblImport:FullPath=D:\ars\jan.txt", "AImportData @FullPath=D:\ars\jan.txt"},
                New Object() {"AAARSImportDataMainTable", "XmlDoc", "tblArs:EmpId=12;Empcode=E012;CardNo=C12;T1=08:01;T2;T3;T4;T5;T6;T7;T8;TDate=2026-01-05;" &
                    "Manual=N;MDate=2026-01-05;UserId=2;Reason=late bus;MinTime=08:01;MaxTime=17:30", "AImportDataMainTable @Reason=late bus"},
                New Object() {"kAdvSave", "xmlDoc", "tblAdvDtl:EmpID=12;PayPeriodID=3;AdvAmt=2500;EntryDt=2026-01-10;Remarks=festival;SLNO=1;OpType=New", "kPayAdvanceSave @AdvAmt=2500"},
                New Object() {"kArrearSave", "xmlDoc", "tblArr:PayPeriodID=3;EmpID=12;PayID=4;ARrAmt=740;ARrFlag=Y;PFFlag=Y;EsiFlag=N;SlNo=1;OpType=New", "kArrearSAVE @ArrAmt=740"},
                New Object() {"CategorySave", "XmlDoc", "TblCateg:Category=Knit staff;CatId=3;OpType=New", "HCategorySave @Category=Knit staff"},
                New Object() {"DepartmentSave", "XmlDoc", "TblDept:Department=Cutting;DeptId=4;OpType=New", "HDepartmentSave @Department=Cutting"},
                New Object() {"DesignationSave", "XmlDoc", "TblDesg:Designation=Supervisor;DesgId=5;OpType=Edit", "HDesignationSave @Designation=Supervisor"},
                New Object() {"kLoanSave", "xmlDoc", "tblLoanDtl:EmpID=12;Purpose=house repair;LoanAmt=20000;EMI=2000;NoInstallment=10;PayPeriodID=3;" &
                    "IssuedPayPeriod=3;StartDate=2026-02-01;EndDate=2026-11-30;SLNO=1;PaidAmt=0;OpType=New;Active=Y;Unrecover=N;Reason=none", "kLoanSave @Purpose=house repair"},
                New Object() {"PayReportSave", "XmlDoc", "tblRpt:OpType=New;ReportId=0;ReportCode=PSL;ReportName=Pay slip", "HPayReportMstSave @ReportName=Pay slip"},
                New Object() {"APaySftSave", "XmlDoc", "tblSft:EmpId=12;sftId=2;SftDt=2026-01-05;ColSlno=1;SlNo=1", "ApayShiftEmpDtlSaveorEdit @SftDt=2026-01-05"},
                New Object() {"PayShiftMstSave", "XmlDoc", "tblShift:OpType=New;ShiftCode=S1;ShiftId=0;Desc=General;StTime=09:00;EndTime=17:30", "HPayShiftMstSave @EndTime=17:30"},
                New Object() {"ARSMappingSave", "xmlDoc", "tblMap:CompanyId=1;Location=Unit 2;TableName=Punch;DateField=PDate;Modifyby=2;Modifydt=2026-01-05;" &
                    "Index1=Card;Index2=Time;RowNo=1", "ARSMappingHdr @Location=Unit 2|ARSMappingDtl @Index1=Card"},
                New Object() {"KTDSSave", "XmlDoc", "tblTDS:FromID=1;ToID=12;EmpID=12;TotSal=360000;TotPF;Maxcon;Actcon;totMaxcon;TotActcon;Bonus;LW;BlTot;" &
                    "MaxHRa;ACtHRA;TotMaxHRA;TotActHRa;Sal10;Sal50;LeastVal;HRA;Conv;HCTot;PfTax;Loan;ResMedClaim;ActMedClaim;ResInvclaim;ActInvClaim;" &
                    "PFcon;Houseloan;LIC;SchoolFee;PensionPlan;MF;TaxableAmt;TotTax;Surcharge;TotPl;TotMed;TotInvest;TotTs;cess;Taxamt;IncSal;HouseProp;" &
                    "OthRes;L80ccc;L80G;MaxMedAllow;ActMedAllow;LTA;SurPer;CessPer;OpType=New", "KTDSSAVE @TotSal=360000"},
                New Object() {"kTDSHEADSave", "xmlDoc", "tblTDSHead:HeadName=Rent;HType=E;HSect=10;Period=Y;Slno=1;TDSHeadsID=0;OpType=New", "kTdsHeadSAVE @HeadName=Rent"},
                New Object() {"UnitLogSave", "xmlDoc", "LogSave:UnitID=2;UserID=5;SLNO=1;Type=Login;OpType=New", "SH_LogSave @Type=Login"},
                New Object() {"PayMonthlyArrsUpdate", "XmlDoc", "tblArrs:companyId=1;company=Unit One;Month=1;PayPeriodId=3;Year=2026", "APayMonthlyARRS @Company=Unit One"},
                New Object() {"PayParamterSave", "XmlDoc", "TblHdr:CompanyId=1;PFCalc=Y;ESICalc=Y;OTCalc=Y;BonusCalc=Y;PayBy=M;PayDays=26;PFCeil;ESICeil;OTCeil;" &
                    "PFPer=12;ESIPer;OTPer;SOTHrs;PFRound;ESIRound;NetRound;EarnRound;PayPeriodId=3;EPF;EPS;EPSCeil;EmpESI;LWF;ShiftCatId;OTType;OTDays;" &
                    "OTPer1;OTPer1Amt;FixOt;OTESIFLAG;MinOT;OtRound;ProfTaxCalc|TblBonus:CompanyId=1;CatId;DeptId;DesgId;AttBonus=300;AttBonus05;" &
                    "AttBonus1;AttBonOneH;BonusType=A;SlNo=1", "HPayParHdrSave @PayDays=26|HPayParBonusSave @AttBonus=300"},
                New Object() {"PayIncrementSave", "XmlDoc", "Increment:PayPeriodId=3;DeptId=2;EmpId=12;EntryDt=2026-01-05;PayId=1;IncPer=5;IncAmt=600;IncSlNo=1|" &
                    "PayDetail:EmpId=12;PayId=1;Amount=12600", "HPayIncrementSave @IncAmt=600|HPayIncrementUpdate @Amount=12600"}}
        End Get
    End Property

    <Theory, MemberData(NameOf(Saves))>
    Public Sub Save_sends_the_posted_rows_to_its_procedures(method As String, arg As String, spec As String, checks As String)
        ' A successful save answers an element whose Value is empty. Value joins all descendant
        ' text, so any returned text, including an error message, makes this unequal.
        Assert.Equal("", [Call](method, D(arg, spec)).Value)
        ' Each check reads only the last call of its procedure. The checks of one row therefore
        ' name different procedures, or (for Sent) describe the same final call.
        For Each check In checks.Split("|"c)
            Sent(check)
        Next
    End Sub

    Public Shared ReadOnly Property NumberedSaves As IEnumerable(Of Object())
        Get
            Return {
                New Object() {"AARSParamSaveOrEdit", "xmlDoc", "PayAArsParameterMst:SetId=0;CompanyId=1;sftId=2;ST=09:00;ET=17:30;LST=13:00;LET=13:30;" &
                    "GraceTime=10;LstUpdDt=2026-01-05;UserId=2;FullPath=D:\ars;BOTpermonth=4;HPmin=240;HPmax=300;OpType=New|" &
                    "PayAArsParameterDtl:ST=09:00;ET=09:10;CutTimes=0;Type=L;OAType=A;Slno=1;OpType=New", "APayAARsParameterDtl @SetId", True},
                New Object() {"kPFTAXSave", "xmldoc", "tblPFhdr:PFID=0;CompanyId=1;FromPayID=1;ToPayId=12;OpType=New|tblPFDtl:SLNO=1;MinAmt=0;MaxAmt=5000;" &
                    "PFAmt=0;OpType=New", "kPFDTLSAVE @PFID", False},
                New Object() {"PayTaxSave", "XmlDoc", "tblTaxMst:OpType=New;TaxCode=PT;TaxDesc=Professional tax;TaxID=0|tblTaxDtl:UpperAmt=10000;" &
                    "LowerAmt=5001;Val=150;SLNO=1;OpType=New", "KPayTaxDTl @TaxID", False},
                New Object() {"kTAXSave", "xmlDoc", TaxYear, "KTaxDtlInsSave @TaxYrId", True},
                New Object() {"GeneralDcEntrySave", "xmlDoc", "tblDcHdr:DcOutNo=0;OpType=New;DcOutDt=2026-01-05;Remarks=r;VendorId=8;CompanyId=1;Ret=N;" &
                    "IsProcess=N;ProcDesc=p;Type=G;Department=Stores;SDcOutNo=0;CnclRmark=c|tblDcDtl:OutSNo=1;ItemType=Spare;ItemDesc=Needle;nQty=40;Unit=Nos",
                    "GeneralDcEntryDtlTbl @DcOutNo", False},
                New Object() {"ITDeclSave", "xmlDoc", "tblDeclHdr:TDeclId=0;CompanyId=1;EmpId=12;FYear=2025-26;CrDt=2026-01-05;LstMDt=2026-01-05;LstMby=2;" &
                    "RentPaid=96000;OpType=New|tblDeclDtl:EmpId=12;TDSHeadsId=3;TDSAmount=50000", "bTDSDeclDtlSave @TDeclId", True},
                New Object() {"ITDeclActSave", "xmlDoc", "tblDeclHdr:TDeclId=0;CompanyId=1;EmpId=12;FYear=2025-26;CrDt=2026-01-05;LstMDt=2026-01-05;LstMby=2;" &
                    "RentPaid=90000;OpType=New|tblDeclDtl:EmpId=12;TDSHeadsId=3;TDSAmount=48000", "bTDSDeclDtlActSave @TDeclId", True},
                New Object() {"VPayTDSWorkSave", "xmlDoc", "tblHdr:" & TdsWork, "PayTDSWorkDtlIncSave @F_TDSWorkId", True},
                New Object() {"VPayTDSActualSave", "xmlDoc", "tblHdr:" & TdsWork, "PayTDSAcutalDtlSave @TDSWorkId", True}}
        End Get
    End Property

    <Theory, MemberData(NameOf(NumberedSaves))>
    Public Sub A_new_header_gets_the_next_number_and_its_detail_rows_carry_it(method As String, arg As String, spec As String, detail As String, returnsIt As Boolean)
        ' Splits "APayAARsParameterDtl @SetId" into the procedure and the key "@SetId". The key
        ' keeps its "@" so that it can index the journalled call.
        Dim proc = detail.Split(" "c)(0), param = detail.Split(" "c)(1)
        ' The same document is posted twice. Each time the header asks for a new number, so the
        ' two saves must get consecutive numbers.
        Dim first = [Call](method, D(arg, spec)).Value
        ' CLng throws if the journalled value is not numeric. A detail procedure that received no
        ' number therefore surfaces as an error here, not as a failed comparison.
        Dim firstNo = CLng(Site.LastCall(proc)(param))
        Dim second = [Call](method, D(arg, spec)).Value
        Dim secondNo = CLng(Site.LastCall(proc)(param))
        ' Consecutive numbers show that the second save took the next header number, and that its
        ' detail rows carry it. Example: firstNo 40 needs secondNo 41.
        Assert.Equal(firstNo + 1, secondNo)
        ' With the number answered, the joined text is "40 41". Otherwise both answers are empty
        ' and the joined text is the single separator, " ".
        Assert.Equal(If(returnsIt, $"{firstNo} {secondNo}", " "), first & " " & second)
    End Sub

    ''' <summary>
    ''' Each row gives an HR master method, its one-table spec with id 0 and OpType=New, and the
    ''' procedure call it must make. The document is always posted as "xmlDoc".
    ''' </summary>
    Public Shared ReadOnly Property NumberedMasters As IEnumerable(Of Object())
        Get
            Return {
                New Object() {"VHRCompStructure", "tblComp:CompanyID=0;SubDivision=Knits;Type=D;Location=Tiruppur;Description=Knit division;OpType=New", "VHRCompStructure @Location=Tiruppur"},
                New Object() {"VHRLocation", "tblLoc:LocationID=0;Name=Unit 3;City=Erode;OpType=New", "VHRLocation @City=Erode"},
                New Object() {"VHRMembership", "tblMem:MembershipID=0;Name=Rotary;TypeID=2;OpType=New", "VHRMemberShip @Name=Rotary"},
                New Object() {"VHRGenMstSave", "tblGen:ID=0;Name=Hindi;Type=Language;OpType=New", "VHRGenMstSave @Name=Hindi"},
                New Object() {"VHRGenMst2Save", "tblGen2:ID=0;Code=BG;Description=B positive;Type=Blood;OpType=New", "VHRGenMst2Save @Description=B positive"},
                New Object() {"VHREduMst2Save", "tblEdu:EduID=0;EduCode=BSC;course=Chemistry;institute=PSG;OpType=New", "VHREduMst2Save @course=Chemistry"},
                New Object() {"VHRPayGradeMst2Save", "tblGrade:PaygradeID=0;Code=G2;name=Grade two;OpType=New", "VHRPayGradeMst2Save @name=Grade two"}}
        End Get
    End Property

    <Theory, MemberData(NameOf(NumberedMasters))>
    Public Sub A_new_HR_master_is_saved_and_answered_with_the_next_number(method As String, spec As String, check As String)
        ' The answer itself is the new number, so CLng throws if the save answers anything
        ' non-numeric, such as an error text.
        Dim first = CLng([Call](method, D("xmlDoc", spec)).Value)
        ' A second identical save must answer exactly one more than the first.
        Assert.Equal(first + 1, CLng([Call](method, D("xmlDoc", spec)).Value))
        ' Checked after both saves, so the call read here is the second save's. Its values equal
        ' the first save's because the spec is the same.
        Sent(check)
    End Sub

    <Theory>
    <InlineData("HelloWorld", "Hello World")>
    <InlineData("TestMethod", "arun is a good boy")>
    Public Sub Template_methods_answer_their_text(method As String, text As String)
        ' These methods take no arguments; the empty ParamArray sends none.
        Assert.Equal(text, [Call](method).Value)
    End Sub

    <Fact>
    Public Sub PostAttn_posts_the_month_and_answers_true()
        ' Both arguments are posted as integers. The answer text is the lowercase "true".
        Assert.Equal("true", [Call]("PostAttn", Site.Arg("lngPayPeriodId", 5), Site.Arg("lngCompanyId", 2)).Value)
        ' lngPayPeriodId arrives at the procedure as @PayPeriodId, and lngCompanyId as @companyID
        ' (checked next). Both checks read the same, single last call.
        Sent("PostMonthlyAttn @PayPeriodId=5")
        Sent("PostMonthlyAttn @companyID=2")
    End Sub

    <Fact>
    Public Sub kPayheadProcess_runs_the_basic_pay_process()
        ' The basic pay process answers no text. Paid days are posted as the text "26.5", which
        ' must reach the procedure unchanged.
        Assert.Equal("", [Call]("kPayheadProcess", Args({"lngPayPeriodId", "4", "PayedDays", "26.5", "strPfCalc", "Y", "strEsiCalc", "N", "strOTCalc", "Y", "OTPayedDays", "25"})).Value)
        Sent("kPayBasicProcess @PayedDays=26.5")
        ' strEsiCalc reaches the procedure as @StrESICalc, and the "N" shows that the flag passes
        ' through as posted.
        Sent("kPayBasicProcess @StrESICalc=N")
    End Sub

    <Fact>
    Public Sub PayHeads_are_saved_as_earnings_and_deductions_then_deleted()
        ' The document holds two tables, and each goes to its own procedure: Tblpay to
        ' HPayHeadsSave and TblDed to HPayHeadsSaveD.
        Assert.Equal("", [Call]("PayHeadsSave", D("XmlDoc", "Tblpay:PayCode=HRA;PayName=House rent;Taxable=Y;PayType=E;PayId=21;PaySlNo=2;Allow=Y;Earn=Y;WTaxable=N|" &
                                                   "TblDed:PayCode=PF;PayName=Provident fund;PayType=D;PayId=31;PaySlNo=1;Allow=N")).Value)
        Sent("HPayHeadsSave @PayName=House rent")
        Sent("HPayHeadsSaveD @PayName=Provident fund")
        ' The delete posts its own one-row document, whose PayId reaches the delete procedure
        ' unchanged.
        Assert.Equal("", [Call]("PayHeadsDelete", D("XmlDoc", "Tbldel:PayId=31")).Value)
        Sent("HPayHeadsDelete @PayId=31")
    End Sub

    <Fact>
    Public Sub PayPeriod_is_saved_then_deleted()
        ' The period is saved with id 0. The posted NooFDays column arrives at the procedure as
        ' @NoDays, as the second check shows.
        Assert.Equal("", [Call]("PayPeriodSave", D("XmlDoc", "Tblpay:FromDate=2026-01-01;ToDate=2026-01-31;NooFDays=31;MnthYear=Jan-2026;PayName=January;PayPeriodId=0;Active=Y")).Value)
        Sent("HPayPeriodsave @MnthYear=Jan-2026")
        Sent("HPayPeriodsave @NoDays=31")
        ' The delete's PayPeriodId arrives as @PPId.
        Assert.Equal("", [Call]("PayPeriodDelete", D("XmlDoc", "Tbldel:PayPeriodId=14")).Value)
        Sent("HPayPeriodDelete @PPId=14")
    End Sub

    <Fact>
    Public Sub PayHoliday_is_saved_then_deleted()
        ' Both the save and the delete post one-row documents. Each procedure receives the posted
        ' column under the same name.
        Assert.Equal("", [Call]("PayHolidaySave", D("XmlDoc", "tblHoliday:Date=2026-01-15;Name=Pongal;HolidayId=0")).Value)
        Sent("HPayHolidaysave @Name=Pongal")
        Assert.Equal("", [Call]("PayHolidayDelete", D("XmlDoc", "Tbldel:HolidayId=6")).Value)
        Sent("HPayHolidayDelete @HolidayId=6")
    End Sub

    <Fact>
    Public Sub PayTax_is_edited_with_its_slabs_then_deleted()
        ' OpType=Edit with TaxID=9 edits an existing tax. Unlike the NumberedSaves row for
        ' PayTaxSave (TaxID=0, New), the slab procedure receives the posted id 9 rather than a new
        ' number.
        Assert.Equal("", [Call]("PayTaxSave", D("XmlDoc", "tblTaxMst:OpType=Edit;TaxCode=PT;TaxDesc=Professional tax;TaxID=9|" &
                                                 "tblTaxDtl:UpperAmt=10000;LowerAmt=5001;Val=150;SLNO=1;OpType=Edit")).Value)
        Sent("HPayTaxMstSave @TaxDesc=Professional tax")
        Sent("KPayTaxDTl @TaxID=9")
        Sent("KPayTaxDTl @Val=150")
        ' The delete takes a plain argument instead of a document, and passes it on as @TaxId.
        Assert.Equal("", [Call]("PayTaxDelete", Site.Arg("TaxId", 9)).Value)
        Sent("HPayTaxDelete @TaxId=9")
    End Sub

    <Fact>
    Public Sub PayAllowance_is_saved_then_deleted_for_the_period()
        ' The allowance row goes to its save procedure under the same column names.
        Assert.Equal("", [Call]("PayAllowanceSave", D("XmlDoc", "tblAllow:PayPeriodId=3;EmpId=12;PayId=5;AllowAmt=450;SlNo=1;EntryDt=2026-01-20")).Value)
        Sent("HPayAllowanceSave @AllowAmt=450")
        ' The delete takes plain arguments. DelStr reaches the procedure as @PayPeriodId and
        ' StrEmpType as @EmpType.
        Assert.Equal("", [Call]("PayAllowanceDelete", Args({"DelStr", "3", "DelCompanyId", "1", "StrEmpType", "S"})).Value)
        Sent("HPayAllowDelete @PayPeriodId=3")
        Sent("HPayAllowDelete @EmpType=S")
    End Sub

    <Fact>
    Public Sub PayIncentive_is_saved_then_retrieved()
        ' The incentive save answers no text, and its OTAmt column reaches the procedure
        ' unchanged.
        Assert.Equal("", [Call]("PayIncentiveSave", D("XmlDoc", "tblInc:OpType=New;PayPeriodId=3;EmpId=12;OTHrs=6;OTAmt=540")).Value)
        Sent("HPayIncentiveSave @OTAmt=540")
        ' The retrieval's answer must contain exactly one StrCond element that echoes the
        ' condition sent.
        Dim found = [Call]("PayIncentiveRetrieve", Site.Arg("StrCond", "EmpId = 12"))
        Assert.Equal("EmpId = 12", found.Descendants("StrCond").Single().Value)
        Sent("HPayIncentiveRetrieve @StrCond=EmpId = 12")
    End Sub

    <Fact>
    Public Sub PayDailyAttn_rolls_back_leave_saves_the_day_commits_leave_then_deletes_it()
        ' The rollback table is reused by both the save and the delete. Its Cond cell keeps the
        ' spaces of "EmpId = 12", since only the first "=" splits a cell.
        Dim rollBack = "LeaveRollBack:PayPeriodId=3;AttDate=2026-01-06;CompanyId=1;OpType=RollBack;Cond=EmpId = 12"
        ' The save posts three tables in order: leave rollback, the day's attendance, then leave
        ' commit.
        Assert.Equal("", [Call]("PayDailyAttnSave", D("XmlDoc", rollBack & "|Attendance:PayPeriodId=3;AttDate=2026-01-06;EmpId=12;AttType=P;LeaveId=0;" &
            "InTime=09:02;OutTime=17:31;TotHours=8.5;OTHours=0;ExOt=0;SlNo=1;NoofShift=1;AllowAmt=0;Type=W;Remarks=r;PunchType=M;BOutTime=13:00;" &
            "LateArrival=00:02;EarlyDeparture=00:00;SftID=2;GraceTime=00:10;ActendTime=17:30|" &
            "LeaveUpdate:PayPeriodId=3;AttDate=2026-01-06;CompanyId=1;OpType=Commit;Cond=EmpId = 12")).Value)
        Sent("HPayDailyAttnSave @InTime=09:02")
        ' Takes the whole journal of the leave procedure. Only its last two calls belong to this
        ' save.
        Dim leave = Site.CallsOf("HPayLeaveRollBackCommit")
        ' The final two calls must be RollBack and then Commit, in that order. This shows that the
        ' rollback runs before the attendance row and the commit after it. Skip with Count - 2
        ' keeps everything if fewer than two calls exist, so the comparison then fails on length.
        Assert.Equal({"RollBack", "Commit"}, leave.Skip(leave.Count - 2).Select(Function(c) c("@OpType")))
        ' The delete posts the rollback table and an attendance row with only EmpId and AttDate.
        ' There is no commit table, so its last leave call is the RollBack checked below.
        Assert.Equal("", [Call]("PayDailyAttnDelete", D("XmlDoc", rollBack & "|Attendance:EmpId=12;AttDate=2026-01-06")).Value)
        Sent("HPayDlyAttnDelete @AttDate=2026-01-06")
        Sent("HPayLeaveRollBackCommit @OpType=RollBack")
    End Sub

    <Fact>
    Public Sub PayEmployee_is_saved_with_photo_and_details_then_retrieved()
        ' Arbitrary bytes for the photo. The test only needs them to round-trip unchanged.
        Dim photo As Byte() = {&HFF, &HD8, &HFF, &HE0, 1, 2, 3}
        ' The photo travels as Base64 text in its own argument next to the document. The answer is
        ' the employee number that the save assigned.
        Dim empId = [Call]("SPayEmployeeSaveOrEdit", D("xmlDoc", Employee), Site.Arg("Photo", Convert.ToBase64String(photo))).Value
        ' CLng throws on a non-numeric answer, so an error text surfaces here. A posted EmpId of 0
        ' must come back as a positive number.
        Assert.True(CLng(empId) > 0)
        Sent("APayEmployeeSaveorEdit @EmpName=Lakshmi R")
        ' The procedure receives the photo as bytes. The journal shows them as hex text:
        ' BitConverter gives pairs joined by "-", which Replace strips, so the seven bytes become
        ' fourteen hex digits.
        Sent("APayEmployeeSaveorEdit @EPhoto=" & BitConverter.ToString(photo).Replace("-", ""))
        ' The family, leave and pay detail procedures each carry the new number, not the 0 that
        ' the header posted.
        Sent("APayEmpFamilyDtlSaveorEdit @EmpId=" & empId)
        Sent("APayEmpLeaveDtlSaveorEdit @EmpId=" & empId)
        Sent("APayEmpPayDtlSaveOrEdit @EmpId=" & empId)
        Sent("HPayEmpAllowDtlSaveOrEdit @Amount=300")
        ' The allowance row posted its own EmpId=0, yet it must also carry the assigned number.
        Sent("HPayEmpAllowDtlSaveOrEdit @EmpId=" & empId)
        ' Retrieves by the assigned number. The answer must hold exactly one EmpId element equal
        ' to it.
        Dim found = [Call]("SPayEmployeeRetriveorDelete", Args({"lngEmpID", empId, "OPType", "Retrieve", "OprGoV", "N"}))
        Assert.Equal(empId, found.Descendants("EmpId").Single().Value)
        Sent("APayEmployeeRetriveorDelete @OpType=Retrieve")
    End Sub

    <Fact>
    Public Sub PayEmployee_edit_keeps_the_employee_number()
        ' An edit of employee 4711 answers the posted number itself, with no new one assigned.
        Assert.Equal("4711", [Call]("SPayEmployeeSaveOrEdit", D("xmlDoc", Employee.Replace("EmpId=0;OpType=New", "EmpId=4711;OpType=Edit"))).Value)
        ' Both the header and the pay detail procedures receive 4711.
        Sent("APayEmployeeSaveorEdit @EmpId=4711")
        Sent("APayEmpPayDtlSaveOrEdit @EmpId=4711")
    End Sub

    <Fact>
    Public Sub SH_PayEmployeePhotoRetrive_returns_the_photo_row_as_a_DataSet()
        ' The answer is a data set with a single EmpId element. The argument lngEmpId reaches the
        ' image procedure as @EmpId.
        Dim result = [Call]("SH_PayEmployeePhotoRetrive", Site.Arg("lngEmpId", 4712))
        Assert.Equal("4712", result.Descendants("EmpId").Single().Value)
        Sent("SH_PayEmpImageRet @EmpId=4712")
    End Sub

    <Fact>
    Public Sub MonthlyAttendance_is_saved_with_leave_days_then_retrieved()
        ' Counts earlier update calls, so that only the calls made by this save are compared
        ' below.
        Dim updates = Site.CallsOf("APayupdate").Count
        Assert.Equal("", [Call]("SPayEmpMonthlyAttdSaveOrEdit", D("xmldoc", "PayMonthlyattn:PayPeriodId=3;CompanyId=1;EmpId=12;WorkDays=26;LOP=1;Sunday=4;" &
            "ActPayDays=25;TotLeave=1;OTHours=4;SOTHrs=0;OTHours1=0;LateArrival=0;EarlyDeparture=0;LayOff=0;LayOffLop=0;LatededAmt=0;OpType=New|" &
            "PayEmpPayDtl:PayPeriodId=3;EmpId=12;LeaveId=2;LeaveTaken=1.5;SlNo=1")).Value)
        ' The header goes to the monthly attendance procedure with its posted pay days.
        Sent("APayMonthlyattnSaveOrEdit @ActPayDays=25")
        ' The detail row's LeaveTaken column reaches the leave procedure as @LeaveDays. The value
        ' 1.5 shows that fractional days pass as text.
        Sent("APayLeaveDtlSaveOrEdit @LeaveDays=1.5")
        ' The save must add exactly two update calls, the first with @Type "0" and the second with
        ' "1".
        Assert.Equal({"0", "1"}, Site.CallsOf("APayupdate").Skip(updates).Select(Function(c) c("@Type")))
        ' The retrieval passes the period and the condition. The answer echoes the condition in a
        ' single Cond element.
        Dim found = [Call]("SPayEmpMonthlyAttdRetrieveorDelete", Args({"lngPayPeriodId", "3", "Cond", "EmpId = 12"}))
        Assert.Equal("EmpId = 12", found.Descendants("Cond").Single().Value)
        Sent("APayMonthlyattnRetrieve @PayPeriodId=3")
    End Sub

    <Fact>
    Public Sub Leave_master_and_leave_application_are_saved()
        ' The leave master is saved through its own procedure, with its description checked next.
        Assert.Equal("", [Call]("PayLeaveMstSave", D("XmlDoc", "tblLeave:OpType=New;LeaveCode=CL;LeaveId=0;Desc=Casual leave;LNDays=12")).Value)
        Sent("HPayLeaveMstSave @Desc=Casual leave")
        ' The leave application posts three tables, and each is checked against its own procedure
        ' below: the application, the leave taken, and the leave allowed.
        Assert.Equal("", [Call]("PayLeaveSave", D("XmlDoc", "tblApp:OpType=New;AppId=0;AppDt=2026-01-08;EmpId=12;Reason=family function;ChargeTo=CL;" &
            "FromDay=2026-01-12;EndDay=2026-01-13;TotalDays=2;ForwardedBy=HOD;RemOnSan=ok;SanctionBy=HR;SrManager=GM;Status=A|" &
            "LeaveDetails:OpType=New;EmpId=12;AppId=0;LeaveId=2;LeaveTaken=2|LeaveAppDtl:OpType=New;AppId=0;EmpId=12;LeaveId=2;LeaveAllowed=12")).Value)
        Sent("HPayLeaveAppSave @Reason=family function")
        Sent("HPayLeaveUpdate @LeaveTaken=2")
        Sent("HPayLeaveAppDtlSave @LeaveAllowed=12")
    End Sub

    <Fact>
    Public Sub Report_columns_are_saved_then_retrieved()
        ' Optype=save asks for a column to be saved. DecDigits reaches the procedure as @Digit.
        Assert.Equal("", [Call]("ReportDetails", D("xmldoc", "tblCol:Optype=save;ReportId=4;ColumnName=Basic;ColumnCaption=Basic pay;ColWidth=900;" &
            "Alignment=1;PageTotal=Y;GrantTotal=Y;SlNo=1;Selected=Y;CBold=N;SRows=1;SCol=1;DecDigits=2")).Value)
        Sent("ReportDetailSave @ColumnCaption=Basic pay")
        Sent("ReportDetailSave @Digit=2")
        ' The retrieval takes the report id as a plain argument. The answer must echo it in a
        ' single ReportId element.
        Dim found = [Call]("ReportDetailsRet", Site.Arg("ReportId", 4))
        Assert.Equal("4", found.Descendants("ReportId").Single().Value)
        Sent("HReportDetailsRet @ReportId=4")
    End Sub

    <Fact>
    Public Sub PaySlipDesign_replaces_the_report_columns_then_saves_its_layout()
        ' A template for one column row. String.Format fills {0} with the same name for both
        ' ColumnName and ColumnCaption.
        Dim column = "tblCol:ReportId=7;ColumnName={0};ColumnCaption={0};ColWidth=900;Alignment=1;PageTotal=Y;GrandTotal=Y;SlNo=1;Selected=Y;SRows=1;scol=1;CBold=N;DecDigits=2"
        ' Counts earlier design calls, so that the comparison covers only this call.
        Dim before = Site.CallsOf("RPaySlipDesign").Count
        ' Two documents in one call: DtlXml carries the two column rows, and MstXML carries the
        ' layout.
        Assert.Equal("", [Call]("PaySlipDesign", D("DtlXml", String.Format(column, "Basic") & "|" & String.Format(column, "HRA")),
            D("MstXML", "tblMst:ReportId=7;LineType=S;TopLine=1;CenterLine=1;BottomLine=1;PerPage=2;Text1=Unit One;Text2=Pay slip;Text3=Jan")).Value)
        Dim calls = Site.CallsOf("RPaySlipDesign").Skip(before).ToList()
        ' Exactly three calls, in order. A delete carrying the first row's column comes first,
        ' then one save per posted row. The delete is how the report's earlier columns get
        ' replaced.
        Assert.Equal({"delete Basic", "save Basic", "save HRA"}, calls.Select(Function(c) c("@optype") & " " & c("@ColumnName")))
        ' The layout row goes to a separate procedure after the columns.
        Sent("RPaySlipDesignMst @Text1=Unit One")
    End Sub

    <Fact>
    Public Sub Settlement_is_saved_with_pay_and_loan_rows_then_retrieved()
        ' Counts earlier loan calls, so that exactly one new loan call can be required.
        Dim loans = Site.CallsOf("kSetLoanDtl").Count
        ' The header is followed by two pay detail rows and one loan row. Bare-looking totals such
        ' as TotEarn=1 are posted explicitly.
        Assert.Equal("", [Call]("kSetSave", D("xmlDoc", "tblSethdr:PayPeriodID=3;EmpID=12;DOJ=2019-06-01;DOL=2026-01-31;ServicePeriodyr=6;" &
            "ServicePeriodmonth=8;ServicePeriodDay=0;Reason=resigned;Settlemonth=1;PresentDays=22;ElDays=9;ElEncashment=4500;BonusPer=8.33;" &
            "BonusAmt=7000;GratFlag=Y;gratAmt=52000;Reimbursement=0;Othrs=0;OtAmt=0;ATtBonus=0;Arrear=0;TotEarn=1;TotDed=1;TotalAmt=1;NetAmt=1;" &
            "AdvAmt=0;bonusFromId=1;bonustoID=12;LastWd=2026-01-31;OpType=New|tblSetDtl:empId=12;PayId=1;Amt=15000;SLNO=1;Type=E;OpType=New|" &
            "tblSetDtl:empId=12;PayId=2;Amt=3000;SLNO=2;Type=E;OpType=New|tblSetLoanDtl:empId=12;PayId=77;Amt=6000;SLNO=1;OpType=New")).Value)
        Sent("kSethdrsave @Reason=resigned")
        ' The last detail call carries the second row's 3000, so the detail rows are sent in
        ' posted order.
        Sent("kSetDtlSAVE @Amt=3000")
        ' The one loan row yields exactly one loan call.
        Assert.Equal(loans + 1, Site.CallsOf("kSetLoanDtl").Count)
        ' The loan row's PayId column arrives as @LoanId, and its Amt column as @LoanAmt.
        Sent("kSetLoanDtl @LoanId=77")
        Sent("kSetLoanDtl @LoanAmt=6000")
        ' SetRet reads in a transaction that it never commits, so the journal row of KSetRet is rolled back
        ' when it closes; the row that the procedure answered with carries the employee sent.
        Dim found = [Call]("SetRet", Site.Arg("lngEmpID", 12))
        ' The answer row must carry the employee sent, in exactly one EmpId element.
        Assert.Equal("12", found.Descendants("EmpId").Single().Value)
    End Sub

    <Fact>
    Public Sub CheckForDeletion_tells_whether_a_leave_or_company_is_still_in_use()
        ' Asks whether the given id is still used by rows of the named table kind. The answer is
        ' the text "true" or "false".
        Dim check = Function(code As String, id As Integer) [Call]("CheckForDeletion", Site.Arg("TableCode", code), Site.Arg("FieldId", id)).Value
        ' These ids occur nowhere else in this class, so before the save below nothing refers to
        ' them.
        Assert.Equal({"false", "false"}, {check("Leave", 9201), check("Company", 9301)})
        ' Saves an employee whose company is 9301 and whose leave detail row uses leave 9201.
        ' After that, both ids are in use.
        [Call]("SPayEmployeeSaveOrEdit", D("xmlDoc", Employee.Replace("CompanyId=9;", "CompanyId=9301;").Replace("LeaveId=2;", "LeaveId=9201;")))
        ' Leave 9202 stays unused, which shows the check matches the exact id and not just any
        ' leave row.
        Assert.Equal({"true", "true", "false"}, {check("Leave", 9201), check("Company", 9301), check("Leave", 9202)})
        Assert.Equal("true", check("Grade", 9201)) ' a table code it doesn't know: the check can't run, so it answers in use
    End Sub

    <Fact>
    Public Sub ExecuteQuery_runs_the_sql_text_and_returns_its_rows()
        ' One batch creates a table, inserts a row and selects from it. Only the select produces
        ' the returned rows.
        Dim result = [Call]("ExecuteQuery", Site.Arg("StrQry", "CREATE TABLE PayProbe (EmpId INT, EmpName VARCHAR(30)); INSERT INTO PayProbe VALUES (12, 'Lakshmi'); SELECT EmpName FROM PayProbe"))
        ' The answer holds exactly one EmpName element, coming from the select.
        Assert.Equal("Lakshmi", result.Descendants("EmpName").Single().Value)
        ' Reading the table directly afterwards shows that the batch's create and insert remained
        ' in the database.
        Assert.Equal(12L, CLng(Site.Query("SELECT EmpId FROM PayProbe").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' Namespace declarations for the parameter's Value element. They let xsi:type mark the posted
    ''' value as an XML Schema string or int, so that it is deserialized as that type.
    ''' </summary>
    Private Const Xsi = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"""

    <Fact>
    Public Sub FillDatasetFromQuery_runs_the_query_without_parameters_and_faults_on_answering_one()
        ' With no parameters, the query's single column comes back as one element named after its
        ' alias.
        Assert.Equal("5", [Call]("FillDatasetFromQuery", Site.Arg("Query", "SELECT 5 AS Five")).Descendants("Five").Single().Value)
        ' One SqlParameter: the query runs with it, but the host can't write the ByRef array back (its SqlValue is an SqlString).
        Dim fault = Assert.Throws(Of InvalidOperationException)(Sub() [Call]("FillDatasetFromQuery",
            Site.Arg("Query", "CREATE TABLE PayParamProbe (Name TEXT); INSERT INTO PayParamProbe VALUES (@Name)"),
            ("Parameters", $"<SqlParameter><ParameterName>@Name</ParameterName><Value {Xsi} xsi:type=""xsd:string"">Ravi</Value></SqlParameter>")))
        ' The fault's message names the SqlString type.
        Assert.Contains("SqlString", fault.Message)
        ' The inserted row is still readable, so the insert ran and was kept even though the call
        ' faulted.
        Assert.Equal("Ravi", Site.Query("SELECT Name FROM PayParamProbe").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FillDatasetFromProcedure_runs_the_procedure_without_parameters_and_faults_on_answering_one()
        ' Counts earlier calls, so that the empty-parameters run can be seen to reach the
        ' procedure exactly once.
        Dim calls = Site.CallsOf("HRptPayList").Count
        ' An empty Parameters value still runs the procedure. The answer contains no Table
        ' element.
        Assert.Empty([Call]("FillDatasetFromProcedure", Site.Arg("ProcedureName", "HRptPayList"), ("Parameters", "")).Descendants("Table"))
        Assert.Equal(calls + 1, Site.CallsOf("HRptPayList").Count)
        Dim fault = Assert.Throws(Of InvalidOperationException)(Sub() [Call]("FillDatasetFromProcedure", Site.Arg("ProcedureName", "HRptPayList"),
            ("Parameters", $"<SqlParameter><ParameterName>@EmpCode</ParameterName><Value {Xsi} xsi:type=""xsd:string"">E042</Value></SqlParameter>")))
        ' As with queries, a single posted parameter faults on the way back, naming SqlString.
        Assert.Contains("SqlString", fault.Message)
        ' The journal shows the procedure received @EmpCode, so it ran before the fault.
        Sent("HRptPayList @EmpCode=E042")
    End Sub

    <Fact>
    Public Sub ExecuteProcedure_runs_the_procedure_but_cannot_answer_over_SOAP()
        ' The parameter is an Int32 and marked InputOutput. Its value 0 is typed as an XML Schema
        ' int.
        Dim fault = Assert.Throws(Of InvalidOperationException)(Sub() [Call]("ExecuteProcedure", Site.Arg("ProcedureName", "HPayNextNo"),
            ("Parameters", $"<SqlParameter><DbType>Int32</DbType><Direction>InputOutput</Direction><ParameterName>@DocNo</ParameterName><Value {Xsi} xsi:type=""xsd:int"">0</Value></SqlParameter>")))
        ' The fault names SqlInt32, the type of the parameter, as it could not be written back.
        Assert.Contains("SqlInt32", fault.Message)
        ' The procedure still ran and received the posted 0.
        Sent("HPayNextNo @DocNo=0")
        ' An empty procedure name does not fault. The answer is a text starting with "Error: ".
        Assert.StartsWith("Error: ", [Call]("ExecuteProcedure", Site.Arg("ProcedureName", ""), ("Parameters", "")).Value)
    End Sub

    <Fact>
    Public Sub Saves_without_their_header_table_answer_an_error_text_and_save_nothing()
        ' Counts the header procedures' calls before the two saves.
        Dim headers = Site.CallsOf("APayAARsParameterMst").Count, employees = Site.CallsOf("APayEmployeeSaveorEdit").Count
        ' Each document holds only detail rows and no header table. Each answer must be some
        ' non-empty text.
        Assert.NotEqual("", [Call]("AARSParamSaveOrEdit", D("xmlDoc", "PayAArsParameterDtl:ST=09:00;ET=09:10;CutTimes=0;Type=L;OAType=A;Slno=1;OpType=New")).Value)
        Assert.NotEqual("", [Call]("SPayEmployeeSaveOrEdit", D("xmlDoc", "PayEmpLeaveDtl:LeaveId=2;LeaveAllowed=12;OpType=New")).Value)
        ' Neither header procedure gained a call, so the header-less saves wrote no header.
        Assert.Equal({headers, employees}, {Site.CallsOf("APayAARsParameterMst").Count, Site.CallsOf("APayEmployeeSaveorEdit").Count})
    End Sub

    <Fact>
    Public Sub Sql_text_that_the_database_rejects_comes_back_as_its_error()
        ' Counts earlier calls of the monthly attendance procedure.
        Dim saves = Site.CallsOf("APayMonthlyattnSaveOrEdit").Count
        ' The RollBackQuery table carries SQL text, which runs before the attendance header. It
        ' names a table that does not exist. The header's bare columns each get "1".
        Dim text = [Call]("SPayEmpMonthlyAttdSaveOrEdit", D("xmldoc", "RollBackQuery:Sql=DELETE FROM PayNoSuchAttn|PayMonthlyattn:PayPeriodId=3;CompanyId=1;" &
            "EmpId=12;WorkDays=26;LOP;Sunday;ActPayDays;TotLeave;OTHours;SOTHrs;OTHours1;LateArrival;EarlyDeparture;LayOff;LayOffLop;LatededAmt;OpType=New")).Value
        ' The save answers the exception as text, which includes both its type name and the
        ' missing table's name.
        Assert.Contains("SqlException", text)
        Assert.Contains("PayNoSuchAttn", text)
        ' No attendance call was added, so the failed statement stopped the save before its header
        ' procedure.
        Assert.Equal(saves, Site.CallsOf("APayMonthlyattnSaveOrEdit").Count)
        ' Errors surface in three forms. FillDatasetFromQuery answers a single Message element
        ' naming the missing table.
        Assert.Contains("PayNoSuchRpt", [Call]("FillDatasetFromQuery", Site.Arg("Query", "SELECT * FROM PayNoSuchRpt")).Descendants("Message").Single().Value)
        ' ExecuteQuery instead faults, and the fault's message names the missing table.
        Dim fault = Assert.Throws(Of InvalidOperationException)(Sub() [Call]("ExecuteQuery", Site.Arg("StrQry", "SELECT * FROM PayNoSuchQry")))
        Assert.Contains("PayNoSuchQry", fault.Message)
    End Sub

    <Fact>
    Public Sub A_tax_year_posted_without_rows_or_to_delete_saves_no_slabs()
        ' Counts the tax header and slab procedure calls before the two posts.
        Dim headers = Site.CallsOf("kTAXhdrsave").Count, slabs = Site.CallsOf("kTAXSAVE").Count
        ' A document with no rows answers "0" and calls the header procedure no time.
        Assert.Equal("0", [Call]("kTAXSave", Site.Doc("xmlDoc")).Value)
        Assert.Equal(headers, Site.CallsOf("kTAXhdrsave").Count)
        ' The header posts id 31 with OpType=Delete, and the answer is the posted 31. The slab row
        ' also turns into Delete through the same Replace.
        Assert.Equal("31", [Call]("kTAXSave", D("xmlDoc", TaxYear.Replace("TaxYrId=0;", "TaxYrId=31;").Replace("FYear=2025-26;OpType=New|tblTaxSetting", "FYear=2025-26;OpType=Delete|tblTaxSetting"))).Value)
        ' The header procedure receives the Delete operation.
        Sent("kTAXhdrsave @OpType=Delete")
        ' No slab call was added, so a Delete saves no slabs.
        Assert.Equal(slabs, Site.CallsOf("kTAXSAVE").Count)
    End Sub
End Class
