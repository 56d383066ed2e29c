Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Fills a DataSet from KTrimGreyIssEdit for one issue number and returns it as XML through
    ''' GetXMLDoc. A SqlException is rethrown unchanged. The Finally block runs after the return
    ''' value is taken, so the connection is released on both the success and the error path.
    ''' </summary>
    <WebMethod(Description:="Trim Grey Issue Edit")> _
    Public Function TrimGreyIssEdit(ByVal lngIssNo As Long) As XmlDocument
        Dim sqlCm As New SqlCommand
        Dim Sqlprm As New SqlParameter
        Dim dstGreyIssueHdr As New DataSet()
        Try

            MakeConnect()

            With sqlCm
                .Connection = SqlCon
                .CommandText = "KTrimGreyIssEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val on a Long parses its text form and returns a Double, so the parameter type is
            ' inferred as a floating type. For example, 42 is sent as 42.0.
            Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(lngIssNo))

            SqlDataAdap = New SqlDataAdapter(sqlCm)
            SqlDataAdap.Fill(dstGreyIssueHdr)

            Dim XmlDoc As New XmlDocument()
            XmlDoc = GetXMLDoc(dstGreyIssueHdr)

            Return XmlDoc
        Catch SqlEx As SqlException
            Throw
        Finally
            Sqlprm = Nothing
            sqlCm = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs kTrimGreyIssueupdate on the shared SqlCon inside the shared sqlTran, so the caller must
    ''' have opened the connection and begun the transaction first. It does not commit, roll back or
    ''' close anything. A SqlException becomes its message; on success strMessage stays Nothing,
    ''' which VB compares as equal to "", so callers can test the result against an empty string.
    ''' </summary>
    Public Function TrimGreyIssueUpdate(ByVal lngPoNo As Long, ByVal Type As Int16, ByVal lngIssueNo As Long) As String
        Dim sqlCm As SqlCommand
        Dim Sqlprm As SqlParameter
        Dim strMessage As String

        Try

            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()

            With sqlCm
                .Connection = SqlCon
                .CommandText = "kTrimGreyIssueupdate"
                .CommandType = CommandType.StoredProcedure
                ' When a connection has a pending local transaction, SqlClient refuses to run a
                ' command on it unless the command is attached to that transaction.
                .Transaction = sqlTran
            End With
            Sqlprm = sqlCm.Parameters.Add("@PoNo", Val(lngPoNo))
            Sqlprm = sqlCm.Parameters.Add("@Type", Val(Type))
            Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(lngIssueNo))
            sqlCm.ExecuteNonQuery()

        Catch SqlEx As SqlException
            strMessage = SqlEx.Message
        Finally
            Sqlprm = Nothing
            sqlCm = Nothing
        End Try

        Return strMessage
    End Function

    ''' <summary>
    ''' Writes each row of the first table through MsaveVehmov in one transaction, so on a
    ''' SqlException the rows written so far are undone. Success assigns no return value, so the
    ''' caller gets Nothing, and any returned text is the database error message.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Save")> _
    Public Function VehMOvSave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlCm As New SqlCommand
        Dim prm As SqlParameter
        Dim lCount As Integer
        Dim dst As New DataSet
        ' RetDataSet runs before the Try, so a conversion failure leaves as a fault before any
        ' connection is opened.
        dst = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With sqlCm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "MsaveVehmov"
                .Transaction = sqlTran
            End With
            With dst.Tables(0)
                ' An empty table skips the loop, and the transaction then commits with nothing
                ' written.
                For lCount = 0 To .Rows.Count - 1
                    prm = New SqlParameter
                    ' Every value passes through Trim, so each parameter is sent as text,
                    ' including columns such as StartKM, EndKM, TotHrs and the date columns. Any
                    ' conversion is left to the procedure.
                    prm = sqlCm.Parameters.Add("@VehTranId", Trim(.Rows(lCount)("VehTranId")))
                    prm = sqlCm.Parameters.Add("@VehNo", Trim(.Rows(lCount)("VehNo")))
                    prm = sqlCm.Parameters.Add("@VOT", Trim(.Rows(lCount)("VOT")))
                    prm = sqlCm.Parameters.Add("@VIT", Trim(.Rows(lCount)("VIT")))
                    prm = sqlCm.Parameters.Add("@Driver", Trim(.Rows(lCount)("Driver")))
                    prm = sqlCm.Parameters.Add("@DriverID", Trim(.Rows(lCount)("DriverID")))
                    prm = sqlCm.Parameters.Add("@Prog", Trim(.Rows(lCount)("Prog")))
                    prm = sqlCm.Parameters.Add("@Traveller", Trim(.Rows(lCount)("Traveller")))
                    prm = sqlCm.Parameters.Add("@TravellerID", Trim(.Rows(lCount)("TravellerID")))
                    prm = sqlCm.Parameters.Add("@TranType", Trim(.Rows(lCount)("TranType")))
                    prm = sqlCm.Parameters.Add("@Type", Trim(.Rows(lCount)("Type")))
                    prm = sqlCm.Parameters.Add("@TotHrs", Trim(.Rows(lCount)("TotHrs")))
                    prm = sqlCm.Parameters.Add("@SecId", Trim(.Rows(lCount)("SecId")))
                    prm = sqlCm.Parameters.Add("@VehMDt", Trim(.Rows(lCount)("VehMDt")))
                    prm = sqlCm.Parameters.Add("@VEHINDT", Trim(.Rows(lCount)("VEHINDT")))
                    prm = sqlCm.Parameters.Add("@StartKM", Trim(.Rows(lCount)("StartKM")))
                    prm = sqlCm.Parameters.Add("@EndKM", Trim(.Rows(lCount)("EndKM")))
                    prm = sqlCm.Parameters.Add("@FuelRefil", Trim(.Rows(lCount)("FuelRefil")))
                    prm = sqlCm.Parameters.Add("@Mode", Trim(.Rows(lCount)("Mode")))
                    sqlCm.ExecuteNonQuery()
                    ' The same command is reused for every row, so its parameters must be cleared
                    ' here. Otherwise the next pass would add each name a second time and the call
                    ' would fail.
                    sqlCm.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch sqlex As SqlException
            ' The rollback also undoes rows written in earlier passes of the loop.
            sqlTran.Rollback()
            VehMOvSave = sqlex.Message
        Finally
            DisposeConnect()
            sqlCm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as VehMOvSave. It writes Date, Name and HolidayId of each
    ''' row through HPayHolidaysave, and success again yields Nothing.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Save")> _
    Public Function PayHolidaySave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlCm As New SqlCommand
        Dim prm As SqlParameter
        Dim lCount As Integer
        Dim dst As New DataSet
        dst = RetDataSet(XmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            With sqlCm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidaysave"
                .Transaction = sqlTran
            End With

            With dst.Tables(0)
                For lCount = 0 To .Rows.Count - 1
                    prm = New SqlParameter
                    ' @Date is sent as trimmed text, so its format is whatever the XML carried.
                    prm = sqlCm.Parameters.Add("@Date", Trim(.Rows(lCount)("Date")))
                    prm = sqlCm.Parameters.Add("@Name", Trim(.Rows(lCount)("Name")))
                    prm = sqlCm.Parameters.Add("@HolidayId", Trim(.Rows(lCount)("HolidayId")))
                    sqlCm.ExecuteNonQuery()
                    sqlCm.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()

        Catch SqlEX As SqlException
            sqlTran.Rollback()
            PayHolidaySave = SqlEX.Message
        Finally
            DisposeConnect()
            sqlCm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes one holiday per row of the table named Tbldel, all in one transaction. The table is
    ''' looked up by name. If the converted DataSet has no such table, the indexer returns Nothing
    ''' and the With block raises a NullReferenceException; that is not a SqlException, so it leaves
    ''' as a fault after Finally runs.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Delete")> _
    Public Function PayHolidayDelete(ByVal XmlDoc As XmlDocument) As String
        Dim objCommand As New SqlCommand
        Dim dsData As New DataSet("DSdel")
        dsData = RetDataSet(XmlDoc)
        Try
            Dim objPrm As SqlParameter
            Dim intCnt As Integer
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With objCommand
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidayDelete"
                .Transaction = sqlTran
            End With
            With dsData.Tables("Tbldel")
                For intCnt = 0 To .Rows.Count - 1
                    ' Val reads the leading number of HolidayId, so a non-numeric id becomes 0 and
                    ' the delete still runs with that value.
                    objPrm = objCommand.Parameters.Add("@HolidayId", Val(.Rows(intCnt)("HolidayId")))
                    objCommand.ExecuteNonQuery()
                    objCommand.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch sqlex As SqlException
            sqlTran.Rollback()
            PayHolidayDelete = sqlex.Message
        Finally
            DisposeConnect()
            objCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves one trim issue in one transaction: a header row from tblTrimIssueHdr and the detail
    ''' rows from tblTrimIssueDtl. For an existing issue it calls TrimIssueUpdate with Type 0 first.
    ''' It then saves the header, saves every detail line under the issue number, and calls
    ''' TrimIssueUpdate with Type 1 before committing. Success returns the issue number as text;
    ''' failure returns a message.
    ''' </summary>
    <WebMethod(Description:="Trim Regular Save")> _
    Public Function TrimRegSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCm As SqlCommand
        Dim Sqlprm As New SqlParameter
        Dim drIssueHdr As DataRow
        Dim dtIssueDtl As DataTable
        Dim lngIssueNo As Long
        Dim strErr As String
        Dim intCnt As Long
        Dim dsTrimIssue As New DataSet("tblTrimIssue")
        dsTrimIssue = RetDataSet(xmlDoc)
        ' MakeConnect and BeginTransaction run outside the Try. An error here leaves as a fault
        ' and skips the rollback and cleanup below.
        MakeConnect()

        sqlTran = SqlCon.BeginTransaction
        Try
            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()

            With sqlCm
                .Connection = SqlCon
                .CommandText = "rTrimIssueHdr"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Only the first header row is read. An empty header table throws
            ' IndexOutOfRangeException, which is not converted into a message.
            drIssueHdr = dsTrimIssue.Tables("tblTrimIssueHdr").Rows(0)
            Sqlprm = sqlCm.Parameters.Add("@IssuesNo", Val(drIssueHdr("IssueSNo")))
            Sqlprm = sqlCm.Parameters.Add("@Finyear", Val(drIssueHdr("Finyear")))
            Sqlprm = sqlCm.Parameters.Add("@UnitId", Val(drIssueHdr("UnitId")))
            Sqlprm = sqlCm.Parameters.Add("@CompanyId", Val(drIssueHdr("CompanyId")))
            Sqlprm = sqlCm.Parameters.Add("@Purpose", Trim(drIssueHdr("Purpose")))
            Sqlprm = sqlCm.Parameters.Add("@IssueDt", drIssueHdr("IssueDt"))
            Sqlprm = sqlCm.Parameters.Add("@Type", Trim(drIssueHdr("Type")))
            Sqlprm = sqlCm.Parameters.Add("@WoNo", Val(drIssueHdr("WoNo")))
            Sqlprm = sqlCm.Parameters.Add("@RefNo", Val(drIssueHdr("RefNo")))
            Sqlprm = sqlCm.Parameters.Add("@RefType", Trim(drIssueHdr("RefType")))
            Sqlprm = sqlCm.Parameters.Add("@OpType", Trim(drIssueHdr("OpType")))
            Sqlprm = sqlCm.Parameters.Add("@CurrUnit", Val(drIssueHdr("CurrUnit")))
            Sqlprm = sqlCm.Parameters.Add("@ctype", Trim(drIssueHdr("cType")))
            ' @IssueNo is added last, so Sqlprm still refers to it. It is then made an InputOutput
            ' Int so the procedure can pass back the issue number it assigned.
            Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(drIssueHdr("IssueNo")))
            Sqlprm.Direction = ParameterDirection.InputOutput
            Sqlprm.SqlDbType = SqlDbType.Int
            ' For any OpType other than "New", the Type 0 update runs before the header is saved,
            ' inside the same transaction. If it returns a message, everything is rolled back and
            ' that message is returned; Finally still releases the connection.
            If Trim(drIssueHdr("OpType")) <> "New" Then
                lngIssueNo = Val(drIssueHdr("IssueNo"))
                strErr = TrimIssueUpdate(Val(lngIssueNo), 0)
                If strErr <> "" Then
                    sqlTran.Rollback()
                    Return strErr
                End If
            End If
            sqlCm.ExecuteNonQuery()
            If Trim(drIssueHdr("OpType")) = "New" Then
                ' For a new issue, the number is read back from the output parameter. For an edit
                ' it stays the IssueNo taken from the header row. With OpType "New" and IssueNo 0,
                ' the value 0 is sent and the procedure's value is read back.
                lngIssueNo = Sqlprm.Value
            End If
            drIssueHdr = Nothing

            dtIssueDtl = dsTrimIssue.Tables("tblTrimIssueDtl")
            ' A fresh command is used for the detail lines, so the header parameters do not carry
            ' over.
            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter

            With sqlCm
                .Connection = SqlCon
                .CommandText = "rTrimIssueDtlSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            For intCnt = 0 To dtIssueDtl.Rows.Count - 1
                ' Each detail line is written under lngIssueNo, the number settled above, and not
                ' under any IssueNo column of the detail row.
                Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(lngIssueNo))
                Sqlprm = sqlCm.Parameters.Add("@SlNo", Val(dtIssueDtl.Rows(intCnt)("SlNo")))
                Sqlprm = sqlCm.Parameters.Add("@TrimId", Val(dtIssueDtl.Rows(intCnt)("TrimId")))
                Sqlprm = sqlCm.Parameters.Add("@Unit", Trim(dtIssueDtl.Rows(intCnt)("Unit")))
                Sqlprm = sqlCm.Parameters.Add("@nQty", Val(dtIssueDtl.Rows(intCnt)("nQty")))
                Sqlprm = sqlCm.Parameters.Add("@IssQtyA", Val(dtIssueDtl.Rows(intCnt)("IssQtyA")))
                Sqlprm = sqlCm.Parameters.Add("@IssQtyB", Val(dtIssueDtl.Rows(intCnt)("IssQtyB")))
                Sqlprm = sqlCm.Parameters.Add("@ActConvQty", Val(dtIssueDtl.Rows(intCnt)("ActConvQty")))
                ' The column is read under the name ActqtyA. DataTable column lookup falls back to
                ' a case-insensitive match, so a column named ActQtyA is still found.
                Sqlprm = sqlCm.Parameters.Add("@ActQtyA", Val(dtIssueDtl.Rows(intCnt)("ActqtyA")))
                Sqlprm = sqlCm.Parameters.Add("@actQtyB", Val(dtIssueDtl.Rows(intCnt)("ActQtyB")))
                Sqlprm = sqlCm.Parameters.Add("@SpNo", Val(dtIssueDtl.Rows(intCnt)("SpNo")))
                Sqlprm = sqlCm.Parameters.Add("@FstConvQty", Val(dtIssueDtl.Rows(intCnt)("FstConvQty")))
                Sqlprm = sqlCm.Parameters.Add("@FstUnit", Trim(dtIssueDtl.Rows(intCnt)("FstUnit")))
                Sqlprm = sqlCm.Parameters.Add("@FstActQty", Val(dtIssueDtl.Rows(intCnt)("FstActQty")))
                Sqlprm = sqlCm.Parameters.Add("@SndConvQty", Val(dtIssueDtl.Rows(intCnt)("SndConvQty")))
                Sqlprm = sqlCm.Parameters.Add("@SndUnit", Trim(dtIssueDtl.Rows(intCnt)("SndUnit")))
                Sqlprm = sqlCm.Parameters.Add("@SndActQty", Val(dtIssueDtl.Rows(intCnt)("SndActQty")))
                sqlCm.ExecuteNonQuery()
                sqlCm.Parameters.Clear()
            Next
            dtIssueDtl = Nothing

            ' The Type 1 update runs after all detail lines are saved, for new and edited issues
            ' alike. If it fails, the header and the details are undone together.
            strErr = TrimIssueUpdate(Val(lngIssueNo), 1)
            If strErr <> "" Then
                sqlTran.Rollback()
                Return strErr
            End If
            ' Assigning the Long to the String return value converts it to text, so 1025 becomes
            ' "1025".
            TrimRegSave = lngIssueNo
            sqlTran.Commit()
        Catch sqlex As SqlException
            sqlTran.Rollback()
            TrimRegSave = sqlex.Message
        Finally
            Sqlprm = Nothing
            sqlCm = Nothing

            ' The shared transaction field is cleared so that later calls on this instance do not
            ' see a finished transaction.
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Helper for TrimRegSave and TrimRegIssueDelete. It runs rTrimRegIssueUpdate with an issue
    ''' number and a Type flag on the caller's open connection and transaction. It returns a
    ''' SqlException message, or Nothing on success, and never commits, rolls back or closes.
    ''' </summary>
    Public Function TrimIssueUpdate(ByVal lngIssueNo As Long, ByVal Type As Int16) As String
        Dim sqlCm As SqlCommand
        Dim Sqlprm As SqlParameter
        Dim strMessage As String

        Try

            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()

            With sqlCm
                .Connection = SqlCon
                .CommandText = "rTrimRegIssueUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(lngIssueNo))
            Sqlprm = sqlCm.Parameters.Add("@Type", Val(Type))
            sqlCm.ExecuteNonQuery()

        Catch SqlEx As SqlException
            strMessage = SqlEx.Message
        Finally
            Sqlprm = Nothing
            sqlCm = Nothing
        End Try

        Return strMessage
    End Function

    ''' <summary>
    ''' Deletes one trim issue in one transaction: TrimIssueUpdate with Type 0 runs first, then
    ''' rTrimIssueDelete. Success returns Nothing. If either step fails, the work is rolled back and
    ''' the error message is returned.
    ''' </summary>
    <WebMethod(Description:="Trim Regular Issue Delete")> _
    Public Function TrimRegIssueDelete(ByVal lngIssNo As Long) As String
        Dim sqlCm As SqlCommand
        Dim Sqlprm As New SqlParameter
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            ' The Type 0 update runs before the delete, in the same transaction. A failure in
            ' either step therefore leaves both undone.
            Dim strErr As String = TrimIssueUpdate(lngIssNo, 0)
            If strErr <> "" Then
                sqlTran.Rollback()
                Return strErr
            End If

            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()

            With sqlCm
                .Connection = SqlCon
                .CommandText = "rTrimIssueDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Sqlprm = sqlCm.Parameters.Add("@IssueNo", Val(lngIssNo))
            sqlCm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlex As SqlException
            sqlTran.Rollback()
            TrimRegIssueDelete = sqlex.Message
        Finally
            Sqlprm = Nothing
            sqlCm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Fills the shared DS from rTrimIssueRetNew for one work order number and returns it as XML.
    ''' No transaction is used. Any exception releases the connection and is rethrown.
    ''' </summary>
    <WebMethod(Description:="Trim Regular Issue Retrieve New")> _
    Public Function TrimRegIssueRetNew(ByVal lngWONO As Long) As XmlDocument
        Dim sqlCm As SqlCommand
        Dim Sqlprm As New SqlParameter
        ' DS and SqlDataAdap are instance fields shared with other methods of this class, so each
        ' call replaces them.
        DS = New DataSet
        MakeConnect()
        Try

            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()
            With sqlCm
                .Connection = SqlCon
                .CommandText = "rTrimIssueRetNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Sqlprm = sqlCm.Parameters.Add("@WoNo", Val(lngWONO))

            SqlDataAdap = New SqlDataAdapter(sqlCm)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As XmlDocument
            ' The connection is released before GetXMLDoc runs, because Fill has already copied
            ' every row into DS.
            DisposeConnect()
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc

        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as TrimRegIssueRetNew, reading rWorkOrderHdrRet by work order number and
    ''' rethrowing any exception after releasing the connection.
    ''' </summary>
    <WebMethod(Description:="Work Order Header Retrieve")> _
    Public Function WorkOrderHdrRet(ByVal lngWONO As Long) As XmlDocument
        Dim sqlCm As SqlCommand
        Dim Sqlprm As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            sqlCm = New SqlCommand()
            Sqlprm = New SqlParameter()
            With sqlCm
                .Connection = SqlCon
                .CommandText = "rWorkOrderHdrRet"
                .CommandType = CommandType.StoredProcedure
            End With
            Sqlprm = sqlCm.Parameters.Add("@WoNo", Val(lngWONO))

            SqlDataAdap = New SqlDataAdapter(sqlCm)
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As XmlDocument
            DisposeConnect()
            xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc

        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function

End Class
