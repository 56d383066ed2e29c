Imports System.Configuration
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Writes a critical path's detail and user rows using a connection and transaction the caller
    ''' has already opened. It neither commits nor rolls back, so any exception propagates with the
    ''' caller's transaction still pending. The incoming sqlCommand is only reused as a variable: a
    ''' fresh command is built for every statement. Every statement keys on the first Header row's
    ''' CriticalPathNo, so Header must hold at least one row.
    ''' </summary>
    <WebMethod()> _
    Private Function InsertDetails(ByVal CriticalPathS As DataSet, ByVal sqlConnection As SqlClient.SqlConnection, ByVal sqlTransaction As SqlClient.SqlTransaction, ByVal sqlCommand As SqlClient.SqlCommand)
        Dim StrSql As StringBuilder = New StringBuilder
        StrSql.Remove(0, StrSql.Length)
        StrSql.Append(" insert into tblCPdtl (TANo, TrackId, First_PlannedDt, PlannedDt, LeadDays, Depend_TrackId, TASlno,TaskGroup)")
        StrSql.Append(" values (@TANo,@TrackId,@First_PlannedDt,@PlannedDt,@LeadDays,@Depend_TrackId,@TASlno,@TaskGroup) ")

        ' One insert runs per Detail row. A new SqlCommand each time keeps parameters from
        ' accumulating across rows, since AddWithValue appends to the command's collection.
        For Each DRowDtl As DataRow In CriticalPathS.Tables("Detail").Rows
            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString

            sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
            sqlCommand.Parameters.AddWithValue("@TrackId", DRowDtl.Item("TaskID"))
            sqlCommand.Parameters.AddWithValue("@First_PlannedDt", DRowDtl.Item("FirstPlannedDate"))
            sqlCommand.Parameters.AddWithValue("@PlannedDt", DRowDtl.Item("PlannedDate"))
            sqlCommand.Parameters.AddWithValue("@LeadDays", DRowDtl.Item("Days"))
            sqlCommand.Parameters.AddWithValue("@Depend_TrackId", DRowDtl.Item("DependantTaskID"))
            sqlCommand.Parameters.AddWithValue("@TASlno", DRowDtl.Item("SerialNo"))

            ' IsTaskColorWise picks the task group: True stores "C" and anything else stores "D".
            ' Only "C" rows are expanded per colour by the batch further down.
            If CBool(DRowDtl.Item("IsTaskColorWise")) = True Then
                sqlCommand.Parameters.AddWithValue("@TaskGroup", "C")
            Else
                sqlCommand.Parameters.AddWithValue("@TaskGroup", "D")
            End If

            sqlCommand.ExecuteScalar()
        Next

        ' User rows are inserted only after every Detail row exists. ActualDt starts out as the
        ' matching Detail row's FirstPlannedDate.
        StrSql.Remove(0, StrSql.Length)
        StrSql.Append(" insert into tblCPuserdtl(TAno,TrackID,UserID,ActualDt) ")
        StrSql.Append(" values (@TAno,@TrackID,@UserID,@ActualDt) ")
        For Each DRowUserDtl As DataRow In CriticalPathS.Tables("UserDetail").Rows
            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString

            sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
            sqlCommand.Parameters.AddWithValue("@TrackId", DRowUserDtl.Item("TaskID"))
            sqlCommand.Parameters.AddWithValue("@UserID", DRowUserDtl.Item("UserID"))
            ' The Select filter splices TaskID into the expression unquoted, so it is compared as
            ' a number. Index (0) throws when no Detail row matches; for example, a UserDetail
            ' TaskID of 7 needs a Detail row with TaskId 7.
            sqlCommand.Parameters.AddWithValue("@ActualDt", CriticalPathS.Tables("Detail").Select(" TaskId = " & DRowUserDtl.Item("TaskID").ToString)(0).Item("FirstPlannedDate"))
            sqlCommand.ExecuteScalar()
        Next

        ' One batch re-expands the colour-wise user rows. It drops any leftover #temptblCPuserdtl
        ' on this connection, copies this path's user rows whose task is in group "C" into it,
        ' deletes those rows from tblCPuserdtl, then inserts them back from the temp table. The
        ' drop-if-exists step lets the batch run again on the same connection; group "D" rows are
        ' untouched.
        StrSql.Remove(0, StrSql.Length)
        StrSql.Append(" if object_id('tempdb..#temptblCPuserdtl') is not null ")
        StrSql.Append(" drop table #temptblCPuserdtl ")
        StrSql.Append(" select D.TANo,D.TrackId,UserId,TaskGroup into #temptblCPuserdtl from tblCPdtl as D,tblCPuserdtl as U where D.TAno = U.TAno and D.TrackID = U.TrackId and D.TAno = @TAno and TaskGroup = 'C' ")
        StrSql.Append(" delete tblcpuserdtl from tblCPdtl as D,tblCPuserdtl as U where D.TAno = U.TAno and D.TrackID = U.TrackId and D.TAno = @TAno and TaskGroup = 'C' ")


        ' The re-insert depends on order type. For bulk orders, each saved user/task pair joins
        ' ViewColorStylewise through the header's IPOno, giving one row per colour: a pair whose
        ' IPO has three colours becomes three rows. Otherwise one row with ColorID 0 is written.
        StrSql.Append(" insert into tblCPuserdtl(TANo,TrackID,ColorID,UserID,ActualDt) ")
        If CBool(CriticalPathS.Tables("Header").Rows(0).Item("OrderTypeIsBulk")) = True Then
            StrSql.Append(" select H.TAno,D.TrackID,C.ColorID,U.UserID,D.First_PlannedDt ")
            StrSql.Append(" from #temptblCpuserdtl as U,tblCPhdr as H,tblCPdtl as D,ViewColorStylewise as C ")
            StrSql.Append(" where U.TAno = H.TAno  and U.TrackID = D.TrackID And H.TAno = D.TAno And H.IPOno = C.IPOno ")
        Else
            StrSql.Append(" select H.TAno,D.TrackID,0 as ColorID,U.UserID,D.First_PlannedDt ")
            StrSql.Append(" from #temptblCpuserdtl as U,tblCPhdr as H,tblCPdtl as D ")
            StrSql.Append(" where U.TAno = H.TAno  and U.TrackID = D.TrackID And H.TAno = D.TAno ")
        End If

        ' Only @TANo is bound. The temp table supplies task and user, and the header and detail
        ' tables supply the rest.
        sqlCommand = New SqlClient.SqlCommand
        sqlCommand.Connection = sqlConnection
        sqlCommand.Transaction = sqlTransaction
        sqlCommand.CommandText = StrSql.ToString
        sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
        sqlCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Deletes the header, detail and user rows for the Header row's CriticalPathNo, then resets
    ''' TAStatus to 'N' on either the order header (bulk, matched by IpoNo) or the sample header
    ''' (matched by SampleId). All four statements share one transaction, so a failure anywhere
    ''' leaves every table unchanged. The exception is swallowed and reported only as False.
    ''' </summary>
    <WebMethod()> _
    Public Function DeleteCriticalPath(ByVal CriticalPathS As DataSet) As Boolean
        Dim sqlCon As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        sqlCon.Open()
        Dim sqlCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Dim StrSql As StringBuilder = New StringBuilder
        StrSql.Append(" delete tblcphdr ")
        StrSql.Append(" where TANo = @TANo ")
        Dim sqlTransaction As SqlClient.SqlTransaction = sqlCon.BeginTransaction
        Try
            sqlCommand.Connection = sqlCon
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString
            sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
            sqlCommand.ExecuteScalar()

            StrSql.Remove(0, StrSql.Length)
            StrSql.Append(" delete tblCPdtl where TAno = @TAno ")

            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlCon
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString
            sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
            sqlCommand.ExecuteScalar()

            StrSql.Remove(0, StrSql.Length)
            StrSql.Append(" delete tblCPuserdtl where TAno = @TAno ")

            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlCon
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString
            sqlCommand.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0).Item("CriticalPathNo"))
            sqlCommand.ExecuteScalar()

            StrSql.Remove(0, StrSql.Length)
            ' OrderTypeIsBulk is read twice: once to choose the statement and once to bind its
            ' parameter. Both reads see the same row, so the statement and the parameter always
            ' match.
            If CBool(CriticalPathS.Tables("Header").Rows(0).Item("OrderTypeIsBulk")) = True Then
                StrSql.Append("update tblorderhdr set TAStatus = 'N' where IpoNo = @IpoNo")
            Else
                StrSql.Append("update tblsamplehdr set TAStatus = 'N' where SampNo = @SampleID")
            End If

            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlCon
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString
            If CBool(CriticalPathS.Tables("Header").Rows(0).Item("OrderTypeIsBulk")) = True Then
                sqlCommand.Parameters.AddWithValue("@IpoNo", CriticalPathS.Tables("Header").Rows(0).Item("IpoNo"))
            Else
                sqlCommand.Parameters.AddWithValue("@SampleID", CriticalPathS.Tables("Header").Rows(0).Item("SampleId"))
            End If
            sqlCommand.ExecuteScalar()
            sqlTransaction.Commit()
            Return True
        Catch Exp As Exception
            sqlTransaction.Rollback()
            Return False
        Finally
            sqlCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends one work-in-progress history entry for the zero-based row TaskIndex of the Task
    ''' table; an index outside 0 to Rows.Count - 1 throws before anything is written. The comment
    ''' text and Slno come from the last WIP row, so the new note must be that row. An empty WIP
    ''' table gives index -1 and throws. Errors roll back and are rethrown.
    ''' </summary>
    <WebMethod()> _
    Public Function InsertWIP(ByVal DS As DataSet, ByVal TaskIndex As Integer)

        Dim sqlCon As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        sqlCon.Open()
        Dim sqlCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Dim StrSql As StringBuilder = New StringBuilder
        StrSql.Append(" insert into tblCPhistorydtl(TANo,TrackID,ColorID,UserID,WIPDt,WIP,Slno) ")
        StrSql.Append(" values(@TANo,@TrackID,@ColorID,@UserID,@WIPDt,@WIP,@Slno) ")
        Dim sqlTransaction As SqlClient.SqlTransaction
        Try

            sqlTransaction = sqlCon.BeginTransaction

            sqlCommand = New SqlClient.SqlCommand
            sqlCommand.Connection = sqlCon
            sqlCommand.Transaction = sqlTransaction
            sqlCommand.CommandText = StrSql.ToString
            sqlCommand.Parameters.AddWithValue("@TANo", DS.Tables("Task").Rows(TaskIndex).Item("Tano"))
            sqlCommand.Parameters.AddWithValue("@TrackId", DS.Tables("Task").Rows(TaskIndex).Item("TaskID"))
            sqlCommand.Parameters.AddWithValue("@ColorID", DS.Tables("Task").Rows(TaskIndex).Item("ColorID"))
            sqlCommand.Parameters.AddWithValue("@UserID", DS.Tables("Task").Rows(TaskIndex).Item("UserID"))
            ' WIPDt is the web server's clock at the moment of the call, not a time sent by the
            ' client.
            sqlCommand.Parameters.AddWithValue("@WIPDt", Date.Now)
            sqlCommand.Parameters.AddWithValue("@WIP", DS.Tables("WIP").Rows(DS.Tables("WIP").Rows.Count - 1).Item("Comments"))
            sqlCommand.Parameters.AddWithValue("@Slno", DS.Tables("WIP").Rows(DS.Tables("WIP").Rows.Count - 1).Item("Slno"))
            sqlCommand.ExecuteScalar()
            sqlTransaction.Commit()

        Catch Exp As Exception
            sqlTransaction.Rollback()
            Throw
        Finally
            sqlCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves completion status for every Task row in one transaction, matching each row on TAno,
    ''' TrackID, ColorID and UserID. ColorID must therefore equal the stored value, which
    ''' InsertDetails writes as 0 for non-bulk orders. A row whose key matches nothing updates zero
    ''' rows without error. Any failure rolls back all rows and rethrows.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateTask(ByVal DS As DataSet)


        Dim sqlCon As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        sqlCon.Open()
        Dim sqlCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Dim StrSql As StringBuilder = New StringBuilder
        StrSql.Append(" update tblCPuserdtl set ActualDt = @ActualDt,Status = @Status,Remarks = @Remarks ")
        StrSql.Append(" where TAno = @TAno and TrackID = @TrackID and ColorID = @ColorID and UserID = @UserID ")
        Dim sqlTransaction As SqlClient.SqlTransaction = sqlCon.BeginTransaction
        Try


            For Each DRow As DataRow In DS.Tables("Task").Rows

                sqlCommand = New SqlClient.SqlCommand
                sqlCommand.Connection = sqlCon
                sqlCommand.Transaction = sqlTransaction
                sqlCommand.CommandText = StrSql.ToString
                sqlCommand.Parameters.AddWithValue("@TANo", DRow.Item("Tano"))
                sqlCommand.Parameters.AddWithValue("@TrackId", DRow.Item("TaskID"))
                sqlCommand.Parameters.AddWithValue("@ColorID", DRow.Item("ColorID"))
                sqlCommand.Parameters.AddWithValue("@UserID", DRow.Item("UserID"))
                sqlCommand.Parameters.AddWithValue("@ActualDt", DRow.Item("CompletedDate"))
                ' Completed maps to the Status flag: True gives "Y" and False gives "N".
                ' CompletedDate is stored as ActualDt in both cases.
                If CBool(DRow.Item("Completed")) = True Then
                    sqlCommand.Parameters.AddWithValue("@Status", "Y")
                Else
                    sqlCommand.Parameters.AddWithValue("@Status", "N")
                End If
                sqlCommand.Parameters.AddWithValue("@Remarks", DRow.Item("Remarks"))
                sqlCommand.ExecuteScalar()
            Next

            sqlTransaction.Commit()
        Catch Exp As Exception
            sqlTransaction.Rollback()
            Throw
        Finally
            sqlCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the images linked to one order number. The join pairs each tblOrderImageDtl row with
    ''' its tblImageMst entry, giving one row of Ipono and ImageData per linked image in the
    ''' DataSet's single table. An order with no images yields an empty table. The method opens its
    ''' own connection and closes it in Finally.
    ''' </summary>
    <WebMethod()> _
       Public Function GetImage(ByVal Ipono As String) As DataSet
        Dim ES As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        ES.Open()
        Dim StrSql As StringBuilder = New StringBuilder
        Dim Ds As New DataSet
        Try
            Dim SqlCmd As New SqlClient.SqlCommand
            Dim SqlPa As New SqlClient.SqlParameter
            StrSql.Append(" select Ipono,ImageData ")
            StrSql.Append(" from tblImageMst as M,tblOrderImageDtl as O ")
            StrSql.Append(" where O.ImageId = M.ImageId and O.Ipono = @Ipono")
            With SqlCmd
                .Connection = ES
                .CommandText = StrSql.ToString
                .CommandType = CommandType.Text
            End With
            SqlCmd.Parameters.AddWithValue("@Ipono", Ipono)
            Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SqlCmd)
            da.Fill(Ds)
            Return Ds
        Catch ex As Exception
            Throw
        Finally
            ES.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs bTimeandAction and returns every result set it produces as tables of the DataSet. The
    ''' condition strings, template type and company go to the procedure unchanged as parameters.
    ''' The command uses the class-level SqlCon between MakeConnect and DisposeConnect, and
    ''' DisposeConnect runs in Finally even when Fill throws.
    ''' </summary>
    <WebMethod(Description:="TAREt")> _
    Public Function GetTA(ByVal TrackIdCond As String, ByVal TrackCond As String, ByVal StrCond As String, ByVal StrTempType As String, ByVal Company As String) As DataSet
        Dim Ds As DataSet = New DataSet
        MakeConnect()
        Try
            Dim SqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
            Dim SqlPa As SqlClient.SqlParameter = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = Me.SqlCon
                .CommandText = "bTimeandAction"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlCmd.Parameters.AddWithValue("@TrackIdCond", TrackIdCond)
            SqlCmd.Parameters.AddWithValue("@TrackCond", TrackCond)
            SqlCmd.Parameters.AddWithValue("@StrCond", StrCond)
            SqlCmd.Parameters.AddWithValue("@TempType", StrTempType)
            SqlCmd.Parameters.AddWithValue("@CompanyId", Company)
            Dim Da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SqlCmd)
            Da.Fill(Ds)
            Return Ds
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Sends each row of the first table decoded from xmlDoc to VTargetSave with the same prodid.
    ''' No transaction is used, so rows sent before a SqlException stay saved; the loop stops there
    ''' and returns the exception's message. On success the return value is never assigned and comes
    ''' back as Nothing. Other exception types propagate.
    ''' </summary>
    <WebMethod(Description:="TargetSave")> _
    Public Function TargetSave(ByVal xmlDoc As XmlDocument, ByVal prodid As Integer) As String
        Dim row As DataRow
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlpa As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim ds As DataSet = New DataSet
        Dim k As Long
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            If ds.Tables.Count > 0 Then
                For Each row In ds.Tables(0).Rows
                    sqlcmd = New SqlClient.SqlCommand
                    sqlpa = New SqlClient.SqlParameter
                    With sqlcmd
                        .Connection = Me.SqlCon
                        .CommandText = "VTargetSave"
                        .CommandType = CommandType.StoredProcedure
                    End With

                    sqlpa = sqlcmd.Parameters.Add("@ProdPlanID", prodid)
                    ' Val reads the leading number of Target: "12.5" gives 12.5, "12kg" gives 12,
                    ' and text without leading digits gives 0. plandt is sent as trimmed text.
                    sqlpa = sqlcmd.Parameters.Add("@Target", Val(row.Item("Target")))
                    sqlpa = sqlcmd.Parameters.Add("@pnldt", Trim(row.Item("plandt")))

                    sqlcmd.ExecuteNonQuery()
                Next
            End If
        Catch SqlExc As SqlClient.SqlException
            TargetSave = SqlExc.Message
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one sales country from the first row of the first decoded table through
    ''' spSaveSalesCountry, inside the class-level sqlTran. Success returns the country id as text,
    ''' and any exception returns its message after rollback. If the document decodes to no rows,
    ''' nothing is sent and "0" is returned.
    ''' </summary>
    <WebMethod()> _
    Public Function SaveSalesCountry(ByVal XmlDoc As XmlDocument) As String
        Dim Ds As New DataSet
        Dim Sqlcmd As New SqlClient.SqlCommand
        Dim Sqlpa As New SqlClient.SqlParameter
        Dim SqlIdpa As New SqlClient.SqlParameter
        Dim k As Long

        Ds = cnvtToDs(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If Ds.Tables.Count <> 0 AndAlso Ds.Tables(0).Rows.Count > 0 Then
                With Ds.Tables(0).Rows(0)
                    Sqlcmd = New SqlClient.SqlCommand
                    Sqlpa = New SqlClient.SqlParameter
                    With Sqlcmd
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spSaveSalesCountry"
                        .Transaction = sqlTran
                    End With
                    ' @CountryId is both input and output. A new country reads its id back from
                    ' the parameter after the call, while an edit of country 12 returns "12"
                    ' unchanged.
                    SqlIdpa = Sqlcmd.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                    SqlIdpa.Direction = ParameterDirection.InputOutput
                    SqlIdpa.SqlDbType = SqlDbType.Int
                    Sqlpa = Sqlcmd.Parameters.Add("@CountryName", Trim(.Item("CountryName")))
                    Sqlpa = Sqlcmd.Parameters.Add("@Active", Trim(.Item("Active")))
                    Sqlpa = Sqlcmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    Sqlpa = Sqlcmd.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                    Sqlpa = Sqlcmd.Parameters.Add("@CreatedOn", Trim(.Item("CreatedOn")))
                    Sqlpa = Sqlcmd.Parameters.Add("@ModifiedBy", Val(.Item("ModifiedBy")))
                    Sqlpa = Sqlcmd.Parameters.Add("@ModifiedOn", Trim(.Item("ModifiedOn")))
                    Sqlpa = Sqlcmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    Sqlcmd.ExecuteNonQuery()
                    Dim Chk As String = Trim(.Item("Optype"))
                    ' The comparison is case-sensitive, so only the exact text "New" reads the
                    ' output id; "new" is handled as an edit.
                    If Trim(.Item("OpType")) = "New" Then
                        k = CLng(SqlIdpa.Value)
                    Else
                        k = Val(.Item("CountryId"))
                    End If
                End With
                sqlTran.Commit()
            End If
            Return k
        Catch sqlExc As SqlClient.SqlException
            sqlTran.Rollback()
            Return sqlExc.Message
        Catch Exc As Exception
            sqlTran.Rollback()
            Return Exc.Message
        Finally
            ' sqlTran is a class-level field shared with the other save methods, and it is cleared
            ' here once the transaction has ended.
            sqlTran = Nothing
            Sqlcmd = Nothing
            Sqlpa = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod()> _
    Public Function SaveDepartment(ByVal XmlDoc As XmlDocument) As String
        Dim Ds As New DataSet
        Dim Sqlcmd As New SqlClient.SqlCommand
        Dim Sqlpa As New SqlClient.SqlParameter
        Dim SqlIdpa As New SqlClient.SqlParameter
        Dim k As Long

        Ds = cnvtToDs(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If Ds.Tables.Count <> 0 AndAlso Ds.Tables(0).Rows.Count > 0 Then
                With Ds.Tables(0).Rows(0)
                    Sqlcmd = New SqlClient.SqlCommand
                    Sqlpa = New SqlClient.SqlParameter
                    With Sqlcmd
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "SPSaveDepartmentMst"
                        .Transaction = sqlTran
                    End With
                    SqlIdpa = Sqlcmd.Parameters.Add("@Dept_id", Val(.Item("Dept_id")))
                    SqlIdpa.Direction = ParameterDirection.InputOutput
                    SqlIdpa.SqlDbType = SqlDbType.Int
                    Sqlpa = Sqlcmd.Parameters.Add("@Description", Trim(.Item("Description")))
                    Sqlpa = Sqlcmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    Sqlcmd.ExecuteNonQuery()
                    Dim Chk As String = Trim(.Item("Optype"))
                    If Trim(.Item("OpType")) = "New" Then
                        k = CLng(SqlIdpa.Value)
                    Else
                        k = Val(.Item("Dept_id"))
                    End If
                End With
                sqlTran.Commit()
            End If
            Return k
        Catch sqlExc As SqlClient.SqlException
            sqlTran.Rollback()
            Return sqlExc.Message
        Catch Exc As Exception
            sqlTran.Rollback()
            Return Exc.Message
        Finally
            sqlTran = Nothing
            Sqlcmd = Nothing
            Sqlpa = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
