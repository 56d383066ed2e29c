Imports System.IO

' Other purchase, processes, DC in/out, bills, budgets, lots, jobs, machines and tax details (WovenService):
' each job called over SOAP as its users run it, checked on what came back and on what reached the stand-in.
<Collection("site")>
Public Class OtherStoresTests

    ''' <summary>A posted row: each column named in cols (space-separated) holds "1" unless pairs give it a value.</summary>
    Private Shared Function R(table As String, cols As String, ParamArray pairs As Object()) As XElement
        Dim e = Site.Row(table, pairs)
        For Each c In cols.Split(" "c)
            If e.Elements().All(Function(x) Not String.Equals(x.Name.LocalName, c, StringComparison.OrdinalIgnoreCase)) Then e.Add(New XElement(c, "1"))
        Next
        Return e
    End Function

    ''' <summary>Posts the rows as the method's XmlDocument argument (named docName) and returns the result's text.</summary>
    Private Shared Function Save(method As String, docName As String, ParamArray rows As XElement()) As String
        Return Site.Call("WovenService", method, Site.Doc(docName, rows)).Value
    End Function

    Private Shared Function Args(spec As String) As (String, String)()
        Return spec.Split(";"c).Where(Function(s) s <> "").Select(Function(s) Site.Arg(s.Split("="c)(0).TrimStart("~"c), s.Split("="c)(1))).ToArray()
    End Function

    ''' <summary>The values a spec sends that must reach the database ("~name=value" is sent but unused by the method).</summary>
    Private Shared Function Sent(spec As String) As IEnumerable(Of String)
        Return spec.Split(";"c).Where(Function(s) s <> "" AndAlso Not s.StartsWith("~")).Select(Function(s) s.Split("="c)(1))
    End Function

    ' ---- Retrieval jobs: each method hands its arguments to its procedure and returns the rows it answers.
    Public Shared Iterator Function Retrievals() As IEnumerable(Of Object())
        Yield {"GetAllTaxDet", "rTaxDetRet", ""}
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
        Yield {"PoTaxDetRet", "rPoTaxPoDtlRet", "lngPoNo=62"}
        Yield {"PoTaxProcessRet", "rPoTaxPoDtlRet", "lngPoNo=63"}
        Yield {"PrevRate", "kFabPrevRate", "lngfabID=64;Type=T64"}
        Yield {"PrintDcIn", "SDcInPrint", "DcOutNo=65;CompanyID=650;VendorId=651"}
        Yield {"PrintDcOUt", "SDcOutPrint", "DcOutNo=66;CompanyID=660;VendorId=661"}
        Yield {"ProcRet", "kWOProcRet", "lngWONO=67;~strType=T67"}
        Yield {"ProcBillPassEdit", "kProcBillPassEdit", "lngBillNo=68;strType=T68"}
        Yield {"ProcBillPassNew", "kProcBillPassNew", "lngDcinNo=69;strType=T69"}
        Yield {"ProcessDescRetrieve", "BLoadProcessDesc", "strOrderId=74"}
        Yield {"ProcessUpdateClose", "KProcessUpdateClose", "lngOrderID=75;intType=750"}
        Yield {"PurUpd", "kPurchaseUpdate", "lngPONo=76"}
        Yield {"KRateRet", "kRateRet", "lngOrderID=77"}
        Yield {"RecUpd", "kReceiptUpdate", "lngRecNo=78"}
        Yield {"StockCheck", "KFabIssueStockCheck", "lngIssNo=79;lngWONo=790;OpType=O79"}
    End Function

    <Theory, MemberData(NameOf(Retrievals))>
    Public Sub Retrieval_sends_its_arguments_and_returns_the_rows_of_its_procedure(method As String, proc As String, spec As String)
        Dim before = Site.CallsOf(proc).Count
        Dim result = Site.Call("WovenService", method, Args(spec))
        Assert.Equal(before + 1, Site.CallsOf(proc).Count)
        Dim reached = Site.LastCall(proc).Values.ToList()
        Dim returned = result.Descendants().Where(Function(d) Not d.HasElements).Select(Function(d) d.Value).ToList()
        For Each v In Sent(spec)
            Assert.Contains(v, reached)
            Assert.Contains(v, returned)
        Next
        If proc = "rPoTaxPoDtlRet" Then Assert.Equal("T", Site.LastCall(proc)("@PoType"))
    End Sub

    ' ---- Deletion jobs: the balance update (flag 0) runs first where the method has one, then the delete.
    Public Shared Iterator Function Deletions() As IEnumerable(Of Object())
        Yield {"DelWoIns", "rWoInsDelete", "", "lngWoNo=90;~strType=78", "N"}
        Yield {"DeleteIssue", "kFabIssueDel", "kFabIssUpdate", "lngIssNo=91;lngWONo=910", ""}
        Yield {"DeleteQc", "kTrimQcDel", "kTrimQcUpdate", "lngQCNo=92;lngRecNo=920;~Type=0", ""}
        Yield {"DeleteQc", "kTrimQcDel", "kMultiTrimQcUpdate", "lngQCNo=93;lngRecNo=930;~Type=1", ""}
        Yield {"DeleteReceipt", "kTrimRecDel", "kTrimRecUpdate", "lngRecNo=94;lngPONo=940;~Type=0", ""}
        Yield {"DeleteReceipt", "kTrimRecDel", "kMultiTrimRecUpdate", "lngRecNo=95;lngPONo=950;~Type=1", ""}
        Yield {"DeleteReturn", "kFabReturnDel", "kFabRetUpdate", "lngRetNo=96;lngRecNo=960;~Type=0", ""}
        Yield {"DeleteReturn", "kFabReturnDel", "kMultiFabRetUpdate", "lngRetNo=97;lngRecNo=970;~Type=1", ""}
    End Function

    <Theory, MemberData(NameOf(Deletions))>
    Public Sub Deletion_updates_the_balances_and_deletes_the_document(method As String, proc As String, updateProc As String, spec As String, type As String)
        Dim result = Site.Call("WovenService", method, Args(spec))
        Assert.Equal("", result.Value)
        Dim reached = Site.LastCall(proc).Values.Concat(Site.LastCall(updateProc).Values).ToList()
        For Each v In Sent(spec)
            Assert.Contains(v, reached)
        Next
        If updateProc <> "" Then Assert.Equal("0", Site.LastCall(updateProc)("@IntType"))
        If type <> "" Then Assert.Equal(type, Site.LastCall(proc)("@Type")) ' a char goes over SOAP as its code: 78 is "N"
    End Sub

    <Fact>
    Public Sub rPurProcessLoad_loads_the_processes_of_a_garment_type()
        Dim result = Site.Call("WovenService", "rPurProcessLoad", Site.Arg("GarmentType", AscW("K"c)))
        Assert.Equal("K", Site.LastCall("rPurProcessLoad")("@GarmentType"))
        Assert.Equal("K", result.Descendants("GarmentType").Single().Value)
    End Sub
End Class
