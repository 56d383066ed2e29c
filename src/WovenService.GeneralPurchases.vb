#Region " Imports "

Imports System
Imports System.Data
Imports System.Xml
Imports System.Web
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.Web.Mail
Imports System.Management
Imports System.Math


#End Region

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Fabric PurchaseOrder Entry  System - Class"

    '<----------------------------------------------------------------------------START kGenPurSave()---------------------------------------------------->
    <WebMethod(Description:="Sample Save")> Public Function kGenPurSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim DS As New DataSet("tblFabPur")
        Dim SqlParam As New SqlParameter
        ' The DataSet named "tblFabPur" is replaced here by RetDataSet's result, so that name has
        ' no effect. The method relies only on the tables tblFabPurHdr, tblGreyPurDtl and
        ' tblPoTaxDtl inside the returned set.
        DS = RetDataSet(xmlDoc)
        MakeConnect()
        ' The transaction begins before the Try, so the header, detail and tax rows are committed
        ' or rolled back together. A failure while beginning it is not handled by this method's
        ' handlers.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' When the set has no tables, nothing is sent and the empty transaction is still
            ' committed. The function then returns Nothing, because kGenPurSave is never assigned
            ' on that path.
            If Not DS.Tables.Count = 0 Then
                SqlComm = New SqlCommand
                SqlParam = New SqlParameter


                ' SqlComm is rebuilt for the header and then again for every detail and tax row,
                ' so each command starts with an empty parameter list.
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "kGenPurHdr"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim lngPoNo As Integer
                ' Only the first row of tblFabPurHdr is read; any further header rows are ignored.
                Dim SqlRow As DataRow = DS.Tables("tblFabPurHdr").Rows(0)
                With SqlComm

                    SqlParam = .Parameters.Add("@PurNo", Trim(SqlRow("PurNo")))
                    SqlParam = .Parameters.Add("@FinYear", Val(SqlRow("FinYear")))

                    ' @PONo goes both ways: the incoming PONo is sent and the procedure's value is
                    ' read back. It is typed Int so the returned value fits lngPoNo.
                    Dim sqlparamPONO As SqlParameter = .Parameters.Add("@PONo", Val(SqlRow("PONo")))
                    sqlparamPONO.Direction = ParameterDirection.InputOutput
                    sqlparamPONO.SqlDbType = SqlDbType.Int

                    ' Dates are passed as the raw column values, not trimmed or converted, so they
                    ' keep whatever format the XML carried.
                    SqlParam = .Parameters.Add("@PODt", SqlRow("PoDt"))
                    SqlParam = .Parameters.Add("@DelDt", SqlRow("DelDt"))
                    SqlParam = .Parameters.Add("@PoType", Trim(SqlRow("Potype")))
                    ' Numeric columns go through Val, so empty or non-numeric text becomes 0 and
                    ' leading digits are kept. For example, "" gives 0 and "12abc" gives 12.
                    SqlParam = .Parameters.Add("@VendorID", Val(SqlRow("VendorID")))
                    SqlParam = .Parameters.Add("@Reference", Trim(SqlRow("Reference")))
                    SqlParam = .Parameters.Add("@CompanyID", Val(SqlRow("CompanyID")))
                    SqlParam = .Parameters.Add("@PurType", Trim(SqlRow("PurType")))
                    SqlParam = .Parameters.Add("@BDetails", Trim(SqlRow("BDetails")))
                    SqlParam = .Parameters.Add("@MDetails", Trim(SqlRow("MDetails")))
                    SqlParam = .Parameters.Add("@PDestination", Trim(SqlRow("PDestination")))
                    SqlParam = .Parameters.Add("@POrigin", Trim(SqlRow("POrigin")))
                    SqlParam = .Parameters.Add("@FShip1", Trim(SqlRow("FShip1")))
                    SqlParam = .Parameters.Add("@FShip2", Trim(SqlRow("FShip2")))
                    SqlParam = .Parameters.Add("@FPMTBY", Trim(SqlRow("FPMTBY")))
                    SqlParam = .Parameters.Add("@FTerms", Trim(SqlRow("FTerms")))
                    SqlParam = .Parameters.Add("@FpTransmit", Trim(SqlRow("FpTransmit")))
                    SqlParam = .Parameters.Add("@FMode", Trim(SqlRow("FMode")))
                    SqlParam = .Parameters.Add("@Curr", Trim(SqlRow("Curr")))
                    SqlParam = .Parameters.Add("@Source", Trim(SqlRow("Source")))
                    SqlParam = .Parameters.Add("@ProcessPoNo", Val(SqlRow("ProcessPoNo")))
                    SqlParam = .Parameters.Add("@TaxID", Val(SqlRow("TaxID")))
                    SqlParam = .Parameters.Add("@SurPer", Val(SqlRow("SurPer")))
                    SqlParam = .Parameters.Add("@TaxPer", Val(SqlRow("TaxPer")))
                    SqlParam = .Parameters.Add("@TaxAmt", Val(SqlRow("TaxAmt")))
                    SqlParam = .Parameters.Add("@SurAmt", Val(SqlRow("SurAmt")))
                    SqlParam = .Parameters.Add("@NetAmt", Val(SqlRow("NetAmt")))
                    SqlParam = .Parameters.Add("@Remarks", Trim(SqlRow("Remarks")))
                    SqlParam = .Parameters.Add("@TotAmt", Val(SqlRow("TotAmt")))
                    SqlParam = .Parameters.Add("@ToUnit", Val(SqlRow("ToUnit")))
                    SqlParam = .Parameters.Add("@Type", Trim(SqlRow("Type")))
                    SqlParam = .Parameters.Add("@OrderID", Val(SqlRow("OrderID")))
                    SqlParam = .Parameters.Add("@SampNo", Val(SqlRow("SampNo")))
                    SqlParam = .Parameters.Add("@ExRate", Val(SqlRow("ExRate")))
                    SqlParam = .Parameters.Add("@ETA", Trim(SqlRow("ETA")))
                    SqlParam = .Parameters.Add("@ETD", Trim(SqlRow("ETD")))
                    SqlParam = .Parameters.Add("@PartShip", Trim(SqlRow("PartShip")))
                    SqlParam = .Parameters.Add("@TranShip", Trim(SqlRow("TranShip")))
                    SqlParam = .Parameters.Add("@ExcessQty", Trim(SqlRow("ExcessQty")))
                    SqlParam = .Parameters.Add("@DrawBack", Trim(SqlRow("DrawBack")))
                    SqlParam = .Parameters.Add("@TestRpt", Trim(SqlRow("TestRpt")))
                    SqlParam = .Parameters.Add("@BankID", Val(SqlRow("BankID")))
                    SqlParam = .Parameters.Add("@Process", Trim(SqlRow("Process")))
                    SqlParam = .Parameters.Add("@ToSupp", Trim(SqlRow("ToSupp")))
                    SqlParam = .Parameters.Add("@OpType", Trim(SqlRow("OpType")))
                    SqlParam = .Parameters.Add("@EntryId", Val(SqlRow("EntryId")))

                    .ExecuteNonQuery()
                    ' The number used for the child rows depends on OpType. For "New", it is read
                    ' back from the output parameter: if 0 is sent and the procedure writes 57,
                    ' lngPoNo is 57. For any other OpType, the incoming PONo is kept, so 42 stays
                    ' 42.
                    If Trim(SqlRow("OpType")) = "New" Then lngPoNo = sqlparamPONO.Value Else lngPoNo = Val(SqlRow("PONo"))
                End With

                Dim TBL As DataTable
                Dim intRow As Integer
                ' If tblGreyPurDtl is missing, DS.Tables returns Nothing and .Rows raises
                ' NullReferenceException. That exception is swallowed here, so the header and tax
                ' rows are still saved without any details.
                Try
                    If Not DS.Tables("tblGreyPurDtl").Rows.Count = 0 Then
                        TBL = DS.Tables("tblGreyPurDtl")
                        For intRow = 0 To TBL.Rows.Count - 1
                            SqlComm = New SqlCommand
                            SqlParam = New SqlParameter
                            With SqlComm
                                .Connection = SqlCon
                                .CommandText = "kGenPurDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            With SqlComm
                                ' Every detail row is tied to lngPoNo, the number resolved after
                                ' the header call, not to any PONo column in the detail table.
                                SqlParam = .Parameters.Add("@PONo", Val(lngPoNo))
                                SqlParam = .Parameters.Add("@POSLNO", Trim(TBL.Rows(intRow)("POSLNO")))
                                SqlParam = .Parameters.Add("@FabID", Val(TBL.Rows(intRow)("FabID")))
                                SqlParam = .Parameters.Add("@SPNO", Val(TBL.Rows(intRow)("SPNO")))
                                SqlParam = .Parameters.Add("@SALLOW", Val(TBL.Rows(intRow)("SALLOW")))
                                SqlParam = .Parameters.Add("@WALLOW", Val(TBL.Rows(intRow)("WALLOW")))
                                SqlParam = .Parameters.Add("@Rate", Val(TBL.Rows(intRow)("Rate")))
                                SqlParam = .Parameters.Add("@nQty", Val(TBL.Rows(intRow)("nQty")))
                                SqlParam = .Parameters.Add("@Amount", Val(TBL.Rows(intRow)("Amount")))
                                SqlParam = .Parameters.Add("@Unit", Trim(TBL.Rows(intRow)("Unit")))
                                SqlParam = .Parameters.Add("@SDelDt", Trim(TBL.Rows(intRow)("SDelDt")))
                                ' Each detail row sends its own OpType, separate from the header's
                                ' OpType.
                                SqlParam = .Parameters.Add("@OpType", Trim(TBL.Rows(intRow)("OpType")))

                                .ExecuteNonQuery()
                            End With


                        Next
                        TBL = Nothing
                    End If
                Catch NullEx As NullReferenceException
                End Try

                'rPotaxdtlSave procedure
                '-----------------------
                If DS.Tables("tblPoTaxDtl").HasErrors = False Then
                    TBL = DS.Tables("tblPoTaxDtl")
                    ' The loop starts at index 1, so the first row of tblPoTaxDtl is never sent.
                    ' With three rows, only rows 1 and 2 reach rPoTaxDtlSave; with a single row,
                    ' none do.
                    For intRow = 1 To TBL.Rows.Count - 1
                        SqlComm = New SqlCommand
                        SqlParam = New SqlParameter
                        With SqlComm
                            .Connection = SqlCon
                            .CommandText = "rPoTaxDtlSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        With SqlComm

                            ' Like the details, each tax row is keyed by the resolved lngPoNo
                            ' rather than a number from the tax table.
                            SqlParam = .Parameters.Add("@PoNo", Val(lngPoNo))
                            SqlParam = .Parameters.Add("@TaxName1", Trim(TBL.Rows(intRow)("TaxName1")))
                            SqlParam = .Parameters.Add("@TaxName2", Trim(TBL.Rows(intRow)("TaxName2")))
                            SqlParam = .Parameters.Add("@PoType", Trim(TBL.Rows(intRow)("PoType")))
                            SqlParam = .Parameters.Add("@TaxPer1", Val(TBL.Rows(intRow)("TaxPer1")))
                            SqlParam = .Parameters.Add("@TaxPer2", Val(TBL.Rows(intRow)("TaxPer2")))
                            SqlParam = .Parameters.Add("@TaxAmt1", Val(TBL.Rows(intRow)("TaxAmt1")))
                            SqlParam = .Parameters.Add("@TaxAmt2", Val(TBL.Rows(intRow)("TaxAmt2")))
                            SqlParam = .Parameters.Add("@SlNo", Val(TBL.Rows(intRow)("SlNo")))

                            .ExecuteNonQuery()
                        End With
                    Next
                    TBL = Nothing
                End If

                ' The Integer PO number becomes the String result, so 57 is returned as "57". A
                ' caller receives either this number or an error message text.
                kGenPurSave = lngPoNo
            End If
            ' The commit is reached only after the header and every child row that was sent have
            ' executed.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' A SqlException from the header, detail or tax procedure undoes the whole purchase
            ' order. Its message is then returned in place of a number.
            sqlTran.Rollback()
            Return SqlExp.Message
        Finally
            SqlComm = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            ' Finally runs on every exit path, including exceptions that are not caught here. So
            ' DisposeConnect is always called and the shared sqlTran is cleared.
            Call DisposeConnect()
        End Try

    End Function
    '<----------------------------------------------------------------------------END kGenPurSave()---------------------------------------------------->

    '<------------------------------------------------START GenPurRet()------------------------------------>
    <WebMethod(Description:="Fabric Purchase Retrieve")> Public Function GenPurRet(ByVal lngPoNo As Integer) As XmlDocument
        ' Reads one purchase order: kGenPurRet fills the shared DS, which GetXMLDoc turns into the
        ' returned XmlDocument.
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        ' DS is replaced with a fresh DataSet, so tables from an earlier call are not mixed into
        ' this result.
        DS = New DataSet
        MakeConnect()

        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "kGenPurRet"
                ' No transaction is attached, so this read runs on its own.
                .CommandType = CommandType.StoredProcedure
            End With

            With SqlComm
                SqlParam = .Parameters.Add("@PONO", Val(lngPoNo))
            End With

            ' Fill adds one table to DS for each result set the procedure returns.
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)

            Dim XmlDoc As New XmlDocument
            ' The XmlDocument created on the line above is discarded and replaced by GetXMLDoc's
            ' result.
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' Throw re-raises the original exception with its stack. Finally still calls
            ' DisposeConnect before the exception leaves the method.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    '<-----------------------------------------------END GenPurRet()---------------------------------------->
#End Region

End Class
