' The approval pages, opened by URL as the link in a mail opens them.
<Collection("site")>
Public Class ApprovalPagesTests
    ''' <summary>Opens a page with a session cookie, following its redirect; gives the last URL and its text.</summary>
    Private Shared Function Open(page As String, transactionId As String, userId As Integer, userDate As String) As (Url As String, Text As String)
        ' Passing Nothing for userDate leaves the UserDate parameter out of the URL, which is how
        ' a link without the user's date is opened.
        Dim request = CType(WebRequest.Create(Site.Url & page & "?TrasactionId=" & transactionId & "&UserId=" & userId & If(userDate Is Nothing, "", "&UserDate=" & userDate)), HttpWebRequest)
        ' A cookie container lets the session cookie set by the first response be sent again on
        ' the redirect that HttpWebRequest follows by itself.
        request.CookieContainer = New CookieContainer()
        request.Timeout = 300000
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            ' ResponseUri is the address after any redirect, so AbsolutePath shows which page the
            ' request ended on, without its query string.
            Return (response.ResponseUri.AbsolutePath, reader.ReadToEnd())
        End Using
    End Function

    <Fact>
    Public Sub PreCosting_approves_and_copies_the_costing_into_a_factory_costing()
        ' A pre-costing with CostSno 77 and one row in each detail table. Approval should copy the
        ' header and each detail row into the factory-costing tables.
        Site.Query("INSERT INTO tblPreCostHdr (CostNo, CostSno, Style, Qty, BuyerId) VALUES (501, 77, 'ST-501', 1200, 4)")
        Site.Query("INSERT INTO tblPreCostFabricDtl (CostNo, FabId, Cons, Slno) VALUES (501, 31, 1.5, 1)")
        Site.Query("INSERT INTO tblPreCostTrimDtl (CostNo, TrimId, Cons, Slno) VALUES (501, 32, 2, 1)")
        Site.Query("INSERT INTO tblPreCostProcessDtl (CostNo, Process, ProdProcessId, Slno) VALUES (501, 'Wash', 33, 1)")
        Site.Query("INSERT INTO tblPreCostBreakDownDtl (CostNo, CostBreakDown, Group1, Slno) VALUES (501, 'CM', 5, 1)")

        Dim page = Open("ApprovalHandlerPreCosting.aspx", "501", 9, "2026-12-15")

        Dim pre = Site.Query("SELECT AppFlag, App_UserId, AppDt FROM tblPreCostHdr WHERE CostNo = 501").Rows(0)
        Assert.Equal({"Y", "9", "2026-12-15"}, {CStr(pre(0)), CStr(pre(1)), CStr(pre(2))})
        ' The factory header is found by Ref_CostNo 77, the pre-costing's CostSno, not its CostNo
        ' 501. Its own CostNo is assigned by the page, so it is read back here.
        Dim factory = Site.Query("SELECT CostNo, Ref_CostNo, Style, Qty, BuyerId, Approved FROM tblFactoryCostHdr WHERE Ref_CostNo = 77").Rows(0)
        ' Column 0, the new CostNo, is left out because its value is not known in advance. A
        ' copied costing starts unapproved with 'N'.
        Assert.Equal({"77", "ST-501", "1200", "4", "N"}, {CStr(factory(1)), CStr(factory(2)), CStr(factory(3)), CStr(factory(4)), CStr(factory(5))})
        Dim costNo = CLng(factory(0))
        ' The detail rows are looked up under the new factory CostNo, passed as parameter @p0.
        ' This proves each row was copied with the new key.
        Assert.Equal(31L, CLng(Site.Query("SELECT FabId FROM tblFactoryCostFabricDtl WHERE CostNo = @p0", costNo).Rows(0)(0)))
        Assert.Equal(32L, CLng(Site.Query("SELECT TrimId FROM tblFactoryCostTrimDtl WHERE CostNo = @p0", costNo).Rows(0)(0)))
        Assert.Equal(33L, CLng(Site.Query("SELECT ProdProcessId FROM tblFactoryCostProcessDtl WHERE CostNo = @p0", costNo).Rows(0)(0)))
        Assert.Equal("CM", CStr(Site.Query("SELECT CostBreakDown FROM tblFactoryCostBreakDownDtl WHERE CostNo = @p0", costNo).Rows(0)(0)))
        Assert.Equal("/MailMessage.aspx", page.Url)
        Assert.Contains("Pre costing Approved Successfully", page.Text)
    End Sub

    <Fact>
    Public Sub FactoryCosting_approves_the_factory_costing()
        Site.Query("INSERT INTO tblFactoryCostHdr (CostNo, Approved) VALUES (601, 'N')")

        Dim page = Open("ApprovalHandlerFactoryCosting.aspx", "601", 12, "2026-12-14")

        Dim row = Site.Query("SELECT Approved, App_UserId, AppDt FROM tblFactoryCostHdr WHERE CostNo = 601").Rows(0)
        Assert.Equal({"Y", "12", "2026-12-14"}, {CStr(row(0)), CStr(row(1)), CStr(row(2))})
        Assert.Equal("/MailMessage.aspx", page.Url)
        Assert.Contains("Factroy costing Approved Successfully", page.Text)
        ' a link without the user's date approves too
        Site.Query("INSERT INTO tblFactoryCostHdr (CostNo, Approved) VALUES (603, 'N')")
        Assert.Equal("/MailMessage.aspx", Open("ApprovalHandlerFactoryCosting.aspx", "603", 12, Nothing).Url)
        Assert.Equal("Y", CStr(Site.Query("SELECT Approved FROM tblFactoryCostHdr WHERE CostNo = 603").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApprovalHandler_approves_and_carries_the_final_price_to_work_order_and_LC_request()
        Site.Query("INSERT INTO tblPreCostHdr (CostNo, CostSno) VALUES (801, 88)")
        Site.Query("INSERT INTO tblFactoryCostHdr (CostNo, Ref_CostNo, FinFactoryPrice, Approved) VALUES (701, 88, 12.345, 'N')")
        Site.Query("INSERT INTO tblOrderHdr (IpoNo, F_CostNo) VALUES (901, 801)")
        Site.Query("INSERT INTO tblOrderDtl (IpoNo, OrderId) VALUES (901, 1001)")
        Site.Query("INSERT INTO tblWoHdr (WoNo, IpoNo) VALUES (1101, 901)")
        Site.Query("INSERT INTO tblWoDtl (WoNo, Rate) VALUES (1101, 0)")
        Site.Query("INSERT INTO tblLCRequestDtl (OrderId, FactoryFOB) VALUES (1001, 0)")

        Dim page = Open("ApprovalHandler.aspx", "701", 5, "2026-12-13")

        Assert.Equal("Y", CStr(Site.Query("SELECT Approved FROM tblFactoryCostHdr WHERE CostNo = 701").Rows(0)(0)))
        ' The work order rate gets 12.35, which is 12.345 rounded to two places. The LC request
        ' keeps the unrounded 12.345.
        Assert.Equal(12.35, CDbl(Site.Query("SELECT Rate FROM tblWoDtl WHERE WoNo = 1101").Rows(0)(0)))
        Assert.Equal(12.345, CDbl(Site.Query("SELECT FactoryFOB FROM tblLCRequestDtl WHERE OrderId = 1001").Rows(0)(0)))
        Assert.Contains("Factroy costing Approved Successfully", page.Text)
    End Sub

    <Fact>
    Public Sub An_empty_transaction_id_updates_nothing_and_does_not_redirect()
        Site.Query("INSERT INTO tblFactoryCostHdr (CostNo, Approved) VALUES (602, 'N')")

        ' An empty id leaves the browser on the handler page itself instead of MailMessage.aspx,
        ' and row 602 stays unapproved.
        Dim page = Open("ApprovalHandlerFactoryCosting.aspx", "", 12, "2026-12-14")

        Assert.Equal("/ApprovalHandlerFactoryCosting.aspx", page.Url)
        Assert.Equal("N", CStr(Site.Query("SELECT Approved FROM tblFactoryCostHdr WHERE CostNo = 602").Rows(0)(0)))
    End Sub
End Class
