' Exposes web methods that save, delete and read general fabric issues and trim grey issues by
' calling stored procedures over the shared connection from MakeConnect. Each save turns the
' posted XML into a DataSet with RetDataSet, starts a transaction in the shared sqlTran, and
' writes the header first to learn the issue number. It then writes the detail rows under that
' number and runs follow-up procedures before committing. The private helpers enlist in that same
' sqlTran, so they must be called after BeginTransaction and before Commit. The read methods run
' one procedure without a transaction and return its result sets as XML through GetXMLDoc.
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the saved issue number as text on success, or the SQL error message after rolling
    ''' back. The XML must hold a tblFabIssueHdr table with at least one row; only its first row is
    ''' used.
    ''' </summary>
    <System.Web.Services.WebMethod(description:="Fabric Issue Save")> _
    Public Function FabricGeneralIssueHdrInsert(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim ds As DataSet = New DataSet
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Dim lngIssueNo As Integer
        Dim PrmSqlParameter1 As New SqlClient.SqlParameter

        Try
            MakeConnect()
            ds = RetDataSet(xmlDoc)

            Dim dr As DataRow
            Dim dt As DataTable
            If ds.Tables.Count > 0 Then

                StrSqlCommand = New SqlClient.SqlCommand
                PrmSqlParameter = New SqlClient.SqlParameter

                ' The transaction is stored in the shared sqlTran field, which the private helpers
                ' called later read.
                sqlTran = SqlCon.BeginTransaction()
                With StrSqlCommand
                    .Connection = SqlCon
                    .CommandText = "aFabIssueHdrInsert"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                dr = ds.Tables("tblFabIssueHdr").Rows(0)
                ' Val reads the leading number from the value and yields 0 when there is none, so
                ' " 12 kg" becomes 12 and "" becomes 0.
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssuesNo", Val(dr("IssuesNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@Finyear", Val(dr("Finyear")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueDt", (dr("IssueDt")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@Remarks", (dr("Remarks")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@CompanyId", (dr("CompanyId")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@ToUnit", (dr("ToUnit")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@RefNo", (dr("RefNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@Wono", Val(dr("Wono")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@RefType", (dr("RefType")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@OpType", (dr("OpType")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@CurrUnit", Val(dr("CurrUnit")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@CType", Trim(dr("CType")))
                ' @IssueNo is both sent and read back. On a new issue the procedure fills it in;
                ' on other operations the posted number goes in unchanged.
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", (dr("IssueNo")))
                PrmSqlParameter.Direction = ParameterDirection.InputOutput
                PrmSqlParameter.SqlDbType = SqlDbType.Int

                ' For an existing issue, GenIssUpdDtl runs with type 0 before the header is
                ' rewritten. It passes the issue number and reference held before this save, so
                ' their effect is handled first and type 1 can apply the new values at the end.
                If Trim(dr("OpType")) <> "New" Then
                    lngIssueNo = Val(dr("IssueNo"))
                    GenIssUpdDtl(lngIssueNo, 0, Val(dr("RefNO")), Trim(dr("RefType")))
                End If

                StrSqlCommand.ExecuteNonQuery()
                ' Only a new issue takes its number from the output parameter. For example, OpType
                ' "New" with IssueNo 0 might come back as 1201, which then keys every detail row.
                ' An edit of issue 57 keeps 57 from the posted row.
                If Trim(dr("OpType")) = "New" Then
                    lngIssueNo = PrmSqlParameter.Value
                End If

                dr = Nothing
            End If

            StrSqlCommand = New SqlClient.SqlCommand
            dt = ds.Tables("tblFabIssueDtl")
            ' Each detail row gets a fresh command. Reusing one command without clearing its
            ' parameters would add the same names twice.
            For i As Integer = 0 To dt.Rows.Count - 1
                StrSqlCommand = New SqlClient.SqlCommand
                PrmSqlParameter = New SqlClient.SqlParameter
                With StrSqlCommand
                    .Connection = SqlCon
                    .CommandText = "aFabIssueDtlInsert"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Every detail row is tied to the issue number resolved above, not to any number
                ' carried in the detail XML.
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@SlNo", Val(dt.Rows(i)("SlNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@FabId", Val(dt.Rows(i)("FabId")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@nQty", Val(dt.Rows(i)("nQty")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssQtyA", Val(dt.Rows(i)("IssQtyA")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssQtyB", Val(dt.Rows(i)("IssQtyB")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@Unit", Trim(dt.Rows(i)("Unit")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@LotNo", Trim(dt.Rows(i)("LotNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@POSLNO", Val(dt.Rows(i)("POSLNO")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@SPNO", Val(dt.Rows(i)("SPNO")))
                StrSqlCommand.ExecuteNonQuery()
            Next

            ' The taka table is optional. When the XML has no tblIssTakaDtl, ds.Tables returns
            ' Nothing and reading Rows raises NullReferenceException, which is caught here so the
            ' save goes on without taka rows.
            Try
                If ds.Tables("tblIssTakaDtl").Rows.Count <> 0 Then
                    dt = ds.Tables("tblIssTakaDtl")
                    For k As Integer = 0 To dt.Rows.Count - 1
                        StrSqlCommand = New SqlClient.SqlCommand
                        PrmSqlParameter = New SqlClient.SqlParameter
                        With StrSqlCommand
                            .Connection = SqlCon
                            .CommandText = "kFabIssTakasave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@SLNO", Val(dt.Rows(k)("SLno")))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@Shade", Trim(dt.Rows(k)("Shade")))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@TotalTakka", Trim(dt.Rows(k)("TotalTakka")))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@TotalQty", Trim(dt.Rows(k)("TotalQty")))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@TakkaSLNo", Trim(dt.Rows(k)("TakkaSLno")))
                        PrmSqlParameter = StrSqlCommand.Parameters.Add("@OpType", Trim(dt.Rows(k)("OpType")))
                        StrSqlCommand.ExecuteNonQuery()
                    Next
                    dt = Nothing
                End If
            Catch ex As NullReferenceException
            End Try

            ' Stock and reference updates run only after the header, detail and taka rows are
            ' written, so the procedures see this issue's final rows within the same transaction.
            FabricIssueStockUpdate(lngIssueNo, 1)

            ' The reference number and type come again from the header row, because dr was cleared
            ' above.
            GenIssUpdDtl(lngIssueNo, 1, Val(ds.Tables("tblFabIssueHdr").Rows(0)("RefNO")), Trim(ds.Tables("tblFabIssueHdr").Rows(0)("RefType")))
            ' The Integer issue number is converted to the String return type.
            FabricGeneralIssueHdrInsert = lngIssueNo
            sqlTran.Commit()
            dt = Nothing
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            FabricGeneralIssueHdrInsert = Sqlex.Message
        Finally
            DisposeConnect()
            PrmSqlParameter = Nothing
            StrSqlCommand = Nothing
            PrmSqlParameter1 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Errors raised here are passed on, so a SqlException reaches the caller's catch and rolls back
    ''' the whole save or delete.
    ''' </summary>
    Private Function GenIssUpdDtl(ByVal lngIssueNo As Long, ByVal IntType As Int16, ByVal lngRefNo As Long, ByVal strRefType As String) As String
        ' The command is enlisted in sqlTran, so a caller must have begun the transaction on
        ' SqlCon first. Callers pass type 0 before changing an issue and type 1 after saving it.
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Try
            StrSqlCommand = New SqlClient.SqlCommand
            PrmSqlParameter = New SqlClient.SqlParameter

            With StrSqlCommand
                .Connection = SqlCon
                .CommandText = "KGenIssUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@intType", Val(IntType))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@RefNo", Val(lngRefNo))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@RefType", Trim(strRefType))
            StrSqlCommand.ExecuteNonQuery()
            StrSqlCommand = Nothing
            PrmSqlParameter = Nothing
        Catch ex As Exception
            ' Rethrowing with a bare Throw keeps the original stack trace for the caller's
            ' handler.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Applies the stock effect of an issue through aFabIssueStockUpdate. The save path passes type
    ''' 1. There is no handler, so any error goes straight to the caller, which rolls back the
    ''' transaction on a SqlException.
    ''' </summary>
    Private Sub FabricIssueStockUpdate(ByVal lngIssueNo As Long, ByVal IntType As Int16)
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        StrSqlCommand = New SqlClient.SqlCommand
        PrmSqlParameter = New SqlClient.SqlParameter
        With StrSqlCommand
            .Connection = SqlCon
            .CommandText = "aFabIssueStockUpdate"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With
        PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
        PrmSqlParameter = StrSqlCommand.Parameters.Add("@Type", Val(IntType))
        StrSqlCommand.ExecuteNonQuery()
        StrSqlCommand = Nothing
        PrmSqlParameter = Nothing

    End Sub

    ''' <summary>
    ''' Deletes an issue inside one transaction. On success the return value is never assigned, so
    ''' the caller gets Nothing. On a SqlException the caller gets the error message after a
    ''' rollback.
    ''' </summary>
    <System.Web.Services.WebMethod(description:="General Fabric Issue to Delete")> _
     Public Function FabricGeneralIssueDelete(ByVal lngIssueNo As Integer, ByVal lngRefNo As Long, ByVal RefType As String) As String
        Dim ds As DataSet = New DataSet
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With StrSqlCommand
                .Connection = SqlCon
                .CommandText = "aFabIssueDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
            ' The reference update with type 0 runs before the delete procedure, while the issue
            ' rows still exist for it to read. Both steps share sqlTran, so a failure in either
            ' undoes both.
            GenIssUpdDtl(lngIssueNo, 0, lngRefNo, RefType)
            StrSqlCommand.ExecuteNonQuery()
            sqlTran.Commit()
            ' Clearing the parameters happens after Commit and has no effect on what was written.
            StrSqlCommand.Parameters.Clear()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            FabricGeneralIssueDelete = SqlEx.Message
        Finally
            DisposeConnect()
            PrmSqlParameter = Nothing
            StrSqlCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one issue with aFabIssueDtlRetrive and returns every result set it produces as XML. It
    ''' uses no transaction because nothing is written.
    ''' </summary>
    <System.Web.Services.WebMethod(description:="General Fabric Issue Retrive ")> _
   Public Function FabricGeneralIssueRetrive(ByVal lngIssueNo As Long) As System.Xml.XmlDocument
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Dim ds As DataSet = New DataSet
        Try
            MakeConnect()
            With StrSqlCommand
                .Connection = SqlCon
                .CommandText = "aFabIssueDtlRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
            ' SqlDataAdap is a shared field, so it is replaced on each call. Fill opens no
            ' connection of its own here, because MakeConnect has already opened SqlCon.
            SqlDataAdap = New SqlClient.SqlDataAdapter(StrSqlCommand)
            SqlDataAdap.Fill(ds)
            ' The new XmlDocument is replaced at once by the document that GetXMLDoc builds from
            ' the filled DataSet.
            FabricGeneralIssueRetrive = New System.Xml.XmlDocument
            FabricGeneralIssueRetrive = GetXMLDoc(ds)
            Return FabricGeneralIssueRetrive
        Catch SqlEx As SqlException
            ' The SQL error is passed to the caller rather than turned into a message. Finally
            ' still disposes the connection first.
            Throw
        Finally
            DisposeConnect()
            PrmSqlParameter = Nothing
            StrSqlCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the starting data for a new trim grey issue against a purchase order number, returned
    ''' as XML from KTrimGreyIssNew.
    ''' </summary>
    <System.Web.Services.WebMethod(description:="Trim Grey Issue New")> _
   Public Function TrimGreyIssNew(ByVal lngPONo As Long) As System.Xml.XmlDocument
        Dim StrSqlCommand As New SqlClient.SqlCommand
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Dim ds As DataSet = New DataSet
        Try
            MakeConnect()
            With StrSqlCommand
                .Connection = SqlCon
                .CommandText = "KTrimGreyIssNew"
                .CommandType = CommandType.StoredProcedure
            End With
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@PONo", Val(lngPONo))
            SqlDataAdap = New SqlClient.SqlDataAdapter(StrSqlCommand)
            SqlDataAdap.Fill(ds)
            TrimGreyIssNew = New System.Xml.XmlDocument
            TrimGreyIssNew = GetXMLDoc(ds)
            Return TrimGreyIssNew
        Catch SqlEx As SqlException
            Throw
        Finally
            DisposeConnect()
            PrmSqlParameter = Nothing
            StrSqlCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a trim grey issue from XML holding tblTrimIssHdr and tblTrimIssDtl. It returns the
    ''' issue number as text, or an error message after rollback. The name passed to New DataSet is
    ''' lost at once, because RetDataSet's result replaces that instance.
    ''' </summary>
    <System.Web.Services.WebMethod(description:="Trim Regular Save")> _
  Public Function TrimGreyIssueSave(ByVal XmlDoc As XmlDocument) As String
        Dim PrmSqlParameter As New SqlClient.SqlParameter
        Dim StrSqlCommand As SqlClient.SqlCommand
        Dim lngIssueNo As Long
        Dim strErr As String
        Dim ds As New DataSet("tblTrimIssue")
        ds = RetDataSet(XmlDoc)
        ' The connection and transaction are opened before the Try. An error here propagates
        ' directly, and the Finally block that disposes the connection does not run for it.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            StrSqlCommand = New SqlCommand
            PrmSqlParameter = New SqlParameter
            With StrSqlCommand
                .Connection = SqlCon
                .CommandText = "KTrimGreyIssHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Dim drHdr As DataRow
            drHdr = ds.Tables("tblTrimIssHdr").Rows(0)
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssuesNo", Val(drHdr("IssuesNo")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@Finyear", Val(drHdr("Finyear")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@UnitId", Val(drHdr("UnitId")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@CompanyId", Val(drHdr("CompanyId")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@Purpose", Trim(drHdr("Purpose")))

            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueDt", drHdr("IssueDt"))

            PrmSqlParameter = StrSqlCommand.Parameters.Add("@Type", Trim(drHdr("Type")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@WoNo", Val(drHdr("WoNo")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@PONO", Val(drHdr("PONO")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@CurrUnit", Val(drHdr("CurrUnit")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@CType", Trim(drHdr("CType")))
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@OpType", Trim(drHdr("OpType")))
            ' As in the fabric save, @IssueNo is InputOutput so a new issue receives its number
            ' from KTrimGreyIssHdrSave.
            PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(drHdr("IssueNo")))
            PrmSqlParameter.Direction = ParameterDirection.InputOutput
            PrmSqlParameter.SqlDbType = SqlDbType.Int

            If Trim(drHdr("OpType")) <> "New" Then
                lngIssueNo = Val(drHdr("IssueNo"))
                ' For an existing issue, the purchase order effect is handled with type 0 before
                ' the header changes. TrimGreyIssueUpdate reports failure by returning a non-empty
                ' string instead of throwing.
                strErr = TrimGreyIssueUpdate(Val(drHdr("PONO")), 0, Val(lngIssueNo))
                If strErr <> "" Then
                    sqlTran.Rollback()
                    ' Returning from inside the Try still runs Finally, so the connection is
                    ' disposed and sqlTran is cleared after the rollback.
                    Return strErr
                End If
            End If

            StrSqlCommand.ExecuteNonQuery()
            If Trim(drHdr("OpType")) = "New" Then
                lngIssueNo = PrmSqlParameter.Value
            End If
            drHdr = Nothing
            Dim dt As DataTable
            dt = ds.Tables("tblTrimIssDtl")
            ' One command serves every detail row. Its parameters are cleared after each execution
            ' so the next row adds the same names afresh.
            StrSqlCommand = New SqlCommand
            PrmSqlParameter = New SqlParameter
            StrSqlCommand.Connection = SqlCon
            StrSqlCommand.CommandText = "KTrimGreyIssDtlSave"
            StrSqlCommand.CommandType = CommandType.StoredProcedure
            StrSqlCommand.Transaction = sqlTran

            ' Each detail row carries its own OpType, so the procedure can treat rows of one save
            ' differently.
            For i As Long = 0 To dt.Rows.Count - 1
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssueNo", Val(lngIssueNo))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@SlNo", Val(dt.Rows(i)("SlNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@TrimId", Val(dt.Rows(i)("TrimId")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@Unit", Trim(dt.Rows(i)("Unit")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@nQty", Val(dt.Rows(i)("nQty")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssQtyA", Val(dt.Rows(i)("IssQtyA")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@IssQtyB", Val(dt.Rows(i)("IssQtyB")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@ActConvQty", Val(dt.Rows(i)("ActConvQty")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@ActQtyA", Val(dt.Rows(i)("ActQtyA")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@ActQtyB", Val(dt.Rows(i)("ActQtyB")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@SpNo", Val(dt.Rows(i)("SpNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@POSlNo", Val(dt.Rows(i)("POSlNo")))
                PrmSqlParameter = StrSqlCommand.Parameters.Add("@OpType", Trim(dt.Rows(i)("OpType")))
                StrSqlCommand.ExecuteNonQuery()
                StrSqlCommand.Parameters.Clear()
            Next
            dt = Nothing

            ' The type 1 update is skipped when the header operation is "Delete", so a deleted
            ' issue only has the type 0 step applied.
            If Trim(ds.Tables("tblTrimIssHdr").Rows(0)("OpType")) <> "Delete" Then
                strErr = TrimGreyIssueUpdate(Val(ds.Tables("tblTrimIssHdr").Rows(0)("PONO")), 1, Val(lngIssueNo))
                If strErr <> "" Then
                    sqlTran.Rollback()
                    Return strErr
                End If
            End If
            ' The result is assigned before Commit. If Commit raised a SqlException, the handler
            ' would replace it with the error message.
            TrimGreyIssueSave = lngIssueNo
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            TrimGreyIssueSave = SqlEx.Message
        Finally
            PrmSqlParameter = Nothing
            StrSqlCommand = Nothing
            ' sqlTran is cleared so the shared field holds no finished transaction after this
            ' save.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
