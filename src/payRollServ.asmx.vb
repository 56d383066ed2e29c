Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services

Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.HttpContext


<System.Web.Services.WebService(Namespace:="http://tempuri.org/Callavel.Quasanix.Dotnet.WebService/PayRollServ")> _
Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Releases the designer container only when disposing is True, then lets the base WebService
    ''' clean up. The connection held in SqlCon is not touched here; DisposeConnect closes it at the
    ''' end of each call.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose( _
    ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Defns"
    ''' <summary>
    ''' Public command field. PayHeadsSave and PayHolidaySave declare a local of the same name,
    ''' which shadows this field inside those methods, so their assignments never reach it.
    ''' </summary>
    Public SqlCmd As SqlClient.SqlCommand
#End Region

#Region "Example web service"
    ' WEB SERVICE EXAMPLE
    ' The HelloWorld() example service returns the string Hello World
    ' To test this web service, press F5

    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function
#End Region

#Region "DISPOSE"
    ''' <summary>
    ''' Opens a fresh connection from the ConnectionString appSettings entry and stores it in the
    ''' shared SqlCon field, replacing any earlier reference. Every web method calls this first,
    ''' then starts sqlTran on it, and pairs it with DisposeConnect in a Finally block.
    ''' </summary>
    Sub MakeConnect()
        SqlCon = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCon.Open()
    End Sub
    ''' <summary>
    ''' Closes and clears SqlCon and swallows any exception, so the Finally blocks that call it
    ''' cannot raise a second error over the first one. That matters, for example, when MakeConnect
    ''' failed before SqlCon was set. Closing a connection with an uncommitted transaction rolls the
    ''' transaction back, which undoes work when a non-SQL exception escapes a save method.
    ''' </summary>
    Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Thin wrapper over cnvtToDs. It is called before each method's Try, so a failure here
    ''' propagates before any connection is opened. The save methods index the returned DataSet by
    ''' the table and column names they expect.
    ''' </summary>
    Public Function RetDataSet(ByVal XDOC As Xml.XmlDocument) As DataSet
        Return cnvtToDs(XDOC)
    End Function

    ''' <summary>
    ''' Saves one category from the first TblCateg row through HCategorySave in a transaction. The
    ''' function name is assigned only in the SqlException handler, so it returns Nothing on success
    ''' and the server's error text on failure. Callers treat Nothing as success.
    ''' </summary>
    <WebMethod(Description:="Category Save")> _
    Public Function CategorySave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim SqlParaml As SqlClient.SqlParameter
        ' The DataSet built here is replaced by the result of RetDataSet on the next step; only
        ' the returned one is read.
        Dim DSHelpCate As New DataSet("TblCateg")

        DSHelpCate = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            ' The transaction must exist before it is assigned to the command. SqlClient refuses
            ' to run a command on a connection with a pending transaction unless the command
            ' carries that same transaction.
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdl
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HCategorySave"
                .Transaction = sqlTran
            End With
            ' Only row 0 is read and any further rows are ignored. An empty table throws an
            ' IndexOutOfRangeException, which is not caught here and propagates after Finally
            ' closes the connection.
            With DSHelpCate.Tables("TblCateg").Rows(0)
                SqlParaml = SqlCmdl.Parameters.Add("@Category", Trim(.Item("Category")))
                ' Val takes the leading numeric part of the text, so "12" and "12abc" both give
                ' 12. The result is a Double, and Parameters.Add types the parameter from that
                ' value. OpType is passed through trimmed, and the procedure decides what it
                ' means.
                SqlParaml = SqlCmdl.Parameters.Add("@CatId", Val(.Item("CatId")))
                SqlParaml = SqlCmdl.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlCmdl.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            ' Rollback discards the write so a failed call leaves no partial change, and the
            ' message is returned to the caller instead of being thrown.
            sqlTran.Rollback()
            CategorySave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as CategorySave, using TblDept and HDepartmentSave: one row, one transaction,
    ''' Nothing on success and the SqlException message on failure.
    ''' </summary>
    <WebMethod(Description:="Department Save")> _
    Public Function DepartmentSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim SqlParaml As SqlClient.SqlParameter
        Dim DSHelpDept As New DataSet("TblDept")

        DSHelpDept = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdl
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HDepartmentSave"
                .Transaction = sqlTran
            End With
            With DSHelpDept.Tables("TblDept").Rows(0)
                SqlParaml = SqlCmdl.Parameters.Add("@Department", Trim(.Item("Department")))
                SqlParaml = SqlCmdl.Parameters.Add("@DeptId", Val(.Item("DeptId")))
                SqlParaml = SqlCmdl.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlCmdl.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            DepartmentSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same single-row flow for designations, using TblDesg and HDesignationSave.
    ''' </summary>
    <WebMethod(Description:="Designation Save")> _
    Public Function DesignationSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim SqlParaml As SqlClient.SqlParameter
        Dim DSHelpDesg As New DataSet("TblDesg")

        DSHelpDesg = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdl
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HDesignationSave"
                .Transaction = sqlTran
            End With
            With DSHelpDesg.Tables("TblDesg").Rows(0)
                SqlParaml = SqlCmdl.Parameters.Add("@Designation", Trim(.Item("Designation")))
                SqlParaml = SqlCmdl.Parameters.Add("@DesgId", Val(.Item("DesgId")))
                SqlParaml = SqlCmdl.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlCmdl.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            DesignationSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes every row of Tblpay through HPayPeriodsave inside one transaction, so either all pay
    ''' periods are stored or, on a SqlException, none are. For example, with three rows where the
    ''' third fails, the first two writes are rolled back too.
    ''' </summary>
    <WebMethod(Description:="PayPeriod Save")> _
    Public Function PayPeriodSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdIns As New SqlClient.SqlCommand
        Dim SqlParamIns As SqlClient.SqlParameter

        Dim DSIns As New DataSet("DSTest")
        Dim Ri As Integer
        DSIns = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdIns
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayPeriodsave"
                .Transaction = sqlTran
            End With

            With DSIns.Tables("Tblpay")
                For Ri = 0 To .Rows.Count - 1
                    ' This new SqlParameter is overwritten at once by the one Add returns; the
                    ' object actually sent is the one Add created.
                    SqlParamIns = New SqlClient.SqlParameter
                    SqlParamIns = SqlCmdIns.Parameters.Add("@Fdate", Trim(.Rows(Ri).Item("FromDate")))
                    SqlParamIns = SqlCmdIns.Parameters.Add("@Tdate", Trim(.Rows(Ri).Item("ToDate")))
                    ' The value comes from column NooFDays and is sent as @NoDays, so the incoming
                    ' XML must use that exact column name.
                    SqlParamIns = SqlCmdIns.Parameters.Add("@NoDays", Val(.Rows(Ri).Item("NooFDays")))
                    SqlParamIns = SqlCmdIns.Parameters.Add("@MnthYear", Trim(.Rows(Ri).Item("MnthYear")))
                    SqlParamIns = SqlCmdIns.Parameters.Add("@PName", Trim(.Rows(Ri).Item("PayName")))
                    SqlParamIns = SqlCmdIns.Parameters.Add("@PPId", Val(.Rows(Ri).Item("PayPeriodId")))
                    SqlParamIns = SqlCmdIns.Parameters.Add("@Active", Trim(.Rows(Ri).Item("Active")))

                    SqlCmdIns.ExecuteNonQuery()
                    ' Clearing after each execute is required because the same command is reused
                    ' for every row. Without it, the second row would add @Fdate and the rest
                    ' again, and the call would carry duplicate parameter names.
                    SqlCmdIns.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            PayPeriodSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdIns = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes one pay period per Tbldel row via HPayPeriodDelete, passing only PayPeriodId. All
    ''' rows share one transaction and the call returns the same Nothing-or-message result.
    ''' </summary>
    <WebMethod(Description:="PayPeriod Delete")> _
    Public Function PayPeriodDelete(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdDel As New SqlClient.SqlCommand
        Dim SqlParamDel As SqlClient.SqlParameter

        Dim DSDel As New DataSet("DSdel")

        DSDel = RetDataSet(XmlDoc)
        Dim Ri As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdDel
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayPeriodDelete"
                .Transaction = sqlTran
            End With
            With DSDel.Tables("Tbldel")
                For Ri = 0 To .Rows.Count - 1
                    SqlParamDel = New SqlClient.SqlParameter
                    SqlParamDel = SqlCmdDel.Parameters.Add("@PPId", Val(.Rows(Ri).Item("PayPeriodId")))
                    SqlCmdDel.ExecuteNonQuery()
                    SqlCmdDel.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            PayPeriodDelete = ex.Message
        Finally
            DisposeConnect()
            SqlCmdDel = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves pay heads in two passes that share one connection and transaction: earning rows from
    ''' Tblpay through HPayHeadsSave, then deduction rows from TblDed through HPayHeadsSaveD. A
    ''' SqlException in either pass rolls back both, so earnings are never left saved without their
    ''' deductions.
    ''' </summary>
    <WebMethod(Description:="PayPeriod Save")> _
    Public Function PayHeadsSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmd As New SqlClient.SqlCommand
        Dim SqlParam As SqlClient.SqlParameter

        Dim DSIns As New DataSet("DSTest")
        Dim Ri As Integer
        DSIns = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHeadsSave"
                .Transaction = sqlTran
            End With
            With DSIns.Tables("Tblpay")
                For Ri = 0 To .Rows.Count - 1
                    SqlParam = New SqlClient.SqlParameter
                    SqlParam = SqlCmd.Parameters.Add("@PayCode", Trim(.Rows(Ri).Item("PayCode")))
                    SqlParam = SqlCmd.Parameters.Add("@PayName", Trim(.Rows(Ri).Item("PayName")))
                    SqlParam = SqlCmd.Parameters.Add("@Taxable", Trim(.Rows(Ri).Item("Taxable")))
                    SqlParam = SqlCmd.Parameters.Add("@PayType", Trim(.Rows(Ri).Item("PayType")))
                    SqlParam = SqlCmd.Parameters.Add("@PayId", Val(.Rows(Ri).Item("PayId")))
                    SqlParam = SqlCmd.Parameters.Add("@PaySlNo", Val(.Rows(Ri).Item("PaySlNo")))
                    SqlParam = SqlCmd.Parameters.Add("@Allow", Trim(.Rows(Ri).Item("Allow")))
                    SqlParam = SqlCmd.Parameters.Add("@Earn", Trim(.Rows(Ri).Item("Earn")))
                    SqlParam = SqlCmd.Parameters.Add("@WTaxable", Trim(.Rows(Ri).Item("WTaxable")))
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()
                Next
            End With
            'Deduction
            SqlCmd = New SqlClient.SqlCommand
            ' A fresh command is used for the second procedure so no parameters from the first
            ' pass carry over. It must be given the same sqlTran to join the transaction.
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHeadsSaveD"
                .Transaction = sqlTran
            End With
            ' Deduction rows send fewer fields than earning rows: no Taxable, Earn or WTaxable.
            With DSIns.Tables("TblDed")
                For Ri = 0 To .Rows.Count - 1
                    SqlParam = New SqlClient.SqlParameter
                    SqlParam = SqlCmd.Parameters.Add("@PayCode", Trim(.Rows(Ri).Item("PayCode")))
                    SqlParam = SqlCmd.Parameters.Add("@PayName", Trim(.Rows(Ri).Item("PayName")))
                    SqlParam = SqlCmd.Parameters.Add("@PayType", Trim(.Rows(Ri).Item("PayType")))
                    SqlParam = SqlCmd.Parameters.Add("@PayId", Val(.Rows(Ri).Item("PayId")))
                    SqlParam = SqlCmd.Parameters.Add("@PaySlNo", Val(.Rows(Ri).Item("PaySlNo")))
                    SqlParam = SqlCmd.Parameters.Add("@Allow", Trim(.Rows(Ri).Item("Allow")))
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()
                Next
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            PayHeadsSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the pay heads listed in Tbldel by PayId through HPayHeadsDelete, one execution per
    ''' row in a single transaction.
    ''' </summary>
    <WebMethod(Description:="PayPeriod Delete")> _
    Public Function PayHeadsDelete(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdDel As New SqlClient.SqlCommand
        Dim SqlParamDel As SqlClient.SqlParameter

        Dim DSDel As New DataSet("DSdel")

        DSDel = RetDataSet(XmlDoc)
        Dim Ri As Integer
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdDel
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHeadsDelete"
                .Transaction = sqlTran
            End With
            With DSDel.Tables("Tbldel")
                For Ri = 0 To .Rows.Count - 1
                    SqlParamDel = SqlCmdDel.Parameters.Add("@PayId", Val(.Rows(Ri).Item("PayId")))
                    SqlCmdDel.ExecuteNonQuery()
                    SqlCmdDel.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            PayHeadsDelete = ex.Message
        Finally
            DisposeConnect()
            SqlCmdDel = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a single shift from the first row of whatever table comes first in the DataSet, so the
    ''' table name in the XML does not matter here. ShiftId, StTime and EndTime are sent as trimmed
    ''' text rather than through Val, so any conversion happens in the procedure.
    ''' </summary>
    <WebMethod(Description:="PayShiftMst Save")> _
    Public Function PayShiftMstSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim SqlParaml As New SqlClient.SqlParameter
        Dim DSpay As New DataSet

        DSpay = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdl
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayShiftMstSave"
                .Transaction = sqlTran
            End With
            With DSpay.Tables(0).Rows(0)
                SqlParaml = SqlCmdl.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlParaml = SqlCmdl.Parameters.Add("@ShiftCode", Trim(.Item("ShiftCode")))
                SqlParaml = SqlCmdl.Parameters.Add("@ShiftId", Trim(.Item("ShiftId")))
                SqlParaml = SqlCmdl.Parameters.Add("@Desc", Trim(.Item("Desc")))
                SqlParaml = SqlCmdl.Parameters.Add("@StTime", Trim(.Item("StTime")))
                SqlParaml = SqlCmdl.Parameters.Add("@EndTime", Trim(.Item("EndTime")))
                SqlCmdl.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            PayShiftMstSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same single-row pattern for leave codes, using HPayLeaveMstSave. LeaveId and LNDays are also
    ''' sent as trimmed text.
    ''' </summary>
    <WebMethod(Description:="PayLeave Save")> _
    Public Function PayLeaveMstSave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim SqlParaml As New SqlClient.SqlParameter
        Dim DSpay As New DataSet

        DSpay = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmdl
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayLeaveMstSave"
                .Transaction = sqlTran
            End With
            With DSpay.Tables(0).Rows(0)
                SqlParaml = SqlCmdl.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlParaml = SqlCmdl.Parameters.Add("@LeaveCode", Trim(.Item("LeaveCode")))
                SqlParaml = SqlCmdl.Parameters.Add("@LeaveId", Trim(.Item("LeaveId")))
                SqlParaml = SqlCmdl.Parameters.Add("@Desc", Trim(.Item("Desc")))
                SqlParaml = SqlCmdl.Parameters.Add("@LNDays", Trim(.Item("LNDays")))
                SqlCmdl.ExecuteNonQuery()
            End With

            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            PayLeaveMstSave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmdl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a record is still referenced. TableCode "Leave" or "Company", compared
    ''' exactly and case-sensitively, picks the checking procedure. No transaction is used, and True
    ''' means deletion should be blocked.
    ''' </summary>
    <WebMethod(Description:="Checking for LeaveCode Deletion")> _
    Public Function CheckForDeletion(ByVal TableCode As String, ByVal FieldId As Long) As Boolean
        Dim SqlCmdl As New SqlClient.SqlCommand
        Dim DSCheck As New DataSet
        Dim SqlParaml As New SqlClient.SqlParameter
        Dim SqlDaItemPhy As New SqlClient.SqlDataAdapter

        Try
            MakeConnect()
            With SqlCmdl
                .Connection = SqlCon
                If TableCode = "Leave" Then
                    .CommandText = "HPayCheckLeaveDeletion"
                ElseIf TableCode = "Company" Then
                    .CommandText = "HPayCheckCompanyDeletion"
                End If
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so the parameter is sent as a floating-point
            ' value.
            SqlParaml = SqlCmdl.Parameters.Add("@FieldId", Val(FieldId))
            SqlDaItemPhy.SelectCommand = SqlCmdl
            ' Fill adds one DataTable for each result set the procedure returns, which is why
            ' every table is scanned below.
            SqlDaItemPhy.Fill(DSCheck)
            Dim ii As Integer
            ' The first table whose first row has a nonzero Nos column decides the answer. For
            ' example, tables with Nos 0 and 3 give True at the second table. If every Nos is zero
            ' or every table is empty, the loop falls through to False.
            For ii = 0 To DSCheck.Tables.Count - 1
                If DSCheck.Tables(ii).Rows.Count <> 0 Then
                    If Val(DSCheck.Tables(ii).Rows(0)("Nos")) <> 0 Then
                        CheckForDeletion = True
                        ' Exit Function inside Try still runs Finally, so the connection is closed
                        ' on this early return too.
                        Exit Function
                    End If
                End If
            Next

            CheckForDeletion = False

        Catch ex As Exception
            ' Any error, including a missing Nos column or a failed connection, returns True, so
            ' callers treat a failed check as "in use" and do not delete.
            CheckForDeletion = True
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves every holiday row of the first table through HPayHolidaysave in one transaction. Date
    ''' and HolidayId are sent as trimmed text.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Save")> _
    Public Function PayHolidaySave(ByVal XmlDoc As Xml.XmlDocument) As String

        Dim SqlCmd As New SqlClient.SqlCommand
        Dim SqlParam As SqlClient.SqlParameter

        Dim DSIns As New DataSet
        Dim Ri As Integer
        DSIns = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidaysave"
                .Transaction = sqlTran
            End With

            With DSIns.Tables(0)
                For Ri = 0 To .Rows.Count - 1
                    SqlParam = New SqlClient.SqlParameter
                    SqlParam = SqlCmd.Parameters.Add("@Date", Trim(.Rows(Ri).Item("Date")))
                    SqlParam = SqlCmd.Parameters.Add("@Name", Trim(.Rows(Ri).Item("Name")))
                    SqlParam = SqlCmd.Parameters.Add("@HolidayId", Trim(.Rows(Ri).Item("HolidayId")))

                    SqlCmd.ExecuteNonQuery()
                    ' Cleared after each row for the same reason as in PayPeriodSave: the command
                    ' is reused and the parameter names would otherwise repeat.
                    SqlCmd.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            PayHolidaySave = eSql.Message
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

End Class
