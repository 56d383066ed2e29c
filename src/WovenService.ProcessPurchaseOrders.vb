Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports Microsoft.Win32

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region " Fabric Billing  Save "


    ''' <summary>
    ''' Saves and reads process purchase orders, in a fabric form (ProcessPOSave, ProcessEdit) and a
    ''' garment form (GarProcessPOSave, GarProcessNew, GarProcessEdit). The save methods turn the
    ''' incoming XML into a DataSet with RetDataSet. They then write one header row from tblPoHdr
    ''' and every row of tblPoDtl through stored procedures, all inside one transaction held in the
    ''' class-level sqlTran field. They return the purchase order number as text, or the SQL error
    ''' message. The retrieve methods fill the class-level DS from a stored procedure and return it
    ''' through GetXMLDoc. Each method calls MakeConnect before touching SqlCon and DisposeConnect
    ''' in its Finally block.
    ''' </summary>
    <WebMethod(Description:="Fab BILL Save")> _
    Public Function ProcessPOSave(ByVal xmlDoc As XmlDocument, ByVal strType As String) As String
        Dim sqlcmd As SqlCommand
        Dim sqlpara As SqlParameter = New SqlParameter
        Dim i As Int32
        Dim lngPONO As Integer
        Dim tblPO As DataSet = New DataSet("tblPO")
        ' RetDataSet yields string-only tables (see cnvtToDs), which is why numeric fields below
        ' go through Val and text fields through Trim; a blank numeric element gives Val("") = 0.
        ' The DataSet created on the line above is replaced by this result.
        tblPO = RetDataSet(xmlDoc)
        MakeConnect()

        ' The transaction starts before the Try and every command below is enlisted in it, so the
        ' header and all detail writes commit or roll back together.
        sqlTran = SqlCon.BeginTransaction
        'for Insert and Update

        Try
            ' A document whose root has no child elements gives a DataSet with no tables; nothing
            ' is then written, the empty transaction is committed and the method returns "0".
            If tblPO.Tables.Count <> 0 Then
                Dim sqlParam As SqlParameter
                sqlcmd = New SqlCommand
                sqlpara = New SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandText = "kProcPohdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 of tblPoHdr is read; any further header elements in the XML are
                ' ignored. The header's OpType decides how the PO number is obtained.
                Dim dr As DataRow = tblPO.Tables("tblPoHdr").Rows(0)
                sqlpara = sqlcmd.Parameters.Add("@PurNo", Val(dr.Item("PurNo")))
                sqlpara = sqlcmd.Parameters.Add("@Finyear", Val(dr.Item("Finyear")))
                ' @PoNo is InputOutput. For an existing order it carries the caller's number in;
                ' for a new one kProcPohdrSave writes its number back into this parameter object.
                ' That is why a separate reference, sqlParam, is kept instead of the reused
                ' sqlpara.
                sqlParam = sqlcmd.Parameters.Add("@PoNo", Val(dr.Item("PoNo")))
                sqlParam.Direction = ParameterDirection.InputOutput
                sqlParam.SqlDbType = SqlDbType.Int
                sqlpara = sqlcmd.Parameters.Add("@PoDt", Trim(dr.Item("PoDt")))
                sqlpara = sqlcmd.Parameters.Add("@DelDt", Trim(dr.Item("DelDt")))
                sqlpara = sqlcmd.Parameters.Add("@ProcessID", Val(dr.Item("ProcessID")))
                sqlpara = sqlcmd.Parameters.Add("@ProcessDesc", Trim(dr.Item("ProcessDesc")))
                sqlpara = sqlcmd.Parameters.Add("@RefNo", Val(dr.Item("RefNo")))
                sqlpara = sqlcmd.Parameters.Add("@Deliverto", Trim(dr.Item("DeliverTo")))
                sqlpara = sqlcmd.Parameters.Add("@Remarks", Trim(dr.Item("Remarks")))
                sqlpara = sqlcmd.Parameters.Add("@VendorID", Val(dr.Item("VendorID")))
                sqlpara = sqlcmd.Parameters.Add("@companyID", Val(dr.Item("CompanyID")))
                sqlpara = sqlcmd.Parameters.Add("@Amount", Val(dr.Item("Amount")))
                sqlpara = sqlcmd.Parameters.Add("@Type", Trim(dr.Item("Type")))
                sqlpara = sqlcmd.Parameters.Add("@AppUserID", Val(dr.Item("AppUserID")))
                sqlpara = sqlcmd.Parameters.Add("@Approved", Trim(dr.Item("Approved")))
                sqlpara = sqlcmd.Parameters.Add("@AppDt", Trim(dr.Item("AppDt")))
                sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(dr.Item("OpType")))
                ' Worked case: OpType "Edit" with PoNo "105" sets lngPONO to 105 before the call.
                ' OpType "New" with PoNo "0" leaves lngPONO at 0 until after ExecuteNonQuery, when
                ' the value the procedure put into @PoNo (say 231) is read back.
                If Trim(dr.Item("OpType")) <> "New" Then
                    lngPONO = Val(dr.Item("PoNo"))
                End If
                ' This must run before the output parameter is read and before any detail row is
                ' written, because every detail row needs the header's number.
                sqlcmd.ExecuteNonQuery()
                If Trim(dr.Item("OpType")) = "New" Then
                    lngPONO = sqlParam.Value
                End If

                dr = Nothing
                ' Tables("tblPoDtl") is Nothing when the XML had no tblPoDtl elements. Reading
                ' .Rows then raises NullReferenceException, which the empty Catch below absorbs,
                ' so a header-only order still commits.
                Try
                    If tblPO.Tables("tblPoDtl").Rows.Count <> 0 Then
                        Dim lctblPo As DataTable
                        lctblPo = tblPO.Tables("tblPoDtl")
                        ' Each detail row gets a fresh command on the same connection and
                        ' transaction, and all of them carry lngPONO. A new order's lines
                        ' therefore attach to the number just generated.
                        For i = 0 To lctblPo.Rows.Count - 1
                            sqlcmd = New SqlCommand
                            sqlpara = New SqlParameter
                            With sqlcmd
                                .Connection = SqlCon
                                .CommandText = "kProcPurDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            sqlpara = sqlcmd.Parameters.Add("@PoNo", Val(lngPONO))
                            sqlpara = sqlcmd.Parameters.Add("@SLNO", Trim(lctblPo.Rows(i).Item("SLNO")))
                            sqlpara = sqlcmd.Parameters.Add("@OrderID", Val(lctblPo.Rows(i).Item("OrderId")))
                            sqlpara = sqlcmd.Parameters.Add("@SPNO", Val(lctblPo.Rows(i).Item("SPNO")))
                            sqlpara = sqlcmd.Parameters.Add("@fabID", Val(lctblPo.Rows(i).Item("fabID")))
                            sqlpara = sqlcmd.Parameters.Add("@Color", Trim(lctblPo.Rows(i).Item("color")))
                            sqlpara = sqlcmd.Parameters.Add("@ItemDesc", Trim(lctblPo.Rows(i).Item("ItemDesc")))
                            sqlpara = sqlcmd.Parameters.Add("@Qty", Val(lctblPo.Rows(i).Item("Qty")))
                            sqlpara = sqlcmd.Parameters.Add("@Rate", Val(lctblPo.Rows(i).Item("Rate")))
                            sqlpara = sqlcmd.Parameters.Add("@Amount", Val(lctblPo.Rows(i).Item("Amount")))
                            sqlpara = sqlcmd.Parameters.Add("@DcOutQty", Val(lctblPo.Rows(i).Item("DcOutQty")))
                            sqlpara = sqlcmd.Parameters.Add("@DcInQty", Val(lctblPo.Rows(i).Item("DcInQty")))
                            sqlpara = sqlcmd.Parameters.Add("@ShrinkQty", Val(lctblPo.Rows(i).Item("ShrinkQty")))
                            sqlpara = sqlcmd.Parameters.Add("@unit", Trim(lctblPo.Rows(i).Item("Unit")))
                            ' Each row's own OpType is sent, independent of the header's OpType.
                            sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(lctblPo.Rows(i).Item("OpType")))
                            sqlcmd.ExecuteNonQuery()
                        Next i
                        lctblPo = Nothing
                    End If
                Catch excNtR As NullReferenceException
                End Try
            End If
            ' The Integer converts to the String result, so success returns the number as text,
            ' e.g. "231".
            ProcessPOSave = lngPONO
            sqlTran.Commit()
        Catch excSql As SqlException
            sqlTran.Rollback()
            ProcessPOSave = excSql.Message
        Finally
            ' Clearing sqlTran leaves the class field empty for the next method that begins a
            ' transaction. DisposeConnect runs after both the commit and the rollback path.
            sqlcmd = Nothing
            sqlTran = Nothing
            sqlpara = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "ProcessEdit"
    ''' <summary>
    ''' Reads one process purchase order for editing. KProcessEdit receives the PO number and
    ''' lngType, every result set it returns becomes a table in DS, and GetXMLDoc turns them into
    ''' schema-less XML.
    ''' </summary>
    <WebMethod(Description:="Process Edit Retrieve")> _
    Public Function ProcessEdit(ByVal lngPoNo As Long, ByVal lngType As Long) As System.Xml.XmlDocument
        Dim sqlComm As SqlCommand
        Dim lngCnt As Long
        Dim sqlParm As SqlParameter = New SqlParameter

        ' DS is a class-level field reset on each call, so the XML holds only this call's result
        ' sets.
        DS = New DataSet()
        MakeConnect()
        Dim RptXmlDoc As Xml.XmlDocument
        Try
            sqlComm = New SqlCommand
            sqlParm = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "KProcessEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val turns the Long into a Double, so the parameter's type is inferred from a Double
            ' (SqlDbType.Float) rather than an integer type.
            sqlParm = sqlComm.Parameters.Add("@PoNo", Val(lngPoNo))
            sqlParm = sqlComm.Parameters.Add("@lngType", Val(lngType))

            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            RptXmlDoc = New XmlDocument()
            RptXmlDoc = GetXMLDoc(DS)
            ProcessEdit = RptXmlDoc
        Catch objException As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region


#Region "ProcessNew"
    ''' <summary>
    ''' Fetches the data for starting a garment process order from work order lngWoNo through
    ''' KGarProcNew, returning every result set as XML in the same shape ProcessEdit produces.
    ''' </summary>
    <WebMethod(Description:="Process New Retrieve")> _
    Public Function GarProcessNew(ByVal lngWoNo As Long) As System.Xml.XmlDocument
        Dim sqlComm As SqlCommand
        Dim lngCnt As Long
        Dim sqlParm As SqlParameter = New SqlParameter

        DS = New DataSet()
        MakeConnect()
        Dim RptXmlDoc As Xml.XmlDocument
        Try
            sqlComm = New SqlCommand
            sqlParm = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "KGarProcNew"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParm = sqlComm.Parameters.Add("@WoNo", Val(lngWoNo))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)

            RptXmlDoc = New XmlDocument()
            RptXmlDoc = GetXMLDoc(DS)
            GarProcessNew = RptXmlDoc
        Catch objException As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Garment  Process Save"

    ''' <summary>
    ''' Garment counterpart of ProcessPOSave, with the same header-then-details flow through
    ''' kGProcPohdrSave and kGProcPurDtlSave in one transaction. Detail rows carry WONO, DcOutQty,
    ''' DcInQty and RetQty, and a final UpdateTblPurProc call runs for the order.
    ''' </summary>
    <WebMethod(Description:="Fab BILL Save")> _
    Public Function GarProcessPOSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlcmd As SqlCommand
        Dim sqlpara As SqlParameter = New SqlParameter
        Dim i As Int32
        Dim lngPONO As Integer
        Dim tblPO As DataSet = New DataSet("tblPO")
        tblPO = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction

        'for Insert and Update

        Try
            If tblPO.Tables.Count <> 0 Then
                Dim sqlParam As SqlParameter
                sqlcmd = New SqlCommand
                sqlpara = New SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandText = "kGProcPohdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim dr As DataRow = tblPO.Tables("tblPoHdr").Rows(0)
                sqlpara = sqlcmd.Parameters.Add("@Purno", Val(dr.Item("PurNo")))
                sqlpara = sqlcmd.Parameters.Add("@Finyear", Val(dr.Item("Finyear")))
                ' Same InputOutput scheme as the fabric save: for OpType "New" the procedure
                ' supplies the number, otherwise the caller's PoNo is kept.
                sqlParam = sqlcmd.Parameters.Add("@PoNo", Val(dr.Item("PoNo")))
                sqlParam.Direction = ParameterDirection.InputOutput
                sqlParam.SqlDbType = SqlDbType.Int

                sqlpara = sqlcmd.Parameters.Add("@PoDt", Trim(dr.Item("PoDt")))
                sqlpara = sqlcmd.Parameters.Add("@DelDt", Trim(dr.Item("DelDt")))
                sqlpara = sqlcmd.Parameters.Add("@ProcessID", Val(dr.Item("ProcessID")))
                sqlpara = sqlcmd.Parameters.Add("@ProcessDesc", Trim(dr.Item("ProcessDesc")))
                sqlpara = sqlcmd.Parameters.Add("@RefNo", Val(dr.Item("RefNo")))
                sqlpara = sqlcmd.Parameters.Add("@Deliverto", Trim(dr.Item("DeliverTo")))
                sqlpara = sqlcmd.Parameters.Add("@Remarks", Trim(dr.Item("Remarks")))
                sqlpara = sqlcmd.Parameters.Add("@VendorID", Val(dr.Item("VendorID")))
                sqlpara = sqlcmd.Parameters.Add("@companyID", Val(dr.Item("CompanyID")))
                sqlpara = sqlcmd.Parameters.Add("@Amount", Val(dr.Item("Amount")))
                sqlpara = sqlcmd.Parameters.Add("@Type", Trim(dr.Item("Type")))
                sqlpara = sqlcmd.Parameters.Add("@AppUserID", Val(dr.Item("AppUserID")))
                sqlpara = sqlcmd.Parameters.Add("@Approved", Trim(dr.Item("Approved")))
                sqlpara = sqlcmd.Parameters.Add("@AppDt", Trim(dr.Item("AppDt")))
                sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(dr.Item("OpType")))
                If Trim(dr.Item("OpType")) <> "New" Then
                    lngPONO = Val(dr.Item("PoNo"))
                End If
                sqlcmd.ExecuteNonQuery()
                If Trim(dr.Item("OpType")) = "New" Then
                    lngPONO = sqlParam.Value
                End If

                dr = Nothing
                Try
                    ' A missing tblPoDtl table surfaces as NullReferenceException on .Rows and is
                    ' ignored, leaving a header-only order.
                    If tblPO.Tables("tblPoDtl").Rows.Count <> 0 Then
                        Dim lctblPo As DataTable
                        lctblPo = tblPO.Tables("tblPoDtl")
                        For i = 0 To lctblPo.Rows.Count - 1
                            sqlcmd = New SqlCommand
                            sqlpara = New SqlParameter
                            With sqlcmd
                                .Connection = SqlCon
                                .CommandText = "kGProcPurDtlSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            sqlpara = sqlcmd.Parameters.Add("@PoNo", Val(lngPONO))
                            sqlpara = sqlcmd.Parameters.Add("@SLNO", Trim(lctblPo.Rows(i).Item("SLNO")))
                            sqlpara = sqlcmd.Parameters.Add("@WONO", Val(lctblPo.Rows(i).Item("WONO")))
                            sqlpara = sqlcmd.Parameters.Add("@Color", Trim(lctblPo.Rows(i).Item("color")))
                            sqlpara = sqlcmd.Parameters.Add("@ItemDesc", Trim(lctblPo.Rows(i).Item("ItemDesc")))
                            sqlpara = sqlcmd.Parameters.Add("@Qty", Val(lctblPo.Rows(i).Item("Qty")))
                            sqlpara = sqlcmd.Parameters.Add("@Rate", Val(lctblPo.Rows(i).Item("Rate")))
                            sqlpara = sqlcmd.Parameters.Add("@Amount", Val(lctblPo.Rows(i).Item("Amount")))
                            sqlpara = sqlcmd.Parameters.Add("@unit", Trim(lctblPo.Rows(i).Item("Unit")))
                            sqlpara = sqlcmd.Parameters.Add("@OpType", Trim(lctblPo.Rows(i).Item("OpType")))
                            sqlpara = sqlcmd.Parameters.Add("@DcOutQty", Val(lctblPo.Rows(i).Item("DcOutQty")))
                            sqlpara = sqlcmd.Parameters.Add("@DcInQty", Val(lctblPo.Rows(i).Item("DcInQty")))
                            sqlpara = sqlcmd.Parameters.Add("@RetQty", Val(lctblPo.Rows(i).Item("RetQty")))
                            sqlcmd.ExecuteNonQuery()
                        Next i
                        lctblPo = Nothing
                    End If
                Catch excNtR As NullReferenceException
                End Try
            End If

            ' This is set before the UpdateTblPurProc step. If that step raises SqlException, the
            ' Catch replaces the result with the message and the whole order, header and details
            ' included, is rolled back.
            GarProcessPOSave = lngPONO
            ' AndAlso stops the tblPoHdr lookup when the DataSet has no tables. For a "Delete"
            ' header the follow-up procedure is skipped; for any other OpType it runs with the
            ' final PO number inside the same transaction.
            If tblPO.Tables.Count <> 0 AndAlso Trim(tblPO.Tables("tblPoHdr").Rows(0).Item("OpType")) <> "Delete" Then
                sqlcmd = New SqlCommand
                sqlpara = New SqlParameter
                sqlcmd.Connection = SqlCon
                sqlcmd.CommandText = "UpdateTblPurProc"
                sqlcmd.CommandType = CommandType.StoredProcedure
                sqlcmd.Transaction = sqlTran
                sqlpara = sqlcmd.Parameters.Add("@PoNo", Val(lngPONO))
                sqlcmd.ExecuteNonQuery()
            End If

            ' The commit comes only after the header, the details and the follow-up update have
            ' all succeeded.
            sqlTran.Commit()
        Catch excSql As SqlException
            sqlTran.Rollback()
            GarProcessPOSave = excSql.Message
        Finally
            sqlcmd = Nothing
            sqlTran = Nothing
            sqlpara = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Garment Process Edit"

    ''' <summary>
    ''' Retrieves a garment process order for editing by PO number through KGarProcessEdit and
    ''' returns all result sets as schema-less XML. Unlike ProcessEdit it takes no type argument.
    ''' </summary>
    <WebMethod(Description:="Process Edit Retrieve")> _
    Public Function GarProcessEdit(ByVal lngPoNo As Long) As System.Xml.XmlDocument
        Dim sqlComm As SqlCommand
        Dim lngCnt As Long
        Dim sqlParm As SqlParameter = New SqlParameter

        DS = New DataSet()
        MakeConnect()
        Dim RptXmlDoc As Xml.XmlDocument
        Try
            sqlComm = New SqlCommand
            sqlParm = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "KGarProcessEdit"
                .CommandType = CommandType.StoredProcedure
            End With

            sqlParm = sqlComm.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            SqlDataAdap.Fill(DS)
            RptXmlDoc = New XmlDocument()
            RptXmlDoc = GetXMLDoc(DS)
            GarProcessEdit = RptXmlDoc
        Catch objException As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

End Class
