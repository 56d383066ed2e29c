Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one pre-costing record inside a single transaction. The first row of tblPreCostHdr
    ''' goes to bFactoryCostingHdrSave, which returns the cost numbers. Unless the operation is
    ''' Delete, each row of the fabric, trim, process, breakdown and attachment tables is then saved
    ''' against that number. On success it returns a two-element array holding the reference cost
    ''' number and then the cost number. On an uncaught failure everything is rolled back, and a
    ''' three-element array carries the exception message in its first slot, so the two outcomes
    ''' differ by array length.
    ''' </summary>
    <WebMethod(Description:="PreCosting Save")> _
    Public Function bFactoryPreCostingSave(ByVal CosttDS As DataSet, ByVal FromCosting As Integer) As String()
        ' OutCostNo and OutRefCostNo hold what the header procedure returned, and they are what
        ' the caller receives, even when CostNo is later replaced for detail saving.
        Dim OutCostNo As Integer
        Dim OutRefCostNo As Integer
        Dim SqlTran As SqlTransaction
        Dim myCmd As SqlCommand
        Dim np As New SqlParameter
        Dim np1 As New SqlParameter
        Dim ds As New DataSet
        Dim IsNoErr As Boolean = False
        ' CostNo is the key every detail row is saved under; on an edit it can differ from
        ' OutCostNo, as worked out below.
        Dim CostNo As Integer
        Dim RefCostNo As Integer
        ' Assigning a DataSet copies only the reference, so ds and CosttDS are the same object
        ' throughout.
        ds = CosttDS
        Try
            ' MakeConnect must leave SqlCon open because a transaction is begun on it immediately.
            ' If either call throws, SqlTran is still Nothing, which is why the rollback in the
            ' handler is guarded.
            MakeConnect()
            SqlTran = SqlCon.BeginTransaction
            ' With no tables at all nothing is written, the empty transaction commits, and the
            ' method returns {"0", "0"} because both output numbers keep their default of zero.
            If ds.Tables.Count <> 0 Then
                myCmd = New SqlCommand()
                np = New SqlParameter

                With myCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "bFactoryCostingHdrSave"
                    .Transaction = SqlTran
                End With
                ' Only the first header row is read. If tblPreCostHdr is absent, the name indexer
                ' yields Nothing and the resulting exception reaches the outer handler, which
                ' rolls back.
                With ds.Tables("tblPreCostHdr").Rows(0)
                    ' Parameters.Add(name, value) infers the SQL type from the value, so Trim
                    ' fields are sent as strings and Val fields as floating-point numbers, since
                    ' Val returns Double. Val also reads leading digits only, so "12abc" becomes
                    ' 12 and "abc" becomes 0.
                    np = myCmd.Parameters.Add("@CostDt", CType(Trim(.Item("CostDt")), String))
                    np = myCmd.Parameters.Add("@EnqNo", Trim(.Item("EnqNo")))
                    np = myCmd.Parameters.Add("@EnqDt", Trim(.Item("EnqDt")))
                    np = myCmd.Parameters.Add("@CostSize", Trim(.Item("CostSize")))
                    np = myCmd.Parameters.Add("@OrderType", Trim(.Item("OrderType")))
                    np = myCmd.Parameters.Add("@GarmentId", Val(.Item("GarmentId")))
                    np = myCmd.Parameters.Add("@SeasonId", Val(.Item("SeasonId")))
                    np = myCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    np = myCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    np = myCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    np = myCmd.Parameters.Add("@ArrivedPrice_Factory", Val(.Item("ArrivedPrice_Factory")))
                    np = myCmd.Parameters.Add("@TargetPrice_Factory", Val(.Item("TargetPrice_Factory")))
                    np = myCmd.Parameters.Add("@ArrivedPrice_Buyer ", Val(.Item("ArrivedPrice_Buyer")))
                    np = myCmd.Parameters.Add("@TargetPrice_Buyer", Val(.Item("TargetPrice_Buyer")))
                    np = myCmd.Parameters.Add("@ArrivedPrice_PaidByQuasanix ", Val(.Item("ArrivedPrice_PaidByQuasanix")))
                    np = myCmd.Parameters.Add("@Orderno", Trim(.Item("Orderno")))
                    np = myCmd.Parameters.Add("@Style", Trim(.Item("Style")))
                    np = myCmd.Parameters.Add("@FabricCost ", Val(.Item("FabricCost")))
                    np = myCmd.Parameters.Add("@TrimCost", Val(.Item("TrimCost")))
                    np = myCmd.Parameters.Add("@ProcessCost", Val(.Item("ProcessCost")))
                    np = myCmd.Parameters.Add("@ProfitPer", Val(.Item("ProfitPer")))
                    np = myCmd.Parameters.Add("@Profit", Val(.Item("Profit")))
                    np = myCmd.Parameters.Add("@Qty", Val(.Item("Qty")))
                    np = myCmd.Parameters.Add("@Qty_UOMId", Val(.Item("Qty_UOMId")))
                    np = myCmd.Parameters.Add("@Fabric", Trim(.Item("Fabric")))
                    np = myCmd.Parameters.Add("@Status", Trim(.Item("Status")))
                    np = myCmd.Parameters.Add("@WithGSP", Trim(.Item("WithGSP")))
                    np = myCmd.Parameters.Add("@Merch_UserId", Val(.Item("Merch_UserId")))
                    np = myCmd.Parameters.Add("@App_UserId", Val(.Item("App_UserId")))
                    np = myCmd.Parameters.Add("@AppFlag", Trim(.Item("AppFlag")))
                    np = myCmd.Parameters.Add("@AppDt", Trim(.Item("AppDt")))
                    np = myCmd.Parameters.Add("@AppMode", Trim(.Item("AppMode")))
                    np = myCmd.Parameters.Add("@FinYear", Val(.Item("FinYear")))
                    np = myCmd.Parameters.Add("@Fabric_AllowPer", Val(.Item("Fabric_AllowPer")))
                    np = myCmd.Parameters.Add("@Group1_FGTotal", Val(.Item("Group1_FGTotal")))
                    np = myCmd.Parameters.Add("@Group2_FGTotal", Val(.Item("Group2_FGTotal")))
                    np = myCmd.Parameters.Add("@Group3_FGTotal", Val(.Item("Group3_FGTotal")))
                    np = myCmd.Parameters.Add("@Group4_FGTotal", Val(.Item("Group4_FGTotal")))
                    np = myCmd.Parameters.Add("@Group1_FNTotal", Val(.Item("Group1_FNTotal")))
                    np = myCmd.Parameters.Add("@Group2_FNTotal", Val(.Item("Group2_FNTotal")))
                    np = myCmd.Parameters.Add("@Group3_FNTotal", Val(.Item("Group3_FNTotal")))
                    np = myCmd.Parameters.Add("@Group4_FNTotal", Val(.Item("Group4_FNTotal")))
                    np = myCmd.Parameters.Add("@Trims_GTotal", Val(.Item("Trims_GTotal")))
                    np = myCmd.Parameters.Add("@Trims_NTotal", Val(.Item("Trims_NTotal")))
                    np = myCmd.Parameters.Add("@Trims_AllowPer", Val(.Item("Trims_AllowPer")))
                    np = myCmd.Parameters.Add("@Process_GTotal", Val(.Item("Process_GTotal")))
                    np = myCmd.Parameters.Add("@Process_NTotal", Val(.Item("Process_NTotal")))
                    np = myCmd.Parameters.Add("@Process_AllowPer", Val(.Item("Process_AllowPer")))
                    np = myCmd.Parameters.Add("@Created_UserId", Val(.Item("Created_UserId")))
                    np = myCmd.Parameters.Add("@Modify_UserId", Val(.Item("Modify_UserId")))
                    np = myCmd.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    np = myCmd.Parameters.Add("@AdjOper", Trim(.Item("AdjOper")))
                    np = myCmd.Parameters.Add("@AdjValue", Val(.Item("AdjValue")))
                    np = myCmd.Parameters.Add("@Amended", Trim(.Item("Amended")))
                    np = myCmd.Parameters.Add("@CnfGroup", Trim(.Item("CnfGroup")))
                    np = myCmd.Parameters.Add("@ImageId", Val(.Item("ImageId")))
                    np = myCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    np = myCmd.Parameters.Add("@DivId", Val(.Item("DivId")))
                    ' FromCosting comes from the method argument rather than the header row. It
                    ' also decides below which cost number the detail rows use on an edit.
                    np = myCmd.Parameters.Add("@FromCosting", Val(FromCosting))
                    np = myCmd.Parameters.Add("@Approved", Trim(.Item("Approved")))
                    np = myCmd.Parameters.Add("@FinFactoryPrice", Val(.Item("FinFactoryPrice")))
                    np = myCmd.Parameters.Add("@FactoryNameId", Val(.Item("FactoryNameId")))
                    np = myCmd.Parameters.Add("@Ref_CostNo", Val(.Item("Ref_CostNo")))
                    ' np is left referring to @CostNo, the last parameter captured before
                    ' execution. Its direction and type are changed so the procedure's assigned
                    ' number can be read back, while the row's CostNo serves as the input value.
                    np = myCmd.Parameters.Add("@CostNo", Val(.Item("CostNo")))
                    np.Direction = ParameterDirection.InputOutput
                    np.SqlDbType = SqlDbType.Int
                    ' np1 is a second integer input/output parameter that is read back as the
                    ' reference cost number; its input is taken from the column CostSno.
                    np1 = myCmd.Parameters.Add("@CostsNo", Val(.Item("CostSno")))
                    np1.Direction = ParameterDirection.InputOutput
                    np1.SqlDbType = SqlDbType.Int
                    ' Runs the header save. Nothing is committed until every detail save in this
                    ' method has also succeeded.
                    myCmd.ExecuteNonQuery()
                    ' If the procedure leaves the output null, this cast throws, control goes to
                    ' the outer handler, and the header save is rolled back.
                    CostNo = CType(np.Value, Integer)
                    RefCostNo = CType(np1.Value, Integer)
                    OutCostNo = CostNo
                    OutRefCostNo = RefCostNo
                    ' On an edit, FromCosting decides the detail key: with 1 the procedure's
                    ' output is kept, otherwise the number supplied in the header row is used. For
                    ' example, if the row carries CostNo 120 and the procedure returns 130,
                    ' details go under 130 when FromCosting is 1 and under 120 otherwise. The
                    ' caller receives 130 either way. For every other operation the output value
                    ' is used.
                    If Trim(ds.Tables("tblPreCostHdr").Rows(0).Item("Optype")) = "Edit" Then
                        If FromCosting = 1 Then
                            CostNo = OutCostNo
                        Else
                            CostNo = Val(ds.Tables("tblPreCostHdr").Rows(0).Item("CostNo"))
                        End If
                    End If

                End With

                ' A Delete saves only the header, and all detail tables in the DataSet are
                ' ignored.
                If Trim(ds.Tables("tblPreCostHdr").Rows(0).Item("Optype")) <> "Delete" Then
                    ' Each detail block catches only NullReferenceException. When a table is
                    ' absent, the name indexer returns Nothing and the Rows access throws, so that
                    ' block is skipped while the rest of the save continues. Any other exception
                    ' escapes to the outer handler and rolls back everything, including rows
                    ' already saved.
                    Try
                        If ds.Tables("tblPreCostFabricDtl").Rows.Count <> 0 Then
                            With ds.Tables("tblPreCostFabricDtl")
                                Dim i As Integer
                                For i = 0 To .Rows.Count - 1
                                    ' A fresh command per row keeps one row's parameters out of
                                    ' the next call. Every command is bound to the same connection
                                    ' and transaction, so all rows commit or roll back together
                                    ' with the header.
                                    myCmd = New SqlCommand
                                    np = New SqlParameter
                                    myCmd.Connection = SqlCon
                                    myCmd.CommandText = "bFactoryCostFabricDtlSave"
                                    myCmd.CommandType = CommandType.StoredProcedure
                                    myCmd.Transaction = SqlTran
                                    ' CostNo passes through Val, so the integer key is sent as a
                                    ' Double like the other numeric fields.
                                    np = myCmd.Parameters.Add("@CostNo", Val(CostNo))
                                    np = myCmd.Parameters.Add("@FabId", Val(.Rows(i).Item("FabId")))
                                    np = myCmd.Parameters.Add("@Cons", Val(.Rows(i).Item("Cons")))
                                    np = myCmd.Parameters.Add("@Cons_UOMId", Val(.Rows(i).Item("Cons_UOMId")))
                                    np = myCmd.Parameters.Add("@Rate", Val(.Rows(i).Item("Rate")))
                                    np = myCmd.Parameters.Add("@Rate_UOMId", Val(.Rows(i).Item("Rate_UOMId")))
                                    np = myCmd.Parameters.Add("@Currc", Trim(.Rows(i).Item("Currc")))
                                    np = myCmd.Parameters.Add("@Cost_Dzn", Val(.Rows(i).Item("Cost_Dzn")))
                                    np = myCmd.Parameters.Add("@MainFabric", Trim(.Rows(i).Item("MainFabric")))
                                    np = myCmd.Parameters.Add("@GroupList", Trim(.Rows(i).Item("GroupList")))
                                    np = myCmd.Parameters.Add("@Source", Trim(.Rows(i).Item("Source")))
                                    np = myCmd.Parameters.Add("@SupplierId", Val(.Rows(i).Item("SupplierId")))
                                    np = myCmd.Parameters.Add("@Remarks", Trim(.Rows(i).Item("Remarks")))
                                    np = myCmd.Parameters.Add("@FromQuasanix", Val(.Rows(i).Item("FromQuasanix")))
                                    np = myCmd.Parameters.Add("@StylishId", Val(.Rows(i).Item("StylishId")))
                                    np = myCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                    ' Each row carries its own OpType, so rows of one detail table
                                    ' can be handled independently of the header's Optype.
                                    np = myCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                    myCmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch myflexp18 As System.NullReferenceException
                    End Try

                    Try
                        ' Same per-row pattern as the fabric block: one procedure call per trim
                        ' row, all keyed by CostNo and enlisted in the shared transaction.
                        If ds.Tables("tblPreCostTrimDtl").Rows.Count <> 0 Then

                            With ds.Tables("tblPreCostTrimDtl")
                                Dim i As Integer
                                For i = 0 To .Rows.Count - 1
                                    myCmd = New SqlCommand
                                    np = New SqlParameter
                                    myCmd.Connection = SqlCon
                                    myCmd.CommandText = "bFactoryCostTrimDtlSave"
                                    myCmd.CommandType = CommandType.StoredProcedure
                                    myCmd.Transaction = SqlTran
                                    np = myCmd.Parameters.Add("@CostNo", Val(CostNo))
                                    np = myCmd.Parameters.Add("@TrimId", Val(.Rows(i).Item("TrimId")))
                                    np = myCmd.Parameters.Add("@Cons", Val(.Rows(i).Item("Cons")))
                                    np = myCmd.Parameters.Add("@Cons_UOMId", Val(.Rows(i).Item("Cons_UOMId")))
                                    np = myCmd.Parameters.Add("@Rate", Val(.Rows(i).Item("Rate")))
                                    np = myCmd.Parameters.Add("@Rate_UOMId", Val(.Rows(i).Item("Rate_UOMId")))
                                    np = myCmd.Parameters.Add("@Currc", Trim(.Rows(i).Item("Currc")))
                                    np = myCmd.Parameters.Add("@Cost_Dzn", Val(.Rows(i).Item("Cost_Dzn")))
                                    np = myCmd.Parameters.Add("@Source", Trim(.Rows(i).Item("Source")))
                                    np = myCmd.Parameters.Add("@SupplierId", Val(.Rows(i).Item("SupplierId")))
                                    np = myCmd.Parameters.Add("@Remarks", Trim(.Rows(i).Item("Remarks")))
                                    np = myCmd.Parameters.Add("@FromQuasanix", Trim(.Rows(i).Item("FromQuasanix")))
                                    np = myCmd.Parameters.Add("@StylishId", Val(.Rows(i).Item("StylishId")))
                                    np = myCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                    np = myCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                    np = myCmd.Parameters.Add("@GroupList", Trim(.Rows(i).Item("GroupList")))
                                    myCmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch myflexp19 As System.NullReferenceException
                    End Try

                    Try
                        ' Process rows follow the same per-row save, keyed by CostNo.
                        If ds.Tables("tblPreCostProcessDtl").Rows.Count <> 0 Then

                            With ds.Tables("tblPreCostProcessDtl")
                                Dim i As Integer
                                For i = 0 To .Rows.Count - 1
                                    myCmd = New SqlCommand
                                    np = New SqlParameter
                                    myCmd.Connection = SqlCon
                                    myCmd.CommandText = "bFactoryCostProcessDtlSave"
                                    myCmd.CommandType = CommandType.StoredProcedure
                                    myCmd.Transaction = SqlTran
                                    np = myCmd.Parameters.Add("@CostNo", Val(CostNo))
                                    np = myCmd.Parameters.Add("@Process", Trim(.Rows(i).Item("Process")))
                                    np = myCmd.Parameters.Add("@ProdProcessId", Val(.Rows(i).Item("ProdProcessId")))
                                    np = myCmd.Parameters.Add("@Currc", Trim(.Rows(i).Item("Currc")))
                                    np = myCmd.Parameters.Add("@Cost_Dzn", Val(.Rows(i).Item("Cost_Dzn")))
                                    np = myCmd.Parameters.Add("@SupplierId", Val(.Rows(i).Item("SupplierId")))
                                    np = myCmd.Parameters.Add("@Remarks", Trim(.Rows(i).Item("Remarks")))
                                    np = myCmd.Parameters.Add("@FromQuasanix", Trim(.Rows(i).Item("FromQuasanix")))
                                    np = myCmd.Parameters.Add("@StylishId", Val(.Rows(i).Item("StylishId")))
                                    np = myCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                    np = myCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                    np = myCmd.Parameters.Add("@GroupList", Trim(.Rows(i).Item("GroupList")))
                                    myCmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch myflexp20 As System.NullReferenceException
                    End Try

                    Try
                        ' Breakdown rows carry one amount for each of Group1 to Group4, each
                        ' passed through Val so non-numeric text is sent as 0.
                        If ds.Tables("tblPreCostBreakDownDtl").Rows.Count <> 0 Then

                            With ds.Tables("tblPreCostBreakDownDtl")
                                Dim i As Integer
                                For i = 0 To .Rows.Count - 1
                                    myCmd = New SqlCommand
                                    np = New SqlParameter
                                    myCmd.Connection = SqlCon
                                    myCmd.CommandText = "bFactoryCostBreakDownDtlSave"
                                    myCmd.CommandType = CommandType.StoredProcedure
                                    myCmd.Transaction = SqlTran
                                    np = myCmd.Parameters.Add("@CostNo", Val(CostNo))
                                    np = myCmd.Parameters.Add("@CostBreakDown", Trim(.Rows(i).Item("CostBreakDown")))
                                    np = myCmd.Parameters.Add("@Currc", Trim(.Rows(i).Item("Currc")))
                                    np = myCmd.Parameters.Add("@Group1", Val(.Rows(i).Item("Group1")))
                                    np = myCmd.Parameters.Add("@Group2", Val(.Rows(i).Item("Group2")))
                                    np = myCmd.Parameters.Add("@Group3", Val(.Rows(i).Item("Group3")))
                                    np = myCmd.Parameters.Add("@Group4", Val(.Rows(i).Item("Group4")))
                                    np = myCmd.Parameters.Add("@Cost_Break_Type", Trim(.Rows(i).Item("Cost_Break_Type")))
                                    np = myCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                    np = myCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                    myCmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch myflexp21 As System.NullReferenceException
                    End Try

                    Try
                        ' The attachment table is checked with Contains first, so its absence
                        ' skips the block without relying on the NullReferenceException handler.
                        If ds.Tables.Contains("tblPreCostDocAttachDtl") Then
                            If ds.Tables("tblPreCostDocAttachDtl").Rows.Count <> 0 Then

                                With ds.Tables("tblPreCostDocAttachDtl")
                                    Dim i As Integer
                                    For i = 0 To .Rows.Count - 1
                                        myCmd = New SqlCommand
                                        np = New SqlParameter
                                        myCmd.Connection = SqlCon
                                        myCmd.CommandText = "bFactoryCostDocAttachDtlSave"
                                        myCmd.CommandType = CommandType.StoredProcedure
                                        myCmd.Transaction = SqlTran
                                        ' Only document metadata is sent: name, type, and the
                                        ' upload and modification stamps and users. No file
                                        ' content passes through this call.
                                        np = myCmd.Parameters.Add("@CostNo", Val(CostNo))
                                        np = myCmd.Parameters.Add("@DocName", Trim(.Rows(i).Item("DocName")))
                                        np = myCmd.Parameters.Add("@DocType", Trim(.Rows(i).Item("DocType")))
                                        np = myCmd.Parameters.Add("@FileUploadDt", Trim(.Rows(i).Item("FileUploadDt")))
                                        np = myCmd.Parameters.Add("@FileUploadby", Val(.Rows(i).Item("FileUploadby")))
                                        np = myCmd.Parameters.Add("@FileModifydDt", Trim(.Rows(i).Item("FileModifydDt")))
                                        np = myCmd.Parameters.Add("@FileModifyby", Val(.Rows(i).Item("FileModifyby")))
                                        np = myCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                        np = myCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                        myCmd.ExecuteNonQuery()
                                    Next
                                End With
                            End If
                        End If
                    Catch myflexp24 As System.NullReferenceException
                    End Try

                End If
            End If
            ' Commit happens only after the header and every detail row were saved; an exception
            ' anywhere earlier leads to the rollback in the handler instead.
            SqlTran.Commit()
            ' Element 0 carries the reference cost number and element 1 the cost number. The
            ' Integers are converted implicitly to their decimal string form.
            Dim myret(0 To 1) As String
            myret(0) = OutRefCostNo
            myret(1) = OutCostNo
            Return myret

        Catch ex As Exception
            ' Declaring myret1(2) creates three slots; only the first is filled and the other two
            ' stay Nothing.
            Dim myret1(2) As String
            ' The check is needed because a failure in MakeConnect or BeginTransaction leaves
            ' SqlTran unassigned.
            If SqlTran IsNot Nothing Then SqlTran.Rollback()
            myret1(0) = ex.Message
            Return myret1
        Finally
            ' Runs on both success and failure, so the connection is released after either the
            ' commit or the rollback. Setting the locals to Nothing afterwards only drops
            ' references.
            DisposeConnect()
            SqlTran = Nothing
            myCmd = Nothing
            np = Nothing
            ds = Nothing
        End Try
    End Function

End Class
