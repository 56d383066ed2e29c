Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.text
Imports System.Xml
Imports System.DateTime
Imports System.Math
Imports System.Security.Cryptography
Imports System.Management


Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Exposes payroll and attendance reports and a few save operations as ASMX web methods over
    ''' SQL Server. Each report method calls MakeConnect, builds a stored-procedure SqlCommand on
    ''' the shared SqlCon, fills the shared DataSet DS through SqlDataAdap, calls DisposeConnect,
    ''' and returns GetXMLDoc(DS). The save methods go the other way: they turn the incoming
    ''' XmlDocument into a DataSet with RetDataSet and execute procedures under sqlTran. SqlCon, DS,
    ''' SqlDataAdap and sqlTran are instance fields reused by every method, so each call overwrites
    ''' what the previous call left in them.
    ''' </summary>
    Public SqlCon As SqlConnection
    ''' <summary>
    ''' Reassigned to a new DataSet at the start of each read method, so its contents only describe
    ''' the latest call; GetXMLDoc serialises whatever tables Fill produced here.
    ''' </summary>
    Public DS As DataSet
    ''' <summary>
    ''' Rebuilt around each read command and not reused between calls.
    ''' </summary>
    Public SqlDataAdap As SqlDataAdapter
    ''' <summary>
    ''' Set from SqlCon.BeginTransaction in the save methods and attached to every command they run,
    ''' so all work of one call commits or rolls back together.
    ''' </summary>
    Public sqlTran As SqlTransaction

#Region "PayWeb"
    ''' <summary>
    ''' Runs HPayUltimateSal with one condition string and returns its result sets as XML; on
    ''' failure it disposes the connection and rethrows, so the caller receives the error rather
    ''' than a document.
    ''' </summary>
    <WebMethod(Description:="Ultimate Salary Details to Get")> _
    Public Function PayUltiSalRetrieve(ByVal StrCond As String) As XmlDocument

        Dim SqlComm As SqlCommand

        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HPayUltimateSal"
                .CommandType = CommandType.StoredProcedure
            End With


            ' Parameters.Add(name, value) infers the SQL type from the value, so the trimmed
            ' string goes as a string parameter; a StrCond of "  x " arrives as "x".
            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))



            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            ' Disposing before GetXMLDoc is possible because Fill has already copied all rows into
            ' DS.
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            ' The New XmlDocument above is replaced by GetXMLDoc's result, so only the converted
            ' DS reaches the caller.
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            DisposeConnect()
            ' Throw without an argument keeps the original stack trace.
            Throw
        End Try




    End Function
    ''' <summary>
    ''' Runs HRptForm3A for one year with a condition, type and ordering string; any exception is
    ''' rethrown to the caller.
    ''' </summary>
    <WebMethod(Description:="Form3A Details to Get")> _
    Public Function PayForm3ARet(ByVal StrCond As String, ByVal Year As Integer, ByVal Type As String, ByVal Order As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptForm3A"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))
            ' Val on an Integer returns a Double, so the year is sent as a floating value, e.g. 5
            ' becomes 5.0, and the procedure receives a float-typed parameter.
            SqlParam = SqlComm.Parameters.Add("@SelYear", Val(Year))
            SqlParam = SqlComm.Parameters.Add("@Type", Trim(Type))
            SqlParam = SqlComm.Parameters.Add("@Order", Trim(Order))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs bBonusRpt with two condition strings, year, company and BPer passed through as text;
    ''' exceptions are rethrown.
    ''' </summary>
    <WebMethod(Description:="FormBonus Details to Get")> _
    Public Function PayFormBonusRet(ByVal Year As Integer, ByVal StrCond As String, ByVal Strcond1 As String, ByVal IntCompanyId As Integer, ByVal BPer As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "bBonusRpt"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlComm.Parameters.Add("@Strcond1", Trim(Strcond1))
            SqlParam = SqlComm.Parameters.Add("@SelYear", Val(Year))
            ' Same Double conversion as the year: the company id reaches the procedure as a
            ' float-typed value.
            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(IntCompanyId))
            SqlParam = SqlComm.Parameters.Add("@BPer", Trim(BPer))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Runs HRptForm7; the empty Catch swallows any error and control reaches End Function, so the
    ''' caller gets Nothing instead of a document.
    ''' </summary>
    <WebMethod(Description:="Form7 Details to Get")> _
    Public Function PayForm7Ret(ByVal StrCond As String, ByVal RptType As Integer, ByVal Year As Integer, ByVal Type As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptForm7"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))
            ' The Add order here differs from PayForm6Ret, but stored-procedure parameters bind by
            ' name, so the order of Add calls does not matter.
            SqlParam = SqlComm.Parameters.Add("@RptType", Val(RptType))
            SqlParam = SqlComm.Parameters.Add("@Type", Trim(Type))
            SqlParam = SqlComm.Parameters.Add("@SelYear", Val(Year))


            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Same shape as PayForm7Ret against HRptForm6, including returning Nothing when anything
    ''' throws.
    ''' </summary>
    <WebMethod(Description:="Form6 Details to Get")> _
    Public Function PayForm6Ret(ByVal StrCond As String, ByVal RptType As Integer, ByVal Year As Integer, ByVal Type As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptForm6"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlComm.Parameters.Add("@RptType", Val(RptType))
            SqlParam = SqlComm.Parameters.Add("@SelYear", Val(Year))
            SqlParam = SqlComm.Parameters.Add("@Type", Trim(Type))
         
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Runs HRptDlyAttn with a row condition and a count condition, both plain strings handed to
    ''' the procedure; a failure yields Nothing.
    ''' </summary>
    <WebMethod(Description:="Daily Attendance Details to Get")> _
    Public Function DailyAttnDetailsRet(ByVal Cond As String, ByVal CountCond As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptDlyAttn"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@Cond", Trim(Cond))
            SqlParam = SqlComm.Parameters.Add("@CountCond", Trim(CountCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Grouped variant driven by CountCond and GroupCond against HRptDlyAttnGroup, with the same
    ''' Nothing-on-error behaviour.
    ''' </summary>
    <WebMethod(Description:="Daily Attendance Details to Get")> _
    Public Function DailyAttnDetailsRetGroup(ByVal CountCond As String, ByVal GroupCond As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptDlyAttnGroup"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@CountCond", Trim(CountCond))
            SqlParam = SqlComm.Parameters.Add("@GroupCond", Trim(GroupCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try


    End Function

    ''' <summary>
    ''' Identical to DailyAttnDetailsRetGroup except that it calls HRptDlyAttnGroupHalf.
    ''' </summary>
    <WebMethod(Description:="Daily Attendance Details to Get")> _
   Public Function DailyAttnDetailsRetGroupHalf(ByVal CountCond As String, ByVal GroupCond As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptDlyAttnGroupHalf"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@CountCond", Trim(CountCond))
            SqlParam = SqlComm.Parameters.Add("@GroupCond", Trim(GroupCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try


    End Function


    <WebMethod(Description:="Weekly Attn Report Details to Get")> _
    Public Function PayWeeklyAttnRpt(ByVal StrCond As String, ByVal DateCond As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HWeeklyWagesRpt"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@EmpCond", Trim(StrCond))
            SqlParam = SqlComm.Parameters.Add("@DateCond", Trim(DateCond))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try

    End Function



    ''' <summary>
    ''' Runs HRptForm6A with the company id first; returns Nothing on any error.
    ''' </summary>
    <WebMethod(Description:="Form6A Details to Get")> _
    Public Function PayForm6ARet(ByVal CompanyId As Integer, ByVal StrCond As String, ByVal Year As Integer, ByVal type As String) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "HRptForm6A"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(CompanyId))
            SqlParam = SqlComm.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlComm.Parameters.Add("@SelYear", Val(Year))
            SqlParam = SqlComm.Parameters.Add("@Type", Trim(type))


            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Runs KManPower for one company and pay period; both ids are sent as Doubles via Val.
    ''' </summary>
    <WebMethod(Description:="manPower")> _
    Public Function RetManPower(ByVal CompanyId As Integer, ByVal PayPeriodID As Integer) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "KManPower"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(CompanyId))
            SqlParam = SqlComm.Parameters.Add("@PayPeriodID", Val(PayPeriodID))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Runs KDOJ for one company, pay period and employee; it carries the same "manPower"
    ''' description as RetManPower, so the service page shows identical text for both.
    ''' </summary>
    <WebMethod(Description:="manPower")> _
  Public Function RetDOJ(ByVal CompanyId As Integer, ByVal PayPeriodID As Integer, ByVal EmpID As Integer) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = "KDOJ"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(CompanyId))
            SqlParam = SqlComm.Parameters.Add("@PayPeriodID", Val(PayPeriodID))
            SqlParam = SqlComm.Parameters.Add("@EmpID", Val(EmpID))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Saves every row of the "LogSave" table from the incoming XML by running SH_LogSave once per
    ''' row inside one transaction. Returns Nothing when all rows commit, or the SqlException
    ''' message with "~" appended after a rollback; other exceptions, such as a missing LogSave
    ''' table, still run Finally and then propagate.
    ''' </summary>
    <WebMethod(Description:="BuyerLog Save")> Public Function UnitLogSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String
        Dim SqlComm As SqlCommand
        Dim dsMst As New DataSet("logMst")
        Dim TmpDtb As DataTable
        Dim SqlParam As New SqlParameter
        Dim intRow, intCol, I As Integer
        Dim strPrimaryKey As String
        Dim sRcName, ErrorStatus As String
        Dim J, Cnt As Long
        Dim strChequeNo As String
        ' RetDataSet runs before the Try, so a failure converting the XML propagates straight to
        ' the caller before MakeConnect is called.
        dsMst = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            ' BeginTransaction needs an open connection, so this relies on MakeConnect leaving
            ' SqlCon open.
            sqlTran = SqlCon.BeginTransaction
            ' With zero rows the loop is skipped and the empty transaction is simply committed.
            If dsMst.Tables("LogSave").Rows.Count <> 0 Then
                With dsMst.Tables("LogSave")
                    For intRow = 0 To .Rows.Count - 1
                        ' A fresh command per row keeps parameters from accumulating; reusing one
                        ' command would need Parameters.Clear between executions.
                        SqlComm = New SqlCommand
                        SqlParam = New SqlParameter

                        With SqlComm
                            .Connection = SqlCon
                            .CommandText = "SH_LogSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With

                        ' Val turns the row value into a Double, so a non-numeric UnitID such as
                        ' "A1" becomes 0 rather than failing.
                        SqlParam = SqlComm.Parameters.Add("@UnitID", Val(.Rows(intRow)("UnitID")))
                        SqlParam = SqlComm.Parameters.Add("@UserID", Val(.Rows(intRow)("UserID")))
                        SqlParam = SqlComm.Parameters.Add("@SLNO", Val(.Rows(intRow)("SLNO")))
                        SqlParam = SqlComm.Parameters.Add("@Type", Trim(.Rows(intRow)("Type")))
                        SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Rows(intRow)("OpType")))
                        SqlComm.ExecuteNonQuery()
                    Next
                End With
            End If
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' Rollback undoes every row already executed in this call, so a failure on the third
            ' row also discards the first two.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' On success ErrorStatus is never assigned, so the method returns Nothing.
            ErrorStatus = SqlExp.Message & "~"
        Finally
            ' Clearing the shared sqlTran keeps a later call from picking up a finished
            ' transaction through the instance field.
            sqlTran = Nothing
            SqlComm = Nothing
            SqlParam = Nothing
            ' Runs on every exit path, including exceptions that are not SqlException.
            Call DisposeConnect()
        End Try
        Return ErrorStatus
    End Function


    ''' <summary>
    ''' Runs any stored procedure named by the caller with caller-built parameters and returns its
    ''' result sets as XML. On failure it returns a document whose DS carries an extra "Error" table
    ''' holding one Message row, so the failure arrives as data instead of an exception.
    ''' </summary>
    <WebMethod()> _
    Public Function FillDatasetFromProcedure(ByVal ProcedureName As String _
                                , ByRef Parameters As SqlParameter()) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With

            ' A Nothing array runs the procedure with no parameters.
            If Parameters IsNot Nothing Then
                ' SqlParam is reused as the loop variable, so the instance created above is
                ' discarded.
                For Each SqlParam In Parameters
                    SqlComm.Parameters.Add(SqlParam)
                Next
            End If

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            Call DisposeConnect()
            ' Tables that Fill loaded before the failure stay in DS, so the error document may
            ' contain them alongside Error.
            Dim Dt As New DataTable("Error")
            ' If building the error document itself fails, the inner Catch swallows it and the
            ' function returns Nothing.
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))

                Dim Drw As DataRow = Dt.NewRow
                Drw("Message") = ex.Message
                Dt.Rows.Add(Drw)
                ' Adding Error to DS rather than a new DataSet reuses GetXMLDoc's conversion,
                ' giving the error the same XML shape as a normal result.
                DS.Tables.Add(Dt)


                Dim XmlDocError As New XmlDocument
                XmlDocError = GetXMLDoc(DS)
                Return (XmlDocError)
            Catch exp As Exception

            End Try
        End Try

    End Function

    <WebMethod()> _
    Public Function FillDatasetFromQuery(ByVal Query As String _
                                , ByRef Parameters As SqlParameter()) As XmlDocument

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter


            With SqlComm
                .Connection = SqlCon
                .CommandText = Query
                ' With several SELECT statements in the text, Fill adds one table per result set,
                ' named Table, Table1 and so on.
                .CommandType = CommandType.Text
            End With

            If Parameters IsNot Nothing Then
                For Each SqlParam In Parameters
                    SqlComm.Parameters.Add(SqlParam)
                Next
            End If

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return (XmlDoc)

        Catch ex As Exception
            ' Mirrors the error path of FillDatasetFromProcedure: dispose, then return an Error
            ' table instead of throwing.
            Call DisposeConnect()
            Dim Dt As New DataTable("Error")
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))

                Dim Drw As DataRow = Dt.NewRow
                Drw("Message") = ex.Message
                Dt.Rows.Add(Drw)
                DS.Tables.Add(Dt)


                Dim XmlDocError As New XmlDocument
                XmlDocError = GetXMLDoc(DS)
                Return (XmlDocError)
            Catch exp As Exception

            End Try
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Runs APayMonthlyARRS once in a transaction with values from the first row of the first table
    ''' in the incoming XML; further rows and tables are ignored. Returns the SqlException message
    ''' after rollback, and Nothing on success because the Try path has no Return.
    ''' </summary>
    <WebMethod(Description:="monthly Process ARRS ")> _
   Public Function PayMonthlyArrsUpdate(ByVal XmlDoc As XmlDocument) As String
        Dim SqlComm As New SqlCommand
        Dim SqlParam As SqlParameter
        Dim DsReDet As New DataSet
        Dim TmpDtb As DataTable
        Dim intRow, J As Integer
        DsReDet = RetDataSet(XmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "APayMonthlyARRS"
                .Transaction = sqlTran
            End With

            ' An empty first table makes .Rows(0) throw an IndexOutOfRangeException, which is not
            ' a SqlException, so it bypasses the Catch and propagates after Finally runs.
            With DsReDet.Tables(0)
                SqlParam = New SqlParameter
                ' DataTable column lookup falls back to a case-insensitive match, so "companyId"
                ' finds a column named CompanyId.
                SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(.Rows(0)("companyId")))
                SqlParam = SqlComm.Parameters.Add("@Company", Trim(.Rows(0)("company")))
                SqlParam = SqlComm.Parameters.Add("@Month", Val(.Rows(0)("Month")))
                SqlParam = SqlComm.Parameters.Add("@PayPeriodId", Val(.Rows(0)("PayPeriodId")))
                SqlParam = SqlComm.Parameters.Add("@Year", Val(.Rows(0)("Year")))
                SqlComm.ExecuteNonQuery()
                ' Clearing leaves the command free of parameters, though it is executed only once
                ' here.
                SqlComm.Parameters.Clear()
            End With

            sqlTran.Commit()

        Catch ex As SqlException
            ' Only SqlException reaches this rollback.
            sqlTran.Rollback()
            Return ex.Message()
        Finally
            ' Disposal runs on every path, including the early Return in the Catch.
            Call DisposeConnect()
            SqlComm = Nothing
        End Try
    End Function

End Class
