Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    '****************'Company Master

    <WebMethod(Description:="Company Save")> _
    Public Function rCompanySave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        Dim DS As New DataSet
        Try
            ' The XML is converted inside the Try, but only SqlException is caught below, so a
            ' conversion error reaches the caller after the Finally block has run.
            DS = cnvtToDs(xmlDoc)
            Call MakeConnect()
            ' sqlTran is not declared in this method, and each save and delete here assigns it.
            ' The Finally block resets it to Nothing so that the rollback guard in a later call
            ' does not act on a finished transaction.
            sqlTran = SqlCon.BeginTransaction

            ' With no tables, no procedure runs, yet the Commit below still ends the empty
            ' transaction and the call returns Nothing as if it had saved.
            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Prm = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rCompanySave"
                    .CommandType = CommandType.StoredProcedure
                    ' The command must be enlisted in the open transaction, because SqlClient
                    ' refuses to execute a command without one while its connection has a pending
                    ' local transaction.
                    .Transaction = sqlTran
                End With

                ' Only the first row of tblCompanyMst is sent, and later rows are ignored. If the
                ' DataSet has tables but none named tblCompanyMst, the lookup yields Nothing, and
                ' the resulting exception is not a SqlException, so it is not caught here.
                With DS.Tables("tblCompanyMst").Rows(0)
                    ' Val parses the leading numeric part of the value and returns a Double, so
                    ' "42" binds as 42 and "12abc" as 12. Parameters.Add with a value infers the
                    ' SQL type from that Double.
                    Prm = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    ' Text fields are trimmed at both ends before binding, so " Main Rd " reaches
                    ' the procedure as "Main Rd".
                    Prm = SqlCmd.Parameters.Add("@Company", Trim(.Item("Company")))
                    Prm = SqlCmd.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                    Prm = SqlCmd.Parameters.Add("@Addr1", Trim(.Item("Addr1")))
                    Prm = SqlCmd.Parameters.Add("@Addr2", Trim(.Item("Addr2")))
                    Prm = SqlCmd.Parameters.Add("@Addr3", Trim(.Item("Addr3")))
                    Prm = SqlCmd.Parameters.Add("@Area", Trim(.Item("Area")))
                    Prm = SqlCmd.Parameters.Add("@City", Trim(.Item("City")))
                    Prm = SqlCmd.Parameters.Add("@State", Trim(.Item("State")))
                    Prm = SqlCmd.Parameters.Add("@Country", Trim(.Item("Country")))
                    Prm = SqlCmd.Parameters.Add("@Pincode", Trim(.Item("Pincode")))
                    Prm = SqlCmd.Parameters.Add("@Tel", Trim(.Item("Tel")))
                    Prm = SqlCmd.Parameters.Add("@Cell", Trim(.Item("Cell")))
                    Prm = SqlCmd.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    Prm = SqlCmd.Parameters.Add("@Person", Trim(.Item("Person")))
                    Prm = SqlCmd.Parameters.Add("@MailId", Trim(.Item("MailId")))
                    Prm = SqlCmd.Parameters.Add("@WebSite", Trim(.Item("WebSite")))
                    Prm = SqlCmd.Parameters.Add("@STaxNo", Trim(.Item("STaxNo")))
                    Prm = SqlCmd.Parameters.Add("@CTaxNo", Trim(.Item("CTaxNo")))
                    Prm = SqlCmd.Parameters.Add("@AreaCode", Trim(.Item("AreaCode")))
                    Prm = SqlCmd.Parameters.Add("@IACNo", Trim(.Item("IACNo")))
                    Prm = SqlCmd.Parameters.Add("@SBINo", Trim(.Item("SBINo")))
                    Prm = SqlCmd.Parameters.Add("@RegNo", Trim(.Item("RegNo")))
                    Prm = SqlCmd.Parameters.Add("@ESICode", Trim(.Item("ESICode")))
                    Prm = SqlCmd.Parameters.Add("@PFCode", Trim(.Item("PFCode")))
                    Prm = SqlCmd.Parameters.Add("@Panno", Trim(.Item("PanNo")))
                    Prm = SqlCmd.Parameters.Add("@STINNo", Trim(.Item("STINNo")))
                    ' WeekDays, like the ids, goes through Val, so a non-numeric entry such as
                    ' "abc" arrives as 0 instead of raising an error.
                    Prm = SqlCmd.Parameters.Add("@WeekDays", Val(.Item("WeekDays")))
                    Prm = SqlCmd.Parameters.Add("@ToMailId", Trim(.Item("ToMailId")))
                    Prm = SqlCmd.Parameters.Add("@EmailPassword", Trim(.Item("EmailPassword")))
                    Prm = SqlCmd.Parameters.Add("@SMTPServer", Trim(.Item("SMTPServer")))
                    Prm = SqlCmd.Parameters.Add("@SSLRequired", Trim(.Item("SSLRequired")))
                    Prm = SqlCmd.Parameters.Add("@SMTPPort", Trim(.Item("SMTPPort")))
                    Prm = SqlCmd.Parameters.Add("@VATNo", Trim(.Item("VATNo")))
                    Prm = SqlCmd.Parameters.Add("@BankId", Val(.Item("BankId")))
                    ' OpType is passed through only trimmed, and unlike rGenMstSave, nothing here
                    ' reads a generated id back after execution.
                    Prm = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With
            End If
            ' Commit is reached only when every step above succeeded. A SqlException skips it and
            ' goes to the rollback.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' The guard covers a SqlException raised before BeginTransaction assigned sqlTran, for
            ' example while connecting. The function's return value is set only here, so callers
            ' get Nothing on success and the server's error text on a database failure.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            rCompanySave = SqlExp.Message
        Finally
            Prm = Nothing
            SqlCmd = Nothing
            sqlTran = Nothing
            ' DisposeConnect runs on success and on every exception, so the connection is released
            ' before the result or the error leaves the method.
            Call DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Company Details To Get")> _
   Public Function rCompanyDet(ByVal lngCompanyId As Integer) As XmlDocument

        ' Reads one company through the rCompanyDet procedure and returns the filled DataSet
        ' converted by GetXMLDoc. No transaction is opened because nothing is written.
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        Dim DS As New DataSet

        ' MakeConnect is called before the Try, so a failure while connecting propagates without
        ' reaching the DisposeConnect in the handler.
        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Prm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCompanyDet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The Integer id goes through Val, so it is bound as a Double holding the same whole
            ' number.
            Prm = SqlCmd.Parameters.Add("@CompanyId", Val(lngCompanyId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill reads every result set of the procedure into DS, one DataTable each, named
            ' Table, Table1 and so on in order.
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as the data is in memory, before the XML is
            ' built, since the conversion needs only the DataSet.
            Call DisposeConnect()
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Exp As Exception
            Call DisposeConnect()
            ' Any exception releases the connection here, not only SqlException. The bare Throw
            ' rethrows the original exception with its stack trace, so the caller gets the failure
            ' instead of an empty document.
            Throw

        End Try
    End Function

    <WebMethod(Description:="Company Deletion")> _
    Public Function rCompanyMstDelete(ByVal intCompanyId As Integer) As String
        ' Deletes a company through rCompanyMstDelete inside a transaction. Like the save, it
        ' returns Nothing on success or the SQL error text on a SqlException.
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        ' DS is not a local here, so this assignment replaces whatever DataSet the outer variable
        ' held.
        DS = New DataSet
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            SqlCmd = New SqlCommand
            Prm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCompanyMstDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Prm = SqlCmd.Parameters.Add("@CompanyId", Val(intCompanyId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' The affected-row count from ExecuteNonQuery is discarded, so the return value does
            ' not tell the caller how many rows were removed.
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            rCompanyMstDelete = SqlExp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            Prm = Nothing
            ' The connection is released whether the delete committed or rolled back.
            Call DisposeConnect()
        End Try
    End Function

    '****General Master****
    <WebMethod(Description:="General Master Save")> _
    Public Function rGenMstSave(ByVal xmlDoc As XmlDocument) As String
        ' Saves one general account from tblGenMst, then its bank and category assignment rows,
        ' all in a single transaction. A SqlException at any step rolls back the account together
        ' with any detail rows already written.
        Dim lngGenId As Long
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        Dim DS As New DataSet
        ' RetDataSet runs before the Try, so a conversion failure propagates before any connection
        ' is opened or transaction begun.
        DS = RetDataSet(xmlDoc)
        Try

            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Prm = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rGenMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first row of tblGenMst is saved, and its resulting id becomes the link
                ' for every detail row below.
                With DS.Tables("tblGenMst").Rows(0)
                    Prm = SqlCmd.Parameters.Add("@AccName", Trim(.Item("AccName")))
                    Prm = SqlCmd.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                    Prm = SqlCmd.Parameters.Add("@Addr1", Trim(.Item("Addr1")))
                    Prm = SqlCmd.Parameters.Add("@Addr2", Trim(.Item("Addr2")))
                    Prm = SqlCmd.Parameters.Add("@Addr3", Trim(.Item("Addr3")))
                    Prm = SqlCmd.Parameters.Add("@Area", Trim(.Item("Area")))
                    Prm = SqlCmd.Parameters.Add("@City", Trim(.Item("City")))
                    Prm = SqlCmd.Parameters.Add("@State", Trim(.Item("State")))
                    Prm = SqlCmd.Parameters.Add("@Country", Trim(.Item("Country")))
                    Prm = SqlCmd.Parameters.Add("@Pincode", Trim(.Item("Pincode")))
                    Prm = SqlCmd.Parameters.Add("@Tel", Trim(.Item("Tel")))
                    Prm = SqlCmd.Parameters.Add("@Cell", Trim(.Item("Cell")))
                    Prm = SqlCmd.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    Prm = SqlCmd.Parameters.Add("@Person", Trim(.Item("Person")))
                    Prm = SqlCmd.Parameters.Add("@MailId", Trim(.Item("MailId")))
                    Prm = SqlCmd.Parameters.Add("@WebSite", Trim(.Item("WebSite")))
                    Prm = SqlCmd.Parameters.Add("@STaxNo", Trim(.Item("STaxNo")))
                    Prm = SqlCmd.Parameters.Add("@CTaxNo", Trim(.Item("CTaxNo")))
                    Prm = SqlCmd.Parameters.Add("@AreaCode", Trim(.Item("AreaCode")))
                    Prm = SqlCmd.Parameters.Add("@IACNo", Trim(.Item("IACNo")))
                    Prm = SqlCmd.Parameters.Add("@SBINo", Trim(.Item("SBINo")))
                    Prm = SqlCmd.Parameters.Add("@RegNo", Trim(.Item("RegNo")))
                    Prm = SqlCmd.Parameters.Add("@AccType", Trim(.Item("AccType")))
                    Prm = SqlCmd.Parameters.Add("@UnitPerProd", Trim(.Item("UnitPerProd")))
                    Prm = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    Prm = SqlCmd.Parameters.Add("@STINNo", Trim(.Item("STINNo")))
                    Prm = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    Prm = SqlCmd.Parameters.Add("@SwiftCode", Trim(.Item("SwiftCode")))
                    Prm = SqlCmd.Parameters.Add("@EUROIBANCode", Trim(.Item("EUROIBANCode")))
                    Prm = SqlCmd.Parameters.Add("@GBPIBANCode", Trim(.Item("GBPIBANCode")))
                    Prm = SqlCmd.Parameters.Add("@USDIBANCode", Trim(.Item("USDIBANCode")))
                    Prm = SqlCmd.Parameters.Add("@AccNo", Trim(.Item("AccNo")))
                    Prm = SqlCmd.Parameters.Add("@VATNo", Trim(.Item("VATNo")))
                    Prm = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    ' @AccId is the last parameter added, so Prm still refers to it. The next two
                    ' lines make it InputOutput and Int, so the procedure can write an id back
                    ' into it.
                    Prm = SqlCmd.Parameters.Add("@AccId", Val(.Item("AccId")))
                    Prm.Direction = ParameterDirection.InputOutput
                    Prm.SqlDbType = SqlDbType.Int
                    ' Once ExecuteNonQuery returns, any value the procedure wrote to @AccId is in
                    ' Prm.Value.
                    SqlCmd.ExecuteNonQuery()
                    ' For OpType "New", the id comes from the procedure's output; for any other
                    ' OpType, the id sent in is reused. For example, "New" with AccId 0 and a
                    ' returned 57 gives lngGenId 57, while "Edit" with AccId 12 keeps 12.
                    If Trim(.Item("OpType")) = "New" Then
                        lngGenId = CLng(Prm.Value)
                    Else
                        lngGenId = Val(.Item("AccId"))
                    End If
                End With
            End If
            ' Both detail blocks need at least two tables and then look up their own table by
            ' name. A DataSet holding only tblGenMst therefore saves the account alone.
            If DS.Tables.Count >= 2 Then
                If DS.Tables.Contains("tblBankAssignDtl") Then
                    If DS.Tables("tblBankAssignDtl").Rows.Count <> 0 Then
                        Dim I As Integer
                        For I = 0 To DS.Tables("tblBankAssignDtl").Rows.Count - 1
                            ' Each bank row gets a fresh command on the same connection and
                            ' transaction, so all rows commit or roll back with the account.
                            SqlCmd = New SqlCommand
                            Prm = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "RSaveBankAssign"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            With DS.Tables("tblBankAssignDtl").Rows(I)
                                Prm = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                                Prm = SqlCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                                ' GenId comes from lngGenId, not from the row, so rows sent with a
                                ' new account point at the id just generated.
                                Prm = SqlCmd.Parameters.Add("@GenId", Val(lngGenId))
                                Prm = SqlCmd.Parameters.Add("@BankId", Val(.Item("BankId")))
                                ' Slno is taken from each row as sent; the loop index is not used
                                ' for it.
                                Prm = SqlCmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                                SqlCmd.ExecuteNonQuery()
                            End With
                        Next I
                    End If
                End If
            End If
            If DS.Tables.Count >= 2 Then
                If DS.Tables.Contains("tblCategoryAssignDtl") Then
                    Dim I As Integer
                    ' When the table exists but has no rows, the bound is -1 and the loop runs
                    ' zero times, so no row-count check is needed here.
                    For I = 0 To DS.Tables("tblCategoryAssignDtl").Rows.Count - 1
                        SqlCmd = New SqlCommand
                        Prm = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "RSaveCategoryAssign"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        With DS.Tables("tblCategoryAssignDtl").Rows(I)
                            ' @AccType is read from each category row, not from the account row
                            ' above, so the two values can differ.
                            Prm = SqlCmd.Parameters.Add("@GenId", Val(lngGenId))
                            Prm = SqlCmd.Parameters.Add("@CatId", Val(.Item("CatId")))
                            Prm = SqlCmd.Parameters.Add("@AccType", Trim(.Item("AccType")))
                            SqlCmd.ExecuteNonQuery()
                        End With
                    Next I
                End If
            End If



            ' This single Commit makes the account and all bank and category rows durable
            ' together.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' As in the other saves, the return value is set only here: Nothing on success, the
            ' server's error text on a SqlException.
            rGenMstSave = SqlExp.Message
        Finally
            sqlTran = Nothing
            SqlCmd = Nothing
            Prm = Nothing
            Call DisposeConnect()
        End Try

    End Function

    <WebMethod(Description:="General Master Retrieve")> _
     Public Function rGeneralDet(ByVal lngAccId As Integer) As Xml.XmlDocument
        ' Reads one general account through rGeneralDet into DS and returns it converted by
        ' GetXMLDoc, without a transaction.
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        DS = New DataSet

        Call MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Prm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rGeneralDet"
                .CommandType = CommandType.StoredProcedure
            End With
            Prm = SqlCmd.Parameters.Add("@AccId", Val(lngAccId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill adds one DataTable per result set the procedure returns, named Table, Table1
            ' and so on.
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML is built, because GetXMLDoc works only on
            ' the in-memory DataSet.
            Call DisposeConnect()
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch SqlExp As SqlException
            Call DisposeConnect()
            ' Only a SqlException releases the connection before rethrowing, and Throw keeps the
            ' original exception and stack for the caller.
            Throw

        End Try
    End Function

    <WebMethod(Description:="General Master Delete")> _
    Public Function rGeneralMstDelete(ByVal intAccId As Integer) As String
        ' Deletes one general account by id inside a transaction, returning Nothing on success or
        ' the SQL error text on a SqlException.
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        DS = New DataSet
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            Prm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rGeneralMstDelete "
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Prm = SqlCmd.Parameters.Add("@AccId", Val(intAccId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' The affected-row count is discarded, so the result does not show whether any account
            ' matched the id.
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            rGeneralMstDelete = SqlExp.Message
        Finally
            Prm = Nothing
            sqlTran = Nothing
            Prm = Nothing
            ' The connection is released on every path out of the Try.
            Call DisposeConnect()
        End Try
    End Function
    '***counrtymaster save****
    <WebMethod(Description:="Country Master Save")> _
    Public Function rCountrySave(ByVal xmlDoc As Xml.XmlDocument) As String
        ' Saves one country and its currency fields through rCountrySave inside a transaction. It
        ' follows the same result convention as the other saves: Nothing on success, the error
        ' text on a SqlException.
        Dim SqlCmd As SqlCommand
        Dim Prm As New SqlParameter
        Dim DS As New DataSet
        ' RetDataSet runs before the Try, so a conversion error propagates before any connection
        ' is made.
        DS = RetDataSet(xmlDoc)
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Prm = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rCountrySave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first row of tblCountryMst is sent.
                With DS.Tables("tblCountryMst").Rows(0)
                    Prm = SqlCmd.Parameters.Add("@Country", Trim(.Item("Country")))

                    ' Only CountryId goes through Val. Exchange, IntegerPart and RealPart are
                    ' bound as trimmed text, leaving any numeric conversion to SQL Server against
                    ' the procedure's parameter types.
                    Prm = SqlCmd.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                    Prm = SqlCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    Prm = SqlCmd.Parameters.Add("@Symbol", Trim(.Item("Symbol")))
                    Prm = SqlCmd.Parameters.Add("@Exchange", Trim(.Item("Exchange")))
                    Prm = SqlCmd.Parameters.Add("@IntegerPart", Trim(.Item("IntegerPart")))
                    Prm = SqlCmd.Parameters.Add("@RealPart", Trim(.Item("RealPart")))
                    Prm = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    SqlCmd.ExecuteNonQuery()
                End With
            End If
            ' Commit runs only when the procedure raised no error. With no tables, it ends an
            ' empty transaction.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            rCountrySave = SqlExp.Message
        Finally
            Prm = Nothing
            sqlTran = Nothing
            Prm = Nothing
            ' DisposeConnect releases the connection after commit or rollback alike.
            Call DisposeConnect()
        End Try

    End Function

End Class
