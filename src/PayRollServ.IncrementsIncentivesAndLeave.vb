Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml
Imports System.management
Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

#Region "Payroll"

    ''' <summary>
    ''' Reads allowance rows for one pay period through the HPayAllowRetrieve procedure and returns
    ''' them as XML. The adapter fills the class-level DS field rather than a local set. Each result
    ''' set the procedure returns becomes its own table in DS, and GetXMLDoc then converts the whole
    ''' set. Any exception is rethrown to the web caller unchanged, and the Finally block still
    ''' calls DisposeConnect.
    ''' </summary>
    <WebMethod(Description:="Pay Allowances Details to Get")> _
    Public Function PayAllowRetrieve(ByVal PayPeriodId As Long, ByVal StrCond As String) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim AllowId As Long
        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "HPayAllowRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val returns a Double, so the parameter's type is inferred from a Double. StrCond is
            ' passed as it arrives, untrimmed, unlike the retrieve methods further down.
            SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(PayPeriodId))
            SqlParam = SqlComm.Parameters.Add("@StrCond", StrCond)

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As XmlDocument = New XmlDocument()
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes allowance entries for one pay period, company and employee type through
    ''' HPayAllowDelete inside a single transaction. On success no result is assigned, so the caller
    ''' receives Nothing. A SqlException is rolled back and its message returned instead, so callers
    ''' tell success from failure by whether a string comes back. Exceptions of other types are not
    ''' caught here and leave the method after the Finally block disconnects.
    ''' </summary>
    <WebMethod(Description:="PayAllowance Delete")> _
    Public Function PayAllowanceDelete(ByVal DelStr As String, ByVal DelCompanyId As Integer, ByVal StrEmpType As String) As String

        Dim SqlComm As SqlCommand
        SqlComm = New SqlCommand
        Dim SqlParam As SqlParameter


        Dim i As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayAllowDelete"
                .Transaction = sqlTran
            End With
            SqlParam = New SqlParameter
            ' DelStr is text, and Val reads only its leading numeric part. "12" gives 12, "12A"
            ' gives 12 and "A12" gives 0, so a malformed id reaches the procedure as 0 instead of
            ' failing here.
            SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(DelStr))
            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(DelCompanyId))
            SqlParam = SqlComm.Parameters.Add("@EmpType", StrEmpType)
            SqlComm.ExecuteNonQuery()
            SqlComm.Parameters.Clear()

            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return (Sqlex.Message)
        Finally
            Call DisposeConnect()
            SqlComm = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves salary increments and the matching pay-detail amounts as one unit. RetDataSet turns
    ''' the posted XML into a DataSet. Its Increment table feeds HPayIncrementSave row by row, and
    ''' its PayDetail table then feeds HPayIncrementUpdate. Both loops share one command and one
    ''' transaction, so an SQL error in the second loop also undoes every increment already written.
    ''' Both named tables must be present, and the method returns Nothing on success or the
    ''' SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:="PayIncrement Save")> _
    Public Function PayIncrementSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        SqlComm = New SqlCommand
        Dim SqlParam As SqlParameter
        Dim i As Integer
        Dim DsGet As DataSet = New DataSet()

        ' RetDataSet runs before the Try, so a document it cannot convert raises its error before
        ' any connection or transaction exists.
        DsGet = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayIncrementSave"
                .Transaction = sqlTran
            End With

            With DsGet.Tables("Increment")
                For i = 0 To .Rows.Count - 1
                    SqlParam = New SqlParameter

                    ' Numeric columns go through Val, so an IncPer of "7.5" is sent as 7.5 and a
                    ' blank IncAmt as 0. Text columns such as EntryDt are trimmed and sent as
                    ' strings.
                    SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(.Rows(i).Item("PayPeriodId")))
                    SqlParam = SqlComm.Parameters.Add("@DeptId", Val(.Rows(i).Item("DeptId")))
                    SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Rows(i).Item("EmpId")))
                    SqlParam = SqlComm.Parameters.Add("@EntryDt", Trim(.Rows(i).Item("EntryDt")))
                    SqlParam = SqlComm.Parameters.Add("@PayId", Val(.Rows(i).Item("PayId")))
                    SqlParam = SqlComm.Parameters.Add("@IncPer", Val(.Rows(i).Item("IncPer")))
                    SqlParam = SqlComm.Parameters.Add("@IncAmt", Val(.Rows(i).Item("IncAmt")))
                    SqlParam = SqlComm.Parameters.Add("@IncSlNo", Val(.Rows(i).Item("IncSlNo")))
                    SqlComm.ExecuteNonQuery()
                    ' The same command object serves every row, so its parameters are cleared
                    ' after each execution. Without this, the next row would append a second set
                    ' of same-named parameters to the call.
                    SqlComm.Parameters.Clear()
                Next
            End With

            ' Only the procedure name really changes here. Connection and transaction are set to
            ' the same values, so the PayDetail updates join the transaction opened for the
            ' increment rows.
            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayIncrementUpdate"
                .Transaction = sqlTran
            End With

            With DsGet.Tables("PayDetail")
                For i = 0 To .Rows.Count - 1
                    SqlParam = New SqlParameter
                    SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Rows(i).Item("EmpId")))
                    SqlParam = SqlComm.Parameters.Add("@PayId", Val(.Rows(i).Item("PayId")))
                    SqlParam = SqlComm.Parameters.Add("@Amount", Val(.Rows(i).Item("Amount")))
                    SqlComm.ExecuteNonQuery()
                    SqlComm.Parameters.Clear()
                Next
            End With

            sqlTran.Commit()

        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return (Sqlex.Message)
        Finally
            Call DisposeConnect()
            SqlComm = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns increment records selected by StrCond, which is trimmed and passed to
    ''' HPayIncrementRetrieve as its only parameter, so all filtering happens in the procedure.
    ''' Results follow the same DS-to-XML path as PayAllowRetrieve.
    ''' </summary>
    <WebMethod(Description:="Pay Increment Details to Get")> _
   Public Function PayIncRetrieve(ByVal StrCond As String) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim AllowId As Long
        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "HPayIncrementRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As XmlDocument = New XmlDocument()
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Writes overtime hours and amounts per employee and pay period through HPayIncentiveSave. It
    ''' takes the first table of the posted data set by position, not by name. Each row's OpType is
    ''' trimmed and passed on, so one document can carry rows with different operation codes, and
    ''' these are committed or rolled back together.
    ''' </summary>
    <WebMethod(Description:="PayIncentive Save OR Delete")> _
    Public Function PayIncentiveSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        SqlComm = New SqlCommand
        Dim SqlParam As SqlParameter
        Dim i As Integer

        Dim DsGet As DataSet = New DataSet()

        DsGet = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayIncentiveSave"
                .Transaction = sqlTran
            End With

            With DsGet.Tables(0)
                For i = 0 To .Rows.Count - 1
                    SqlParam = New SqlParameter
                    SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                    SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(.Rows(i).Item("PayPeriodId")))
                    SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Rows(i).Item("EmpId")))
                    SqlParam = SqlComm.Parameters.Add("@OTHrs", Val(.Rows(i).Item("OTHrs")))
                    SqlParam = SqlComm.Parameters.Add("@OTAmt", Val(.Rows(i).Item("OTAmt")))
                    SqlComm.ExecuteNonQuery()
                    SqlComm.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()

        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return (Sqlex.Message)
        Finally
            Call DisposeConnect()
            SqlComm = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same shape as PayIncRetrieve, but it reads through HPayIncentiveRetrieve with the trimmed
    ''' StrCond.
    ''' </summary>
    <WebMethod(Description:="Pay Increment Details to Get")> _
     Public Function PayIncentiveRetrieve(ByVal StrCond As String) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "HPayIncentiveRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As XmlDocument = New XmlDocument()
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Asks HRptOtherOT for the overtime figures of one employee in one company and pay period. No
    ''' amount is computed in this method; the procedure's result sets are passed through GetXMLDoc
    ''' as they come.
    ''' </summary>
    <WebMethod(Description:="Pay Increment Details to Get")> _
  Public Function PayOTAmountCal(ByVal CompanyId As Long, ByVal PayPeriodId As Long, ByVal EmpId As Long) As XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptOtherOT"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(CompanyId))
            SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(PayPeriodId))
            SqlParam = SqlComm.Parameters.Add("@EmpId", Val(EmpId))
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As XmlDocument = New XmlDocument()
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves leave applications and their optional details in one transaction. The first table,
    ''' taken by position, feeds HPayLeaveAppSave. After it, LeaveDetails rows go to HPayLeaveUpdate
    ''' and then LeaveAppDtl rows to HPayLeaveAppDtlSave. Each of those two tables is skipped when
    ''' absent or empty. Any SqlException rolls back all three stages and returns its message, and
    ''' success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="PayIncentive Save OR Delete")> _
   Public Function PayLeaveSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        SqlComm = New SqlCommand
        Dim SqlParam As SqlParameter
        Dim i As Integer
        Dim j As Integer
        Dim DsGet As DataSet = New DataSet()
        Dim k As Integer

        DsGet = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayLeaveAppSave"
                .Transaction = sqlTran
            End With
            With DsGet.Tables(0)
                For i = 0 To .Rows.Count - 1
                    SqlParam = New SqlParameter
                    ' AppDt, FromDay and EndDay are sent as trimmed text, so any date conversion
                    ' is left to the procedure. TotalDays goes through Val, so "2.5" is sent as
                    ' 2.5 and a blank value as 0.
                    SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                    SqlParam = SqlComm.Parameters.Add("@AppId", Val(.Rows(i).Item("AppId")))
                    SqlParam = SqlComm.Parameters.Add("@AppDt", Trim(.Rows(i).Item("AppDt")))
                    SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Rows(i).Item("EmpId")))
                    SqlParam = SqlComm.Parameters.Add("@Reason", Trim(.Rows(i).Item("Reason")))
                    SqlParam = SqlComm.Parameters.Add("@ChargeTo", Trim(.Rows(i).Item("ChargeTo")))
                    SqlParam = SqlComm.Parameters.Add("@FromDay", Trim(.Rows(i).Item("FromDay")))
                    SqlParam = SqlComm.Parameters.Add("@EndDay", Trim(.Rows(i).Item("EndDay")))
                    SqlParam = SqlComm.Parameters.Add("@TotalDays", Val(.Rows(i).Item("TotalDays")))
                    SqlParam = SqlComm.Parameters.Add("@ForwardedBy", Trim(.Rows(i).Item("ForwardedBy")))
                    SqlParam = SqlComm.Parameters.Add("@RemOnSan", Trim(.Rows(i).Item("RemOnSan")))
                    SqlParam = SqlComm.Parameters.Add("@SanctionBy", Trim(.Rows(i).Item("SanctionBy")))
                    SqlParam = SqlComm.Parameters.Add("@SrManager", Trim(.Rows(i).Item("SrManager")))
                    SqlParam = SqlComm.Parameters.Add("@Status", Trim(.Rows(i).Item("Status")))
                    SqlComm.ExecuteNonQuery()
                    SqlComm.Parameters.Clear()
                Next
            End With

            If DsGet.Tables.Contains("LeaveDetails") Then
                If DsGet.Tables("LeaveDetails").Rows.Count > 0 Then
                    For j = 0 To DsGet.Tables("LeaveDetails").Rows.Count - 1
                        ' A fresh command is built for each detail row, which is why connection
                        ' and transaction are set again. Enlisting it in sqlTran keeps these
                        ' updates in the same commit or rollback as the application rows.
                        SqlComm = New SqlCommand
                        SqlParam = New SqlParameter
                        With SqlComm
                            .Connection = SqlCon
                            .CommandText = "HPayLeaveUpdate"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        With DsGet.Tables("LeaveDetails").Rows(j)
                            SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                            SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Item("EmpId")))
                            SqlParam = SqlComm.Parameters.Add("@AppId", Val(.Item("AppId")))
                            SqlParam = SqlComm.Parameters.Add("@LeaveId", Val(.Item("LeaveId")))
                            SqlParam = SqlComm.Parameters.Add("@LeaveTaken", Val(.Item("LeaveTaken")))
                        End With
                        SqlComm.ExecuteNonQuery()
                        SqlComm.Parameters.Clear()
                    Next
                End If
            End If

            If DsGet.Tables.Contains("LeaveAppDtl") Then
                If DsGet.Tables("LeaveAppDtl").Rows.Count > 0 Then

                    ' Entitlement rows are written last, after the applications and leave updates.
                    ' Each row gets its own command joined to the same transaction.
                    For k = 0 To DsGet.Tables("LeaveAppDtl").Rows.Count - 1


                        SqlComm = New SqlCommand
                        SqlParam = New SqlParameter
                        With SqlComm
                            .Connection = SqlCon
                            .CommandText = "HPayLeaveAppDtlSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        With DsGet.Tables("LeaveAppDtl").Rows(k)
                            SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                            SqlParam = SqlComm.Parameters.Add("@AppId", Val(.Item("AppId")))
                            SqlParam = SqlComm.Parameters.Add("@EmpId", Val(.Item("EmpId")))
                            SqlParam = SqlComm.Parameters.Add("@LeaveId", Val(.Item("LeaveId")))
                            SqlParam = SqlComm.Parameters.Add("@LeaveAllowed", Val(.Item("LeaveAllowed")))
                        End With
                        SqlComm.ExecuteNonQuery()
                        SqlComm.Parameters.Clear()
                    Next
                End If
            End If
            sqlTran.Commit()

        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return (Sqlex.Message)
        Finally
            Call DisposeConnect()
            SqlComm = Nothing
        End Try

    End Function


#End Region

End Class
