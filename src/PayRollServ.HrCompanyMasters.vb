Imports System.Data.SqlClient
Imports System.Web.Services

Partial Public Class PayRollServ
    Inherits System.Web.Services.WebService

    '-------------------------- SERVICE CODE STARTS HERE --------------------------

#Region "1. General DcDCEntry"

    ''' <summary>
    ''' Saves a Dc header from table 0 and, unless the header OpType is "Delete", its item rows from
    ''' table 1, all in one transaction. Only SqlException is caught; on success no Return runs, so
    ''' the String result is Nothing.
    ''' </summary>
    <WebMethod(Description:="General Dc Entry Save")> _
    Public Function GeneralDcEntrySave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim cmd As New System.Data.SqlClient.SqlCommand()
        Dim dt As New System.Data.DataSet
        Dim ID As Long
        Dim ReturnParam As System.Data.SqlClient.SqlParameter
        Dim prmID As System.Data.SqlClient.SqlParameter
        ' RetDataSet runs before the Try, so any exception it raises leaves the method before a
        ' connection is opened.
        dt = Me.RetDataSet(xmlDoc)
        Try

            '****Connecting to Database 

            Me.MakeConnect()
            '****Starts Transaction 
            sqlTran = Me.SqlCon.BeginTransaction

            '************ Main Table Data Insert. 


            '*********** Inserting Data from DataTable to Main Table 
            cmd = New System.Data.SqlClient.SqlCommand()

            With cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GeneralDcEntryHdrTbl"
                .Transaction = sqlTran
            End With

            ' Tables are read by position: table 0 must hold the header in its first row, and
            ' table 1 the item rows.
            With dt.Tables(0).Rows(0)

                ' @DcOutNo is InputOutput so the procedure can return the number it used; ID
                ' captures that number after execution for the item rows.
                prmID = cmd.Parameters.Add("@DcOutNo", Val(.Item("DcOutNo")))
                prmID.Direction = ParameterDirection.InputOutput
                prmID.SqlDbType = SqlDbType.Int
                ReturnParam = cmd.Parameters.Add("@OpType", Trim(CStr(.Item("OpType"))))
                ReturnParam = cmd.Parameters.Add("@DcOutDt", Trim(CStr(.Item("DcOutDt"))))
                ReturnParam = cmd.Parameters.Add("@Remarks", Trim(CStr(.Item("Remarks"))))
                ReturnParam = cmd.Parameters.Add("@VendorId", Val(.Item("VendorId")))
                ReturnParam = cmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                ReturnParam = cmd.Parameters.Add("@Ret", Trim(CStr(.Item("Ret"))))
                ReturnParam = cmd.Parameters.Add("@IsProcess", Trim(CStr(.Item("IsProcess"))))
                ReturnParam = cmd.Parameters.Add("@ProcDesc", Trim(CStr(.Item("ProcDesc"))))
                ReturnParam = cmd.Parameters.Add("@Type", Trim(CStr(.Item("Type"))))
                ReturnParam = cmd.Parameters.Add("@Department", Trim(CStr(.Item("Department"))))
                ReturnParam = cmd.Parameters.Add("@SDcOutNo", Val(.Item("SDcOutNo")))
                ReturnParam = cmd.Parameters.Add("@CnclRmark", Trim(CStr(.Item("CnclRmark"))))

                cmd.ExecuteNonQuery()


                ' prmID.Value is converted to Long on assignment, and the items below use this
                ' value instead of the DcOutNo in the XML.
                ID = prmID.Value
            End With

            '*********** Main Table Data Insert Completes. 

            '************ Sub Table Data Insert. 

            If Not dt.Tables(0).Rows(0).Item("OpType") = "Delete" Then
                ' Item rows are written only when the header OpType is not "Delete"; for a delete,
                ' only the header procedure runs.
                cmd = New System.Data.SqlClient.SqlCommand
                With cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "GeneralDcEntryDtlTbl"
                    .Transaction = sqlTran
                End With
                With dt.Tables(1)
                    ' One command serves every row, so Parameters.Clear after each execute is
                    ' required. Without it the second row would send each parameter twice.
                    For i = 0 To .Rows.Count - 1
                        '*********** Inserting Data from DataTable to Sub Table 
                        ReturnParam = New System.Data.SqlClient.SqlParameter
                        ' Each item is tied to the header number the procedure returned. If a
                        ' header sent with DcOutNo 0 comes back as 105, every item goes under 105.
                        ReturnParam = cmd.Parameters.Add("@DcOutNo", Val(ID))
                        ReturnParam = cmd.Parameters.Add("@OutSNo", Val(.Rows(i).Item("OutSNo")))
                        ReturnParam = cmd.Parameters.Add("@ItemType", Trim(CStr(.Rows(i).Item("ItemType"))))
                        ReturnParam = cmd.Parameters.Add("@ItemDesc", Trim(CStr(.Rows(i).Item("ItemDesc"))))
                        ReturnParam = cmd.Parameters.Add("@nQty", Val(.Rows(i).Item("nQty")))
                        ReturnParam = cmd.Parameters.Add("@Unit", Trim(CStr(.Rows(i).Item("Unit"))))

                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                    Next
                End With
            End If
            ' Commit runs only after the header and every item row have succeeded.
            sqlTran.Commit()
        Catch SqlEx As System.Data.SqlClient.SqlException

            ' Only SqlException is handled here. Other exception types are not caught and leave
            ' the method after the Finally runs.
            Me.sqlTran.Rollback()
            Return SqlEx.Message


        Finally

            ' The Finally releases the connection on both the success and the error path.
            Me.DisposeConnect()
            cmd = Nothing

        End Try

    End Function

#End Region

#Region "2.ARS Details"
    ''' <summary>
    ''' Writes header fields from the first row via ARSMappingHdr, then calls ARSMappingDtl once for
    ''' every row of the same table, all in one transaction. A three-row table gives one header call
    ''' and three detail calls, and the first detail call reuses the header row.
    ''' </summary>
    <WebMethod(Description:="ARS Mapping")> _
    Public Function ARSMappingSave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim dt As New System.Data.DataSet
        Dim ReturnParam As System.Data.SqlClient.SqlParameter
        dt = Me.RetDataSet(xmlDoc)

        Try

            '****Connecting to Database 
            Me.MakeConnect()
            '****Starts Transaction 
            sqlTran = Me.SqlCon.BeginTransaction()

            '************ Main Table Data Insert. 
            '*********** Inserting Data from DataTable to Main Table 

            cmd = New System.Data.SqlClient.SqlCommand

            With cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ARSMappingHdr"
                .Transaction = sqlTran
            End With
            With dt.Tables(0)
                ' Header values come only from row 0; the header columns of later rows are never
                ' read.
                ReturnParam = cmd.Parameters.Add("@CompanyId", Val(.Rows(0).Item("CompanyId")))
                ReturnParam = cmd.Parameters.Add("@Location", Trim(CStr(.Rows(0).Item("Location"))))
                ReturnParam = cmd.Parameters.Add("@TableName", Trim(CStr(.Rows(0).Item("TableName"))))
                ReturnParam = cmd.Parameters.Add("@DateField", Trim(CStr(.Rows(0).Item("DateField"))))
                ReturnParam = cmd.Parameters.Add("@Modifyby", Val(.Rows(0).Item("Modifyby")))
                ReturnParam = cmd.Parameters.Add("@Modifydt", Trim(CStr(.Rows(0).Item("Modifydt"))))
            End With

            cmd.ExecuteNonQuery()

            '*********** Main Table Data Insert Completes. 

            '************ Sub Table Data Insert. 
            With dt.Tables(0)
                ' The detail loop walks table 0 again, not a second table, so every row must carry
                ' CompanyId, Index1, Index2 and RowNo.
                For i = 0 To .Rows.Count - 1
                    ' A new command per row means no parameter clearing is needed between calls.
                    cmd = New System.Data.SqlClient.SqlCommand
                    cmd.Connection = SqlCon
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "ARSMappingDtl"
                    cmd.Transaction = sqlTran

                    '*********** Inserting Data from DataTable to Sub Table 


                    ReturnParam = cmd.Parameters.Add("@CompanyId", Val(.Rows(i).Item("CompanyId")))
                    ReturnParam = cmd.Parameters.Add("@Index1", Trim(CStr(.Rows(i).Item("Index1"))))
                    ReturnParam = cmd.Parameters.Add("@Index2", Trim(CStr(.Rows(i).Item("Index2"))))
                    ReturnParam = cmd.Parameters.Add("@RowNo", Val(.Rows(i).Item("RowNo")))


                    cmd.ExecuteNonQuery()


                Next

            End With

            ' Commit follows the last detail row. No Return runs on success, so the result is
            ' Nothing.
            sqlTran.Commit()
        Catch SqlEx As System.Data.SqlClient.SqlException

            ' Only a SqlException is rolled back and returned as its message.
            Me.sqlTran.Rollback()
            Return SqlEx.Message

        Finally

            Me.DisposeConnect()

            cmd = Nothing
        End Try
    End Function
#End Region


#Region "HRCompStructure"
    <WebMethod(Description:="HRCompStructure Save")> _
    Public Function VHRCompStructure(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim SPCmd As SqlCommand
        Dim returnParam As New System.Data.SqlClient.SqlParameter
        Dim dtTempStructure As New System.Data.DataSet
        Dim i, ID As Integer
        dtTempStructure = Me.RetDataSet(xmlDoc)
        ' MakeConnect and BeginTransaction sit outside the Try, so their failures leave the method
        ' without running the Finally.
        Me.MakeConnect()
        'Starting Transaction. 
        sqlTran = Me.SqlCon.BeginTransaction()
        Try

            ' Tables.Count guards against an empty DataSet, and Rows.Count then guards the access
            ' to row 0.
            If dtTempStructure.Tables.Count <> 0 Then


                'Insert into Master Table Started 
                SPCmd = New SqlCommand
                returnParam = New SqlParameter

                Try


                    If dtTempStructure.Tables(0).Rows.Count <> 0 Then

                        With dtTempStructure.Tables(0)
                            SPCmd = New System.Data.SqlClient.SqlCommand()
                            returnParam = New SqlClient.SqlParameter

                            SPCmd.Connection = SqlCon
                            SPCmd.CommandText = "VHRCompStructure"
                            SPCmd.CommandType = CommandType.StoredProcedure
                            SPCmd.Transaction = sqlTran

                            'Input Param 
                            returnParam.ParameterName = "@CompanyID"
                            ' i is declared but never assigned, so it is 0 and this reads the same
                            ' first row as the lines below.
                            returnParam.Value = Val(.Rows(i).Item("CompanyID"))
                            ' InputOutput with DbType Int64 lets the procedure hand back the
                            ' company key, which is read after execution.
                            returnParam.Direction = ParameterDirection.InputOutput
                            returnParam.DbType = DbType.Int64
                            SPCmd.Parameters.Add(returnParam)


                            SPCmd.Parameters.Add("@SubDivision", Trim(CStr(.Rows(0).Item("SubDivision"))))
                            SPCmd.Parameters.Add("@Type", Trim(CStr(.Rows(0).Item("Type"))))
                            SPCmd.Parameters.Add("@Location", Trim(CStr(.Rows(0).Item("Location"))))
                            SPCmd.Parameters.Add("@Description", Trim(CStr(.Rows(0).Item("Description"))))
                            SPCmd.Parameters.Add("@OpType", Trim(CStr(.Rows(0).Item("OpType"))))


                            'Execute Command for Master Table. 
                            SPCmd.ExecuteNonQuery()
                            ' ID is an Integer, so a written-back key above 2147483647 raises an
                            ' OverflowException, which neither handler catches.
                            ID = Val(returnParam.Value)
                        End With
                    End If


                Catch ex As NullReferenceException

                    ' The inner handler catches only NullReferenceException. A SqlException from
                    ' ExecuteNonQuery passes to the outer handler, and both roll back and return
                    ' the message.
                    Me.sqlTran.Rollback()
                    Return ex.Message

                End Try

            End If


            ' Assigning to the function name sets the result before Commit. If Commit throws a
            ' SqlException, the outer Return replaces it with the error message.
            VHRCompStructure = ID.ToString()

            Me.sqlTran.Commit()

        Catch sqlEx As SqlException
            Me.sqlTran.Rollback()
            Return sqlEx.Message

        Finally

            SPCmd = Nothing
            ' Clearing the shared sqlTran field means later code in this class does not see this
            ' finished transaction.
            Me.sqlTran = Nothing
            returnParam = Nothing
            Me.DisposeConnect()
        End Try

    End Function
#End Region


#Region "HRLocation"
    <WebMethod(Description:="HRLocation Save")> _
    Public Function VHRLocation(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim SPCmd As SqlCommand
        Dim returnParam As New System.Data.SqlClient.SqlParameter
        Dim dtTempStructure As New System.Data.DataSet
        Dim i, ID As Integer
        dtTempStructure = Me.RetDataSet(xmlDoc)
        Me.MakeConnect()
        'Starting Transaction. 
        sqlTran = Me.SqlCon.BeginTransaction()
        Try

            If dtTempStructure.Tables.Count <> 0 Then


                'Insert into Master Table Started 
                SPCmd = New SqlCommand
                returnParam = New SqlParameter

                Try


                    If dtTempStructure.Tables(0).Rows.Count <> 0 Then

                        With dtTempStructure.Tables(0)
                            SPCmd = New System.Data.SqlClient.SqlCommand()
                            returnParam = New SqlClient.SqlParameter

                            SPCmd.Connection = SqlCon
                            SPCmd.CommandText = "VHRLocation"
                            SPCmd.CommandType = CommandType.StoredProcedure
                            SPCmd.Transaction = sqlTran

                            'Input Param 
                            returnParam.ParameterName = "@LocationID"
                            ' i is never assigned here either, so it is 0 and this reads row 0.
                            returnParam.Value = Val(.Rows(i).Item("LocationID"))
                            returnParam.Direction = ParameterDirection.InputOutput
                            returnParam.DbType = DbType.Int64
                            SPCmd.Parameters.Add(returnParam)


                            SPCmd.Parameters.Add("@Name", Trim(CStr(.Rows(0).Item("Name"))))
                            SPCmd.Parameters.Add("@City", Trim(CStr(.Rows(0).Item("City"))))
                            SPCmd.Parameters.Add("@OpType", Trim(CStr(.Rows(0).Item("OpType"))))


                            'Execute Command for Master Table. 
                            SPCmd.ExecuteNonQuery()
                            ID = Val(returnParam.Value)
                        End With
                    End If


                Catch ex As NullReferenceException

                    Me.sqlTran.Rollback()
                    Return ex.Message

                End Try

            End If


            VHRLocation = ID.ToString()

            Me.sqlTran.Commit()

        Catch sqlEx As SqlException
            Me.sqlTran.Rollback()
            Return sqlEx.Message

        Finally

            SPCmd = Nothing
            Me.sqlTran = Nothing
            returnParam = Nothing
            Me.DisposeConnect()
        End Try

    End Function
#End Region


#Region "HRMembership"
    <WebMethod(Description:="HRMembership Save")> _
    Public Function VHRMembership(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim SPCmd As SqlCommand
        Dim returnParam As New System.Data.SqlClient.SqlParameter
        Dim dtTempStructure As New System.Data.DataSet
        Dim i, ID As Integer
        dtTempStructure = Me.RetDataSet(xmlDoc)
        Me.MakeConnect()
        'Starting Transaction. 
        sqlTran = Me.SqlCon.BeginTransaction()
        Try

            If dtTempStructure.Tables.Count <> 0 Then


                'Insert into Master Table Started 
                SPCmd = New SqlCommand
                returnParam = New SqlParameter

                Try


                    If dtTempStructure.Tables(0).Rows.Count <> 0 Then

                        With dtTempStructure.Tables(0)
                            SPCmd = New System.Data.SqlClient.SqlCommand()
                            returnParam = New SqlClient.SqlParameter

                            SPCmd.Connection = SqlCon
                            SPCmd.CommandText = "VHRMemberShip"
                            SPCmd.CommandType = CommandType.StoredProcedure
                            SPCmd.Transaction = sqlTran

                            'Input Param 
                            returnParam.ParameterName = "@MembershipID"
                            returnParam.Value = Val(.Rows(i).Item("MembershipID"))
                            returnParam.Direction = ParameterDirection.InputOutput
                            returnParam.DbType = DbType.Int64
                            SPCmd.Parameters.Add(returnParam)


                            SPCmd.Parameters.Add("@Name", Trim(CStr(.Rows(0).Item("Name"))))
                            SPCmd.Parameters.Add("@TypeID", Val(.Rows(0).Item("TypeID")))
                            SPCmd.Parameters.Add("@OpType", Trim(CStr(.Rows(0).Item("OpType"))))


                            'Execute Command for Master Table. 
                            SPCmd.ExecuteNonQuery()
                            ID = Val(returnParam.Value)
                        End With
                    End If


                Catch ex As NullReferenceException

                    Me.sqlTran.Rollback()
                    Return ex.Message

                End Try

            End If


            VHRMembership = ID.ToString()

            Me.sqlTran.Commit()

        Catch sqlEx As SqlException
            Me.sqlTran.Rollback()
            Return sqlEx.Message

        Finally

            SPCmd = Nothing
            Me.sqlTran = Nothing
            returnParam = Nothing
            Me.DisposeConnect()
        End Try

    End Function
#End Region

#Region "TDSHEAD React Start"
    ''' <summary>
    ''' Saves every row of tblTDSHead by calling kTdsHeadSAVE once per row in one transaction. Each
    ''' row carries its own TDSHeadsID and OpType, and on success no Return runs, so the result is
    ''' Nothing.
    ''' </summary>
    <WebMethod(Description:="TDSHEAD SAVE")> _
    Public Function kTDSHEADSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim cmd As SqlCommand
        Dim retParam As New System.Data.SqlClient.SqlParameter

        ' The name given to this DataSet is lost when RetDataSet's result replaces it, so the
        ' tblTDSHead table must come from the XML itself.
        Dim dtTDSHead As New System.Data.DataSet("tblTDSHead")
        dtTDSHead = Me.RetDataSet(xmlDoc)
        Me.MakeConnect()
        Me.sqlTran = Me.SqlCon.BeginTransaction()

        Try

            If dtTDSHead.Tables.Count <> 0 Then

                cmd = New SqlCommand
                retParam = New SqlParameter

                Try

                    ' Looking up a missing table by name yields Nothing. Input without tblTDSHead
                    ' therefore makes .Rows throw a NullReferenceException, which the inner
                    ' handler turns into a rollback and the exception message.
                    If dtTDSHead.Tables("tblTDSHead").Rows.Count <> 0 Then

                        With dtTDSHead.Tables("tblTDSHead")

                            ' Rows are saved in table order inside one transaction, so a failure
                            ' on row 3 of 5 also rolls back rows 1 and 2.
                            For i = 0 To .Rows.Count - 1

                                '************ Sub Table Data Insert. 
                                cmd = New System.Data.SqlClient.SqlCommand()
                                ' A fresh command per row keeps each call to exactly this row's
                                ' seven parameters.
                                retParam = New SqlClient.SqlParameter


                                cmd.Connection = SqlCon
                                cmd.CommandText = "kTdsHeadSAVE"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran


                                '*********** Inserting Data from DataTable to Sub Table 
                                retParam = cmd.Parameters.Add("@HeadName", Trim(CStr(.Rows(i).Item("HeadName"))))
                                retParam = cmd.Parameters.Add("@HType", Trim(CStr(.Rows(i).Item("HType"))))
                                retParam = cmd.Parameters.Add("@HSect", Trim(CStr(.Rows(i).Item("HSect"))))
                                retParam = cmd.Parameters.Add("@Period", Trim(CStr(.Rows(i).Item("Period"))))
                                retParam = cmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))


                                ' TDSHeadsID is a plain input, so unlike the save methods above,
                                ' no key is read back.
                                retParam = cmd.Parameters.Add("@TDSHeadsID", Val(.Rows(i).Item("TDSHeadsID")))
                                retParam = cmd.Parameters.Add("@OpType", Trim(CStr(.Rows(i).Item("OpType"))))
                                cmd.ExecuteNonQuery()

                            Next

                        End With

                    End If

                Catch ex As NullReferenceException

                    Me.sqlTran.Rollback()
                    Return ex.Message

                End Try


            End If

            ' Commit is reached only when every row has executed without error.
            Me.sqlTran.Commit()

        Catch sqlEX As SqlException
            Me.sqlTran.Rollback()
            Return sqlEX.Message

        Finally

            cmd = Nothing
            ' Clearing the shared sqlTran field leaves no finished transaction behind for other
            ' methods.
            Me.sqlTran = Nothing
            retParam = Nothing
            Me.DisposeConnect()

        End Try


    End Function
#End Region
End Class
