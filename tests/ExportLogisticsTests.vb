' Export documents and logistics (area export-logistics): each job over SOAP, as its users run it.
' A call is written as its arguments, "|" between them:
'   "name"                      a number of its own,
'   "name=value"                that value,
'   "name: tblX(ColA ColB=v) tblY(...)"  a posted document, one row per tblX(...); a column without a value gets
'                               "New" for an OpType, a date of its own for a ...Dt/...Date, else a number of its own.
' and its checks as "proc @Param[=Source]" (comma between them): the last call of proc carried, as @Param, what the
' test sent for Source (an argument or column, by default the parameter's name), for # what the method returned,
' for 'x' the text x.
<Collection("site")>
Public Class ExportLogisticsTests
    ''' <summary>
    ''' Shared by every test in the class and only ever increased, so each generated value is
    ''' distinct within a run; the failure and rule tests rely on this to tell their own calls from
    ''' those of earlier tests.
    ''' </summary>
    Private Shared counter As Integer = 100

    ''' <summary>What one call sent (by argument and column name; the last row wins) and what came back.</summary>
    Public Class Sent
        ''' <summary>
        ''' Case-insensitive, so a check naming Custno or NcPCk finds the columns sent as CustNo and
        ''' NcPck; a name sent again, in a later row, table or argument, overwrites the earlier
        ''' value.
        ''' </summary>
        Public ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set by Post to the reply of the web method.
        ''' </summary>
        Public Result As XElement
        Public ReadOnly Property Text As String
            Get
                ' XElement.Value joins the text of all descendants, so a reply holding one number
                ' reads as that number and an empty reply as an empty string.
                Return Result.Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The OpType and date branches still use up a number, because counter moves first. Example:
    ''' with counter at 100, a column SBdt gets 2026-04-12 (101 days after 1 January), and the next
    ''' plain column gets 102.
    ''' </summary>
    Private Shared Function NextValue(name As String) As String
        counter += 1
        ' Tested before the date pattern, so any name ending in optype, in any case, gets New.
        If Regex.IsMatch(name, "optype$", RegexOptions.IgnoreCase) Then Return "New"
        If Regex.IsMatch(name, "(dt|date)$", RegexOptions.IgnoreCase) Then Return New DateTime(2026, 1, 1).AddDays(counter).ToString("yyyy-MM-dd")
        Return counter.ToString()
    End Function

    ''' <summary>Calls a web method with the arguments described (see the top of the file).</summary>
    Public Shared Function Post(service As String, method As String, args As String) As Sent
        ' Every value generated or given is recorded here, so tests can compare what a procedure
        ' received with what they posted.
        Dim sent As New Sent()
        Dim list As New List(Of (String, String))
        ' Arguments are split on |, trimmed, and empty pieces dropped, so a trailing or doubled
        ' separator is harmless; no value can contain | itself.
        For Each arg In args.Split("|"c).Select(Function(a) a.Trim()).Where(Function(a) a <> "")
            Dim colon = arg.IndexOf(":"c)
            ' Any colon after the first character makes the whole argument a posted document, with
            ' the text before it, such as xmlDoc, as the document's name.
            If colon > 0 Then
                Dim rows As New List(Of XElement)
                ' Each tblX(...) group becomes one row; the column list ends at the first ), so
                ' values cannot contain ) or spaces. Nothing after the colon yields a document
                ' with no rows.
                For Each m As Match In Regex.Matches(arg.Substring(colon + 1), "(\w+)\(([^)]*)\)")
                    Dim pairs As New List(Of Object)
                    ' Columns are separated by spaces; repeated spaces are skipped.
                    For Each col In m.Groups(2).Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        ' Split at the first =, so a value may itself contain =; a bare column
                        ' gets a generated value.
                        Dim eq = col.IndexOf("="c)
                        Dim name = If(eq < 0, col, col.Substring(0, eq))
                        Dim value = If(eq < 0, NextValue(name), col.Substring(eq + 1))
                        pairs.Add(name) : pairs.Add(value)
                        ' Keyed by column name only, not by table, so the same column in two rows
                        ' keeps the last row's value.
                        sent.Values(name) = value
                    Next
                    rows.Add(Site.Row(m.Groups(1).Value, pairs.ToArray()))
                Next
                list.Add(Site.Doc(arg.Substring(0, colon).Trim(), rows.ToArray()))
            Else
                ' Same first-= split as for columns: StrCond=InvId=7 sends the argument StrCond
                ' with the value InvId=7.
                Dim eq = arg.IndexOf("="c)
                Dim name = If(eq < 0, arg, arg.Substring(0, eq))
                Dim value = If(eq < 0, NextValue(name), arg.Substring(eq + 1))
                sent.Values(name) = value
                ' Arguments reach the call in the order they were written.
                list.Add(Site.Arg(name, value))
            End If
        Next
        sent.Result = Site.Call(service, method, list.ToArray())
        Return sent
    End Function

    ''' <summary>Runs one call and asserts on what came back and on what reached the database.</summary>
    Public Shared Function Job(service As String, method As String, args As String, checks As String) As Sent
        ' Posts first; every assertion below works on the reply and on the calls recorded during
        ' the post.
        Dim sent = Post(service, method, args)
        ' Resolves a check's expected value: no source means the parameter name without @ (so
        ' @Insur is compared with the Insur column sent), # means the reply text, 'x' means the
        ' literal x, and anything else is looked up in what was sent, which throws
        ' KeyNotFoundException if nothing by that name was sent.
        Dim expected = Function(source As String, param As String) As String
                           If source Is Nothing Then source = param.TrimStart("@"c)
                           If source = "#" Then Return sent.Text
                           If source.StartsWith("'") Then Return source.Trim("'"c)
                           Return sent.Values(source)
                       End Function
        ' Each comma-separated check must read proc @Param or proc @Param=Source; group 1 is the
        ' procedure, group 2 the parameter with its @, group 3 the optional source. Splitting on
        ' commas means no source may contain one.
        Dim parsed = checks.Split(","c).Select(Function(c) Regex.Match(c.Trim(), "^(\w+) (@\w+)(?:=(.+))?$")).ToList()
        ' What came back: a save gives its document's number (or nothing), never a message; a retrieval gives the
        ' rows of its procedure; any other call gives nothing.
        If args.Contains(":") Then
            ' Any colon in the arguments marks a save; its reply must be all digits or empty, so a
            ' returned error message fails here.
            Assert.Matches("^\d*$", sent.Text)
        ElseIf sent.Result.HasElements Then
            ' A reply with elements counts as a retrieval: the first check's expected value must
            ' appear among reply elements whose local name equals that check's parameter without
            ' @, compared case-sensitively. For kBCLret @BcLNO=lngBClno, the reply must hold a
            ' BcLNO element carrying the number sent as lngBClno.
            Dim first = parsed(0)
            Dim column = first.Groups(2).Value.TrimStart("@"c)
            Assert.Contains(expected(If(first.Groups(3).Success, first.Groups(3).Value, Nothing), first.Groups(2).Value),
                            sent.Result.Descendants().Where(Function(e) e.Name.LocalName = column).Select(Function(e) e.Value))
        Else
            ' A call with no document and a reply without elements must return nothing at all.
            Assert.Equal("", sent.Text)
        End If
        For Each c In parsed
            ' A malformed check fails here with the whole check string in the message.
            Assert.True(c.Success, "check: " & checks)
            ' Only the most recent call of each procedure is inspected, so expected values must
            ' match the last row or the last call made by the job.
            Dim call1 = Site.LastCall(c.Groups(1).Value)
            Dim param = c.Groups(2).Value
            ' Gives a readable failure when the parameter is absent, before the value is read by
            ' that key.
            Assert.True(call1.ContainsKey(param), c.Groups(1).Value & " was not called with " & param)
            Assert.Equal(expected(If(c.Groups(3).Success, c.Groups(3).Value, Nothing), param), call1(param))
        Next
        ' Returned so that multi-step tests can pass the reply (Text) or a sent value (Values) to
        ' the next job.
        Return sent
    End Function

    ''' <summary>
    ''' Packs one job into the object array that MemberData hands to the theory as its four
    ''' parameters.
    ''' </summary>
    Private Shared Function J(service As String, method As String, args As String, checks As String) As Object()
        Return {service, method, args, checks}
    End Function

    ' The jobs of one web method each.
    Public Shared ReadOnly Property SingleMethodJobs As IEnumerable(Of Object())
        Get
            ' Each J row becomes one theory case. Checks ending in =# tie a detail procedure to
            ' the number the save returned, as in kBLGRDtlSave @BCLNo=#; checks with =Source cover
            ' parameters named unlike their column, as in kLOCHdrSave @TransShip=TranShip;
            ' kOblSave posts two tblO rows, so its checks compare against the second row's values.
            Return {
                J("ExportServ", "kBCLSave", "xmlDoc: tblBCLHdr(BCLNO=0 BillNo EPCAC CurrAC PCFCAC NCDraft NCBL NCINV NcINs NcPck NCCO NCGSP NCWT NCBC EnCl FrwdRef ReimRef FirNo FirDt FiAmt OpType) tblBLGRDtl(Fob Freight Insur Comm Oth SLNO OpType) tblBLSHIPDtl(Vessel Mode HAWBNO BLDt SLNO OpType) tblBLBillDtl(GRno SbNo SBdt CustNo Amount SLNO OpType)",
                  "kBCLHdrSave @FrwdRef, kBCLHdrSave @NcPCk, kBLGRDtlSave @BCLNo=#, kBLGRDtlSave @Insur, kBankShipDtlSave @BcLNo=#, kBankShipDtlSave @HAWBNO, kBankBillDtlSave @Custno"),
                J("ExportServ", "kBLSave", "xmlDoc: tblBLHdr(BLNO=0 SBLNO CompanyID BuyerID LcId SBLDt SBNO MAWB MAWBDT HAWB HAWBDT Frieght Insur Mode OpType) tblBLINVDtl(InvId SLNO SBNO SBdt OpType) tblBLSHIPDtl(Vessel Mode ETALOC ETADT ETDLOC ETDDt SLNO OpType)",
                  "kBLHdrSave @MAWB, kBLInvDtlSave @BLNo=#, kBLInvDtlSave @InvID, kBLShipDtlSave @BLNo=#, kBLShipDtlSave @ETALOC"),
                J("ExportServ", "kBOESave", "xmlDoc: tblBHdr(BillNo=0 BuyerID LcID RefNO RefDt BillType SplIns AddCert BankID OpType TotAmount FrwdCargo) tblBDtl(BlNo InvID Curr ExRate Amount SLNO OpType)",
                  "kBOEhdrSave @RefNo, kBOEhdrSave @FrwdCargo, kBOEDTLSAVE @BillNo=#, kBOEDTLSAVE @InvID"),
                J("ExportServ", "kCdSave", "xmlDoc: tblCdDTL(InvID CDate AgentID truckLR TruckRecDt RoadLines Remarks OpType)", "kCdSAVE @TruckLR, kCdSAVE @RoadLines"),
                J("ExportServ", "BCLRet", "lngBClno", "kBCLret @BcLNO=lngBClno"),
                J("WovenService", "ComecialInvoiceRetrive", "lnginvoiceId", "commercialInvoiceRetrive @InvoiceId=lnginvoiceId"),
                J("WovenService", "CommercialDetailPrint", "lnginvoiceno", "CommercialDetailPrint @InvoiceId=lnginvoiceno"),
                J("WovenService", "CommercialHeaderPrint", "lnginvoiceno | BuyerGroupNeed=89", "CommercialHeaderPrint @InvoiceId=lnginvoiceno"),
                J("WovenService", "CommercialInvoiceSave", "xmlDoc: tblCommercialInvoiceHdr(InvoiceNo InvoiceDate BuyerId Factory_InvoiceNo LcId Place_of_Loading Final_Destination Payment_Mode Currc ExRate_USD ExRate_Euro ExRate_GBP Composition Desc_Of_Goods Country_of_Origin_Id Total_Ctn Vat_On_TotalInvoice_Percent Vat_On_TotalInvoice_Value Duty_On_TotalInvoice_Percent Duty_On_TotalInvoice_Value Discount_On_TotalInvoice_Percent Discount_On_TotalInvoice_Value Remarks Invoice_Value CreatedBy CreatedDate ModifiedBy ModifiedDate FactoryId Total_BuyerValue Payment AlreadyExist FactoryInvoiceDt Mode_of_Shipment By_Mode_Of_Shipment Companyid DueFrom OpType InvoiceId=0) tblInvoiceOrderDtl(Invoice_Detail_id LCRequestDetailID OrderId GoodsDescription CM_Cost Ship_Qty Buyer_Price Revised_Price Actual_Factory_Value Revised_Factory_Value Adjustment InvPrice InvValue BRevised_Price Revised_Buyer_Value FactoryFOB HSCode Category)",
                  "CommercialInvoiceHdrSave @Factory_InvoiceNo, CommercialInvoiceHdrSave @DueDateFrom=DueFrom, CommercialInvoiceDtlSave @InvoiceId=#, CommercialInvoiceDtlSave @HSCode"),
                J("ExportServ", "CourierRep", "lngCourierNo", "CourierPrint @CourierNo=lngCourierNo"),
                J("ExportServ", "kDBSave", "xmlDoc: tblDBDTL(InvID DBPerKg DBDt DBAmt BankID AgentID Celling DbType OpType Type)", "kDBSAVE @DBPERKG, kDBSAVE @Celling"),
                J("ExportServ", "kDBRSave", "xmlDoc: tblDBRHdr(Recid=0 BankId ChqNo ChqDt Chqamt RcdDt RecAmt AgentID OpType) tblDBRDtl(InvID RcdValue Remarks OpType)",
                  "kDBRhdrSave @ChqNo, kDBRDtlSave @RecID=#, kDBRDtlSave @RcdValue"),
                J("ExportServ", "DBRet", "lngInvID", "kDBEdit @InvID=lngInvID"),
                J("ExportServ", "DocRet", "lngDocID", "kDocRet @DocID=lngDocID"),
                J("WovenService", "bEndorsReqRpt", "lngDocId", "bDocReqRpt @DocId=lngDocId"),
                J("ExportServ", "kEPSave", "xmlDoc: tblEPDTL(EPid=0 InvID MatRecNo MatDt EpRecDt AgentId OpType)", "kEPSAVE @MatRecNo, kEPSAVE @EPId=EPid"),
                J("WovenService", "ForwarderBillEntrySave", "XmlDoc: tblForwarderBillHdr(FBNO FBDate CompanyID ForwarderID BillType Currency FBInvoiceNo FBInvoiceDate FactoryID BuyerID BillAmount DueDate TotalAmount CreatedBy CreatedDate ModifiedBy ModifiedDate TotalShipQty RatePerPcs ConvertRate TotalRate PaidBy EtdDate Optype FBID=0) tblForwarderBillDtl(InvoiceId OrderId OrderNo OrderDate OrderQty ShippedQty RatePerPcs Amount BuyerID)",
                  "USPTblForwarderBillHeaderSave @FBInvoiceNo, USPTblForwarderBillDetailSave @FBID=#, USPTblForwarderBillDetailSave @ShippedQty, USPTblForwarderBillDetailSave @Optype"),
                J("WovenService", "ForwarderBillPaymentSave", "XmlDoc: tblForwarderBillPaymentHdr(PaymentNO PaymentDate CompanyID ForwarderID Paymode Remarks TotalAmount Balance CreatedBy CreatedDate ModifiedBy ModifiedDate Optype PaymentID=0) tblForwarderBillPaymentDtl(FBID FBAmount AlreadyPaid PayNow Balance PaidOn Remarks)",
                  "USPTblForwarderBillPaymentHeaderSave @Paymode, USPTblForwarderBillPaymentDetailSave @PaymentID=#, USPTblForwarderBillPaymentDetailSave @PayNow"),
                J("WovenService", "InspectionSave", "xmlDoc: tblInspectionHdr(InspectionNo CompanyId ForwarderId InspectionDate InvoiceId Result Factory_InvoiceNo CreatedBy CreatedDate ModifiedBy ModifiedDate OpType BlDate InspectionId=0)",
                  "InspectionHeaderSave @Result, InspectionHeaderSave @InspectionId"),
                J("WovenService", "InspectionCertificatePrint", "LngICNo", "InspectionCertificatePrint @InspectionId=LngICNo"),
                J("WovenService", "InspectionCertificateOrderNoPrint", "LngICNo", "InspectionCertificateOrderNoPrint @InspectionId=LngICNo"),
                J("WovenService", "InspectionCertificateStyleNoPrint", "LngICNo", "InspectionCertificateStyleNoPrint @InspectionId=LngICNo"),
                J("WovenService", "InspectionCreationRetrive", "LngICId", "InspectionCreationRetrive @InspectionId=LngICId"),
                J("ExportServ", "InvRepRet", "lngInvID", "InvReport @InvID=lngInvID"),
                J("WovenService", "LCAmendRetrive", "lngLCNo", "LCAmentmentRetrive @LCID=lngLCNo"),
                J("WovenService", "LCAmendmentSave", "xmlDoc: tblLCAmendDtl(LCID LCAmendID LCAmendDate LCAmendValue Remarks Slno)", "LCAmendmentSave @LCAmendValue, LCAmendmentSave @Remarks"),
                J("ExportServ", "LCEdit", "LngLCNo | Type=E", "kLCEdit @LCID=LngLCNo, kLCEdit @Type"),
                J("ExportServ", "LCInvoiceRet", "lngLCID", "kLCInvoiceDet @LCID=lngLCID"),
                J("WovenService", "BLCNoRetrive", "lngLcEntryNo", "BLCNoRetrive @LCID=lngLcEntryNo"),
                J("WovenService", "LCRequestOrderPrint", "lngLcRequestNo", "LCRequestOrderPrint @LcRequestId=lngLcRequestNo"),
                J("WovenService", "BLCTransferSave", "xmlDoc: tblLog_LCTransferDtl(LCTransferDate CompanyId BuyerId LCTransferID ILCNo CreatedBy CreatedDate ModifiedBy ModifiedDate LCMasterId FactoryId LCTransferValue OpType)",
                  "BLCTransferSave @ILCNo, BLCTransferSave @LCTransferValue"),
                J("ExportServ", "kLICSave", "xmlDoc: tblLICDTL(LICid=0 LicNo LicDt LicVal LICHName LicAdd1 LICAdd2 LICAdd3 EoblVal EOBLPeriod OpType)", "kLICSAVE @LICHName, kLICSAVE @LICId=LICid"),
                J("ExportServ", "kLOCSave", "xmldoc: tblLCHdr(LCID=0 LcNO CompanyID BuyerID LcDt DocType EntryDt ExpDt ShipMode ShipFrom BankID AgentID FabricDesc PayTerms Curr OrgValue EnhValue Availed LcType LcTerms Freight Insurance ShipDt PartShip TranShip ThShip Marks TransFrom ConsDet OrdDesc BuyerBank Type AmdNo CountryID LCApplicant OpType) tblLCDtl(OrderID CatCode LcRate ShipMode ShipDays ShipTo QtyPcs Amount LCSLNO OpType LcShipDt) tblLCAmendDtl(AmendNo AmendDt ShipDt OrgValue AmdAmt ExpDt OrderDtls AmendSNo OpType)",
                  "kLOCHdrSave @FabricDesc, kLOCHdrSave @TransShip=TranShip, kLOCDTLSAVE @LCID=#, kLOCDTLSAVE @LcRate, HLCAmendDtlSave @LCID=#, HLCAmendDtlSave @OrderDtls"),
                J("WovenService", "Logistics_LCRequestRetrive", "lngLcRequestNo | StrCond=Open", "LCRequestRetrive @LCREQUESTID=lngLcRequestNo, LCRequestRetrive @StrCOnd=StrCond"),
                J("ExportServ", "BLRet", "lngBillno", "kBLEdit @BLNO=lngBillno"),
                J("ExportServ", "kNegSave", "xmlDoc: tblNegHdr(BillNO NegDt DueDt Days Type BankID Remarks CommFreight PTCharge IntIncome Totamt AmtDebit AmtCredit OpType) tblNegDtl(billNo InvID ExRate InrValue SLNO OpType)",
                  "kNetHdrSave @Remarks, kNetHdrSave @PTCharge, kNegDtlSave @InrValue"),
                J("ExportServ", "kNegoSave", "xmlDoc: tblNeg(billNo NegDt DueDt Days Type ExRate IntPer IntIncome NegValue NRemarks BankRefNo BankRefDt OpType)", "kNegSAVE @BankRefNo, kNegSAVE @NegValue"),
                J("ExportServ", "NegReT", "lngBillNo", "KNegRet @BillNo=lngBillNo"),
                J("ExportServ", "kOblSave", "xmlDoc: tblO(LICID InvID SlNo) tblO(LICID InvID SlNo)", "kOblSave @LicID, kOblSave @InvID"),
                J("ExportServ", "BOERepRet", "lngBillNo | lngCompanyID | lngBuyerId", "KBillExchange @BillNo=lngBillNo, KBillExchange @CompanyID=lngCompanyID, KBillExchange @BuyerID=lngBuyerId"),
                J("ExportServ", "BOERET", "lngBillNo", "kBOERET @BillNo=lngBillNo"),
                J("WovenService", "BPINoRetrive", "lngPINo", "BPINORETRIVE @PROFORMAID=lngPINo"),
                J("WovenService", "PITermsPrint", "lngCompanyId", "BPITERMSPRINT @COMPANYID=lngCompanyId"),
                J("WovenService", "PostAcutalPoPlaced", "lngOrderId", "rPurActualPlaced @OrderId=lngOrderId"),
                J("WovenService", "ProformaHeaderPrint", "lngPINo", "BProformaHeaderPrint @PROFORMAID=lngPINo"),
                J("ExportServ", "kRealSave", "xmlDoc: tblRealDTL(BillNo RealisedDt RealisedAmt RealisedChqNo RealisedType OpType)", "kRealSave @RealisedchqNo, kRealSave @RealisedAmt"),
                J("ExportServ", "kRealisationSave", "xmlDoc: tblNeg(billNo RealisedDt RealisedAmt RealiRemarks exRate OpType)", "kRealisationSAVE @RealiRemarks, kRealisationSAVE @ExRate"),
                J("WovenService", "RetriveAgainstLCNO", "lngLCId", "RetriveAgainstLCNO @lcid=lngLCId"),
                J("ExportServ", "bRptPackRet", "lngInvId | lngPackNo", "brptPackRet @InvId=lngInvId, brptPackRet @PackNo=lngPackNo"),
                J("WovenService", "RSaveBankAssign", "xmlDoc: tblBankAssignDtl(CompanyId BuyerId GenId BankId BAccNo BSwiftCode BUSDIBANCode BEUROIBANCode BGBPIBANCode SortCode Slno)", "RSaveBankAssign @BAccNo, RSaveBankAssign @SortCode"),
                J("WovenService", "RSaveRegAndVAT", "xmlDoc: tblRegAndVATDtl(CompanyId RegistrationNo VATNo TaxNo Slno)", "RSavetRegAndVAT @VATNo, RSavetRegAndVAT @TaxNo"),
                J("WovenService", "KShipEdit", "lngShipNo", "kShipEdit @ShipNo=lngShipNo"),
                J("WovenService", "BSpecialTermSave", "xmlDoc: tblSizeMst(CompanyId PITermsDesc Slno OpType)", "BSpecialTermSave @PITermsDesc"),
                J("WovenService", "SupplierPISave", "XmlDoc: tblSupplierPIHdr(PINO PIDate CompanyID SupplierID Currency DeliveryDate DueDate PaymentTerms Remarks FactoryId BuyerID TotalAmount TotalPOQty TotalAdjustAmount SupplierPINO SupplierPIDate BillAmount RatePerPcs ConvertRate TotalRate CreatedBy CreatedDate ModifiedBy ModifiedDate Optype ETDDate PIID=0) tblSupplierPIDtl(ProductId IpoNO OrderId OrderNo OrderDate OrderQty RatePerPcs Amount AdjustRate AdjustAmount POQty Remarks)",
                  "USPTblSupplierPIHeaderSave @SupplierPINO, USPTblSupplierPIDetailSave @PIID=#, USPTblSupplierPIDetailSave @AdjustRate"),
                J("WovenService", "SupplierPIPaymentSave", "XmlDoc: tblSupplierPIPaymentHdr(PaymentNO PaymentDate CompanyID SupplierID Paymode Remarks TotalAmount Balance CreatedBy CreatedDate ModifiedBy ModifiedDate Optype PaymentID=0) tblSupplierPIPaymentDtl(PIID PIAmount AlreadyPaid PayNow Balance Remarks PaidOn)",
                  "USPTblSupplierPIPaymentHeaderSave @Paymode, USPTblSupplierPIPaymentDetailSave @PaymentID=#, USPTblSupplierPIPaymentDetailSave @PIAmount")
            }
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(SingleMethodJobs))>
    Public Sub Single_method_job_reaches_its_procedures(service As String, method As String, args As String, checks As String)
        ' Everything is asserted inside Job: the shape of the reply and each listed procedure
        ' parameter.
        Job(service, method, args, checks)
    End Sub

    ' The jobs of several web methods, run as users do: save, then retrieve, print or delete what was saved.
    <Fact>
    Public Sub Annex_is_saved_loaded_retrieved_and_deleted()
        ' The save's reply text is the new annex number, which the next three jobs pass on;
        ' Annno=0 in the header is sent as written rather than generated.
        Dim annNo = Job("ExportServ", "bAnnexSave", "xmlDoc: tblAnnextureHdr(AnnDt Cert InvId CatCode MadeFor Desc Fabtype Grno GrDt RbiNo RbiDt ExpDt ValidDt PayType Contype Optype Annno=0) tblAnnextureDtl(InvId QtyPcs FobRate InvValue ShipQty Desc OrderId Slno)",
                        "bAnnexHdrInsert @Cert, bAnnexHdrInsert @RbiNo, bAnnexDtlInsert @AnnNo=#, bAnnexDtlInsert @FobRate").Text
        ' Sends StrCond with the value InvId=<number>, and the check compares that whole text with
        ' what bAnnexLoad received.
        Job("ExportServ", "bAnnexLoad", "StrCond=InvId=" & annNo, "bAnnexLoad @StrCond")
        ' lngAnnno must reach the procedure as @AnnNo; if the reply has rows, one of its AnnNo
        ' elements must equal the annex number.
        Job("ExportServ", "bAnnexRet", "lngAnnno=" & annNo, "bAnnexRet @AnnNo=lngAnnno")
        ' With no source given, @Optype is compared with the Optype argument, here Delete.
        Job("ExportServ", "bAnnexDel", "lngAnnexid=" & annNo & " | Optype=Delete", "bAnnexDel @Annno=lngAnnexid, bAnnexDel @Optype")
    End Sub

    <Fact>
    Public Sub Endorsement_is_saved_retrieved_and_deleted()
        ' One save drives four procedures: the =# checks require the returned DocId on the order,
        ' colour and update calls, @nQty is compared with the EndorsQty column, and @Optype='+'
        ' requires bDocUpdate to receive the literal +.
        Dim docId = Job("WovenService", "bEndorsSave", "xmlDoc: tblDocHdr(CompanyId BuyerId DcDt ConsId NotifyId Content PayTerms Source TotalQty TotalCart HangerInv Commission GrossWgt NetWgt CartDim Remarks RdDt ShipDt VesselDt Optype OrderDtls DocId=0) tblDocOrder(SLNO OrderId) tblDocDtl(RowNo Orderid Color ColorSlno TotRowQty Rate CountryId Dest ShipMode NoofCtn EndorsQty SizeSlno ColNo ASize)",
                        "bDocHdrInsert @Content, bDocOrderInsert @DocId=#, bDocOrderInsert @SLNO, SH_bDocColorInsert @DocId=#, SH_bDocColorInsert @Color, bDocSizeInsert @nQty=EndorsQty, bDocUpdate @DocId=#, bDocUpdate @Optype='+'").Text
        Job("WovenService", "bEndorsRet", "lngDocId=" & docId, "SH_bDocRet @DocId=lngDocId")
        ' The delete must pass the same DocId to both bDocDelete and bDocUpdate, and bDocUpdate
        ' must get the literal -, the counterpart of the + sent on save.
        Job("WovenService", "bEndorsDel", "lngDocid=" & docId & " | Optype=Delete", "bDocDelete @DocId=lngDocid, bDocDelete @Optype, bDocUpdate @DocId=lngDocid, bDocUpdate @Optype='-'")
    End Sub

    <Fact>
    Public Sub Flight_details_are_saved_then_deleted()
        ' No column is posted as 0 here; the delete below reuses the InvId generated for this row,
        ' read back from Values.
        Dim save = Job("ExportServ", "AFlightSaveOrEdit", "xmlDoc: tblFlightDtl(InvId Dest LetterRef LetterDt AirDet FlightDet CourNo CourDt ShipFrom Streamer Container OpType Ship2 Ship3 Dest2 Dest3)",
                       "AFlightDtlInsertOrUpdate @invId, AFlightDtlInsertOrUpdate @FlightDet, AFlightDtlInsertOrUpdate @Dest3")
        ' Compares the OpType parameter with the Optype argument sent, Delete.
        Job("ExportServ", "AFlightDtlRetrieveorDelete", "intInvId=" & save.Values("InvId") & " | Optype=Delete", "AFlightDtlRetrieveorDelete @InvId=intInvId, AFlightDtlRetrieveorDelete @OpType=Optype")
    End Sub

    <Fact>
    Public Sub Invoice_is_saved_then_retrieved()
        ' kInvUpdate must receive the returned number as @InvID, the literal 1 as @IntType and the
        ' generated LCID column as @LcID.
        Dim invId = Job("ExportServ", "kINVSave", "xmlDoc: tblInvoiceHdr(InvID=0 InvNO InvDt Consgn1 Consgn2 GoodDesc OtherRef ExportRef PreCar VesFL PDis PLoad PReceipt FinalDest CountryOrigin FinalDestCountry QtyUnit Marks LcNO Note1 Note2 Terms Curr Cartons InvValue WithLC BuyerOrderNo KindPack NetWgt GrossWgt ExRate CompanyID BuyerID LCID DocID ConsType CountryID ConsigneeID ProdUnit TotQty Assurance volume VolumeWt YearID LessAmt Term2 Dimen Prefix TotAmt htsCode GSPDecl VesName SBNO BlNo InvType Freight Insurance CommissionAmt OtherDisc CtnDim EPCG DrawBack OpType) tblInvoiceDtl(InvSLNO OrderID CatCode GarmentDesc CountryID FOBRate nQty Others OtherRate OtherAmt Amount NetAmount OpType)",
                        "kInvHdrSave @VesName, kInvHdrSave @LCNo, kInvDtlSave @InvID=#, kInvDtlSave @GarmentDesc, kInvUpdate @InvID=#, kInvUpdate @IntType='1', kInvUpdate @LcID=LCID").Text
        ' The retrieval is looked up by the number the save returned, passed as lngInvID.
        Job("ExportServ", "InvRet", "lngInvID=" & invId, "kInvEdit @InvID=lngInvID")
    End Sub

    <Fact>
    Public Sub Invoice_courier_header_details_are_saved_then_deleted()
        ' A document and a plain OpType=New argument are sent together; @CAN and @Wgt are checked
        ' against the CustAccNo and Weight columns.
        Dim courierNo = Job("ExportServ", "InvoiceCourierHdr", "XmlDoc: TblICHdr(CourierNo=0 CompanyId BuyerId CourierDt Salute Attention OrderNo Style Remarks VendorId Country Curr CustAccNo BillNo Weight Charges Amount) | OpType=New",
                            "usp_InvoiceCourierHdr @CAN=CustAccNo, usp_InvoiceCourierHdr @Wgt=Weight, usp_InvoiceCourierHdr @OpType").Text
        ' Job alone would accept 0 as a numeric reply, but the next two calls need a real courier
        ' number.
        Assert.NotEqual("0", courierNo)
        ' The detail row's CourierNo is fixed to the returned number, and the default source for
        ' @CourierNo is that same column.
        Job("ExportServ", "InvoiceCourierDetail", "XmlDoc: TblICDtl(CourierNo=" & courierNo & " SlNo CartNo Desc Qty Rate Amount) | OpType=New",
            "usp_InvoiceCourierDtl @CourierNo, usp_InvoiceCourierDtl @CartNo, usp_InvoiceCourierDtl @OpType")
        ' The delete document names the same courier, and the SlNo generated for its row must
        ' reach the procedure.
        Job("ExportServ", "InvoiceCourierDelete", "XmlDoc: TblICDelete(CourierNo=" & courierNo & " SlNo CartNo Desc Qty Rate Amount)", "usp_InvoiceCourierDelete @CourierNo, usp_InvoiceCourierDelete @SlNo")
    End Sub

    <Fact>
    Public Sub Commercial_costing_is_saved_retrieved_and_deleted()
        ' The yarn, product and process procedures must each receive the returned number as
        ' @CommNo, and two parameters are matched to columns with other names: @SqPerMtr to
        ' SqlPerMtr and @ProcessText to Process.
        Dim commNo = Job("WovenService", "CommercialCostSave", "XmlDoc: tblCommCostHdr(CompanyId BuyerId GarmentId OrderNo Style ArtNo CountryId Curr GarmentType SeasonId ExRate Refer TargetPrice AcheivedPrice OpType FabricCost TrimCost CmtCost OverHeadPer OverHead RejectPer RejectAmt IntPer IntAmt OthExp Freight ProfitPer AgentComPer AgentCom AdjustAmt CommDt ProfitAmt TotalCost OtherCost SaltPer SaltAmt NetTotal TotGarCost Fob CommNo=0) tblCommYarnDtl(Component YarnType Content Fabric GSM ProcessAmt InsertId SlNo WastePer WasteAmt SqlPerMtr PcsPerWgt ClothRate ChestInch ChestCms ChestExCms ChestCons BodyInch BodyCms BodyExCms BodyCons SleaveInch SleaveCms SleaveExCms SleaveCons) tblCommProdCostDtl(ProdName ProdCost SlNo) tblCommProcessDtl(Process Amount InsertId)",
                         "rCommercialHdrSave @Refer, rCommercialYarnDtlSave @CommNo=#, rCommercialYarnDtlSave @SqPerMtr=SqlPerMtr, rCommercialProdDtlSave @CommNo=#, rCommercialProdDtlSave @ProdName, rCommercialProcDtlSave @CommNo=#, rCommercialProcDtlSave @ProcessText=Process").Text
        ' Retrieval and deletion both use the returned number, passed as lngCommNo.
        Job("WovenService", "CommercialCostRet", "lngCommNo=" & commNo, "rCommercialDtlRet @CommNo=lngCommNo")
        Job("WovenService", "CommercialCostDelete", "lngCommNo=" & commNo, "rCommercialCostDel @CommNo=lngCommNo")
    End Sub

    <Fact>
    Public Sub LC_entry_is_saved_then_retrieved()
        ' The detail procedure must get the returned LCID, and the header the generated ILCNo.
        Dim lcId = Job("WovenService", "LCEntrySave", "xmlDoc: tblLCHdr(CompanyId LCEntryDate LCType Currency LCOrderValue ShipDate CreatedBy CreatedDate ModifiedBy ModifiedDate LCTransferId LCMasterId LcFactoryBankId LcGoodsDesc LcAttnPerson LcPayment LcPresentationPeriod ILCNo ILCDate Amend_Remarks Amend_Date OpType LCID=0) tblLCDtl(LCRequestDetailID EntryDate LCDetailID Slno LcRequestId LcFactoryFOB LcFactoryAmount)",
                       "LCEntrytHeaderSave @ILCNo, LCEntryDetailSave @LCID=#, LCEntryDetailSave @LcFactoryFOB").Text
        ' The returned LCID is passed as lngLcEntryNo and must reach LCEnteryRetrive as @LCID.
        Job("WovenService", "LCEntryRetrive", "lngLcEntryNo=" & lcId, "LCEnteryRetrive @LCID=lngLcEntryNo")
    End Sub

    <Fact>
    Public Sub LC_master_is_saved_retrieved_and_deleted()
        ' The amendment detail must be saved under the master id the save returned.
        Dim masterId = Job("WovenService", "bLCMasterSave", "xmlDoc: tblLCMaster(LCNo LCDate LCExpiryDate LcValue FactoryId BuyerId LCOriginalValue LCAmendmentValue OpType LcMasterId=0) TblLCMasterAmendmentDetail(Optype LcAmendmentDetailId LCAmendmentDate LCAmendmentValue Remarks)",
                           "bLCMasterSave @LCNo, bLCMasterSave @LCOriginalValue, LCAmendmentDetailSave @LcMasterId=#, LCAmendmentDetailSave @Remarks").Text
        ' Retrieval and deletion pass the same returned master id under different argument names.
        Job("WovenService", "LCMasterRetrive", "lngLcMasterId=" & masterId, "LCMASTEREDIT @LCMASTERID=lngLcMasterId")
        Job("WovenService", "LCMasterDelete", "intLCMasterId=" & masterId, "LCMasterDelete @LcMasterId=intLCMasterId")
    End Sub

    <Fact>
    Public Sub LC_request_is_saved_retrieved_and_printed()
        ' The detail procedure must receive the returned request id as @LCRequestID.
        Dim requestId = Job("WovenService", "LCRequestSave", "xmlDoc: tblLCRequestHdr(LCRequestDate CompanyId FactoryId LCExpiryDateNeeded Currency LCValue ShipDate PresentationPeriod BankId GoodsDesc AttnPerson Payment BuyerBankId Header Footer Subject CreatedBy CreatedDate ModifiedBy ModifiedDate BuyerId LCRequestRcd StrCond OpType LCRequestID=0) tblLCRequestDtl(LCRequestDetailID OrderId GoodsDescription Dest ModeofShipment FOB FactoryFOB OrderQty Amount FactoryAmount Slno)",
                            "LCRequestHeaderSave @Subject, LCRequestDetailSave @LCRequestID=#, LCRequestDetailSave @ModeofShipment").Text
        ' Retrieve and print both pass the returned request id through lngLcRequestNo to
        ' @LCREQUESTID.
        Job("WovenService", "LCRequestRetrive", "lngLcRequestNo=" & requestId, "LCRequestRetrive @LCREQUESTID=lngLcRequestNo")
        Job("WovenService", "LCRequestPrint", "lngLcRequestNo=" & requestId, "LCRequestPrint @LCREQUESTID=lngLcRequestNo")
    End Sub

    <Fact>
    Public Sub Post_shipment_is_saved_then_retrieved()
        ' The retrieval below finds the shipment by the InvoiceId column generated for this save,
        ' not by the reply.
        Dim save = Job("WovenService", "PostShipmentSave", "xmlDoc: TblPostShipment(InvoiceId FBP_NO Gsp_Courier ETD ETA DocToBuyerStatus DocToBuyerDate FactoryInvtoUKStatus FactoryInvtoUKDate BLNo_AWBNo BLNo_AWBNoDate Vessel_Flight_Name MAWB_No MAWB_Date HAWB_No HAWB_Date ShipMode_Sea_Id ShipMode_Air_Fob_Id ShipMode_Air_Prepaid_Id Sea_Freight_Value Commission_Value Delivery_Cost Realiz_Value Realiz_Date Exp_No Exp_Date Report_To_Bank_Month Remarks SeaFreight ETDLocation ETALocation ETDMLocation ETAMLocation ETAM ETDM Air_Flight_Detail ETDFLocation ETAFLocation ETDF ETAF Air_MFlight_Detail ETDFMLocation ETAFMLocation ETDFM ETAFM ContainerNo ContainerMode ContainerSeal ContainerGrossWt ContainerTotalCBM ContainerIncoTerm ContainerDest ForwarderId MotherVesselName CreatedBy CreatedDate ModifiedBy ModifiedDate OpType)",
                       "PostShipmentSave @InvoiceId, PostShipmentSave @FBP_NO, PostShipmentSave @MotherVesselName")
        Job("WovenService", "PostShipmentRetrive", "lnginvoiceId=" & save.Values("InvoiceId"), "PostShipmentRetrive @InvoiceId=lnginvoiceId")
    End Sub

    <Fact>
    Public Sub Proforma_is_saved_then_printed()
        ' The detail procedure must receive the returned proforma id.
        Dim proformaId = Job("WovenService", "ProformaSave", "xmlDoc: tblProformaInvoiceHdr(ProformaNo ProromaDate FactoryId CompanyId SecondBeneficary BankId Currency FromDocCredit AvailWithBy DraftatDrawnon PartialShipments TranShipments DeliveryTerms ModeofShipment Shipment Remarks CreatedBy CreatedDate ModifiedBy ModifiedDate LCId Total_ProformaQty ProromaDateRev OpType ProformaId=0) tblProformaInvoiceDtl(ProformaInvoiceDetailId LCDetailID Style GoodsDescription SizeRange Quantity FactoryPrice Amount Slno OpType)",
                             "ProformaHeaderSave @SecondBeneficary, ProformaDetailSave @ProformaId=#, ProformaDetailSave @SizeRange").Text
        ' The returned id is passed as lngPINo and must reach the print procedure as @PROFORMAID.
        Job("WovenService", "ProformaDetailPrint", "lngPINo=" & proformaId, "BProformaDetailPrint @PROFORMAID=lngPINo")
    End Sub

    <Fact>
    Public Sub Shipment_is_saved_in_both_services_then_deleted()
        ' The InvNo generated here links the two services: kShipmentSave posts it explicitly, and
        ' the delete passes it as intInvId.
        Dim save = Job("ExportServ", "AShipmentSaveOrEdit", "xmlDoc: tblShipment(InvNo GrNo GrDt ShipBillNo shipBillDt AirBillNo AirBillDt InsNo InsDt ShipValue ExRate DrNo DrDt AdvNo AdvDt ECGNo ECGDt CIFVal FOBBank FreightValue Comm Discount ConvrtCurr OtherDed GoodDesc Optype)",
                       "AShipmentInsertOrUpdate @invNo=InvNo, AShipmentInsertOrUpdate @ShipBillNo, AShipmentInsertOrUpdate @ECGDt")
        ' KShipUpdate @Type='1' requires the literal 1 on save, unlike the 0 required when a
        ' shipment is deleted.
        Job("WovenService", "kShipmentSave", "xmlDoc: tblShipHdr(ShipNo=0 EntryDt InvDt CompanyID BuyerID InvNo=" & save.Values("InvNo") & " InvID Remarks OpType) tblShipDtl(OrderID Color CountryID Dest SMode ShipQty Rate ShipDt ShipType Remarks SLNO Amount OpType RowType)",
            "kShiphdrSave @InvNo, kShipDtlsave @ShipNo=#, kShipDtlsave @Color, KShipUpdate @ShipNO=#, KShipUpdate @Type='1'")
        ' The delete must pass the same InvNo as @InvNo and the Optype argument, Delete, as
        ' @OpType.
        Job("ExportServ", "AShipmentDelete", "intInvId=" & save.Values("InvNo") & " | Optype=Delete", "AShipMentDeleteRetrive @InvNo=intInvId, AShipMentDeleteRetrive @OpType=Optype")
    End Sub

    ' Error paths that the code itself checks.
    <Theory>
    <InlineData("WovenService", "bEndorsSave", "bDocHdrInsert", "0")>
    <InlineData("WovenService", "kShipmentSave", "kShiphdrSave", "")>
    <InlineData("ExportServ", "bAnnexSave", "bAnnexHdrInsert", "0")>
    Public Sub A_posted_document_without_tables_saves_nothing(service As String, method As String, proc As String, expected As String)
        ' Counted before posting, because the recorded calls include those of every earlier test
        ' in the class.
        Dim before = Site.CallsOf(proc).Count
        ' Nothing after the colon posts a document with no rows; Post is used instead of Job, so
        ' only the reply is checked, 0 or empty depending on the method.
        Assert.Equal(expected, Post(service, method, "xmlDoc:").Text)
        ' An unchanged count shows the procedure was never reached.
        Assert.Equal(before, Site.CallsOf(proc).Count)
    End Sub

    <Theory>
    <InlineData("ExportServ", "kBCLSave", "xmlDoc: tblBCLHdr(BCLNO=0 BillNo EPCAC CurrAC PCFCAC NCDraft NCBL NCINV NcINs NcPck NCCO NCGSP NCWT NCBC EnCl FrwdRef ReimRef FirNo FirDt FiAmt OpType)", "kBCLHdrSave @FrwdRef", "kBLGRDtlSave")>
    <InlineData("WovenService", "bEndorsSave", "xmlDoc: tblDocHdr(CompanyId BuyerId DcDt ConsId NotifyId Content PayTerms Source TotalQty TotalCart HangerInv Commission GrossWgt NetWgt CartDim Remarks RdDt ShipDt VesselDt Optype OrderDtls DocId=0)", "bDocHdrInsert @Content, bDocUpdate @DocId=#", "bDocSizeInsert")>
    <InlineData("WovenService", "LCRequestSave", "xmlDoc: tblLCRequestHdr(LCRequestDate CompanyId FactoryId LCExpiryDateNeeded Currency LCValue ShipDate PresentationPeriod BankId GoodsDesc AttnPerson Payment BuyerBankId Header Footer Subject CreatedBy CreatedDate ModifiedBy ModifiedDate BuyerId LCRequestRcd StrCond OpType LCRequestID=0)", "LCRequestHeaderSave @Subject", "LCRequestDetailSave")>
    Public Sub A_header_without_its_detail_table_is_saved_alone(service As String, method As String, args As String, checks As String, detailProc As String)
        Dim before = Site.CallsOf(detailProc).Count
        ' The header-only document must still yield a non-zero number and pass the header checks,
        ' including @DocId=# for bDocUpdate in the endorsement case.
        Assert.NotEqual("0", Job(service, method, args, checks).Text)
        ' An unchanged count shows the detail procedure was never called.
        Assert.Equal(before, Site.CallsOf(detailProc).Count)
    End Sub

    <Theory>
    <InlineData("WovenService", "CommercialInvoiceSave", "xmlDoc: tblCommercialInvoiceHdr(InvoiceNo InvoiceDate BuyerId Factory_InvoiceNo LcId Place_of_Loading Final_Destination Payment_Mode Currc ExRate_USD ExRate_Euro ExRate_GBP Composition Desc_Of_Goods Country_of_Origin_Id Total_Ctn Vat_On_TotalInvoice_Percent Vat_On_TotalInvoice_Value Duty_On_TotalInvoice_Percent Duty_On_TotalInvoice_Value Discount_On_TotalInvoice_Percent Discount_On_TotalInvoice_Value Remarks Invoice_Value CreatedBy CreatedDate ModifiedBy ModifiedDate FactoryId Total_BuyerValue Payment AlreadyExist FactoryInvoiceDt Mode_of_Shipment By_Mode_Of_Shipment Companyid DueFrom OpType InvoiceId=0) tblInvoiceOrderDtl(Invoice_Detail_id)", "LCRequestDetailID", "CommercialInvoiceHdrSave", "Factory_InvoiceNo")>
    <InlineData("WovenService", "ForwarderBillEntrySave", "XmlDoc: tblForwarderBillHdr(FBNO FBDate CompanyID ForwarderID BillType Currency FBInvoiceNo FBInvoiceDate FactoryID BuyerID BillAmount DueDate TotalAmount CreatedBy CreatedDate ModifiedBy ModifiedDate TotalShipQty RatePerPcs ConvertRate TotalRate PaidBy EtdDate Optype FBID=0) tblForwarderBillDtl(InvoiceId)", "OrderId", "USPTblForwarderBillHeaderSave", "FBInvoiceNo")>
    <InlineData("ExportServ", "bAnnexSave", "xmlDoc: tblAnnextureHdr(AnnDt Cert InvId CatCode MadeFor Desc Fabtype Grno GrDt RbiNo RbiDt ExpDt ValidDt PayType Contype Optype Annno=0) tblAnnextureDtl(InvId QtyPcs)", "FobRate", "bAnnexHdrInsert", "Cert")>
    Public Sub A_failed_save_returns_the_message_and_rolls_back(service As String, method As String, args As String, missing As String, headerProc As String, column As String)
        ' Each case posts a detail row that lacks a column the save needs, named by missing.
        Dim sent = Post(service, method, args)
        ' The failure comes back as the reply text and must name the missing column.
        Assert.Contains(missing, sent.Text)
        ' Because generated values never repeat, a header call carrying this post's value for the
        ' column could only come from this save; its absence matches a save that was rolled back.
        Assert.DoesNotContain(Site.CallsOf(headerProc), Function(c) c("@" & column) = sent.Values(column))
    End Sub

    ' Rules that the jobs rest on.
    <Fact>
    Public Sub An_edited_invoice_is_taken_off_its_LC_then_put_back_under_its_own_number()
        ' Only kInvUpdate calls made after this point are examined, so earlier invoice tests do
        ' not interfere.
        Dim before = Site.CallsOf("kInvUpdate").Count
        ' InvID has no value, so it gets a generated number, and OpType=Edit marks an invoice that
        ' already exists.
        Dim save = Job("ExportServ", "kINVSave", "xmlDoc: tblInvoiceHdr(InvID InvNO InvDt Consgn1 Consgn2 GoodDesc OtherRef ExportRef PreCar VesFL PDis PLoad PReceipt FinalDest CountryOrigin FinalDestCountry QtyUnit Marks LcNO Note1 Note2 Terms Curr Cartons InvValue WithLC BuyerOrderNo KindPack NetWgt GrossWgt ExRate CompanyID BuyerID LCID DocID ConsType CountryID ConsigneeID ProdUnit TotQty Assurance volume VolumeWt YearID LessAmt Term2 Dimen Prefix TotAmt htsCode GSPDecl VesName SBNO BlNo InvType Freight Insurance CommissionAmt OtherDisc CtnDim EPCG DrawBack OpType=Edit)",
                       "kInvHdrSave @InvID")
        ' An edit replies with the invoice number it was given, not a new one.
        Assert.Equal(save.Values("InvID"), save.Text)
        Dim updates = Site.CallsOf("kInvUpdate").Skip(before).ToList()
        ' Exactly two new kInvUpdate calls, in this order: IntType 0, then 1.
        Assert.Equal({"0", "1"}, updates.Select(Function(u) u("@IntType")))
        ' Both updates name the same invoice and the same LC, the generated LCID column.
        Assert.All(updates, Sub(u) Assert.Equal(save.Values("InvID"), u("@InvID")))
        Assert.All(updates, Sub(u) Assert.Equal(save.Values("LCID"), u("@LcID")))
    End Sub

    <Fact>
    Public Sub A_deleted_shipment_is_taken_off_its_orders_without_details_or_rebooking()
        ' Counts of both procedures are taken before the save.
        Dim before = (Site.CallsOf("kShipDtlsave").Count, Site.CallsOf("KShipUpdate").Count)
        ' A delete posts a detail row too, yet the checks require only KShipUpdate with the posted
        ' ShipNo and the literal 0.
        Dim save = Job("WovenService", "kShipmentSave", "xmlDoc: tblShipHdr(ShipNo EntryDt InvDt CompanyID BuyerID InvNo InvID Remarks OpType=Delete) tblShipDtl(OrderID Color CountryID Dest SMode ShipQty Rate ShipDt ShipType Remarks SLNO Amount OpType RowType)",
                       "kShiphdrSave @InvNo, KShipUpdate @ShipNO=ShipNo, KShipUpdate @Type='0'")
        ' A deleted shipment replies with its own ShipNo.
        Assert.Equal(save.Values("ShipNo"), save.Text)
        ' The detail row is not saved: kShipDtlsave is not called.
        Assert.Equal(before.Item1, Site.CallsOf("kShipDtlsave").Count)
        ' Exactly one new KShipUpdate call, the one checked above.
        Assert.Equal(before.Item2 + 1, Site.CallsOf("KShipUpdate").Count)
    End Sub

    <Fact>
    Public Sub A_deleted_bill_of_lading_saves_no_details()
        Dim before = Site.CallsOf("kBLInvDtlSave").Count
        ' A delete still posts an invoice detail row, and the header must receive the generated
        ' BLNO.
        Dim save = Job("ExportServ", "kBLSave", "xmlDoc: tblBLHdr(BLNO SBLNO CompanyID BuyerID LcId SBLDt SBNO MAWB MAWBDT HAWB HAWBDT Frieght Insur Mode OpType=Delete) tblBLINVDtl(InvId SLNO SBNO SBdt OpType)",
                       "kBLHdrSave @BLNO, kBLHdrSave @MAWB")
        ' A deleted bill of lading replies with its own BLNO.
        Assert.Equal(save.Values("BLNO"), save.Text)
        ' The detail row is not saved.
        Assert.Equal(before, Site.CallsOf("kBLInvDtlSave").Count)
    End Sub

    <Fact>
    Public Sub An_LC_entry_that_is_not_new_and_has_no_id_is_rolled_back_and_answers_1()
        ' OpType=Edit with LCID=0 posts an edit of an LC entry that has no id.
        Dim sent = Post("WovenService", "LCEntrySave", "xmlDoc: tblLCHdr(CompanyId LCEntryDate LCType Currency LCOrderValue ShipDate CreatedBy CreatedDate ModifiedBy ModifiedDate LCTransferId LCMasterId LcFactoryBankId LcGoodsDesc LcAttnPerson LcPayment LcPresentationPeriod ILCNo ILCDate Amend_Remarks Amend_Date OpType=Edit LCID=0)")
        ' The reply is the literal 1, not an id or a message.
        Assert.Equal("1", sent.Text)
        ' The ILCNo generated for this post appears on no recorded header call.
        Assert.DoesNotContain(Site.CallsOf("LCEntrytHeaderSave"), Function(c) c("@ILCNo") = sent.Values("ILCNo"))
    End Sub

    <Fact>
    Public Sub Endorsement_details_make_one_colour_row_per_order_and_row_number()
        Dim before = (Site.CallsOf("SH_bDocColorInsert").Count, Site.CallsOf("bDocSizeInsert").Count)
        ' Builds one detail row; all rows share Orderid 5 and differ only in RowNo and ASize.
        Dim detail = Function(row As Integer, size As String) $"tblDocDtl(RowNo={row} Orderid=5 Color=Navy ColorSlno=1 TotRowQty=30 Rate=2 CountryId=3 Dest=UK ShipMode=Sea NoofCtn=2 EndorsQty=10 SizeSlno=1 ColNo=1 ASize={size})"
        ' Three rows are posted: (1,S), (1,M) and (2,S). The checks use the last row's values,
        ' RowNo 2 and ASize S, because Values keeps the last row and LastCall the last call.
        Job("WovenService", "bEndorsSave", "xmlDoc: tblDocHdr(CompanyId BuyerId DcDt ConsId NotifyId Content PayTerms Source TotalQty TotalCart HangerInv Commission GrossWgt NetWgt CartDim Remarks RdDt ShipDt VesselDt Optype OrderDtls DocId=0) " &
            detail(1, "S") & " " & detail(1, "M") & " " & detail(2, "S"), "SH_bDocColorInsert @RowNo, bDocSizeInsert @ASize")
        ' Colour rows go by order and row number: rows 1 and 2 of order 5 give two colour inserts.
        Assert.Equal(before.Item1 + 2, Site.CallsOf("SH_bDocColorInsert").Count)
        ' Each detail row gives its own size insert, three in all.
        Assert.Equal(before.Item2 + 3, Site.CallsOf("bDocSizeInsert").Count)
    End Sub
End Class
