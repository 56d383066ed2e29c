Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Bill Service"

    ''' <summary>
    ''' Saves a process bill header and its detail lines in one transaction. It returns the bill
    ''' number as text, or the SQL error message after a rollback. The header comes from the first
    ''' row of tblBillHdr; each row of tblBillDtl is then posted under the number the header step
    ''' settled on.
    ''' </summary>
    <WebMethod(Description:="Process BILL Save")> _
    Public Function kProcBILLSave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim cmd As SqlCommand
        Dim myParam As New SqlParameter

        ' The named DataSet created here is replaced by RetDataSet's result below, so the name
        ' tblBill is not kept.
        Dim DSMain As New DataSet("tblBill")
        Dim DSDTL As DataTable
        Dim DTHDR As DataTable
        Dim I As Integer
        Dim dr As DataRow
        ' Integer despite its name. It stays 0 when the parsed dataset has no tables, in which
        ' case the method commits nothing and returns "0".
        Dim strBillNo As Integer
        Dim PutParamBillNo As SqlParameter

        DSMain = RetDataSet(xmlDoc)

        Call MakeConnect()

        Dim No As String

        ' sqlTran is a shared class field. Every command below joins it, so the header and all
        ' detail lines commit or roll back together.
        sqlTran = sqlCon.BeginTransaction

        Try

            If DSMain.Tables.Count <> 0 Then

                cmd = New SqlCommand
                myParam = New SqlParameter

                With cmd
                    .Connection = sqlCon
                    .CommandText = "kProcBillHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With

                DTHDR = DSMain.Tables("tblBillHdr")

                dr = DTHDR.Rows(0)

                ' The bill number goes in as the row's value and comes back as an Int set by the
                ' procedure. Val turns blank or non-numeric text into 0; for example, "" gives 0
                ' and "17x" gives 17.
                PutParamBillNo = cmd.Parameters.Add("@BillNo", Val(dr("BillNo")))
                PutParamBillNo.Direction = ParameterDirection.InputOutput
                PutParamBillNo.SqlDbType = SqlDbType.Int

                myParam = cmd.Parameters.Add("@sBillNo", Val(dr("SBillNo")))

                myParam = cmd.Parameters.Add("@Finyear", Val(dr("Finyear")))
                myParam = cmd.Parameters.Add("@BillDt", Trim(dr("billDt")))
                myParam = cmd.Parameters.Add("@PINO", Trim(dr("PINO")))
                myParam = cmd.Parameters.Add("@PIDT", Trim(dr("PIDt")))

                myParam = cmd.Parameters.Add("@PIAmt", Val(dr("PIAmt")))
                myParam = cmd.Parameters.Add("@PaymentTerms", Trim(dr("PaymentTerms")))
                myParam = cmd.Parameters.Add("@BillAmt", Val(dr("BillAmt")))
                myParam = cmd.Parameters.Add("@AmtDiff", Val(dr("AmtDiff")))
                myParam = cmd.Parameters.Add("@EnteredBY", Val(dr("EnteredBy")))
                myParam = cmd.Parameters.Add("@PassedBy", Trim(dr("PassedBy")))
                myParam = cmd.Parameters.Add("@CheckedBy", Trim(dr("CheckedBY")))
                myParam = cmd.Parameters.Add("@Remarks", Trim(dr("Remarks")))
                myParam = cmd.Parameters.Add("@VendorID", Val(dr("VendorID")))
                myParam = cmd.Parameters.Add("@companyID", Val(dr("CompanyID")))
                myParam = cmd.Parameters.Add("@Type", Trim(dr("Type")))
                myParam = cmd.Parameters.Add("@ProcessId", Val(dr("ProcessID")))
                myParam = cmd.Parameters.Add("@OpType", Trim(dr("OpType")))

                ' For any operation other than New, the caller's bill number is kept as the
                ' result. For New, the number is read from the output parameter, which only holds
                ' it after ExecuteNonQuery, so the read must stay after the call.
                If Trim(dr("OpType")) <> "New" Then
                    strBillNo = Val(dr("BillNo"))
                End If

                cmd.ExecuteNonQuery()

                If Trim(dr("OpType")) = "New" Then
                    strBillNo = PutParamBillNo.Value
                End If

                dr = Nothing

                ' This inner Try swallows NullReferenceException. When the XML has no tblBillDtl
                ' table, Tables(...) yields Nothing, detail posting is skipped, and the header
                ' still commits.
                Try
                    If DSMain.Tables("tblBillDtl").Rows.Count <> 0 Then
                        DSDTL = DSMain.Tables("tblBillDtl")

                        For I = 0 To DSDTL.Rows.Count - 1

                            ' A fresh command is built for each line, so parameters never
                            ' accumulate across rows and no Clear call is needed.
                            cmd = New SqlCommand

                            myParam = New SqlParameter

                            With cmd
                                .Connection = sqlCon
                                .CommandText = "kProcBillDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With

                            ' Every detail line carries the header's bill number. On New, a client
                            ' value such as 0 is replaced here by the number the header procedure
                            ' generated.
                            myParam = cmd.Parameters.Add("@BillNo", Val(strBillNo))
                            myParam = cmd.Parameters.Add("@SLNO", Trim(DSDTL.Rows(I).Item("SLNO")))

                            myParam = cmd.Parameters.Add("@DcinNO", Trim(DSDTL.Rows(I).Item("DcinNO")))
                            myParam = cmd.Parameters.Add("@DcinSLNO", Val(DSDTL.Rows(I).Item("DcinSLNO")))
                            myParam = cmd.Parameters.Add("@ItemID", Val(DSDTL.Rows(I).Item("ItemID")))
                            myParam = cmd.Parameters.Add("@BillQty", Val(DSDTL.Rows(I).Item("Billqty")))
                            myParam = cmd.Parameters.Add("@Rate", Val(DSDTL.Rows(I).Item("Rate")))
                            myParam = cmd.Parameters.Add("@Amount", Val(DSDTL.Rows(I).Item("Amount")))
                            myParam = cmd.Parameters.Add("@spNo", Val(DSDTL.Rows(I).Item("SpNo")))
                            myParam = cmd.Parameters.Add("@Remarks", Trim(DSDTL.Rows(I).Item("Remarks")))
                            myParam = cmd.Parameters.Add("@OpType", Trim(DSDTL.Rows(I).Item("OpType")))

                            cmd.ExecuteNonQuery()
                        Next
                        DSDTL = Nothing

                    End If

                Catch ex As NullReferenceException

                End Try
            End If

            ' On success the result is just the number, for example "245". A SqlException returns
            ' its message text instead, so callers can tell the two apart only by content.
            No = CStr(strBillNo)

            sqlTran.Commit()

            Return No

        Catch ex As SqlException

            ' Rolls back the header and any detail lines already posted. Only SqlException is
            ' caught here; other exceptions propagate after Finally runs.
            sqlTran.Rollback()
            Return ex.Message

        Finally
            cmd = Nothing
            ' Clears the shared transaction field, so a later method on this class does not attach
            ' commands to a finished transaction.
            sqlTran = Nothing
            myParam = Nothing
            Call DisposeConnect()

        End Try

    End Function

    ''' <summary>
    ''' Garment version of the bill save, with the same flow but different procedures. Here both
    ''' BillNo and sBillNo round-trip as InputOutput Int parameters, and the result joins the two
    ''' numbers.
    ''' </summary>
    <WebMethod(Description:="Garment BILL Save")> _
      Public Function VGarmentBILLSave(ByVal xmlDoc As System.Xml.XmlDocument) As String

        Dim cmd As SqlCommand
        Dim myParam As New SqlParameter

        Dim DSMain As New DataSet
        Dim DSDTL As DataTable
        Dim DTHDR As DataTable
        Dim I As Integer
        Dim dr As DataRow
        ' Both stay 0 unless set below, so an empty dataset yields "0~0".
        Dim strBillNo, strSBillNo As Integer
        Dim PutParamBillNo, PutParamSBillNo As SqlParameter
        Dim No As String

        DSMain = RetDataSet(xmlDoc)

        Call MakeConnect()

        sqlTran = sqlCon.BeginTransaction

        Try

            If DSMain.Tables.Count <> 0 Then

                cmd = New SqlCommand
                myParam = New SqlParameter

                With cmd
                    .Connection = sqlCon
                    .CommandText = "VGarmentBillPassHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With

                DTHDR = DSMain.Tables("tblBillHdr")
                dr = DTHDR.Rows(0)

                PutParamBillNo = cmd.Parameters.Add("@BillNo", Val(dr("BillNo")))
                PutParamBillNo.Direction = ParameterDirection.InputOutput
                PutParamBillNo.SqlDbType = SqlDbType.Int
                ' Unlike the process save, sBillNo is also read back. For New, the procedure can
                ' assign both numbers.
                PutParamSBillNo = cmd.Parameters.Add("@sBillNo", Val(dr("SBillNo")))
                PutParamSBillNo.Direction = ParameterDirection.InputOutput
                PutParamSBillNo.SqlDbType = SqlDbType.Int

                myParam = cmd.Parameters.Add("@BillDt", Trim(dr("billDt")))
                myParam = cmd.Parameters.Add("@PINO", Trim(dr("PINO")))
                myParam = cmd.Parameters.Add("@PIDT", Trim(dr("PIDt")))

                myParam = cmd.Parameters.Add("@PIAmt", Val(dr("PIAmt")))
                myParam = cmd.Parameters.Add("@PaymentTerms", Trim(dr("PaymentTerms")))
                myParam = cmd.Parameters.Add("@BillAmt", Val(dr("BillAmt")))
                myParam = cmd.Parameters.Add("@AmtDiff", Val(dr("AmtDiff")))
                myParam = cmd.Parameters.Add("@EnteredBY", Val(dr("EnteredBy")))
                myParam = cmd.Parameters.Add("@PassedBy", Trim(dr("PassedBy")))
                myParam = cmd.Parameters.Add("@CheckedBy", Trim(dr("CheckedBY")))
                myParam = cmd.Parameters.Add("@Remarks", Trim(dr("Remarks")))
                myParam = cmd.Parameters.Add("@VendorID", Val(dr("VendorID")))
                myParam = cmd.Parameters.Add("@companyID", Val(dr("CompanyID")))
                myParam = cmd.Parameters.Add("@Type", Trim(dr("Type")))
                myParam = cmd.Parameters.Add("@ProcessId", Val(dr("ProcessID")))
                myParam = cmd.Parameters.Add("@Finyear", Val(dr("Finyear")))
                myParam = cmd.Parameters.Add("@OpType", Trim(dr("OpType")))
                ' For an edit, both numbers come from the header row; for New, both are read from
                ' the parameters after execution.
                If Trim(dr("OpType")) <> "New" Then
                    strBillNo = Val(dr("BillNo"))
                    strSBillNo = Val(dr("SBillNo"))
                End If

                cmd.ExecuteNonQuery()

                If Trim(dr("OpType")) = "New" Then
                    strBillNo = PutParamBillNo.Value
                    strSBillNo = PutParamSBillNo.Value
                End If

                dr = Nothing

                'Added For Garments BillPass

                Try
                    ' As in the process save, a missing tblBillDtl raises NullReferenceException,
                    ' which the Catch below absorbs, so only the header is saved.
                    If DSMain.Tables("tblBillDtl").Rows.Count <> 0 Then
                        DSDTL = DSMain.Tables("tblBillDtl")

                        For I = 0 To DSDTL.Rows.Count - 1

                            cmd = New SqlCommand

                            myParam = New SqlParameter

                            With cmd
                                .Connection = sqlCon
                                .CommandText = "VGarmentBillPassDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With

                            ' Detail lines receive only BillNo; the secondary number is not passed
                            ' to the detail procedure.
                            myParam = cmd.Parameters.Add("@BillNo", Val(strBillNo))
                            myParam = cmd.Parameters.Add("@SLNO", Trim(DSDTL.Rows(I).Item("SLNO")))
                            myParam = cmd.Parameters.Add("@DcInNo", Trim(DSDTL.Rows(I).Item("DcInNo")))
                            myParam = cmd.Parameters.Add("@DcinSlNo", Val(DSDTL.Rows(I).Item("DcinSlNo")))
                            myParam = cmd.Parameters.Add("@PoNo", Val(DSDTL.Rows(I).Item("PoNo")))
                            myParam = cmd.Parameters.Add("@PoSlNo", Val(DSDTL.Rows(I).Item("PoSlNo")))
                            myParam = cmd.Parameters.Add("@Rate", Val(DSDTL.Rows(I).Item("Rate")))
                            myParam = cmd.Parameters.Add("@Amount", Val(DSDTL.Rows(I).Item("Amount")))
                            myParam = cmd.Parameters.Add("@BillQty", Val(DSDTL.Rows(I).Item("BillQty")))
                            myParam = cmd.Parameters.Add("@Remarks", Trim(DSDTL.Rows(I).Item("Remarks")))
                            myParam = cmd.Parameters.Add("@OpType", Trim(DSDTL.Rows(I).Item("OpType")))

                            cmd.ExecuteNonQuery()
                        Next
                        DSDTL = Nothing

                    End If

                Catch ex As NullReferenceException

                End Try
            End If

            ' For example, BillNo 310 and SBillNo 12 give "310~12". Callers split on the tilde.
            No = strBillNo.ToString + "~" + strSBillNo.ToString

            sqlTran.Commit()
            Return No

        Catch ex As SqlException

            sqlTran.Rollback()
            ' The message text replaces the "BillNo~SBillNo" result, so a caller that splits on
            ' the tilde gets a single part.
            Return ex.Message

        Finally
            cmd = Nothing
            sqlTran = Nothing
            myParam = Nothing
            Call DisposeConnect()

        End Try

    End Function

    ''' <summary>
    ''' Loads one process bill for editing through kProcBillPassEdit, filtered by bill number and
    ''' type. Every result set is returned as XML through GetXMLDoc.
    ''' </summary>
    <WebMethod(Description:="Process Bill Pass  Edit Retrieve")> _
    Public Function ProcBillPassEdit(ByVal lngBillNo As Long, ByVal strType As String) As System.Xml.XmlDocument

        Dim sqlCmd As SqlCommand
        Dim sqlparam As New SqlParameter

        Call MakeConnect()
        ' DS and SqlDataAdap are shared class fields, overwritten on each call.
        DS = New DataSet

        Try

            sqlCmd = New SqlCommand
            sqlparam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = sqlCon
                .CommandText = "kProcBillPassEdit"
                .CommandType = CommandType.StoredProcedure
                ' The command joins a transaction only if the shared sqlTran holds one at this
                ' point. The save methods in this class reset it to Nothing when they finish.
                .Transaction = sqlTran
            End With

            sqlparam = sqlCmd.Parameters.Add("@BillNO", Val(lngBillNo))
            sqlparam = sqlCmd.Parameters.Add("@Type", Trim(strType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            ' Fill adds one table for each result set the procedure returns, and GetXMLDoc
            ' receives all of them.
            SqlDataAdap.Fill(DS)

            Dim xmlDOC As Xml.XmlDocument = New Xml.XmlDocument
            xmlDOC = GetXMLDoc(DS)

            Return xmlDOC

        Catch ex As Exception
            ' Any error is rethrown unchanged to the service caller, while Finally still releases
            ' the connection.
            Throw
        Finally
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Garment counterpart of the edit retrieve. It uses VGarmentBillPassEdit and filters by bill
    ''' number only, with no type argument.
    ''' </summary>
    <WebMethod(Description:="Garment Bill Pass  Edit Retrieve")> _
    Public Function GarmentBillPassEdit(ByVal lngBillNo As Long) As System.Xml.XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlparam As New SqlParameter

        Call MakeConnect()
        DS = New DataSet

        Try

            sqlCmd = New SqlCommand
            sqlparam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = sqlCon
                .CommandText = "VGarmentBillPassEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Long into a Double, so the parameter type is inferred from that value
            ' rather than set explicitly.
            sqlparam = sqlCmd.Parameters.Add("@BillNO", Val(lngBillNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            Dim xmlDOC As Xml.XmlDocument = New Xml.XmlDocument
            xmlDOC = GetXMLDoc(DS)

            Return xmlDOC

        Catch ex As Exception
            Throw
        Finally
            ' Runs on both success and rethrow, so the connection opened by MakeConnect is always
            ' released.
            Call DisposeConnect()
        End Try
    End Function

#End Region

End Class
