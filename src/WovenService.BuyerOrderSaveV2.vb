Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Knit Technical From Quasanix Dotnet for front end Updation"

    ''' <summary>
    ''' Saves a buyer order. The header row first yields an IPO number; then detail lines, country
    ''' splits, deletions for edited orders, instructions, processes and attachments are written
    ''' under that number in one transaction. After the commit it returns the IPO number as text. On
    ''' a failure it rolls back and returns the exception message followed by "~", which lets
    ''' callers tell errors from numbers. Every path, including the early returns, passes through
    ''' the outer Finally that releases the connection.
    ''' </summary>
    <WebMethod()> _
    Public Function tBuyerOrderSaveV2(ByVal xmlDoc As Xml.XmlDocument, ByVal xmlDoc1 As Xml.XmlDocument) As String
        Dim RetStr As String
        Dim tBuyerOrderSQlcmd As SqlCommand
        Dim tBuyerOrderDtlSQlcmd As SqlCommand

        Dim BuyerOrder As DataSet = New DataSet("BuyerOrder")

        Dim CountryOrder As DataSet = New DataSet("CountryOrder")

        Try
            ' The first document carries the header, the detail table and the optional extra
            ' tables; the second carries only the country split table.
            BuyerOrder = Me.RetDataSet(xmlDoc)
            CountryOrder = Me.RetDataSet(xmlDoc1)

            MakeConnect()
            ' sqlTran is a class-level field shared with the other methods of this class, and
            ' every command below enlists in it.
            sqlTran = SqlCon.BeginTransaction
            tBuyerOrderSQlcmd = New SqlCommand
            Dim tBuyerOrderSQlParam As SqlParameter = New SqlParameter
            Dim tBuyerOrdIPONoPrmt As SqlParameter = New SqlParameter

            tBuyerOrderSQlcmd.Connection = SqlCon
            tBuyerOrderSQlcmd.CommandText = "tSaveBuyerOrderMaster"
            tBuyerOrderSQlcmd.CommandType = CommandType.StoredProcedure
            tBuyerOrderSQlcmd.Transaction = sqlTran

            ' The header's IPONO goes in as input and comes back from the procedure as an Int32.
            ' For a new order, the returned value is the number used by every later step.
            tBuyerOrdIPONoPrmt = tBuyerOrderSQlcmd.Parameters.Add("@IPONO", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("IPONO"))
            tBuyerOrdIPONoPrmt.Direction = ParameterDirection.InputOutput
            tBuyerOrdIPONoPrmt.DbType = DbType.Int32

            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@CompanyId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("CompanyId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@BuyerId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("BuyerId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@IPODt", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("IPODt"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@PckDt", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("PckDt"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@userId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("UserId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@TotalQty", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("TotalQty"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@WithLc", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("WithLc"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Term1", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Term1"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Term2", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Term2"))


            ' DataTableCollection lookups by name ignore case when only one table matches, so
            ' "tblbuyerHdr" and "tblBuyerHdr" reach the same table.
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@OrderType", BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("OrderType"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Sample", BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("Sample"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Label", BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("Label"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@OpType", BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("OpType"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@IsAmend", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("IsAmend"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@GarmentType", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("GarmentType"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Amendby", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Amendby"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@AmendReason", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("AmendReason"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_GarmentId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_GarmentId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_SeasonId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_SeasonId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Fabric", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Fabric"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@StyleNo", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("StyleNo"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_ImageId", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_ImageId"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_CostNo", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_CostNo"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_EnqNo", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_EnqNo"))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@F_SampleNo", BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("F_SampleNo"))
            ' Only these three header columns go through Val, so blanks become 0 here. The other
            ' header values pass the raw column object, and each parameter's type follows that
            ' object's runtime type.
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Composition_Id", Val(BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Composition_Id")))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@Division_Id", Val(BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("Division_Id")))
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@SCountryId", Val(BuyerOrder.Tables("tblBuyerHdr").Rows(0).Item("SCountryId")))
            ' TranType is fixed to "BO" for every call of this method.
            tBuyerOrderSQlParam = tBuyerOrderSQlcmd.Parameters.Add("@TranType", "BO")

            ' The header must be saved first, because its IPO output feeds every command that
            ' follows.
            tBuyerOrderSQlcmd.ExecuteNonQuery()
            Dim iponocheck As Object
            ' The value is read after ExecuteNonQuery, once the output has been filled. It stays
            ' an Object: it is passed as-is to the detail and country commands, and through Val to
            ' the later ones.
            iponocheck = tBuyerOrdIPONoPrmt.Value

            Dim tBuyerOrderDtlSQlParam As SqlParameter
            Dim OrderIdPrmt As SqlParameter
            ' One command object serves all detail rows, and its parameter list is cleared after
            ' each execution so the next row can add the same names again.
            tBuyerOrderDtlSQlcmd = New SqlCommand
            tBuyerOrderDtlSQlcmd.Connection = SqlCon
            tBuyerOrderDtlSQlcmd.CommandText = "tSaveBuyerOrderDetail"
            tBuyerOrderDtlSQlcmd.CommandType = CommandType.StoredProcedure
            tBuyerOrderDtlSQlcmd.Transaction = sqlTran
            Dim i As Integer = 0
            tBuyerOrderDtlSQlParam = New SqlParameter
            OrderIdPrmt = New SqlParameter
            ' If tblBuyerdtl is absent, Tables returns Nothing and this line throws; the outer
            ' handler then turns that into a rollback and an error string.
            While i < BuyerOrder.Tables("tblBuyerdtl").Rows.Count
                tBuyerOrderDtlSQlParam = New SqlParameter
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@IPONO", iponocheck)
                ' OrderId is InputOutput, so the procedure can hand back the id of the detail line
                ' it wrote.
                OrderIdPrmt = tBuyerOrderDtlSQlcmd.Parameters.Add("@OrderId", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("OrderId"))
                OrderIdPrmt.Direction = ParameterDirection.InputOutput
                OrderIdPrmt.DbType = DbType.Int32
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@CompanyId", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("CompanyId"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@BuyerId", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("BuyerId"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@CountryId", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("CountryId"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OrderNo", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("OrderNo"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@ModelNo", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("ModelNo"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@ArtNo", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("ArtNo"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@StylishId", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("StylishId"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Qty", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Qty"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Rate", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Rate"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Exchange_Rate", Val(BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Exchange_Rate")))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Curr", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Curr"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Unit", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Unit"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@ShipMode", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("ShipMode"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OrderDt", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("OrderDt"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@ShipDt", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("ShipDt"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@FacDelDt", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("FacDelDt"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Dest", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("Dest"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@CatCode", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("CatCode"))
                ' Every detail row takes OpType from the header, not from its own row.
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OpType", BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("OpType"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OrderSLNo", BuyerOrder.Tables("tblbuyerDtl").Rows(i).Item("OrderSLNO"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@IsAmend", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("IsAmend"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@FabLockDt", BuyerOrder.Tables("tblbuyerDtl").Rows(i).Item("FabLockDt"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@TrimLockDt", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("TrimLockDt"))
                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@GarmentDesc", BuyerOrder.Tables("tblBuyerDtl").Rows(i).Item("GarmentDesc"))
                tBuyerOrderDtlSQlcmd.ExecuteNonQuery()
                i = i + 1
                ' Clearing must follow ExecuteNonQuery; otherwise the next pass would add a second
                ' set of parameters with the same names to this command.
                tBuyerOrderDtlSQlcmd.Parameters.Clear()
                Dim new_id As Long
                new_id = OrderIdPrmt.Value
            End While

            Try
                ' The country split is optional. It runs only when the second document produced at
                ' least one table, and it then reads tblOrderCountryDtl by name.
                If CountryOrder.Tables.Count > 0 Then

                    ' If the second document has tables but none named tblOrderCountryDtl, this
                    ' lookup yields Nothing and throws NullReferenceException, which the handler
                    ' below catches.
                    If CountryOrder.Tables("tblOrderCountryDtl").Rows.Count <> 0 Then

                        Dim LoopCounter5 As Integer
                        LoopCounter5 = 0
                        Do While LoopCounter5 <= CountryOrder.Tables("tblOrderCountryDtl").Rows.Count - 1

                            With CountryOrder.Tables("tblOrderCountryDtl")

                                ' A fresh command is built for each country row, so no parameter
                                ' clearing is needed in this loop.
                                tBuyerOrderDtlSQlcmd = New SqlCommand
                                tBuyerOrderDtlSQlParam = New SqlParameter
                                tBuyerOrderDtlSQlcmd.Connection = SqlCon
                                tBuyerOrderDtlSQlcmd.CommandText = "KOrderCountry"
                                tBuyerOrderDtlSQlcmd.CommandType = CommandType.StoredProcedure
                                tBuyerOrderDtlSQlcmd.Transaction = sqlTran

                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@IPONO", iponocheck)


                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@CountryID", Val(.Rows(LoopCounter5).Item("CountryID")))

                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Dest", Trim(.Rows(LoopCounter5).Item("Dest")))

                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Rate", Val(.Rows(LoopCounter5).Item("Rate")))

                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@nQty", Val(.Rows(LoopCounter5).Item("nQty")))
                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OrderSLNO", Val(.Rows(LoopCounter5).Item("OrderSLNO")))
                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@ConSLNO", Val(.Rows(LoopCounter5).Item("ConSLNO")))
                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@DelDt", Trim(.Rows(LoopCounter5).Item("DelDt")))

                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@OpType", Trim(.Rows(LoopCounter5).Item("OpType")))
                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@Remarks", Trim(.Rows(LoopCounter5).Item("Remarks")))
                                ' RowNo is the zero-based position of the row in this table, so
                                ' the first row is sent as 0 and the third as 2.
                                tBuyerOrderDtlSQlParam = tBuyerOrderDtlSQlcmd.Parameters.Add("@RowNo", Val(LoopCounter5))


                                tBuyerOrderDtlSQlcmd.ExecuteNonQuery()
                                LoopCounter5 = LoopCounter5 + 1
                            End With

                        Loop
                    End If

                End If

            Catch obj As NullReferenceException
                ' A failure here rolls back everything written so far, including the header and
                ' details, and returns at once. The outer Finally still releases the connection.
                sqlTran.Rollback()

                RetStr = obj.Message & "~"
                Return RetStr

            Catch obj As Exception
                sqlTran.Rollback()

                RetStr = obj.Message & "~"
                Return RetStr

            End Try

            ' delete orderid

            If BuyerOrder.Tables("tblbuyerHdr").Rows(0).Item("OpType") = "Edit" Then
                Dim rBuyerOrderOrderIdDeletSQlcmd As SqlCommand

                Dim rBuyerOrderOrderIdDeletSQlParam As SqlParameter
                rBuyerOrderOrderIdDeletSQlParam = New SqlParameter
                rBuyerOrderOrderIdDeletSQlcmd = New SqlCommand
                ' Rows listed in DeleteOrderId are removed one at a time by rBuyerOrderOrderIdDel.
                ' The table is skipped when it is missing or when any of its rows carries an error
                ' flag.
                If BuyerOrder.Tables.Contains("DeleteOrderId") AndAlso (BuyerOrder.Tables("DeleteOrderId").HasErrors = False) Then
                    rBuyerOrderOrderIdDeletSQlcmd.Connection = SqlCon
                    rBuyerOrderOrderIdDeletSQlcmd.CommandText = "rBuyerOrderOrderIdDel"
                    rBuyerOrderOrderIdDeletSQlcmd.CommandType = CommandType.StoredProcedure
                    rBuyerOrderOrderIdDeletSQlcmd.Transaction = sqlTran
                    Dim LoopCounterDeleteOrderId As Integer
                    LoopCounterDeleteOrderId = 0
                    While LoopCounterDeleteOrderId <= BuyerOrder.Tables("DeleteOrderId").Rows.Count - 1
                        rBuyerOrderOrderIdDeletSQlParam = New SqlParameter
                        ' Val turns each OrderId into a number, so a blank entry is sent as 0.
                        rBuyerOrderOrderIdDeletSQlParam = rBuyerOrderOrderIdDeletSQlcmd.Parameters.Add("@OrderId", Val(BuyerOrder.Tables("DeleteOrderId").Rows(LoopCounterDeleteOrderId).Item("OrderId")))

                        rBuyerOrderOrderIdDeletSQlcmd.ExecuteNonQuery()
                        ' Clearing keeps the single reused command ready for the next OrderId.
                        rBuyerOrderOrderIdDeletSQlcmd.Parameters.Clear()
                        LoopCounterDeleteOrderId = LoopCounterDeleteOrderId + 1
                    End While
                End If

            End If


            ' end of delete orderid

            'for Instruction Edit

            Try

                ' Instructions, processes and attachments are each optional. A block runs only
                ' when its table exists and has rows, and each row carries its own OpType for the
                ' procedure.
                If BuyerOrder.Tables.Contains("tblInstDtl") Then

                    If BuyerOrder.Tables("tblInstDtl").Rows.Count <> 0 Then

                        Dim kBninstcmd As SqlCommand
                        Dim kBninstparam As SqlParameter
                        kBninstcmd = New SqlCommand
                        kBninstparam = New SqlParameter


                        With BuyerOrder.Tables("tblInstDtl")

                            Dim LoopCounter9 As Integer
                            LoopCounter9 = 0
                            ' The bound is Rows.Count - 1 with a zero-based counter, so a table of
                            ' three rows runs the body for 0, 1 and 2.
                            Do While LoopCounter9 <= BuyerOrder.Tables("tblInstDtl").Rows.Count - 1
                                kBninstcmd = New SqlCommand
                                kBninstparam = New SqlParameter

                                kBninstcmd.Connection = SqlCon
                                kBninstcmd.CommandText = "kBuyInstSave"
                                kBninstcmd.CommandType = CommandType.StoredProcedure
                                kBninstcmd.Transaction = sqlTran
                                ' Val(iponocheck) sends the IPO number as a Double, unlike the
                                ' detail and country commands, which pass the raw value.
                                kBninstparam = kBninstcmd.Parameters.Add("@IPONo", Val(iponocheck))
                                kBninstparam = kBninstcmd.Parameters.Add("@Inst", Trim(.Rows(LoopCounter9).Item("Inst")))
                                kBninstparam = kBninstcmd.Parameters.Add("@InsType", Trim(.Rows(LoopCounter9).Item("Instype")))
                                kBninstparam = kBninstcmd.Parameters.Add("@SLNO", Val(.Rows(LoopCounter9).Item("SLNO")))
                                kBninstparam = kBninstcmd.Parameters.Add("@OpType", Trim(.Rows(LoopCounter9).Item("OpType")))
                                kBninstcmd.ExecuteNonQuery()
                                LoopCounter9 = LoopCounter9 + 1
                            Loop
                        End With

                    End If

                End If


            Catch obj As Exception
                ' As in the country block, any error here rolls back the whole order and returns
                ' the message with "~" appended.
                sqlTran.Rollback()

                RetStr = obj.Message & "~"
                Return RetStr

            End Try


            'for Process Edit

            Try

                ' Process rows are written by bOrderProcMstSave under the same IPO number, one
                ' command per row.
                If BuyerOrder.Tables.Contains("tblOrderProcMst") Then

                    If BuyerOrder.Tables("tblOrderProcMst").Rows.Count <> 0 Then

                        Dim bOrderProcMstSavecmd As SqlCommand
                        Dim bOrderProcMstSaveparam As SqlParameter
                        bOrderProcMstSavecmd = New SqlCommand
                        bOrderProcMstSaveparam = New SqlParameter


                        With BuyerOrder.Tables("tblOrderProcMst")

                            Dim LoopCounter6 As Integer
                            LoopCounter6 = 0
                            Do While LoopCounter6 <= BuyerOrder.Tables("tblOrderProcMst").Rows.Count - 1
                                bOrderProcMstSavecmd = New SqlCommand
                                bOrderProcMstSaveparam = New SqlParameter

                                bOrderProcMstSavecmd.Connection = SqlCon
                                bOrderProcMstSavecmd.CommandText = "bOrderProcMstSave"
                                bOrderProcMstSavecmd.CommandType = CommandType.StoredProcedure
                                bOrderProcMstSavecmd.Transaction = sqlTran
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@IPONo", Val(iponocheck))
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@ProdProcessId", Val(.Rows(LoopCounter6).Item("ProdProcessId")))
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@StylishId", Val(.Rows(LoopCounter6).Item("StylishId")))

                                ' FromQuasanix is passed as trimmed text, while the ids and SLNO
                                ' around it go through Val.
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@FromQuasanix", Trim(.Rows(LoopCounter6).Item("FromQuasanix")))
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@SLNO", Val(.Rows(LoopCounter6).Item("SLNO")))
                                bOrderProcMstSaveparam = bOrderProcMstSavecmd.Parameters.Add("@OpType", Trim(.Rows(LoopCounter6).Item("OpType")))
                                bOrderProcMstSavecmd.ExecuteNonQuery()
                                LoopCounter6 = LoopCounter6 + 1
                            Loop
                        End With

                    End If

                End If


            Catch obj As Exception
                sqlTran.Rollback()

                RetStr = obj.Message & "~"
                Return RetStr

            End Try


            'For File Attach Edit

            Try

                ' Attachment rows pass only document details (name, type, default flag, upload and
                ' modify dates and users); no file content is sent by this command.
                If BuyerOrder.Tables.Contains("tblOrderDocAttachDtl") Then

                    If BuyerOrder.Tables("tblOrderDocAttachDtl").Rows.Count <> 0 Then

                        Dim bOrderDocAttachDtlSavecmd As SqlCommand
                        Dim bOrderDocAttachDtlSaveparam As SqlParameter
                        bOrderDocAttachDtlSavecmd = New SqlCommand
                        bOrderDocAttachDtlSaveparam = New SqlParameter

                        With BuyerOrder.Tables("tblOrderDocAttachDtl")

                            Dim LoopCounter7 As Integer
                            LoopCounter7 = 0
                            Do While LoopCounter7 <= BuyerOrder.Tables("tblOrderDocAttachDtl").Rows.Count - 1
                                bOrderDocAttachDtlSavecmd = New SqlCommand
                                bOrderDocAttachDtlSaveparam = New SqlParameter

                                bOrderDocAttachDtlSavecmd.Connection = SqlCon
                                bOrderDocAttachDtlSavecmd.CommandText = "bOrderDocAttachDtlSave"
                                bOrderDocAttachDtlSavecmd.CommandType = CommandType.StoredProcedure
                                bOrderDocAttachDtlSavecmd.Transaction = sqlTran
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@IPONo", Val(iponocheck))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@DocName", Trim(.Rows(LoopCounter7).Item("DocName")))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@DocType", Trim(.Rows(LoopCounter7).Item("DocType")))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@DefaultFile", Trim(.Rows(LoopCounter7).Item("DefaultFile")))

                                ' The dates are sent as trimmed text, so their format is whatever
                                ' the XML carried.
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@FileUploadDt", Trim(.Rows(LoopCounter7).Item("FileUploadDt")))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@FileUploadby", Val(.Rows(LoopCounter7).Item("FileUploadby")))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@FileModifydDt", Trim(.Rows(LoopCounter7).Item("FileModifydDt")))
                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@FileModifyby", Val(.Rows(LoopCounter7).Item("FileModifyby")))

                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@SLNO", Val(.Rows(LoopCounter7).Item("SLNO")))

                                bOrderDocAttachDtlSaveparam = bOrderDocAttachDtlSavecmd.Parameters.Add("@OpType", Trim(.Rows(LoopCounter7).Item("OpType")))
                                bOrderDocAttachDtlSavecmd.ExecuteNonQuery()
                                LoopCounter7 = LoopCounter7 + 1

                            Loop

                        End With

                    End If

                End If



            Catch obj As Exception
                ' Same handling as the blocks above: roll back the whole order and return the
                ' message with "~" appended.
                sqlTran.Rollback()

                RetStr = obj.Message & "~"
                Return RetStr

            End Try


            ' Commit is reached only when no block above returned early or threw.
            sqlTran.Commit()
            ' Assigning the Object to a String converts the IPO number to text, so for example
            ' 1042 is returned as "1042".
            RetStr = iponocheck


        Catch ex As SqlException
            ' The Nothing check skips the rollback when no transaction is held, as when RetDataSet
            ' or MakeConnect fails before BeginTransaction assigns the field.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()

            RetStr = ex.Message & "~"

        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()

            RetStr = ex.Message & "~"

        Finally
            ' Finally runs on every exit, including the Return statements in the inner handlers,
            ' so the connection is released and the shared transaction field is reset each time.
            DisposeConnect()
            sqlTran = Nothing
            tBuyerOrderSQlcmd = Nothing
            tBuyerOrderDtlSQlcmd = Nothing
        End Try
        Return RetStr
    End Function


#End Region

End Class
