Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System
Imports System.Data.SqlClient
Imports Callavel.Quasanix.Dotnet.DbConfig


Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one IT declaration as a header row plus detail rows in a single transaction, using
    ''' bTdsDeclHdrActSave and bTDSDeclDtlActSave, and is otherwise the same as ITDeclSave below. On
    ''' success it returns the declaration id as text; if a SQL statement fails it returns "Error: "
    ''' followed by the SQL message.
    ''' </summary>
    <WebMethod(Description:="IT Declaration Save")> _
    Public Function ITDeclActSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmdHdr As SqlCommand
        Dim sqlCmdDtl As SqlCommand
        Dim sqlParamHdr As New SqlParameter
        Dim sqlParamDtl As New SqlParameter
        Dim i As Int32
        Dim ds As New DataSet
        Dim dRowHdr As DataRow
        Dim dRowDtl As DataRow
        Dim seqNo As String
        Dim cmpDet As String
        ' The XML is converted into a DataSet before the connection opens. Table 0 must hold the
        ' header in its first row, and table 1 must hold the detail rows whenever OpType is not
        ' "Delete".
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            ' sqlTran is a field of the class. The header command and every detail command are
            ' enlisted in it, so all rows commit or roll back together.
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then
                sqlCmdHdr = New SqlCommand
                sqlParamHdr = New SqlParameter
                With sqlCmdHdr
                    .Connection = SqlCon
                    .CommandText = "bTdsDeclHdrActSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read, and any further rows in table 0 are ignored.
                dRowHdr = ds.Tables(0).Rows(0)
                With sqlParamHdr
                    .ParameterName = "@TDeclId"
                    .SqlDbType = SqlDbType.Int
                    ' Val turns text into a number and gives 0 for empty or non-numeric text, so
                    ' "15" becomes 15 and "abc" becomes 0. Because the parameter is InputOutput,
                    ' after execution it holds whatever value the procedure leaves in it.
                    .Value = Val(dRowHdr("TDeclId"))
                    .Direction = ParameterDirection.InputOutput
                End With
                sqlCmdHdr.Parameters.Add(sqlParamHdr)
                ' This Add overload infers the SQL type from the .NET value, so Trim results are
                ' sent as strings and Val results as Double.
                sqlCmdHdr.Parameters.Add("@CompanyId", Trim(dRowHdr("CompanyId")))
                sqlCmdHdr.Parameters.Add("@EmpId", Trim(dRowHdr("EmpId")))
                sqlCmdHdr.Parameters.Add("@FYear", Trim(dRowHdr("FYear")))
                sqlCmdHdr.Parameters.Add("@CrDt", Trim(dRowHdr("CrDt")))
                sqlCmdHdr.Parameters.Add("@LstMDt", Trim(dRowHdr("LstMDt")))
                sqlCmdHdr.Parameters.Add("@LstMby", Val(dRowHdr("LstMby")))
                sqlCmdHdr.Parameters.Add("@RentPaid", Val(dRowHdr("RentPaid")))
                ' OpType is passed to the procedure and also decides, further down, whether detail
                ' rows are written.
                sqlCmdHdr.Parameters.Add("@OpType", Trim(dRowHdr("OpType")))
                sqlCmdHdr.ExecuteNonQuery()
                dRowHdr = Nothing
            End If
            ' The value is read only after ExecuteNonQuery, so it reflects the output. For
            ' example, if the caller sends TDeclId 0 and the procedure sets it to 57, seqNo
            ' becomes "57", which is returned and stamped on every detail row.
            seqNo = sqlParamHdr.Value.ToString
            ' The match is an exact string comparison, so only "Delete" skips the detail loop. For
            ' a delete, only the header procedure runs.
            If ds.Tables(0).Rows(0)("OpType") <> "Delete" Then
                If ds.Tables(1).Rows.Count <> 0 Then
                    sqlCmdDtl = New SqlCommand
                    sqlParamDtl = New SqlParameter
                    With sqlCmdDtl
                        .Connection = SqlCon
                        .CommandText = "bTDSDeclDtlActSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' One command object serves every detail row: for each row its four parameters
                    ' are added, it runs, and Parameters.Clear removes them so the next row can
                    ' add the same names again.
                    For i = 0 To ds.Tables(1).Rows.Count - 1
                        dRowDtl = ds.Tables(1).Rows(i)
                        Dim sqlParamDtl_n As SqlParameter
                        sqlParamDtl_n = New SqlParameter
                        ' Each detail row is linked to the header through seqNo rather than any id
                        ' held in the detail table.
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDeclId", Val(seqNo))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@EmpId", Val(dRowDtl("EmpId")))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDSHeadsId", Val(dRowDtl("TDSHeadsId")))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDSAmount", Val(dRowDtl("TDSAmount")))
                        sqlCmdDtl.ExecuteNonQuery()
                        sqlCmdDtl.Parameters.Clear()
                        dRowDtl = Nothing
                    Next
                End If
            End If
            ' Commit is reached only after the header and all detail rows have run without a
            ' SqlException.
            sqlTran.Commit()
            Return (seqNo)
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            DisposeConnect()
            Return "Error: " & sqlExec.Message
        Finally
            sqlCmdHdr = Nothing
            sqlTran = Nothing
            sqlParamHdr = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Performs the same header-then-detail save as ITDeclActSave, but uses bTdsDeclHdrSave and
    ''' bTDSDeclDtlSave. Parameters, transaction handling and return values are the same as in that
    ''' method.
    ''' </summary>
    <WebMethod(Description:="IT Declaration Save")> _
    Public Function ITDeclSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmdHdr As SqlCommand
        Dim sqlCmdDtl As SqlCommand
        Dim sqlParamHdr As New SqlParameter
        Dim sqlParamDtl As New SqlParameter
        Dim i As Int32
        Dim ds As New DataSet
        Dim dRowHdr As DataRow
        Dim dRowDtl As DataRow
        Dim seqNo As String

        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then
                sqlCmdHdr = New SqlCommand
                sqlParamHdr = New SqlParameter
                With sqlCmdHdr
                    .Connection = SqlCon
                    .CommandText = "bTdsDeclHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                dRowHdr = ds.Tables(0).Rows(0)
                With sqlParamHdr
                    .ParameterName = "@TDeclId"
                    .SqlDbType = SqlDbType.Int
                    .Value = Val(dRowHdr("TDeclId"))
                    .Direction = ParameterDirection.InputOutput
                End With

                sqlCmdHdr.Parameters.Add(sqlParamHdr)
                sqlCmdHdr.Parameters.Add("@CompanyId", Trim(dRowHdr("CompanyId")))
                sqlCmdHdr.Parameters.Add("@EmpId", Trim(dRowHdr("EmpId")))
                sqlCmdHdr.Parameters.Add("@FYear", Trim(dRowHdr("FYear")))
                sqlCmdHdr.Parameters.Add("@CrDt", Trim(dRowHdr("CrDt")))
                sqlCmdHdr.Parameters.Add("@LstMDt", Trim(dRowHdr("LstMDt")))
                sqlCmdHdr.Parameters.Add("@LstMby", Val(dRowHdr("LstMby")))
                sqlCmdHdr.Parameters.Add("@RentPaid", Val(dRowHdr("RentPaid")))
                sqlCmdHdr.Parameters.Add("@OpType", Trim(dRowHdr("OpType")))
                sqlCmdHdr.ExecuteNonQuery()
                dRowHdr = Nothing
            End If
            ' As above, the id comes from the InputOutput parameter after execution, so the detail
            ' rows below point to the header just written.
            seqNo = sqlParamHdr.Value.ToString
            If ds.Tables(0).Rows(0)("OpType") <> "Delete" Then
                If ds.Tables(1).Rows.Count <> 0 Then
                    sqlCmdDtl = New SqlCommand
                    sqlParamDtl = New SqlParameter
                    With sqlCmdDtl
                        .Connection = SqlCon
                        .CommandText = "bTDSDeclDtlSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' Parameters are cleared after each row because this single command runs once
                    ' per detail row.
                    For i = 0 To ds.Tables(1).Rows.Count - 1
                        dRowDtl = ds.Tables(1).Rows(i)
                        Dim sqlParamDtl_n As SqlParameter
                        sqlParamDtl_n = New SqlParameter
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDeclId", Val(seqNo))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@EmpId", Val(dRowDtl("EmpId")))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDSHeadsId", Val(dRowDtl("TDSHeadsId")))
                        sqlParamDtl_n = sqlCmdDtl.Parameters.Add("@TDSAmount", Val(dRowDtl("TDSAmount")))
                        sqlCmdDtl.ExecuteNonQuery()
                        sqlCmdDtl.Parameters.Clear()
                        dRowDtl = Nothing
                    Next
                End If
            End If
            sqlTran.Commit()
            Return (seqNo)
        Catch sqlExec As SqlException
            ' Rolling back here undoes the header write along with any detail rows already saved.
            sqlTran.Rollback()
            DisposeConnect()
            Return "Error: " & sqlExec.Message
        Finally
            sqlCmdHdr = Nothing
            sqlTran = Nothing
            sqlParamHdr = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves a TDS work sheet in one transaction: a header row from table 0, then, unless the
    ''' operation is "Delete", deduction rows from table 1 and income rows from table 2. It returns
    ''' the work id as text, or the bare SQL error message with no prefix.
    ''' </summary>
    <WebMethod(Description:="Saving the PayTDSWork")> _
    Public Function VPayTDSWorkSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam, sqlParamHdr As SqlParameter
        Dim i As Integer, j As Integer, strAction As String
        Dim mDataSet As New DataSet, mDataTable As DataTable
        ' This method uses modCommon.cnvtToDs rather than RetDataSet. When details are saved, the
        ' DataSet must contain three tables.
        mDataSet = modCommon.cnvtToDs(xmlDoc)

        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            sqlParamHdr = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "PayTDSWorkHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' i has not been assigned yet, so it is 0 in VB. Every Rows(i) in the header section
            ' therefore reads the first row of table 0.
            mDataTable = mDataSet.Tables(0)
            With sqlParamHdr
                .ParameterName = "@TDSWorkId"
                .Direction = ParameterDirection.InputOutput
                .DbType = DbType.Int64
                ' j keeps the incoming id. For example, TDSWorkId "0" gives j = 0, marking a new
                ' work sheet, while "12" gives j = 12.
                .Value = Val(mDataTable.Rows(i)("TDSWorkId"))
                j = Val(mDataTable.Rows(i)("TDSWorkId"))
            End With

            sqlParam = sqlCmd.Parameters.Add(sqlParamHdr)
            ' All amounts pass through Val, so empty or non-numeric cells are sent as 0 instead of
            ' causing an error.
            sqlParam = sqlCmd.Parameters.Add("@EmpId", Val(mDataTable.Rows(i)("EmpId")))
            sqlParam = sqlCmd.Parameters.Add("@FYear", Trim(mDataTable.Rows(i)("FYear")))
            sqlParam = sqlCmd.Parameters.Add("@CrDt", Trim(mDataTable.Rows(i)("CrDt")))
            sqlParam = sqlCmd.Parameters.Add("@LstMDt", Trim(mDataTable.Rows(i)("LstMDt")))
            sqlParam = sqlCmd.Parameters.Add("@LstMby", Val(mDataTable.Rows(i)("LstMby")))
            sqlParam = sqlCmd.Parameters.Add("@Basic", Val(mDataTable.Rows(i)("Basic")))
            sqlParam = sqlCmd.Parameters.Add("@DA", Val(mDataTable.Rows(i)("DA")))
            sqlParam = sqlCmd.Parameters.Add("@HRA", Val(mDataTable.Rows(i)("HRA")))
            sqlParam = sqlCmd.Parameters.Add("@Conv", Val(mDataTable.Rows(i)("Conv")))
            sqlParam = sqlCmd.Parameters.Add("@Bonus", Val(mDataTable.Rows(i)("Bonus")))
            sqlParam = sqlCmd.Parameters.Add("@LeaveWage", Val(mDataTable.Rows(i)("LeaveWage")))
            sqlParam = sqlCmd.Parameters.Add("@Gross", Val(mDataTable.Rows(i)("Gross")))
            sqlParam = sqlCmd.Parameters.Add("@ActHraRec", Val(mDataTable.Rows(i)("ActHraRec")))
            sqlParam = sqlCmd.Parameters.Add("@ActRentPaid", Val(mDataTable.Rows(i)("ActRentPaid")))
            sqlParam = sqlCmd.Parameters.Add("@ActFourtyDA", Val(mDataTable.Rows(i)("ActFourtyDA")))
            sqlParam = sqlCmd.Parameters.Add("@TotalTaxInC", Val(mDataTable.Rows(i)("TotalTaxInC")))
            sqlParam = sqlCmd.Parameters.Add("@CessAmt", Val(mDataTable.Rows(i)("CessAmt")))
            sqlParam = sqlCmd.Parameters.Add("@TotalTaxPay", Val(mDataTable.Rows(i)("TotalTaxPay")))
            sqlParam = sqlCmd.Parameters.Add("@SurChar", Val(mDataTable.Rows(i)("SurChar")))
            sqlParam = sqlCmd.Parameters.Add("@NoofMonth", Val(mDataTable.Rows(i)("NoofMonth")))
            sqlParam = sqlCmd.Parameters.Add("@ProcMonth", Val(mDataTable.Rows(i)("ProcMonth")))
            sqlParam = sqlCmd.Parameters.Add("@FPayPeriodId", Val(mDataTable.Rows(i)("FPayPeriodId")))
            sqlParam = sqlCmd.Parameters.Add("@TPayPeriodId", Val(mDataTable.Rows(i)("TPayPeriodId")))
            sqlParam = sqlCmd.Parameters.Add("@TDSPMAmt", Val(mDataTable.Rows(i)("TDSPMAmt")))
            sqlParam = sqlCmd.Parameters.Add("@LessHRA", Val(mDataTable.Rows(i)("LessHRA")))
            sqlParam = sqlCmd.Parameters.Add("@TaxonSlab", Val(mDataTable.Rows(i)("TaxonSlab")))
            sqlParam = sqlCmd.Parameters.Add("@DedAggAmt", Val(mDataTable.Rows(i)("DedAggAmt")))
            sqlParam = sqlCmd.Parameters.Add("@OpType", Trim(mDataTable.Rows(i)("OpType")))
            sqlCmd.ExecuteNonQuery()
            strAction = Trim(mDataTable.Rows(i)("OpType"))
            ' If the caller sent an existing id, j keeps it and the output value is ignored. Only
            ' for a new record, where j is 0, does j take the id returned through the InputOutput
            ' parameter; for example, 0 in and 31 out gives j = 31.
            If j = 0 Then
                j = sqlParamHdr.Value
            End If
            mDataTable = Nothing
            ' strAction was captured before mDataTable was released, so the header row is no
            ' longer needed to make this choice.
            If strAction <> "Delete" Then
                Dim mDataTableDetail As DataTable = mDataSet.Tables(1)
                ' i is reused as the loop index and starts again at 0. A fresh command is built
                ' for each row, so no parameter clearing is needed, and every row is linked to the
                ' header through j.
                For i = 0 To mDataTableDetail.Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlParam = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "PayTDSWorkDtlSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    sqlParam = sqlCmd.Parameters.Add("@TDSWorkId", Val(j))
                    sqlParam = sqlCmd.Parameters.Add("@EmpId", Val(mDataTableDetail.Rows(i)("EmpId")))
                    sqlParam = sqlCmd.Parameters.Add("@TDSHeadsId", Val(mDataTableDetail.Rows(i)("TDSHeadsId")))
                    sqlParam = sqlCmd.Parameters.Add("@Amount", Val(mDataTableDetail.Rows(i)("Amount")))
                    sqlCmd.ExecuteNonQuery()
                Next
                mDataTableDetail = Nothing

                ' Income rows use F_-prefixed column and parameter names, and also send Slno from
                ' each row.
                Dim tblDtlI As DataTable = mDataSet.Tables(2)
                For i = 0 To tblDtlI.Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlParam = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "PayTDSWorkDtlIncSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' The income rows use the same header id j as the deduction rows, so both
                    ' tables point to the same work sheet.
                    sqlParam = sqlCmd.Parameters.Add("@F_TDSWorkId", Val(j))
                    sqlParam = sqlCmd.Parameters.Add("@F_EmpId", Val(tblDtlI.Rows(i)("F_EmpId")))
                    sqlParam = sqlCmd.Parameters.Add("@F_PayId", Val(tblDtlI.Rows(i)("F_PayId")))
                    sqlParam = sqlCmd.Parameters.Add("@Amount", Val(tblDtlI.Rows(i)("Amount")))
                    sqlParam = sqlCmd.Parameters.Add("@Slno", Val(tblDtlI.Rows(i)("Slno")))
                    sqlCmd.ExecuteNonQuery()
                Next
                tblDtlI = Nothing
            End If
            ' This single commit covers the header and every row of both detail tables.
            sqlTran.Commit()
            Return j.ToString

        Catch SqlException As SqlException
            ' On a SqlException everything is rolled back and the message is returned unchanged.
            ' The caller therefore receives either a numeric id or error text in the same string.
            sqlTran.Rollback()
            Return SqlException.Message
        Finally
            ' The connection is closed here on both the success and error paths.
            Call DisposeConnect()
            sqlParam = Nothing
            sqlCmd = Nothing
            sqlTran = Nothing
        End Try
    End Function

End Class
