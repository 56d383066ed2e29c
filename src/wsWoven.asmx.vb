Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web.Mail

' *** Purpose           : WebService for woven department
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region " Web Services Designer Generated Code "
#End Region
#Region "Enquiry Save"
    ''' <summary>
    ''' Saves a woven enquiry and reads one back through two SOAP web methods. kEnquirySave turns
    ''' the posted XmlDocument into a DataSet with RetDataSet and runs kEnquiryHdrSave for the
    ''' header row to settle the enquiry number. It then calls kEnqFabricDtlSave, kEnqTrimDtlSave
    ''' and kEnqProcDtlSave once per detail row, all under that number and inside the one
    ''' class-level sqlTran on SqlCon. Both methods call MakeConnect before any command and
    ''' DisposeConnect in Finally. A save returns the enquiry number as text, or the SQL error
    ''' message ending in "~", while EnqRet returns the kEnqRet result sets as XML and rethrows SQL
    ''' errors.
    ''' </summary>
    <WebMethod(Description:="Enquiry Save")> Function kEnquirySave(ByVal xmlDoc As XmlDocument) As String
        Dim lngEnqNo As Integer
        Dim sqlComm As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim dstEnquiry As New DataSet("EnqHdrMst")
        ' The empty "EnqHdrMst" DataSet is replaced at once; the table names read below
        ' (tblEnqHdr, tblEnqFabricDtl, tblEnqTrimDtl, tblEnqProcessDtl) come from whatever
        ' RetDataSet builds out of the XML.
        dstEnquiry = RetDataSet(xmlDoc)

        Dim iCnt As Integer
        Dim lngReturnVlaue As String
        Dim lngEsno As Long, lngEnqSNo As Long
        Try
            Dim sqlEnqNoParam As SqlParameter
            Call MakeConnect()
            ' Every command below sets .Transaction = sqlTran, because SqlClient refuses to run a
            ' command on a connection with a pending local transaction unless the command is
            ' enlisted in it.
            sqlTran = SqlCon.BeginTransaction()

            ' With no tables at all, nothing is written, the empty transaction still commits and
            ' lngEnqNo stays 0, so the caller gets "0".
            If dstEnquiry.Tables.Count <> 0 Then

                Dim rowEnqMaster As DataRow
                sqlComm = New SqlCommand
                sqlParam = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "kEnquiryHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With
                ' Only the first header row is saved, and any further rows are ignored. A missing
                ' tblEnqHdr raises a NullReferenceException, which the SqlException handler does
                ' not catch, though Finally still runs.
                rowEnqMaster = dstEnquiry.Tables("tblEnqHdr").Rows(0)
                ' @EnqNo is InputOutput so kEnquiryHdrSave can hand back a newly assigned number.
                ' Its type is forced to Int after Add has inferred one from the Val result, which
                ' is a Double.
                sqlEnqNoParam = sqlComm.Parameters.Add("@EnqNo", Val(rowEnqMaster("EnqNo")))
                sqlEnqNoParam.Direction = ParameterDirection.InputOutput
                sqlEnqNoParam.SqlDbType = SqlDbType.Int
                sqlParam = sqlComm.Parameters.Add("@EnqSNo", Val(rowEnqMaster("EnqSNo")))
                sqlParam = sqlComm.Parameters.Add("@Finyear", Val(rowEnqMaster("Finyear")))
                ' EnqDt and ConfirmDt are passed as the raw column objects, while AppxDelDt is
                ' trimmed and sent as text.
                sqlParam = sqlComm.Parameters.Add("@EnqDt", rowEnqMaster("EnqDt"))
                sqlParam = sqlComm.Parameters.Add("@SeasonID", Val(rowEnqMaster("SeasonID")))
                sqlParam = sqlComm.Parameters.Add("@GarmentID", Val(rowEnqMaster("GarmentID")))
                sqlParam = sqlComm.Parameters.Add("@OrderNo", Trim(rowEnqMaster("OrderNo")))
                sqlParam = sqlComm.Parameters.Add("@Style", Trim(rowEnqMaster("Style")))
                sqlParam = sqlComm.Parameters.Add("@ArtNo", Trim(rowEnqMaster("ArtNo")))
                sqlParam = sqlComm.Parameters.Add("@Curr", Trim(rowEnqMaster("Curr")))
                sqlParam = sqlComm.Parameters.Add("@Dest", Trim(rowEnqMaster("Dest")))
                sqlParam = sqlComm.Parameters.Add("@CompanyID", Val(rowEnqMaster("CompanyID")))
                sqlParam = sqlComm.Parameters.Add("@BuyerID", Val(rowEnqMaster("BuyerID")))
                sqlParam = sqlComm.Parameters.Add("@TargetPr", Val(rowEnqMaster("TargetPR")))
                sqlParam = sqlComm.Parameters.Add("@ConfirmPr", Val(rowEnqMaster("ConfirmPr")))
                sqlParam = sqlComm.Parameters.Add("@ConfirmDt", rowEnqMaster("ConfirmDt"))
                sqlParam = sqlComm.Parameters.Add("@Status", Trim(rowEnqMaster("Status")))
                sqlParam = sqlComm.Parameters.Add("@TSource", Trim(rowEnqMaster("TSource")))
                sqlParam = sqlComm.Parameters.Add("@FSource", Trim(rowEnqMaster("FSource")))
                sqlParam = sqlComm.Parameters.Add("@Remarks", Trim(rowEnqMaster("Remarks")))
                sqlParam = sqlComm.Parameters.Add("@appxQty", Val(rowEnqMaster("AppxQty")))
                sqlParam = sqlComm.Parameters.Add("@AppxDelDT", Trim(rowEnqMaster("AppxDelDt")))
                sqlParam = sqlComm.Parameters.Add("@QtyUnit", Trim(rowEnqMaster("QtyUnit")))
                sqlParam = sqlComm.Parameters.Add("@Fabric", Trim(rowEnqMaster("Fabric")))
                sqlParam = sqlComm.Parameters.Add("@CountryID", Val(rowEnqMaster("CountryId")))
                sqlParam = sqlComm.Parameters.Add("@ImporterID", Val(rowEnqMaster("ImporterID")))
                sqlParam = sqlComm.Parameters.Add("@DrawBak", Trim(rowEnqMaster("DrawBak")))
                sqlParam = sqlComm.Parameters.Add("@Label", Trim(rowEnqMaster("Label")))
                sqlParam = sqlComm.Parameters.Add("@UserID", Val(rowEnqMaster("UserID")))
                sqlParam = sqlComm.Parameters.Add("@Reference", Trim(rowEnqMaster("Reference")))
                sqlParam = sqlComm.Parameters.Add("@OpType", Trim(rowEnqMaster("OpType")))
                sqlComm.ExecuteNonQuery()
                ' For "New" the number comes from the procedure's output value. For any other
                ' OpType the header row's own EnqNo is reused, so "Edit" with EnqNo "57" gives 57.
                If Trim(rowEnqMaster("OpType")) = "New" Then
                    lngEnqNo = CInt(sqlEnqNoParam.Value)
                Else
                    lngEnqNo = Val(rowEnqMaster("EnqNo"))
                End If
                rowEnqMaster = Nothing
                Dim Trows As DataTable

                Try
                    ' If the XML had no fabric table, Tables(...) yields Nothing and the
                    ' NullReferenceException is swallowed by the empty handler below. That skips
                    ' only this section, and the trim and process sections still run.
                    If dstEnquiry.Tables("tblEnqFabricDtl").Rows.Count <> 0 Then
                        Trows = dstEnquiry.Tables("tblEnqFabricDtl")
                        For iCnt = 0 To Trows.Rows.Count - 1
                            sqlComm = New SqlCommand
                            sqlParam = New SqlParameter
                            With sqlComm
                                .Connection = SqlCon
                                .CommandText = "kEnqFabricDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With

                            ' Every detail row is filed under the header's lngEnqNo, never under
                            ' an EnqNo of its own, so new enquiries get their children linked to
                            ' the number just assigned.
                            sqlParam = sqlComm.Parameters.Add("@EnqNo", Val(lngEnqNo))
                            sqlParam = sqlComm.Parameters.Add("@SLNO", Val(Trows.Rows(iCnt)("SLNO")))
                            sqlParam = sqlComm.Parameters.Add("@FabType", Trim(Trows.Rows(iCnt)("FabType")))
                            sqlParam = sqlComm.Parameters.Add("@Content", Trim(Trows.Rows(iCnt)("Content")))
                            sqlParam = sqlComm.Parameters.Add("@Reference", Trim(Trows.Rows(iCnt)("Reference")))
                            sqlParam = sqlComm.Parameters.Add("@Design", Trim(Trows.Rows(iCnt)("Design")))
                            sqlParam = sqlComm.Parameters.Add("@Counts", Trim(Trows.Rows(iCnt)("Counts")))
                            sqlParam = sqlComm.Parameters.Add("@Width", Trim(Trows.Rows(iCnt)("Width")))
                            sqlParam = sqlComm.Parameters.Add("@Cons", Val(Trows.Rows(iCnt)("Cons")))
                            sqlParam = sqlComm.Parameters.Add("@Unit", Trim(Trows.Rows(iCnt)("Unit")))
                            ' OpType is taken per row, so one call can mix different operations
                            ' across the detail rows.
                            sqlParam = sqlComm.Parameters.Add("@OpType", Trim(Trows.Rows(iCnt)("OpType")))
                            sqlComm.ExecuteNonQuery()
                        Next
                        Trows = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try

                Dim srows As DataTable

                Try

                    ' Same guard as the fabric section: a missing trim table is skipped through
                    ' the swallowed NullReferenceException, and an empty one through the row
                    ' count.
                    If dstEnquiry.Tables("tblEnqTrimDtl").Rows.Count <> 0 Then
                        srows = dstEnquiry.Tables("tblEnqTrimDtl")

                        For iCnt = 0 To srows.Rows.Count - 1
                            sqlComm = New SqlCommand
                            sqlParam = New SqlParameter
                            With sqlComm
                                .Connection = SqlCon
                                .CommandText = "kEnqTrimDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With
                            sqlParam = sqlComm.Parameters.Add("@EnqNo", Val(lngEnqNo))
                            sqlParam = sqlComm.Parameters.Add("@SLNO", Val(srows.Rows(iCnt)("SLNO")))
                            sqlParam = sqlComm.Parameters.Add("@TrimDesc", Trim(srows.Rows(iCnt)("TrimDesc")))
                            sqlParam = sqlComm.Parameters.Add("@Content", Trim(srows.Rows(iCnt)("Content")))
                            sqlParam = sqlComm.Parameters.Add("@ITColor", Trim(srows.Rows(iCnt)("ITColor")))
                            sqlParam = sqlComm.Parameters.Add("@ITSize", Trim(srows.Rows(iCnt)("ITSize")))
                            sqlParam = sqlComm.Parameters.Add("@ITStyle", Trim(srows.Rows(iCnt)("ITStyle")))
                            sqlParam = sqlComm.Parameters.Add("@Cons", Val(srows.Rows(iCnt)("Cons")))
                            sqlParam = sqlComm.Parameters.Add("@Unit", Trim(srows.Rows(iCnt)("Unit")))
                            sqlParam = sqlComm.Parameters.Add("@OpType", Trim(srows.Rows(iCnt)("OpType")))
                            sqlComm.ExecuteNonQuery()
                        Next
                        srows = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
                Dim prows As DataTable

                Try
                    ' Unlike the other sections, this one tests the DataSet's table count rather
                    ' than rows. With two or more tables but no tblEnqProcessDtl, prows is Nothing
                    ' and the swallowed NullReferenceException skips it. An empty process table
                    ' simply runs the loop zero times.
                    If dstEnquiry.Tables.Count > 1 Then
                        prows = dstEnquiry.Tables("tblEnqProcessDtl")
                        For iCnt = 0 To prows.Rows.Count - 1
                            sqlComm = New SqlCommand
                            sqlParam = New SqlParameter
                            With sqlComm
                                .Connection = SqlCon
                                .CommandText = "kEnqProcDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran

                            End With
                            sqlParam = sqlComm.Parameters.Add("@EnqNo", Val(lngEnqNo))
                            sqlParam = sqlComm.Parameters.Add("@SLNO", Val(prows.Rows(iCnt)("SLNO")))
                            sqlParam = sqlComm.Parameters.Add("@ProcessID", Val(prows.Rows(iCnt)("ProcessID")))
                            sqlParam = sqlComm.Parameters.Add("@OpType", Trim(prows.Rows(iCnt)("OpType")))
                            sqlComm.ExecuteNonQuery()

                        Next
                        prows = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
            End If

            ' Commit comes only after the header and all three detail sections. A SqlException
            ' from any procedure jumps to the handler and rolls back everything written in this
            ' call.
            sqlTran.Commit()
            ' The Integer goes into a String variable, so enquiry 57 is returned as "57".
            lngReturnVlaue = lngEnqNo
        Catch ex As System.Data.SqlClient.SqlException   ' For SQL errors
            ' Callers can tell a failure by the trailing "~" on the message. Exit Try still passes
            ' through Finally, so the connection is released.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            lngReturnVlaue = ex.Message & "~"
            Exit Try
        Finally
            sqlParam = Nothing
            sqlComm = Nothing
            ' Clearing the class-level transaction means a later call cannot reuse this committed
            ' or rolled-back one.
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
        kEnquirySave = lngReturnVlaue
    End Function
#End Region

#Region "EnqRet"
    ''' <summary>
    ''' Returns every result set kEnqRet produces for the given enquiry, with no transaction, since
    ''' it only reads.
    ''' </summary>
    <WebMethod(Description:="Enquiry Details To Get")> Function EnqRet(ByVal lngEnqNo As Integer) As XmlDocument
        Dim objDataset As New DataSet("Details")
        Dim sqlDataAdapter As SqlDataAdapter
        Dim sqlComm As New SqlCommand
        sqlDataAdapter = New SqlDataAdapter()
        Dim sqlParam As New SqlParameter
        Try
            Call MakeConnect()

            With sqlComm
                .Connection = SqlCon
                .CommandText = "kEnqRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Integer into a Double, so the parameter type is inferred from that
            ' value and left to the procedure to convert.
            sqlParam = sqlComm.Parameters.Add("@EnqNo", Val((lngEnqNo)))
            sqlDataAdapter.SelectCommand = sqlComm
            ' Fill with no table name names the result sets "Table", "Table1" and so on in order,
            ' and GetXMLDoc receives them under those names inside the "Details" DataSet.
            sqlDataAdapter.Fill(objDataset)
            Dim xmlReturnDoc As New XmlDocument
            xmlReturnDoc = GetXMLDoc(objDataset)
            EnqRet = xmlReturnDoc
        Catch sqlEx As System.Data.SqlClient.SqlException
            ' The message is written to Debug and the same exception is rethrown, so the SOAP
            ' caller gets a fault rather than an empty document. Other exception types pass
            ' straight out without this trace.
            Debug.Write(sqlEx.Message)
            Throw
        Finally
            ' Runs on success and on failure alike, so each call releases the connection it
            ' opened.
            Call DisposeConnect()
        End Try
    End Function
#End Region

End Class
