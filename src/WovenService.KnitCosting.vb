Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region "KNIT COSTING"
    ''' <summary>
    ''' Saves one knit costing, a header row followed by fabric, trim and process detail rows, all
    ''' inside one SqlTransaction on SqlCon, so a SqlException leaves none of them written. On
    ''' success the result is the cost number as a string. On a SqlException it is the SQL error
    ''' message followed by '~', and that trailing '~' is what separates the two. Other exception
    ''' types, such as a missing table or column in the input, are not caught here; they leave the
    ''' method after Finally has disposed the connection.
    ''' </summary>
    <WebMethod(Description:="Saving Of Knit Costing")> _
    Public Function SaveKnitCosting(ByVal XmlDoc As System.Xml.XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim Dset As New DataSet("CostDet")
        ' RetDataSet turns the posted XML into the DataSet that every later step reads. The tables
        ' tblKnitCostHdr, tblKnitFabricDtl, tblKnitTrimDtl and tblKnitProcessDtl must all be
        ' present, and the header table needs at least one row, because row 0 is read without a
        ' check.
        Dset = RetDataSet(XmlDoc)
        MakeConnect()
        Dim I As Integer
        Dim lngCostNo As Long
        Dim strReturn As String
        Dim Param As SqlParameter
        Dim Tran As SqlTransaction = Nothing
        Try
            ' BeginTransaction needs SqlCon to be open, so MakeConnect must run first. Every
            ' command below is bound to this transaction, because a command on SqlCon without it
            ' would fail while the transaction is pending.
            Tran = SqlCon.BeginTransaction()
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rKnitCostHdr"
                .Transaction = Tran
                .CommandType = CommandType.StoredProcedure
            End With
            ' Numeric columns pass through Val, so a blank or non-numeric value becomes 0 instead
            ' of raising an error. Text columns pass through Trim, which strips leading and
            ' trailing spaces. Only row 0 of the header table is used.
            Param = SqlCmd.Parameters.Add("@CompanyId", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("CompanyId")))
            Param = SqlCmd.Parameters.Add("@BuyerId", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("BuyerId")))
            Param = SqlCmd.Parameters.Add("@GarmentId", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("GarmentId")))
            Param = SqlCmd.Parameters.Add("@OrderNo", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OrderNo")))
            Param = SqlCmd.Parameters.Add("@Style", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("Style")))
            Param = SqlCmd.Parameters.Add("@ArtNo", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("ArtNo")))
            Param = SqlCmd.Parameters.Add("@CountryId", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("CountryId")))
            Param = SqlCmd.Parameters.Add("@Curr", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("Curr")))
            Param = SqlCmd.Parameters.Add("@GarmentType", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("GarmentType")))
            Param = SqlCmd.Parameters.Add("@SeasonId", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("SeasonId")))
            Param = SqlCmd.Parameters.Add("@ExRate", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("ExRate")))
            Param = SqlCmd.Parameters.Add("@Refer", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("Refer")))
            Param = SqlCmd.Parameters.Add("@TargetPrice", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("TargetPrice")))
            Param = SqlCmd.Parameters.Add("@AcheivedPrice", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("AcheivedPrice")))
            Param = SqlCmd.Parameters.Add("@OpType", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OpType")))
            Param = SqlCmd.Parameters.Add("@FabricCost", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("FabricCost")))
            Param = SqlCmd.Parameters.Add("@TrimCost", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("TrimCost")))
            Param = SqlCmd.Parameters.Add("@OverHeadPer", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OverHeadPer")))
            Param = SqlCmd.Parameters.Add("@OverHead", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OverHead")))
            Param = SqlCmd.Parameters.Add("@RejectPer", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("RejectPer")))
            Param = SqlCmd.Parameters.Add("@RejectAmt", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("RejectAmt")))
            Param = SqlCmd.Parameters.Add("@IntPer", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("IntPer")))
            Param = SqlCmd.Parameters.Add("@IntAmt", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("IntAmt")))
            Param = SqlCmd.Parameters.Add("@OthExp", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OthExp")))
            Param = SqlCmd.Parameters.Add("@Freight", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("Freight")))
            Param = SqlCmd.Parameters.Add("@ProfitPer", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("ProfitPer")))
            Param = SqlCmd.Parameters.Add("@AgentComPer", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("AgentComPer")))
            Param = SqlCmd.Parameters.Add("@AgentCom", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("AgentCom")))
            Param = SqlCmd.Parameters.Add("@AdjustAmt", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("AdjustAmt")))
            Param = SqlCmd.Parameters.Add("@CostDt", Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("CostDt")))
            Param = SqlCmd.Parameters.Add("@ProfitAmt", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("ProfitAmt")))
            Param = SqlCmd.Parameters.Add("@FtCost", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("FtCost")))
            Param = SqlCmd.Parameters.Add("@OtherCost", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OtherCost")))
            Param = SqlCmd.Parameters.Add("@NetTotal", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("NetTotal")))
            Param = SqlCmd.Parameters.Add("@TotGarCost", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("TotGarCost")))
            Param = SqlCmd.Parameters.Add("@Fob", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("Fob")))
            ' @CostNo is both sent and read back: rKnitCostHdr receives the existing number and
            ' can write a value into it, which is why the direction and Int64 type are set after
            ' Add. Param is reassigned on every Add, so here it holds this last parameter, and its
            ' Value after execution is the returned number.
            Param = SqlCmd.Parameters.Add("@CostNo", Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("CostNo")))
            Param.Direction = ParameterDirection.InputOutput
            Param.DbType = DbType.Int64
            SqlCmd.ExecuteNonQuery()
            ' For OpType 'New' the number assigned by the procedure is used; for any other OpType
            ' the number sent in the header is kept. Example: a new costing sent with CostNo 0 and
            ' given 1234 by the procedure links every detail row below to 1234.
            If (Trim(Dset.Tables("tblKnitCostHdr").Rows(0).Item("OpType")) = "New") Then
                lngCostNo = Val(Param.Value)
            Else
                lngCostNo = Val(Dset.Tables("tblKnitCostHdr").Rows(0).Item("CostNo"))
            End If
            'Knit Fabric Detail   
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCostFabricDtl"
                .Transaction = Tran
                .CommandType = CommandType.StoredProcedure
            End With
            ' Each fabric row becomes one call of rCostFabricDtl, linked to the header by
            ' lngCostNo, and an empty table makes no calls. The same command object is reused for
            ' every row.
            For I = 0 To Dset.Tables("tblKnitFabricDtl").Rows.Count - 1
                Param = SqlCmd.Parameters.Add("@CostNo", Val(lngCostNo))
                Param = SqlCmd.Parameters.Add("@Component", Trim(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("Component")))
                Param = SqlCmd.Parameters.Add("@YarnType", Trim(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("YarnType")))
                Param = SqlCmd.Parameters.Add("@Fabric", Trim(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("Fabric")))
                Param = SqlCmd.Parameters.Add("@GSM", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("GSM")))
                Param = SqlCmd.Parameters.Add("@ProcessAmt", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("ProcessAmt")))
                Param = SqlCmd.Parameters.Add("@InsertId", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("InsertId")))
                Param = SqlCmd.Parameters.Add("@SlNo", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SlNo")))
                Param = SqlCmd.Parameters.Add("@WastePer", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("WastePer")))
                Param = SqlCmd.Parameters.Add("@WasteAmt", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("WasteAmt")))
                Param = SqlCmd.Parameters.Add("@SqPerMtr", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SqlPerMtr")))
                Param = SqlCmd.Parameters.Add("@ChestInch", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("ChestInch")))
                Param = SqlCmd.Parameters.Add("@ChestCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("ChestCms")))
                Param = SqlCmd.Parameters.Add("@ChestExCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("ChestExCms")))
                Param = SqlCmd.Parameters.Add("@ChestCons", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("ChestCons")))

                Param = SqlCmd.Parameters.Add("@BodyInch", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("BodyInch")))
                Param = SqlCmd.Parameters.Add("@BodyCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("BodyCms")))
                Param = SqlCmd.Parameters.Add("@BodyExCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("BodyExCms")))
                Param = SqlCmd.Parameters.Add("@BodyCons", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("BodyCons")))

                Param = SqlCmd.Parameters.Add("@SleaveInch", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SleaveInch")))
                Param = SqlCmd.Parameters.Add("@SleaveCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SleaveCms")))
                Param = SqlCmd.Parameters.Add("@SleaveExCms", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SleaveExCms")))
                Param = SqlCmd.Parameters.Add("@SleaveCons", Val(Dset.Tables("tblKnitFabricDtl").Rows(I).Item("SleaveCons")))
                SqlCmd.ExecuteNonQuery()
                ' Clearing after each execution lets the next row add its parameters afresh;
                ' without it, the second row would add a second set of same-named parameters to
                ' the command.
                SqlCmd.Parameters.Clear()
            Next

            'Knit Trim Detail
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCostTrimDtl"
                .Transaction = Tran
                .CommandType = CommandType.StoredProcedure
            End With
            ' Trim rows follow the same pattern as fabric rows: one rCostTrimDtl call per row,
            ' keyed by lngCostNo, with the parameter list cleared between rows.
            For I = 0 To Dset.Tables("tblKnitTrimDtl").Rows.Count - 1
                Param = SqlCmd.Parameters.Add("@CostNo", Val(lngCostNo))
                Param = SqlCmd.Parameters.Add("@TrimId", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("TrimId")))
                Param = SqlCmd.Parameters.Add("@SlNo", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("SlNo")))
                Param = SqlCmd.Parameters.Add("@Qty", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("Qty")))
                Param = SqlCmd.Parameters.Add("@Cons", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("Cons")))
                Param = SqlCmd.Parameters.Add("@Rate", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("Rate")))
                Param = SqlCmd.Parameters.Add("@Amount", Val(Dset.Tables("tblKnitTrimDtl").Rows(I).Item("Amount")))
                SqlCmd.ExecuteNonQuery()
                SqlCmd.Parameters.Clear()
            Next

            'Knit Process Detail 
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCostProcessDtl"
                .Transaction = Tran
                .CommandType = CommandType.StoredProcedure
            End With
            For I = 0 To Dset.Tables("tblKnitProcessDtl").Rows.Count - 1
                Param = SqlCmd.Parameters.Add("@CostNo", Val(lngCostNo))
                Param = SqlCmd.Parameters.Add("@ProcessText", Trim(Dset.Tables("tblKnitProcessDtl").Rows(I).Item("Process")))
                Param = SqlCmd.Parameters.Add("@Amount", Val(Dset.Tables("tblKnitProcessDtl").Rows(I).Item("Amount")))
                ' @SlNo comes from the loop index, not from the row, so process rows are numbered
                ' by their order in the table starting at 0; three rows get 0, 1 and 2.
                Param = SqlCmd.Parameters.Add("@SlNo", Val(I))
                Param = SqlCmd.Parameters.Add("@InsertId", Val(Dset.Tables("tblKnitProcessDtl").Rows(I).Item("InsertId")))
                Param = SqlCmd.Parameters.Add("@ProcessId", Val(Dset.Tables("tblKnitProcessDtl").Rows(I).Item("ProcessId")))
                SqlCmd.ExecuteNonQuery()
                SqlCmd.Parameters.Clear()
            Next
            ' Commit runs only after the header and every detail call have succeeded; any earlier
            ' SqlException skips it and lands in the Catch below.
            Tran.Commit()
            strReturn = lngCostNo
        Catch sqlExp As SqlException
            ' Tran is Nothing when BeginTransaction itself failed, so the check avoids a second
            ' exception during the rollback.
            If Not Tran Is Nothing Then Tran.Rollback()
            strReturn = sqlExp.Message & "~"
        Finally
            Param = Nothing
            SqlCmd = Nothing
            ' DisposeConnect runs on every path, including exceptions that are not SqlException
            ' and are passed on to the caller.
            DisposeConnect()
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Reads one costing by its number through rKnitCostRetrieve and returns the filled DataSet
    ''' converted to XML by GetXMLDoc. The data is loaded into the shared DS field rather than a
    ''' local, and any exception is passed on unchanged after the connection is disposed.
    ''' </summary>
    <WebMethod(Description:="Knitted Costing Retrieve")> _
    Public Function KnitCostRet(ByVal lngCostno As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            Param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rKnitCostRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCmd.Parameters.Add("@CostNo", Val(lngCostno))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill creates one table per result set the procedure returns, so the XML carries
            ' whatever sets rKnitCostRetrieve produces.
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New System.Xml.XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch sqlExp As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a costing by its number with a single rKnitCostDel call and no transaction. On a
    ''' SqlException the result is the SQL error message; on success strResult is never assigned, so
    ''' the caller receives Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function KnitCostingDelete(ByVal lngCostNo As Long) As String
        Dim strResult As String
        Dim SqlCmd As New SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rKnitCostDel"
            End With
            Param = SqlCmd.Parameters.Add("@CostNo", lngCostNo)
            SqlCmd.ExecuteNonQuery()
        Catch sqlExp As SqlException
            strResult = sqlExp.Message
        Finally
            ' The connection is closed directly here rather than through DisposeConnect, and the
            ' Nothing check lets this line run even when SqlCon was never assigned.
            If Not SqlCon Is Nothing Then SqlCon.Close()
        End Try
        Return strResult
    End Function
#End Region
End Class
