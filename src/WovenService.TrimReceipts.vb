Imports System 
Imports System.Web.Services 
Imports System.Xml 
Imports System.Data 
Imports System.Math
Imports System.Data.SqlClient 
Imports System.Environment


Partial    Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Trim Receipt "

    ''' <summary>
    ''' Saves one trim receipt in a single transaction. It writes the header through kTrimRecHdrSave
    ''' and each detail row through kTrimRecDtlsave, and runs TrimRecUpdDtl with flag 0 before and
    ''' flag 1 after the writes. Type 0 and Type 1 order these updates differently, and any other
    ''' Type value runs none of them. The result is the receipt number as a string, the SqlException
    ''' message after a rollback, or Nothing when the dataset has no tables.
    ''' </summary>
    <WebMethod(Description:="Trim Receipt Save")> _
    Public Function kTrimRecSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        Dim dsTrimRec As DataSet = New DataSet("tblTrimRec")
        ' The dataset built from the posted XML replaces the one created above. Its tables are
        ' found by the names tblTrimRecHdr and tblTrimRecDtl.
        dsTrimRec = RetDataSet(xmlDoc)

        ' lngRecNo is an Integer despite its prefix, so assigning it the Double from Val rounds
        ' halves to even: 7.5 becomes 8 and 6.5 becomes 6.
        Dim intCnt, intRows, lngRecNo As Integer
        ' MakeConnect must leave SqlCon open, because BeginTransaction on the next step requires
        ' an open connection.
        MakeConnect()
        ' The header, every detail row and the balance updates all run in this one transaction.
        ' TrimRecUpdDtl reads the shared SqlCon and sqlTran fields, so it must only be called
        ' while they are set here.
        sqlTran = SqlCon.BeginTransaction()
        Try
            Dim rw As DataRow
            If dsTrimRec.Tables.Count <> 0 Then


                cmd = New SqlCommand

                prmtr = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kTrimRecHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first header row is read, so one call saves one receipt.
                rw = dsTrimRec.Tables.Item("tblTrimRecHdr").Rows(0)

                prmtr = cmd.Parameters.Add("@RecSNo", Val(rw.Item("RecSNo")))
                prmtr = cmd.Parameters.Add("@finyear", Val(rw.Item("finyear")))

                ' RecNo is InputOutput. For an edit it carries the existing number in. For "New"
                ' the procedure sets it, and it is read back only after ExecuteNonQuery.
                Dim prmRecNo As SqlParameter = cmd.Parameters.Add("@RecNo", Val(rw.Item("RecNo")))
                prmRecNo.Direction = ParameterDirection.InputOutput
                prmRecNo.SqlDbType = SqlDbType.Int

                ' The header PONO is also the PO number passed to the Type 0 balance updates
                ' before and after the detail writes.
                prmtr = cmd.Parameters.Add("@PONo", Val(rw.Item("PONO")))

                prmtr = cmd.Parameters.Add("@RecDt", rw.Item("RecDt"))
                prmtr = cmd.Parameters.Add("@DcDt", rw.Item("DcDt"))
                prmtr = cmd.Parameters.Add("@Remarks", Trim(rw.Item("Remarks")))
                prmtr = cmd.Parameters.Add("@DcNo", Trim(rw.Item("DCNO")))
                prmtr = cmd.Parameters.Add("@RecType", Trim(rw.Item("Rectype")))
                prmtr = cmd.Parameters.Add("@OpType", Trim(rw.Item("OpType")))
                ' For single receipts (Type 0), the balance update with flag 0 runs before the
                ' header is rewritten. It therefore sees the receipt as stored before this save.
                If Trim(rw.Item("OpType")) <> "New" Then
                    lngRecNo = Val(rw.Item("RecNo"))
                    If Type = 0 Then TrimRecUpdDtl(lngRecNo, 0, Val(rw.Item("PONO")), Type)
                End If
                cmd.ExecuteNonQuery()
                If Trim(rw.Item("OpType")) = "New" Then
                    lngRecNo = prmRecNo.Value
                End If
                ' rw is cleared after the header work, and later steps re-read the header row
                ' through dsTrimRec.Tables.
                rw = Nothing
                Try
                    ' A missing tblTrimRecDtl table makes this line throw a
                    ' NullReferenceException, which the empty Catch below swallows, so the header
                    ' still commits. Neither that case nor a table with zero rows runs any flag 1
                    ' update, for either Type.
                    If dsTrimRec.Tables.Item("tblTrimRecDtl").Rows.Count <> 0 Then

                        Dim tblTrimRecAttrDtl As DataTable
                        tblTrimRecAttrDtl = dsTrimRec.Tables("tblTrimRecDtl")
                        ' For multi receipts (Type 1), the flag 0 update runs only when detail
                        ' rows are present, after the header save. It passes PO number 0.
                        If Trim(dsTrimRec.Tables.Item("tblTrimRecHdr").Rows(0).Item("OpType")) <> "New" Then
                            If Type = 1 Then TrimRecUpdDtl(lngRecNo, 0, 0, Type)
                        End If
                        ' Each row is one kTrimRecDtlsave call on sqlTran. A SqlException on any
                        ' row rolls back the header and the earlier rows as well.
                        For intCnt = 0 To tblTrimRecAttrDtl.Rows.Count - 1
                            cmd = New SqlCommand
                            prmtr = New SqlParameter
                            With cmd
                                .Connection = SqlCon
                                .CommandText = "kTrimRecDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            ' Every row is saved under lngRecNo, the number returned for a new
                            ' receipt, not under a RecNo from the detail table.
                            prmtr = cmd.Parameters.Add("@RecNo", Val(lngRecNo))
                            ' POSLNO is sent as trimmed text, while TrimID and RecSLNO pass
                            ' through Val and are sent as numbers.
                            prmtr = cmd.Parameters.Add("@POSLNO", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("POSLNO")))
                            prmtr = cmd.Parameters.Add("@TrimID", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("TrimID")))
                            prmtr = cmd.Parameters.Add("@RecSLNO", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("RecSLNO")))
                            ' Val keeps only the leading number of a string, so "12.5 pcs" gives
                            ' 12.5 and "pcs" gives 0.
                            prmtr = cmd.Parameters.Add("@RecQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("RecQty")))
                            prmtr = cmd.Parameters.Add("@Unit", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("Unit")))

                            prmtr = cmd.Parameters.Add("@FstUnit", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("FstUnit")))
                            ' The first and second unit groups each send a unit name, a conversion
                            ' quantity and an actual quantity. A blank numeric string becomes 0
                            ' through Val.
                            prmtr = cmd.Parameters.Add("@FstConvQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("FstConvQty")))
                            prmtr = cmd.Parameters.Add("@FstActQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("FstActQty")))

                            prmtr = cmd.Parameters.Add("@SndUnit", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("SndUnit")))
                            prmtr = cmd.Parameters.Add("@SndConvQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("SndConvQty")))
                            prmtr = cmd.Parameters.Add("@SndActQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("SndActQty")))
                            
                            prmtr = cmd.Parameters.Add("@ActQty", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("ActQty")))
                            ' Each row sends its own PoNo, separate from the header PONO used by
                            ' the Type 0 balance updates.
                            prmtr = cmd.Parameters.Add("@PoNo", Val(tblTrimRecAttrDtl.Rows(intCnt).Item("PoNo")))
                            prmtr = cmd.Parameters.Add("@OpType", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("OpType")))
                            ' OpType and RowType come from each detail row, not from the header.
                            prmtr = cmd.Parameters.Add("@RowType", Trim(tblTrimRecAttrDtl.Rows(intCnt).Item("RowType")))
                            cmd.ExecuteNonQuery()

                        Next
                        tblTrimRecAttrDtl = Nothing

                        ' For Type 1 the flag 1 update is skipped when the header OpType is
                        ' "Delete". The Type 0 update below runs for every OpType.
                        If Trim(dsTrimRec.Tables.Item("tblTrimRecHdr").Rows(0).Item("OpType")) <> "Delete" Then
                            If Type = 1 Then TrimRecUpdDtl(lngRecNo, 1, 0, Type)
                        End If

                        ' The flag 1 update runs after all rows are written, so it sees the new
                        ' detail rows.
                        If Type = 0 Then TrimRecUpdDtl(lngRecNo, 1, Val(dsTrimRec.Tables.Item("tblTrimRecHdr").Rows(0).Item("PONO")), Type)
                    End If
                Catch nrfEx As NullReferenceException
                End Try


                ' The receipt number is returned as a string. When the dataset has no tables,
                ' nothing is saved and the result is Nothing.
                kTrimRecSave = lngRecNo
            End If

            ' Commit also runs when the detail block ended in a swallowed NullReferenceException.
            sqlTran.Commit()
        Catch sqlEx As SqlException
            ' Rollback undoes every write in this call, including the TrimRecUpdDtl updates,
            ' because all of them ran on sqlTran.
            sqlTran.Rollback()
            kTrimRecSave = sqlEx.Message
        Finally
            ' Clearing the shared sqlTran keeps TrimRecUpdDtl and other methods from picking up a
            ' finished transaction.
            cmd = Nothing
            sqlTran = Nothing
            prmtr = Nothing
            DisposeConnect()
        End Try
    End Function
    Public Function TrimRecUpdDtl(ByVal lngGRNO As Long, ByVal Type As Integer, ByVal lngPONO As Long, ByVal RecType As Integer) As XmlDocument

        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        DS = New DataSet


        Dim intUpdate As Long

        Try
            cmd = New SqlCommand
            prmtr = New SqlParameter
            With cmd
                If RecType = 1 Then
                    .Connection = SqlCon
                    .CommandText = "kMultiTrimRecUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                Else
                    .Connection = SqlCon
                    .CommandText = "kTrimRecUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End If
            End With
            prmtr = New SqlParameter
            prmtr = cmd.Parameters.Add("@RecNO", Val(lngGRNO))
            prmtr = cmd.Parameters.Add("@IntType", Val(Type))
            prmtr = cmd.Parameters.Add("@PONO", Val(lngPONO))
            ' The adapter uses cmd as its select command, so Fill runs on sqlTran. Each result set
            ' becomes one table in DS.
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            TrimRecUpdDtl = New XmlDocument()
            ' Every result set the procedure returns is turned into one XML document.
            TrimRecUpdDtl = GetXMLDoc(DS)
            Return TrimRecUpdDtl
        Catch objException As Exception
            ' A bare Throw rethrows the original exception, so a SqlException reaches the caller's
            ' rollback handler.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs kTrimRecEdit for one receipt and returns its result sets as XML. It uses its own
    ''' connection and no transaction.
    ''' </summary>
    <WebMethod(Description:="Trim Edit Retrieve")> _
    Public Function TrimRecEdit(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument

        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        DS = New DataSet
        MakeConnect()
        Dim intUpdate As Long

        Try
            cmd = New SqlCommand
            prmtr = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With cmd


                .Connection = SqlCon
                .CommandText = "kTrimRecEdit"
                .CommandType = CommandType.StoredProcedure

            End With
            ' lngRecNo goes through Val and is sent as a Double-typed parameter. RecType is
            ' trimmed first.
            prmtr = cmd.Parameters.Add("@RecNO", Val(lngRecNo))
            prmtr = cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML is built, because the filled dataset no
            ' longer needs it.
            DisposeConnect()
            TrimRecEdit = New XmlDocument()
            TrimRecEdit = GetXMLDoc(DS)
            Return TrimRecEdit
        Catch objException As Exception
            ' On failure the connection is released before the exception is rethrown.
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as TrimRecEdit but runs kMultiTrimRecEdit.
    ''' </summary>
    <WebMethod(Description:="Trim Edit Retrieve")> _
    Public Function MultiTrimRecEdit(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument

        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        DS = New DataSet
        MakeConnect()
        Dim intUpdate As Long

        Try
            cmd = New SqlCommand
            prmtr = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With cmd


                .Connection = SqlCon
                .CommandText = "kMultiTrimRecEdit"
                .CommandType = CommandType.StoredProcedure

            End With
            prmtr = cmd.Parameters.Add("@RecNO", Val(lngRecNo))
            prmtr = cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            MultiTrimRecEdit = New XmlDocument()
            MultiTrimRecEdit = GetXMLDoc(DS)
            Return MultiTrimRecEdit
        Catch objException As Exception
            DisposeConnect()
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Deletes one receipt in a single transaction. It returns Nothing on success or the
    ''' SqlException message after a rollback. Type selects the update procedure as in
    ''' TrimRecUpdDtl, so only 1 selects kMultiTrimRecUpdate.
    ''' </summary>
    <WebMethod(Description:="Trim Receipt Delete")> _
       Public Function DeleteReceipt(ByVal lngRecNo As Long, ByVal lngPONo As Long, ByVal Type As Integer) As String
        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Dim intCnt As Integer

        Try
            ' The balance update with flag 0 runs before kTrimRecDel, while the receipt rows still
            ' exist.
            TrimRecUpdDtl(lngRecNo, 0, lngPONo, Type)

            cmd = New SqlCommand
            prmtr = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimRecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran

            End With
            ' kTrimRecDel receives only the receipt number; lngPONo is used only by the balance
            ' update above.
            prmtr = cmd.Parameters.Add("@RecNo", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(cmd)
            cmd.ExecuteNonQuery()
            ' One commit covers both the balance update and the delete.
            sqlTran.Commit()

        Catch sqlException As SqlException
            sqlTran.Rollback()
            DeleteReceipt = sqlException.Message
        Finally
            ' sqlTran is cleared and SqlCon released whether the delete committed or rolled back.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region
    
#Region " Trim New for qc "

    ''' <summary>
    ''' Runs kTrimQcNew with a receipt number and type and returns its result sets as XML. It opens
    ''' and releases its own connection, with no transaction.
    ''' </summary>
    <WebMethod(Description:="Trim New QCPass")> _
       Public Function TrimQcNew(ByVal lngRecNO As Long, ByVal RecType As String) As XmlDocument

        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        DS = New DataSet
        MakeConnect()
        Dim intUpdate As Long

        Try
            cmd = New SqlCommand
            prmtr = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimQcNew"
                .CommandType = CommandType.StoredProcedure

            End With
            ' The number goes through Val and the type is trimmed, as in TrimRecEdit.
            prmtr = cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            prmtr = cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released right after Fill, before the XML is built.
            DisposeConnect()
            TrimQcNew = New XmlDocument()
            TrimQcNew = GetXMLDoc(DS)
            Return TrimQcNew
        Catch objException As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as TrimQcNew but runs kMultiTrimQcNew.
    ''' </summary>
    <WebMethod(Description:="Trim New QCPass")> _
       Public Function MultiTrimQcNew(ByVal lngRecNO As Long, ByVal RecType As String) As XmlDocument

        Dim cmd As SqlCommand
        Dim prmtr As SqlParameter = New SqlParameter()
        DS = New DataSet
        MakeConnect()
        Dim intUpdate As Long

        Try
            cmd = New SqlCommand
            prmtr = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With cmd


                .Connection = SqlCon
                .CommandText = "kMultiTrimQcNew"
                .CommandType = CommandType.StoredProcedure

            End With
            prmtr = cmd.Parameters.Add("@RecNO", Val(lngRecNO))
            prmtr = cmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' As in TrimQcNew, the connection is released straight after Fill, and again on the
            ' error path before the rethrow.
            DisposeConnect()
            MultiTrimQcNew = New XmlDocument()
            MultiTrimQcNew = GetXMLDoc(DS)
            Return MultiTrimQcNew
        Catch objException As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region

End Class
