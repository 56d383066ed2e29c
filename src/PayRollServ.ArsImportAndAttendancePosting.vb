Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Passes each FullPath value in the document's first table to AImportData, with one execution
    ''' per row inside one transaction. The table is taken by position, not by name. Returns Nothing
    ''' when all rows succeed. On a SqlException it rolls back every row already run and returns the
    ''' message.
    ''' </summary>
    <WebMethod(Description:="ARRS Import to Sql Server Based on File Selection ")> _
    Function AAARSImportData(ByVal XmlDoc As XmlDocument) As String
        Dim Com As SqlCommand = New SqlCommand
        Dim i As Integer
        Dim param As SqlParameter
        Dim DS As DataSet = New DataSet
        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' The command is configured once and reused for every row; only its parameters change
            ' between rows.
            With Com
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "AImportData"
                .Transaction = sqlTran
            End With
            With DS.Tables(0)
                For i = 0 To .Rows.Count - 1
                    param = New SqlParameter
                    ' CStr throws an InvalidCastException on a DBNull value. The SqlException
                    ' handler does not catch that, so it reaches the caller.
                    param = Com.Parameters.Add("@FullPath", Trim(CStr(.Rows(i).Item("FullPath"))))
                    Com.ExecuteNonQuery()
                    ' Clearing is needed because the same command is reused. Without it, the
                    ' second row would add a second @FullPath and the call would carry a duplicate
                    ' parameter name.
                    Com.Parameters.Clear()
                Next
            End With

            ' With zero rows this commits an empty transaction.
            sqlTran.Commit()
        Catch sqlEx As SqlException
            sqlTran.Rollback()
            Return sqlEx.Message
        Finally

            DisposeConnect()
            Com = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends each row of the document's first table to AImportDataMainTable, using the same
    ''' single-command, clear-after-each-row pattern and the same return conventions as
    ''' AAARSImportData.
    ''' </summary>
    <WebMethod(Description:="ARRS Import to Main table ")> _
     Function AAARSImportDataMainTable(ByVal XmlDoc As XmlDocument) As String
        Dim Com As SqlCommand = New SqlCommand
        Dim i As Integer
        Dim param As SqlParameter
        Dim DS As DataSet = New DataSet
        DS = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With Com
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "AImportDataMainTable"
                .Transaction = sqlTran
            End With
            With DS.Tables(0)
                For i = 0 To .Rows.Count - 1
                    param = New SqlParameter
                    ' Every value goes through CStr and Trim, including the ids, times and dates,
                    ' so every parameter is nvarchar. Any conversion to numbers or dates happens
                    ' on the database side.
                    param = Com.Parameters.Add("@EmpId", Trim(CStr(.Rows(i).Item("EmpId"))))
                    param = Com.Parameters.Add("@Empcode", Trim(CStr(.Rows(i).Item("Empcode"))))
                    param = Com.Parameters.Add("@CardNo", Trim(CStr(.Rows(i).Item("CardNo"))))
                    param = Com.Parameters.Add("@T1", Trim(CStr(.Rows(i).Item("T1"))))
                    param = Com.Parameters.Add("@T2", Trim(CStr(.Rows(i).Item("T2"))))
                    param = Com.Parameters.Add("@T3", Trim(CStr(.Rows(i).Item("T3"))))
                    param = Com.Parameters.Add("@T4", Trim(CStr(.Rows(i).Item("T4"))))
                    param = Com.Parameters.Add("@T5", Trim(CStr(.Rows(i).Item("T5"))))
                    param = Com.Parameters.Add("@T6", Trim(CStr(.Rows(i).Item("T6"))))
                    param = Com.Parameters.Add("@T7", Trim(CStr(.Rows(i).Item("T7"))))
                    param = Com.Parameters.Add("@T8", Trim(CStr(.Rows(i).Item("T8"))))
                    param = Com.Parameters.Add("@TDate", Trim(CStr(.Rows(i).Item("TDate"))))
                    param = Com.Parameters.Add("@Manual", Trim(CStr(.Rows(i).Item("Manual"))))
                    param = Com.Parameters.Add("@MDate", Trim(CStr(.Rows(i).Item("MDate"))))
                    param = Com.Parameters.Add("@UserId", Trim(CStr(.Rows(i).Item("UserId"))))
                    param = Com.Parameters.Add("@Reason", Trim(CStr(.Rows(i).Item("Reason"))))
                    param = Com.Parameters.Add("@Mintime", Trim(CStr(.Rows(i).Item("MinTime"))))
                    param = Com.Parameters.Add("@MaxTime", Trim(CStr(.Rows(i).Item("MaxTime"))))
                    Com.ExecuteNonQuery()
                    Com.Parameters.Clear()
                Next
            End With

            sqlTran.Commit()
        Catch sqlEx As SqlException
            sqlTran.Rollback()
            Return sqlEx.Message
        Finally

            DisposeConnect()
            Com = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves an AARS parameter set in one transaction. The header row of PayAArsParameterMst goes
    ''' through APayAARsParameterMst, then each row of PayAArsParameterDtl goes through
    ''' APayAARsParameterDtl. The work is split over three Try blocks so each stage can roll back
    ''' and return its own text; only the last block has a Finally. Detail rows are keyed by the
    ''' SetId the header procedure writes back, and that id is also the result on success, e.g. "7".
    ''' </summary>
    <WebMethod(Description:="AARS Parameter Details")> _
    Function AARSParamSaveOrEdit(ByVal xmlDoc As XMLDocument) As String
        Dim intID As Int64
        Dim DS As DataSet = New DataSet
        Dim Com As SQLCommand = New SQLCommand()
        Dim param As SQLParameter = New SQLParameter()
        Dim paramout As SqlParameter = New SqlParameter

        Try
            ' Any exception during setup, including one from RetDataSet, is caught below and
            ' returned as full exception text through ToString.
            DS = RetDataSet(xmlDoc)

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            Com = New SQLCommand()
            param = New SQLParameter()
            Com = New SQLCommand()
            param = New SQLParameter()
            Com.Connection = SqlCon
        Catch ex As Exception
            ' A transaction that has already committed or rolled back reports Nothing for
            ' Connection. This check therefore skips a missing or finished class-level transaction
            ' and rolls back only one that is still active.
            If Not sqlTran Is Nothing AndAlso Not sqlTran.Connection Is Nothing Then sqlTran.Rollback()
            DisposeConnect()
            Return ex.ToString
        End Try

        Try
            If Not (DS Is Nothing) Then
                ' If this table is absent, the command has no CommandText, so the ExecuteNonQuery
                ' below throws. The handler then rolls back and returns the message.
                If DS.Tables.Contains("PayAArsParameterMst") Then
                    With Com
                        .Connection = SqlCon
                        .CommandText = "APayAARsParameterMst"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' Only the first header row is used.
                    With DS.Tables("PayAArsParameterMst").Rows(0)
                        ' Add infers a float type from the Double that Val returns. Direction and
                        ' SqlDbType are then changed so the parameter travels as Int and carries
                        ' the procedure's id back out.
                        paramout = Com.Parameters.Add("@SetId", Val(.Item("SetId")))
                        paramout.Direction = ParameterDirection.InputOutput
                        paramout.SqlDbType = SqlDbType.Int
                        ' Both branches send the row's SetId. For "New", intID copies the value
                        ' just assigned; for "Edit" or "Delete", it is read again from the column.
                        ' Any other OpType leaves intID at 0. Example: OpType "Edit" with SetId
                        ' "7" sends 7, while OpType "Save" with SetId "7" sends 0.
                        If Trim(CStr(.Item("OpType"))) = "New" Then
                            intID = paramout.Value
                        ElseIf Trim(CStr(.Item("Optype"))) = "Edit" Or Trim(CStr(.Item("Optype"))) = "Delete" Then
                            intID = Val(.Item("setID"))
                        End If
                        paramout.Value = Val(intID)
                        param = Com.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                        param = Com.Parameters.Add("@sftId", Val(.Item("sftId")))
                        param = Com.Parameters.Add("@ST", Trim(CStr(.Item("ST"))))
                        param = Com.Parameters.Add("@ET", Trim(CStr(.Item("ET"))))
                        param = Com.Parameters.Add("@LST", Trim(CStr(.Item("LST"))))
                        param = Com.Parameters.Add("@LET", Trim(CStr(.Item("LET"))))
                        param = Com.Parameters.Add("@GraceTime", Trim(CStr(.Item("GraceTime"))))
                        ' LstUpdDt and the time fields are sent as trimmed text, not as date or
                        ' time types.
                        param = Com.Parameters.Add("@LstUpdDt", Trim(CStr(.Item("LstUpdDt"))))
                        param = Com.Parameters.Add("@UserId", Val(.Item("UserId")))
                        param = Com.Parameters.Add("@FullPath", Trim(CStr(.Item("FullPath"))))
                        param = Com.Parameters.Add("@BOTpermonth", Trim(CStr(.Item("BOTpermonth"))))
                        param = Com.Parameters.Add("@HPmin", Trim(CStr(.Item("HPmin"))))
                        param = Com.Parameters.Add("@HPmax", Trim(CStr(.Item("HPmax"))))
                        param = Com.Parameters.Add("@Optype", Trim(CStr(.Item("Optype"))))
                    End With
                End If
            End If

            Com.ExecuteNonQuery()

        Catch ex As Exception
            ' Unlike the first and last handlers, this one returns only the message. The method
            ' ends here, so no detail rows are attempted.
            sqlTran.Rollback()
            DisposeConnect()
            Return ex.Message
        End Try

        Try
            ' A new command is created for the detail stage, and the transaction is attached to
            ' each row's command below.
            Com = New SqlCommand()
            param = New SqlParameter()
            Com.Connection = SqlCon
            If Not (DS Is Nothing) Then
                If DS.Tables.Contains("PayAArsParameterDtl") Then
                    If DS.Tables("PayAArsParameterDtl").Rows.Count > 0 Then


                        Dim lngRow As Integer
                        For lngRow = 0 To DS.Tables("PayAArsParameterDtl").Rows.Count - 1
                            Com = New SqlCommand()
                            param = New SqlParameter()
                            Com.Connection = SqlCon
                            With Com
                                .Connection = SqlCon
                                .CommandText = "APayAARsParameterDtl"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            With DS.Tables("PayAArsParameterDtl").Rows(lngRow)
                                ' Every detail row uses the SetId returned by the header call, not
                                ' any id held in the detail row.
                                param = Com.Parameters.Add("@SetId", Val(paramout.Value))
                                param = Com.Parameters.Add("@ST", Trim(CStr(.Item("ST"))))
                                param = Com.Parameters.Add("@ET", Trim(CStr(.Item("ET"))))
                                param = Com.Parameters.Add("@CutTimes", Trim(CStr(.Item("CutTimes"))))
                                param = Com.Parameters.Add("@Type", Trim(CStr(.Item("Type"))))
                                param = Com.Parameters.Add("@OAType", Trim(CStr(.Item("OAType"))))
                                param = Com.Parameters.Add("@Slno", Val(.Item("Slno")))
                                param = Com.Parameters.Add("@Optype", Trim(CStr(.Item("OpType"))))
                            End With

                            Com.ExecuteNonQuery()
                        Next
                    End If
                End If
            End If

            ' This is the only commit, after both stages, so a failure in any detail row also
            ' undoes the header.
            sqlTran.Commit()
            ' The Object output value is converted to the String return, e.g. 7 becomes "7".
            Return paramout.Value
        Catch ex As Exception
            sqlTran.rollback()
            Return ex.ToString
        Finally
            DisposeConnect()
            Com = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs any named stored procedure with parameters supplied by the caller, on the shared
    ''' connection and without a transaction. After execution it returns the first parameter's Value
    ''' as text. It returns an empty string when there are no parameters or that value is Nothing,
    ''' and a DBNull value also yields an empty string through ToString. Any exception becomes
    ''' "Error: " followed by its message.
    ''' </summary>
    <WebMethod()> _
    Public Function ExecuteProcedure(ByVal ProcedureName As String, ByRef Parameters() As SqlParameter) As String
        Dim sqlCommand As New SqlCommand
        Dim sqlParam As New SqlParameter
        Try
            MakeConnect()
            With sqlCommand
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            If Not Parameters Is Nothing Then
                For Each Param As SqlParameter In Parameters
                    ' Parameters are added exactly as given, so their direction and type come from
                    ' the caller.
                    sqlCommand.Parameters.Add(Param)
                Next
            End If
            sqlCommand.Connection = SqlCon
            sqlCommand.ExecuteNonQuery()

        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try
        ' The connection is disposed on both paths: inside the handler for a failure and here for
        ' success.
        DisposeConnect()
        If Parameters Is Nothing OrElse Parameters.Length = 0 OrElse Parameters(0).Value Is Nothing Then Return String.Empty
        Return Parameters(0).Value.ToString
    End Function

    ''' <summary>
    ''' Runs APayupdate on the class-level connection inside the current sqlTran. It opens, commits
    ''' and closes nothing, so the caller must call MakeConnect and begin the transaction first,
    ''' then decide whether to commit. Returns True on success and False on a SqlException, leaving
    ''' any rollback to the caller.
    ''' </summary>
    Public Function MnthattnUpdate(ByVal lngPayPeriodId As Long, ByVal lngCompId As Integer, ByVal Type As Integer) As Boolean
        Dim Com As SqlCommand
        Dim param As New SqlParameter
        ' Replaces the class-level DS with an empty DataSet; this method does not read it
        ' afterwards.
        DS = New DataSet
        Dim ua As Long
        Try
            Com = New SqlCommand
            param = New SqlParameter
            With Com
                .Connection = SqlCon
                .CommandText = "APayupdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val turns each argument into a Double, so the parameters travel as float and the
            ' procedure converts them.
            param = Com.Parameters.Add("@PayPeriodId", Val(lngPayPeriodId))
            param = Com.Parameters.Add("@CompanyId", Val(lngCompId))
            param = Com.Parameters.Add("@Type", Val(Type))
            Com.ExecuteNonQuery()
            MnthattnUpdate = True
        Catch sqlEx As SqlException
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Posts the monthly attendance for one pay period and company through PostMonthlyAttn, in its
    ''' own transaction. Returns True once committed, and False after a rollback on a SqlException.
    ''' </summary>
    <WebMethod(Description:="Post Attendence")> _
    Function PostAttn(ByVal lngPayPeriodId As Long, ByVal lngCompanyId As Long) As Boolean
        Dim Com As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet
        ' The connection and transaction are opened before the Try, so a failure here is not
        ' handled below.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Dim ua As Long
        Try
            Com = New SqlCommand
            param = New SqlParameter
            With Com
                .Connection = SqlCon
                .CommandText = "PostMonthlyAttn"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            param = Com.Parameters.Add("@PayPeriodId", Val(lngPayPeriodId))
            param = Com.Parameters.Add("@companyID", Val(lngCompanyId))
            Com.ExecuteNonQuery()
            sqlTran.Commit()
            PostAttn = True
        Catch sqlEx As SqlException
            ' The Connection check skips the rollback when the transaction has already ended, for
            ' example after Commit has completed.
            If Not sqlTran.Connection Is Nothing Then sqlTran.Rollback()
            Return False
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves a PF header through kPFTAXhdrsave, then each row of tblPFDtl through kPFDTLSAVE, all
    ''' in one transaction. Each detail row is keyed by the PFid the header procedure writes back.
    ''' Unlike kTAXSave, the detail rows are sent whatever the header's OpType is. Returns Nothing
    ''' on success and the message on a SqlException.
    ''' </summary>
    <WebMethod(Description:="PF TAX Save")> _
        Public Function kPFTAXSave(ByVal xmldoc As XmlDocument) As String
        Dim Com As SqlCommand
        Dim ParaM As New SqlParameter
        Dim DS As New DataSet("tblPF")
        DS = RetDataSet(xmldoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Dim k As Integer
        Dim intPFID As Integer
        Dim ParamPFID As SqlParameter
        Try
            If Not DS.Tables.Count = 0 Then
                Com = New SqlCommand
                ParaM = New SqlParameter
                With Com
                    .Connection = SqlCon
                    .CommandText = "kPFTAXhdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' A missing tblPFhdr table raises a NullReferenceException here. That is outside
                ' the inner handler, so it leaves the method uncaught.
                With DS.Tables("tblPFhdr").Rows(0)
                    ParamPFID = Com.Parameters.Add("@PFid", Val(.Item("PFID")))
                    ParamPFID.Direction = ParameterDirection.InputOutput
                    ParamPFID.SqlDbType = SqlDbType.Int
                    ParaM = Com.Parameters.Add("@companyID", Val(.Item("CompanyId")))
                    ParaM = Com.Parameters.Add("@FromPayID", Val(.Item("FromPayID")))
                    ParaM = Com.Parameters.Add("@ToPayId", Val(.Item("ToPayId")))
                    ParaM = Com.Parameters.Add("@OpType", Trim(CStr(.Item("OpType"))))
                    Com.ExecuteNonQuery()
                    ' The output value is read right after execution and converted implicitly to
                    ' Integer for the detail rows.
                    intPFID = ParamPFID.Value
                End With


                ' A missing tblPFDtl table throws a NullReferenceException, which the empty
                ' handler swallows, so the header alone is committed.
                Try
                    If Not DS.Tables("tblPFDtl").Rows.Count = 0 Then
                        With DS.Tables("tblPFDtl")
                            For k = 0 To .Rows.Count - 1
                                Com = New SqlCommand
                                ParaM = New SqlParameter
                                Com.Connection = SqlCon
                                Com.CommandText = "kPFDTLSAVE"
                                Com.CommandType = CommandType.StoredProcedure
                                Com.Transaction = sqlTran

                                ParaM = Com.Parameters.Add("@PFID", Val(intPFID))
                                ' SLNO is passed as trimmed text, while the amounts go through
                                ' Val.
                                ParaM = Com.Parameters.Add("@SLNO", Trim(CStr(.Rows(k).Item("SLNO"))))
                                ParaM = Com.Parameters.Add("@MinAmt", Val(.Rows(k).Item("MinAmt")))
                                ParaM = Com.Parameters.Add("@MaxAmt", Val(.Rows(k).Item("MaxAmt")))
                                ParaM = Com.Parameters.Add("@PFAmt", Val(.Rows(k).Item("PFAmt")))
                                ParaM = Com.Parameters.Add("@OpType", Trim(CStr(.Rows(k).Item("OpType"))))
                                Com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch NullExce As NullReferenceException

                End Try
            End If
            sqlTran.Commit()
        Catch sqlEx As SqlException
            sqlTran.Rollback()
            Return sqlEx.Message
        Finally
            Com = Nothing
            sqlTran = Nothing
            ParaM = Nothing
            DisposeConnect()
        End Try

    End Function
End Class
