Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Data.SqlClient


Partial Public Class WovenService
    Inherits System.Web.Services.WebService



    ''' <summary>
    ''' Exposes web methods that delete trim or fabric specs for an order, report whether a
    ''' trim-spec procedure touched any rows, build a color-by-size order grid as XML, and save a
    ''' work order header with its detail rows. Each web method opens SqlCon through MakeConnect and
    ''' releases it through DisposeConnect in a Finally block, so the fields SqlCon, sqlTran and
    ''' SqlDataAdap are shared by all the steps of one call. The private helpers run a stored
    ''' procedure on the already open SqlCon and return its first result table. WorkOrderDetNew uses
    ''' GetDistinctSize to shape the grid's columns, then GetColor and GetSizeWise to fill one row
    ''' per color. WorkOrderSave runs its header, detail and follow-up steps in one transaction and
    ''' returns either the work order number or an error text ending in "~".
    ''' </summary>
    <WebMethod(Description:="Trim Spec Details to Delete")> _
   Public Function rTrimSpecDel(ByVal lngOrderid As Long) As String
        Dim sqlComm As SqlCommand
        Dim arPara As New SqlParameter
        Try
            MakeConnect()
            ' The transaction is stored in the field sqlTran so that the Catch and Finally blocks
            ' can reach it.
            sqlTran = SqlCon.BeginTransaction()
            sqlComm = New SqlCommand
            arPara = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "rTrimSpecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val turns the Long into its text and then parses it back, so the parameter's type is
            ' inferred from a Double value.
            arPara = sqlComm.Parameters.Add("@Orderid", Val(lngOrderid))
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch ex As SqlException
            ' Only a SqlException is caught and returned as text. Any other exception reaches the
            ' caller after Finally closes the connection. A successful run reaches End Function
            ' without a Return, so the result is Nothing.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlComm = Nothing : sqlTran = Nothing : arPara = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Same flow as rTrimSpecDel, but it runs the rFabSpecDel procedure: on success it commits and
    ''' returns Nothing, and on a SqlException it rolls back and returns the message text.
    ''' </summary>
    <WebMethod(Description:="Fabric Spec Details to Delete")> _
Public Function rFabSpecDel(ByVal lngOrderid As Long) As String
        Dim sqlComm As SqlCommand
        Dim arPara As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlComm = New SqlCommand
            arPara = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "rFabSpecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            arPara = sqlComm.Parameters.Add("@Orderid", Val(lngOrderid))
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlComm = Nothing : sqlTran = Nothing : arPara = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs bTrimSpecRetDel with no transaction and turns the affected-row count into a Boolean.
    ''' </summary>
    <WebMethod(Description:="Trim Spec Details to Delete")> _
    Public Function bTrimSpecUpdDel(ByVal lngOrderid As Long, ByVal Optype As String, ByVal StrCond As String) As Boolean
        Dim sqlComm As SqlCommand
        Dim arPara As New SqlParameter
        Dim RetValue As Integer
        Try
            MakeConnect()
            sqlComm = New SqlCommand
            arPara = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "bTrimSpecRetDel"
                .CommandType = CommandType.StoredProcedure
            End With
            arPara = sqlComm.Parameters.Add("@Orderid", Val(lngOrderid))
            arPara = sqlComm.Parameters.Add("@Optype", Optype)
            arPara = sqlComm.Parameters.Add("@StrCond", StrCond)
            ' ExecuteNonQuery returns the number of rows affected, or -1 when the procedure
            ' reports no count. For example, 3 rows gives True, 0 gives False, and -1 also gives
            ' True.
            RetValue = sqlComm.ExecuteNonQuery()
            If (RetValue = 0) Then
                Return False
            Else
                Return True
            End If
        Catch ex As SqlException
            ' A database error gives the same False as "no rows", so the caller cannot tell the
            ' two cases apart.
            Return False
        Finally
            sqlComm = Nothing : arPara = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataSet named WorkOrderDs as XML. Its "Details" table has one row per color with
    ''' eight fixed columns followed by one quantity column per distinct size, and its "tblSizeDtl"
    ''' table lists those sizes.
    ''' </summary>
    <WebMethod(Description:="Retreival of New Order Details")> _
    Public Function WorkOrderDetNew(ByVal lngIpono As Long) As XmlDocument
        Dim dtMain As New DataTable : Dim dtSize As New DataTable : Dim dtColor As New DataTable : Dim dsView As New DataSet : Dim dtDtlView As New DataTable
        Dim dtTblSize As New DataTable : Dim ds As New DataSet("WorkOrderDs") : ds.AcceptChanges()
        Try
            Dim drNew As DataRow
            MakeConnect()
            ' This list drives the size index j below. CreateSizeWiseDataTable calls the same
            ' procedure again to build its columns, so both calls must return the sizes in the
            ' same order for each quantity to land under the right heading.
            dtSize = GetDistinctSize(lngIpono)
            dtTblSize = dtSize
            dtTblSize.AcceptChanges()
            dtMain = CreateSizeWiseDataTable(lngIpono)
            dtColor = GetColor(lngIpono)
            For i As Long = 0 To dtColor.Rows.Count - 1
                drNew = dtMain.NewRow
                drNew("OrderId") = Trim(dtColor.Rows(i).Item("OrderId"))
                drNew("OrderNo") = Trim(dtColor.Rows(i).Item("OrderNo"))
                drNew("Color") = Trim(dtColor.Rows(i).Item("Color"))
                drNew("ColorId") = Val(dtColor.Rows(i).Item("ColorId"))
                drNew("FactoryPrice") = Val(dtColor.Rows(i).Item("FactoryPrice"))
                drNew("FacDelDt") = Trim(dtColor.Rows(i).Item("FacDelDt"))
                drNew("Buyer_Price") = Trim(dtColor.Rows(i).Item("Buyer_Price"))
                drNew("ShipDt") = Trim(dtColor.Rows(i).Item("ShipDt"))
                ' Fetches the size-wise quantities for this order and color, one query per color
                ' row.
                dtDtlView = GetSizeWise(dtColor.Rows(i).Item("OrderId"), dtColor.Rows(i).Item("ColorId"))
                For j As Integer = 0 To dtSize.Rows.Count - 1
                    Dim drDtl() As DataRow
                    ' The filter is an exact text match on SizeId, for example "SizeId='7'".
                    drDtl = dtDtlView.Select("SizeId='" & dtSize.Rows(j).Item("SizeId").ToString & "'")
                    If drDtl.Length > 0 Then
                        ' Size columns start at index 8 because CreateSizeWiseDataTable adds eight
                        ' fixed columns first. For example, with sizes S, M and L the columns are
                        ' AS, AM and AL at indices 8, 9 and 10. If only M has a TotalQty of 40,
                        ' this row gets 0, 40 and 0.
                        drNew(j + 8) = Val(drDtl(0).Item("TotalQty"))
                    Else
                        drNew(j + 8) = 0
                    End If
                Next
                dtMain.Rows.Add(drNew)
            Next
            ' The table name becomes the XML element name for each grid row.
            dtMain.TableName = "Details" : ds.Tables.Add(dtMain)

            Dim dtTableSz As DataTable
            Dim drSz As DataRow
            ' Holds the size list in the same order as the grid's size columns, so a client can
            ' map column 8+k to size k.
            dtTableSz = New DataTable("tblSizeDtl")
            dtTableSz.Columns.Add("ASize", Type.GetType("System.String"))
            dtTableSz.Columns.Add("SizeId", Type.GetType("System.Int64"))
            dtTableSz.Columns.Add("SizeSlNo", Type.GetType("System.Int64"))
            For k As Integer = 0 To dtSize.Rows.Count - 1
                drSz = dtTableSz.NewRow
                drSz("ASize") = Trim(dtSize.Rows(k).Item("ASize"))
                drSz("SizeSlNo") = Val(dtSize.Rows(k).Item("SizeSlNo"))
                drSz("SizeId") = Val(dtSize.Rows(k).Item("SizeId"))
                dtTableSz.Rows.Add(drSz)
            Next
            ds.Tables.Add(dtTableSz)
            ' Any exception is rethrown unchanged, after Finally closes the connection.
            WorkOrderDetNew = GetXMLDoc(ds)
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs bWoValidation for a work order and returns the first result table. SqlCon must already
    ''' be open, and because no Transaction is set, no local transaction may be pending on it.
    ''' </summary>
    Private Function WoValidation(ByVal lngWono As Long) As DataTable
        Dim sqlComm As New SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim dt As New DataTable("RetTable")
        With sqlComm
            .CommandType = CommandType.StoredProcedure
            .CommandText = "bWoValidation"
            .Connection = SqlCon
        End With
        sqlPara = sqlComm.Parameters.Add("@Wono", Val(lngWono))
        ' Reassigns the field SqlDataAdap on each call, so only the most recent helper's adapter
        ' is kept.
        SqlDataAdap = New SqlDataAdapter(sqlComm)
        SqlDataAdap.Fill(ds)
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the distinct sizes for an Ipono. Callers read the ASize, SizeId and SizeSlNo columns
    ''' from each row. It needs an open SqlCon with no pending transaction.
    ''' </summary>
    Private Function GetDistinctSize(ByVal lngIpono As Long) As DataTable
        Dim sqlComm As New SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim dt As New DataTable("RetTable")
        With sqlComm
            .CommandType = CommandType.StoredProcedure
            .CommandText = "rDistinctSize"
            .Connection = SqlCon
        End With
        sqlPara = sqlComm.Parameters.Add("@Ipono", Val(lngIpono))
        SqlDataAdap = New SqlDataAdapter(sqlComm)
        SqlDataAdap.Fill(ds)
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Builds an empty grid schema: eight fixed columns, one Int32 column per size, and, when
    ''' blnEdit is True, Rate, Allow and Type after the sizes.
    ''' </summary>
    Private Function CreateSizeWiseDataTable(ByVal lngIpono As Long, Optional ByVal blnEdit As Boolean = False) As DataTable
        Dim dtMain As New DataTable : Dim dtSize As DataTable
        Dim ASize As String : Dim dc As DataColumn
        ' This call sits outside the Try, so a database error propagates to the caller instead of
        ' being written to Debug.
        dtSize = GetDistinctSize(lngIpono)
        Try
            With dtMain
                .Columns.Add("OrderId", Type.GetType("System.Int64"))
                .Columns.Add("OrderNo", Type.GetType("System.String"))
                .Columns.Add("Color", Type.GetType("System.String"))
                .Columns.Add("ColorId", Type.GetType("System.Int64"))
                .Columns.Add("FactoryPrice", Type.GetType("System.Double"))
                .Columns.Add("FacDelDt", Type.GetType("System.String"))
                .Columns.Add("Buyer_Price", Type.GetType("System.String"))
                .Columns.Add("ShipDt", Type.GetType("System.String"))
                For i As Integer = 0 To dtSize.Rows.Count - 1
                    ' Prefixing "A" gives each size a column name, for example size "32" becomes
                    ' "A32". Two sizes with the same trimmed text would make Columns.Add throw.
                    ASize = "A" + Trim(dtSize.Rows(i).Item("ASize"))
                    .Columns.Add(ASize, Type.GetType("System.Int32"))
                Next
                If blnEdit = True Then
                    .Columns.Add("Rate", Type.GetType("System.Double"))
                    .Columns.Add("Allow", Type.GetType("System.Double"))
                    .Columns.Add("Type", Type.GetType("System.String"))
                End If
            End With
            dtSize = Nothing
        Catch ex As Exception
            Debug.Write(ex.Message)
        End Try
        Return dtMain
    End Function
    ''' <summary>
    ''' Returns the first result table of rWorkOrderSizeDetNew for one order and color.
    ''' WorkOrderDetNew reads SizeId and TotalQty from it.
    ''' </summary>
    Private Function GetSizeWise(ByVal lngOrderId As Long, ByVal IntColorId As Integer) As DataTable
        Dim sqlComm As New SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim dt As DataTable
        With sqlComm
            .CommandType = CommandType.StoredProcedure
            .CommandText = "rWorkOrderSizeDetNew"
            .Connection = SqlCon
        End With
        sqlPara = sqlComm.Parameters.Add("@OrderId", Val(lngOrderId))
        sqlPara = sqlComm.Parameters.Add("@ColorId", Val(IntColorId))
        SqlDataAdap = New SqlDataAdapter(sqlComm)
        SqlDataAdap.Fill(ds)
        dt = New DataTable("SizeDet")
        dt = ds.Tables(0)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first result table of rWorkOrderColorDetNew for an Ipono: one row per color,
    ''' with the order, price and date fields that WorkOrderDetNew copies into the grid.
    ''' </summary>
    Private Function GetColor(ByVal lngIpono As Long) As DataTable
        Dim sqlComm As New SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim dt As DataTable
        With sqlComm
            .CommandType = CommandType.StoredProcedure
            .CommandText = "rWorkOrderColorDetNew"
            .Connection = SqlCon
        End With
        sqlPara = sqlComm.Parameters.Add("@Ipono", Val(lngIpono))
        SqlDataAdap = New SqlDataAdapter(sqlComm)
        SqlDataAdap.Fill(ds)
        dt = New DataTable("ColorDet")
        dt = ds.Tables(0)
        Return dt
    End Function

    ''' <summary>
    ''' Saves a work order from XML. Table 0 row 0 holds the header and table 1 holds the detail
    ''' rows. On success it returns the work order number as text, for example "1052"; on failure it
    ''' returns the error message followed by "~".
    ''' </summary>
    <WebMethod()> _
Public Function WorkOrderSave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim lngWono As Long : Dim strMode As String : Dim dsWorkOrderSave As New DataSet
        Dim arPara As SqlParameter : Dim WparaWoNo As New SqlParameter
        Dim intI As Integer : Dim strOpType As String : Dim strErr As String : Dim strWoValidation As String
        sqlComm = New SqlCommand
        arPara = New SqlParameter
        ' Conversion happens before the Try, so a malformed document reaches the caller as an
        ' exception rather than as "~" text.
        dsWorkOrderSave = cnvtToDs(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' Only the first header row is read; any further rows in table 0 are ignored.
            With dsWorkOrderSave.Tables(0).Rows(0)
                strMode = Trim(.Item("Mode"))
                ' For an existing work order, AssortUpdateWorkOrder is called with 0 before the
                ' header is rewritten. Any non-empty text it returns aborts the save and rolls
                ' back the transaction.
                If Trim(.Item("OpType")) <> "New" Then
                    lngWono = Val(.Item("WoNo"))
                    strErr = Trim(AssortUpdateWorkOrder(lngWono, 0))
                    If Trim(strErr) <> "" Then
                        Throw New Exception(strErr)
                    End If
                End If
                sqlComm = New SqlCommand
                arPara = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "rWorkOrderHdr"
                    .Transaction = sqlTran
                End With
                strOpType = Trim(.Item("Optype"))
                WparaWoNo = sqlComm.Parameters.Add("@WoNo", Val(.Item("WoNo")))
                WparaWoNo.Direction = ParameterDirection.InputOutput
                WparaWoNo.SqlDbType = SqlDbType.Int
                arPara = sqlComm.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                arPara = sqlComm.Parameters.Add("@WoDt", Trim(.Item("WoDt")))
                arPara = sqlComm.Parameters.Add("@DelDt", Trim(.Item("DelDt")))
                arPara = sqlComm.Parameters.Add("@UnitId", Val(.Item("UnitId")))
                arPara = sqlComm.Parameters.Add("@WoQty", Val(.Item("WoQty")))
                arPara = sqlComm.Parameters.Add("@DeliverId", Val(.Item("DeliverId")))
                arPara = sqlComm.Parameters.Add("@Type", Trim(.Item("Type")))
                arPara = sqlComm.Parameters.Add("@DeliverIdT", Val(.Item("DeliverIdT")))
                arPara = sqlComm.Parameters.Add("@TypeT", Trim(.Item("TypeT")))
                arPara = sqlComm.Parameters.Add("@SuppCostNo", Val(.Item("SuppCostNo")))
                arPara = sqlComm.Parameters.Add("@ConfimCost", Val(.Item("ConfimCost")))
                arPara = sqlComm.Parameters.Add("@Optype", Trim(.Item("Optype")))
                arPara = sqlComm.Parameters.Add("@Ipono", Val(.Item("Ipono")))
                sqlComm.ExecuteNonQuery()
                strOpType = Trim(.Item("Optype"))
                If Trim(.Item("OpType")) = "New" Then
                    lngWono = WparaWoNo.Value
                End If
            End With
            ' Every detail row is saved under lngWono, which for a new order is the number just
            ' assigned by the header procedure. That is why the header must run first.
            With dsWorkOrderSave.Tables(1)
                For intI = 0 To .Rows.Count - 1
                    sqlComm = New SqlCommand
                    arPara = New SqlParameter
                    With sqlComm
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "rWorkOrderDtl"
                        .Transaction = sqlTran
                    End With
                    arPara = sqlComm.Parameters.Add("@OrderId", Val(.Rows(intI).Item("OrderId")))
                    arPara = sqlComm.Parameters.Add("@WoNo", Val(lngWono))
                    arPara = sqlComm.Parameters.Add("@Qty", Val(.Rows(intI).Item("Qty")))
                    arPara = sqlComm.Parameters.Add("@WoQty", Val(.Rows(intI).Item("WoQty")))
                    arPara = sqlComm.Parameters.Add("@AllowQty", Val(.Rows(intI).Item("AllowQty")))
                    arPara = sqlComm.Parameters.Add("@Allow", Val(.Rows(intI).Item("Allow")))
                    arPara = sqlComm.Parameters.Add("@Rate", Val(.Rows(intI).Item("Rate")))
                    arPara = sqlComm.Parameters.Add("@Color", Trim(.Rows(intI).Item("Color")))
                    arPara = sqlComm.Parameters.Add("@ColorId", Val(.Rows(intI).Item("ColorId")))
                    arPara = sqlComm.Parameters.Add("@ASize", Trim(.Rows(intI).Item("ASize")))
                    arPara = sqlComm.Parameters.Add("@SizeId", Trim(.Rows(intI).Item("SizeId")))
                    arPara = sqlComm.Parameters.Add("@ColorSlNo", Val(.Rows(intI).Item("ColorSlNo")))
                    arPara = sqlComm.Parameters.Add("@SizeSlNo", Val(.Rows(intI).Item("SizeSlNo")))
                    arPara = sqlComm.Parameters.Add("@RowType", Val(.Rows(intI).Item("RowType")))
                    arPara = sqlComm.Parameters.Add("@Factory_Delivery_Date", Trim(.Rows(intI).Item("Factory_Delivery_Date")))
                    ' The header's operation type is passed to every detail row, so one save never
                    ' mixes new and update rows.
                    arPara = sqlComm.Parameters.Add("@Optype", strOpType)
                    sqlComm.ExecuteNonQuery()
                Next
                ' The second AssortUpdateWorkOrder call, with 1, runs after all detail rows exist.
                ' Any non-empty text it returns is thrown and rolls back everything written so
                ' far.
                strErr = Trim(AssortUpdateWorkOrder(lngWono, 1))
                If Trim(strErr) <> "" Then
                    Throw New Exception(strErr)
                End If
                ' When Mode is exactly "Normal", nothing more is done. Any other value runs
                ' WoOrderQtyUpdate, and any text it returns aborts the save.
                If strMode = "Normal" Then
                Else
                    strWoValidation = WoOrderQtyUpdate(lngWono)
                    If Trim(strWoValidation) <> "" Then
                        Throw New Exception(strWoValidation)
                    End If
                End If

            End With
            ' The commit happens only after the header, every detail row and the follow-up checks
            ' have succeeded.
            sqlTran.Commit()
            WorkOrderSave = CStr(lngWono)
        Catch ex As SqlException
            sqlTran.Rollback()
            ' Both catch branches roll back and return the message followed by "~", which is how
            ' the caller tells an error from a work order number.
            WorkOrderSave = ex.Message + "~"
        Catch ex As Exception
            sqlTran.Rollback()
            WorkOrderSave = ex.Message + "~"
        Finally
            sqlTran = Nothing : sqlComm = Nothing : arPara = Nothing : DisposeConnect()
        End Try
End Function

End Class
