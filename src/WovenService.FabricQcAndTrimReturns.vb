' Saves, deletes and fetches trim return and fabric QC records for the WovenService web service,
' all through stored procedures. Each save method turns the posted XmlDocument into a DataSet with
' RetDataSet, opens the shared SqlCon with MakeConnect and begins sqlTran. It then writes the
' header row, then the detail rows, then calls a status helper (TrimRetUpdDtl or QcUpdDtl) on the
' same connection and transaction, and commits only at the end. SqlCon, sqlTran, DS and
' SqlDataAdap are class fields, so the helpers only work between MakeConnect and DisposeConnect.
' Save and delete methods return SQL error text after a rollback, while the fetch methods rethrow.
Imports System.Data.SqlClient
Imports System.Environment
Imports System.Xml
Imports System.text
Imports System.Web.Services

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Fabric Quality Control"
    ''' <summary>
    ''' Saves one trim return header and its detail rows in one transaction. On success it returns
    ''' the return number as a string. After a SqlException it returns the error message instead, so
    ''' a caller receives either a number or message text in the same String. Type is passed
    ''' unchanged to TrimRetUpdDtl as RetType, where 1 picks the multi procedure.
    ''' </summary>
    <WebMethod(Description:="Fabric Return Save")> Public Function kTrimRetSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        Dim i, j As Integer
        Dim lngRec As Long
        Dim Err As SqlClient.SqlError
        Dim lngTrimRetNo As Integer
        Dim DsTrimRet As DataSet
        DsTrimRet = New DataSet("tblTrimRet")
        DsTrimRet = RetDataSet(xmlDoc)

        Dim nullExp As NullReferenceException
        MakeConnect()
        ' The transaction is begun before any command is built, and every command below sets
        ' .Transaction to it, so the header, details and status updates commit or roll back
        ' together.
        sqlTran = SqlCon.BeginTransaction()
        Dim ParamOut As SqlClient.SqlParameter
        Try
            Try
                ' When RetDataSet yields no tables, nothing is written, the empty transaction is
                ' still committed, and the function returns Nothing because its result is never
                ' assigned.
                If DsTrimRet.Tables.Count <> 0 Then               'Header Part
                    Cmd = New SqlClient.SqlCommand
                    Param = New SqlClient.SqlParameter
                    With Cmd
                        .Connection = SqlCon
                        .CommandText = "kTrimRetHdrSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    Dim oTrimRetHdr As DataRow
                    ' Only the first header row is read. A missing tblTrimRetHdr table raises a
                    ' NullReferenceException, which the outer Catch does not handle; the Finally
                    ' block still disposes the connection.
                    oTrimRetHdr = DsTrimRet.Tables("tblTrimRetHdr").Rows(0)
                    ' Val turns the cell text into a Double and stops at the first non-numeric
                    ' character, so "12abc" becomes 12 and "abc" becomes 0.
                    Param = Cmd.Parameters.Add("@RetSno", Val(oTrimRetHdr.Item("RetSNo")))
                    Param = Cmd.Parameters.Add("@Finyear", Val(oTrimRetHdr.Item("Finyear")))
                    ' @RetNo is InputOutput. For edits it carries the existing number in; for
                    ' "New" the procedure writes the assigned number back, which is read after
                    ' ExecuteNonQuery.
                    ParamOut = Cmd.Parameters.Add("@RetNo", Val(oTrimRetHdr.Item("RetNo")))
                    ParamOut.Direction = ParameterDirection.InputOutput
                    ParamOut.SqlDbType = SqlDbType.Int

                    Param = Cmd.Parameters.Add("@RecNo", Val(oTrimRetHdr.Item("RecNO")))
                    Param = Cmd.Parameters.Add("@RetDt", oTrimRetHdr.Item("RetDt"))
                    Param = Cmd.Parameters.Add("@Purpose", Trim(oTrimRetHdr.Item("Purpose")))
                    Param = Cmd.Parameters.Add("@OpType", Trim(oTrimRetHdr.Item("OpType")))
                    ' For any OpType other than "New", the receipt status update runs with flag 0
                    ' against the existing return number before the header procedure changes the
                    ' record. Flag 1 is sent after the details are saved.
                    If Trim(oTrimRetHdr.Item("OpType")) <> "New" Then
                        lngTrimRetNo = Val(oTrimRetHdr.Item("RetNo"))
                        TrimRetUpdDtl(lngTrimRetNo, 0, Val(oTrimRetHdr.Item("RecNO")), Type)
                    End If
                    Cmd.ExecuteNonQuery()
                    If Trim(oTrimRetHdr.Item("OpType")) = "New" Then
                        ' ParamOut.Value is read only after ExecuteNonQuery, because the output
                        ' value does not exist before the command runs. For other OpTypes the
                        ' number from the header row is kept.
                        lngTrimRetNo = ParamOut.Value
                    End If
                    oTrimRetHdr = Nothing
                    'End of Header Part
                    Try
                        ' If tblTrimRetDtl is absent, Tables returns Nothing and the
                        ' NullReferenceException is swallowed by the empty Catch below. A
                        ' header-only save therefore still reaches the status update and the
                        ' commit.
                        If DsTrimRet.Tables("tblTrimRetDtl").Rows.Count <> 0 Then
                            Dim oTrimRetDtl As DataTable 'Retrieving the Detail table
                            oTrimRetDtl = DsTrimRet.Tables("tblTrimRetDtl")
                            Dim i1, j1 As Integer
                            ' A new command is built for each detail row on the same transaction.
                            ' A SqlException on any row skips to the outer Catch and rolls back
                            ' the header as well.
                            For j1 = 0 To oTrimRetDtl.Rows.Count - 1
                                Cmd = New SqlClient.SqlCommand
                                Param = New SqlClient.SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "kTrimRetDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Every detail row is tied to lngTrimRetNo, the newly assigned
                                ' number for "New" or the existing one otherwise.
                                Param = Cmd.Parameters.Add("@RetNo", Val(lngTrimRetNo))
                                Param = Cmd.Parameters.Add("@SLNO", Trim(oTrimRetDtl.Rows(j1).Item("SLNO")))
                                Param = Cmd.Parameters.Add("@RecSLNO", Val(oTrimRetDtl.Rows(j1).Item("RecSLNO")))
                                Param = Cmd.Parameters.Add("@RetQty", Val(oTrimRetDtl.Rows(j1).Item("RetQty")))
                                Param = Cmd.Parameters.Add("@Unit", Trim(oTrimRetDtl.Rows(j1).Item("Unit")))
                                Param = Cmd.Parameters.Add("@ActRetQty", Val(oTrimRetDtl.Rows(j1).Item("ActRetQty")))
                                Param = Cmd.Parameters.Add("@OpType", Trim(oTrimRetDtl.Rows(j1).Item("OpType")))

                                Cmd.ExecuteNonQuery()
                            Next
                            oTrimRetDtl = Nothing
                        End If
                    Catch nullExp
                    End Try 'End of Detail Part
                    'Update the status in Receipts
                    TrimRetUpdDtl(lngTrimRetNo, 1, Val(DsTrimRet.Tables("tblTrimRetHdr").Rows(0).Item("RecNO")), Type)
                    ' The Integer is converted implicitly to the String result, so return number
                    ' 57 is returned as "57".
                    kTrimRetSave = lngTrimRetNo
                End If
                sqlTran.Commit()
            Catch ex As SqlClient.SqlException
                sqlTran.Rollback()
                ' The rollback runs before the message is returned. The Finally block below still
                ' clears the shared fields and closes the connection.
                kTrimRetSave = ex.Message
            End Try
        Finally
            Cmd = Nothing
            ' sqlTran is cleared so that a later method on this instance does not attach commands
            ' to a finished transaction.
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's SqlCon and sqlTran fields, so it must be called after MakeConnect and,
    ''' inside a save, after BeginTransaction. RetType 1 selects kMultiTrimRetUpdate and any other
    ''' value selects kTrimRetUpdate. Exceptions are passed on to the caller's rollback, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function TrimRetUpdDtl(ByVal lngRetNO As Long, ByVal Type As Integer, ByVal lngRecNO As Long, ByVal RetType As Integer) As XmlDocument
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        DS = New DataSet
        Dim i As Long
        Try
            Cmd = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With Cmd
                If RetType = 1 Then
                    .Connection = SqlCon
                    .CommandText = "kMultiTrimRetUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                Else
                    .Connection = SqlCon
                    .CommandText = "kTrimRetUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End If
            End With
            ' The three values are sent as @RetNO, @IntType and @RecNO. In this file's callers,
            ' @IntType is 0 before a header change or deletion and 1 after the details are saved.
            Param = Cmd.Parameters.Add("@RetNO", Val(lngRetNO))
            Param = Cmd.Parameters.Add("@IntType", Val(Type))
            Param = Cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)
            ' The procedure runs with ExecuteNonQuery, so any rows it returns are discarded and
            ' the function's XmlDocument result stays Nothing.
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes a trim return in one transaction. With no As clause the result is Object: Nothing on
    ''' success, or the SQL error text after rollback. Type is a String converted implicitly to
    ''' TrimRetUpdDtl's Integer RetType, so "1" picks the multi procedure. A non-numeric Type throws
    ''' a cast exception that the SqlException Catch does not handle.
    ''' </summary>
    <WebMethod(Description:="Trim Return Delete")> Public Function TrimDeleteReturn(ByVal lngRetNo As Long, ByVal lngRecNo As Long, ByVal Type As String)
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            Try
                Cmd = New SqlClient.SqlCommand
                Param = New SqlClient.SqlParameter
                With Cmd
                    .Connection = SqlCon
                    .CommandText = "kTrimReturnDel"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With
                Param = Cmd.Parameters.Add("@RetNo", Val(lngRetNo))
                SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)

                ' The receipt status update with flag 0 runs before the delete procedure, and both
                ' run inside sqlTran, so a failure in either undoes both.
                TrimRetUpdDtl(lngRetNo, 0, lngRecNo, Type)
                Cmd.ExecuteNonQuery()
                ' The commit is reached only when both procedures succeed.
                sqlTran.Commit()

            Catch ex As SqlClient.SqlException
                sqlTran.Rollback()
                TrimDeleteReturn = ex.Message
            End Try
        Finally
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Fetches receipt data for a new QC entry and returns it as XML built from the shared DS
    ''' field. No transaction is begun here, so the command uses whatever sqlTran holds, and the
    ''' save and delete methods leave it as Nothing when they finish.
    ''' </summary>
    <WebMethod(Description:="Fabric New Retrieve")> Public Function FabQcNew(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            SqlDataAdap = New SqlClient.SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "kFabQcNew"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = Cmd.Parameters.Add("@RecNO", Val(lngRecNo))
            Param = Cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)
            ' Fill opens a DataTable in DS for each result set the procedure returns. The
            ' connection is released straight after, before the XML conversion.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            FabQcNew = New XmlDocument
            FabQcNew = GetXMLDoc(DS)
            Return FabQcNew
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same flow as FabQcNew, but it calls kMultiFabQcNew. Errors are likewise rethrown after the
    ''' connection is released.
    ''' </summary>
    <WebMethod(Description:="Fabric New Retrieve")> Public Function MultiFabQcNew(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            SqlDataAdap = New SqlClient.SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "kMultiFabQcNew"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = Cmd.Parameters.Add("@RecNO", Val(lngRecNo))
            Param = Cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            MultiFabQcNew = New XmlDocument
            MultiFabQcNew = GetXMLDoc(DS)
            Return MultiFabQcNew
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a fabric QC header, its detail rows and its taka rows in one transaction, and returns
    ''' the QC number as a string or the SQL error text after rollback. Type becomes QcUpdDtl's
    ''' QcType, where 0 picks kFabQcUpdate.
    ''' </summary>
    <WebMethod(Description:="Fab QCPASS Save")> Public Function kFabQcSave(ByVal xmldoc As XmlDocument, ByVal Type As Integer) As String
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        Dim i, j As Integer
        Dim lngRec As Long
        Dim Err As SqlClient.SqlError
        Dim lngQcNo As Integer
        Dim DsFabQc As DataSet
        DsFabQc = New DataSet("tblFabQc")
        DsFabQc = RetDataSet(xmldoc)

        Dim nullExp As NullReferenceException, nullExp1 As NullReferenceException
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Dim ParamOut As SqlClient.SqlParameter
        Try
            Try
                If DsFabQc.Tables.Count <> 0 Then               'Header Part
                    Cmd = New SqlClient.SqlCommand
                    Param = New SqlClient.SqlParameter
                    With Cmd
                        .Connection = SqlCon
                        .CommandText = "kFabQcHdrSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    Dim oFabQcHdr As DataRow
                    oFabQcHdr = DsFabQc.Tables("tblFabQcHdr").Rows(0)
                    Param = Cmd.Parameters.Add("@QcSNo", Val(oFabQcHdr.Item("QcSNo")))
                    Param = Cmd.Parameters.Add("@Finyear", Val(oFabQcHdr.Item("Finyear")))
                    ' @QcNo is InputOutput in the same way as @RetNo in kTrimRetSave. It is read
                    ' back only when OpType is "New".
                    ParamOut = Cmd.Parameters.Add("@QcNo", Val(oFabQcHdr.Item("QcNo")))
                    ParamOut.Direction = ParameterDirection.InputOutput
                    ParamOut.SqlDbType = SqlDbType.Int

                    Param = Cmd.Parameters.Add("@RecNo", Val(oFabQcHdr.Item("RecNO")))
                    Param = Cmd.Parameters.Add("@QcDt", oFabQcHdr.Item("QcDt"))

                    Param = Cmd.Parameters.Add("@Remarks", Trim(oFabQcHdr.Item("Remarks")))
                    Param = Cmd.Parameters.Add("@OpType", Trim(oFabQcHdr.Item("OpType")))
                    ' Before the header procedure changes an existing QC, QcUpdDtl runs with flag
                    ' 0. For "Delete" this is the only status call, because the flag 1 call near
                    ' the end is skipped.
                    If Trim(oFabQcHdr.Item("OpType")) <> "New" Then
                        lngQcNo = Val(oFabQcHdr.Item("QcNo"))
                        ' The column is read as "RecNo" here but as "RecNO" elsewhere. DataRow
                        ' lookup by name is case-insensitive when only one column matches, so both
                        ' reach the same value.
                        QcUpdDtl(lngQcNo, 0, Val(oFabQcHdr.Item("RecNo")), Type)
                    End If
                    Cmd.ExecuteNonQuery()
                    If Trim(oFabQcHdr.Item("OpType")) = "New" Then
                        lngQcNo = ParamOut.Value
                    End If
                    oFabQcHdr = Nothing
                    'End of Header Part
                    Try
                        ' A missing tblFabQcDtl table raises a NullReferenceException, which is
                        ' swallowed so the taka rows and status update still run.
                        If DsFabQc.Tables("tblFabQcDtl").Rows.Count <> 0 Then
                            Dim oFabQcDtl As DataTable 'Retrieving the Detail table
                            oFabQcDtl = DsFabQc.Tables("tblFabQcDtl")
                            Dim i1, j1 As Integer
                            For j1 = 0 To oFabQcDtl.Rows.Count - 1
                                Cmd = New SqlClient.SqlCommand
                                Param = New SqlClient.SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "kFabQcDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                Param = Cmd.Parameters.Add("@QcNo", Val(lngQcNo))
                                Param = Cmd.Parameters.Add("@SLNO", Trim(oFabQcDtl.Rows(j1).Item("SLNO")))
                                Param = Cmd.Parameters.Add("@RecSLNO", Val(oFabQcDtl.Rows(j1).Item("RecSLNO")))
                                ' "qcQty" and "QcQTyB" resolve to the QcQty and QcQtyB columns
                                ' through the same case-insensitive lookup.
                                Param = Cmd.Parameters.Add("@QcQty", Val(oFabQcDtl.Rows(j1).Item("qcQty")))
                                Param = Cmd.Parameters.Add("@QcQtyA", Val(oFabQcDtl.Rows(j1).Item("QcQtyA")))
                                Param = Cmd.Parameters.Add("@QcQtyB", Val(oFabQcDtl.Rows(j1).Item("QcQTyB")))
                                Param = Cmd.Parameters.Add("@ExcessQty", Val(oFabQcDtl.Rows(j1).Item("ExcessQty")))
                                Param = Cmd.Parameters.Add("@Shortage", Val(oFabQcDtl.Rows(j1).Item("Shortage")))
                                Param = Cmd.Parameters.Add("@Reason", Trim(oFabQcDtl.Rows(j1).Item("Reason")))
                                Param = Cmd.Parameters.Add("@Reject", Val(oFabQcDtl.Rows(j1).Item("Reject")))
                                Param = Cmd.Parameters.Add("@Unit", Trim(oFabQcDtl.Rows(j1).Item("Unit")))
                                Param = Cmd.Parameters.Add("@BinNo", Trim(oFabQcDtl.Rows(j1).Item("BinNo")))
                                Param = Cmd.Parameters.Add("@OpType", Trim(oFabQcDtl.Rows(j1).Item("OpType")))
                                Param = Cmd.Parameters.Add("@RowType", Trim(oFabQcDtl.Rows(j1).Item("RowType")))
                                Cmd.ExecuteNonQuery()
                            Next
                            oFabQcDtl = Nothing
                        End If

                    Catch nullExp
                    End Try 'End of Detail Part
                    Try
                        ' The taka rows have their own Try with an empty Catch, so a missing
                        ' tblQcTakaDtl table does not stop the header and detail rows from
                        ' committing.
                        If DsFabQc.Tables("tblQcTakaDtl").Rows.Count <> 0 Then
                            Dim oFabQcDtl As DataTable 'Retrieving the Detail table
                            oFabQcDtl = DsFabQc.Tables("tblQcTakaDtl")
                            Dim i1, j1 As Integer
                            For j1 = 0 To oFabQcDtl.Rows.Count - 1
                                Cmd = New SqlClient.SqlCommand
                                Param = New SqlClient.SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "kFabQcTakaSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With


                                Param = Cmd.Parameters.Add("@QcNo", Val(lngQcNo))
                                Param = Cmd.Parameters.Add("@QcSlno", Val(oFabQcDtl.Rows(j1).Item("QcSlno")))
                                Param = Cmd.Parameters.Add("@Shade", Trim(oFabQcDtl.Rows(j1).Item("Shade")))
                                ' TotalTakka and TotalQty are passed as trimmed text rather than
                                ' through Val, so the procedure receives strings for these values.
                                Param = Cmd.Parameters.Add("@TotalTakka", Trim(oFabQcDtl.Rows(j1).Item("TotalTakka")))
                                Param = Cmd.Parameters.Add("@TotalQty", Trim(oFabQcDtl.Rows(j1).Item("TotalQty")))
                                Param = Cmd.Parameters.Add("@TakkaSNo", Trim(oFabQcDtl.Rows(j1).Item("TakkaSno")))
                                Param = Cmd.Parameters.Add("@OpType", Trim(oFabQcDtl.Rows(j1).Item("OpType")))
                                Cmd.ExecuteNonQuery()

                            Next
                            oFabQcDtl = Nothing
                        End If

                    Catch nullExp1
                    End Try 'End of Detail Part
                    ' Only OpTypes other than "Delete" get the flag 1 status update after the rows
                    ' are written.
                    If Trim(DsFabQc.Tables("tblFabQcHdr").Rows(0).Item("OpType")) <> "Delete" Then

                        QcUpdDtl(lngQcNo, 1, Val(DsFabQc.Tables("tblFabQcHdr").Rows(0).Item("RecNO")), Type)
                    End If
                End If


                ' The number is assigned even when the DataSet has no tables. lngQcNo then keeps
                ' its default, and the method returns "0" after an empty commit.
                kFabQcSave = lngQcNo
                sqlTran.Commit()
            Catch ex As SqlClient.SqlException
                sqlTran.Rollback()
                ' A SqlException from the header, any row or either QcUpdDtl call ends up here, so
                ' none of the rows stay saved.
                kFabQcSave = ex.Message
            End Try
        Finally
            Cmd = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' The selector is the opposite of TrimRetUpdDtl: QcType 0 selects kFabQcUpdate and any other
    ''' value selects kMultiFabQcUpdate. Exceptions are passed on to the caller, so a failed
    ''' status update stops kFabQcSave from committing. The result also replaces the
    ''' shared DS field.
    ''' </summary>
    Public Function QcUpdDtl(ByVal lngQcNO As Long, ByVal Type As Integer, ByVal lngRecNO As Long, ByVal QcType As Integer) As XmlDocument
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        DS = New DataSet
        Dim i As Long
        Try
            Cmd = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With Cmd
                If QcType = 0 Then
                    .Connection = SqlCon
                    .CommandText = "kFabQcUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                Else
                    .Connection = SqlCon
                    .CommandText = "kMultiFabQcUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End If
            End With
            Param = Cmd.Parameters.Add("@QcNO", Val(lngQcNO))
            Param = Cmd.Parameters.Add("@IntType", Val(Type))
            Param = Cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)
            ' Unlike TrimRetUpdDtl, this helper runs the procedure through Fill, so its result
            ' sets are loaded into DS and converted to XML. Both callers in kFabQcSave discard the
            ' returned document.
            SqlDataAdap.Fill(DS)
            QcUpdDtl = New XmlDocument
            QcUpdDtl = GetXMLDoc(DS)
            Return QcUpdDtl
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches an existing QC for editing. No Transaction is set on this command, so it always runs
    ''' outside any transaction. The result is converted from DS to XML, and on error the connection
    ''' is released and the exception is rethrown.
    ''' </summary>
    <WebMethod(Description:="Fabric Edit Retrieve")> Public Function FabQcEdit(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument
        Dim Cmd As SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            SqlDataAdap = New SqlClient.SqlDataAdapter
            With Cmd
                .Connection = SqlCon
                .CommandText = "kFabQcEdit"
                .CommandType = CommandType.StoredProcedure

            End With
            Param = Cmd.Parameters.Add("@QcNO", Val(lngQcNo))
            Param = Cmd.Parameters.Add("@Type", Trim(QcType))
            SqlDataAdap = New SqlClient.SqlDataAdapter(Cmd)
            ' The connection is released right after Fill, so the XML is built from data already
            ' held in DS.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            FabQcEdit = New XmlDocument
            FabQcEdit = GetXMLDoc(DS)
            Return FabQcEdit
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

End Class
