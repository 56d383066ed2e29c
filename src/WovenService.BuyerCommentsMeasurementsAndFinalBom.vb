' Web methods that move order data between callers and SQL Server as XML: endorsement report rows,
' buyer comment headers and details, measurement grids, colour-size details and bill-of-material
' fabric and trim rows. Reading methods fill a DataSet through a stored procedure or an ad hoc
' query and return it as an XmlDocument. Saving methods turn the incoming document into a DataSet
' and pass each row to a stored procedure. Every method opens the class-level SqlCon with
' MakeConnect and releases it with DisposeConnect, and several reuse the class-level DS and
' SqlDataAdap. Edit saves send one delete call before rewriting the rows, and only bFBomSave wraps
' its writes in a transaction.
Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " WebServices "

#Region "Cls_Settings"

#End Region

#Region "Endorsment Requirement Report"

    ''' <summary>
    ''' Runs bDocReqRpt for one document and returns every result set as XML through GetXMLDoc. The
    ''' id goes through Val, so it reaches the procedure as a Double. On any exception the
    ''' connection is closed and the function ends without a Return, so the caller gets Nothing
    ''' rather than an error.
    ''' </summary>
    <WebMethod(Description:="Endorsment Details To Get")> _
    Public Function bEndorsReqRpt(ByVal lngDocId As Long) As XmlDocument

        Dim SqlCmd As New SqlCommand
        Dim FPrm As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            FPrm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bDocReqRpt"
                .CommandType = CommandType.StoredProcedure
                FPrm = .Parameters.Add("@DocId", CObj(Val(lngDocId)))
            End With
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML conversion, because GetXMLDoc works only
            ' on the filled in-memory DataSet.
            Call DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Call DisposeConnect()
        End Try

    End Function

#End Region

#Region " Buyer Order Save"

    ''' <summary>
    ''' Saves one buyer comment: a header row from tblCommentHdr through zBuyerCmntsHdr, then every
    ''' row of tblCommentDtl through zBuyerCmntsDtl under the header's comment number. Returns that
    ''' number as text on success, the exception message on failure, and Nothing when the converted
    ''' DataSet has no tables. The calls are not enlisted in a transaction, so rows written before a
    ''' failure stay written.
    ''' </summary>
    <WebMethod(Description:="Buyer Order Save,Edit And Delete")> _
    Public Function zBuyerOrderCmnt(ByVal XmlDoc As XmlDocument) As String

        Dim strAdded As String
        Dim SqlCmd As SqlCommand
        Dim FPrm As New SqlParameter
        Dim ds As New DataSet
        Dim SqlCmd1 As SqlCommand
        Dim FPrm1 As New SqlParameter
        ds = cnvtToDs(XmlDoc)
        Call MakeConnect()
        ' Comment number shared by the header call and all detail calls. For a new header it comes
        ' from the output parameter.
        Dim LngValueOf_CommnetNo As Integer
        Dim intStatus As Integer
        Dim Integer1 As Integer
        Try
            If ds.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                FPrm = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "zBuyerCmntsHdr"
                    .CommandType = CommandType.StoredProcedure
                End With
                With ds.Tables("tblCommentHdr").Rows(0)
                    ' @CommentNo is InputOutput and typed Int so the procedure can hand back a
                    ' number for a new header. For example, a New header sent with CommentNo 0
                    ' ends up with whatever integer the procedure writes into the parameter.
                    FPrm = SqlCmd.Parameters.Add("@CommentNo", CObj(Val(.Item("CommentNo"))))
                    FPrm.Direction = ParameterDirection.InputOutput
                    FPrm.SqlDbType = SqlDbType.Int
                    SqlCmd.Parameters.Add("@CommentDt", Trim(CStr(.Item("CommentDt"))))
                    SqlCmd.Parameters.Add("@GarmentId", CObj(Val(.Item("GarmentId"))))
                    SqlCmd.Parameters.Add("@SeasonId", CObj(Val(.Item("SeasonId"))))
                    SqlCmd.Parameters.Add("@OrderNo", Trim(CStr(.Item("OrderNo"))))
                    SqlCmd.Parameters.Add("@Style", Trim(CStr(.Item("Style"))))
                    SqlCmd.Parameters.Add("@ArtNo", Trim(CStr(.Item("ArtNo"))))
                    SqlCmd.Parameters.Add("@Type", .Item("Type"))
                    SqlCmd.Parameters.Add("@CompanyId", CObj(Val(.Item("CompanyId"))))
                    SqlCmd.Parameters.Add("@BuyerId", CObj(Val(.Item("BuyerId"))))
                    SqlCmd.Parameters.Add("@Refer", Trim(CStr(.Item("Refer"))))
                    SqlCmd.Parameters.Add("@OpType", Trim(CStr(.Item("OpType"))))
                    SqlCmd.ExecuteNonQuery()
                    ' Only the trimmed string New reads the output value. Edit or any other OpType
                    ' keeps the number sent in the row, so CommentNo "15" gives 15.
                    If Trim(CStr(.Item("OpType"))) = "New" Then
                        LngValueOf_CommnetNo = CInt(FPrm.Value)
                    Else
                        LngValueOf_CommnetNo = CInt(Val(.Item("CommentNo")))
                    End If
                End With

                ' For an Edit, the first detail row's values are sent once with OpType Delete
                ' before the rows are re-sent. Integer1 is still 0 here, so row 0 is used, and an
                ' empty tblCommentDtl throws, which returns the exception message. This test
                ' compares the raw value without trimming, unlike the New test above.
                If ds.Tables("tblCommentHdr").Rows(0)("OpType") = "Edit" Then
                    With ds.Tables("tblCommentDtl").Rows(Integer1)

                        SqlCmd = New SqlCommand
                        FPrm = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "zBuyerCmntsDtl"
                            .CommandType = CommandType.StoredProcedure
                        End With
                        FPrm = SqlCmd.Parameters.Add("@CommentNo", CObj(LngValueOf_CommnetNo))
                        FPrm = SqlCmd.Parameters.Add("@TrackId", CObj(Val(.Item("TrackId"))))
                        FPrm = SqlCmd.Parameters.Add("@CommentDt", Trim(CStr(.Item("CommentDt"))))
                        FPrm = SqlCmd.Parameters.Add("@SubmitDt", Trim(CStr(.Item("SubmitDt"))))
                        FPrm = SqlCmd.Parameters.Add("@AppDt", Trim(CStr(.Item("AppDt"))))
                        FPrm = SqlCmd.Parameters.Add("@Comments", Trim(CStr(.Item("Comments"))))
                        FPrm = SqlCmd.Parameters.Add("@Remarks", Trim(CStr(.Item("Remarks"))))
                        FPrm = SqlCmd.Parameters.Add("@OpType", "Delete")
                        SqlCmd.ExecuteNonQuery()
                    End With
                End If
                ' Each detail row carries its own OpType, so the procedure acts on each row
                ' separately. For a non-Edit save with zero rows the loop body never runs and the
                ' header number is still returned.
                For Integer1 = 0 To ds.Tables("tblCommentDtl").Rows.Count - 1
                    With ds.Tables("tblCommentDtl").Rows(Integer1)
                        SqlCmd = New SqlCommand
                        FPrm = New SqlParameter
                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "zBuyerCmntsDtl"
                            .CommandType = CommandType.StoredProcedure
                        End With
                        FPrm = SqlCmd.Parameters.Add("@CommentNo", CObj(LngValueOf_CommnetNo))
                        FPrm = SqlCmd.Parameters.Add("@TrackId", CObj(Val(.Item("TrackId"))))
                        FPrm = SqlCmd.Parameters.Add("@CommentDt", Trim(CStr(.Item("CommentDt"))))
                        FPrm = SqlCmd.Parameters.Add("@SubmitDt", Trim(CStr(.Item("SubmitDt"))))
                        FPrm = SqlCmd.Parameters.Add("@AppDt", Trim(CStr(.Item("AppDt"))))
                        FPrm = SqlCmd.Parameters.Add("@Comments", Trim(CStr(.Item("Comments"))))
                        FPrm = SqlCmd.Parameters.Add("@Remarks", Trim(CStr(.Item("Remarks"))))
                        FPrm = SqlCmd.Parameters.Add("@OpType", Trim(CStr(.Item("OpType"))))
                        SqlCmd.ExecuteNonQuery()

                    End With
                Next
                ' The Integer converts implicitly to String, and this text is the success result.
                strAdded = LngValueOf_CommnetNo
            End If

        Catch OExcept As Exception
            strAdded = OExcept.Message
        Finally
            Call DisposeConnect()
        End Try
        Return strAdded

    End Function

#End Region

#Region " Retrieves DataSet From Buyer Commnt's"

    ''' <summary>
    ''' Reads one comment as two tables in a DataSet named BuyerRet, so the XML root is BuyerRet
    ''' with Header and Details elements. Header joins the buyer, garment and season names to the
    ''' comment header, and Details joins track names to the detail rows. There is no Catch: the
    ''' Finally closes the connection and any error reaches the caller.
    ''' </summary>
    <WebMethod(Description:="Buyer Comments Retrive")> _
    Public Function BuyerCmntRet(ByVal IntCommentNo As Integer) As XmlDocument
        Dim ds As New DataSet("BuyerRet")
        Call MakeConnect()
        Try
        Dim sql As String
        sql = " Select B.Buyer,B.BuyerId,G.Garment,G.GarmentId,S.Season,S.SeasonId " _
        & "From tblBuyerMst B,tblGarmentMst G,tblSeasonMst S ,tblCommentHdr H " _
        & " Where B.BuyerId = H.BuyerId And G.GarmentId = H.GarmentId And S.SeasonId = H.SeasonId And H.CommentNo =" & IntCommentNo

        SqlDataAdap = New SqlDataAdapter(sql, SqlCon)
        SqlDataAdap.Fill(ds, "Header")
        ' Style 103 formats the three dates as dd/mm/yyyy strings, and details come back in SlNo
        ' order.
        sql = " Select T.TrackName,T.TrackId,Convert(varchar(10),C.CommentDt,103) As CommentDt, "
        sql = sql & " Convert(varchar(10),C.SubmitDt,103) As SubmitDt, Convert(varchar(10),C.AppDt,103) As AppDt, C.Comments as Comments,C.Remarks"
        sql = sql & " From tblTrackMst T,tblCommentDtl C Where T.TrackId = C.TrackId And C.CommentNo =" & IntCommentNo & " Order By SlNo"
        SqlDataAdap = New SqlDataAdapter(sql, SqlCon)
        SqlDataAdap.Fill(ds, "Details")

        Finally
            Call DisposeConnect()
        End Try
        Dim XmlDoc As New XmlDocument
        XmlDoc.LoadXml(ds.GetXml)
        Return XmlDoc
    End Function

#End Region

#Region " Measurement Save "

    ''' <summary>
    ''' Saves measurement cells from the Measurement table of the converted document through
    ''' kMeasurementSave, one call per row. When row 0 has OpType Edit, row 0's keys are first sent
    ''' with OpType Delete, then every row, row 0 included, is sent with its own OpType. A
    ''' successful save returns Nothing, since the function value is assigned only in the handler.
    ''' </summary>
    <WebMethod(Description:="Measurement Save")> _
        Public Function MeasurementSave(ByVal xmlDoc As XmlDocument, ByVal GetFilePathName As String) As String

        Dim SqlCmd As SqlCommand
        Dim FPrm As New SqlParameter
        Dim Integer1 As Integer
        Dim LngTransId, lngValue As Long
        Dim DSMeasurement As New DataSet("Measurement")
        DSMeasurement = RetDataSet(xmlDoc)
        Call MakeConnect()
        Try
            ' An empty table writes nothing. A missing Measurement table raises
            ' NullReferenceException, which is caught below and returned as the message. SQL errors
            ' are not caught and reach the caller.
            If DSMeasurement.Tables("Measurement").Rows.Count = 0 Then
            Else
                ' The Edit test looks only at row 0 and compares without trimming, so an Edit on
                ' any other row does not trigger the delete.
                If DSMeasurement.Tables("Measurement").Rows(0)("OpType") = "Edit" Then
                    With DSMeasurement.Tables("Measurement").Rows(0)
                        SqlCmd = New SqlCommand
                        FPrm = New SqlParameter
                        SqlCmd.Connection = SqlCon
                        SqlCmd.CommandText = "kMeasurementSave"
                        SqlCmd.CommandType = CommandType.StoredProcedure
                        FPrm = SqlCmd.Parameters.Add("@OrderID", CObj(Val(.Item("OrderID"))))
                        FPrm = SqlCmd.Parameters.Add("@GarmentID", CObj(Val(.Item("GarmentID"))))
                        FPrm = SqlCmd.Parameters.Add("@ComponentID", CObj(Val(.Item("ComponentID"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeCaption", Trim(CStr(.Item("SizeCaption"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeText", Trim(CStr(.Item("SizeText"))))
                        FPrm = SqlCmd.Parameters.Add("@RowSlno", CObj(Val(.Item("RowSlno"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeSlno", CObj(Val(.Item("SizeSlno"))))
                        FPrm = SqlCmd.Parameters.Add("@WashType", Trim(CStr(.Item("WashType"))))
                        FPrm = SqlCmd.Parameters.Add("@OpType", "Delete")
                        SqlCmd.ExecuteNonQuery()
                    End With
                End If

                ' Each row gets a fresh command because parameters are added per call; reusing one
                ' command would stack a second set of the same parameter names.
                With DSMeasurement.Tables("Measurement")
                    For Integer1 = 0 To .Rows.Count - 1
                        SqlCmd = New SqlCommand
                        FPrm = New SqlParameter
                        SqlCmd.Connection = SqlCon
                        SqlCmd.CommandText = "kMeasurementSave"
                        SqlCmd.CommandType = CommandType.StoredProcedure
                        FPrm = SqlCmd.Parameters.Add("@OrderID", CObj(Val(.Rows(Integer1).Item("OrderID"))))
                        FPrm = SqlCmd.Parameters.Add("@GarmentID", CObj(Val(.Rows(Integer1).Item("GarmentID"))))
                        FPrm = SqlCmd.Parameters.Add("@ComponentID", CObj(Val(.Rows(Integer1).Item("ComponentID"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeCaption", Trim(CStr(.Rows(Integer1).Item("SizeCaption"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeText", Trim(CStr(.Rows(Integer1).Item("SizeText"))))
                        FPrm = SqlCmd.Parameters.Add("@RowSlno", CObj(Val(.Rows(Integer1).Item("RowSlno"))))
                        FPrm = SqlCmd.Parameters.Add("@SizeSlno", CObj(Val(.Rows(Integer1).Item("SizeSlno"))))
                        FPrm = SqlCmd.Parameters.Add("@WashType", Trim(CStr(.Rows(Integer1).Item("WashType"))))
                        FPrm = SqlCmd.Parameters.Add("@OpType", Trim(CStr(.Rows(Integer1).Item("OpType"))))
                        SqlCmd.ExecuteNonQuery()
                    Next
                End With
            End If
        Catch NullVal As NullReferenceException
            MeasurementSave = NullVal.Message
        Finally
            Call DisposeConnect()
        End Try

    End Function

#End Region

#Region " Measurement Retrival "

    ''' <summary>
    ''' Returns three tables for one order. tblAssortSize holds the order's distinct sizes in
    ''' SizeSlno order, tblRowSize holds its distinct measurement rows with component names, and
    ''' tblMeasurementRet holds every measurement cell ordered by row then size. A caller can
    ''' therefore place each cell by its RowSlno and SizeSlno. On error the connection is closed and
    ''' Nothing is returned.
    ''' </summary>
    <WebMethod(Description:="Measurement Details To Get")> _
    Public Function MeasurementRet(ByVal lngOrderID As Integer, ByVal lngGarmentId As Integer, ByVal strtype As String) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim FPrm As New SqlParameter
        DS = New DataSet
        MakeConnect()

        Dim strWash As String
        Try

            ' Only the exact string BWASH selects WashType B; any other value, including lower
            ' case or empty, selects A. The filter applies to both measurement queries but not to
            ' the size list.
            If strtype = "BWASH" Then
                strWash = " And M.WashType='B' "
            Else
                strWash = " And M.WashType='A'"
            End If
            ' Val turns the order id into a Double whose text is a plain number, so 1024 appears
            ' as 1024 in the SQL.
            Dim strSql As String = " Select Distinct Asize,SizeSlno from tblAssortDtl Where OrderID=" & Val(lngOrderID) & " Order by SizeSlno"

            SqlDataAdap = New SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblAssortSize")

            strSql = "Select Distinct RowSlNo,C.ComponentId,C.Component,M.WashType from tblMeasurementDtl M,tblComponentMst C " _
                   & "where OrderID =" & Val(lngOrderID) & " And C.ComponentID=M.ComponentID " & strWash & " Order by RowSlno "
            SqlDataAdap = New SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblRowSize")
            strSql = "Select * from tblMeasurementDtl M,tblComponentMst C " _
                    & "Where OrderId=" & Val(lngOrderID) & "  And C.ComponentID = M.ComponentID " & strWash & " Order by RowSlno,SizeSlno "
            SqlDataAdap = New SqlDataAdapter(strSql, SqlCon)
            SqlDataAdap.Fill(DS, "tblMeasurementRet")

            Call DisposeConnect()

            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc

        Catch oExcept As Exception
            Call DisposeConnect()
        End Try

    End Function

#End Region

#Region " Color Size "

    ''' <summary>
    ''' Runs rGetColorSizeProcess with the order id and trimmed type and returns all its result sets
    ''' as XML. Only SqlException is caught: its message goes to debug output and the caller gets
    ''' Nothing, while other exceptions propagate. The Finally closes the connection on every path,
    ''' including after the Return.
    ''' </summary>
    <WebMethod(Description:="To Get ColorSizeDet")> _
     Public Function ToGetColorSizeDet(ByVal lngOrderId As Long, ByVal strType As String) As XmlDocument

        Dim sqlcmd As New SqlCommand
        Dim sqlparam As New SqlParameter
        Dim SqlDs As New DataSet
        Try
            MakeConnect()
            With sqlcmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rGetColorSizeProcess"
                .Connection = SqlCon
            End With
            sqlparam = sqlcmd.Parameters.Add("@OrderId", CObj(Val(lngOrderId)))
            sqlparam = sqlcmd.Parameters.Add("@Type", CObj(Trim(strType)))
            SqlDataAdap = New SqlDataAdapter(sqlcmd)
            SqlDataAdap.Fill(SqlDs)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(SqlDs)
            Return XmlDoc
        Catch SqlException As SqlException
            System.Diagnostics.Debug.Write(SqlException.Message)
        Finally
            Call DisposeConnect()
        End Try

    End Function

#End Region

#Region "Bill Of Material Ret"

    ''' <summary>
    ''' Runs bFBomRet twice for one work order, with OpType F filling tblBomFabricDtl and T filling
    ''' tblBomTrimDtl. These are the table names bFBomSave looks for, so the returned document can
    ''' be edited and posted back. Errors close the connection and return Nothing.
    ''' </summary>
    <WebMethod(Description:="Bill of Material dtl To Get")> _
    Public Function FBomDtlRet(ByVal lngWono As Long) As XmlDocument

        Dim SqlCmd As SqlCommand
        Dim FPrm As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            FPrm = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bFBomRet"
                .CommandType = CommandType.StoredProcedure
                FPrm = .Parameters.Add("@WoNo", CObj(Val(lngWono)))
                FPrm = .Parameters.Add("@OpType", CObj("F"))
            End With

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS, "tblBomFabricDtl")

            ' The same command is reused, so its parameters are cleared first; without this it
            ' would carry two @WoNo and two @OpType parameters.
            SqlCmd.Parameters.Clear()
            FPrm = New SqlParameter
            FPrm = SqlCmd.Parameters.Add("@WoNo", CObj(Val(lngWono)))
            FPrm = SqlCmd.Parameters.Add("@OpType", CObj("T"))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS, "tblBomTrimDtl")

            Call DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Call DisposeConnect()
        End Try

    End Function

#End Region

#Region " Final Bill of Material Updation "

    ''' <summary>
    ''' Updates actual consumption, total quantity and status for fabric rows through bFBOMFabUpd
    ''' and trim rows through bFBOMTrimUpd, keyed by work order and BomSlno. All calls share one
    ''' transaction that commits only after both tables are processed. A failure on any row
    ''' therefore rolls back every row and returns the exception message, while success returns
    ''' Nothing.
    ''' </summary>
    <WebMethod(Description:="Final Bill of Material Updation")> _
    Public Function bFBomSave(ByVal XmlDoc As XmlDocument) As String

        Dim ds As New DataSet
        ds = cnvtToDs(XmlDoc)
        Dim Cmd As SqlCommand
        Dim Prm As SqlParameter
        Dim Integer2 As Integer
        Dim lng1 As Long
        Dim lngValue, strAdded As String
        Dim SqlTrans As SqlTransaction

        Try
            Call MakeConnect()
            SqlTrans = SqlCon.BeginTransaction

            If ds.Tables.Count <> 0 Then

                ' Collects the table names into one comma-separated string, such as
                ' tblBomFabricDtl,tblBomTrimDtl. The case-insensitive InStr tests below decide
                ' which tables are present, so either table may be absent.
                For Integer2 = 0 To ds.Tables.Count - 1
                    lngValue = lngValue & ds.Tables(Integer2).ToString & ","
                Next
                If InStr(LCase(lngValue), "tblbomfabricdtl") > 0 Then
                    For lng1 = 0 To CLng(ds.Tables("tblBomFabricDtl").Rows.Count - 1)
                        With ds.Tables("tblBomFabricDtl").Rows(lng1)
                            Cmd = New SqlCommand
                            Prm = New SqlParameter
                            With Cmd
                                .Connection = SqlCon
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "bFBOMFabUpd"
                                ' A command on a connection with an open transaction must carry
                                ' that transaction, or ADO.NET refuses to execute it.
                                .Transaction = SqlTrans
                            End With
                            Prm = Cmd.Parameters.Add("@Wono", CObj(Val(.Item("Wono"))))
                            Prm = Cmd.Parameters.Add("@ActCons", CObj(Val(.Item("ActCons"))))
                            Prm = Cmd.Parameters.Add("@ActTotQty", CObj(Val(.Item("ActTotQty"))))
                            Prm = Cmd.Parameters.Add("@BomSlno", CObj(Val(.Item("BomSlno"))))
                            Prm = Cmd.Parameters.Add("@Status", Trim(CStr(.Item("Status"))))
                            Cmd.ExecuteNonQuery()
                        End With
                    Next
                End If

                If InStr(LCase(lngValue), "tblbomtrimdtl") > 0 Then
                    For lng1 = 0 To CLng(ds.Tables("tblBomTrimDtl").Rows.Count - 1)
                        With ds.Tables("tblBomTrimDtl").Rows(lng1)
                            Cmd = New SqlCommand
                            Prm = New SqlParameter
                            With Cmd
                                .Connection = SqlCon
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "bFBOMTrimUpd"
                                .Transaction = SqlTrans
                            End With
                            Prm = Cmd.Parameters.Add("@Wono", CObj(Val(.Item("Wono"))))
                            Prm = Cmd.Parameters.Add("@ActCons", CObj(Val(.Item("ActCons"))))
                            Prm = Cmd.Parameters.Add("@ActTotQty", CObj(Val(.Item("ActTotQty"))))
                            Prm = Cmd.Parameters.Add("@BomSlno", CObj(Val(.Item("BomSlno"))))
                            Prm = Cmd.Parameters.Add("@Status", Trim(CStr(.Item("Status"))))
                            Cmd.ExecuteNonQuery()
                        End With
                    Next
                End If

                ' Reached only when every row of both tables succeeded.
                SqlTrans.Commit()

            End If

        Catch excep As Exception
            ' SqlTrans is still Nothing if MakeConnect or BeginTransaction failed, so Rollback is
            ' attempted only on a started transaction.
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            strAdded = excep.Message
        Finally
            Cmd = Nothing
            Prm = Nothing
            SqlTrans = Nothing
            Call DisposeConnect()
        End Try
        Return strAdded
    End Function

#End Region

#End Region

End Class
