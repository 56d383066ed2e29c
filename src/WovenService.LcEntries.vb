Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Services
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves an LC entry: the header goes through LCEntrytHeaderSave, then, unless OpType is
    ''' 'Delete', each row of tblLCDtl gets one LCEntryDetailSave call, all in one transaction. The
    ''' result is returned as a string: the LC id on success, '1' when the header step yields id 0,
    ''' '0' when the input holds no tables, or the exception message on any failure.
    ''' </summary>
    <WebMethod(Description:="LCEntry Save")> _
    Public Function LCEntrySave(ByVal xmlDoc As XmlDocument) As String
        Dim lngLcEntryNo As Integer
        Dim trans As SqlTransaction
        Dim sqlComm As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Slno As Integer
        Dim ds1 As DataSet
        Dim str As String
        Dim lngSL As Long
        Dim i As Integer
        Dim topspacing As New SqlParameter
        ds1 = New DataSet
        ' cnvtToDs builds the DataSet from the posted XML. When any table is present, tblLCHdr
        ' must hold at least one row, because row 0 is read without a check.
        ds1 = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            trans = SqlCon.BeginTransaction()

            ' With no tables the whole block is skipped, yet the empty transaction is still
            ' committed and the result is '0', the default value of lngLcEntryNo.
            If ds1.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                sqlPara = New SqlParameter

                With sqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "LCEntrytHeaderSave"
                    .Transaction = trans
                End With

                Dim dRow As DataRow
                dRow = ds1.Tables("tblLCHdr").Rows(0)

                sqlPara = sqlComm.Parameters.Add("@CompanyId", Val(dRow.Item("CompanyId")))
                sqlPara = sqlComm.Parameters.Add("@LCEntryDate", Trim(dRow.Item("LCEntryDate")))
                sqlPara = sqlComm.Parameters.Add("@LCType", Trim(dRow.Item("LCType")))
                sqlPara = sqlComm.Parameters.Add("@Currency", Trim(dRow.Item("Currency")))
                sqlPara = sqlComm.Parameters.Add("@LCOrderValue", CType(Val(dRow.Item("LCOrderValue")), Double))

                sqlPara = sqlComm.Parameters.Add("@ShipDate", Trim(dRow.Item("ShipDate")))
                sqlPara = sqlComm.Parameters.Add("@CreatedBy", Trim(dRow.Item("CreatedBy")))
                sqlPara = sqlComm.Parameters.Add("@CreatedDate", Trim(dRow.Item("CreatedDate")))
                sqlPara = sqlComm.Parameters.Add("@ModifiedBy ", Trim(dRow.Item("ModifiedBy")))
                sqlPara = sqlComm.Parameters.Add("@ModifiedDate", Trim(dRow.Item("ModifiedDate")))
                sqlPara = sqlComm.Parameters.Add("@LCTransferId", Val(dRow.Item("LCTransferId")))
                sqlPara = sqlComm.Parameters.Add("@LCMasterId", Val(dRow.Item("LCMasterId")))
                sqlPara = sqlComm.Parameters.Add("@LcFactoryBankId", Val(dRow.Item("LcFactoryBankId")))
                sqlPara = sqlComm.Parameters.Add("@LcGoodsDesc", Trim(dRow.Item("LcGoodsDesc")))
                sqlPara = sqlComm.Parameters.Add("@LcAttnPerson", Trim(dRow.Item("LcAttnPerson")))
                sqlPara = sqlComm.Parameters.Add("@LcPayment", Trim(dRow.Item("LcPayment")))
                sqlPara = sqlComm.Parameters.Add("@LcPresentationPeriod", Trim(dRow.Item("LcPresentationPeriod")))
                sqlPara = sqlComm.Parameters.Add("@ILCNo", Trim(dRow.Item("ILCNo")))
                sqlPara = sqlComm.Parameters.Add("@ILCDate", Trim(dRow.Item("ILCDate")))
                sqlPara = sqlComm.Parameters.Add("@Amend_Remarks", Trim(dRow.Item("Amend_Remarks")))
                sqlPara = sqlComm.Parameters.Add("@Amend_Date", Trim(dRow.Item("Amend_Date")))
                sqlPara = sqlComm.Parameters.Add("@OpType", Trim(dRow.Item("OpType")))
                ' @LCID is added last so that sqlPara still refers to it after execution.
                ' LCEntrytHeaderSave receives the existing id and may write one back, which is
                ' read below as the new id.
                sqlPara = sqlComm.Parameters.Add("@LCID", Val(dRow.Item("LCID")))
                sqlPara.Direction = ParameterDirection.InputOutput
                sqlPara.SqlDbType = SqlDbType.Int
                sqlComm.ExecuteNonQuery()

                ' For OpType 'New' the id written back by the procedure is used; for any other
                ' OpType the LCID sent in the header is kept.
                If Trim(dRow.Item("Optype")) = "New" Then
                    lngLcEntryNo = sqlPara.Value
                Else
                    lngLcEntryNo = Val(dRow.Item("LCID"))
                End If
                dRow = Nothing
                ' An id of 0 stops the save: the header call is rolled back and '1' is returned.
                ' Exit Function still passes through Finally, which disposes the connection.
                ' Example: a 'New' entry for which the procedure writes back 0 returns '1' with
                ' nothing saved.
                If Val(lngLcEntryNo) = 0 Then
                    trans.Rollback()
                    lngLcEntryNo = 1
                    LCEntrySave = lngLcEntryNo
                    Exit Function
                End If
                Try
                    ' Detail rows are written only when OpType is not 'Delete', so a header sent
                    ' with OpType 'Delete' commits only the header call.
                    If ds1.Tables("tblLCHdr").Rows(0)("Optype") <> "Delete" Then
                        ' If the XML had no tblLCDtl table, Tables returns Nothing and reading
                        ' Rows raises a NullReferenceException. The empty Catch below swallows it,
                        ' so the header is still committed without details.
                        If ds1.Tables("tblLCDtl").Rows.Count <> 0 Then
                            Dim rx As DataTable = ds1.Tables("tblLCDtl")
                            For i = 0 To rx.Rows.Count - 1


                                ' A fresh command is built for each row, so no parameter clearing
                                ' is needed between rows. Each row is tied to the header through
                                ' lngLcEntryNo, not through a column of its own.
                                sqlComm = New SqlCommand
                                sqlPara = New SqlParameter

                                With sqlComm
                                    .Connection = SqlCon
                                    .CommandText = "LCEntryDetailSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = trans
                                End With
                                sqlPara = sqlComm.Parameters.Add("@LCID", Val(lngLcEntryNo))
                                sqlPara = sqlComm.Parameters.Add("@LCRequestDetailID", Val(rx.Rows(i).Item("LCRequestDetailID")))
                                sqlPara = sqlComm.Parameters.Add("@EntryDate", CType(Trim(rx.Rows(i).Item("EntryDate")), String))
                                sqlPara = sqlComm.Parameters.Add("@LCDetailID", Val(rx.Rows(i).Item("LCDetailID")))
                                sqlPara = sqlComm.Parameters.Add("@Slno", Val(rx.Rows(i).Item("Slno")))
                                sqlPara = sqlComm.Parameters.Add("@LcRequestId", Val(rx.Rows(i).Item("LcRequestId")))
                                sqlPara = sqlComm.Parameters.Add("@LcFactoryFOB", CType(Val(rx.Rows(i).Item("LcFactoryFOB")), Double))
                                sqlPara = sqlComm.Parameters.Add("@LcFactoryAmount", CType(Val(rx.Rows(i).Item("LcFactoryAmount")), Double))

                                sqlComm.ExecuteNonQuery()
                            Next
                            rx = Nothing
                        End If
                    End If
                Catch ex As System.NullReferenceException
                End Try
            End If
            ' Commit is reached only when the header and every detail call succeeded, apart from
            ' the NullReferenceException swallowed above.
            trans.Commit()

            LCEntrySave = lngLcEntryNo

        Catch ex As Exception
            ' trans stays Nothing if MakeConnect or BeginTransaction failed, hence the check
            ' before rolling back. The message is returned as-is, so the caller gets error text in
            ' place of an id.
            If trans IsNot Nothing Then trans.Rollback()
            LCEntrySave = ex.Message
        Finally
            DisposeConnect()
            trans = Nothing
            sqlComm = Nothing
            sqlPara = Nothing
            ds1 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches one LC entry by id through LCEnteryRetrive and returns the filled DataSet itself
    ''' rather than XML. DS is the shared field, so cwmDs refers to the same object.
    ''' </summary>
    <WebMethod(Description:=" LCRetrive Details To Get")> _
      Function LCEntryRetrive(ByVal lngLcEntryNo As Long) As DataSet
        Dim mSqlCmd As SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet()
        Dim cwmDs As DataSet
        MakeConnect()
        Try

            mSqlCmd = New SqlClient.SqlCommand
            sqlPara = New SqlParameter

            With mSqlCmd
                .Connection = SqlCon
                .CommandText = "LCEnteryRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlPara = mSqlCmd.Parameters.Add("@LCID", CType(Val(lngLcEntryNo), Long))
            SqlDataAdap = New SqlClient.SqlDataAdapter(mSqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is disposed here and in the Catch rather than in a Finally, so both
            ' exits must keep their own call.
            DisposeConnect()
            cwmDs = DS
            Return cwmDs
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves LC amendment rows: each row of tblLCAmendDtl becomes one LCAmendmentSave call carrying
    ''' its own LCID, all in one transaction. There is no header step, and lngLCAmendNo is never
    ''' assigned, so a successful save returns '0'; a failure returns the exception message.
    ''' </summary>
    <WebMethod(Description:="LCAmendment Save")> _
     Public Function LCAmendmentSave(ByVal xmlDoc As XmlDocument) As String
        Dim lngLCAmendNo As Integer
        Dim trans As SqlTransaction
        Dim sqlComm As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Slno As Integer
        Dim ds1 As DataSet
        Dim str As String
        Dim lngSL As Long
        Dim i As Integer
        Dim topspacing As New SqlParameter
        ds1 = New DataSet
        ds1 = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            trans = SqlCon.BeginTransaction()
            Try
                ' A missing tblLCAmendDtl raises a NullReferenceException on Rows, which the empty
                ' Catch swallows, so the transaction commits with nothing written and '0' is
                ' returned.
                If ds1.Tables("tblLCAmendDtl").Rows.Count <> 0 Then
                    Dim ra As DataTable = ds1.Tables("tblLCAmendDtl")
                    For i = 0 To ra.Rows.Count - 1
                        sqlComm = New SqlCommand
                        sqlPara = New SqlParameter

                        With sqlComm
                            .Connection = SqlCon
                            .CommandText = "LCAmendmentSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = trans
                        End With

                        sqlPara = sqlComm.Parameters.Add("@LCID", Val(ra.Rows(i).Item("LCID")))
                        sqlPara = sqlComm.Parameters.Add("@LCAmendID", Val(ra.Rows(i).Item("LCAmendID")))
                        sqlPara = sqlComm.Parameters.Add("@LCAmendDate", Trim(ra.Rows(i).Item("LCAmendDate")))
                        sqlPara = sqlComm.Parameters.Add("@LCAmendValue", CType(Val(ra.Rows(i).Item("LCAmendValue")), Double))
                        sqlPara = sqlComm.Parameters.Add("@Remarks", CType(Trim(ra.Rows(i).Item("Remarks")), String))
                        sqlPara = sqlComm.Parameters.Add("@Slno", Val(ra.Rows(i).Item("Slno")))
                        sqlComm.ExecuteNonQuery()

                    Next
                    ra = Nothing
                End If
            Catch ex As System.NullReferenceException
            End Try
            trans.Commit()
            LCAmendmentSave = lngLCAmendNo
        Catch ex As Exception
            trans.Rollback()
            LCAmendmentSave = ex.Message
        Finally
            DisposeConnect()
            trans = Nothing
            sqlComm = Nothing
            sqlPara = Nothing
            ds1 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the amendments of one LC through LCAmentmentRetrive, keyed by LCID, and returns the
    ''' shared DS field filled by the adapter. The connection is disposed before the return, and
    ''' again in the Catch before the exception is passed on.
    ''' </summary>
    <WebMethod(Description:=" LCAmend Details To Get")> _
     Function LCAmendRetrive(ByVal lngLCNo As Long) As DataSet
        Dim mSqlCmd As SqlClient.SqlCommand
        Dim sqlPara As New SqlClient.SqlParameter
        DS = New DataSet()
        Dim cwmDs As DataSet
        MakeConnect()
        Try

            mSqlCmd = New SqlClient.SqlCommand
            sqlPara = New SqlParameter

            With mSqlCmd
                .Connection = SqlCon
                .CommandText = "LCAmentmentRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlPara = mSqlCmd.Parameters.Add("@LCID", CType(Val(lngLCNo), Long))
            SqlDataAdap = New SqlClient.SqlDataAdapter(mSqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            cwmDs = DS
            Return cwmDs
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
End Class
