Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Mail
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Exposes payroll web-service operations that run SQL Server stored procedures and either
    ''' return their result sets as XML or save rows the caller sends as XML. Read methods build a
    ''' stored-procedure command on the shared connection SqlCon opened by MakeConnect, fill the
    ''' class-level DS through SqlDataAdap, turn it into a document with GetXMLDoc and call
    ''' DisposeConnect in Finally. Save methods first convert the incoming XmlDocument to a DataSet,
    ''' then open the connection, begin sqlTran, run one procedure call per row and commit. On a
    ''' SqlException they roll back and return the message text. DS, SqlDataAdap and sqlTran are
    ''' class-level fields the methods share, while save methods declare their own local DataSet.
    ''' </summary>
    <WebMethod(Description:="Leave Process")> _
    Public Function kLeaveProcess(ByVal lngPayPeriodId As Long, ByVal Type As String, ByVal CompanyID As Integer) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        ' A fresh DataSet is needed because Fill adds tables to whatever set it is given, so
        ' reusing the field would mix a previous call's tables into this result.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KPayLeave"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val returns a Double, so the parameter type is inferred as floating point; an id of
            ' 42 is sent as 42.0.
            SqlParam = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlParam = SqlCmd.Parameters.Add("@companyID", Val(CompanyID))
            ' Trim drops leading and trailing spaces, so " A " reaches the procedure as "A".
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill adds one DataTable per result set the procedure returns, named Table, Table1
            ' and so on, and GetXMLDoc converts the whole set.
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            kLeaveProcess = xd
        Catch SQLExcpt As Exception
            ' Throw with no operand rethrows the same exception with its stack trace; Finally
            ' still runs DisposeConnect before it leaves the method.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Same read pattern as kLeaveProcess, but runs HPayLeave for one pay period and one employee
    ''' id instead of a company and type.
    ''' </summary>
    <WebMethod(Description:="Leave Process")> _
    Public Function LeaveProcess(ByVal lngPayPeriodId As Long, ByVal EmpId As Long) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HPayLeave"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@lngPayPeriodID", Val(lngPayPeriodId))
            SqlParam = SqlCmd.Parameters.Add("@EmpID", Val(EmpId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            LeaveProcess = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves a pay-slip column layout from DtlXml and its header settings from MstXML in one
    ''' transaction, returning an error message as the string result when conversion or SQL fails.
    ''' </summary>
    <WebMethod(Description:="Pay Slip Design")> _
    Public Function PaySlipDesign(ByVal DtlXml As XmlDocument, ByVal MstXML As XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        Dim SqlParam As SqlParameter
        Dim DS, DsMst As New DataSet
        Try
            ' Both documents are converted before any connection is opened, so malformed XML
            ' returns the exception message without touching the database.
            DS = cnvtToDs(DtlXml)
            DsMst = cnvtToDs(MstXML)
        Catch ex As Exception
            Return ex.Message.ToString
        End Try
        Try
            MakeConnect()
            ' The transaction starts before the first write so that the delete, every save and the
            ' master update either all commit or all roll back.
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "RPaySlipDesign"
                .Transaction = sqlTran
            End With
            ' rowno is not assigned here and starts at 0, so the delete call below reads its
            ' values from the first detail row.
            Dim rowno As Integer
            With DS.Tables(0)
                SqlParam = New SqlParameter
                ' A single "delete" call runs before the loop, carrying row 0's fields; the
                ' procedure receives the same parameter list for delete and save.
                SqlParam = SqlCmd.Parameters.Add("@optype", "delete")
                SqlParam = SqlCmd.Parameters.Add("@ReportId", Trim(.Rows(rowno)("ReportId")))
                SqlParam = SqlCmd.Parameters.Add("@ColumnName", Trim(.Rows(rowno)("ColumnName")))
                SqlParam = SqlCmd.Parameters.Add("@ColumnCaption", Trim(.Rows(rowno)("ColumnCaption")))
                SqlParam = SqlCmd.Parameters.Add("@ColWidth", Val(.Rows(rowno)("ColWidth")))
                SqlParam = SqlCmd.Parameters.Add("@Alignment", Val(.Rows(rowno)("Alignment")))
                SqlParam = SqlCmd.Parameters.Add("@PageTotal", Trim(.Rows(rowno)("PageTotal")))
                ' The detail XML must have a column named GrandTotal; its value is sent as
                ' @GrantTotal.
                SqlParam = SqlCmd.Parameters.Add("@GrantTotal", Trim(.Rows(rowno)("GrandTotal")))
                SqlParam = SqlCmd.Parameters.Add("@slno", Val(.Rows(rowno)("SlNo")))
                SqlParam = SqlCmd.Parameters.Add("@selected", Trim(.Rows(rowno)("Selected")))
                SqlParam = SqlCmd.Parameters.Add("@Srows", Val(.Rows(rowno)("SRows")))
                SqlParam = SqlCmd.Parameters.Add("@Scol", Val(.Rows(rowno)("scol")))
                SqlParam = SqlCmd.Parameters.Add("@CBold", Trim(.Rows(rowno)("CBold")))
                SqlParam = SqlCmd.Parameters.Add("@DecDigits", Val(.Rows(rowno)("DecDigits")))
                SqlCmd.ExecuteNonQuery()
                ' Clearing is required because the command is reused; otherwise the next call
                ' would add a second set of parameters with the same names.
                SqlCmd.Parameters.Clear()

                ' One "save" call per detail row in table order; with 3 rows this makes 1 delete
                ' plus 3 saves.
                For rowno = 0 To .Rows.Count - 1
                    SqlParam = SqlCmd.Parameters.Add("@optype", "save")
                    SqlParam = SqlCmd.Parameters.Add("@ReportId", Trim(.Rows(rowno)("ReportId")))
                    SqlParam = SqlCmd.Parameters.Add("@ColumnName", Trim(.Rows(rowno)("ColumnName")))
                    SqlParam = SqlCmd.Parameters.Add("@ColumnCaption", Trim(.Rows(rowno)("ColumnCaption")))
                    SqlParam = SqlCmd.Parameters.Add("@ColWidth", Val(.Rows(rowno)("ColWidth")))
                    SqlParam = SqlCmd.Parameters.Add("@Alignment", Val(.Rows(rowno)("Alignment")))
                    SqlParam = SqlCmd.Parameters.Add("@PageTotal", Trim(.Rows(rowno)("PageTotal")))
                    SqlParam = SqlCmd.Parameters.Add("@GrantTotal", Trim(.Rows(rowno)("GrandTotal")))
                    SqlParam = SqlCmd.Parameters.Add("@slno", Val(.Rows(rowno)("SlNo")))
                    SqlParam = SqlCmd.Parameters.Add("@selected", Trim(.Rows(rowno)("Selected")))
                    SqlParam = SqlCmd.Parameters.Add("@Srows", Val(.Rows(rowno)("SRows")))
                    SqlParam = SqlCmd.Parameters.Add("@Scol", Val(.Rows(rowno)("scol")))
                    SqlParam = SqlCmd.Parameters.Add("@CBold", Trim(.Rows(rowno)("CBold")))
                    SqlParam = SqlCmd.Parameters.Add("@DecDigits", Val(.Rows(rowno)("DecDigits")))
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()
                Next
            End With
            ' The same command object is switched to the master procedure; setting Transaction
            ' again keeps this write inside sqlTran.
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "RPaySlipDesignMst"
                .Transaction = sqlTran
            End With
            ' Only the first row of the master table is read; any further rows are ignored.
            With DsMst.Tables(0)
                SqlParam = SqlCmd.Parameters.Add("@ReportId", Val(.Rows(0)("ReportId")))
                SqlParam = SqlCmd.Parameters.Add("@LineType", Trim(.Rows(0)("LineType")))
                SqlParam = SqlCmd.Parameters.Add("@TopLine", Val(.Rows(0)("TopLine")))
                SqlParam = SqlCmd.Parameters.Add("@CenterLine", Val(.Rows(0)("CenterLine")))
                SqlParam = SqlCmd.Parameters.Add("@BottomLine", Val(.Rows(0)("BottomLine")))
                SqlParam = SqlCmd.Parameters.Add("@PerPage", Val(.Rows(0)("PerPage")))
                SqlParam = SqlCmd.Parameters.Add("@Text1", Trim(.Rows(0)("Text1")))
                SqlParam = SqlCmd.Parameters.Add("@Text2", Trim(.Rows(0)("Text2")))
                ' Text3 is passed as the raw cell value, without the Trim applied to Text1 and
                ' Text2.
                SqlParam = SqlCmd.Parameters.Add("@Text3", .Rows(0)("Text3"))
                SqlCmd.ExecuteNonQuery()
                SqlCmd.Parameters.Clear()
            End With
            ' Commit happens only after every call succeeded; 3 detail rows give 5 procedure
            ' executions in one transaction.
            sqlTran.Commit()
        Catch Sqlex As SqlClient.SqlException
            sqlTran.Rollback()
            Return Sqlex.Message.ToString
        Finally
            ' Runs after either commit or rollback, closing the connection in both cases.
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the result sets of payrpttypenew for the given type text and numeric id as an XML
    ''' document.
    ''' </summary>
    <WebMethod(Description:="Report")> _
    Public Function GetTable(ByVal type As String, ByVal Id As Integer) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "payrpttypenew"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(type))
            SqlParam = SqlCmd.Parameters.Add("@Id", Val(Id))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            GetTable = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Writes each row of the supplied table through ReportDetailSave inside one transaction and
    ''' returns an error string on failure.
    ''' </summary>
    <WebMethod(Description:="ReportDetails")> _
    Public Function ReportDetails(ByVal xmldoc As Xml.XmlDocument) As String
        Dim Cmd As New SqlCommand
        Dim param As SqlParameter
        Dim i As Integer
        Dim ds As New DataSet
        Try
            ds = cnvtToDs(xmldoc)
        Catch ex As Exception
            ' Unlike PaySlipDesign this returns ex.ToString, the full exception text with stack
            ' trace, not only the message.
            Return ex.ToString
        End Try
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With Cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ReportDetailSave"
                .Transaction = sqlTran
            End With
            With ds.Tables(0)
                ' Each row supplies its own Optype, so one call can mix operations across rows; an
                ' empty table commits a transaction with no writes.
                For i = 0 To .Rows.Count - 1
                    param = New SqlParameter
                    param = Cmd.Parameters.Add("@optype", Trim(.Rows(i)("Optype")))
                    param = Cmd.Parameters.Add("@ReportID", Val(.Rows(i)("ReportId")))
                    param = Cmd.Parameters.Add("@ColumnName", Trim(.Rows(i)("ColumnName")))
                    param = Cmd.Parameters.Add("@ColumnCaption", Trim(.Rows(i)("ColumnCaption")))
                    param = Cmd.Parameters.Add("@ColWidth", Val(.Rows(i)("ColWidth")))
                    param = Cmd.Parameters.Add("@Alignment", Val(.Rows(i)("Alignment")))
                    param = Cmd.Parameters.Add("@PageTotal", Trim(.Rows(i)("PageTotal")))
                    ' Here the input column is GrantTotal, unlike the GrandTotal column
                    ' PaySlipDesign reads.
                    param = Cmd.Parameters.Add("@GrantTotal", Trim(.Rows(i)("GrantTotal")))
                    param = Cmd.Parameters.Add("@slno", Val(.Rows(i)("SlNo")))
                    param = Cmd.Parameters.Add("@selected", Trim(.Rows(i)("Selected")))
                    param = Cmd.Parameters.Add("@CBold", Trim(.Rows(i)("CBold")))
                    param = Cmd.Parameters.Add("@SRows", Val(.Rows(i)("SRows")))
                    param = Cmd.Parameters.Add("@SCol", Val(.Rows(i)("SCol")))
                    ' The DecDigits column is sent under the parameter name @Digit for this
                    ' procedure.
                    param = Cmd.Parameters.Add("@Digit", Val(.Rows(i)("DecDigits")))
                    Cmd.ExecuteNonQuery()
                    Cmd.Parameters.Clear()
                Next
            End With
            ' All rows are committed together; a SqlException on any row rolls back every earlier
            ' row of the same call.
            sqlTran.Commit()
        Catch ex As SqlClient.SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored column details of one report, read through HReportDetailsRet, as XML.
    ''' </summary>
    <WebMethod(Description:="Pay Parameters Details to Get")> _
    Public Function ReportDetailsRet(ByVal ReportId As Long) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HReportDetailsRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@ReportId", Val(ReportId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            ReportDetailsRet = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves one report master record (operation type, id, code and name) in a transaction.
    ''' </summary>
    <WebMethod(Description:="Report Master Save")> _
    Public Function PayReportSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        Dim SqlParam As SqlParameter
        Dim DS As New DataSet
        SqlParam = New SqlParameter
        ' RetDataSet is called outside the Try, so a conversion failure propagates as an exception
        ' rather than a returned message.
        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayReportMstSave"
                .Transaction = sqlTran
            End With
            ' Only the first row of the first table is used.
            With DS.Tables(0).Rows(0)
                SqlParam = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlParam = SqlCmd.Parameters.Add("@ReportId", Val(.Item("ReportId")))
                SqlParam = SqlCmd.Parameters.Add("@ReportCode", Trim(.Item("ReportCode")))
                SqlParam = SqlCmd.Parameters.Add("@ReportName", Trim(.Item("ReportName")))
                SqlCmd.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch ex As SqlClient.SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

    <WebMethod(Description:="pay slip Details to Get")> _
    Public Function PaySlipRet(ByVal lngcompanyId As Long, ByVal StrCond As String, ByVal Type As String, ByVal StrProcName As String) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = StrProcName
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@CompanyId", Val(lngcompanyId))
            SqlParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            PaySlipRet = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Like PaySlipRet but always runs HRptDesignPaySlip and also passes the trimmed StrFields
    ''' text.
    ''' </summary>
    <WebMethod(Description:="pay slip Details to Get")> _
    Public Function PaySlipRetDesign(ByVal lngcompanyId As Long, ByVal StrCond As String, ByVal Type As String, ByVal StrFields As String) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HRptDesignPaySlip"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@CompanyId", Val(lngcompanyId))
            SqlParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlParam = SqlCmd.Parameters.Add("@StrFields", Trim(StrFields))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            PaySlipRetDesign = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the PF register result sets of HPayPFRegRet for the given condition strings and
    ''' type.
    ''' </summary>
    <WebMethod(Description:="PF Register Details to Get")> _
    Public Function PayPFRegRet(ByVal StrCond As String, ByVal Cond As String, ByVal Type As String) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HPayPFRegRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlCmd.Parameters.Add("@Cond", Trim(Cond))
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            PayPFRegRet = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the ESI register result sets of HPayESIRegRet; the procedure receives the trimmed
    ''' StrCond and Type.
    ''' </summary>
    <WebMethod(Description:="ESI Register Details to Get")> _
    Public Function PayESIRegRet(ByVal StrCond As String, ByVal Type As String, ByVal PayCond As String) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand()
            SqlParam = New SqlParameter()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "HPayESIRegRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlParam = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim xd As New XmlDocument
            xd = GetXMLDoc(DS)
            PayESIRegRet = xd
        Catch SQLExcpt As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

End Class
