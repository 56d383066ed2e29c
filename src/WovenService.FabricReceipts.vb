Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.XML
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Fabric Receipt"

    'Fabric Receipt Save
    <WebMethod(Description:="Sample Save")> Public Function kFabRecSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        Dim Recds As New DataSet("tblFabERc")
        ' RetDataSet turns the posted XML into the tables read below by name: tblFabRecHdr (only
        ' row 0 is read), tblFabRecDtl and tblRecTakaDtl.
        Recds = RetDataSet(xmlDoc)
        MakeConnect()
        ' MakeConnect opens the shared SqlCon, and the transaction is kept in the shared sqlTran
        ' field so that RecUpdDtl, which builds its own command, joins the same transaction. Every
        ' command below must carry it, because SqlClient refuses to run a command without it on a
        ' connection with a pending local transaction.
        sqlTran = SqlCon.BeginTransaction()
        Try
            ' With no tables in the payload nothing is saved, the return value stays Nothing, and
            ' the empty transaction is still committed.
            If Recds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kFabRecpHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim Hdr As DataRow
                Hdr = Recds.Tables("tblFabRecHdr").Rows(0)
                Param = SqlCmd.Parameters.Add("@SrecNo", Trim(Hdr("sRecNo")))
                Param = SqlCmd.Parameters.Add("@FinYear", Val(Hdr("FinYear")))
                Dim objRetVal As SqlParameter
                ' @RecNo is both input and output. For an existing receipt it carries the number
                ' being changed. For a new one the procedure writes back the number it assigns,
                ' which is read after ExecuteNonQuery.
                objRetVal = SqlCmd.Parameters.Add("@RecNo", Val(Hdr("RecNo")))
                objRetVal.Direction = ParameterDirection.InputOutput
                objRetVal.SqlDbType = SqlDbType.Int
                Param = SqlCmd.Parameters.Add("@PONo", Val(Hdr("PONO")))
                Param = SqlCmd.Parameters.Add("@RecDt", Hdr("RecDt"))
                Param = SqlCmd.Parameters.Add("@DcDt", Hdr("DcDt"))
                Param = SqlCmd.Parameters.Add("@Remarks", Trim(Hdr("Remarks")))
                Param = SqlCmd.Parameters.Add("@DcNo", Trim(Hdr("DCNO")))
                Param = SqlCmd.Parameters.Add("@Type", Trim(Hdr("Type")))
                Param = SqlCmd.Parameters.Add("@OpType", Trim(Hdr("OpType")))
                Dim intGRNO As Integer
                ' For any OpType other than "New", the receipt number is already known from the
                ' header. When Type is 0, kFabRecUpdate runs with IntType 0 and the header PONO
                ' before the header procedure, so it sees the receipt as stored before this save.
                ' Its returned XML is discarded.
                If Trim(Hdr("OpType")) <> "New" Then
                    intGRNO = Val(Hdr("RecNo"))
                    If Type = 0 Then
                        RecUpdDtl(intGRNO, 0, Val(Hdr("PONO")), Type)
                    End If
                End If
                ' For a "New" receipt intGRNO is still 0 at this point, which is why no RecUpdDtl
                ' call is made before this for new receipts.
                SqlCmd.ExecuteNonQuery()
                If Trim(Hdr("OpType")) = "New" Then
                    ' Takes the assigned number: if the procedure returns 15, every detail and
                    ' taka row below is saved with @RecNo 15.
                    intGRNO = objRetVal.Value
                End If
                Hdr = Nothing

                ' Each of the two row blocks has its own Try that swallows NullReferenceException.
                ' If the payload lacks tblFabRecDtl or tblRecTakaDtl, Tables(name) returns Nothing
                ' and .Rows throws, so that block is skipped while the save continues. A
                ' SqlException is not caught here and still reaches the outer handler, which rolls
                ' back.
                Try
                    If Recds.Tables("tblFabRecDtl").Rows.Count <> 0 Then
                        Dim Dtl As DataTable
                        Dtl = Recds.Tables("tblFabRecDtl")
                        Dim i As Integer
                        ' For Type 1 the bracketing calls use kMultiFabRecUpdate and surround only
                        ' the detail rows. IntType 0 runs before the loop (existing receipts only)
                        ' and IntType 1 runs after it (unless deleting), both with PONO 0, while
                        ' each detail row passes its own PoNo.
                        If Trim(Recds.Tables("tblFabRecHdr").Rows(0)("OpType")) <> "New" Then
                            If Type = 1 Then
                                RecUpdDtl(intGRNO, 0, 0, Type)
                            End If
                        End If
                        ' One kFabrecDtlsave call per row, each with a fresh command on the same
                        ' connection and transaction; the row's own OpType and RowType are passed
                        ' through.
                        For i = 0 To Dtl.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            Param = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kFabrecDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            Param = SqlCmd.Parameters.Add("@RecNo", Val(intGRNO))
                            Param = SqlCmd.Parameters.Add("@PoNo", Val(Dtl.Rows(i)("PoNo")))
                            Param = SqlCmd.Parameters.Add("@POSLNO", Trim(Dtl.Rows(i)("POSLNO")))
                            Param = SqlCmd.Parameters.Add("@FabID", Val(Dtl.Rows(i)("FabID")))
                            Param = SqlCmd.Parameters.Add("@RecSLNO", Val(Dtl.Rows(i)("RecSLNO")))
                            Param = SqlCmd.Parameters.Add("@RecQty", Val(Dtl.Rows(i)("RecQty")))
                            Param = SqlCmd.Parameters.Add("@BalNo", Trim(Dtl.Rows(i)("BalNo")))
                            Param = SqlCmd.Parameters.Add("@Width", Trim(Dtl.Rows(i)("Width")))
                            Param = SqlCmd.Parameters.Add("@Unit", Trim(Dtl.Rows(i)("Unit")))
                            Param = SqlCmd.Parameters.Add("@OpType", Trim(Dtl.Rows(i)("OpType")))
                            Param = SqlCmd.Parameters.Add("@RowType", Val(Dtl.Rows(i)("RowType")))
                            SqlCmd.ExecuteNonQuery()
                        Next i
                        Dtl = Nothing
                        ' Worked case with Type 1: OpType "Delete" on receipt 15 gives
                        ' RecUpdDtl(15, 0, 0, 1) before the rows and no call afterwards, while
                        ' OpType "New" gives no call before and RecUpdDtl(15, 1, 0, 1) after. Both
                        ' calls happen only when the detail table has rows.
                        If Trim(Recds.Tables("tblFabRecHdr").Rows(0)("OpType")) <> "Delete" Then
                            If Type = 1 Then
                                RecUpdDtl(intGRNO, 1, 0, Type)
                            End If
                        End If
                    End If
                Catch ex As NullReferenceException
                End Try
                Try
                    ' Taka rows are saved for either Type, each under intGRNO and its own RecSLNO.
                    ' TotalTakka, TotalQty and TakkaSNo are sent as trimmed strings, so the
                    ' procedure does any numeric conversion.
                    If Recds.Tables("tblRecTakaDtl").Rows.Count <> 0 Then
                        Dim Takadtl As DataTable
                        Dim intCnt As Integer
                        Takadtl = Recds.Tables("tblRecTakaDtl")
                        For intCnt = 0 To Takadtl.Rows.Count - 1
                            SqlCmd = New SqlCommand
                            Param = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "kFabrecTakasave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            Param = SqlCmd.Parameters.Add("@RecNo", Val(intGRNO))
                            Param = SqlCmd.Parameters.Add("@RecSLNO", Val(Takadtl.Rows(intCnt)("RecSLno")))
                            Param = SqlCmd.Parameters.Add("@Shade", Trim(Takadtl.Rows(intCnt)("Shade")))
                            Param = SqlCmd.Parameters.Add("@TotalTakka", Trim(Takadtl.Rows(intCnt)("TotalTakka")))
                            Param = SqlCmd.Parameters.Add("@TotalQty", Trim(Takadtl.Rows(intCnt)("TotalQty")))
                            Param = SqlCmd.Parameters.Add("@TakkaSNo", Trim(Takadtl.Rows(intCnt)("TakkaSno")))
                            Param = SqlCmd.Parameters.Add("@OpType", Trim(Takadtl.Rows(intCnt)("OpType")))
                            SqlCmd.ExecuteNonQuery()
                        Next
                        Takadtl = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
                ' Closes the Type 0 bracket: unless deleting, kFabRecUpdate runs with IntType 1
                ' and the header PONO after the header, detail and taka rows are saved. For
                ' example, editing receipt 15 on PO 7 gives RecUpdDtl(15, 0, 7, 0) first and
                ' RecUpdDtl(15, 1, 7, 0) here. The header is read again from the DataSet because
                ' Hdr was cleared above.
                If Trim(Recds.Tables("tblFabRecHdr").Rows(0)("OpType")) <> "Delete" Then
                    If Type = 0 Then
                        RecUpdDtl(intGRNO, 1, Val(Recds.Tables("tblFabRecHdr").Rows(0)("PONO")), Type)
                    End If
                End If
                ' On success the function returns the receipt number as a string, and after a
                ' rollback it returns the SQL error text, so callers tell the two apart by
                ' content.
                kFabRecSave = intGRNO
            End If
            ' The commit covers the header, all rows and every RecUpdDtl call; only a SqlException
            ' leads to the rollback below.
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            Param = Nothing
            ' Runs on every exit path, releasing the shared connection and clearing sqlTran so a
            ' later call does not see this transaction.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs kReceiptUpdate outside any transaction and returns its result sets as XML. The
    ''' connection is closed before GetXMLDoc runs, and on any error it is closed and the exception
    ''' rethrown to the caller.
    ''' </summary>
    <WebMethod(Description:="Get")> Public Function RecUpd(ByVal lngRecNo As Integer) As XmlDocument
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kReceiptUpdate"
                .CommandType = CommandType.StoredProcedure
            End With

            Param = SqlCmd.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim RecXml As New XmlDocument
            RecXml = GetXMLDoc(DS)
            Return RecXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    Public Function RecUpdDtl(ByVal lngGRNO As Long, ByVal Type As Integer, ByVal lngPONO As Long, ByVal recType As Integer) As XmlDocument
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                If recType = 1 Then
                    .Connection = SqlCon
                    .CommandText = "kMultiFabRecUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                Else
                    .Connection = SqlCon
                    .CommandText = "kFabRecUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End If
            End With

            ' Val on these Long arguments yields Double, so the parameters are sent as
            ' floating-point values, for example receipt 15 as 15.0.
            Param = SqlCmd.Parameters.Add("@RecNO", Val(lngGRNO))
            Param = SqlCmd.Parameters.Add("@IntType", Val(Type))
            Param = SqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim RecXml As New XmlDocument
            RecXml = GetXMLDoc(DS)
            Return RecXml
        Catch ex As Exception
            ' Rethrows without touching the connection or transaction, leaving rollback and
            ' cleanup to kFabRecSave.
            Throw
        End Try
    End Function

    'Fabric Receipt Retrieve
    <WebMethod(Description:="Fabric New Retrieve")> Public Function FabRetEdit(ByVal lngGrNO As Long, ByVal RecType As String) As XmlDocument
        ' FabRetEdit, FabGenRecPrint, MultiFabRetEdit and TrimRecNew share one pattern: open the
        ' connection, run a single read procedure, fill the shared DS, close the connection, and
        ' convert the DataSet to XML. This one runs kFabRecEdit for a receipt number and a trimmed
        ' RecType.
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kFabRecEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCmd.Parameters.Add("@RecNO", Val(lngGrNO))
            Param = SqlCmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is closed as soon as the fill completes, so XML conversion does not
            ' hold it open; the catch also closes it before rethrowing.
            DisposeConnect()
            Dim ServicesXml As New XmlDocument
            ServicesXml = GetXMLDoc(DS)
            Return ServicesXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    'Fabric Receipt General Print
    <WebMethod(Description:="Fabric General Print")> Public Function FabGenRecPrint(ByVal lngGrNO As Long, ByVal RecType As String) As XmlDocument
        ' Same read pattern as FabRetEdit, against kFabGenRecPrint with the same two parameters.
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kFabGenRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCmd.Parameters.Add("@RecNO", Val(lngGrNO))
            Param = SqlCmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim ServicesXml As New XmlDocument
            ServicesXml = GetXMLDoc(DS)
            Return ServicesXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Same read pattern against kMultiFabRecEdit, with the parameters used by FabRetEdit.
    ''' </summary>
    <WebMethod(Description:="Fabric New Retrieve")> Public Function MultiFabRetEdit(ByVal lngGrNO As Long, ByVal RecType As String) As XmlDocument
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kMultiFabRecEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCmd.Parameters.Add("@RecNO", Val(lngGrNO))
            Param = SqlCmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim ServicesXml As New XmlDocument
            ServicesXml = GetXMLDoc(DS)
            Return ServicesXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function


    'Trim Receipt New Retrieve
    <WebMethod(Description:="Trim New Retrieve")> Public Function TrimRecNew(ByVal lngPONO As Long, ByVal RecType As String, ByVal Withallow As Long) As XmlDocument
        ' Same read pattern keyed by purchase order rather than receipt: kTrimRecNew gets the PO
        ' number, the trimmed RecType and Withallow.
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kTrimRecNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            Param = SqlCmd.Parameters.Add("@Type", Trim(RecType))
            Param = SqlCmd.Parameters.Add("@WithAllow", Val(Withallow))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim ServicesXml As New XmlDocument
            ServicesXml = GetXMLDoc(DS)
            Return ServicesXml
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
End Class
