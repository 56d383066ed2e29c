Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class WovenService
    Inherits Global.System.Web.Services.WebService

    ''' <summary>
    ''' Saves one fabric unit return as a header plus detail rows in a single transaction on the
    ''' shared SqlCon and sqlTran fields. RetDataSet turns the XML into a DataSet,
    ''' VFabUnitRetHdrSave saves the header and VFabUnitRetDtlSave saves each detail row, with
    ''' VFabUnitRetUpdDtl called around them. On success it returns "RetNo~RetSno", for example
    ''' "45~2". If a SqlException is raised, the transaction is rolled back and the message is
    ''' returned. If the DataSet has no tables, nothing is written and Nothing is returned.
    ''' </summary>
    <WebMethod(Description:="Fabric Unit Return Save")> _
    Public Function VFabUnitRetSave(ByVal xmlDoc As XmlDocument, ByVal type As String) As String

        Dim SqlCmd As SqlCommand
        Dim SaveDt As DataSet
        Dim sp_rd As SqlParameter

        Dim Trans_Ref As String
        Dim RetNoPrm As SqlParameter
        Dim Sno As SqlParameter
        Dim DTabMain As DataTable
        Dim iLop As Integer
        Dim i_res As Integer
        Dim RetNo As Integer
        Dim RetSno As Integer
        Dim nRefno As Long
        sp_rd = New SqlParameter
        Sno = New SqlParameter
        SaveDt = New DataSet("tblFabUnitRet")

        SaveDt = RetDataSet(xmlDoc)
        MakeConnect()
        ' MakeConnect and BeginTransaction run before the Try, so a failure in either goes to the
        ' caller instead of becoming a returned message.
        sqlTran = SqlCon.BeginTransaction
        Try

            If SaveDt.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand

                sp_rd = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "VFabUnitRetHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first header row is read, so any further rows in tblFabUnitRetHdr are
                ' ignored.
                With SaveDt.Tables("tblFabUnitRetHdr").Rows(0)
                    ' RetNo and RetSno are InputOutput so the procedure can send back the numbers
                    ' it assigns. Val turns "45" into 45 and blank or non-numeric text into 0.
                    ' SqlDbType is then set to Int instead of the Double that Val yields.
                    RetNoPrm = SqlCmd.Parameters.Add("@RetNo", Val(.Item("RetNo")))
                    RetNoPrm.Direction = ParameterDirection.InputOutput
                    RetNoPrm.SqlDbType = SqlDbType.Int
                    Sno = SqlCmd.Parameters.Add("@RetSno", Val(.Item("RetSno")))
                    Sno.Direction = ParameterDirection.InputOutput
                    Sno.SqlDbType = SqlDbType.Int

                    sp_rd = SqlCmd.Parameters.Add("@RetDt", Trim(.Item("RetDt")))
                    sp_rd = SqlCmd.Parameters.Add("@DcNo", Trim(.Item("DcNo")))
                    sp_rd = SqlCmd.Parameters.Add("@DcDt", Trim(.Item("DcDt")))
                    sp_rd = SqlCmd.Parameters.Add("@FinYear", Trim(.Item("FinYear")))
                    sp_rd = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    sp_rd = SqlCmd.Parameters.Add("@RefType", Trim(.Item("RefType")))
                    sp_rd = SqlCmd.Parameters.Add("@RefNo", Val(.Item("RefNo")))
                    sp_rd = SqlCmd.Parameters.Add("@UnitId", Val(.Item("UnitId")))
                    sp_rd = SqlCmd.Parameters.Add("@Wono", Val(.Item("Wono")))
                    sp_rd = SqlCmd.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                    sp_rd = SqlCmd.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    sp_rd = SqlCmd.Parameters.Add("@CType", Trim(.Item("CType")))
                    sp_rd = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    sp_rd = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    sp_rd = SqlCmd.Parameters.Add("@Userid", Val(.Item("Userid")))
                    sp_rd = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    Trans_Ref = Trim(.Item("OpType"))

                    ' The reference number is kept only when Type is "R" and RefType is "P". For
                    ' example, Type "R", RefType "P" and RefNo "310" give nRefno 310, and every
                    ' other combination gives 0. The string comparisons are case sensitive.
                    If Trim(.Item("Type")) = "R" And Trim(.Item("RefType")) = "P" Then
                        nRefno = Val(.Item("RefNo"))
                    Else
                        nRefno = 0
                    End If

                    ' For any operation other than New, the existing return is passed to
                    ' VFabUnitRetUpdDtl with flag 1 before the header procedure runs. The numbers
                    ' come from the XML, not from the output parameters.
                    If Trim(.Item("OpType")) <> "New" Then
                        RetNo = Val(.Item("RetNo"))
                        RetSno = Val(.Item("RetSno"))
                        VFabUnitRetUpdDtl(RetNo, nRefno, 1)
                    End If

                    SqlCmd.ExecuteNonQuery()

                    ' Only a new return takes its numbers from the output parameters. After
                    ' ExecuteNonQuery their Value holds what the procedure set, and it is
                    ' converted implicitly to Integer.
                    If Trim(.Item("OpType")) = "New" Then
                        RetNo = RetNoPrm.Value
                        RetSno = Sno.Value
                    End If
                End With

                ' If RetDataSet produced no tblFabUnitRetDtl table, the lookup yields Nothing and
                ' the Rows access throws NullReferenceException. This handler swallows it, so the
                ' header is still committed without details.
                Try
                    ' Appending the detail
                    If SaveDt.Tables("tblFabUnitRetDtl").Rows.Count <> 0 Then
                        DTabMain = SaveDt.Tables("tblFabUnitRetDtl")
                        With DTabMain
                            ' Each detail row gets its own command on the same connection and
                            ' transaction. All rows are keyed by RetNo, so a new return uses the
                            ' number assigned above.
                            For iLop = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                sp_rd = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "VFabUnitRetDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                sp_rd = SqlCmd.Parameters.Add("@RetNo", Val(RetNo))
                                sp_rd = SqlCmd.Parameters.Add("@FabId", Val(.Rows(iLop)("FabId")))
                                sp_rd = SqlCmd.Parameters.Add("@nQty", Val(.Rows(iLop)("nQty")))
                                sp_rd = SqlCmd.Parameters.Add("@Unit", Trim(.Rows(iLop)("Unit")))
                                sp_rd = SqlCmd.Parameters.Add("@LotNo", Trim(.Rows(iLop)("LotNo")))
                                sp_rd = SqlCmd.Parameters.Add("@SpNo", Val(.Rows(iLop)("SpNo")))
                                sp_rd = SqlCmd.Parameters.Add("@BalNo", Trim(.Rows(iLop)("BalNo")))
                                sp_rd = SqlCmd.Parameters.Add("@Slno", Val(.Rows(iLop)("Slno")))

                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch exp As NullReferenceException
                End Try

                ' After the details are written, VFabUnitRetUpdDtl is called with flag 0 for every
                ' operation except Delete. A delete therefore gets only the flag 1 call made
                ' before the header save.
                If Trans_Ref <> "Delete" Then
                    VFabUnitRetUpdDtl(RetNo, nRefno, 0)
                End If
                ' For example, RetNo 45 and RetSno 2 give "45~2".
                Trans_Ref = RetNo.ToString & "~" & RetSno.ToString
            End If
            sqlTran.Commit()

        Catch exp As SqlException
            ' Only SqlException rolls back, and its message replaces the result, so the caller
            ' receives text instead of the "RetNo~RetSno" pair.
            sqlTran.Rollback()
            Trans_Ref = exp.Message
        Finally
            ' On every path, the shared transaction field is cleared and DisposeConnect is called.
            SqlCmd = Nothing
            sqlTran = Nothing
            sp_rd = Nothing
            DisposeConnect()
        End Try
        Return Trans_Ref
    End Function


    ''' <summary>
    ''' Saves a fabric receipt header through uspFabricRecHeaderSave and its detail rows through
    ''' uspFabricRecDetailSave in one transaction on the shared connection. On success it returns
    ''' the receipt id as text. If a SqlException is raised, it returns the message after a
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="Fabric Receipt Save ")> _
    Public Function FabricReceiptSave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlCmd As SqlCommand
        Dim sp_rd As SqlParameter = New SqlParameter
        Dim SaveDt As DataSet = New DataSet
        Dim DTabMain As DataTable
        Dim iLop As Integer
        Dim bArr As Byte()
        Dim i_res As Integer
        Dim nTransRef As Long
        Dim iCnt As Long
        Dim Trans_Ref As String

        ' The XML is parsed before the Try, so a failure there is not caught. Here the connection
        ' and transaction start inside the Try.
        SaveDt = RetDataSet(xmlDoc)
        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If SaveDt.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                sp_rd = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "uspFabricRecHeaderSave"
                    .Transaction = sqlTran
                End With


                ' iCnt is never assigned, so it stays 0 and only the first header row is used.
                With SaveDt.Tables("tblFabricRecHdr").Rows(iCnt)
                    sp_rd = SqlCmd.Parameters.Add("@ChallanRef", Trim(.Item("ChallanRef")))
                    sp_rd = SqlCmd.Parameters.Add("@SupplierId", Val(.Item("SupplierId")))
                    sp_rd = SqlCmd.Parameters.Add("@Company_id", Val(.Item("Company_id")))
                    sp_rd = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    sp_rd = SqlCmd.Parameters.Add("@Grn_date", Trim(.Item("Grn_date")))
                    sp_rd = SqlCmd.Parameters.Add("@GatePass", Trim(.Item("GatePass")))
                    sp_rd = SqlCmd.Parameters.Add("@Grn_no", Val(.Item("Grn_no")))
                    sp_rd = SqlCmd.Parameters.Add("@Receiveddate", Trim(.Item("Receiveddate")))
                    sp_rd = SqlCmd.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    sp_rd = SqlCmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    sp_rd = SqlCmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    sp_rd = SqlCmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    sp_rd = SqlCmd.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    sp_rd = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' FabRecId is added last, so sp_rd points at it and the next two lines set
                    ' InputOutput and Int32 on it alone. Reordering the Add calls would apply
                    ' those settings to a different parameter.
                    sp_rd = SqlCmd.Parameters.Add("@FabRecId", Val(.Item("FabRecId")))
                    sp_rd.Direction = ParameterDirection.InputOutput
                    sp_rd.DbType = DbType.Int32
                    SqlCmd.ExecuteNonQuery()

                    ' New receipts take the id the procedure returns. Other operations keep the
                    ' FabRecId sent in the XML, for example "118" gives 118.
                    If Trim(.Item("OpType")) = "New" Then
                        nTransRef = sp_rd.Value
                    Else
                        nTransRef = Val(.Item("FabRecId"))

                    End If
                End With

                ' A one-element array holding a zero byte is sent as @SwatImage for every detail
                ' row, so no image from the XML is stored by this method.
                ReDim bArr(0)
                bArr(0) = 0
                Try

                    ' If the tblFabricRecDtl table is missing, this lookup raises
                    ' NullReferenceException, which is swallowed so the header alone is committed.
                    If SaveDt.Tables("tblFabricRecDtl").Rows.Count <> 0 Then

                        DTabMain = SaveDt.Tables("tblFabricRecDtl")

                        With DTabMain
                            For iLop = 0 To .Rows.Count - 1

                                SqlCmd = New SqlCommand
                                sp_rd = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "uspFabricRecDetailSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Each row is linked to nTransRef, the id settled above. Each row
                                ' also carries its own Optype, so header and detail operations are
                                ' decided separately.
                                sp_rd = SqlCmd.Parameters.Add("@FabRecid", Val(nTransRef))
                                sp_rd = SqlCmd.Parameters.Add("@BuyerId", Val(.Rows(iLop)("BuyerId")))
                                sp_rd = SqlCmd.Parameters.Add("@BuyerGrp", Val(.Rows(iLop)("BuyerGrp")))
                                sp_rd = SqlCmd.Parameters.Add("@Style", Trim(.Rows(iLop)("Style")))
                                sp_rd = SqlCmd.Parameters.Add("@Ipo_No", Trim(.Rows(iLop)("Ipo_No")))
                                sp_rd = SqlCmd.Parameters.Add("@Orderid", Val(.Rows(iLop)("Orderid")))
                                sp_rd = SqlCmd.Parameters.Add("@Orderref", Trim(.Rows(iLop)("Orderref")))
                                sp_rd = SqlCmd.Parameters.Add("@ModelRef", Trim(.Rows(iLop)("ModelRef")))
                                sp_rd = SqlCmd.Parameters.Add("@DivisionId", Val(.Rows(iLop)("DivisionId")))
                                sp_rd = SqlCmd.Parameters.Add("@Seasonid", Val(.Rows(iLop)("Seasonid")))
                                sp_rd = SqlCmd.Parameters.Add("@HOD", Trim(.Rows(iLop)("HOD")))
                                sp_rd = SqlCmd.Parameters.Add("@Sample_Type", Trim(.Rows(iLop)("Sample_Type")))
                                sp_rd = SqlCmd.Parameters.Add("@Fabric_Type", Val(.Rows(iLop)("Fabric_Type")))
                                sp_rd = SqlCmd.Parameters.Add("@FabComp", Val(.Rows(iLop)("FabComp")))
                                sp_rd = SqlCmd.Parameters.Add("@GSM", Val(.Rows(iLop)("GSM")))
                                sp_rd = SqlCmd.Parameters.Add("@Width", Val(.Rows(iLop)("Width")))
                                sp_rd = SqlCmd.Parameters.Add("@Color", Trim(.Rows(iLop)("Color")))
                                sp_rd = SqlCmd.Parameters.Add("@NoofRoll", Val(.Rows(iLop)("NoofRoll")))
                                sp_rd = SqlCmd.Parameters.Add("@Qty_Received", Val(.Rows(iLop)("Qty_Received")))
                                sp_rd = SqlCmd.Parameters.Add("@Rate", Val(.Rows(iLop)("Rate")))
                                sp_rd = SqlCmd.Parameters.Add("@uomid", Val(.Rows(iLop)("uomid")))
                                sp_rd = SqlCmd.Parameters.Add("@Store_No", Trim(.Rows(iLop)("Store_No")))
                                sp_rd = SqlCmd.Parameters.Add("@SwatImage", bArr)
                                sp_rd = SqlCmd.Parameters.Add("@Remarks", Trim(.Rows(iLop)("Remarks")))
                                sp_rd = SqlCmd.Parameters.Add("@Sno", Val(.Rows(iLop)("Sno")))
                                sp_rd = SqlCmd.Parameters.Add("@Optype", Trim(.Rows(iLop)("Optype")))
                                sp_rd = SqlCmd.Parameters.Add("@FabricTypeNew", Trim(.Rows(iLop)("FabricTypeNew")))
                                sp_rd = SqlCmd.Parameters.Add("@Fbarcode", Trim(.Rows(iLop)("Fbarcode")))

                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException

                End Try
            End If
            sqlTran.Commit()

            ' The Long id is converted implicitly to String, so 118 becomes "118". If the DataSet
            ' has no tables, nothing is saved and "0" is returned.
            Trans_Ref = nTransRef
        Catch exp As SqlException
            ' Only SqlException is caught and rolled back here. Its message becomes the return
            ' value, so callers must tell it apart from a numeric id.
            sqlTran.Rollback()
            Trans_Ref = exp.Message

        Finally
            ' On every path, the command and parameter references and the shared transaction field
            ' are cleared, and DisposeConnect is called.
            SqlCmd = Nothing
            sp_rd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
        Return Trans_Ref

    End Function

End Class
