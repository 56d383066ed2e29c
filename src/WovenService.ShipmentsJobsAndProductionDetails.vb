Imports System.Web.Services
Imports System.Web.Services.WebService
Imports System.Web.Services.WebMethodAttribute
Imports System.Web.Services.WebServiceAttribute
Imports System.Web.Services.WebServiceBindingAttribute
Imports System.Web
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Shipment"

    ''' <summary>
    ''' Saves a shipment header and its lines in one transaction. The result is the shipment number
    ''' as text, or the bare SQL error text on a SqlException, with no "~" added. For any OpType
    ''' other than New, KShipUpdate runs with Type 0 before the header procedure. Unless the OpType
    ''' is Delete, it runs again with Type 1 after the lines are saved.
    ''' </summary>
    <WebMethod(Description:="Sample Save")> _
   Public Function kShipmentSave(ByVal xmlDoc As XmlDocument) As String

        Const cThisFunctionName As String = "kShipmentSave"
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        Dim dsShip As New DataSet("tblShip")
        Dim i As Integer, flag As Integer, stkID As Integer
        dsShip = RetDataSet(xmlDoc)
        ' MakeConnect and BeginTransaction run before the Try, so a failure in either reaches the
        ' caller without the Finally cleanup.
        Call MakeConnect()


        sqlTran = SqlCon.BeginTransaction()
        Try
            ' An empty data set saves nothing, the empty transaction is committed, and the result
            ' is Nothing.
            If dsShip.Tables.Count = 0 Then
            Else
                SqlCmnd = New SqlCommand
                SqlparaD = New SqlParameter
                With SqlCmnd
                    .Connection = SqlCon
                    .CommandText = "kShiphdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim tblHdr As DataRow = dsShip.Tables("tblShipHdr").Rows(0)

                ' OpType must be present in the header row: Trim needs a String, and a DBNull
                ' value cannot be converted to one.
                If Trim(tblHdr("OpType")) <> "New" Then
                    ' For an edit or delete, the shipment number comes from the XML, and the Type
                    ' 0 call runs on it inside the same transaction before anything is rewritten.
                    stkID = Val(tblHdr("ShipNo"))
                    Call KShipUpdate(stkID, 0)

                End If

                ' For a New shipment sent with ShipNo 0, the number the procedure writes back (say
                ' 215) is read after ExecuteNonQuery and keys every line.
                Dim paraH As SqlParameter = SqlCmnd.Parameters.Add("@ShipNo", Val(tblHdr("ShipNo")))
                paraH.Direction = ParameterDirection.InputOutput
                paraH.SqlDbType = SqlDbType.Int
                SqlparaD = SqlCmnd.Parameters.Add("@EntryDt", tblHdr("EntryDt"))
                SqlparaD = SqlCmnd.Parameters.Add("@InvDt", tblHdr("InvDt"))
                SqlparaD = SqlCmnd.Parameters.Add("@CompanyID", Val(tblHdr("CompanyID")))
                SqlparaD = SqlCmnd.Parameters.Add("@BuyerID", Val(tblHdr("BuyerID")))
                SqlparaD = SqlCmnd.Parameters.Add("@InvNo", Trim(tblHdr("InvNo")))
                SqlparaD = SqlCmnd.Parameters.Add("@InvID", Val(tblHdr("InvID")))
                SqlparaD = SqlCmnd.Parameters.Add("@Remarks", Trim(tblHdr("Remarks")))
                SqlparaD = SqlCmnd.Parameters.Add("@OpType", Trim(tblHdr("OpType")))
                SqlCmnd.ExecuteNonQuery()
                If Trim(tblHdr("OpType")) = "New" Then stkID = paraH.Value

                tblHdr = Nothing
                'Update the Detail Table 

                Try
                    ' Delete skips kShipDtlsave entirely, so no lines are sent for a deleted
                    ' shipment.
                    If Trim(dsShip.Tables("tblShipHdr").Rows(0).Item("OpType")) <> "Delete" Then

                        Dim tblDet As DataTable
                        ' If tblShipDtl is absent, the NullReferenceException is swallowed by the
                        ' empty Catch below, and the header still commits.
                        If dsShip.Tables("tblShipDtl").Rows.Count <> 0 Then
                            tblDet = dsShip.Tables("tblShipDtl")
                            Dim tblRowCount As Integer = tblDet.Rows.Count - 1
                            For i = 0 To tblRowCount
                                SqlCmnd = New SqlCommand
                                SqlparaD = New SqlParameter
                                With SqlCmnd
                                    .Connection = SqlCon
                                    .CommandText = "kShipDtlsave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Each line gets stkID, which is either the number returned for a
                                ' new shipment or the one the caller sent.
                                SqlparaD = SqlCmnd.Parameters.Add("@ShipNo", Val(stkID))
                                SqlparaD = SqlCmnd.Parameters.Add("@OrderID", Val(tblDet.Rows(i).Item("OrderID")))
                                SqlparaD = SqlCmnd.Parameters.Add("@Color", Trim(tblDet.Rows(i).Item("Color")))
                                SqlparaD = SqlCmnd.Parameters.Add("@CountryID", Val(tblDet.Rows(i).Item("CountryID")))
                                SqlparaD = SqlCmnd.Parameters.Add("@Dest", Trim(tblDet.Rows(i).Item("Dest")))
                                SqlparaD = SqlCmnd.Parameters.Add("@SMode", Trim(tblDet.Rows(i).Item("SMode")))
                                SqlparaD = SqlCmnd.Parameters.Add("@ShipQty", Val(tblDet.Rows(i).Item("ShipQty")))
                                SqlparaD = SqlCmnd.Parameters.Add("@Rate", Val(tblDet.Rows(i).Item("Rate")))
                                SqlparaD = SqlCmnd.Parameters.Add("@ShipDt", Trim(tblDet.Rows(i).Item("ShipDt")))
                                SqlparaD = SqlCmnd.Parameters.Add("@ShipType", Trim(tblDet.Rows(i).Item("ShipType")))
                                SqlparaD = SqlCmnd.Parameters.Add("@Remarks", Trim(tblDet.Rows(i).Item("Remarks")))
                                SqlparaD = SqlCmnd.Parameters.Add("@SLNo", Val(tblDet.Rows(i).Item("SLNO")))
                                ' Amount is sent as given after Val; it is not computed here from
                                ' ShipQty and Rate.
                                SqlparaD = SqlCmnd.Parameters.Add("@Amount", Val(tblDet.Rows(i).Item("Amount")))
                                SqlparaD = SqlCmnd.Parameters.Add("@OpType", Trim(tblDet.Rows(i).Item("OpType")))
                                SqlparaD = SqlCmnd.Parameters.Add("@Rowtype", Val(tblDet.Rows(i).Item("RowType")))
                                ' A SqlException on any line rolls back the Type 0 call, the
                                ' header and every earlier line.
                                SqlCmnd.ExecuteNonQuery()

                            Next
                            tblDet = Nothing
                        End If
                    End If
                Catch ex As NullReferenceException
                End Try
                ' Example sequences: Edit gives Type 0, header, lines, Type 1. Delete gives Type 0
                ' and the header only. New gives header, lines, Type 1.
                If Trim(dsShip.Tables("tblShipHdr").Rows(0).Item("OpType")) <> "Delete" Then Call KShipUpdate(stkID, 1)

                ' The Integer is converted to the String result, e.g. 215 returns "215".
                kShipmentSave = stkID
            End If
            sqlTran.Commit()

        Catch ex As SqlException
            ' KShipUpdate enlists in this same shared sqlTran, so a failure inside it is rolled
            ' back here too.
            sqlTran.Rollback()
            kShipmentSave = ex.Message
        Finally
            SqlCmnd = Nothing
            sqlTran = Nothing
            SqlparaD = Nothing
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Runs the KShipUpdate procedure on the shared SqlCon and sqlTran. It neither connects nor
    ''' commits, so it works only while a caller such as kShipmentSave holds both open. A
    ''' SqlException is rethrown so that the caller's handler can roll back. It returns True only
    ''' when the procedure ran.
    ''' </summary>
    Public Function KShipUpdate(ByVal lngPoNO As Long, ByVal Type As Integer) As Boolean
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "KShipUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@ShipNO", Val(lngPoNO))
            SqlparaD = SqlCmnd.Parameters.Add("@Type", Val(Type))
            SqlCmnd.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads one shipment through the kShipEdit procedure and returns it as XML, with no
    ''' transaction. Fill without a table name names the result sets Table, Table1 and so on, so
    ''' their order is what tells them apart.
    ''' </summary>
    <WebMethod(Description:="Shipment Edit")> _
    Public Function KShipEdit(ByVal lngShipNo As Integer) As XmlDocument
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "kShipEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@ShipNo", Val(lngShipNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmnd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc

        Catch ex As Exception
            ' Errors are rethrown after Finally releases the connection, so the caller sees the
            ' exception rather than Nothing.
            Throw
        Finally
            Call DisposeConnect()
        End Try

    End Function

#End Region


#Region "jobSave"
    ''' <summary>
    ''' Saves each row of tblJobDtl with its own kJobDtlSave call inside one transaction. There is
    ''' no header row: job and sample numbers come from each line. On success the result is never
    ''' assigned, so the caller receives Nothing; on a SqlException it receives the error text.
    ''' </summary>
    <WebMethod(Description:="Sample Save")> _
   Public Function kJobSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        Dim dsMain As New DataSet("tblJob"), i As Integer, stkID As Long
        dsMain = RetDataSet(xmlDoc)
        Call MakeConnect()

        sqlTran = SqlCon.BeginTransaction()
        Try
            ' There is no inner Catch here, so XML without a tblJobDtl table raises a
            ' NullReferenceException that reaches the caller.
            If dsMain.Tables("tblJobDtl").Rows.Count = 0 Then
            Else

                Dim tblDtl As DataTable
                tblDtl = dsMain.Tables("tblJobDtl")
                Dim tblRowCount As Integer = tblDtl.Rows.Count - 1
                For i = 0 To tblRowCount
                    SqlCmnd = New SqlCommand
                    SqlparaD = New SqlParameter
                    With SqlCmnd
                        .Connection = SqlCon
                        .CommandText = "kJobDtlSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' Column lookup by name ignores case when only one column matches, so "jobNo"
                    ' finds a JobNo column.
                    SqlparaD = SqlCmnd.Parameters.Add("@JobNo", Val(tblDtl.Rows(i).Item("jobNo")))
                    SqlparaD = SqlCmnd.Parameters.Add("@SampNo", Val(tblDtl.Rows(i).Item("SampNo")))
                    SqlparaD = SqlCmnd.Parameters.Add("@userID", Val(tblDtl.Rows(i).Item("UserID")))
                    SqlparaD = SqlCmnd.Parameters.Add("@SLNo", Val(tblDtl.Rows(i).Item("SLNo")))
                    SqlparaD = SqlCmnd.Parameters.Add("@ProcDetails", Trim(tblDtl.Rows(i).Item("ProcDetails")))
                    SqlparaD = SqlCmnd.Parameters.Add("@StartFlag", Trim(tblDtl.Rows(i).Item("StartFlag")))
                    ' Dates and times are sent as trimmed text, not as date values.
                    SqlparaD = SqlCmnd.Parameters.Add("@StartDate", Trim(tblDtl.Rows(i).Item("StartDate")))
                    SqlparaD = SqlCmnd.Parameters.Add("@StartTime", Trim(tblDtl.Rows(i).Item("StartTime")))
                    SqlparaD = SqlCmnd.Parameters.Add("@EndFlag", Trim(tblDtl.Rows(i).Item("EndFlag")))
                    SqlparaD = SqlCmnd.Parameters.Add("@EndDate", Trim(tblDtl.Rows(i).Item("EndDate")))
                    SqlparaD = SqlCmnd.Parameters.Add("@EndTime", Trim(tblDtl.Rows(i).Item("EndTime")))
                    SqlparaD = SqlCmnd.Parameters.Add("@Remarks", Trim(tblDtl.Rows(i).Item("Remarks")))
                    SqlparaD = SqlCmnd.Parameters.Add("@OpType", Trim(tblDtl.Rows(i).Item("OpType")))

                    ' A SqlException on any row rolls back every row already saved in this call.
                    SqlCmnd.ExecuteNonQuery()


                Next


                tblDtl = Nothing
            End If
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            kJobSave = ex.Message
        Finally
            SqlCmnd = Nothing
            sqlTran = Nothing
            SqlparaD = Nothing
            Call DisposeConnect()
        End Try

    End Function
#End Region


#Region "sampleSize"

    <WebMethod(Description:="Sample Save")> _
   Public Function kSampleSizeSave(ByVal xmlDoc As XmlDocument, ByVal lngSampNo As Long) As String

        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter

        Dim dsAssort As New DataSet("tblAssort"), i As Integer, flag As Integer, stkID As Integer
        dsAssort = RetDataSet(xmlDoc)
        Call MakeConnect()


        ' The transaction begins before the Try, so a failure to begin it is not turned into an
        ' error message.
        sqlTran = SqlCon.BeginTransaction()
        Try
            If dsAssort.Tables.Count > 0 Then

                SqlCmnd = New SqlCommand
                SqlparaD = New SqlParameter
                With SqlCmnd
                    .Connection = SqlCon
                    .CommandText = "kSampleSizehdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim tblHdr As DataRow = dsAssort.Tables("tblAssortHdr").Rows(0)

                Dim paraH As SqlParameter = SqlCmnd.Parameters.Add("@ProgID", Val(tblHdr("ProgID")))
                paraH.Direction = ParameterDirection.InputOutput
                paraH.SqlDbType = SqlDbType.Int
                SqlparaD = SqlCmnd.Parameters.Add("@EntryDt", tblHdr("EntryDt"))
                SqlparaD = SqlCmnd.Parameters.Add("@BuyerID", Val(tblHdr("BuyerID")))
                ' SampNo goes to the header as trimmed text, while the lines below send it through
                ' Val as a number.
                SqlparaD = SqlCmnd.Parameters.Add("@SampNo", Trim(tblHdr("SampNo")))
                SqlparaD = SqlCmnd.Parameters.Add("@jobNo", Val(tblHdr("JobNo")))
                SqlparaD = SqlCmnd.Parameters.Add("@OpType", Trim(tblHdr("OpType")))

                SqlCmnd.ExecuteNonQuery()

                ' In this single-line If, both statements after Else belong to the Else branch. So
                ' only a non-New operation takes ProgID from the XML and calls SampleSizeUpd with
                ' Type 0; a New one just reads the returned id. Unlike the shipment save, this
                ' Type 0 call comes after the header procedure.
                If Trim(tblHdr("OpType")) = "New" Then stkID = paraH.Value Else stkID = Val(tblHdr("ProgID")) : SampleSizeUpd(stkID, 0)
                tblHdr = Nothing

                ' There is no inner Catch, so a missing tblAssortDtl raises a
                ' NullReferenceException that reaches the caller.
                If dsAssort.Tables("tblAssortDtl").Rows.Count <> 0 Then
                    Dim tblDet As DataTable
                    tblDet = dsAssort.Tables("tblAssortDtl")
                    Dim tblRowCount As Integer = tblDet.Rows.Count - 1
                    For i = 0 To tblRowCount
                        SqlCmnd = New SqlCommand
                        SqlparaD = New SqlParameter
                        With SqlCmnd
                            .Connection = SqlCon
                            .CommandText = "kSampleSizeSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        SqlparaD = SqlCmnd.Parameters.Add("@ProgID", Val(stkID))
                        SqlparaD = SqlCmnd.Parameters.Add("@JobNo", Val(tblDet.Rows(i).Item("jobNo")))
                        SqlparaD = SqlCmnd.Parameters.Add("@SampNo", Val(tblDet.Rows(i).Item("SampNo")))
                        SqlparaD = SqlCmnd.Parameters.Add("@userID", Val(tblDet.Rows(i).Item("UserID")))
                        SqlparaD = SqlCmnd.Parameters.Add("@SLNo", Val(tblDet.Rows(i).Item("SLNo")))
                        SqlparaD = SqlCmnd.Parameters.Add("@Color", Trim(tblDet.Rows(i).Item("Color")))
                        SqlparaD = SqlCmnd.Parameters.Add("@ColorSlNo", Val(tblDet.Rows(i).Item("ColorSlNo")))
                        SqlparaD = SqlCmnd.Parameters.Add("@ASize", Trim(tblDet.Rows(i).Item("ASize")))
                        SqlparaD = SqlCmnd.Parameters.Add("@SizeSlNo", Val(tblDet.Rows(i).Item("SizeSlNo")))
                        SqlparaD = SqlCmnd.Parameters.Add("@FinQty", Val(tblDet.Rows(i).Item("FinQTy")))
                        SqlparaD = SqlCmnd.Parameters.Add("@CompleteOn", Trim(tblDet.Rows(i).Item("completeOn")))
                        SqlparaD = SqlCmnd.Parameters.Add("@CompleteTime", Trim(tblDet.Rows(i).Item("CompleteTime")))
                        SqlparaD = SqlCmnd.Parameters.Add("@Remarks", Trim(tblDet.Rows(i).Item("Remarks")))
                        SqlparaD = SqlCmnd.Parameters.Add("@RowType", Val(tblDet.Rows(i).Item("RowType")))
                        SqlparaD = SqlCmnd.Parameters.Add("@OpType", Trim(tblDet.Rows(i).Item("OpType")))

                        ' Lines are saved even for Delete, since no OpType check guards this loop.
                        SqlCmnd.ExecuteNonQuery()


                    Next


                    tblDet = Nothing
                End If
                ' tblAssorthdr differs from tblAssortHdr only in case, and the lookup ignores case
                ' when one table matches, so the same header row is read. Delete skips the Type 1
                ' call.
                If Trim(dsAssort.Tables("tblAssorthdr").Rows(0)("OpType")) <> "Delete" Then SampleSizeUpd(stkID, 1)

                ' stkID goes through Val and CStr, e.g. 88 gives "88".
                kSampleSizeSave = CStr(Val(stkID))
                ' Commit is inside the If, so when the set has no tables neither Commit nor
                ' Rollback is called and the result is Nothing.
                sqlTran.Commit()
            End If

        Catch ex As SqlException
            sqlTran.Rollback()
            kSampleSizeSave = ex.Message
        Finally
            SqlCmnd = Nothing
            sqlTran = Nothing
            SqlparaD = Nothing
            Call DisposeConnect()
        End Try

    End Function
    Public Function SampleSizeUpd(ByVal lngSampNO As Long, ByVal Type As Integer) As Boolean
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "KSampleSizeUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@ProgNo", Val(lngSampNO))
            SqlparaD = SqlCmnd.Parameters.Add("@Type", Val(Type))
            SqlCmnd.ExecuteNonQuery()
            Return True
        Catch ex As SqlException
            Throw
        End Try
    End Function


#End Region

#Region "production"

    ''' <summary>
    ''' Returns the result sets of bGetProdDtl for one order as XML, named Table, Table1 and so on.
    ''' Nothing is written and no transaction is opened.
    ''' </summary>
    <WebMethod(Description:="Get Production Details")> _
    Public Function GetProdDet(ByVal lngOrderID As Integer) As XmlDocument
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "bGetProdDtl"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlDataAdap = New SqlDataAdapter(SqlCmnd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc

        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Get Production Details")> _
        Public Function GetProdLOT(ByVal lngWONO As Integer) As XmlDocument
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "KWOLOT"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@WONO", Val(lngWONO))
            SqlDataAdap = New SqlDataAdapter(SqlCmnd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc

        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result sets of KCMTRET for one order as XML. Errors are rethrown after Finally
    ''' releases the connection.
    ''' </summary>
    <WebMethod(Description:="Get CMT")> _
        Public Function GetCMT(ByVal lngOrderID As Integer) As XmlDocument
        Dim SqlCmnd As SqlCommand
        Dim SqlparaD As SqlParameter = New SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Try
            SqlCmnd = New SqlCommand
            SqlparaD = New SqlParameter
            With SqlCmnd
                .Connection = SqlCon
                .CommandText = "KCMTRET"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlparaD = SqlCmnd.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlDataAdap = New SqlDataAdapter(SqlCmnd)
            SqlDataAdap.Fill(DS)

            Dim xmlDoc = New XmlDocument()
            xmlDoc = GetXMLDoc(DS)

            Return xmlDoc

        Catch ex As Exception
            Throw
        Finally
            Call DisposeConnect()
        End Try
    End Function


#End Region


End Class
