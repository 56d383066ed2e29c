#Region " Web Service Template "
Imports System.Web.Services
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Web Services for Buyer Order (CodeMoved From Woven Service)"
    <WebMethod()> Public Function tBuyerOrderSave() As String
        Dim oDs As New DataSet("BuyerOrder")
        Dim SProcName As String
        Dim SqlCmd As SqlCommand
        Dim i As Int32
        Dim blnErr As Boolean
        Dim strError As String
        Dim prmIPONO As SqlParameter
        Dim IPONO As Object

        Dim prmSerial As SqlParameter
        Dim SqlComD As SqlCommand

        Dim sqlComOrderId As SqlCommand

        Try
            oDs.ReadXml("C:\BuyerOrder.Xml")
            Call MakeConnect()
            ' sqlTran is a class-level field shared with the other methods here; every command
            ' below is bound to it so that the master, detail and instruction writes commit or
            ' roll back together.
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            Dim prmCmd As New SqlParameter
            prmIPONO = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "tSaveBuyerOrderMaster"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            prmIPONO = SqlCmd.Parameters.Add("@IPONO", oDs.Tables("tblBuyerHdr").Rows(0).Item("IPONO"))
            prmIPONO.Direction = ParameterDirection.InputOutput
            prmIPONO.DbType = DbType.Int32
            prmCmd = SqlCmd.Parameters.Add("@CompanyId", oDs.Tables("tblBuyerHdr").Rows(0).Item("CompanyId"))
            prmCmd = SqlCmd.Parameters.Add("@BuyerId", oDs.Tables("tblBuyerHdr").Rows(0).Item("BuyerId"))
            prmCmd = SqlCmd.Parameters.Add("@IPODt", oDs.Tables("tblBuyerHdr").Rows(0).Item("IPODt"))
            prmCmd = SqlCmd.Parameters.Add("@PckDt", oDs.Tables("tblBuyerHdr").Rows(0).Item("PckDt"))
            prmCmd = SqlCmd.Parameters.Add("@userId", oDs.Tables("tblBuyerHdr").Rows(0).Item("UserId"))
            prmCmd = SqlCmd.Parameters.Add("@TotalQty", oDs.Tables("tblBuyerHdr").Rows(0).Item("TotalQty"))
            prmCmd = SqlCmd.Parameters.Add("@WithLc", oDs.Tables("tblBuyerHdr").Rows(0).Item("WithLc"))
            prmCmd = SqlCmd.Parameters.Add("@Term1", oDs.Tables("tblBuyerHdr").Rows(0).Item("Term1"))
            prmCmd = SqlCmd.Parameters.Add("@Term2", oDs.Tables("tblBuyerHdr").Rows(0).Item("Term2"))
            ' DataSet table lookup by name ignores case when only one table matches, so
            ' "tblbuyerHdr" reaches the same header table as "tblBuyerHdr".
            prmCmd = SqlCmd.Parameters.Add("@OrderType", oDs.Tables("tblbuyerHdr").Rows(0).Item("OrderType"))
            prmCmd = SqlCmd.Parameters.Add("@Sample", oDs.Tables("tblbuyerHdr").Rows(0).Item("Sample"))
            prmCmd = SqlCmd.Parameters.Add("@OpType", oDs.Tables("tblbuyerHdr").Rows(0).Item("OpType"))
            ' i has not been assigned yet, so it is 0 here and these two parameters come from the
            ' first header row like the ones above.
            prmCmd = SqlCmd.Parameters.Add("@IsAmend", oDs.Tables("tblBuyerHdr").Rows(i).Item("IsAmend"))
            prmCmd = SqlCmd.Parameters.Add("@GarmentType", oDs.Tables("tblBuyerHdr").Rows(i).Item("GarmentType"))
            SqlCmd.ExecuteNonQuery()
            ' The output value is read only after ExecuteNonQuery, because the parameter holds the
            ' procedure's value only once the command has run.
            IPONO = prmIPONO.Value

            SqlComD = New SqlCommand
            With SqlComD
                .Connection = SqlCon
                .CommandText = "tSaveBuyerOrderDetail"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' One command object is reused for all detail rows; its parameters are rebuilt for
            ' each row and cleared at the end of the loop, since adding the same names again
            ' without clearing would leave duplicate parameters on the command.
            With SqlComD
                i = 0
                prmSerial = New SqlParameter
                ' With zero detail rows the loop body never runs and only the header is saved. If
                ' tblBuyerdtl is absent, Tables returns Nothing and the resulting
                ' NullReferenceException reaches the general catch, rolling everything back.
                While i < oDs.Tables("tblBuyerdtl").Rows.Count
                    prmSerial = New SqlParameter
                    prmSerial = .Parameters.Add("@IPONO", IPONO)
                    prmSerial = .Parameters.Add("@OrderId", oDs.Tables("tblBuyerDtl").Rows(i).Item("OrderId"))
                    prmSerial = .Parameters.Add("@GarmentId", oDs.Tables("tblBuyerDtl").Rows(i).Item("GarmentId"))
                    prmSerial = .Parameters.Add("@CompanyId", oDs.Tables("tblBuyerDtl").Rows(i).Item("CompanyId"))
                    prmSerial = .Parameters.Add("@BuyerId", oDs.Tables("tblBuyerDtl").Rows(i).Item("BuyerId"))
                    prmSerial = .Parameters.Add("@SeasonId", oDs.Tables("tblBuyerDtl").Rows(i).Item("SeasonId"))
                    prmSerial = .Parameters.Add("@CountryId", oDs.Tables("tblBuyerDtl").Rows(i).Item("CountryId"))
                    prmSerial = .Parameters.Add("@OrderNo", oDs.Tables("tblBuyerDtl").Rows(i).Item("OrderNo"))
                    prmSerial = .Parameters.Add("@Style", oDs.Tables("tblBuyerDtl").Rows(i).Item("Style"))
                    prmSerial = .Parameters.Add("@ArtNo", oDs.Tables("tblBuyerDtl").Rows(i).Item("ArtNo"))
                    prmSerial = .Parameters.Add("@Qty", oDs.Tables("tblBuyerDtl").Rows(i).Item("Qty"))
                    prmSerial = .Parameters.Add("@Rate", oDs.Tables("tblBuyerDtl").Rows(i).Item("Rate"))
                    prmSerial = .Parameters.Add("@Curr", oDs.Tables("tblBuyerDtl").Rows(i).Item("Curr"))
                    prmSerial = .Parameters.Add("@Unit", oDs.Tables("tblBuyerDtl").Rows(i).Item("Unit"))
                    prmSerial = .Parameters.Add("@ShipMode", oDs.Tables("tblBuyerDtl").Rows(i).Item("ShipMode"))
                    prmSerial = .Parameters.Add("@OrderDt", oDs.Tables("tblBuyerDtl").Rows(i).Item("OrderDt"))
                    prmSerial = .Parameters.Add("@ShipDt", oDs.Tables("tblBuyerDtl").Rows(i).Item("ShipDt"))
                    prmSerial = .Parameters.Add("@FacDelDt", oDs.Tables("tblBuyerDtl").Rows(i).Item("FacDelDt"))
                    prmSerial = .Parameters.Add("@Dest", oDs.Tables("tblBuyerDtl").Rows(i).Item("Dest"))
                    prmSerial = .Parameters.Add("@CatCode", oDs.Tables("tblBuyerDtl").Rows(i).Item("CatCode"))
                    ' OpType for each line is taken from header row 0, not from the detail row, so
                    ' all lines carry the header's operation.
                    prmSerial = .Parameters.Add("@OpType", oDs.Tables("tblbuyerHdr").Rows(0).Item("OpType"))
                    prmSerial = .Parameters.Add("@IsAmend", oDs.Tables("tblBuyerDtl").Rows(i).Item("IsAmend"))
                    SqlComD.ExecuteNonQuery()
                    i = i + 1
                    .Parameters.Clear()
                End While
            End With
            ' Only NullReferenceException is swallowed here: when the XML has no tblInstDtl table,
            ' Tables returns Nothing, .Rows throws, and the save goes on without instructions. SQL
            ' errors still reach the outer handlers and roll back.
            Try
                If oDs.Tables("tblInstDtl").Rows.Count <> 0 Then
                    Dim SqlComInst As New SqlCommand
                    Dim prmInst As New SqlParameter
                    With oDs.Tables("tblInstDtl")
                        For i = 0 To .Rows.Count - 1
                            SqlComInst = New SqlCommand
                            prmInst = New SqlParameter
                            With SqlComInst
                                .Connection = SqlCon
                                .CommandText = "kBuyInstSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            ' Val turns the returned order number into a Double, e.g. an output of
                            ' 1045 becomes 1045.0 before it is bound.
                            prmInst = SqlComInst.Parameters.Add("@IPONo", Val(IPONO))
                            prmInst = SqlComInst.Parameters.Add("@Inst", Trim(.Rows(i).Item("Inst")))
                            prmInst = SqlComInst.Parameters.Add("@SLNO", Val(.Rows(i).Item("SLNO")))
                            prmInst = SqlComInst.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                            SqlComInst.ExecuteNonQuery()
                        Next i
                    End With
                End If

            Catch ex As NullReferenceException

            End Try

            ' The header's OpType is compared with "Edit" through late binding. Only for edits are
            ' the rows of the third table (index 2, in the order the XML read created the tables)
            ' passed to rBuyerOrderOrderIdDel.
            If oDs.Tables("tblbuyerHdr").Rows(0).Item("OpType") = "Edit" Then
                Dim prmOrderId As New SqlParameter
                sqlComOrderId = New SqlCommand
                ' HasErrors reflects row errors recorded in the DataSet; when any exist, this
                ' whole deletion step is skipped while the rest still commits.
                If Not oDs.Tables(2).HasErrors Then
                    With sqlComOrderId
                        .Connection = SqlCon
                        .CommandText = "rBuyerOrderOrderIdDel"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    With sqlComOrderId
                        For i = 0 To oDs.Tables(2).Rows.Count - 1
                            prmOrderId = New SqlParameter
                            prmOrderId = .Parameters.Add("@OrderId", Val(oDs.Tables(2).Rows(i).Item("OrderId")))
                            .ExecuteNonQuery()
                            .Parameters.Clear()
                        Next i
                    End With
                End If
            End If

            ' Commit is the last step, so an exception from any earlier command leaves nothing
            ' saved.
            sqlTran.Commit()
            ' IPONO is an Object holding the output value; assigning it to the String result
            ' converts it, e.g. 1045 becomes "1045".
            tBuyerOrderSave = IPONO
        Catch SqlExp As SqlException

            ' The Nothing check covers a failure in MakeConnect or BeginTransaction, before
            ' sqlTran was set.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            tBuyerOrderSave = SqlExp.Message & "~"

        Catch Exp As Exception

            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            tBuyerOrderSave = Exp.Message & "~"

        Finally

            ' Runs on success and failure alike; clearing sqlTran keeps a finished transaction
            ' from being seen by the next method that uses the shared field.
            Call DisposeConnect()
            sqlTran = Nothing
            SqlCmd = Nothing
            SqlComD = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Fills a new DataSet with whatever result sets tRetrieveBuyerOrder returns for the order
    ''' number. With no table name given, Fill names them Table, Table1 and so on. No transaction is
    ''' used.
    ''' </summary>
    <WebMethod()> Public Function tBuyerOrderRetrieve(ByVal IPONO As Int32) As DataSet

        Dim oDs As New DataSet("BuyerMaster")
        Dim oDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim prmIPONO As New SqlParameter

        Try
            Call MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "tRetrieveBuyerOrder"
                .CommandType = CommandType.StoredProcedure
            End With
            prmIPONO = SqlCmd.Parameters.Add("@IPONO", IPONO)
            oDa.SelectCommand = SqlCmd
            ' The connection is already open through MakeConnect, so Fill uses it and leaves it
            ' open. DisposeConnect in Finally closes it even when the exception is rethrown.
            oDa.Fill(oDs)
            Return oDs
        Catch Exp As Exception
            Throw Exp
        Finally
            Call DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the order in its own transaction. The function result is assigned only on a
    ''' SqlException, so a successful delete returns Nothing and a failure returns the bare message
    ''' without the "~" suffix used by tBuyerOrderSave. Other exception types propagate after
    ''' Finally closes the connection.
    ''' </summary>
    <WebMethod()> Public Function tBuyerOrderDelete(ByVal IPONO As Int32) As String
        Dim SqlComDel As New SqlCommand
        Dim prmIPONO As New SqlParameter
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlComDel
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tBuyerOrderDelete"
                .Transaction = sqlTran
            End With
            prmIPONO = SqlComDel.Parameters.Add("@IPONO", IPONO)
            SqlComDel.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExp As SqlException

            sqlTran.Rollback()
            tBuyerOrderDelete = SqlExp.Message

        Finally
            SqlComDel = Nothing
            sqlTran = Nothing
            SqlComDel = Nothing
            Call DisposeConnect()
        End Try
    End Function
#End Region

#Region "Sample Picture Section Added"
    ''' <summary>
    ''' Saves one picture record through KSamplePicSave in a transaction. The return value is
    ''' Nothing on success and the SQL error message on a SqlException; other exceptions propagate
    ''' after the connection is closed.
    ''' </summary>
    <WebMethod()> Public Function WSavePicture(ByVal OrderId As Long, ByVal PicInfo As String, ByVal TranType As String, ByVal Slno As String, ByVal ImageId As Long) As Object
        Dim SqlComPic As SqlCommand
        Dim prmPic As New SqlParameter
        Dim i As Integer
        Dim Removed As Long
        Dim returnMessage As Object
        Try
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComPic = New SqlCommand
            prmPic = New SqlParameter
            With SqlComPic
                .Connection = SqlCon
                .CommandText = "KSamplePicSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val converts the Long OrderId to a Double before it is bound.
            prmPic = SqlComPic.Parameters.Add("@OrderId", Val(OrderId))
            prmPic = SqlComPic.Parameters.Add("@PictureInfo", PicInfo)
            prmPic = SqlComPic.Parameters.Add("@TranType", TranType)
            prmPic = SqlComPic.Parameters.Add("@Slno", Slno)
            prmPic = SqlComPic.Parameters.Add("@ImageId", ImageId)
            SqlComPic.ExecuteNonQuery()
            sqlTran.Commit()

        Catch Exp As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            returnMessage = Exp.Message
        Finally
            Call DisposeConnect()
            sqlTran = Nothing
        End Try
        Return returnMessage
    End Function
#End Region

End Class
#End Region
