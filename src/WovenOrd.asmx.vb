Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data.SqlClient
Imports System.Math
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    <WebMethod(Description:="Retrieve of Work Order Details")> _
    Public Function WorkOrderRet(ByVal lngWoNo As Long, ByVal lngIpono As Int64, ByVal StrMode As String) As XmlDocument

        ' Color-level rows come back from GetColorRet, and each one is expanded into four rows of
        ' DtSizeDetail: order, entered, allowed and balance quantities, with one column per
        ' distinct size.
        Dim DtColor As New DataTable
        Dim DtSizeDetail As DataTable
        Dim DrOrderQty, dtrEnterQty, DrAllowQty, DrBalQty As DataRow
        Dim DtWoDtl As New DataTable
        Dim drsizefilt() As DataRow
        Dim DsWorkOrd As New DataSet("WorkOrderDs")
        Dim DrSize As DataRow
        Dim Dtsize As New DataTable("tblSizeDtl")
        Dim DsValidation As New DataTable
        Dim DtValidation As New DataTable
        Dim DtWoDetail As New DataTable
        Try
            MakeConnect()
            ' These distinct sizes for the order fix the size columns and their order. Each size's
            ' index j in this table becomes column j + 8 in every detail row, and the same rows
            ' later fill tblSizeDtl, so both tables list sizes in the same order.
            DtWoDetail = GetDistinctSize(lngIpono)
            ' The table built here must already have one column per size, starting at ordinal 8,
            ' matching the rows of DtWoDetail. The loop below writes by ordinal, not by name.
            DtSizeDetail = CreateSizeWiseDataTable(lngIpono, True)
            ' The "N" argument picks the rWODistinctColorRet procedure, which takes the Ipono and
            ' the mode. StrMode is passed through unchanged.
            DtColor = GetColorRet(lngIpono, lngWoNo, "N", StrMode)
            ' Every color row adds exactly four rows, so a work order with 3 colors yields 12
            ' detail rows, in the order T, entered, A, B for each color.
            For i As Long = 0 To DtColor.Rows.Count - 1
                DrOrderQty = DtSizeDetail.NewRow
                dtrEnterQty = DtSizeDetail.NewRow
                DrAllowQty = DtSizeDetail.NewRow
                DrBalQty = DtSizeDetail.NewRow

                DrOrderQty("Type") = "T"
                ' Only the entered-quantity row keeps the Type that the color query returns. The
                ' other three get the fixed markers T, A and B so a client can tell the four rows
                ' apart.
                dtrEnterQty("Type") = DtColor.Rows(i).Item("Type")
                DrAllowQty("Type") = "A"
                DrBalQty("Type") = "B"

                DrOrderQty("OrderNo") = ""
                dtrEnterQty("OrderNo") = Trim(DtColor.Rows(i).Item("OrderNo"))
                DrAllowQty("OrderNo") = ""
                DrBalQty("OrderNo") = ""

                DrOrderQty("OrderId") = Val(DtColor.Rows(i).Item("OrderId").ToString)
                dtrEnterQty("OrderId") = Val(DtColor.Rows(i).Item("OrderId"))
                DrAllowQty("OrderId") = Val(DtColor.Rows(i).Item("OrderId"))
                DrBalQty("OrderId") = Val(DtColor.Rows(i).Item("OrderId"))

                DrOrderQty("Color") = ""
                dtrEnterQty("Color") = Trim(DtColor.Rows(i).Item("Color"))
                DrAllowQty("color") = ""
                DrBalQty("Color") = ""

                DrOrderQty("ColorId") = Val(DtColor.Rows(i).Item("ColorId").ToString)
                dtrEnterQty("ColorId") = Val(DtColor.Rows(i).Item("ColorId"))
                DrAllowQty("ColorId") = Val(DtColor.Rows(i).Item("ColorId"))
                DrBalQty("ColorId") = Val(DtColor.Rows(i).Item("ColorId"))

                ' Size-wise quantities for this order and color are read from rWoSizeWiseDetRet.
                ' Its rows are matched to size columns by SizeId below.
                DtWoDtl = GetSizeWiseRet(Val(DtColor.Rows(i).Item("OrderId")), CInt(DtColor.Rows(i).Item("ColorId")), lngWoNo, "N")
                'COLOR WISE DATA CREATION

                'SIZE  WISE DATA CREATION
                For j As Integer = 0 To DtWoDetail.Rows.Count - 1
                    ' The filter compares SizeId as a quoted literal, and only the first matching
                    ' row is used. For example, if the third distinct size (j = 2) has SizeId 41,
                    ' its quantities go into column 10 of all four rows.
                    drsizefilt = DtWoDtl.Select("SizeId='" & DtWoDetail.Rows(j).Item("SizeId").ToString & "'")
                    If drsizefilt.Length > 0 Then
                        DrOrderQty(j + 8) = Val(drsizefilt(0).Item("OrderQty"))
                        dtrEnterQty(j + 8) = Val(drsizefilt(0).Item("EnterQty"))
                        DrAllowQty(j + 8) = Val(drsizefilt(0).Item("allowQty"))
                        DrBalQty(j + 8) = Val(drsizefilt(0).Item("BalQty"))
                    Else
                        DrOrderQty(j + 8) = 0
                        dtrEnterQty(j + 8) = 0
                        DrAllowQty(j + 8) = 0
                        DrBalQty(j + 8) = 0
                    End If
                Next
                'END OF SIZE WISE DATA TABLE

                'RATES AND VARIOUS DETAILS ARE INSERTED ONLY IN THE ENTERED QUANTITY ROW
                DrBalQty("Allow") = 0
                ' Allow and Rate are taken from the first size-wise row only. This needs
                ' GetSizeWiseRet to return at least one row; with none, Rows(0) throws and the
                ' exception leaves through the rethrow below.
                dtrEnterQty("Allow") = Val(DtWoDtl.Rows(0).Item("Allow"))
                DrAllowQty("Allow") = 0
                DrOrderQty("Allow") = 0

                DrBalQty("Rate") = 0
                dtrEnterQty("Rate") = Val(DtWoDtl.Rows(0).Item("Rate"))
                DrAllowQty("Rate") = 0
                DrOrderQty("Rate") = 0

                DrBalQty("FacDelDt") = ""
                ' Empty delivery and ship dates are stored as empty strings, and the trimmed value
                ' is stored otherwise. Only the entered row carries these dates.
                If Not Trim(DtColor.Rows(i).Item("Factory_Delivery_Date")) = "" Then
                    dtrEnterQty("FacDelDt") = Trim(DtColor.Rows(i).Item("Factory_Delivery_Date"))
                Else
                    dtrEnterQty("FacDelDt") = ""
                End If
                DrAllowQty("FacDelDt") = ""
                DrOrderQty("FacDelDt") = ""

                DrBalQty("Buyer_Price") = ""
                ' Val turns a non-numeric or empty buyer price into 0. The three other rows get an
                ' empty string in this column instead.
                dtrEnterQty("Buyer_Price") = Val(DtColor.Rows(i).Item("BuyerPrice"))
                DrAllowQty("Buyer_Price") = ""
                DrOrderQty("Buyer_Price") = ""

                DrBalQty("ShipDt") = ""
                If Not Trim(DtColor.Rows(i).Item("ShipDt")) = "" Then
                    dtrEnterQty("ShipDt") = Trim(DtColor.Rows(i).Item("ShipDt"))
                Else
                    dtrEnterQty("ShipDt") = ""
                End If
                DrAllowQty("ShipDt") = ""
                DrOrderQty("ShipDt") = ""
                'END OF INSERTING DETAILS

                DtSizeDetail.Rows.Add(DrOrderQty)
                DtSizeDetail.Rows.Add(dtrEnterQty)
                DtSizeDetail.Rows.Add(DrAllowQty)
                DtSizeDetail.Rows.Add(DrBalQty)
            Next
            ' The table is renamed before it is added, so the XML produced by GetXMLDoc uses the
            ' element name Details.
            DtSizeDetail.TableName = "Details"
            DsWorkOrd.Tables.Add(DtSizeDetail)

            '-----------  Insert at Aug 20 2008 --------------------
            Dtsize = New DataTable("tblSizeDtl")
            ' This second table lists the sizes as their own table, so a client can label the
            ' numbered size columns of Details with their size names.
            Dtsize.Columns.Add("ASize", System.Type.GetType("System.String"))
            Dtsize.Columns.Add("SizeSlNo", System.Type.GetType("System.Int64"))
            Dtsize.Columns.Add("SizeId", System.Type.GetType("System.Int64"))


            For i As Integer = 0 To DtWoDetail.Rows.Count - 1
                DrSize = Dtsize.NewRow
                DrSize("ASize") = Trim(DtWoDetail.Rows(i).Item("ASize"))
                DrSize("SizeId") = Val(DtWoDetail.Rows(i).Item("SizeId"))
                DrSize("SizeSlNo") = Val(DtWoDetail.Rows(i).Item("SizeSlNo"))
                Dtsize.Rows.Add(DrSize)
            Next
            DsWorkOrd.Tables.Add(Dtsize)

            '--------------------------------------------------------
            '-----Code Start for Validation on Delete 2009/06/03 --------------
            DsValidation = WoValidation(lngWoNo)
            DtValidation = New DataTable
            ' A copy of the validation result is added under the name WoValidation.
            ' DataSet.Tables.Add raises an error if a table already belongs to another DataSet,
            ' and a copy belongs to none.
            DtValidation = DsValidation.Copy
            DtValidation.TableName = "WoValidation"
            DsWorkOrd.Tables.Add(DtValidation)
            '-----Code End for Validation on  Delete 2009/06/03 --------------
            Return GetXMLDoc(DsWorkOrd)
        Catch ex As Exception
            ' The bare Throw rethrows with the original stack. The Finally block still closes the
            ' connection on both success and failure.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' When CutSlip is "N", rWODistinctColorRet is called with Ipono, Mode and WoNo. Any other
    ''' value calls mRetWodtl with WoNo only.
    ''' </summary>
    Private Function GetColorRet(ByVal lngIpono As Int64, ByVal lngWoNo As Long, Optional ByVal CutSlip As String = "N", Optional ByVal StrMode As String = "Normal") As DataTable
        Dim GetColorRetSqlCmd As New SqlCommand
        Dim pWONo As New SqlParameter
        Dim DsOrderColor As New DataSet
        Dim DtOrderColor As DataTable

        With GetColorRetSqlCmd
            .CommandType = CommandType.StoredProcedure
            If CutSlip = "N" Then
                .CommandText = "rWODistinctColorRet"
            Else
                .CommandText = "mRetWodtl"
            End If


            .Connection = SqlCon
        End With
        If CutSlip = "N" Then
            pWONo = GetColorRetSqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            pWONo = GetColorRetSqlCmd.Parameters.Add("@Mode", Trim(StrMode))
        End If
        pWONo = GetColorRetSqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
        SqlDataAdap = New SqlClient.SqlDataAdapter(GetColorRetSqlCmd)
        ' The shared SqlDataAdap field is reassigned on every call. Only the first result set of
        ' the procedure is returned to the caller.
        SqlDataAdap.Fill(DsOrderColor)
        DtOrderColor = New DataTable("ColorDet")
        DtOrderColor = DsOrderColor.Tables(0)
        Return DtOrderColor
    End Function
    ''' <summary>
    ''' Cutslip chooses the procedure: "N", "Y" or "R". Only "R" also sends the cut slip number.
    ''' </summary>
    Private Function GetSizeWiseRet(ByVal lngOrderId As Long, ByVal IntColorId As Int32, ByVal lngWoNo As Long, Optional ByVal Cutslip As String = "N", Optional ByVal CutSlipNo As Integer = 0) As DataTable

        Dim GetWoDtlRet As New SqlCommand
        Dim pWONo As New SqlParameter
        Dim DsOrderSize As DataSet
        Dim DtOrderSize As DataTable
        Try
            DsOrderSize = New DataSet

            With GetWoDtlRet
                .CommandType = CommandType.StoredProcedure
                If Cutslip = "N" Then
                    .CommandText = "rWoSizeWiseDetRet"
                ElseIf Cutslip = "Y" Then
                    .CommandText = "mRetSizewisedetRet"
                ElseIf Cutslip = "R" Then
                    .CommandText = "mRetSizewisedetRet_Ex"
                End If

                .Connection = SqlCon
            End With
            pWONo = GetWoDtlRet.Parameters.Add("@OrderId", Val(lngOrderId))
            pWONo = GetWoDtlRet.Parameters.Add("@ColorId", Val(IntColorId))
            ' WoNo is sent as the trimmed text of the number rather than as a numeric value, so
            ' SQL Server converts it to the procedure's parameter type.
            pWONo = GetWoDtlRet.Parameters.Add("@WoNo", Trim(lngWoNo))
            If Cutslip = "R" Then
                pWONo = GetWoDtlRet.Parameters.Add("@CutSlipNo", Val(CutSlipNo))
            End If
            SqlDataAdap = New SqlClient.SqlDataAdapter(GetWoDtlRet)
            SqlDataAdap.Fill(DsOrderSize)
            DtOrderSize = New DataTable("SizeDet")
            DtOrderSize = DsOrderSize.Tables(0)
            Return DtOrderSize
        Catch ex As SqlException
            Dim strropcall As String = ex.Message()
            ' The SQL error is rethrown unchanged. The caller's Finally block, not this method,
            ' closes the connection.
            Throw
        End Try
    End Function
    <WebMethod(Description:="Deletion of Work Order")> _
    Public Function WorkOrderDelete(ByVal lngWoNo As Long) As String
        ' Three steps run in one transaction, in this order: the assortment update, the process
        ' assignment, and then rWorkOrderDel. Any exception rolls back all three.
        Dim WoDelSqlCmd As New SqlClient.SqlCommand
        Dim pWoNo, pParam1 As New SqlClient.SqlParameter
        Dim strRet As String
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            strRet = AssortUpdateWorkOrder(lngWoNo, 0)
            ' AssortUpdateWorkOrder returns Nothing on success, and VB treats Nothing as equal to
            ' "". Only a captured SQL error message raises the exception, which sends the method
            ' to the rollback.
            If strRet <> "" Then
                Throw New System.Exception(strRet)
            Else
                ' The 0 passed here follows the same pattern as the 0 type code passed to
                ' AssortUpdateWorkOrder. Both calls share sqlTran, so their work is undone with
                ' the delete on failure.
                WoOrderProcAssign(lngWoNo, 0)
            End If
            WoDelSqlCmd = New SqlClient.SqlCommand
            pParam1 = New SqlClient.SqlParameter
            With WoDelSqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rWorkOrderDel"
                .Transaction = sqlTran
            End With
            pWoNo = WoDelSqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
            WoDelSqlCmd.ExecuteNonQuery()

            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            ' The error text is returned to the client instead of thrown. A successful delete
            ' reaches the end without a Return, so the caller receives Nothing.
            Return ex.Message()
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message()
        Finally
            pWoNo = Nothing
            pParam1 = Nothing
            WoDelSqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs rUpdateAssort inside the caller's open sqlTran. SQL errors are turned into their
    ''' message text as the return value, and any other exception propagates.
    ''' </summary>
    Private Function AssortUpdateWorkOrder(ByVal lngWoNo As Long, ByVal intType As Int16)
        Dim UpdateAssortSqlCmd As New SqlClient.SqlCommand
        Dim pParam As New SqlClient.SqlParameter

        Try
            UpdateAssortSqlCmd = New SqlClient.SqlCommand
            pParam = New SqlClient.SqlParameter
            With UpdateAssortSqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rUpdateAssort"
                .Transaction = sqlTran
            End With
            pParam = UpdateAssortSqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
            pParam = UpdateAssortSqlCmd.Parameters.Add("@IntType", Val(intType))
            UpdateAssortSqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            Return ex.Message()
        End Try
    End Function
#Region "Wo process save"
    <WebMethod(Description:="WOProcess  Save")> _
    Public Function ProcessSave(ByVal xmlDoc As XmlDocument) As String
        ' Saving runs in three phases inside one transaction, all through kWOProcSave with
        ' different OpType values. First a Delete keyed on the first header row, then one call per
        ' row with that row's own OpType, and finally an Update for the work order.
        Dim DsProc As New DataSet("ProcDtl")
        Dim WoProSaveSqlCmd As SqlCommand
        Dim pParam As New SqlParameter
        Dim DtHeader As DataTable
        Dim i, LngOrderNo As Int32
        Dim DtDetail As DataTable
        ' The XML is turned into a DataSet before the connection opens. A malformed document
        ' therefore fails before any transaction starts.
        DsProc = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            'DeleteProcessforWorkNumber
            Try
                If Not DsProc.Tables("tblProcHdr").Rows.Count = 0 Then
                    DtHeader = DsProc.Tables("tblProcHdr")
                    WoProSaveSqlCmd = New SqlCommand
                    pParam = New SqlParameter
                    With WoProSaveSqlCmd
                        .Connection = SqlCon
                        .CommandText = "kWOProcSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' i is still 0 here, so the Delete call and the work order number saved for
                    ' the final Update both come from the first header row. For example, a first
                    ' row with WONO 15 and SLNO 2 sends a Delete for 15 and 2.
                    LngOrderNo = Val(DtHeader.Rows(i).Item("WONO"))
                    pParam = WoProSaveSqlCmd.Parameters.Add("@WONo", Val(DtHeader.Rows(i).Item("WONO")))
                    pParam = WoProSaveSqlCmd.Parameters.Add("@SLNo", Val(DtHeader.Rows(i).Item("SLNO")))
                    pParam = WoProSaveSqlCmd.Parameters.Add("@ProdProcessID", Val(DtHeader.Rows(i).Item("ProdProcessID")))
                    pParam = WoProSaveSqlCmd.Parameters.Add("@OpType", Trim("Delete"))
                    WoProSaveSqlCmd.ExecuteNonQuery()
                    DtHeader = Nothing
                End If
            Catch ex As SqlException
                sqlTran.Rollback()
                Return ex.Message
            Catch ex As NullReferenceException
            End Try
            Try
                If Not DsProc.Tables("tblProcHdr").Rows.Count = 0 Then
                    DtDetail = DsProc.Tables("tblProcHdr")
                    ' Each row is sent with its own OpType and its ProdProcessID as trimmed text.
                    ' A SQL error here is not caught locally, so it reaches the outer handler,
                    ' which rolls back and returns the message.
                    For i = 0 To DtDetail.Rows.Count - 1
                        WoProSaveSqlCmd = New SqlCommand
                        pParam = New SqlParameter
                        With WoProSaveSqlCmd
                            .Connection = SqlCon
                            .CommandText = "kWOProcSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        pParam = WoProSaveSqlCmd.Parameters.Add("@WONo", Val(DtDetail.Rows(i).Item("WONO")))
                        pParam = WoProSaveSqlCmd.Parameters.Add("@SLNo", Val(DtDetail.Rows(i).Item("SLNO")))
                        pParam = WoProSaveSqlCmd.Parameters.Add("@ProdProcessID", Trim(DtDetail.Rows(i).Item("ProdProcessID")))
                        pParam = WoProSaveSqlCmd.Parameters.Add("@OpType", Trim(DtDetail.Rows(i).Item("OpType")))
                        WoProSaveSqlCmd.ExecuteNonQuery()
                    Next i
                    DtDetail = Nothing
                End If
            Catch ex As NullReferenceException
            End Try
            Try
                If Not DsProc.Tables("tblProcHdr").Rows.Count = 0 Then
                    WoProSaveSqlCmd = New SqlCommand
                    pParam = New SqlParameter
                    With WoProSaveSqlCmd
                        .Connection = SqlCon
                        .CommandText = "kWOProcSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' The closing Update sends SLNo and ProdProcessID as 0 and relies only on the
                    ' work order number kept from the first phase. If that phase was skipped,
                    ' LngOrderNo stays 0.
                    pParam = WoProSaveSqlCmd.Parameters.Add("@WONo", LngOrderNo)
                    pParam = WoProSaveSqlCmd.Parameters.Add("@SLNo", 0)
                    pParam = WoProSaveSqlCmd.Parameters.Add("@ProdProcessID", 0)
                    pParam = WoProSaveSqlCmd.Parameters.Add("@OpType", Trim("Update"))
                    WoProSaveSqlCmd.ExecuteNonQuery()
                End If
            Catch ex As SqlException
                ' After a rollback in an inner handler the method returns at once. The Finally
                ' block then clears sqlTran and closes the connection, and the commit below is
                ' never reached.
                sqlTran.Rollback()
                Return ex.Message
            Catch ex As NullReferenceException
            End Try

            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlTran = Nothing
            WoProSaveSqlCmd = Nothing
            pParam = Nothing

            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Wo process Retrieve"

    ''' <summary>
    ''' All result sets from kWOProcRet are loaded into the shared DS field and returned as one XML
    ''' document. The strType argument is not sent to the procedure.
    ''' </summary>
    <WebMethod(Description:="WOProcess Details To Get")> _
       Public Function ProcRet(ByVal lngWONO As Int32, ByVal strType As String) As XmlDocument
        Dim WoProdRet As SqlCommand
        Dim pParam As New SqlParameter
        Dim COUNT As Int64
        DS = New DataSet
        MakeConnect()
        Try
            WoProdRet = New SqlCommand
            pParam = New SqlParameter
            With WoProdRet
                .Connection = SqlCon
                .CommandText = "kWOProcRet"
                .CommandType = CommandType.StoredProcedure
            End With
            pParam = WoProdRet.Parameters.Add("@WONO", Val(lngWONO))
            SqlDataAdap = New SqlClient.SqlDataAdapter(WoProdRet)
            ' Fill adds one table per result set to the fresh DataSet created above, so earlier
            ' calls leave no tables behind.
            SqlDataAdap.Fill(DS)
            Dim XMLDs As New XmlDocument
            XMLDs = GetXMLDoc(DS)
            Return XMLDs
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Deletes the instructions for a work order in its own transaction. Only SqlException leads to
    ''' a rollback with the message returned, and success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Instruction  Delete")> _
    Public Function DelWoIns(ByVal lngWoNo As Long, ByVal strType As Char) As String

        Dim WoInsDelSqlCmd As SqlClient.SqlCommand
        Dim pWoNo, pType As New SqlClient.SqlParameter
        Dim intRetVal As Int64
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            WoInsDelSqlCmd = New SqlClient.SqlCommand
            pWoNo = New SqlClient.SqlParameter
            pType = New SqlClient.SqlParameter
            With WoInsDelSqlCmd
                .Connection = SqlCon
                .CommandText = "rWoInsDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            pWoNo = WoInsDelSqlCmd.Parameters.Add("@WoNo", Val(lngWoNo))
            ' The Char argument is trimmed into a one-character string, so a space becomes an
            ' empty string before it reaches @Type.
            pType = WoInsDelSqlCmd.Parameters.Add("@Type", Trim(strType))
            WoInsDelSqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message()
        Finally
            WoInsDelSqlCmd = Nothing
            ' sqlTran is shared class state, so it is cleared here after a commit or rollback,
            ' before the connection is closed.
            sqlTran = Nothing
            pType = Nothing
            pWoNo = Nothing

            DisposeConnect()
        End Try
    End Function
End Class
