Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Management

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService
#Region " Global Variables "

#Region " Database Connection String "

#End Region

#End Region

#Region "Service For PayRoll"

#Region "Employee"
#Region "Web Method for PayEmployee Saveorupdate"
    <WebMethod(Description:="Payroll Employee Details Save or Edit")> _
    Public Function SPayEmployeeSaveOrEdit(ByVal xmlDoc As XmlDocument, ByVal Photo As Byte()) As String

        ' dsAppneXml holds every input table. SqlPrmtrEmp is kept apart from SqlPrmtr because the
        ' value written back into it by the master procedure feeds every detail row and the final
        ' return value.
        Dim dsAppneXml As DataSet
        Dim SqlCmdinsert As SqlCommand
        Dim SqlPrmtr As SqlParameter
        Dim SqlPrmtrEmp As SqlParameter

        dsAppneXml = New DataSet
        SqlCmdinsert = New SqlCommand
        SqlPrmtr = New SqlParameter
        SqlPrmtrEmp = New SqlParameter

        ' MakeConnect must run before BeginTransaction because SqlCon is used right after it.
        ' sqlTran is a class-level field, and every command in this method joins that one
        ' transaction.
        Try
            dsAppneXml = RetDataSet(xmlDoc)
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter


            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter

            SqlCmdinsert.Connection = SqlCon

        Catch ex As Exception
            ' Failures during setup return ex.ToString, the full text with stack trace, while the
            ' master-row stage below returns only ex.Message.
            sqlTran.Rollback()
            Return ex.ToString

        End Try

        ' Empid stays at its Long default of 0 unless the OpType branch below assigns it.
        Dim Empid As Long

        Try
            ' Each of the five stages repeats this check and then looks up its own table by name,
            ' so the caller decides which parts of the employee are sent.
            If Not dsAppneXml Is Nothing Then
                If dsAppneXml.Tables.Contains("PayEmployeeMst") Then
                    With SqlCmdinsert
                        .Connection = SqlCon
                        .CommandText = "APayEmployeeSaveorEdit"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' Only row 0 of PayEmployeeMst is read; any further rows in that table are
                    ' ignored.
                    With dsAppneXml.Tables("PayEmployeeMst").Rows(0)
                        ' @EmpId is InputOutput and forced to Int, so the procedure can hand back
                        ' the id it used, and the later stages read it from this parameter. Val
                        ' turns "15" into 15, "12abc" into 12 and "abc" into 0.
                        SqlPrmtrEmp = SqlCmdinsert.Parameters.Add("@EmpId", Val(.Item("EmpId")))
                        SqlPrmtrEmp.Direction = ParameterDirection.InputOutput
                        SqlPrmtrEmp.SqlDbType = SqlDbType.Int
                        ' SqlPrmtrEmp.Value still holds the number just added from EmpId. So
                        ' "New", and "Edit" with a changed EmpType, keep the incoming value, and
                        ' "Edit" with an unchanged type reparses EmpID. Any other OpType leaves
                        ' Empid at 0, so OpType "Delete" with EmpId "42" sends @EmpId = 0.
                        If Trim(.Item("OpType")) = "New" Then
                            Empid = SqlPrmtrEmp.Value
                        ElseIf Trim(.Item("Optype")) = "Edit" Then
                            If Not Trim(.Item("EmpPrevType")) = Trim(.Item("EmpType")) Then
                                Empid = SqlPrmtrEmp.Value
                            Else
                                Empid = CLng(Val(.Item("EmpID")))
                            End If

                        End If
                        ' The chosen Empid replaces the value the parameter was created with, just
                        ' before execution.
                        SqlPrmtrEmp.Value = Val(Empid)
                        ' Parameters added with a bare value infer their SQL type from it. Trim
                        ' yields strings and Val yields Double, so numeric fields such as @CatId
                        ' or @Gross go as floating values, and dates such as @DOB go as text for
                        ' the procedure to convert.
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Empcode", Trim(.Item("Empcode")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpName", Trim(.Item("EmpName")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@CatId", Val(.Item("CatId")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpType", Trim(.Item("EmpType")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@DeptId", Val(.Item("DeptId")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@DesgId", Val(.Item("DesgId")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmailId", Trim(.Item("EmailID")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@DOB", Trim(.Item("DOB")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Sex", Trim(.Item("Sex")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@MStatus", Trim(.Item("MStatus")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpFHName", Trim(.Item("EmpFhName")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@BloodGroup", Trim(.Item("BloodGroup")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TAddress", Trim(.Item("Taddress")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TCity", Trim(.Item("TCity")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TCountry", Trim(.Item("TCountry")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TArea", Trim(.Item("TArea")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TState", Trim(.Item("TState")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TPhone", Trim(.Item("TPhone")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TPin", Trim(.Item("TPin")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PAddress", Trim(.Item("PAddress")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PCity", Trim(.Item("Pcity")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PCountry", Trim(.Item("Pcountry")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PArea", Trim(.Item("PArea")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PState", Trim(.Item("PState")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PPhone", Trim(.Item("PPhone")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PPin", Trim(.Item("PPin")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@DOJ", Trim(.Item("DOJ")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Grade", Trim(.Item("Grade")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PaymentMode", Trim(.Item("Paymentmode")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PostedUnit", Trim(.Item("PostedUnit")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@LeftFlag", Trim(.Item("LeftFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@LeftDate", Trim(.Item("LeftDate")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@ReasonForLeft", Trim(.Item("ReasonForLeft")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Gross", Val(.Item("Gross")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@IGross", Val(.Item("IGross")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Qualification", Trim(.Item("Qualification")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Education", Trim(.Item("Education")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Experiance", Trim(.Item("Experiance")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PFNo", Trim(.Item("PFNo")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@ESINo", Trim(.Item("ESINo")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@ConDate", Trim(.Item("ConDate")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Dispensary", Trim(.Item("Dispensary")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@VPF", Val(.Item("VPF")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@BankName", Trim(.Item("BankName")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@BankAccNo", Trim(.Item("BankAccNo")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@BankBranch", Trim(.Item("BankBranch")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@InsentiveFlag", Trim(.Item("InsentiveFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@LoanAppFlag", Trim(.Item("LoanAppFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@SettlementFlag", Trim(.Item("SettlementFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@ActiveFlag", Trim(.Item("ActiveFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpPrevType", Trim(.Item("EmpPrevType")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@CardNo", Trim(.Item("CardNo")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@UnitType", Trim(.Item("UnitType")))
                        ' The photo bytes come from the method argument, not from the XML, so they
                        ' are sent even though the XML has no photo column.
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@EPhoto", Photo)
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@TaxFlag", Trim(.Item("TaxFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@OTFlag", Trim(.Item("OTFlag")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PfFlag", Trim(.Item("PfFlag")))
                        ' The trimmed OpType is passed on as well, so the procedure receives the
                        ' same value that steered the Empid choice above.
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@Optype", Trim(.Item("OpType")))
                        SqlPrmtr = SqlCmdinsert.Parameters.Add("@PanNo", Trim(.Item("PanNo")))
                    End With
                End If
            End If
            ' After this call SqlPrmtrEmp.Value holds whatever the procedure wrote back to @EmpId.
            SqlCmdinsert.ExecuteNonQuery()
        Catch ex As Exception
            ' Rolling back here discards the master row. DisposeConnect is called explicitly
            ' because this Try has no Finally and the method returns at once.
            sqlTran.Rollback()
            DisposeConnect()
            Return ex.Message

        End Try

        Try
            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter
            SqlCmdinsert.Connection = SqlCon

            If Not dsAppneXml Is Nothing Then
                ' Each detail table is optional. A missing or empty table skips only its own
                ' stage, and the following stages still run in the same transaction.
                If dsAppneXml.Tables.Contains("PayEmpFamilyDtl") Then
                    If dsAppneXml.Tables("PayEmpFamilyDtl").Rows.Count > 0 Then
                        For i As Int32 = 0 To dsAppneXml.Tables("PayEmpFamilyDtl").Rows.Count - 1
                            ' A fresh command per row keeps parameters from piling up. Reusing one
                            ' command would add a second @EmpId, @FamilyName and so on for the
                            ' next row.
                            SqlCmdinsert = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmdinsert.Connection = SqlCon
                            With SqlCmdinsert
                                .Connection = SqlCon
                                .CommandText = "APayEmpFamilyDtlSaveorEdit"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            With dsAppneXml.Tables("PayEmpFamilyDtl").Rows(i)
                                ' Child rows are linked with the id read back from the master
                                ' procedure, not the id in the XML. If the procedure writes back
                                ' 57 for an input of 0, every family row is saved under 57.
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpId", Val(SqlPrmtrEmp.Value))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@FamilyName", Trim(.Item("FamilyName")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Age", Val(.Item("Age")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Relation", Trim(.Item("Relation")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@ESIFlag", Trim(.Item("ESIFlag")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@PFFlag", Trim(.Item("PFFlag")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Slno", Val(.Item("Slno")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Optype", Trim(.Item("OpType")))
                            End With
                            SqlCmdinsert.ExecuteNonQuery()
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            sqlTran.Rollback()
            DisposeConnect()
            Return ex.ToString

        End Try
        ' The leave stage follows the same per-row pattern, sending LeaveId and LeaveAllowed for
        ' each row under the written-back employee id.
        Try
            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter
            If Not dsAppneXml Is Nothing Then
                If dsAppneXml.Tables.Contains("PayEmpLeaveDtl") Then
                    If dsAppneXml.Tables("PayEmpLeaveDtl").Rows.Count > 0 Then
                        For i As Int32 = 0 To dsAppneXml.Tables("PayEmpLeaveDtl").Rows.Count - 1
                            SqlCmdinsert = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmdinsert.Connection = SqlCon
                            With SqlCmdinsert
                                .Connection = SqlCon
                                .CommandText = "APayEmpLeaveDtlSaveorEdit"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            With dsAppneXml.Tables("PayEmpLeaveDtl").Rows(i)
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpId", Val(SqlPrmtrEmp.Value))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@LeaveId", Val(.Item("LeaveId")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@LeaveAllowed", Val(.Item("LeaveAllowed")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Optype", Trim(.Item("OpType")))
                            End With
                            SqlCmdinsert.ExecuteNonQuery()
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            sqlTran.Rollback()
            DisposeConnect()
            Return ex.ToString

        End Try

        ' The allowance stage has the same shape again, with PayId, Amount and SlNo for each row.
        Try
            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter
            If Not dsAppneXml Is Nothing Then
                If dsAppneXml.Tables.Contains("PayEmpAllowDtl") Then
                    If dsAppneXml.Tables("PayEmpAllowDtl").Rows.Count > 0 Then
                        For i As Int32 = 0 To dsAppneXml.Tables("PayEmpAllowDtl").Rows.Count - 1
                            SqlCmdinsert = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmdinsert.Connection = SqlCon
                            With SqlCmdinsert

                                .Connection = SqlCon
                                .CommandText = "HPayEmpAllowDtlSaveOrEdit"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            With dsAppneXml.Tables("PayEmpAllowDtl").Rows(i)
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpId", Val(SqlPrmtrEmp.Value))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@PayId", Val(.Item("PayId")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Amount", Val(.Item("amount")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Slno", Val(.Item("SlNo")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Optype", Trim(.Item("OpType")))
                            End With
                            SqlCmdinsert.ExecuteNonQuery()
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            sqlTran.Rollback()
            DisposeConnect()
            Return ex.ToString

        Finally
            ' This Finally clears only the command reference; the connection and transaction stay
            ' open for the pay stage below.
            SqlCmdinsert = Nothing
        End Try

        Try
            SqlCmdinsert = New SqlCommand
            SqlPrmtr = New SqlParameter
            If Not dsAppneXml Is Nothing Then
                If dsAppneXml.Tables.Contains("PayEmpPayDtl") Then
                    If dsAppneXml.Tables("PayEmpPayDtl").Rows.Count > 0 Then
                        For i As Int32 = 0 To dsAppneXml.Tables("PayEmpPayDtl").Rows.Count - 1
                            SqlCmdinsert = New SqlCommand
                            SqlPrmtr = New SqlParameter
                            SqlCmdinsert.Connection = SqlCon
                            With SqlCmdinsert

                                .Connection = SqlCon
                                .CommandText = "APayEmpPayDtlSaveOrEdit"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            ' Pay rows carry Percentage and OprGov in addition to the PayId,
                            ' Amount and SlNo used by allowance rows.
                            With dsAppneXml.Tables("PayEmpPayDtl").Rows(i)
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@EmpId", Val(SqlPrmtrEmp.Value))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@PayId", Val(.Item("PayId")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Percentage", Val(.Item("percentage")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Amount", Val(.Item("amount")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Slno", Val(.Item("SlNo")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@OprGov", Trim(.Item("OprGov")))
                                SqlPrmtr = SqlCmdinsert.Parameters.Add("@Optype", Trim(.Item("OpType")))
                            End With
                            SqlCmdinsert.ExecuteNonQuery()
                        Next
                    End If
                End If
            End If
            ' Commit is reached only when the master row and all four detail stages have
            ' succeeded, so a partly saved employee is never committed.
            sqlTran.Commit()
            ' On success the reply is the written-back @EmpId as text, for example "57". On
            ' failure the same String carries error text instead.
            Return CStr(SqlPrmtrEmp.Value)
        Catch ex As Exception
            sqlTran.Rollback()
            ' This handler does not call DisposeConnect itself because the Finally below always
            ' does.
            Return ex.ToString

        Finally
            DisposeConnect()
            SqlCmdinsert = Nothing
        End Try
    End Function
#End Region
#Region "TASK:01.PayEmployee SaveorUpdate"
    ''' <summary>
    ''' Runs APayEmployeeRetriveorDelete with the given id, OpType and OprGov, and returns all its
    ''' result sets as one XmlDocument. Errors are rethrown to the caller, not returned as text.
    ''' </summary>
    <WebMethod(Description:="Employee Delete or Retrive")> _
    Public Function SPayEmployeeRetriveorDelete(ByVal lngEmpID As Long, ByVal OPType As String, ByVal OprGoV As String) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPrmtr As SqlParameter
        SqlPrmtr = New SqlParameter
        ' DS and SqlDataAdap are class-level fields shared with other methods, and both are
        ' replaced on each call.
        DS = New DataSet
        ' MakeConnect sits outside the Try, so a connection failure propagates without reaching
        ' DisposeConnect.
        MakeConnect()

        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "APayEmployeeRetriveorDelete"
                .CommandType = CommandType.StoredProcedure
                ' No transaction is begun in this method; the command takes whatever the shared
                ' sqlTran field holds at this point.
                .Transaction = sqlTran
            End With
            SqlPrmtr = SqlCmd.Parameters.Add("@EmpId", Val(lngEmpID))
            SqlPrmtr = SqlCmd.Parameters.Add("@OpType", Trim(OPType))
            SqlPrmtr = SqlCmd.Parameters.Add("@OprGov", Trim(OprGoV))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill adds one table to DS for each result set the procedure returns.
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            ' GetXMLDoc converts the filled DataSet, and its result replaces the empty XmlDocument
            ' created on the line above.
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace for the caller.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Sh_PayEmplyee Photo Retrive"
    ''' <summary>
    ''' Returns the DataSet filled from SH_PayEmpImageRet for one employee, letting the web service
    ''' serialize it. The connection handling and rethrow behaviour match the retrieve method above.
    ''' </summary>
    <WebMethod(Description:="Employee Photo Retrive")> _
  Public Function SH_PayEmployeePhotoRetrive(ByVal lngEmpId As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPrmtr As SqlParameter
        SqlPrmtr = New SqlParameter
        DS = New DataSet
        MakeConnect()

        Try
            SqlCmd = New SqlCommand
            SqlPrmtr = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "SH_PayEmpImageRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' lngEmpId is an Integer here, while the retrieve method takes a Long.
            SqlPrmtr = SqlCmd.Parameters.Add("@EmpId", Val(lngEmpId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Return DS
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#End Region

#End Region

End Class
