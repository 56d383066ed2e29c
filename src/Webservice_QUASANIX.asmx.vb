Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region " Costing"

    ''' <summary>
    ''' Web service methods for garment costing and fabric issue/receipt work. bCostSave takes an
    ''' XML costing document and a sample photo, turns the XML into a DataSet with cnvtToDs, and
    ''' writes one header row and then three kinds of detail rows through stored procedures. All of
    ''' these writes share one SqlTransaction on the class-level SqlCon, so they commit or roll back
    ''' together. The header call returns the cost number that every detail row is keyed by, so the
    ''' header must be saved first. The three retrieve methods each run one stored procedure into
    ''' the class-level DS through SqlDataAdap and close the connection with DisposeConnect in a
    ''' Finally block.
    ''' </summary>
    <WebMethod(Description:="Costing Save")> _
    Public Function bCostSave(ByVal xmlDoc As XmlDocument, ByVal Photo() As Byte) As String
        Dim sqlCom As SqlCommand
        Dim Param As New SqlParameter
        Dim retVal As String
        Dim dsCost As DataSet
        Dim tr As SqlTransaction
        Dim Cost_Id As Integer
        Dim dRow As DataRow
        Dim sqlId As Long
        Dim sqlParam As New SqlParameter
        Dim dTabFabric, dTabTrim, dTabProcess As DataTable
        Dim ct As Integer
        dsCost = New DataSet
        ' The DataSet built from xmlDoc must hold a table tblCostHdr and may hold
        ' tblCostFabricDetails, tblCostTrimDetails and tblCostProcessDetails, which are read below
        ' by those exact names.
        dsCost = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            ' BeginTransaction needs an open connection, so MakeConnect must leave SqlCon open
            ' first. If MakeConnect throws, tr stays Nothing and the Catch below skips the
            ' rollback.
            tr = SqlCon.BeginTransaction
            ' With no tables at all, nothing is written, the empty transaction is committed, and
            ' the method returns "0" because Cost_Id keeps its default value.
            If dsCost.Tables.Count <> 0 Then

                sqlCom = New SqlCommand
                Param = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "bCostSave"
                    .Transaction = tr
                End With
                ' Only the first header row is used. If tblCostHdr is absent, the
                ' NullReferenceException goes to the outer Catch, which rolls back and returns the
                ' exception message.
                dRow = dsCost.Tables("tblCostHdr").Rows(0)

                ' Val parses the leading number of the value's text and gives 0 when there is
                ' none, so bad numeric input is sent as 0 and not rejected. For example, "12.5kg"
                ' becomes 12.5.
                Param = sqlCom.Parameters.Add("@costsNo", Val(dRow("CostsNo")))
                Param = sqlCom.Parameters.Add("@Finyear", Val(dRow("Finyear")))
                Param = sqlCom.Parameters.Add("@GarmentId", Val(dRow("GarmentId")))
                Param = sqlCom.Parameters.Add("@SeasonId", Val(dRow("SeasonId")))
                Param = sqlCom.Parameters.Add("@CountryId", Val(dRow("CountryId")))
                Param = sqlCom.Parameters.Add("@CompanyId", Val(dRow("CompanyId")))
                Param = sqlCom.Parameters.Add("@BuyerId", Val(dRow("BuyerId")))
                ' Text fields go through Trim, so leading and trailing spaces are stripped before
                ' the value reaches the procedure.
                Param = sqlCom.Parameters.Add("@Cur", Trim(dRow("Cur")))
                Param = sqlCom.Parameters.Add("@ExRate", Val(dRow("ExRate")))
                Param = sqlCom.Parameters.Add("@TargetPrice", Val(dRow("TargetPrice")))

                Param = sqlCom.Parameters.Add("@ArrivedPrice", Val(dRow("ArrivedPrice")))
                ' CostDt is passed as the raw column value, with no Trim or Val, so the parameter
                ' takes its type from whatever the DataSet holds.
                Param = sqlCom.Parameters.Add("@CostDt", (dRow("CostDt")))
                Param = sqlCom.Parameters.Add("@EnqRef ", Trim(dRow("EnqRef")))
                Param = sqlCom.Parameters.Add("@Style", Trim(dRow("Style")))
                Param = sqlCom.Parameters.Add("@YarnCost", Val(dRow("YarnCost")))
                Param = sqlCom.Parameters.Add("@FabricCost", Val(dRow("FabricCost")))
                Param = sqlCom.Parameters.Add("@TrimCost ", Val(dRow("TrimCost")))
                Param = sqlCom.Parameters.Add("@ProcessCost", Val(dRow("ProcessCost")))
                Param = sqlCom.Parameters.Add("@OverHeadPer", Val(dRow("OverHeadPer")))
                Param = sqlCom.Parameters.Add("@OverHead", Val(dRow("OverHead")))
                Param = sqlCom.Parameters.Add("@RejectionPer", Val(dRow("RejectionPer")))
                Param = sqlCom.Parameters.Add("@Rejection", Val(dRow("Rejection")))
                Param = sqlCom.Parameters.Add("@InterestPer", Val(dRow("InterestPer")))
                Param = sqlCom.Parameters.Add("@Interest", Val(dRow("Interest")))

                Param = sqlCom.Parameters.Add("@Freight", Val(dRow("Freight")))
                Param = sqlCom.Parameters.Add("@OthExp", Val(dRow("OthExp")))
                Param = sqlCom.Parameters.Add("@ProfitPer", Val(dRow("ProfitPer")))
                Param = sqlCom.Parameters.Add("@Profit", Val(dRow("Profit")))
                Param = sqlCom.Parameters.Add("@AgentComPer", Val(dRow("AgentComPer")))
                Param = sqlCom.Parameters.Add("@AgentCom", Val(dRow("AgentCom")))
                Param = sqlCom.Parameters.Add("@OrderNo", Trim(dRow("OrderNo")))
                Param = sqlCom.Parameters.Add("@AdjOper", Trim(dRow("AdjOper")))
                Param = sqlCom.Parameters.Add("@Adjvalue", Trim(dRow("AdjValue")))
                Param = sqlCom.Parameters.Add("@Optype", Trim(dRow("Optype")))
                ' The approximate delivery date is sent as trimmed text, unlike CostDt.
                Param = sqlCom.Parameters.Add("@AppxDelDt", Trim(dRow("appxDelDt")))
                Param = sqlCom.Parameters.Add("@AppxQty", Val(dRow("AppxQty")))
                Param = sqlCom.Parameters.Add("@QtyUnit", Trim(dRow("qtyUnit")))
                Param = sqlCom.Parameters.Add("@FSource", Trim(dRow("FSource")))
                Param = sqlCom.Parameters.Add("@Tsource", Trim(dRow("TSource")))
                Param = sqlCom.Parameters.Add("@Fabric", Trim(dRow("Fabric")))

                Param = sqlCom.Parameters.Add("@Remarks", Trim(dRow("Remarks")))
                Param = sqlCom.Parameters.Add("@Status", Trim(dRow("Status")))
                Param = sqlCom.Parameters.Add("@ImporterID", Val(dRow("ImporterID")))
                Param = sqlCom.Parameters.Add("@DrawBak", Trim(dRow("DrawBak")))
                Param = sqlCom.Parameters.Add("@Label", Trim(dRow("Label")))
                Param = sqlCom.Parameters.Add("@UserID", Val(dRow("USerID")))
                Param = sqlCom.Parameters.Add("@Appby", Val(dRow("AppBy")))
                Param = sqlCom.Parameters.Add("@AppDt", Trim(dRow("AppDt")))
                Param = sqlCom.Parameters.Add("@AppFlag", Trim(dRow("AppFlag")))
                ' The photo bytes are passed as given. Their parameter type is inferred from the
                ' byte array value.
                Param = sqlCom.Parameters.Add("@SampPic", Photo)
                ' Param now refers to this last-added parameter, which is why it can be read back
                ' after ExecuteNonQuery. It must stay the final Add.
                Param = sqlCom.Parameters.Add("@CostNo", Val(dRow("CostNo")))
                ' InputOutput lets the procedure send a cost number back through the same
                ' parameter that carried the incoming CostNo.
                Param.Direction = ParameterDirection.InputOutput
                Param.SqlDbType = SqlDbType.Int
                sqlCom.ExecuteNonQuery()

                ' For a new costing, the number comes from the procedure's output. For any other
                ' Optype, the number already in the header is reused. For example, Optype "Edit"
                ' with CostNo "57" gives Cost_Id 57.
                If Trim(dRow("Optype")) = "New" Then
                    Cost_Id = Param.Value
                Else
                    Cost_Id = Val(dRow("CostNo"))
                End If
                dRow = Nothing
                ' Each detail section has its own Try. When a table is missing from the DataSet,
                ' Tables(name) gives Nothing and .Rows throws NullReferenceException, so that
                ' section is skipped and the save goes on. A NullReferenceException raised partway
                ' through the rows is caught here too, and rows already sent stay in the
                ' transaction.
                Try
                    If dsCost.Tables("tblCostFabricDetails").Rows.Count <> 0 Then
                        dTabFabric = dsCost.Tables("tblCostFabricDetails")
                        ' Each row gets its own procedure call on a new command. All the calls are
                        ' enlisted in tr, so any other exception, such as a SqlException, reaches
                        ' the outer Catch and undoes the header and every detail row.
                        For ct = 0 To dTabFabric.Rows.Count - 1
                            sqlCom = New SqlCommand
                            Param = New SqlParameter

                            With sqlCom
                                .Connection = SqlCon
                                .CommandText = "kCostFabricSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = tr
                            End With

                            ' Cost_Id is the link between the header and its detail rows. It holds
                            ' the value read back from the header call, or the existing number.
                            Param = sqlCom.Parameters.Add("@CostNo", Val(Cost_Id))
                            Param = sqlCom.Parameters.Add("@SLNO", Val(dTabFabric.Rows.Item(ct)("SLNO")))
                            Param = sqlCom.Parameters.Add("@FabType", Trim(dTabFabric.Rows.Item(ct)("FabType")))
                            Param = sqlCom.Parameters.Add("@Content", Trim(dTabFabric.Rows.Item(ct)("Content")))
                            Param = sqlCom.Parameters.Add("@Description", Trim(dTabFabric.Rows.Item(ct)("Description")))
                            Param = sqlCom.Parameters.Add("@CntCns", Trim(dTabFabric.Rows.Item(ct)("CntCns")))
                            Param = sqlCom.Parameters.Add("@Position", Trim(dTabFabric.Rows.Item(ct)("Position")))
                            Param = sqlCom.Parameters.Add("@Color", Trim(dTabFabric.Rows.Item(ct)("Color")))
                            Param = sqlCom.Parameters.Add("@Width", Trim(dTabFabric.Rows.Item(ct)("Width")))
                            Param = sqlCom.Parameters.Add("@Cons", Val(dTabFabric.Rows.Item(ct)("Cons")))
                            Param = sqlCom.Parameters.Add("@Unit", Trim(dTabFabric.Rows.Item(ct)("Unit")))
                            Param = sqlCom.Parameters.Add("@Rate", Val(dTabFabric.Rows.Item(ct)("Rate")))
                            Param = sqlCom.Parameters.Add("@Landcost", Val(dTabFabric.Rows.Item(ct)("LandCost")))
                            Param = sqlCom.Parameters.Add("@LAmount", Val(dTabFabric.Rows.Item(ct)("LAmount")))
                            Param = sqlCom.Parameters.Add("@Amount", Val(dTabFabric.Rows.Item(ct)("Amount")))
                            Param = sqlCom.Parameters.Add("@CurRAte", Val(dTabFabric.Rows.Item(ct)("CurRate")))
                            Param = sqlCom.Parameters.Add("@FOBRATE", Val(dTabFabric.Rows.Item(ct)("FobRate")))
                            Param = sqlCom.Parameters.Add("@FabID", Val(dTabFabric.Rows.Item(ct)("FabID")))
                            Param = sqlCom.Parameters.Add("@FabCode", Trim(dTabFabric.Rows.Item(ct)("FabCode")))
                            Param = sqlCom.Parameters.Add("@FSource", Trim(dTabFabric.Rows.Item(ct)("FSource")))
                            Param = sqlCom.Parameters.Add("@PayTerms", Trim(dTabFabric.Rows.Item(ct)("PayTerms")))

                            Param = sqlCom.Parameters.Add("@Remarks", Trim(dTabFabric.Rows.Item(ct)("Remarks")))
                            ' OpType is sent for each row, so one save can carry rows with
                            ' different operations. What each value does is decided by the
                            ' procedure.
                            Param = sqlCom.Parameters.Add("@OpType", Trim(dTabFabric.Rows.Item(ct)("OpType")))
                            sqlCom.ExecuteNonQuery()

                        Next
                        dTabFabric = Nothing
                    End If
                Catch ex As NullReferenceException

                End Try


                'Trim Details
                Try
                    If dsCost.Tables("tblCostTrimDetails").Rows.Count <> 0 Then
                        dTabTrim = dsCost.Tables("tblCostTrimDetails")
                        ' Trim rows follow the same per-row pattern as the fabric rows, with the
                        ' same skip-on-missing-table rule.
                        For ct = 0 To dTabTrim.Rows.Count - 1
                            sqlCom = New SqlCommand
                            Param = New SqlParameter

                            With sqlCom
                                .Connection = SqlCon
                                .CommandText = "kCostTrimSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = tr
                            End With
                            Param = sqlCom.Parameters.Add("@CostNo", Val(Cost_Id))
                            Param = sqlCom.Parameters.Add("@SLNO", Val(dTabTrim.Rows.Item(ct)("SLNO")))
                            Param = sqlCom.Parameters.Add("@TrimType", Trim(dTabTrim.Rows.Item(ct)("TrimType")))
                            Param = sqlCom.Parameters.Add("@Content", Trim(dTabTrim.Rows.Item(ct)("Content")))
                            Param = sqlCom.Parameters.Add("@TrimDesc", Trim(dTabTrim.Rows.Item(ct)("TrimDesc")))
                            Param = sqlCom.Parameters.Add("@ItColor", Trim(dTabTrim.Rows.Item(ct)("ItColor")))
                            Param = sqlCom.Parameters.Add("@ItStyle", Trim(dTabTrim.Rows.Item(ct)("ItStyle")))
                            Param = sqlCom.Parameters.Add("@ItSize", Trim(dTabTrim.Rows.Item(ct)("ItSize")))
                            Param = sqlCom.Parameters.Add("@Cons", Val(dTabTrim.Rows.Item(ct)("Cons")))
                            Param = sqlCom.Parameters.Add("@Unit", Trim(dTabTrim.Rows.Item(ct)("Unit")))
                            Param = sqlCom.Parameters.Add("@Rate", Val(dTabTrim.Rows.Item(ct)("Rate")))
                            Param = sqlCom.Parameters.Add("@LandCost", Val(dTabTrim.Rows.Item(ct)("Landcost")))
                            Param = sqlCom.Parameters.Add("@LAmount", Val(dTabTrim.Rows.Item(ct)("LAmount")))
                            Param = sqlCom.Parameters.Add("@Amount", Val(dTabTrim.Rows.Item(ct)("Amount")))
                            Param = sqlCom.Parameters.Add("@CurRate", Val(dTabTrim.Rows.Item(ct)("CurRate")))
                            Param = sqlCom.Parameters.Add("@FobRate", Val(dTabTrim.Rows.Item(ct)("FobRate")))
                            Param = sqlCom.Parameters.Add("@TrimID", Val(dTabTrim.Rows.Item(ct)("TrimID")))
                            Param = sqlCom.Parameters.Add("@TrimCode", Trim(dTabTrim.Rows.Item(ct)("TrimCode")))
                            Param = sqlCom.Parameters.Add("@TSource", Trim(dTabTrim.Rows.Item(ct)("TSource")))
                            Param = sqlCom.Parameters.Add("@PayTerms", Trim(dTabTrim.Rows.Item(ct)("PayTerms")))
                            Param = sqlCom.Parameters.Add("@Remarks", Trim(dTabTrim.Rows.Item(ct)("Remarks")))
                            Param = sqlCom.Parameters.Add("@OpType", Trim(dTabTrim.Rows.Item(ct)("OpType")))
                            sqlCom.ExecuteNonQuery()
                        Next
                        dTabTrim = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
                'Process Details
                Try
                    If dsCost.Tables("tblCostProcessDetails").Rows.Count <> 0 Then
                        dTabProcess = dsCost.Tables("tblCostProcessDetails")
                        ' Process rows carry only a name, an amount and an id, plus the shared
                        ' CostNo, SLNO and OpType.
                        For ct = 0 To dTabProcess.Rows.Count - 1
                            sqlCom = New SqlCommand
                            Param = New SqlParameter

                            With sqlCom
                                .Connection = SqlCon
                                .CommandText = "kCostProcessSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = tr
                            End With
                            Param = sqlCom.Parameters.Add("@CostNo", Val(Cost_Id))
                            Param = sqlCom.Parameters.Add("@SLNO", Val(dTabProcess.Rows.Item(ct)("SLNO")))
                            Param = sqlCom.Parameters.Add("@ProcessName", Trim(dTabProcess.Rows.Item(ct)("ProcessName")))
                            Param = sqlCom.Parameters.Add("@Amount", Val(dTabProcess.Rows.Item(ct)("Amount")))
                            Param = sqlCom.Parameters.Add("@ProcessID", Val(dTabProcess.Rows.Item(ct)("ProcessID")))
                            Param = sqlCom.Parameters.Add("@OpType", Trim(dTabProcess.Rows.Item(ct)("OpType")))
                            sqlCom.ExecuteNonQuery()
                        Next
                        dTabProcess = Nothing
                    End If
                Catch ex As NullReferenceException
                End Try
            End If
            ' The commit is reached only when no exception escaped the header call or the detail
            ' loops. Until this point, nothing written is permanent.
            tr.Commit()
            ' Cost_Id is converted to text. Callers must tell success from failure by content: a
            ' number such as "57" means success, while any other text is an exception message.
            retVal = Cost_Id
        Catch sqlEx As Exception
            ' The rollback undoes the header and any detail rows already written under tr.
            If tr IsNot Nothing Then tr.Rollback()
            retVal = sqlEx.Message
        Finally
            ' Finally runs on both paths, so the connection is handed to DisposeConnect whether
            ' the save committed or rolled back.
            DisposeConnect()
            tr = Nothing
            sqlCom = Nothing
            Param = Nothing
            dsCost = Nothing
        End Try
        Return retVal
    End Function

#End Region

#Region " Process Methods for fabric Issue vs FabricReceipt "

    ''' <summary>
    ''' Returns the swatch image data for one fabric receipt detail line and serial number.
    ''' </summary>
    <WebMethod(Description:="Swatch Image Retrieve")> _
    Public Function SwatchImageRetrive(ByVal recdtlId As Int64, ByVal Sno As Integer) As DataSet
        Dim sqlCom As SqlCommand
        Dim Param As New SqlParameter
        ' DS is a class-level field that is replaced on each call, so the DataSet returned here is
        ' the one just filled.
        DS = New DataSet
        MakeConnect()
        Dim sqlId As Int64
        Try
            sqlCom = New SqlCommand
            Param = New SqlParameter

            With sqlCom
                .Connection = SqlCon
                .CommandText = "USP_SwatchImage_Retrieve"
                .CommandType = CommandType.StoredProcedure
                ' The command uses whatever the class-level sqlTran holds. This method neither
                ' begins nor ends a transaction.
                .Transaction = sqlTran
            End With

            ' Val turns the Int64 into a Double, so the parameter type is inferred from a Double.
            Param = sqlCom.Parameters.Add("@FabRecDtlid", Val(recdtlId))
            Param = sqlCom.Parameters.Add("@Sno", Val(Sno))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            ' Fill loads every result set the procedure returns as tables named Table, Table1 and
            ' so on, in the order they are returned.
            SqlDataAdap.Fill(DS)
            ' The DataSet is fully loaded in memory, so returning it from inside the Try is
            ' unaffected by the Finally closing the connection afterwards.
            Return DS
        Catch ex As Exception
            ' Throw rethrows the original exception with its stack trace, so callers see the SQL
            ' error itself. DisposeConnect still runs in the Finally block.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the print data for one fabric issue, keyed by its issue id.
    ''' </summary>
    <WebMethod(Description:="FAbric Issue Print")> _
    Public Function FabricPrintRetrive(ByVal recId As Int64) As DataSet
        Dim sqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Dim sqlId As Int64
        Try
            sqlCom = New SqlCommand
            Param = New SqlParameter

            With sqlCom
                .Connection = SqlCon
                .CommandText = "FabricIssuePrint"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' The procedure filters on @FabricIssue_id. recId is passed through Val just as in the
            ' other retrieve methods.
            Param = sqlCom.Parameters.Add("@FabricIssue_id", Val(recId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)
            Return DS
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function


    <WebMethod(Description:="FAbric Issue Print")> _
    Public Function FabricReceiptPrintRetrive(ByVal recId As Int64) As DataSet
        Dim sqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Dim sqlId As Int64
        Try
            sqlCom = New SqlCommand
            Param = New SqlParameter

            With sqlCom
                .Connection = SqlCon
                .CommandText = "FabricReceiptPrint"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Receipt printing uses a different key parameter name than issue printing, so the two
            ' methods cannot share a call with a single parameter name.
            Param = sqlCom.Parameters.Add("@FabRecId", Val(recId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)
            Return DS
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function


End Class
