Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System


Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one settlement in a single transaction. One header row from table tblSethdr goes to
    ''' kSethdrsave, then each row of tblSetDtl goes to kSetDtlSAVE and each row of tblSetLoanDtl
    ''' goes to kSetLoanDtl, all enlisted in sqlTran so they commit or roll back together. On
    ''' success the function result is never assigned, so the caller gets Nothing. An SqlException
    ''' rolls everything back and returns its message text instead, while other exception types
    ''' propagate after Finally has released the connection.
    ''' </summary>
    <WebMethod(Description:="Settlement Save")> _
    Public Function kSetSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim paramObj As SqlParameter = New SqlParameter
        Dim dsXml As DataSet = New DataSet("tblSet")
        ' RetDataSet replaces the empty named DataSet created above, and the tables are then
        ' looked up by name, so the XML must yield tables named tblSethdr, tblSetDtl and
        ' tblSetLoanDtl.
        dsXml = RetDataSet(xmlDoc)
        Dim introw As Integer
        MakeConnect()
        ' BeginTransaction needs SqlCon to be open, so MakeConnect must leave it open. sqlTran is
        ' a class-level field shared with the other web methods; it is set here and cleared in
        ' Finally.
        sqlTran = SqlCon.BeginTransaction()
        Try
            ' With no tables at all, the method commits an empty transaction and returns Nothing,
            ' exactly as on a successful save.
            If dsXml.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramObj = New SqlParameter

                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kSethdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read. If tblSethdr is absent, Tables returns
                ' Nothing and the resulting NullReferenceException is not caught by this method.
                With dsXml.Tables("tblSethdr").Rows(0)
                    ' Val parses the leading number from the value's text and returns a Double, so
                    ' '12.5 days' gives 12.5 and empty or non-numeric text gives 0. Numeric
                    ' parameters therefore never fail on bad text, while dates, flags and reasons
                    ' are passed as trimmed strings for the procedure to convert.
                    paramObj = sqlCmd.Parameters.Add("@PayPeriodID", Val(.Item("PayPeriodID")))
                    paramObj = sqlCmd.Parameters.Add("@EmpID", Val(.Item("EmpID")))
                    paramObj = sqlCmd.Parameters.Add("@DOJ", Trim(.Item("DOJ")))
                    paramObj = sqlCmd.Parameters.Add("@DOL", Trim(.Item("DOL")))
                    paramObj = sqlCmd.Parameters.Add("@ServicePeriodyr", Val(.Item("ServicePeriodyr")))
                    paramObj = sqlCmd.Parameters.Add("@ServicePeriodmonth", Val(.Item("ServicePeriodmonth")))
                    paramObj = sqlCmd.Parameters.Add("@ServicePeriodDay", Val(.Item("ServicePeriodDay")))
                    paramObj = sqlCmd.Parameters.Add("@Reason", Trim(.Item("Reason")))
                    paramObj = sqlCmd.Parameters.Add("@Settlemonth", Val(.Item("Settlemonth")))
                    paramObj = sqlCmd.Parameters.Add("@PresentDays", Val(.Item("PresentDays")))
                    paramObj = sqlCmd.Parameters.Add("@ElDays", Val(.Item("ElDays")))
                    paramObj = sqlCmd.Parameters.Add("@ElEncashment", Val(.Item("ElEncashment")))
                    paramObj = sqlCmd.Parameters.Add("@BonusPer", Val(.Item("BonusPer")))
                    paramObj = sqlCmd.Parameters.Add("@BonusAmt", Val(.Item("BonusAmt")))
                    paramObj = sqlCmd.Parameters.Add("@GratFlag", Trim(.Item("GratFlag")))
                    ' DataColumnCollection falls back to a case-insensitive name match, so
                    ' 'gratAmt' still finds a column named GratAmt.
                    paramObj = sqlCmd.Parameters.Add("@GratAmt", Val(.Item("gratAmt")))
                    paramObj = sqlCmd.Parameters.Add("@Reimbursement", Val(.Item("Reimbursement")))
                    paramObj = sqlCmd.Parameters.Add("@Othrs", Val(.Item("Othrs")))
                    paramObj = sqlCmd.Parameters.Add("@OtAmt", Val(.Item("OtAmt")))
                    paramObj = sqlCmd.Parameters.Add("@Attbonus", Val(.Item("ATtBonus")))
                    paramObj = sqlCmd.Parameters.Add("@Arrear", Val(.Item("Arrear")))
                    paramObj = sqlCmd.Parameters.Add("@totEarn", Val(.Item("TotEarn")))
                    paramObj = sqlCmd.Parameters.Add("@Totded", Val(.Item("TotDed")))
                    paramObj = sqlCmd.Parameters.Add("@TotalAmt", Val(.Item("TotalAmt")))
                    paramObj = sqlCmd.Parameters.Add("@Netamt", Val(.Item("NetAmt")))
                    paramObj = sqlCmd.Parameters.Add("@AdvAmt", Val(.Item("AdvAmt")))
                    paramObj = sqlCmd.Parameters.Add("@bonusfromId", Val(.Item("bonusFromId")))
                    paramObj = sqlCmd.Parameters.Add("@BonustoID", Val(.Item("bonustoID")))
                    paramObj = sqlCmd.Parameters.Add("@LastWd", Trim(.Item("LastWd")))
                    paramObj = sqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                End With
                ' The header is written before any detail or loan rows, so inside the transaction
                ' the detail procedures always run after it.
                sqlCmd.ExecuteNonQuery()
                Try
                    ' If the XML had no tblSetDtl table, Tables returns Nothing and the Rows
                    ' access throws NullReferenceException. The empty Catch then skips all detail
                    ' rows while the loan step and the commit still proceed. A missing column
                    ' raises ArgumentException instead, which is not caught here.
                    If dsXml.Tables("tblSetDtl").Rows.Count <> 0 Then
                        With dsXml.Tables("tblSetDtl")
                            For introw = 0 To (.Rows.Count - 1)
                                ' A fresh command is built per row because parameters are added
                                ' under fixed names, and adding @empID again to one shared command
                                ' would duplicate it.
                                sqlCmd = New SqlCommand
                                paramObj = New SqlParameter
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSetDtlSAVE"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                paramObj = sqlCmd.Parameters.Add("@empID", Val(.Rows(introw).Item("empId")))
                                paramObj = sqlCmd.Parameters.Add("@PayId", Val(.Rows(introw).Item("PayId")))
                                paramObj = sqlCmd.Parameters.Add("@Amt", Val(.Rows(introw).Item("Amt")))
                                ' SLNO and Type are trimmed strings rather than Val numbers, so
                                ' they reach the procedure as text.
                                paramObj = sqlCmd.Parameters.Add("@SLNO", Trim(.Rows(introw).Item("SLNO")))
                                paramObj = sqlCmd.Parameters.Add("@Type", Trim(.Rows(introw).Item("Type")))
                                paramObj = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(introw).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ed As NullReferenceException
                End Try

                Try
                    ' Loan rows are optional in the same way as detail rows: a missing table is
                    ' skipped through the NullReferenceException catch.
                    If dsXml.Tables("tblSetLoanDtl").Rows.Count <> 0 Then
                        With dsXml.Tables("tblSetLoanDtl")
                            For introw = 0 To (.Rows.Count - 1)
                                sqlCmd = New SqlCommand
                                paramObj = New SqlParameter
                                sqlCmd.Connection = SqlCon
                                sqlCmd.CommandText = "kSetLoanDtl"
                                sqlCmd.CommandType = CommandType.StoredProcedure
                                sqlCmd.Transaction = sqlTran
                                paramObj = sqlCmd.Parameters.Add("@empID", Val(.Rows(introw).Item("empId")))
                                ' Loan rows reuse the detail column names, with PayId feeding
                                ' @LoanId and Amt feeding @LoanAmt, so tblSetLoanDtl must carry
                                ' columns with those names.
                                paramObj = sqlCmd.Parameters.Add("@LoanId", Val(.Rows(introw).Item("PayId")))
                                paramObj = sqlCmd.Parameters.Add("@LoanAmt", Val(.Rows(introw).Item("Amt")))
                                paramObj = sqlCmd.Parameters.Add("@SLNO", Trim(.Rows(introw).Item("SLNO")))
                                paramObj = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(introw).Item("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ed As NullReferenceException

                End Try

            End If
            ' Commit is reached only when every procedure call above succeeded or its optional
            ' table was absent. An SqlException from any of them jumps to the rollback instead.
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            kSetSave = SqlEx.Message()
        Finally
            ' Finally runs on success, on the SqlException path and when another exception
            ' escapes. It clears the shared sqlTran field so the next call starts without one, and
            ' hands the connection to DisposeConnect.
            sqlCmd = Nothing
            sqlTran = Nothing
            paramObj = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs stored procedure KSetRet for one employee ID, fills the shared DS field and returns it
    ''' as XML via GetXMLDoc. Fill turns every result set the procedure returns into its own table
    ''' in DS.
    ''' </summary>
    <WebMethod(Description:="Set Retrieve Details")> _
    Public Function SetRet(ByVal lngEmpID As Long) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim paramObj As SqlParameter = New SqlParameter
        DS = New DataSet
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            sqlCmd = New SqlCommand
            paramObj = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KSetRet"
                .CommandType = CommandType.StoredProcedure
                ' The command must carry sqlTran because a connection with a pending local
                ' transaction rejects commands that are not enlisted in it.
                .Transaction = sqlTran

            End With
            ' Val turns the Long into a Double, and the parameter's type is inferred from that
            ' value.
            paramObj = sqlCmd.Parameters.Add("@EmpId", Val(lngEmpID))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML conversion, since GetXMLDoc works only on
            ' the already filled DS.
            DisposeConnect()
            Dim XMLStrFromDB As XmlDocument = New XmlDocument
            XMLStrFromDB = GetXMLDoc(DS)
            Return XMLStrFromDB

        Catch ex As SqlException
            DisposeConnect()
            ' A bare Throw rethrows the SqlException with its original stack after the cleanup.
            ' Other exception types leave without reaching DisposeConnect.
            Throw
        End Try

    End Function
    <WebMethod(Description:="Season Save")> _
    Public Function TestMethod() As String
        ' Returns a fixed literal and touches no database or shared state.
        Return "arun is a good boy"
    End Function

    <WebMethod(Description:="HR GenMst SAVE")> _
    Public Function VHRGenMstSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim paramOBj As SqlParameter = New SqlParameter
        Dim dsXml As DataSet = New DataSet("GenMstDs")
        dsXml = RetDataSet(xmlDoc)
        Dim introw As Integer
        ' Stays 0 when the first table has no rows; in that case the method commits and returns
        ' '0'.
        Dim lngMainId As Integer

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If dsXml.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramOBj = New SqlParameter
                Try
                    If dsXml.Tables(0).Rows.Count <> 0 Then
                        With dsXml.Tables(0)
                            sqlCmd = New SqlCommand
                            paramOBj = New SqlParameter
                            sqlCmd.Connection = SqlCon
                            sqlCmd.CommandText = "VHRGenMstSave"
                            sqlCmd.CommandType = CommandType.StoredProcedure
                            sqlCmd.Transaction = sqlTran
                            ' @ID is InputOutput: the client's ID goes in and the procedure's
                            ' value comes back in the same parameter object, which is read after
                            ' ExecuteNonQuery. introw is never assigned here, so it is 0 and this
                            ' reads the same row as the other parameters.
                            paramOBj.ParameterName = "@ID"
                            paramOBj.Value = Val(.Rows(introw).Item("ID"))
                            paramOBj.Direction = ParameterDirection.InputOutput
                            paramOBj.DbType = DbType.Int64
                            sqlCmd.Parameters.Add(paramOBj)
                            sqlCmd.Parameters.Add("@Name", Trim(.Rows(0).Item("Name")))
                            sqlCmd.Parameters.Add("@Type", Trim(.Rows(0).Item("Type")))
                            sqlCmd.Parameters.Add("@OpType", Trim(.Rows(0).Item("OpType")))
                            sqlCmd.ExecuteNonQuery()
                            ' Val turns the returned value into a number for the Integer variable.
                            ' For example, sending '15' and having 42 written back yields the
                            ' result '42'. The written-back ID must fit in 32 bits to be stored
                            ' here.
                            lngMainId = Val(paramOBj.Value)
                        End With
                    End If

                Catch ex As NullReferenceException
                    ' On a NullReferenceException the transaction is rolled back, the exception
                    ' message is returned and Exit Function leaves at once. The outer Finally
                    ' still runs and disposes the connection.
                    sqlTran.Rollback()
                    VHRGenMstSave = ex.Message()
                    Exit Function
                End Try

            End If
            ' The ID string is assigned before Commit, so it is the result only if Commit
            ' completes without an SqlException.
            VHRGenMstSave = lngMainId.ToString()
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            VHRGenMstSave = SqlEx.Message()
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            paramOBj = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="HR Gen2Mst SAVE")> _
    Public Function VHRGenMst2Save(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim paramOBj As SqlParameter = New SqlParameter
        Dim dsXml As DataSet = New DataSet("Gen2MstDs")
        dsXml = RetDataSet(xmlDoc)
        Dim introw As Integer
        Dim lngMainId As Integer

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If dsXml.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramOBj = New SqlParameter
                Try
                    If dsXml.Tables(0).Rows.Count <> 0 Then
                        With dsXml.Tables(0)
                            sqlCmd = New SqlCommand
                            paramOBj = New SqlParameter
                            sqlCmd.Connection = SqlCon
                            sqlCmd.CommandText = "VHRGenMst2Save"
                            sqlCmd.CommandType = CommandType.StoredProcedure
                            sqlCmd.Transaction = sqlTran
                            paramOBj.ParameterName = "@ID"
                            ' As in the other master saves, introw is 0 here, so the ID and the
                            ' remaining fields all come from row 0.
                            paramOBj.Value = Val(.Rows(introw).Item("ID"))
                            paramOBj.Direction = ParameterDirection.InputOutput
                            paramOBj.DbType = DbType.Int64
                            sqlCmd.Parameters.Add(paramOBj)
                            sqlCmd.Parameters.Add("@Code", Trim(.Rows(0).Item("Code")))
                            sqlCmd.Parameters.Add("@Description", Trim(.Rows(0).Item("Description")))
                            sqlCmd.Parameters.Add("@Type", Trim(.Rows(0).Item("Type")))
                            sqlCmd.Parameters.Add("@OpType", Trim(.Rows(0).Item("OpType")))
                            sqlCmd.ExecuteNonQuery()
                            lngMainId = Val(paramOBj.Value)
                        End With
                    End If

                Catch ex As NullReferenceException
                    sqlTran.Rollback()
                    VHRGenMst2Save = ex.Message()
                    Exit Function
                End Try

            End If
            ' Success values and error messages are both plain strings, so a caller must tell an
            ' ID such as '42' from an exception message by its content.
            VHRGenMst2Save = lngMainId.ToString()
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            VHRGenMst2Save = SqlEx.Message()
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            paramOBj = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one education master row through VHREduMst2Save. EduID serves as the InputOutput key
    ''' instead of ID, and EduCode, course and institute are passed as trimmed inputs.
    ''' </summary>
    <WebMethod(Description:="HR Edu2Mst SAVE")> _
    Public Function VHREduMst2Save(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim paramOBj As SqlParameter = New SqlParameter
        Dim dsXml As DataSet = New DataSet("Gen2MstDs")
        dsXml = RetDataSet(xmlDoc)
        Dim introw As Integer
        Dim lngMainId As Integer

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If dsXml.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramOBj = New SqlParameter
                Try
                    If dsXml.Tables(0).Rows.Count <> 0 Then
                        With dsXml.Tables(0)
                            sqlCmd = New SqlCommand
                            paramOBj = New SqlParameter
                            sqlCmd.Connection = SqlCon
                            sqlCmd.CommandText = "VHREduMst2Save"
                            sqlCmd.CommandType = CommandType.StoredProcedure
                            sqlCmd.Transaction = sqlTran
                            paramOBj.ParameterName = "@EduID"
                            ' The EduID column must exist in row 0; Val yields 0 when its text is
                            ' empty or not numeric.
                            paramOBj.Value = Val(.Rows(introw).Item("EduID"))
                            paramOBj.Direction = ParameterDirection.InputOutput
                            paramOBj.DbType = DbType.Int64
                            sqlCmd.Parameters.Add(paramOBj)
                            sqlCmd.Parameters.Add("@EduCode", Trim(.Rows(0).Item("EduCode")))
                            sqlCmd.Parameters.Add("@course", Trim(.Rows(0).Item("course")))
                            sqlCmd.Parameters.Add("@institute", Trim(.Rows(0).Item("institute")))
                            sqlCmd.Parameters.Add("@OpType", Trim(.Rows(0).Item("OpType")))
                            sqlCmd.ExecuteNonQuery()
                            lngMainId = Val(paramOBj.Value)
                        End With
                    End If

                Catch ex As NullReferenceException
                    sqlTran.Rollback()
                    VHREduMst2Save = ex.Message()
                    Exit Function
                End Try

            End If
            ' Returns the EduID written back by the procedure, or '0' when the first table had no
            ' rows.
            VHREduMst2Save = lngMainId.ToString()
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            VHREduMst2Save = SqlEx.Message()
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            paramOBj = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one pay grade row through VHRPayGradeMst2Save, with PaygradeId as the InputOutput key
    ''' and Code and name as inputs. Result and error handling match the other master saves.
    ''' </summary>
    <WebMethod(Description:="HR Edu2Mst SAVE")> _
    Public Function VHRPayGradeMst2Save(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim paramOBj As SqlParameter = New SqlParameter
        Dim dsXml As DataSet = New DataSet("Gen2MstDs")
        dsXml = RetDataSet(xmlDoc)
        Dim introw As Integer
        Dim lngMainId As Integer

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If dsXml.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramOBj = New SqlParameter
                Try
                    If dsXml.Tables(0).Rows.Count <> 0 Then
                        With dsXml.Tables(0)
                            sqlCmd = New SqlCommand
                            paramOBj = New SqlParameter
                            sqlCmd.Connection = SqlCon
                            sqlCmd.CommandText = "VHRPayGradeMst2Save"
                            sqlCmd.CommandType = CommandType.StoredProcedure
                            sqlCmd.Transaction = sqlTran
                            paramOBj.ParameterName = "@PaygradeId"
                            paramOBj.Value = Val(.Rows(introw).Item("PaygradeID"))
                            paramOBj.Direction = ParameterDirection.InputOutput
                            ' DbType.Int64 is set after Value, so the Double from Val is sent as a
                            ' 64-bit integer and the value written back is converted by Val into
                            ' the Integer result.
                            paramOBj.DbType = DbType.Int64
                            sqlCmd.Parameters.Add(paramOBj)
                            sqlCmd.Parameters.Add("@Code", Trim(.Rows(0).Item("Code")))
                            sqlCmd.Parameters.Add("@name", Trim(.Rows(0).Item("name")))
                            sqlCmd.Parameters.Add("@OpType", Trim(.Rows(0).Item("OpType")))

                            sqlCmd.ExecuteNonQuery()
                            lngMainId = Val(paramOBj.Value)
                        End With
                    End If

                Catch ex As NullReferenceException
                    sqlTran.Rollback()
                    VHRPayGradeMst2Save = ex.Message()
                    Exit Function
                End Try

            End If
            VHRPayGradeMst2Save = lngMainId.ToString()
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            ' Any SqlException, whether from the procedure or from Commit, rolls back and replaces
            ' the ID with the exception's message.
            VHRPayGradeMst2Save = SqlEx.Message()
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            paramOBj = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
