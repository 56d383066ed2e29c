Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Web method that saves one pre-costing sheet: it runs a header stored procedure, then one
    ''' stored procedure per detail row, all in a single SQL transaction. It returns a two-element
    ''' array {Sno, cno} on success or a three-element array whose first element is the error
    ''' message on failure. The BoolFactory argument is not read anywhere in the body.
    ''' </summary>
    <WebMethod(Description:="PreCosting Save")> _
    Public Function bPreCostingSave(ByVal xmlDoc As XmlDocument, ByVal BoolFactory As Boolean) As String()
        ' Values handed back to the caller: cno holds the cost number and Sno the cost serial
        ' number once the header has been saved.
        Dim cno As Integer
        Dim Sno As Integer
        ' Shared by every command below, so header and detail writes commit or roll back together.
        Dim tran As SqlTransaction
        Dim Cmd As SqlCommand
        ' Reused for each parameter added; after the header loop it ends up holding @CostNo, whose
        ' returned value is read later.
        Dim paramout As New SqlParameter
        Dim Retstring() As String
        Dim dsPreCosting As New DataSet
        ' Nothing in this method sets this to True, so the check on it after the header save
        ' always passes.
        Dim BoolInsert As Boolean = False
        ' CostNo is the key stamped onto every detail row, and CostSno is the matching serial
        ' number. Both come from the database for new sheets and from the incoming header
        ' otherwise.
        Dim CostNo As Integer
        Dim CostSno As Integer
        ' Keeps the @CostsNo parameter so its value can be read after execution.
        Dim paramSno As New SqlParameter
        ' Runs outside the Try block, so a failure to convert the XML reaches the caller as a SOAP
        ' fault rather than as the error array.
        dsPreCosting = cnvtToDs(xmlDoc)
        Try
            ' MakeConnect must open SqlCon before BeginTransaction; if either call throws, tran
            ' stays Nothing and the Catch skips the rollback.
            MakeConnect()
            tran = SqlCon.BeginTransaction()
            ' With no tables, nothing is executed and the empty transaction commits. cno and Sno
            ' keep their default 0, so the caller gets {"0","0"}.
            If dsPreCosting.Tables.Count <> 0 Then
            Cmd = New SqlCommand
            paramout = New SqlParameter
            ' Every command must name the same transaction as the connection, or SqlClient rejects
            ' the execution while a transaction is pending.
            With Cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "bPreCostingHdrSave"
                .Transaction = tran
            End With
            ' Only the first row of tblPreCostHdr is used; any further header rows are ignored.
            With dsPreCosting.Tables("tblPreCostHdr").Rows(0)
                ' Add(name, value) infers the SQL type from the .NET value. Trim gives strings,
                ' and Val gives Doubles, for example Val("12.5kg") is 12.5 and Val("") is 0, so
                ' non-numeric text becomes 0 instead of failing.
                paramout = Cmd.Parameters.Add("@CostDt", Trim(.Item("CostDt")))
                paramout = Cmd.Parameters.Add("@EnqNo", Trim(.Item("EnqNo")))
                paramout = Cmd.Parameters.Add("@EnqDt", Trim(.Item("EnqDt")))
                paramout = Cmd.Parameters.Add("@CostSize", Trim(.Item("CostSize")))
                paramout = Cmd.Parameters.Add("@OrderType", Trim(.Item("OrderType")))
                paramout = Cmd.Parameters.Add("@GarmentId", Val(.Item("GarmentId")))
                paramout = Cmd.Parameters.Add("@SeasonId", Val(.Item("SeasonId")))
                paramout = Cmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                paramout = Cmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                paramout = Cmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                paramout = Cmd.Parameters.Add("@ArrivedPrice_Factory", Val(.Item("ArrivedPrice_Factory")))
                paramout = Cmd.Parameters.Add("@TargetPrice_Factory", Val(.Item("TargetPrice_Factory")))
                paramout = Cmd.Parameters.Add("@ArrivedPrice_Buyer ", Val(.Item("ArrivedPrice_Buyer")))
                paramout = Cmd.Parameters.Add("@TargetPrice_Buyer", Val(.Item("TargetPrice_Buyer")))
                paramout = Cmd.Parameters.Add("@ArrivedPrice_PaidByQuasanix ", Val(.Item("ArrivedPrice_PaidByQuasanix")))
                paramout = Cmd.Parameters.Add("@Orderno", Trim(.Item("Orderno")))
                paramout = Cmd.Parameters.Add("@Style", Trim(.Item("Style")))
                paramout = Cmd.Parameters.Add("@FabricCost ", Val(.Item("FabricCost")))
                paramout = Cmd.Parameters.Add("@TrimCost", Val(.Item("TrimCost")))
                paramout = Cmd.Parameters.Add("@ProcessCost", Val(.Item("ProcessCost")))
                paramout = Cmd.Parameters.Add("@ProfitPer", Val(.Item("ProfitPer")))
                paramout = Cmd.Parameters.Add("@Profit", Val(.Item("Profit")))
                paramout = Cmd.Parameters.Add("@Qty", Val(.Item("Qty")))
                paramout = Cmd.Parameters.Add("@Qty_UOMId", Val(.Item("Qty_UOMId")))
                paramout = Cmd.Parameters.Add("@Fabric", Trim(.Item("Fabric")))
                paramout = Cmd.Parameters.Add("@Status", Trim(.Item("Status")))
                paramout = Cmd.Parameters.Add("@WithGSP", Trim(.Item("WithGSP")))
                paramout = Cmd.Parameters.Add("@Merch_UserId", Val(.Item("Merch_UserId")))
                paramout = Cmd.Parameters.Add("@App_UserId", Val(.Item("App_UserId")))
                paramout = Cmd.Parameters.Add("@AppFlag", Trim(.Item("AppFlag")))
                paramout = Cmd.Parameters.Add("@AppDt", Trim(.Item("AppDt")))
                paramout = Cmd.Parameters.Add("@AppMode", Trim(.Item("AppMode")))
                paramout = Cmd.Parameters.Add("@FinYear", Val(.Item("FinYear")))
                paramout = Cmd.Parameters.Add("@Fabric_AllowPer", Val(.Item("Fabric_AllowPer")))
                paramout = Cmd.Parameters.Add("@Group1_FGTotal", Val(.Item("Group1_FGTotal")))
                paramout = Cmd.Parameters.Add("@Group2_FGTotal", Val(.Item("Group2_FGTotal")))
                paramout = Cmd.Parameters.Add("@Group3_FGTotal", Val(.Item("Group3_FGTotal")))
                paramout = Cmd.Parameters.Add("@Group4_FGTotal", Val(.Item("Group4_FGTotal")))
                paramout = Cmd.Parameters.Add("@Group1_FNTotal", Val(.Item("Group1_FNTotal")))
                paramout = Cmd.Parameters.Add("@Group2_FNTotal", Val(.Item("Group2_FNTotal")))
                paramout = Cmd.Parameters.Add("@Group3_FNTotal", Val(.Item("Group3_FNTotal")))
                paramout = Cmd.Parameters.Add("@Group4_FNTotal", Val(.Item("Group4_FNTotal")))
                paramout = Cmd.Parameters.Add("@Trims_GTotal", Val(.Item("Trims_GTotal")))
                paramout = Cmd.Parameters.Add("@Trims_NTotal", Val(.Item("Trims_NTotal")))
                paramout = Cmd.Parameters.Add("@Trims_AllowPer", Val(.Item("Trims_AllowPer")))
                paramout = Cmd.Parameters.Add("@Process_GTotal", Val(.Item("Process_GTotal")))
                paramout = Cmd.Parameters.Add("@Process_NTotal", Val(.Item("Process_NTotal")))
                paramout = Cmd.Parameters.Add("@Process_AllowPer", Val(.Item("Process_AllowPer")))
                paramout = Cmd.Parameters.Add("@Created_UserId", Val(.Item("Created_UserId")))
                paramout = Cmd.Parameters.Add("@Modify_UserId", Val(.Item("Modify_UserId")))
                paramout = Cmd.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                paramout = Cmd.Parameters.Add("@AdjOper", Trim(.Item("AdjOper")))
                paramout = Cmd.Parameters.Add("@AdjValue", Val(.Item("AdjValue")))
                paramout = Cmd.Parameters.Add("@Amended", Trim(.Item("Amended")))
                paramout = Cmd.Parameters.Add("@CnfGroup", Trim(.Item("CnfGroup")))
                paramout = Cmd.Parameters.Add("@ImageId", Val(.Item("ImageId")))
                paramout = Cmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                paramout = Cmd.Parameters.Add("@DivId", Val(.Item("DivId")))
                paramout = Cmd.Parameters.Add("@FactoryNameId", Val(.Item("FactoryNameId")))
                ' The incoming CostNo is sent in and the procedure's value is read back. Forcing
                ' Int overrides the Double type inferred from Val.
                paramout = Cmd.Parameters.Add("@CostNo", Val(.Item("CostNo")))
                paramout.Direction = ParameterDirection.InputOutput
                paramout.SqlDbType = SqlDbType.Int
                ' The procedure parameter is named @CostsNo but is fed from the CostSno column; it
                ' is also two-way and Int.
                paramSno = Cmd.Parameters.Add("@CostsNo", Val(.Item("CostSno")))
                paramSno.Direction = ParameterDirection.InputOutput
                paramSno.SqlDbType = SqlDbType.Int
                ' Output parameter values become available only after execution, so they are read
                ' below and not before.
                Cmd.ExecuteNonQuery()
                ' For a "New" sheet the procedure supplies the keys. For example, if it returns 57
                ' in @CostNo and 3 in @CostsNo, then cno = 57 and Sno = 3, and the method finally
                ' returns {"3","57"}.
                If Trim(.Item("Optype")) = "New" Then
                    CostNo = CInt(paramout.Value)
                    CostSno = CInt(paramSno.Value)
                    If Not BoolInsert Then
                        cno = CostNo
                        Sno = CostSno
                    End If
                Else
                    ' For edits and deletes the caller's own numbers are kept, and the output
                    ' parameters are ignored.
                    CostNo = Val(.Item("CostNo"))
                    CostSno = Val(.Item("CostSno"))
                    cno = CostNo
                    Sno = CostSno
                End If
            End With
            ' A header marked "Delete" skips every detail section; only the header procedure runs
            ' for it.
            If Trim(dsPreCosting.Tables("tblPreCostHdr").Rows(0)("Optype")) <> "Delete" Then
                ' If tblPreCostFabricDtl is absent, the table lookup returns Nothing and .Rows
                ' raises NullReferenceException. That exception is caught and the section is
                ' skipped. Rows already executed before such an exception remain in the
                ' transaction.
                Try
                    If dsPreCosting.Tables("tblPreCostFabricDtl").Rows.Count <> 0 Then
                        With dsPreCosting.Tables("tblPreCostFabricDtl")
                            ' Each row gets a fresh command because parameters are added, not
                            ' replaced, and reusing Cmd would duplicate names.
                            For k As Integer = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                paramout = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "bPreCostFabricDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = tran
                                End With
                                ' Each detail row is tied to the header through CostNo, which for
                                ' new sheets is the number just generated, not anything from the
                                ' detail XML.
                                paramout = Cmd.Parameters.Add("@CostNo", Val(CostNo))
                                paramout = Cmd.Parameters.Add("@FabId", Val(.Rows(k).Item("FabId")))
                                paramout = Cmd.Parameters.Add("@Cons", Val(.Rows(k).Item("Cons")))
                                paramout = Cmd.Parameters.Add("@Cons_UOMId", Val(.Rows(k).Item("Cons_UOMId")))
                                paramout = Cmd.Parameters.Add("@Rate", Val(.Rows(k).Item("Rate")))
                                paramout = Cmd.Parameters.Add("@Rate_UOMId", Val(.Rows(k).Item("Rate_UOMId")))
                                paramout = Cmd.Parameters.Add("@Currc", Trim(.Rows(k).Item("Currc")))
                                paramout = Cmd.Parameters.Add("@Cost_Dzn", Val(.Rows(k).Item("Cost_Dzn")))
                                paramout = Cmd.Parameters.Add("@MainFabric", Trim(.Rows(k).Item("MainFabric")))
                                paramout = Cmd.Parameters.Add("@GroupList", Trim(.Rows(k).Item("GroupList")))
                                paramout = Cmd.Parameters.Add("@Source", Trim(.Rows(k).Item("Source")))
                                paramout = Cmd.Parameters.Add("@SupplierId", Val(.Rows(k).Item("SupplierId")))
                                paramout = Cmd.Parameters.Add("@Remarks", Trim(.Rows(k).Item("Remarks")))
                                paramout = Cmd.Parameters.Add("@FromQuasanix", Val(.Rows(k).Item("FromQuasanix")))
                                paramout = Cmd.Parameters.Add("@StylishId", Val(.Rows(k).Item("StylishId")))
                                ' Slno and OpType are passed per row, so each detail row carries
                                ' its own operation code independently of the header's Optype.
                                paramout = Cmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                paramout = Cmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nulex As System.NullReferenceException
                End Try
                ' Trim details follow the same per-row pattern with bPreCostTrimDtlSave; a missing
                ' table is skipped through the caught NullReferenceException.
                Try
                    If dsPreCosting.Tables("tblPreCostTrimDtl").Rows.Count <> 0 Then
                        With dsPreCosting.Tables("tblPreCostTrimDtl")
                            For k As Integer = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                paramout = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "bPreCostTrimDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = tran
                                End With
                                ' Same header key as the fabric rows, so all detail tables share
                                ' one CostNo within this call.
                                paramout = Cmd.Parameters.Add("@CostNo", Val(CostNo))
                                paramout = Cmd.Parameters.Add("@TrimId", Val(.Rows(k).Item("TrimId")))
                                paramout = Cmd.Parameters.Add("@Cons", Val(.Rows(k).Item("Cons")))
                                paramout = Cmd.Parameters.Add("@Cons_UOMId", Val(.Rows(k).Item("Cons_UOMId")))
                                paramout = Cmd.Parameters.Add("@Rate", Val(.Rows(k).Item("Rate")))
                                paramout = Cmd.Parameters.Add("@Rate_UOMId", Val(.Rows(k).Item("Rate_UOMId")))
                                paramout = Cmd.Parameters.Add("@Currc", Trim(.Rows(k).Item("Currc")))
                                paramout = Cmd.Parameters.Add("@Cost_Dzn", Val(.Rows(k).Item("Cost_Dzn")))
                                paramout = Cmd.Parameters.Add("@Source", Trim(.Rows(k).Item("Source")))
                                paramout = Cmd.Parameters.Add("@SupplierId", Val(.Rows(k).Item("SupplierId")))
                                paramout = Cmd.Parameters.Add("@Remarks", Trim(.Rows(k).Item("Remarks")))
                                paramout = Cmd.Parameters.Add("@FromQuasanix", Trim(.Rows(k).Item("FromQuasanix")))
                                paramout = Cmd.Parameters.Add("@StylishId", Val(.Rows(k).Item("StylishId")))
                                paramout = Cmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                paramout = Cmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                paramout = Cmd.Parameters.Add("@GroupList", Trim(.Rows(k).Item("GroupList")))
                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nulex As System.NullReferenceException
                End Try
                ' Process details are saved with bPreCostProcessDtlSave, one call per row, inside
                ' the same transaction.
                Try
                    If dsPreCosting.Tables("tblPreCostProcessDtl").Rows.Count <> 0 Then
                        With dsPreCosting.Tables("tblPreCostProcessDtl")
                            For k As Integer = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                paramout = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "bPreCostProcessDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = tran
                                End With
                                paramout = Cmd.Parameters.Add("@CostNo", Val(CostNo))
                                paramout = Cmd.Parameters.Add("@Process", Trim(.Rows(k).Item("Process")))
                                paramout = Cmd.Parameters.Add("@ProdProcessId", Val(.Rows(k).Item("ProdProcessId")))
                                paramout = Cmd.Parameters.Add("@Currc", Trim(.Rows(k).Item("Currc")))
                                paramout = Cmd.Parameters.Add("@Cost_Dzn", Val(.Rows(k).Item("Cost_Dzn")))
                                paramout = Cmd.Parameters.Add("@SupplierId", Val(.Rows(k).Item("SupplierId")))
                                paramout = Cmd.Parameters.Add("@Remarks", Trim(.Rows(k).Item("Remarks")))
                                paramout = Cmd.Parameters.Add("@FromQuasanix", Trim(.Rows(k).Item("FromQuasanix")))
                                paramout = Cmd.Parameters.Add("@StylishId", Val(.Rows(k).Item("StylishId")))
                                paramout = Cmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                paramout = Cmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                paramout = Cmd.Parameters.Add("@GroupList", Trim(.Rows(k).Item("GroupList")))
                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nulex As System.NullReferenceException
                End Try
                ' Break-down rows carry four group amounts per line; each row goes to
                ' bPreCostBreakDownDtlSave.
                Try
                    If dsPreCosting.Tables("tblPreCostBreakDownDtl").Rows.Count <> 0 Then
                        With dsPreCosting.Tables("tblPreCostBreakDownDtl")
                            For k As Integer = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                paramout = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "bPreCostBreakDownDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = tran
                                End With
                                paramout = Cmd.Parameters.Add("@CostNo", Val(CostNo))
                                paramout = Cmd.Parameters.Add("@CostBreakDown", Trim(.Rows(k).Item("CostBreakDown")))
                                paramout = Cmd.Parameters.Add("@Currc", Trim(.Rows(k).Item("Currc")))
                                ' Val turns empty or non-numeric group values into 0 before they
                                ' are sent.
                                paramout = Cmd.Parameters.Add("@Group1", Val(.Rows(k).Item("Group1")))
                                paramout = Cmd.Parameters.Add("@Group2", Val(.Rows(k).Item("Group2")))
                                paramout = Cmd.Parameters.Add("@Group3", Val(.Rows(k).Item("Group3")))
                                paramout = Cmd.Parameters.Add("@Group4", Val(.Rows(k).Item("Group4")))
                                paramout = Cmd.Parameters.Add("@Cost_Break_Type", Trim(.Rows(k).Item("Cost_Break_Type")))
                                paramout = Cmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                paramout = Cmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nulex As System.NullReferenceException
                End Try
                ' Unlike the sections above, this one checks Contains first, so a missing
                ' attachment table is skipped without raising an exception.
                Try
                    If dsPreCosting.Tables.Contains("tblPreCostDocAttachDtl") Then
                        If dsPreCosting.Tables("tblPreCostDocAttachDtl").Rows.Count <> 0 Then
                            With dsPreCosting.Tables("tblPreCostDocAttachDtl")
                                For k As Integer = 0 To .Rows.Count - 1
                                    Cmd = New SqlCommand
                                    paramout = New SqlParameter
                                    With Cmd
                                        .Connection = SqlCon
                                        .CommandText = "bPreCostDocAttachDtlSave"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = tran
                                    End With
                                    ' Only attachment metadata (names, types, dates, user ids) is
                                    ' passed; no file content is sent here.
                                    paramout = Cmd.Parameters.Add("@CostNo", Val(CostNo))
                                    paramout = Cmd.Parameters.Add("@DocName", Trim(.Rows(k).Item("DocName")))
                                    paramout = Cmd.Parameters.Add("@DocType", Trim(.Rows(k).Item("DocType")))
                                    paramout = Cmd.Parameters.Add("@FileUploadDt", Trim(.Rows(k).Item("FileUploadDt")))
                                    paramout = Cmd.Parameters.Add("@FileUploadby", Val(.Rows(k).Item("FileUploadby")))
                                    paramout = Cmd.Parameters.Add("@FileModifydDt", Trim(.Rows(k).Item("FileModifydDt")))
                                    paramout = Cmd.Parameters.Add("@FileModifyby", Val(.Rows(k).Item("FileModifyby")))
                                    paramout = Cmd.Parameters.Add("@Slno", Val(.Rows(k).Item("Slno")))
                                    paramout = Cmd.Parameters.Add("@OpType", Trim(.Rows(k).Item("OpType")))
                                    Cmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    End If
                Catch nulex As System.NullReferenceException
                End Try
            End If
            ' Trimmed and lower-cased, so "Y" and " y " also count. This step runs for every
            ' Optype, including "Delete".
            If Trim(LCase(dsPreCosting.Tables("tblPreCostHdr").Rows(0)("AppFlag"))) = "y" Then
                ' Amendedcount is compared as a number, so the factory save only happens for a
                ' sheet whose count is 0.
                If Trim(LCase(dsPreCosting.Tables("tblPreCostHdr").Rows(0)("Amendedcount"))) = 0 Then
                    ' Writes cno into the CostSno column and Sno into the Costno column of the
                    ' header row before the dataset is handed on.
                    dsPreCosting.Tables("tblPreCostHdr").Rows(0)("CostSno") = cno
                    dsPreCosting.Tables("tblPreCostHdr").Rows(0)("Costno") = Sno
                    ' Marks the edited row as unchanged so the dataset passed on shows no pending
                    ' row changes.
                    dsPreCosting.AcceptChanges()
                    ' Called while tran is still open and before the commit; if it throws, the
                    ' Catch rolls back everything saved above.
                    bFactoryPreCostingSave(dsPreCosting, 1)
                End If
            End If
            End If
            ' Commit happens only after the header, all detail rows and the optional factory save
            ' have succeeded.
            tran.Commit()
            ' Integers are converted to strings on assignment; index 0 is the serial number and
            ' index 1 is the cost number.
            Dim Str(1) As String
            Str(0) = Sno
            Str(1) = cno
            bPreCostingSave = Str
        Catch ex As Exception
            ' Failure returns three elements, with only index 0 (the exception message) filled.
            ' Callers can tell success from failure by array length, 2 against 3.
            Dim strErr(2) As String
            ' tran is Nothing when the connection or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If tran IsNot Nothing Then tran.Rollback()
            strErr(0) = ex.Message
            bPreCostingSave = strErr
        Finally
            ' Runs on both success and failure, so the connection opened by MakeConnect is
            ' released on every exit path from the Try block.
            DisposeConnect()
            tran = Nothing
            Cmd = Nothing
            paramout = Nothing
            dsPreCosting = Nothing
        End Try
    End Function
End Class
