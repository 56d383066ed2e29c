Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Management
Imports System.Math
Imports System.Web.Services
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Woven Purchase Order"
    ''' <summary>
    ''' Runs stored procedure bWoQtyUpd for one work order on the shared connection SqlCon and
    ''' transaction sqlTran, which the caller must have opened and begun, because ADO.NET rejects a
    ''' command whose Transaction differs from the connection's pending one. It never commits or
    ''' rolls back, so the caller decides the outcome.
    ''' </summary>
    Public Function WoOrderQtyUpdate(ByVal lngWono As Long) As String    ''Qty Update
        Dim WoIdP As New SqlParameter
        Dim comm As New SqlCommand
        Dim Rowcnt As Long
        Dim ErrorMessage As String
        Dim ParWStatus As SqlParameter


        Try
            comm.Connection = SqlCon
            comm.CommandText = "bWoQtyUpd"
            comm.CommandType = CommandType.StoredProcedure
            comm.Transaction = sqlTran
            WoIdP = New SqlParameter
            ' Val turns the Long into a Double, so the parameter is added with a numeric value and
            ' its SQL type is inferred from that value.
            WoIdP = comm.Parameters.Add("@WoNo", Val(lngWono))
            comm.ExecuteNonQuery()
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        ' ErrorMessage is assigned only in the Catch, so a run that completes returns Nothing and
        ' a failed one returns the exception text.
        WoOrderQtyUpdate = ErrorMessage
    End Function

    ''' <summary>
    ''' Runs bTrimPurDtlUpdate for one purchase order with a mode flag; TrimPurchaseSave passes 0
    ''' before rewriting an existing order's rows and 1 after all detail and tax rows are written.
    ''' It uses the caller's SqlCon and sqlTran and never commits. A SqlException is caught and the
    ''' function falls through with its default False, while any other exception reaches the caller.
    ''' </summary>
    Public Function TrimPurchaseUpdate(ByVal lngPoNO As Long, ByVal [Type] As Integer) As Boolean    ''Qty Update
        Dim WoIdP As New SqlParameter
        Dim ParWStatus As SqlParameter
        Dim comm As SqlCommand
        Dim Rowcnt As Long

        DS = New DataSet
        Try
            comm = New SqlCommand
            WoIdP = New SqlParameter

            comm.Connection = SqlCon
            comm.CommandText = "bTrimPurDtlUpdate"
            comm.CommandType = CommandType.StoredProcedure
            comm.Transaction = sqlTran
            WoIdP = comm.Parameters.Add("@PONO", Val(lngPoNO))
            WoIdP = comm.Parameters.Add("@Type", Val([Type]))
            comm.ExecuteNonQuery()
            ' Set only after ExecuteNonQuery returns, so reaching this line is the only way the
            ' function yields True.
            TrimPurchaseUpdate = True
        Catch sqlEx As SqlException
        End Try
    End Function
    ''' <summary>
    ''' Same steps and return rule as TrimPurchaseUpdate, but runs bTrimPurDtlUpdateNew; it also
    ''' needs the caller's open connection and begun transaction.
    ''' </summary>
    Public Function TrimPurchaseUpdateNew(ByVal lngPoNO As Long, ByVal [Type] As Integer) As Boolean    ''Qty Update
        Dim WoIdP As New SqlParameter
        Dim ParWStatus As SqlParameter
        Dim comm As SqlCommand
        Dim Rowcnt As Long

        DS = New DataSet
        Try
            comm = New SqlCommand
            WoIdP = New SqlParameter

            comm.Connection = SqlCon
            comm.CommandText = "bTrimPurDtlUpdateNew"
            comm.CommandType = CommandType.StoredProcedure
            comm.Transaction = sqlTran
            WoIdP = comm.Parameters.Add("@PONO", Val(lngPoNO))
            WoIdP = comm.Parameters.Add("@Type", Val([Type]))
            comm.ExecuteNonQuery()
            TrimPurchaseUpdateNew = True
        Catch sqlEx As SqlException

        End Try
    End Function
    ''' <summary>
    ''' Saves a trim purchase order sent as XML: RetDataSet turns the document into tables, then the
    ''' header, detail rows and tax rows are written through stored procedures inside one
    ''' transaction opened here. The header save yields the order number that every later row is
    ''' tied to. Returns "PurNo#PoNo" on commit, "Error" when the order number is zero, or an
    ''' exception message after rollback.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Saving")> _
    Public Function TrimPurchaseSave(ByVal xmlDoc As XmlDocument) As String
        Dim Rowcnt As Long
        Dim WoIdP As New SqlParameter
        Dim Dtlrowcnt As Long
        Dim DSCnt As Long
        Dim comm As SqlCommand
        Dim ErrorMessage As String
        Dim ParWStatus, ParWOutStatus As SqlParameter
        Dim PurNo As String
        Dim PoNo As Long
        Dim ParWnewPurNo As SqlParameter


        Dim dsPur As New DataSet

        ' Parsing, MakeConnect and BeginTransaction run before either Try starts, so an exception
        ' from any of them goes straight to the caller.
        dsPur = RetDataSet(xmlDoc)
        MakeConnect()
        ' sqlTran is a class-level field that each command below, including those built in
        ' TrimPurchaseUpdate, attaches to; it must be begun before any of them runs.
        sqlTran = SqlCon.BeginTransaction

        Try

            Try
                Dim DTI As Integer
                comm = New SqlCommand
                Dim Prow As DataRow
                WoIdP = New SqlParameter
                comm.Connection = SqlCon
                comm.CommandText = "rTrimPurHdrSave_new"
                comm.CommandType = CommandType.StoredProcedure
                comm.Transaction = sqlTran
                'Fst Table Start

                Dim DTJ As Integer

                ' Only the first header row is read; if the table has no rows this throws, and the
                ' inner Catch rolls back.
                Prow = dsPur.Tables("tblTrimPurHdr").Rows(0)
                WoIdP = comm.Parameters.Add("@Finyear", Val(Prow.Item("Finyear")))
                WoIdP = comm.Parameters.Add("@PoDt", Trim(Prow.Item("PoDt")))
                WoIdP = comm.Parameters.Add("@DelDt", Trim(Prow.Item("DelDt")))
                WoIdP = comm.Parameters.Add("@PoType", Trim(Prow.Item("Potype")))
                WoIdP = comm.Parameters.Add("@VendorID", Val(Prow.Item("VendorID")))
                WoIdP = comm.Parameters.Add("@Reference", Trim(Prow.Item("Reference")))
                WoIdP = comm.Parameters.Add("@CompanyID", Val(Prow.Item("CompanyID")))
                WoIdP = comm.Parameters.Add("@PurType", Trim(Prow.Item("PurType")))
                WoIdP = comm.Parameters.Add("@BDetails", Trim(Prow.Item("BDetails")))
                WoIdP = comm.Parameters.Add("@MDetails", Trim(Prow.Item("MDetails")))
                WoIdP = comm.Parameters.Add("@PDestination", Trim(Prow.Item("PDestination")))
                WoIdP = comm.Parameters.Add("@POrigin", Trim(Prow.Item("POrigin")))
                WoIdP = comm.Parameters.Add("@FShip1", Trim(Prow.Item("FShip1")))
                WoIdP = comm.Parameters.Add("@FShip2", Trim(Prow.Item("FShip2")))
                WoIdP = comm.Parameters.Add("@FPMTBY", Trim(Prow.Item("FPMTBY")))
                WoIdP = comm.Parameters.Add("@FTerms", Trim(Prow.Item("FTerms")))
                WoIdP = comm.Parameters.Add("@FpTransmit", Trim(Prow.Item("FpTransmit")))
                WoIdP = comm.Parameters.Add("@FMode", Trim(Prow.Item("FMode")))
                WoIdP = comm.Parameters.Add("@Curr", Trim(Prow.Item("Curr")))
                WoIdP = comm.Parameters.Add("@Source", Trim(Prow.Item("Source")))
                WoIdP = comm.Parameters.Add("@ProcessPoNo", Val(Prow.Item("ProcessPoNo")))

                WoIdP = comm.Parameters.Add("@TaxID", Val(Prow.Item("TaxID")))
                WoIdP = comm.Parameters.Add("@SurPer", Val(Prow.Item("SurPer")))
                WoIdP = comm.Parameters.Add("@TaxPer", Val(Prow.Item("TaxPer")))
                WoIdP = comm.Parameters.Add("@TaxAmt", Val(Prow.Item("TaxAmt")))
                WoIdP = comm.Parameters.Add("@SurAmt", Val(Prow.Item("SurAmt")))
                WoIdP = comm.Parameters.Add("@NetAmt", Val(Prow.Item("NetAmt")))
                WoIdP = comm.Parameters.Add("@Remarks", Trim(Prow.Item("Remarks")))
                WoIdP = comm.Parameters.Add("@TotAmt", Val(Prow.Item("TotAmt")))
                WoIdP = comm.Parameters.Add("@ToUnit", Val(Prow.Item("ToUnit")))
                WoIdP = comm.Parameters.Add("@Type", Trim(Prow.Item("Type")))
                WoIdP = comm.Parameters.Add("@OrderID", Val(Prow.Item("OrderID")))
                WoIdP = comm.Parameters.Add("@ExRate", Val(Prow.Item("ExRate")))
                WoIdP = comm.Parameters.Add("@OpType", Trim(Prow.Item("OpType")))
                WoIdP = comm.Parameters.Add("@OtherTaxCap", Trim(Prow.Item("OtherTaxCap")))
                WoIdP = comm.Parameters.Add("@OtherTaxAmt", Val(Prow.Item("OtherTaxAmt")))
                WoIdP = comm.Parameters.Add("@AdjCap", Trim(Prow.Item("AdjCap")))
                WoIdP = comm.Parameters.Add("@RndAmt", Val(Prow.Item("RndAmt")))
                WoIdP = comm.Parameters.Add("@SampleNO", Val(Prow.Item("SampleNO")))
                WoIdP = comm.Parameters.Add("@ProcPurNo", Trim(Prow.Item("ProcPurNo")))
                WoIdP = comm.Parameters.Add("@ProcPoNo", Val(Prow.Item("ProcPoNo")))
                WoIdP = comm.Parameters.Add("@ETA", Trim(Prow.Item("ETA")))
                WoIdP = comm.Parameters.Add("@ETD", Trim(Prow.Item("ETD")))
                WoIdP = comm.Parameters.Add("@PartShip", Trim(Prow.Item("PartShip")))
                WoIdP = comm.Parameters.Add("@TranShip", Trim(Prow.Item("TranShip")))
                WoIdP = comm.Parameters.Add("@ExcessQty", Trim(Prow.Item("ExcessQty")))
                WoIdP = comm.Parameters.Add("@DrawBack", Trim(Prow.Item("DrawBack")))
                WoIdP = comm.Parameters.Add("@BankID", Val(Prow.Item("BankID")))
                WoIdP = comm.Parameters.Add("@TestRpt", Trim(Prow.Item("TestRpt")))
                WoIdP = comm.Parameters.Add("@EntryId", Trim(Prow.Item("EntryId")))
                WoIdP = comm.Parameters.Add("@ToSupp", Trim(Prow.Item("ToSupp")))
                WoIdP = comm.Parameters.Add("@Process", Trim(Prow.Item("Process")))


                ' @PONo is InputOutput: for an existing order it carries the number in, and for a
                ' new order the procedure writes the generated number back, read after
                ' ExecuteNonQuery.
                WoIdP = comm.Parameters.Add("@PONo", Val(Prow.Item("PONo")))
                WoIdP.Direction = ParameterDirection.InputOutput
                WoIdP.SqlDbType = SqlDbType.Int


                ' @PurNo starts out empty and is read back as the generated purchase number only
                ' when OpType is "New".
                ParWnewPurNo = comm.Parameters.Add("@PurNo", "")
                ParWnewPurNo.Direction = ParameterDirection.InputOutput
                ParWnewPurNo.SqlDbType = SqlDbType.VarChar
                comm.ExecuteNonQuery()

                Dim Dtl As DataTable
                Dim j As Integer
                Dim TaxDtl As DataTable
                Dim k As Integer

                ' Only OpType "New" takes both numbers from the output parameters; any other value
                ' treats the order as existing, keeps the header's PONo and calls
                ' TrimPurchaseUpdate with mode 0 before the rows are saved. For an existing order
                ' PurNo stays Nothing, so the result string begins with "#".
                If Trim(Prow.Item("OpType")) = "New" Then
                    PoNo = WoIdP.Value
                    PurNo = ParWnewPurNo.Value
                Else
                    PoNo = Val(Prow.Item("PONo"))
                    TrimPurchaseUpdate(PoNo, 0)
                End If

                Prow = Nothing

                ' A zero number, such as a header PONo that Val reads as 0, leaves nothing to
                ' attach rows to, so the else branch rolls back the header save and returns
                ' "Error".
                If PoNo <> 0 Then

                    'Details Table Saving
                    Dtl = dsPur.Tables("tblTrimPurDtl")

                    ' Each detail row gets a fresh command bound to the same transaction, so a
                    ' failure on any row rolls back the header and the rows before it.
                    For DTI = 0 To Dtl.Rows.Count - 1

                        comm = New SqlCommand
                        WoIdP = New SqlParameter

                        comm.Connection = SqlCon
                        comm.CommandText = "rTrimPurDtlSave_new"
                        comm.CommandType = CommandType.StoredProcedure
                        comm.Transaction = sqlTran

                        ' Each row's own OpType goes to the procedure, separate from the header's
                        ' OpType.
                        WoIdP = comm.Parameters.Add("@OpType", Trim(Dtl.Rows(DTI).Item("OpType")))

                        ' @PONo comes from PoNo, not from the row, so rows for a new order are
                        ' linked to the number just generated.
                        WoIdP = comm.Parameters.Add("@PONo", Val(PoNo))
                        WoIdP = comm.Parameters.Add("@TrimId", Val(Dtl.Rows(DTI).Item("TrimId")))
                        WoIdP = comm.Parameters.Add("@ALLOW", Val(Dtl.Rows(DTI).Item("ALLOW")))
                        WoIdP = comm.Parameters.Add("@nQty", Val(Dtl.Rows(DTI).Item("nQty")))
                        WoIdP = comm.Parameters.Add("@nRate", Val(Dtl.Rows(DTI).Item("nRate")))
                        WoIdP = comm.Parameters.Add("@Amount", Val(Dtl.Rows(DTI).Item("Amount")))
                        WoIdP = comm.Parameters.Add("@Unit", Trim(Dtl.Rows(DTI).Item("Unit")))
                        WoIdP = comm.Parameters.Add("@SDelDt", Trim(Dtl.Rows(DTI).Item("SDelDt")))
                        WoIdP = comm.Parameters.Add("@SpNo", Val(Dtl.Rows(DTI).Item("SpNo")))

                        WoIdP = comm.Parameters.Add("@POSLNO", Val(Dtl.Rows(DTI).Item("POSLNO")))

                        WoIdP = comm.Parameters.Add("@ActConvQty", Val(Dtl.Rows(DTI).Item("ActConvQty")))
                        WoIdP = comm.Parameters.Add("@FstConvQty", Val(Dtl.Rows(DTI).Item("FstConvQty")))
                        WoIdP = comm.Parameters.Add("@FstUnit", Trim(Dtl.Rows(DTI).Item("FstUnit")))
                        WoIdP = comm.Parameters.Add("@FstActQty", Val(Dtl.Rows(DTI).Item("FstActQty")))
                        WoIdP = comm.Parameters.Add("@SndConvQty", Val(Dtl.Rows(DTI).Item("SndConvQty")))
                        WoIdP = comm.Parameters.Add("@SndUnit", Trim(Dtl.Rows(DTI).Item("SndUnit")))
                        WoIdP = comm.Parameters.Add("@SndActQty", Val(Dtl.Rows(DTI).Item("SndActQty")))

                        WoIdP = comm.Parameters.Add("@Color", Trim(Dtl.Rows(DTI).Item("Color")))

                        WoIdP = comm.Parameters.Add("@Remarks", Trim(Dtl.Rows(DTI).Item("Remarks")))

                        WoIdP = comm.Parameters.Add("@ASize", Trim(Dtl.Rows(DTI).Item("ASize")))

                        WoIdP = comm.Parameters.Add("@RowType", Val(Dtl.Rows(DTI).Item("RowType")))

                        comm.ExecuteNonQuery()

                    Next
                    Dtl = Nothing


                    'Taxable Dtl

                    If dsPur.Tables("tblPoTaxDtl").HasErrors = False Then
                        ' HasErrors is False when no row carries an error; if the table is absent,
                        ' the Tables lookup gives Nothing, the HasErrors call throws, and the
                        ' inner Catch rolls back.
                        TaxDtl = dsPur.Tables("tblPoTaxDtl")

                        For j = 1 To TaxDtl.Rows.Count - 1

                            comm = New SqlCommand
                            WoIdP = New SqlParameter

                            comm.Connection = SqlCon
                            comm.CommandText = "rPoTaxDtlSave"
                            comm.CommandType = CommandType.StoredProcedure
                            comm.Transaction = sqlTran

                            ' Tax rows are saved against the same PoNo as the detail rows, inside
                            ' the same transaction.
                            WoIdP = comm.Parameters.Add("@PoNo", Val(PoNo))

                            WoIdP = comm.Parameters.Add("@TaxName1", Trim(TaxDtl.Rows(j).Item("TaxName1")))
                            WoIdP = comm.Parameters.Add("@TaxName2", Trim(TaxDtl.Rows(j).Item("TaxName2")))
                            WoIdP = comm.Parameters.Add("@PoType", Trim(TaxDtl.Rows(j).Item("PoType")))
                            WoIdP = comm.Parameters.Add("@TaxPer1", Val(TaxDtl.Rows(j).Item("TaxPer1")))
                            WoIdP = comm.Parameters.Add("@TaxPer2", Val(TaxDtl.Rows(j).Item("TaxPer2")))
                            WoIdP = comm.Parameters.Add("@TaxAmt1", Val(TaxDtl.Rows(j).Item("TaxAmt1")))
                            WoIdP = comm.Parameters.Add("@TaxAmt2", Val(TaxDtl.Rows(j).Item("TaxAmt2")))
                            WoIdP = comm.Parameters.Add("@SlNo", Val(TaxDtl.Rows(j).Item("SlNo")))

                            comm.ExecuteNonQuery()

                        Next
                        TaxDtl = Nothing
                    End If
                    ' Mode 1 runs once every row is written; its Boolean result is not read, so a
                    ' SqlException caught inside it does not stop the commit that follows.
                    TrimPurchaseUpdate(PoNo, 1)
                    ' Example: PurNo "P15" and PoNo 42 give "P15#42"; for an existing order 42 the
                    ' result is "#42".
                    ErrorMessage = PurNo & "#" & PoNo
                    ' The result string is built before Commit, so if Commit throws, the Catch
                    ' below replaces it with the exception message.
                    sqlTran.Commit()

                Else
                    sqlTran.Rollback()
                    ErrorMessage = "Error"
                End If

            Catch sqlEx As SqlException
                ' Both handlers undo every write made since BeginTransaction, including the
                ' header, and return the exception text instead of the number pair.
                sqlTran.Rollback()
                ErrorMessage = sqlEx.Message
            Catch ex As Exception
                sqlTran.Rollback()
                ErrorMessage = ex.Message
            End Try

        Finally
            ' The outer Finally runs on every path that entered the Try: after commit, after
            ' either rollback, or when the inner Catch itself throws. sqlTran is then cleared, so
            ' the next save on this instance must begin a new transaction.
            DisposeConnect()
            sqlTran = Nothing
            WoIdP = Nothing
            comm = Nothing
        End Try
        ' Assigned after the Finally, so the return value is whatever the inner block last set in
        ' ErrorMessage.
        TrimPurchaseSave = ErrorMessage
    End Function
#End Region

End Class
