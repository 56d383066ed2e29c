Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Writes one commercial costing inside a single transaction: a header, then yarn, production
    ''' and process detail rows. It returns the costing number as text, or a database error message
    ''' ending in a "~" character. The XML becomes tables tblCommCostHdr, tblCommYarnDtl,
    ''' tblCommProdCostDtl and tblCommProcessDtl, and only row 0 of the header table is read. Only
    ''' SqlException is caught, so any other exception leaves the method after the Finally block
    ''' runs, without the explicit rollback.
    ''' </summary>
    <WebMethod(Description:="Saving Of Commercial Costing")> _
    Public Function CommercialCostSave(ByVal XmlDoc As XmlDocument) As String
        ' RetDataSet replaces the empty DataSet created above. Every later step reads tables from
        ' this result by name, so if a table is missing, its Tables(...) lookup returns Nothing
        ' and the next Rows access throws.
        Dim dsCost = New DataSet("CommCost")
        Dim cmd As SqlCommand
        Dim i As Integer
        dsCost = RetDataSet(XmlDoc)
        ' MakeConnect must run before SqlCon is used, because the transaction below is begun on it
        ' and every command is bound to both.
        MakeConnect()
        Dim SqlParam As SqlParameter
        Dim lngCommNo As Long
        Dim SqlTrans As SqlTransaction = Nothing
        Try
            SqlTrans = SqlCon.BeginTransaction()
            cmd = New SqlCommand
            SqlParam = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rCommercialHdrSave"
                ' Every command in this method carries SqlTrans. SqlClient refuses to run a
                ' command on a connection with a pending local transaction unless the command is
                ' enlisted in it, and sharing the transaction makes the header and all details
                ' commit or roll back together.
                .Transaction = SqlTrans
                .CommandType = CommandType.StoredProcedure
            End With

            ' Numeric fields go through Val, which reads the leading numeric part of the text, so
            ' "12.5kg" becomes 12.5 and text with no leading number becomes 0 instead of failing.
            ' Val returns a Double, so these parameters are inferred as floating-point values.
            SqlParam = cmd.Parameters.Add("@CompanyId", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CompanyId")))
            SqlParam = cmd.Parameters.Add("@BuyerId", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("BuyerId")))
            SqlParam = cmd.Parameters.Add("@GarmentId", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("GarmentId")))
            ' Text fields go through Trim, which drops leading and trailing spaces before the
            ' value reaches the procedure.
            SqlParam = cmd.Parameters.Add("@OrderNo", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OrderNo")))
            SqlParam = cmd.Parameters.Add("@Style", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("Style")))
            SqlParam = cmd.Parameters.Add("@ArtNo", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("ArtNo")))
            SqlParam = cmd.Parameters.Add("@CountryId", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CountryId")))

            SqlParam = cmd.Parameters.Add("@Curr", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("Curr")))
            SqlParam = cmd.Parameters.Add("@GarmentType", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("GarmentType")))
            SqlParam = cmd.Parameters.Add("@SeasonId", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("SeasonId")))
            SqlParam = cmd.Parameters.Add("@ExRate", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("ExRate")))
            SqlParam = cmd.Parameters.Add("@Refer", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("Refer")))
            SqlParam = cmd.Parameters.Add("@TargetPrice", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("TargetPrice")))
            SqlParam = cmd.Parameters.Add("@AcheivedPrice", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("AcheivedPrice")))
            SqlParam = cmd.Parameters.Add("@OpType", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OpType")))
            SqlParam = cmd.Parameters.Add("@FabricCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("FabricCost")))
            SqlParam = cmd.Parameters.Add("@TrimCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("TrimCost")))
            SqlParam = cmd.Parameters.Add("@CmtCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CmtCost")))
            SqlParam = cmd.Parameters.Add("@ProdCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CmtCost")))
            SqlParam = cmd.Parameters.Add("@OverHeadPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OverHeadPer")))
            SqlParam = cmd.Parameters.Add("@OverHead", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OverHead")))
            SqlParam = cmd.Parameters.Add("@RejectPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("RejectPer")))
            SqlParam = cmd.Parameters.Add("@RejectAmt", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("RejectAmt")))

            SqlParam = cmd.Parameters.Add("@IntPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("IntPer")))
            SqlParam = cmd.Parameters.Add("@IntAmt", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("IntAmt")))
            SqlParam = cmd.Parameters.Add("@OthExp", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OthExp")))
            SqlParam = cmd.Parameters.Add("@Freight", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("Freight")))
            SqlParam = cmd.Parameters.Add("@ProfitPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("ProfitPer")))
            SqlParam = cmd.Parameters.Add("@AgentComPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("AgentComPer")))
            SqlParam = cmd.Parameters.Add("@AgentCom", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("AgentCom")))
            SqlParam = cmd.Parameters.Add("@AdjustAmt", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("AdjustAmt")))

            SqlParam = cmd.Parameters.Add("@CommDt", Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CommDt")))
            SqlParam = cmd.Parameters.Add("@ProfitAmt", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("ProfitAmt")))
            SqlParam = cmd.Parameters.Add("@TotalCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("TotalCost")))
            SqlParam = cmd.Parameters.Add("@OtherCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OtherCost")))
            SqlParam = cmd.Parameters.Add("@SaltPer", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("SaltPer")))

            SqlParam = cmd.Parameters.Add("@SaltAmt", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("SaltAmt")))
            SqlParam = cmd.Parameters.Add("@NetTotal", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("NetTotal")))
            SqlParam = cmd.Parameters.Add("@TotGarCost", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("TotGarCost")))
            SqlParam = cmd.Parameters.Add("@Fob", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("Fob")))
            ' @CommNo is added last so that SqlParam still refers to it when its direction and
            ' type are set and when its value is read back after the call.
            SqlParam = cmd.Parameters.Add("@CommNo", Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CommNo")))
            ' InputOutput lets the same parameter carry an existing number in and the number set
            ' by the procedure back out. It is typed Int64 to match the Long it is read into.
            SqlParam.Direction = ParameterDirection.InputOutput
            SqlParam.DbType = DbType.Int64
            cmd.ExecuteNonQuery()
            ' Only OpType "New" takes the key from the procedure's output; for any other value the
            ' number sent in is reused. For example, a new costing sent with CommNo 0 and given
            ' 1045 by the procedure saves its details under 1045, while an edit of 1045 keeps
            ' 1045.
            If Trim(dsCost.Tables("tblCommCostHdr").Rows(0).Item("OpType")) = "New" Then
                lngCommNo = Val(SqlParam.Value)
            Else
                lngCommNo = Val(dsCost.Tables("tblCommCostHdr").Rows(0).Item("CommNo"))
            End If
            '''''''Dtls Insertion

            cmd = New SqlCommand
            SqlParam = New SqlParameter
            With cmd
                .Connection = SqlCon
                ' Each detail block reuses one command for all its rows: it re-adds the parameters
                ' for each row and clears them after execution. Without the Clear, the second row
                ' would carry every parameter twice.
                .CommandText = "rCommercialYarnDtlSave"
                .Transaction = SqlTrans
                .CommandType = CommandType.StoredProcedure
            End With
            ' With zero yarn rows the loop body never runs and nothing is written for yarn. The
            ' same holds for the two loops below.
            For i = 0 To dsCost.Tables("tblCommYarnDtl").Rows.Count - 1
                ' Every detail row is tied to lngCommNo rather than to the header table's CommNo,
                ' so a new costing's details use the number assigned a moment earlier in the same
                ' transaction.
                SqlParam = cmd.Parameters.Add("@CommNo", Val(lngCommNo))
                SqlParam = cmd.Parameters.Add("@Component", Trim(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("Component")))
                SqlParam = cmd.Parameters.Add("@YarnType", Trim(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("YarnType")))
                SqlParam = cmd.Parameters.Add("@Content", Trim(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("Content")))
                SqlParam = cmd.Parameters.Add("@Fabric", Trim(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("Fabric")))
                SqlParam = cmd.Parameters.Add("@GSM", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("GSM")))
                SqlParam = cmd.Parameters.Add("@ProcessAmt", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ProcessAmt")))
                SqlParam = cmd.Parameters.Add("@InsertId", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("InsertId")))
                SqlParam = cmd.Parameters.Add("@SlNo", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SlNo")))
                SqlParam = cmd.Parameters.Add("@WastePer", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("WastePer")))
                SqlParam = cmd.Parameters.Add("@WasteAmt", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("WasteAmt")))

                SqlParam = cmd.Parameters.Add("@SqPerMtr", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SqlPerMtr")))
                SqlParam = cmd.Parameters.Add("@PcsPerWgt", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("PcsPerWgt")))
                SqlParam = cmd.Parameters.Add("@ClothRate", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ClothRate")))
                SqlParam = cmd.Parameters.Add("@ChestInch", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ChestInch")))
                SqlParam = cmd.Parameters.Add("@ChestCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ChestCms")))
                SqlParam = cmd.Parameters.Add("@ChestExCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ChestExCms")))
                SqlParam = cmd.Parameters.Add("@ChestCons", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("ChestCons")))
                SqlParam = cmd.Parameters.Add("@BodyInch", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("BodyInch")))
                SqlParam = cmd.Parameters.Add("@BodyCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("BodyCms")))
                SqlParam = cmd.Parameters.Add("@BodyExCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("BodyExCms")))
                SqlParam = cmd.Parameters.Add("@BodyCons", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("BodyCons")))
                SqlParam = cmd.Parameters.Add("@SleaveInch", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SleaveInch")))
                SqlParam = cmd.Parameters.Add("@SleaveCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SleaveCms")))
                SqlParam = cmd.Parameters.Add("@SleaveExCms", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SleaveExCms")))
                SqlParam = cmd.Parameters.Add("@SleaveCons", Val(dsCost.Tables("tblCommYarnDtl").Rows(i).Item("SleaveCons")))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            'production dtl save
            cmd = New SqlCommand
            SqlParam = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rCommercialProdDtlSave"
                .Transaction = SqlTrans
                .CommandType = CommandType.StoredProcedure
            End With
            ' Production rows take their serial number from the SlNo column as sent.
            For i = 0 To dsCost.Tables("tblCommProdCostDtl").Rows.Count - 1
                SqlParam = cmd.Parameters.Add("@CommNo", Val(lngCommNo))
                SqlParam = cmd.Parameters.Add("@ProdName", Trim(dsCost.Tables("tblCommProdCostDtl").Rows(i).Item("ProdName")))
                SqlParam = cmd.Parameters.Add("@ProdCost", Val(dsCost.Tables("tblCommProdCostDtl").Rows(i).Item("ProdCost")))
                SqlParam = cmd.Parameters.Add("@SlNo", Val(dsCost.Tables("tblCommProdCostDtl").Rows(i).Item("SlNo")))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            'process dtl save
            cmd = New SqlCommand
            SqlParam = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rCommercialProcDtlSave"
                .Transaction = SqlTrans
                .CommandType = CommandType.StoredProcedure
            End With
            For i = 0 To dsCost.Tables("tblCommProcessDtl").Rows.Count - 1
                SqlParam = cmd.Parameters.Add("@CommNo", Val(lngCommNo))
                SqlParam = cmd.Parameters.Add("@ProcessText", Trim(dsCost.Tables("tblCommProcessDtl").Rows(i).Item("Process")))
                SqlParam = cmd.Parameters.Add("@Amount", Val(dsCost.Tables("tblCommProcessDtl").Rows(i).Item("Amount")))
                ' Process rows are numbered from the loop index, not from a column, so three rows
                ' are stored as 0, 1 and 2 in the order they appear in the table.
                SqlParam = cmd.Parameters.Add("@SlNo", Val(i))
                SqlParam = cmd.Parameters.Add("@InsertId", Val(dsCost.Tables("tblCommProcessDtl").Rows(i).Item("InsertId")))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' The commit is reached only after the header call and all three detail loops have run
            ' without error.
            SqlTrans.Commit()
            ' Assigning the Long to the String result yields its digits, for example "1045".
            CommercialCostSave = lngCommNo
        Catch SqlExp As SqlException
            ' SqlTrans is still Nothing if BeginTransaction itself failed, so this check avoids
            ' calling Rollback on a transaction that does not exist.
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            ' Chr(126) is "~". A numeric result never contains it, so the trailing character
            ' separates an error from a success.
            CommercialCostSave = SqlExp.Message & Chr(126)
        Finally
            SqlParam = Nothing
            cmd = Nothing
            ' DisposeConnect runs on success, after a caught SqlException, and when any other
            ' exception passes through.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Loads one costing by number through rCommercialDtlRet and returns every result set it
    ''' produces as an XmlDocument built by GetXMLDoc. The data goes into the shared DS member,
    ''' which is replaced on each call. Errors are rethrown unchanged once the Finally block has
    ''' released the connection.
    ''' </summary>
    <WebMethod(Description:="Retrieval of Commercial Costing")> _
    Public Function CommercialCostRet(ByVal lngCommNo As Long) As XmlDocument
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Dim SqlCmd As SqlCommand
        MakeConnect()
        Dim XmlDoc As XmlDocument
        Try
            SqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCommercialDtlRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@CommNo", Val(lngCommNo))
            ' The adapter fills one DataTable for each result set the procedure returns, named
            ' Table, Table1 and so on, since no mappings are set.
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            CommercialCostRet = XmlDoc
        Catch Exp As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one costing through rCommercialCostDel. On success nothing is assigned to the
    ''' result, so the caller receives Nothing; a non-empty string is the text of a database error.
    ''' This method closes SqlCon directly instead of calling DisposeConnect.
    ''' </summary>
    <WebMethod> _
    Public Function CommercialCostDelete(ByVal lngCommNo As Long) As String
        Dim cmd As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rCommercialCostDel"
            End With
            ' The Long is passed as it is, without going through Val.
            SqlParam = cmd.Parameters.Add("@CommNo", lngCommNo)
            cmd.ExecuteNonQuery()
        Catch SqlExp As SqlException
            CommercialCostDelete = SqlExp.Message
        Finally
            SqlCon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a purchase order through rPurDel and reports whether the call affected any rows. It
    ''' assigns the shared SqlCmd member rather than a local command. There is no Catch, so any
    ''' error propagates after DisposeConnect.
    ''' </summary>
    <WebMethod> _
    Public Function Purchase_Delete(ByVal lngPoNo As Integer) As Boolean
        MakeConnect()
        Dim intRet As Integer
        Try
        SqlCmd = New SqlCommand
        Dim SqlParam As New SqlParameter
        With SqlCmd
            .Connection = SqlCon
            .CommandText = "rPurDel"
            .CommandType = CommandType.StoredProcedure
            SqlParam = .Parameters.Add("@PoNo", lngPoNo)
        End With
        intRet = SqlCmd.ExecuteNonQuery
        Finally
            DisposeConnect()
        End Try
        ' ExecuteNonQuery returns the affected-row count, so only an exact 0 gives False. A
        ' procedure that suppresses row counts reports -1, and the method then returns True.
        If intRet = 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Writes a purchase header and its lines, read from an XML file at a fixed path on the
    ''' server's disk rather than from the request. strOptype "New" takes the number from
    ''' GetSalesMaxNo; any other value reuses lngPoNo. The result is True whenever no exception
    ''' occurs, including when the file holds no tables and nothing is written.
    ''' </summary>
    <WebMethod()> _
    Public Function SalesSave(ByVal strOptype As String, ByVal lngPoNo As Long) As Boolean
        Dim cmd As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim lngMaxNo, lngCount As Long
        Dim Docset As DataSet = New DataSet
        ' ReadXml runs before MakeConnect and outside the Try, so a missing or unreadable file
        ' throws before any connection is made.
        Docset.ReadXml("C:\Target Transaction Files\COMFile.xml")
        MakeConnect()
        Try
        If strOptype = "New" Then
            lngMaxNo = GetSalesMaxNo()
        Else
            lngMaxNo = lngPoNo
        End If
        If Docset.Tables.Count <> 0 Then
            Dim tblSales As DataTable
            cmd = New SqlCommand
            SqlParam = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rPurhdrIns"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Header and line values are passed without Val or Trim, so their types are whatever
            ' ReadXml produced for those columns.
            SqlParam = cmd.Parameters.Add("@PoNo", Val(lngMaxNo))

            SqlParam = cmd.Parameters.Add("@PoDate", Docset.Tables("tblPurHdr").Rows(0).Item("PoDate"))
            SqlParam = cmd.Parameters.Add("@DelDate", Docset.Tables("tblPurHdr").Rows(0).Item("DelDate"))
            SqlParam = cmd.Parameters.Add("@SupId", Docset.Tables("tblPurHdr").Rows(0).Item("SupId"))

            SqlParam = cmd.Parameters.Add("@OpType", Docset.Tables("tblPurHdr").Rows(0).Item("OpType"))
            ' The header and each line execute without a transaction, so rows written before a
            ' failing call remain in the database.
            cmd.ExecuteNonQuery()
            tblSales = Docset.Tables("tblPurDtl")
            ' A fresh command is built for each line instead of clearing parameters. Lines are
            ' numbered from 1 through lngCount + 1, so three rows get PoSNo 1, 2 and 3.
            For lngCount = 0 To tblSales.Rows.Count - 1
                cmd = New SqlCommand
                SqlParam = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "rPurDtlIns"
                    .CommandType = CommandType.StoredProcedure
                End With
                SqlParam = cmd.Parameters.Add("@PoNo", lngMaxNo)
                SqlParam = cmd.Parameters.Add("@PoSNo", lngCount + 1)
                SqlParam = cmd.Parameters.Add("@ItemId", Docset.Tables("tblPurDtl").Rows(lngCount).Item("ItemId"))
                SqlParam = cmd.Parameters.Add("@Rate", Docset.Tables("tblPurDtl").Rows(lngCount).Item("Rate"))
                SqlParam = cmd.Parameters.Add("@nQty", Docset.Tables("tblPurDtl").Rows(lngCount).Item("nQty"))
                SqlParam = cmd.Parameters.Add("@Amount", Docset.Tables("tblPurDtl").Rows(lngCount).Item("Amount"))
                SqlParam = cmd.Parameters.Add("@Unit", Docset.Tables("tblPurDtl").Rows(lngCount).Item("Unit"))

                cmd.ExecuteNonQuery()
            Next
            tblSales = Nothing
        End If
        Finally
            DisposeConnect()
        End Try
        ' This line is reached only when no exception was thrown, so False is never returned.
        Return True
    End Function
End Class
