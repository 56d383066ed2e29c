#Region " Imports "
Imports System.Web.Services
Imports System.Xml
Imports System.Data
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Math
#End Region

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

#Region "Pay Daily Attendance Save"
    ''' <summary>
    ''' Applies a batch of daily attendance changes in one transaction. Up to three optional tables
    ''' are handled in a fixed order: LeaveRollBack rows through HPayLeaveRollBackCommit, Attendance
    ''' rows through HPayDailyAttnSave, then LeaveUpdate rows through HPayLeaveRollBackCommit again.
    ''' Any absent table is skipped, so a document may carry any subset. A SqlException anywhere
    ''' rolls back all stages and returns its message; success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Pay Daily Attendance Save")> Public Function PayDailyAttnSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCom As New SqlCommand                    'Object Defination part
        Dim sprmPayDailyAttn As SqlParameter
        Dim i As Integer
        Dim DsPayDlyAttn As New DataSet
        Dim DtPayDlyAttn As DataTable
        DsPayDlyAttn = RetDataSet(XmlDoc)
        Try
            MakeConnect()                               'Create Connection
            sqlTran = SqlCon.BeginTransaction

            Dim DtLeaveRollBack As DataTable
            ' The LeaveRollBack rows reach the procedure before any attendance row is saved. The
            ' LeaveUpdate rows reach the same procedure only after the attendance rows.
            If DsPayDlyAttn.Tables.Contains("LeaveRollBack") Then
                SqlCom = New SqlCommand
                With SqlCom                         'SqlCom Properties
                    .Connection = SqlCon            'SQLConnection intialised
                    .CommandType = CommandType.StoredProcedure 'Command Type
                    .CommandText = "HPayLeaveRollBackCommit"      'SP Name
                    .Transaction = sqlTran
                End With
                DtLeaveRollBack = DsPayDlyAttn.Tables("LeaveRollBack")
                ' One command per table is reused for every row. Parameters.Clear at the end of
                ' each pass keeps the same names from being added twice.
                For i = 0 To DtLeaveRollBack.Rows.Count - 1 'CommandText is existing SPname
                    sprmPayDailyAttn = New SqlParameter
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@PayPeriodId", Val(DtLeaveRollBack.Rows(i).Item("PayPeriodId"))) 'Input Param defination
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@AttDate", Trim(DtLeaveRollBack.Rows(i).Item("AttDate")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@CompanyId", Val(DtLeaveRollBack.Rows(i).Item("CompanyId")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@OpType", Trim(DtLeaveRollBack.Rows(i).Item("OpType")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@Cond", Trim(DtLeaveRollBack.Rows(i).Item("Cond")))
                    SqlCom.ExecuteNonQuery()            'Command Execute
                    SqlCom.Parameters.Clear()           'Clear the Command 
                Next
                DtLeaveRollBack = Nothing
            End If

            If DsPayDlyAttn.Tables.Contains("Attendance") Then
                SqlCom = New SqlCommand             'Object Initialisation part
                With SqlCom                         'SqlCom Properties
                    .Connection = SqlCon            'SQLConnection intialised
                    .CommandType = CommandType.StoredProcedure 'Command Type
                    .CommandText = "HPayDailyAttnSave" 'SP Name
                    .Transaction = sqlTran
                End With
                DtPayDlyAttn = DsPayDlyAttn.Tables("Attendance")
                For i = 0 To DtPayDlyAttn.Rows.Count - 1 'CommandText is existing SPname
                    sprmPayDailyAttn = New SqlParameter
                    ' Numeric ids, amounts and counts go through Val, so blank text gives 0.
                    ' Dates, times and text fields are trimmed strings.
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@PayPeriodId", Val(DtPayDlyAttn.Rows(i).Item("PayPeriodId"))) 'Input Param defination
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@AttDate", Trim(DtPayDlyAttn.Rows(i).Item("AttDate")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@EmpId", Val(DtPayDlyAttn.Rows(i).Item("EmpId")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@AttType", Trim(DtPayDlyAttn.Rows(i).Item("AttType")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@LeaveId", Val(DtPayDlyAttn.Rows(i).Item("LeaveId")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@InTime", Trim(DtPayDlyAttn.Rows(i).Item("InTime")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@OutTime", Trim(DtPayDlyAttn.Rows(i).Item("OutTime")))
                    ' TotHours is sent as text, while OTHours and ExOt are numbers, e.g. OTHours
                    ' "2.5" sends 2.5 and "" sends 0.
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@TotHours", Trim(DtPayDlyAttn.Rows(i).Item("TotHours")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@OTHours", Val(DtPayDlyAttn.Rows(i).Item("OTHours")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@ExOt", Val(DtPayDlyAttn.Rows(i).Item("ExOt")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@SlNo", Val(DtPayDlyAttn.Rows(i).Item("SlNo")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@NoofShift", Val(DtPayDlyAttn.Rows(i).Item("NoofShift")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@AllowAmt", Val(DtPayDlyAttn.Rows(i).Item("AllowAmt")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@Type", Trim(DtPayDlyAttn.Rows(i).Item("Type")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@Remarks", Trim(DtPayDlyAttn.Rows(i).Item("Remarks")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@PunchType", Trim(DtPayDlyAttn.Rows(i).Item("PunchType")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@BOutTime", Trim(DtPayDlyAttn.Rows(i).Item("BOutTime")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@LateArrival", Trim(DtPayDlyAttn.Rows(i).Item("LateArrival")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@Earlydeparture", Trim(DtPayDlyAttn.Rows(i).Item("EarlyDeparture")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@sftID", Val(DtPayDlyAttn.Rows(i).Item("SftID")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@GraceTime", Trim(DtPayDlyAttn.Rows(i).Item("GraceTime")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@ActEndTime", Trim(DtPayDlyAttn.Rows(i).Item("ActendTime")))
                    SqlCom.ExecuteNonQuery()            'Command Execute
                    SqlCom.Parameters.Clear()           'Clear the Command 
                Next
                DtPayDlyAttn = Nothing
            End If

            Dim DtLeaveUpdate As DataTable
            ' Uses the same columns and procedure as the LeaveRollBack stage; only its place after
            ' the attendance rows and the row values differ.
            If DsPayDlyAttn.Tables.Contains("LeaveUpdate") Then
                SqlCom = New SqlCommand
                With SqlCom                         'SqlCom Properties
                    .Connection = SqlCon            'SQLConnection intialised
                    .CommandType = CommandType.StoredProcedure 'Command Type
                    .CommandText = "HPayLeaveRollBackCommit"      'SP Name
                    .Transaction = sqlTran
                End With
                DtLeaveUpdate = DsPayDlyAttn.Tables("LeaveUpdate")
                For i = 0 To DtLeaveUpdate.Rows.Count - 1 'CommandText is existing SPname
                    sprmPayDailyAttn = New SqlParameter
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@PayPeriodId", Val(DtLeaveUpdate.Rows(i).Item("PayPeriodId"))) 'Input Param defination
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@AttDate", Trim(DtLeaveUpdate.Rows(i).Item("AttDate")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@CompanyId", Val(DtLeaveUpdate.Rows(i).Item("CompanyId")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@OpType", Trim(DtLeaveUpdate.Rows(i).Item("OpType")))
                    sprmPayDailyAttn = SqlCom.Parameters.Add("@Cond", Trim(DtLeaveUpdate.Rows(i).Item("Cond")))
                    SqlCom.ExecuteNonQuery()            'Command Execute
                    SqlCom.Parameters.Clear()           'Clear the Command 
                Next
                DtLeaveUpdate = Nothing
            End If

            ' Commits only after every table present has been processed. With no tables present,
            ' it commits an empty transaction.
            sqlTran.Commit()                        'Commits the sqlTran Object
        Catch ex As SqlException
            ' Only a SqlException triggers this rollback. Any other exception passes out after
            ' Finally disposes the connection.
            sqlTran.Rollback()
            Return (ex.Message)
        Finally
            DisposeConnect()                            'Dispose Connection 
            SqlCom = Nothing
        End Try
    End Function
#End Region

#Region "Pay Daily Attendance Details to Get"
    ''' <summary>
    ''' Runs HPayDlyAttnRetrieve for one date on the shared connection, without a transaction, and
    ''' returns every result set as XML. SqlDataAdapter.Fill names the result tables Table, Table1
    ''' and so on, and GetXMLDoc places them under the DataSet's default root.
    ''' </summary>
    <WebMethod(Description:="Pay Daily Attendance Details to Get")> Public Function PayDlyAttRetrieve(ByVal AttDate As String) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim sprmPayDlyAttn As New SqlParameter

        ' Reuses the class-level DS field, replacing whatever DataSet it held.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            sprmPayDlyAttn = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "HPayDlyAttnRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The date goes through as trimmed text, and the procedure does any parsing.
            sprmPayDlyAttn = SqlCom.Parameters.Add("@AttDate", Trim(AttDate))

            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            ' The XmlDocument created above is replaced by the one GetXMLDoc builds.
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, and Finally still disposes the
            ' connection.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "To Delete Pay Daily Attendance"
    ''' <summary>
    ''' Deletes daily attendance in one transaction. LeaveRollBack rows go through
    ''' HPayLeaveRollBackCommit first, then each Attendance row is deleted through HPayDlyAttnDelete
    ''' by EmpId and AttDate. Either table may be absent. Returns Nothing on success, and the
    ''' message after a rollback on a SqlException.
    ''' </summary>
    <WebMethod(Description:="To Delete Pay Daily Attendance ")> Public Function PayDailyAttnDelete(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCom As New SqlCommand
        Dim sprmDailyAttn As SqlParameter
        Dim num As Integer

        Dim DSAttDel As New DataSet
        DSAttDel = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            Dim DTLeaveRollBack As DataTable
            ' The leave rows are processed before the attendance rows are deleted, in the same
            ' order as in PayDailyAttnSave and in the same transaction.
            If DSAttDel.Tables.Contains("LeaveRollBack") Then
                SqlCom = New SqlCommand
                With SqlCom
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "HPayLeaveRollBackCommit"
                    .Transaction = sqlTran
                End With

                DTLeaveRollBack = DSAttDel.Tables("LeaveRollBack")
                For num = 0 To DTLeaveRollBack.Rows.Count - 1
                    sprmDailyAttn = New SqlParameter()
                    sprmDailyAttn = SqlCom.Parameters.Add("@PayPeriodId", Val(DTLeaveRollBack.Rows(num).Item("PayPeriodId")))
                    sprmDailyAttn = SqlCom.Parameters.Add("@AttDate", Trim(DTLeaveRollBack.Rows(num).Item("AttDate")))
                    sprmDailyAttn = SqlCom.Parameters.Add("@CompanyId", Val(DTLeaveRollBack.Rows(num).Item("CompanyId")))
                    sprmDailyAttn = SqlCom.Parameters.Add("@OpType", Trim(DTLeaveRollBack.Rows(num).Item("OpType")))
                    sprmDailyAttn = SqlCom.Parameters.Add("@Cond", Trim(DTLeaveRollBack.Rows(num).Item("Cond")))
                    SqlCom.ExecuteNonQuery()
                    SqlCom.Parameters.Clear()
                Next
                DTLeaveRollBack = Nothing
            End If


            Dim DtPayDlyAttn As DataTable
            If DSAttDel.Tables.Contains("Attendance") Then
                SqlCom = New SqlCommand
                With SqlCom
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "HPayDlyAttnDelete"
                    .Transaction = sqlTran
                End With

                DtPayDlyAttn = DSAttDel.Tables("Attendance")
                For num = 0 To DtPayDlyAttn.Rows.Count - 1
                    sprmDailyAttn = New SqlParameter()
                    ' Only EmpId and AttDate are sent, so any other Attendance columns in the
                    ' document are ignored here.
                    sprmDailyAttn = SqlCom.Parameters.Add("@EmpId", Val(DtPayDlyAttn.Rows(num).Item("EmpId")))
                    sprmDailyAttn = SqlCom.Parameters.Add("@AttDate", Trim(DtPayDlyAttn.Rows(num).Item("AttDate")))
                    SqlCom.ExecuteNonQuery()
                    SqlCom.Parameters.Clear()
                Next
                DtPayDlyAttn = Nothing
            End If

            ' Commits only after both stages. With neither table present, it commits an empty
            ' transaction.
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return (ex.Message)
        Finally
            DisposeConnect()
            SqlCom = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Fills a DataSet by running the given text as a query on the shared connection, and returns
    ''' its tables as XML of the same shape GetXMLDoc produces. A SqlException is passed on to the
    ''' caller, and Finally disposes the connection either way.
    ''' </summary>
    <WebMethod()> Public Function ExecuteQuery(ByVal StrQry As String) As XmlDocument
        DS = New DataSet
        Try
            DS.Clear()
            MakeConnect()

            ' The adapter runs StrQry as a text command, and each result set becomes a table named
            ' Table, Table1 and so on.
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(DS.GetXml)

            ExecuteQuery = xmlDoc
        Catch SqlExp As SqlException
            Throw SqlExp
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Converts a DataSet to an XmlDocument through DataSet.GetXml, which writes the data without
    ''' the schema and omits the elements for DBNull column values. Readers of the result must
    ''' therefore treat a missing element as null. An empty DataSet still yields a root element
    ''' named after the DataSet.
    ''' </summary>
    Public Function GetXMLDoc(ByVal AdoDs As DataSet) As XmlDocument
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(AdoDs.GetXml)
        GetXMLDoc = xmlDoc
    End Function

End Class
