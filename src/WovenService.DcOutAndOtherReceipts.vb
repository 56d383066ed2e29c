Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "WebMethods"

    ''' <summary>
    ''' Saves an "other" receipt: first the header through kOthRecHdrSave, then each detail row
    ''' through kOthRecDtlsave. OthRecUpdDtl is called around these saves. On success it returns the
    ''' receipt number as text. On a SqlException it returns the message followed by "~".
    ''' </summary>
    <WebMethod(Description:="Others Receipt Save")> _
    Public Function kOthRecSave(ByVal xmlDoc As XmlDocument) As String

        Dim strRet As String
        Dim SqlCmd As SqlCommand
        Dim SqlPrmt As New SqlParameter
        Dim i As Integer
        Dim lngGrNo As Integer
        Dim DsFabOthGr As New DataSet("tblFabOth")
        DsFabOthGr = RetDataSet(xmlDoc)

        ' MakeConnect is called outside the Try. A failure to connect is therefore not turned into
        ' the "~" message, and DisposeConnect in Finally is not reached.
        MakeConnect()

        Try

            ' When RetDataSet yields no tables, nothing is saved, strRet stays unassigned, and the
            ' method returns Nothing.
            If DsFabOthGr.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                SqlPrmt = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kOthRecHdrSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                With DsFabOthGr.Tables("tblOthRecHdr").Rows(0)
                    SqlPrmt = SqlCmd.Parameters.Add("@RecsNo", Val(.Item("RecsNo")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    ' @RecNo is an InputOutput Int. As input it carries the existing receipt
                    ' number. For OpType "New", the value read back after execution becomes the
                    ' receipt number.
                    Dim sqlPrm As SqlParameter = SqlCmd.Parameters.Add("@RecNo", Val(.Item("RecNo")))
                    sqlPrm.Direction = ParameterDirection.InputOutput
                    sqlPrm.SqlDbType = SqlDbType.Int
                    SqlPrmt = SqlCmd.Parameters.Add("@PONo", Val(.Item("PONO")))
                    SqlPrmt = SqlCmd.Parameters.Add("@RecDt", .Item("RecDt"))

                    SqlPrmt = SqlCmd.Parameters.Add("@DcDt", .Item("DcDt"))
                    SqlPrmt = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlPrmt = SqlCmd.Parameters.Add("@DcNo", Trim(.Item("DCNO")))
                    SqlPrmt = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' For an existing receipt, OthRecUpdDtl is called with type 0 before the
                    ' header procedure runs, using the number already in the request.
                    If Trim(.Item("OpType")) <> "New" Then
                        lngGrNo = CInt(Val(.Item("RecNo")))
                        OthRecUpdDtl(lngGrNo, 0, Val(.Item("PONO")))
                    End If

                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        lngGrNo = sqlPrm.Value
                    End If
                End With


                ' If the request has no tblOthRecDtl table, Tables returns Nothing and reading
                ' Rows raises NullReferenceException. That exception is caught and ignored, so a
                ' header-only save still completes.
                Try
                    If DsFabOthGr.Tables("tblOthRecDtl").Rows.Count <> 0 Then
                        With DsFabOthGr.Tables("tblOthRecDtl")
                            For i = 0 To .Rows.Count - 1

                                SqlCmd = New SqlCommand
                                SqlPrmt = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kOthRecDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                End With

                                ' Every detail row is saved under lngGrNo, so the rows of a new
                                ' receipt use the number just returned by the header procedure.
                                SqlPrmt = SqlCmd.Parameters.Add("@RecNo", Val(lngGrNo))
                                SqlPrmt = SqlCmd.Parameters.Add("@POSLNO", Trim(.Rows(i)("POSLNO")))
                                SqlPrmt = SqlCmd.Parameters.Add("@TrimID", Val(.Rows(i)("TrimID")))
                                SqlPrmt = SqlCmd.Parameters.Add("@RecSLNO", Val(.Rows(i)("RecSLNO")))
                                SqlPrmt = SqlCmd.Parameters.Add("@RecQty", Val(.Rows(i)("RecQty")))
                                SqlPrmt = SqlCmd.Parameters.Add("@Unit", Trim(.Rows(i)("Unit")))
                                SqlPrmt = SqlCmd.Parameters.Add("@PONO", Val(.Rows(i)("PONO")))
                                SqlPrmt = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch errobj As NullReferenceException

                End Try
                ' After the details, OthRecUpdDtl runs with type 1 unless the header's OpType is
                ' "Delete". Only the header's OpType decides this; the detail rows' own OpType
                ' values do not.
                If Trim(DsFabOthGr.Tables("tblOthRecHdr").Rows(0)("OpType")) <> "Delete" Then OthRecUpdDtl(lngGrNo, 1, Val(DsFabOthGr.Tables("tblOthRecHdr").Rows(0)("PONO")))
                strRet = CStr(lngGrNo)
            End If
        Catch myerror As SqlException

            ' The "~" suffix marks the returned value as an error message rather than a receipt
            ' number.
            strRet = myerror.Message + "~"

        Finally
            DisposeConnect()
        End Try
        Return strRet
    End Function

    ''' <summary>
    ''' Runs kOthRecUpdate with a receipt number, an integer type and a PO number, and returns its
    ''' result sets as XML. It stores its DataSet and adapter in the class-level DS and SqlDataAdap,
    ''' replacing whatever they held. Its command carries no transaction. Exceptions are rethrown
    ''' unchanged.
    ''' </summary>
    Public Function OthRecUpdDtl(ByVal lngGRNO As Long, ByVal Type As Integer, ByVal lngPONO As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPrmt As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPrmt = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kOthRecUpdate"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPrmt = SqlCmd.Parameters.Add("@RecNO", Val(lngGRNO))
            SqlPrmt = SqlCmd.Parameters.Add("@IntType", Val(Type))
            SqlPrmt = SqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the print data for one other-receipt number from SH_OtherRecieptPrint as XML. It
    ''' uses the class-level DS and SqlDataAdap, and the connection is released in Finally.
    ''' </summary>
    <WebMethod(Description:="Other Retrieve Edit")> _
    Public Function SH_OtherRecieptPrint(ByVal lngGrNo As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPrmt As New SqlParameter
        DS = New DataSet
        MakeConnect()

        Try
            SqlCmd = New SqlCommand
            SqlPrmt = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "SH_OtherRecieptPrint"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPrmt = SqlCmd.Parameters.Add("@RecNO", Val(lngGrNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)

            SqlDataAdap.Fill(DS)

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function


#End Region
    ''' <summary>
    ''' Saves a delivery challan header and its item rows in one local transaction. On success it
    ''' returns the SDcoutNo value as text. Any SqlException rolls back and returns the word
    ''' "Error".
    ''' </summary>
    <WebMethod(Description:="Delivery Challan Out Save")> _
    Public Function SaveDcOut(ByVal XmlDoc As XmlDocument) As String

        Dim strret As String
        Dim lngOutNo, sldcoutno As Long
        Dim SqlCmd As SqlCommand
        Dim SqlPrmt As New SqlParameter
        Dim i As Integer
        Dim trn As SqlTransaction = Nothing


        Dim dsDcOut As New DataSet
        dsDcOut = RetDataSet(XmlDoc)

        MakeConnect()
        Try
            ' This transaction belongs to this method rather than to the class-level sqlTran.
            ' Every command below is attached to it, so the header save, the detail deletion and
            ' the detail inserts commit or roll back together.
            trn = SqlCon.BeginTransaction()


            If dsDcOut.Tables.Count <> 0 Then

                ' Header
                SqlCmd = New SqlCommand
                SqlPrmt = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rDcOutHdrSave"
                    .Transaction = trn
                    .CommandType = CommandType.StoredProcedure
                End With

                With dsDcOut.Tables("tblDcOutHdr").Rows(0)
                    SqlPrmt = SqlCmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    SqlPrmt = SqlCmd.Parameters.Add("@VehNo", Trim(.Item("VehicleNo")))
                    SqlPrmt = SqlCmd.Parameters.Add("@DcOutDt", Trim(.Item("DcOutDt")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlPrmt = SqlCmd.Parameters.Add("@WoNo", Trim(.Item("WoNo")))
                    SqlPrmt = SqlCmd.Parameters.Add("@WoDt", Trim(.Item("WoDt")))
                    SqlPrmt = SqlCmd.Parameters.Add("@VendorId", Val(.Item("VendorId")))
                    SqlPrmt = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Ret", Trim(.Item("Ret")))
                    SqlPrmt = SqlCmd.Parameters.Add("@UserId", Val(.Item("UserId")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Cancelled", Trim(.Item("Cancelled")))
                    SqlPrmt = SqlCmd.Parameters.Add("@IsProcess", Trim(.Item("IsProcess")))
                    SqlPrmt = SqlCmd.Parameters.Add("@ProcDesc", Trim(.Item("ProcDesc")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Closed", Trim(.Item("Closed")))
                    SqlPrmt = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Secid", Val(.Item("Secid")))
                    SqlPrmt = SqlCmd.Parameters.Add("@SecApp", Trim(.Item("SecApp")))
                    SqlPrmt = SqlCmd.Parameters.Add("@SecComents", Trim(.Item("SecComents")))
                    SqlPrmt = SqlCmd.Parameters.Add("@VehPer", Trim(.Item("VehPer")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Person", Trim(.Item("Person")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Department", Trim(.Item("Department")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Dcinno", Trim(.Item("Dcinno")))
                    SqlPrmt = SqlCmd.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    SqlPrmt = SqlCmd.Parameters.Add("@Ctype", Trim(.Item("CType")))
                    ' Both numbers are InputOutput Int parameters. The request's values go in, and
                    ' for a new challan the procedure's assigned numbers are read back after
                    ' execution.
                    Dim SqlPrmtDcNo As SqlParameter = SqlCmd.Parameters.Add("@DcOutNo", Val(.Item("DcOutNo")))
                    Dim SqlPrmtsdcNo As SqlParameter = SqlCmd.Parameters.Add("@SDcoutNo", Val(.Item("SDcoutNo")))
                    SqlPrmtDcNo.Direction = ParameterDirection.InputOutput
                    SqlPrmtDcNo.SqlDbType = SqlDbType.Int
                    SqlPrmtsdcNo.Direction = ParameterDirection.InputOutput
                    SqlPrmtsdcNo.SqlDbType = SqlDbType.Int

                    SqlCmd.ExecuteNonQuery()
                    ' For "New", both numbers come back from rDcOutHdrSave. Otherwise the
                    ' request's own numbers are kept, and the existing detail rows are deleted so
                    ' that the loop below can insert the full current set.
                    If Trim(.Item("OpType")) = "New" Then
                        lngOutNo = CLng(SqlPrmtDcNo.Value)
                        sldcoutno = CLng(SqlPrmtsdcNo.Value)
                    Else
                        lngOutNo = Val(.Item("DcOutNo"))
                        sldcoutno = Val(.Item("SDcoutNo"))

                        SqlCmd = New SqlCommand
                        SqlPrmt = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "rDcOutDtlDel"
                            .Transaction = trn
                            .CommandType = CommandType.StoredProcedure
                        End With

                        SqlPrmt = SqlCmd.Parameters.Add("@DcOutNo", Val(lngOutNo))
                        SqlCmd.ExecuteNonQuery()
                    End If
                End With

                ' Item rows are saved only when the request carries more than one table, and the
                ' table is then looked up by the name tblDcOutDtl.
                If dsDcOut.Tables.Count > 1 Then
                    With dsDcOut.Tables("tblDcOutDtl")
                        For i = 0 To .Rows.Count - 1

                            SqlCmd = New SqlCommand
                            SqlPrmt = New SqlParameter
                            With SqlCmd
                                .Connection = SqlCon
                                .CommandText = "rDcOutDtlSave"
                                .Transaction = trn
                                .CommandType = CommandType.StoredProcedure
                            End With


                            SqlPrmt = SqlCmd.Parameters.Add("@DcOutNo", Val(lngOutNo))
                            SqlPrmt = SqlCmd.Parameters.Add("@OutSno", Val(.Rows(i)("OutSno")))
                            SqlPrmt = SqlCmd.Parameters.Add("@ItemType", Trim(.Rows(i)("ItemType")))
                            SqlPrmt = SqlCmd.Parameters.Add("@ItemDesc", Trim(.Rows(i)("ItemDesc")))
                            SqlPrmt = SqlCmd.Parameters.Add("@nQty", Val(.Rows(i)("nQty")))
                            SqlPrmt = SqlCmd.Parameters.Add("@Unit", Trim(.Rows(i)("Unit")))
                            SqlPrmt = SqlCmd.Parameters.Add("@RetQty", Val(.Rows(i)("RetQty")))
                            SqlPrmt = SqlCmd.Parameters.Add("@Rate", Val(.Rows(i)("Rate")))
                            SqlPrmt = SqlCmd.Parameters.Add("@insno", Val(.Rows(i)("insno")))

                            SqlCmd.ExecuteNonQuery()

                        Next
                    End With


                End If
            End If

            trn.Commit()
            ' The value returned is SDcoutNo, not DcOutNo. For a request with no tables, nothing
            ' is saved, the empty transaction commits, and "0" is returned.
            strret = CStr(sldcoutno)


        Catch myerror As SqlException
            ' SqlTransaction.Connection becomes Nothing once the transaction is committed or
            ' rolled back, so a rollback is attempted only while the transaction is still active.
            ' Only SqlException is caught here.
            If trn IsNot Nothing AndAlso trn.Connection IsNot Nothing Then trn.Rollback()
            ' The exception's message is not passed back; callers receive only the word "Error".
            strret = "Error"
        Finally
            DisposeConnect()
        End Try
        Return strret

    End Function


End Class
