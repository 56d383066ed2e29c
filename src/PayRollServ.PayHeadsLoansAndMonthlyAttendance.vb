Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Double
Imports System.Convert
Imports System.Management
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.Mail
Imports System.Web.Services.Description
Imports System.Security.Cryptography
Partial Class PayRollServ
    Inherits System.Web.Services.WebService

#Region "Advance"


    ''' <summary>
    ''' Saves monthly advance entries from the tblAdvDtl table through kPayAdvanceSave, using one
    ''' new command per row inside one transaction. The connection and transaction are opened before
    ''' the Try, so the rollback handler covers only the row writes. Returns Nothing on success or
    ''' the SqlException message after rollback. The Finally block clears the class-level sqlTran
    ''' and disconnects.
    ''' </summary>
    <WebMethod(Description:="Monthly Advance Save")> _
    Public Function kAdvSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim SqlPrmtr As New SqlParameter
        Dim ip_DS As New DataSet("tblAdv")
        Dim i As Integer
        ip_DS = RetDataSet(xmlDoc)
        Call MakeConnect()
        sqlTran = SqlCon.BeginTransaction

        Try
            Try
                ' If the posted document has no tblAdvDtl table, Tables returns Nothing and
                ' reading Rows throws NullReferenceException. The empty handler below swallows it,
                ' so the outer block still commits an empty transaction and the call reports
                ' success.
                If ip_DS.Tables("tblAdvDtl").Rows.Count <> 0 Then
                    With ip_DS.Tables("tblAdvDtl")
                        For i = 0 To .Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmd.Connection = SqlCon
                            SqlCmd.CommandText = "kPayAdvanceSave"
                            SqlCmd.CommandType = CommandType.StoredProcedure
                            SqlCmd.Transaction = sqlTran
                            ' Each row gets a new command, so no parameter clearing is needed.
                            ' OpType travels with every row, so rows with different operation
                            ' codes can share one call.
                            SqlPrmtr = SqlCmd.Parameters.Add("@EmpID", Val(.Rows(i)("EmpID")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@PayPeriodID", Val(.Rows(i)("PayPeriodID")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@AdvAmt", Val(.Rows(i)("AdvAmt")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@EntryDt", Trim(.Rows(i)("EntryDt")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(i)("SLNO")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                            SqlCmd.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As NullReferenceException
            End Try

            sqlTran.Commit()
        Catch Ex As SqlException
            sqlTran.Rollback()
            ' Assigning to the function name sets the value returned once the Finally block has
            ' run.
            kAdvSave = Ex.Message
        Finally
            SqlCmd = Nothing
            ' sqlTran is a class-level field, so it is reset to Nothing once this call has
            ' finished with it.
            sqlTran = Nothing
            SqlPrmtr = Nothing
            Call DisposeConnect()
        End Try
    End Function
#End Region

#Region "Loan"
    ''' <summary>
    ''' Loan counterpart of kAdvSave. Rows of tblLoanDtl go one by one to the kLoanSave procedure
    ''' inside one transaction. A missing table has the same swallowed NullReferenceException, and
    ''' the result is the same Nothing-or-message.
    ''' </summary>
    <WebMethod(Description:="Loan Details Save")> _
    Public Function kLoanSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim SqlPrmtr As New SqlParameter
        Dim I As Integer
        Dim ip_DS As New DataSet("tblLoan")
        ip_DS = RetDataSet(xmlDoc)
        Call MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            Try
                If ip_DS.Tables("tblLoanDtl").Rows.Count <> 0 Then
                    With ip_DS.Tables("tblLoanDtl")
                        For I = 0 To .Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmd.Connection = SqlCon
                            SqlCmd.CommandText = "kLoanSave"
                            SqlCmd.CommandType = CommandType.StoredProcedure
                            SqlCmd.Transaction = sqlTran
                            ' LoanAmt, EMI, NoInstallment and PaidAmt pass through Val, so a blank
                            ' cell becomes 0 and "1500.50" becomes 1500.5. StartDate and EndDate
                            ' stay trimmed text.
                            SqlPrmtr = SqlCmd.Parameters.Add("@EmpID", Val(.Rows(I)("EmpID")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@Purpose", Trim(.Rows(I)("Purpose")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@LoanAmt", Val(.Rows(I)("LoanAmt")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@EMI", Val(.Rows(I)("EMI")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@NoInstallment", Val(.Rows(I)("NoInstallment")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@PayPeriodID", Val(.Rows(I)("PayPeriodID")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@IssuedPayPeriod", Val(.Rows(I)("IssuedPayPeriod")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@StartDate", Trim(.Rows(I)("StartDate")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@EndDate", Trim(.Rows(I)("EndDate")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(I)("SLNO")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@PaidAmt", Val(.Rows(I)("PaidAmt")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(I)("OpType")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@Active", Trim(.Rows(I)("Active")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@Unrecover", Trim(.Rows(I)("Unrecover")))
                            SqlPrmtr = SqlCmd.Parameters.Add("@Reason", Trim(.Rows(I)("Reason")))

                            SqlCmd.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As NullReferenceException
            End Try

            sqlTran.Commit()
        Catch Ex As SqlException
            sqlTran.Rollback()
            kLoanSave = Ex.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            SqlPrmtr = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region "Monthly Attendence"
    ''' <summary>
    ''' Saves a month's attendance in three stages that share one transaction: an optional SQL
    ''' batch, then the PayMonthlyattn rows, then the PayEmpPayDtl leave rows. MnthattnUpdate is
    ''' called with flag 0 before the attendance rows and with flag 1 after the leave rows. Each
    ''' stage has its own handler that rolls back, returns the full ex.ToString text and exits, so
    ''' nothing written by an earlier stage stays committed. Success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Payroll Monthly Attendence Save or Edit")> _
    Public Function SPayEmpMonthlyAttdSaveOrEdit(ByVal xmldoc As System.Xml.XmlDocument) As String


        Dim ds As New DataSet
        Dim i As Integer
        Dim loEmpId As Long
        Dim loPayPeriodId As Long
        Dim SqlCmd As New SqlCommand
        Dim SQLPrmtr As New SqlParameter

        Try


            ds = Me.RetDataSet(xmldoc)
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction

            'Roll back Save.


            If ds.Tables.Contains("RollBackQuery") Then
                ' When present, the first cell of the first RollBackQuery row runs as a plain SQL
                ' batch inside the transaction, before any attendance row is written. Further rows
                ' and columns of that table are ignored.
                If ds.Tables("RollBackQuery").Rows.Count > 0 Then

                    SqlCmd = New SqlCommand
                    SQLPrmtr = New SqlParameter
                    With SqlCmd
                        .Connection = SqlCon
                        .CommandText = ds.Tables("RollBackQuery").Rows(0).Item(0).ToString
                        .CommandType = CommandType.Text
                        .Transaction = sqlTran
                        .ExecuteNonQuery()
                    End With

                End If
            End If


        Catch ex As Exception
            If Not sqlTran Is Nothing Then sqlTran.Rollback()
            SPayEmpMonthlyAttdSaveOrEdit = ex.ToString
            Call DisposeConnect()
            Exit Function
        End Try
        Try

            SqlCmd = New SqlCommand
            SQLPrmtr = New SqlParameter

            If Not ds Is Nothing Then
                If ds.Tables.Contains("PayMonthlyattn") Then

                    If ds.Tables("PayMonthlyattn").Rows.Count > 0 Then
                        ' Both ids come from the first attendance row only, and loEmpId is read
                        ' from the CompanyId column. Both stay 0 when PayMonthlyattn is absent or
                        ' empty, so the later MnthattnUpdate call then receives 0 and 0.
                        loPayPeriodId = Val(ds.Tables("PayMonthlyattn").Rows(0).Item("PayPeriodId"))
                        loEmpId = Val(ds.Tables("PayMonthlyattn").Rows(0).Item("CompanyId"))
                        ' Flag 0 marks this call, made before any attendance row is written, apart
                        ' from the call with flag 1 that follows the leave rows.
                        MnthattnUpdate(loPayPeriodId, loEmpId, 0)
                        For i = 0 To ds.Tables("PayMonthlyattn").Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SQLPrmtr = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "APayMonthlyattnSaveOrEdit"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                With ds.Tables("PayMonthlyattn").Rows(i)
                                    SQLPrmtr = SqlCmd.Parameters.Add("@PayPeriodId", Val(.Item("PayPeriodId")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@EmpId", Val(.Item("EmpId")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@WorkDays", Val(.Item("WorkDays")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LOP", Val(.Item("LOP")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@Sunday", Val(.Item("Sunday")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@ActPayDays", Val(.Item("ActPayDays")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@TotLeave", Val(.Item("TotLeave")))
                                    ' OTHours, OTHours1, LateArrival and EarlyDeparture are sent
                                    ' as trimmed text. Day counts and SOTHrs go through Val, so a
                                    ' WorkDays of "26" is sent as 26 and a blank LOP as 0.
                                    SQLPrmtr = SqlCmd.Parameters.Add("@OTHours", Trim(.Item("OTHours")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@SOTHrs", Val(.Item("SOTHrs")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@OTHours1", Trim(.Item("OTHours1")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LateArrival", Trim(.Item("LateArrival")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@EarlyDeparture", Trim(.Item("EarlyDeparture")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LayOFf", Val(.Item("LayOff")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LayOffLOP", Val(.Item("LayOffLop")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LatededAmt", Val(.Item("LatededAmt")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                                End With
                                .ExecuteNonQuery()
                            End With
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ' No Nothing check is needed here, because reaching this stage means BeginTransaction
            ' already succeeded in the first block.
            sqlTran.Rollback()
            SPayEmpMonthlyAttdSaveOrEdit = ex.ToString
            Call DisposeConnect()
            Exit Function
        End Try

        Try

            SqlCmd = New SqlCommand
            SQLPrmtr = New SqlParameter
            If Not ds Is Nothing Then
                If ds.Tables.Contains("PayEmpPayDtl") Then
                    If ds.Tables("PayEmpPayDtl").Rows.Count > 0 Then
                        For i = 0 To ds.Tables("PayEmpPayDtl").Rows.Count - 1
                            SqlCmd = New SqlCommand
                            SQLPrmtr = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "APayLeaveDtlSaveOrEdit"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                With ds.Tables("PayEmpPayDtl").Rows(i)
                                    SQLPrmtr = SqlCmd.Parameters.Add("@PayPeriodId", Val(.Item("PayPeriodId")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@EmpId", Val(.Item("EmpId")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LeaveId", Val(.Item("LeaveId")))
                                    ' The posted LeaveTaken column feeds the procedure's
                                    ' @LeaveDays parameter, so the names differ between the two
                                    ' sides.
                                    SQLPrmtr = SqlCmd.Parameters.Add("@LeaveDays", Val(.Item("LeaveTaken")))
                                    SQLPrmtr = SqlCmd.Parameters.Add("@SlNo", Val(.Item("SlNo")))
                                End With
                                .ExecuteNonQuery()
                            End With


                        Next
                    End If
                    ' Runs whenever the PayEmpPayDtl table exists, even with zero rows, but not
                    ' when it is absent.
                    MnthattnUpdate(loPayPeriodId, loEmpId, 1)
                End If
            End If

            ' Commit is reached only after all three stages succeed. If neither data table is
            ' present, it commits just what the optional batch did.
            sqlTran.Commit()

        Catch ex As Exception
            sqlTran.Rollback()
            SPayEmpMonthlyAttdSaveOrEdit = ex.ToString
            Exit Function
        Finally
            Call DisposeConnect()
            SqlCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the attendance rows for one pay period, filtered by the trimmed Cond, through
    ''' APayMonthlyattnRetrieve, as XML built from the class-level DS. The command takes whatever
    ''' sqlTran currently holds; when that is Nothing it runs outside any transaction.
    ''' </summary>
    <WebMethod(Description:="Monthly Employee Retrieve or Delete")> _
    Public Function SPayEmpMonthlyAttdRetrieveorDelete(ByVal lngPayPeriodId As Long, ByVal Cond As String) As System.Xml.XmlDocument
        Dim SqlCmd As New SqlCommand
        Dim SqlPrmtr As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "APayMonthlyattnRetrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlPrmtr = SqlCmd.Parameters.Add("@PayPeriodId", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@Cond", Trim(Cond))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Runs kPayBasicProcess for one pay period with the two paid-day counts and the trimmed
    ''' strPfCalc, strEsiCalc and strOTCalc strings. Unlike the save methods, it opens no
    ''' transaction. It also catches every exception type and returns only ex.Message instead of
    ''' rethrowing, so callers must check the returned string; success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Pay head Process")> _
    Public Function kPayheadProcess(ByVal lngPayPeriodId As Long, ByVal PayedDays As Double _
                               , ByVal strPfCalc As String, ByVal strEsiCalc As String _
                               , ByVal strOTCalc As String, ByVal OTPayedDays As Double _
                            ) As String

        Dim SqlCmd As SqlCommand
        Dim SqlPrmtr As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kPayBasicProcess"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPrmtr = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@PayedDays", Val(PayedDays))
            SqlPrmtr = SqlCmd.Parameters.Add("@OTPayedDays", Val(OTPayedDays))
            SqlPrmtr = SqlCmd.Parameters.Add("@strPfCalc", Trim(strPfCalc))
            SqlPrmtr = SqlCmd.Parameters.Add("@StrESICalc", Trim(strEsiCalc))
            SqlPrmtr = SqlCmd.Parameters.Add("@StrOTCalc", Trim(strOTCalc))

            ' The affected-row count is ignored; only an exception changes the result.
            SqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            kPayheadProcess = ex.Message
        Finally
            Call DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Returns the deduction pay heads for a company and pay period from KPayheaddeduct, filtered
    ''' by the trimmed Type string. kPayheadEarn and kFixedPayheadEarn below take the same
    ''' parameters and follow the same path with their own procedures.
    ''' </summary>
    <WebMethod(Description:="Pay head Deduct")> _
    Public Function kPayheadDeduct(ByVal lngPayPeriodId As Long, ByVal Type As String, ByVal CompanyID As Integer) As System.Xml.XmlDocument

        Dim SqlCmd As New SqlCommand
        Dim SqlPrmtr As New SqlParameter

        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KPayheaddeduct"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPrmtr = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@companyID", Val(CompanyID))

            SqlPrmtr = SqlCmd.Parameters.Add("@Type", Trim(Type))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Same inputs as kPayheadDeduct, read through KPayheadEarn. Each result set lands in DS and
    ''' comes back in one XML document.
    ''' </summary>
    <WebMethod(Description:="Pay head Earn")> _
    Public Function kPayheadEarn(ByVal lngPayPeriodId As Long, ByVal Type As String, ByVal CompanyID As Integer) As System.Xml.XmlDocument

        Dim SqlCmd As New SqlCommand
        Dim SqlPrmtr As New SqlParameter

        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KPayheadEarn"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPrmtr = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@companyID", Val(CompanyID))

            SqlPrmtr = SqlCmd.Parameters.Add("@Type", Trim(Type))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Same inputs again, read through KFixedPayheadEarn. DisposeConnect runs in the Finally block
    ''' whether the fill succeeds or throws.
    ''' </summary>
    <WebMethod(Description:="Fixed Pay head Earn")> _
    Public Function kFixedPayheadEarn(ByVal lngPayPeriodId As Long, ByVal Type As String, ByVal CompanyID As Integer) As System.Xml.XmlDocument

        Dim SqlCmd As New SqlCommand
        Dim SqlPrmtr As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KFixedPayheadEarn"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPrmtr = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@companyID", Val(CompanyID))

            SqlPrmtr = SqlCmd.Parameters.Add("@Type", Trim(Type))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Employee-level variant: HPayheaddeduct is keyed by pay period and employee id instead of
    ''' company and Type. Its result sets are returned as XML the same way.
    ''' </summary>
    <WebMethod(Description:="Pay head Deduct")> _
    Public Function PayheadDeduct(ByVal lngPayPeriodId As Long, ByVal EmpId As Long) As System.Xml.XmlDocument

        Dim SqlCmd As New SqlCommand
        Dim SqlPrmtr As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HPayheaddeduct"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPrmtr = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlPrmtr = SqlCmd.Parameters.Add("@EmpID", Val(EmpId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function
End Class
