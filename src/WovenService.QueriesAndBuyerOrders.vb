Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports System.IO

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Sales Details "
    ''' <summary>
    ''' Holds web methods for sales and buyer order numbers, purchase and buyer order retrieval,
    ''' buyer order saving and deletion, query execution, file transfer and material requests. It
    ''' also holds the XML/DataSet conversion helpers the whole service uses. Buyer orders pass
    ''' through one fixed file on the server: CreateXMLFile and the two _Ret methods write it, and
    ''' BuyerOrderSave reads it back with DataSet.ReadXml, so a save uses whatever was written there
    ''' last. Database methods mostly pair MakeConnect with DisposeConnect around the class's SqlCon
    ''' and reuse the class-level DS, SqlDataAdap and sqlTran fields; RemoteQuery builds and closes
    ''' its own connection. Results leave as XmlDocument built from DataSet.GetXml, and incoming XML
    ''' becomes string-only tables through cnvtToDs.
    ''' </summary>
    <WebMethod()> _
    Public Function GetSalesMaxNo() As Long
        Dim dsSales As New DataSet
        Dim sqlda As SqlDataAdapter
        Dim cmdSales As New SqlCommand
        With cmdSales
            ' If(SqlCon, ...) reuses the class connection when one is set and otherwise builds one
            ' from the ConnectionString app setting. Fill opens a closed connection itself and
            ' closes it again afterwards.
            .Connection = If(SqlCon, New SqlConnection(ConfigurationSettings.AppSettings("ConnectionString")))
            .CommandText = "rMaxSales"
            .CommandType = CommandType.StoredProcedure
        End With
        sqlda = New SqlDataAdapter()
        sqlda.SelectCommand = cmdSales
        dsSales.Clear()
        sqlda.Fill(dsSales)
        ' The first cell of the first result set is converted to Long. An empty result raises
        ' IndexOutOfRangeException and a NULL cell fails the conversion.
        Return dsSales.Tables(0).Rows(0).Item(0)
    End Function
#End Region

#Region " Purchase Details "
    ''' <summary>
    ''' Returns a purchase order read by rPurRetreive as XML, by writing the DataSet to the shared
    ''' transfer file and loading it back. When the first result set is empty, the file is left as
    ''' it was and an XmlDocument with no content is returned.
    ''' </summary>
    <WebMethod()> _
    Public Function Purchase_Ret(ByVal lngPoNo As Integer) As XmlDocument

        Dim DS As New DataSet("Details")
        Dim Da As New SqlDataAdapter
        Dim Cmd As New SqlCommand
        Dim Par As New SqlParameter
        Dim xmlDoc As XmlDocument

        MakeConnect()

        With Cmd
            .Connection = SqlCon
            .CommandType = CommandType.StoredProcedure
            .CommandText = "rPurRetreive"
        End With
        Par = Cmd.Parameters.Add("@PoNo", lngPoNo)

        ' The fresh DataSet takes the default name NewDataSet, which becomes the root element of
        ' the returned XML.
        DS = New DataSet
        DS.Clear()

        Da = New SqlDataAdapter
        Da.SelectCommand = Cmd
        Da.Fill(DS)

        ' The connection is released right after Fill, since the rest only works on the in-memory
        ' DataSet and the disk.
        DisposeConnect()

        xmlDoc = New XmlDocument

        If DS.Tables(0).Rows.Count <> 0 Then
            ' IgnoreSchema writes only the data: one element per row under the root, the same
            ' shape GetXMLDoc produces. Any earlier content of the transfer file is overwritten.
            DS.WriteXml("c:\Target Transaction Files\COMFile.xml", System.Data.XmlWriteMode.IgnoreSchema)
            xmlDoc.Load("c:\Target Transaction Files\COMFile.xml")
        End If
        Return xmlDoc
    End Function
#End Region

#Region " Buyer Order"


    '   <----- Description for :BuyerOrderSave----- >
    '   <-----'   Purpose         : To Save Buyer Order
    '   <-----  End of Description ----- >
    <WebMethod()> _
    Public Function BuyerOrderSave(ByVal strOptype As String, ByVal lngIPoNo As Long) As Boolean
        ' Saves the buyer order held in the transfer file: one tblOrderMst header row through
        ' rBuyerOrderHdrIns, then every tblOrderDtl row through rBuyerOrderDtlIns, under one
        ' transaction and one order number. The file must be written first, for example by
        ' CreateXMLFile, and its elements must be named tblOrderMst and tblOrderDtl, because
        ' ReadXml names tables after them. This local sqlTran hides the class field of the same
        ' name.
        Dim sqlTran As SqlTransaction
        Dim cmdOrder As SqlCommand
        Dim Parameter As SqlParameter = New SqlParameter
        Dim DS As DataSet = New DataSet
        Dim I As Long
        Dim intNo As Long

        '   <-----  Reading the XML File ----- >
        DS.ReadXml("C:\Target Transaction Files\COMFile.xml")

        '   <-----  Open the connection ----- >

        MakeConnect()

        ' For "New" the number is the first cell from zMaxBuyer, fetched via GetBuyerMaxNo on the
        ' connection MakeConnect just set up. For any other OpType the caller's number is reused,
        ' e.g. "Edit" with 42 writes under 42.
        If strOptype = "New" Then
            intNo = GetBuyerMaxNo()
        Else
            intNo = lngIPoNo
        End If

        ' A file with no tables writes nothing, never begins a transaction, and still returns
        ' True.
        Try
            '   <-----  Checking whether the Xml file has data or not ----- >
            If DS.Tables.Count <> 0 Then
                '   <-----  Inserting in to BuyerOrderMst Table ----- >
                cmdOrder = New SqlCommand
                Parameter = New SqlParameter
                ' The transaction begins only here, after the number has been read, so that read
                ' is not part of it.
                sqlTran = SqlCon.BeginTransaction()
                With cmdOrder
                    .Connection = SqlCon
                    .Transaction = sqlTran
                    .CommandText = "rBuyerOrderHdrIns"
                    .CommandType = CommandType.StoredProcedure
                End With
                Parameter = cmdOrder.Parameters.Add("@IpoNo", Val(intNo))
                ' ReadXml without a schema infers every column as string, so these values reach
                ' the procedures as text, without the Trim or Val used by the cnvtToDs-based
                ' saves.
                Parameter = cmdOrder.Parameters.Add("@IpoDate", DS.Tables("tblOrderMst").Rows(0).Item("IpoDate"))
                Parameter = cmdOrder.Parameters.Add("@CompId", DS.Tables("tblOrderMst").Rows(0).Item("CompId"))
                Parameter = cmdOrder.Parameters.Add("@BuyerId", DS.Tables("tblOrderMst").Rows(0).Item("BuyerId"))
                Parameter = cmdOrder.Parameters.Add("@TotQty", DS.Tables("tblOrderMst").Rows(0).Item("TotQty"))
                Parameter = cmdOrder.Parameters.Add("@FabType", DS.Tables("tblOrderMst").Rows(0).Item("FabType"))
                Parameter = cmdOrder.Parameters.Add("@OpType", DS.Tables("tblOrderMst").Rows(0).Item("OpType"))
                cmdOrder.ExecuteNonQuery()

                With DS.Tables("tblOrderDtl")
                    '   <-----  Inserting in to BuyerOrderDtl Table ----- >
                    For I = 0 To .Rows.Count - 1
                        cmdOrder = New SqlCommand
                        Parameter = New SqlParameter
                        cmdOrder.Connection = SqlCon
                        cmdOrder.Transaction = sqlTran
                        cmdOrder.CommandText = "rBuyerOrderDtlIns "
                        cmdOrder.CommandType = CommandType.StoredProcedure
                        ' Every detail row repeats intNo, so all lines attach to the header just
                        ' inserted.
                        Parameter = cmdOrder.Parameters.Add("@OrderId", DS.Tables("tblOrderDtl").Rows(I).Item("OrderId"))
                        Parameter = cmdOrder.Parameters.Add("@CompId", DS.Tables("tblOrderDtl").Rows(I).Item("CompId"))
                        Parameter = cmdOrder.Parameters.Add("@BuyerId", DS.Tables("tblOrderDtl").Rows(I).Item("BuyerId"))
                        Parameter = cmdOrder.Parameters.Add("@IpoNo", intNo)
                        Parameter = cmdOrder.Parameters.Add("@GarmentId", DS.Tables("tblOrderDtl").Rows(I).Item("GarmentIds"))
                        Parameter = cmdOrder.Parameters.Add("@CountryId", DS.Tables("tblOrderDtl").Rows(I).Item("CountryId"))
                        Parameter = cmdOrder.Parameters.Add("@OrderNo", DS.Tables("tblOrderDtl").Rows(I).Item("OrderNo"))
                        Parameter = cmdOrder.Parameters.Add("@Style", DS.Tables("tblOrderDtl").Rows(I).Item("Style"))
                        Parameter = cmdOrder.Parameters.Add("@OrderDt", DS.Tables("tblOrderDtl").Rows(I).Item("OrderDt"))
                        Parameter = cmdOrder.Parameters.Add("@Unit", DS.Tables("tblOrderDtl").Rows(I).Item("Unit"))
                        Parameter = cmdOrder.Parameters.Add("@SeasonId", DS.Tables("tblOrderDtl").Rows(I).Item("SeasonId"))
                        Parameter = cmdOrder.Parameters.Add("@ShipDt", DS.Tables("tblOrderDtl").Rows(I).Item("ShipDt"))
                        Parameter = cmdOrder.Parameters.Add("@Qty", DS.Tables("tblOrderDtl").Rows(I).Item("Qty"))
                        Parameter = cmdOrder.Parameters.Add("@Rate", DS.Tables("tblOrderDtl").Rows(I).Item("Rate"))
                        Parameter = cmdOrder.Parameters.Add("@Curr", DS.Tables("tblOrderDtl").Rows(I).Item("Curr"))
                        Parameter = cmdOrder.Parameters.Add("@ShipMode", DS.Tables("tblOrderDtl").Rows(I).Item("ShipMode"))
                        Parameter = cmdOrder.Parameters.Add("@CatId", DS.Tables("tblOrderDtl").Rows(I).Item("CatId"))
                        Parameter = cmdOrder.Parameters.Add("@Dest", DS.Tables("tblOrderDtl").Rows(I).Item("Dest"))
                        Parameter = cmdOrder.Parameters.Add("@ArtNo", DS.Tables("tblOrderDtl").Rows(I).Item("ArtNo"))
                        Parameter = cmdOrder.Parameters.Add("@OpType", DS.Tables("tblOrderDtl").Rows(I).Item("OpType"))
                        cmdOrder.ExecuteNonQuery()
                    Next
                End With
                ' The commit follows the last detail insert; an SqlException from any insert goes
                ' to the Catch instead.
                sqlTran.Commit()
            End If
            Return True
        Catch sqc As SqlException
            ' The rollback undoes the header and any detail rows already inserted; the caller sees
            ' only False, not the message.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return False
        Finally
            '   <-----  Close the connection ----- >
            DisposeConnect()
        End Try
    End Function


    '   <----- Description for :GetBuyerMaxNo -----
    '   <-----'   Purpose         : To get maximum number
    '   <-----  End of Description ----- >
    <WebMethod()> _
    Public Function GetBuyerMaxNo() As Long
        ' Returns the first cell of zMaxBuyer's first result set as Long, using SqlCon when it is
        ' set and otherwise a new connection from the ConnectionString setting. An empty result
        ' raises IndexOutOfRangeException.
        Dim dsBuyer As New DataSet
        Dim sqlda As SqlDataAdapter
        Dim cmdBuyer As New SqlCommand
        With cmdBuyer
            .Connection = If(SqlCon, New SqlConnection(ConfigurationSettings.AppSettings("ConnectionString")))
            .CommandText = "zMaxBuyer"
            .CommandType = CommandType.StoredProcedure
        End With
        sqlda = New SqlDataAdapter()
        sqlda.SelectCommand = cmdBuyer
        dsBuyer.Clear()
        sqlda.Fill(dsBuyer)
        Return dsBuyer.Tables(0).Rows(0).Item(0)
    End Function

    '   <----- Description for :BuyerOrder_Ret----- >
    '   <-----'   Purpose         : To Return the dataset for IPoNo
    '   <-----  End of Description ----- >

    <WebMethod()> _
    Public Function BuyerOrder_Ret(ByVal lngIPoNo As Integer) As XmlDocument
        ' Same pattern as Purchase_Ret, using rBuyerOrderRet. The file written is the one
        ' BuyerOrderSave reads, so retrieving an order that has rows replaces any order data
        ' waiting there.
        Dim dsOrder As DataSet = New DataSet("Details")
        Dim sqlDa As SqlDataAdapter = New SqlDataAdapter
        Dim cmdOrder As SqlCommand = New SqlCommand
        Dim Parameter As SqlParameter = New SqlParameter
        Dim xmlDoc As XmlDocument
        MakeConnect()
        With cmdOrder
            .Connection = SqlCon
            .CommandType = CommandType.StoredProcedure
            .CommandText = "rBuyerOrderRet"
        End With

        Parameter = cmdOrder.Parameters.Add("@IPoNo", lngIPoNo)
        dsOrder = New DataSet
        dsOrder.Clear()

        sqlDa = New SqlDataAdapter
        sqlDa.SelectCommand = cmdOrder
        sqlDa.Fill(dsOrder)
        DisposeConnect()
        xmlDoc = New XmlDocument
        ' When the first result set has no rows, an empty XmlDocument is returned and the transfer
        ' file is left unchanged.
        If dsOrder.Tables(0).Rows.Count <> 0 Then
            dsOrder.WriteXml("C:\Target Transaction Files\COMFile.xml", System.Data.XmlWriteMode.IgnoreSchema)
            xmlDoc.Load("C:\Target Transaction Files\COMFile.xml")
        End If
        Return xmlDoc

    End Function


    '   <--------Description for :BuyerOrder_Delete------>
    '   <------'Purpose         : To delete the transaction from all the tables.
    '   <----End of Description----->

    <WebMethod()> _
    Function BuyerOrder_Delete(ByVal lngIPoNo As Integer) As Boolean

        ' Deletes a buyer order through rBuyerOrderDel, using the class-level SqlCmd and no
        ' transaction.
        Dim rowsAffected As Integer
        Dim Par As New SqlParameter

        MakeConnect()
        SqlCmd = New SqlCommand

        With SqlCmd
            .Connection = SqlCon
            .CommandText = "rBuyerOrderDel"
            .CommandType = CommandType.StoredProcedure
        End With

        Par = SqlCmd.Parameters.Add("@IPoNo", lngIPoNo)
        rowsAffected = SqlCmd.ExecuteNonQuery

        DisposeConnect()

        ' ExecuteNonQuery reports the affected row count, so False means the procedure changed
        ' nothing. If the procedure suppresses row counts the value is -1, which still gives True.
        If rowsAffected = 0 Then Return False Else Return True

    End Function

#End Region

#Region "XML WebService"
    ''' <summary>
    ''' Writes the caller's document to the fixed transfer path, replacing any existing file; this
    ''' is the input BuyerOrderSave reads.
    ''' </summary>
    <WebMethod()> _
    Public Sub CreateXMLFile(ByVal xmlDoc As Xml.XmlDocument)
        xmlDoc.Save("C:\Target Transaction Files\COMFile.xml")
    End Sub

    ''' <summary>
    ''' Entry point the save methods call; the conversion itself happens in cnvtToDs.
    ''' </summary>
    Public Function RetDataSet(ByVal XDOC As XmlDocument) As DataSet
        Return cnvtToDs(XDOC)
    End Function

    ''' <summary>
    ''' GetXml emits data without schema: a root named after the DataSet, one element per row named
    ''' after its table, and one child per column. This is the shape cnvtToDs reads back, and even
    ''' an empty DataSet yields a single root, which LoadXml needs.
    ''' </summary>
    Public Function GetXMLDoc(ByVal AdoDs As DataSet) As XmlDocument
        Dim xmldoc As XmlDocument
        xmldoc = New XmlDocument
        xmldoc.LoadXml(AdoDs.GetXml)
        Return xmldoc
    End Function

    ''' <summary>
    ''' Builds a DataSet from a two-level document. Each child of the root becomes a row of a table
    ''' named after that child, and each grandchild becomes a column holding its trimmed inner text.
    ''' Example: tblPoDtl with SLNO 1, then tblPoDtl with SLNO 2 and Qty 3, gives one tblPoDtl table
    ''' with columns SLNO and Qty and two rows; the first row holds DBNull in Qty because that
    ''' column was added later.
    ''' </summary>
    Public Function cnvtToDs(ByVal xdoc As XmlDocument) As DataSet
        Dim dsXML As DataSet = New DataSet
        Dim dtTable As DataTable
        Dim drRow As DataRow
        Dim xNode As XmlNode
        Dim CNode As XmlNode
        Dim I As Long
        Dim xNODE_Link As String

        ' A root with no children yields a DataSet with no tables, which the save methods treat as
        ' nothing to write.
        If xdoc.DocumentElement.HasChildNodes Then
            For Each xNode In xdoc.DocumentElement.ChildNodes
                If Not dsXML.Tables.Contains(xNode.Name) Then

                    xNODE_Link = xNode.Name
                    dtTable = New DataTable(xNODE_Link)

                    drRow = dtTable.NewRow
                    For I = 0 To xNode.ChildNodes.Count - 1
                        CNode = xNode.ChildNodes.Item(I)
                        ' On a table's first row, columns are added without a check, so a child
                        ' name repeated inside that first element raises DuplicateNameException.
                        dtTable.Columns.Add(CNode.Name)
                        ' Columns added by name alone are String, so every value stays text until
                        ' a caller converts it.
                        drRow.Item(CNode.Name) = Trim(xNode.ChildNodes.Item(I).InnerText)
                    Next

                    dtTable.Rows.Add(drRow)
                    dsXML.Tables.Add(dtTable)
                Else
                    dtTable = dsXML.Tables(xNode.Name)
                    drRow = dtTable.NewRow
                    For I = 0 To xNode.ChildNodes.Count - 1
                        CNode = xNode.ChildNodes.Item(I)
                        ' Later rows may introduce new columns; a child name repeated within such
                        ' a row just overwrites the earlier value.
                        If Not dtTable.Columns.Contains(CNode.Name) Then dtTable.Columns.Add(CNode.Name)
                        drRow.Item(CNode.Name) = Trim(xNode.ChildNodes.Item(I).InnerText)
                    Next
                    dtTable.Rows.Add(drRow)
                End If
            Next
        End If
        Return dsXML
    End Function

    Public Function CheckData(ByVal Ds As DataSet) As Boolean
        ' True only when a first table exists and has at least one row; AndAlso keeps Tables(0)
        ' from being read on an empty DataSet. Later tables are not checked.
        Return Ds.Tables.Count > 0 AndAlso Ds.Tables(0).Rows.Count > 0
    End Function

    <WebMethod()> _
    Public Function ChkRecords(ByVal StrQry As String) As Boolean
        ' Runs the caller's SQL text as given and reports whether its first result set has rows,
        ' reusing the class DS and SqlDataAdap fields.
        DS = New DataSet
        DS.Clear()
        MakeConnect()
        SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
        SqlDataAdap.Fill(DS)
        DisposeConnect()
        If DS.Tables(0).Rows.Count <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    <WebMethod()> _
    Public Function ReturnConString() As String
        ' This is the same setting GetSalesMaxNo, GetBuyerMaxNo and RemoteQuery use to build
        ' connections.
        Return ConfigurationSettings.AppSettings("ConnectionString")
    End Function

    <WebMethod()> _
    Public Function ExecuteQuery(ByVal StrQry As String) As XmlDocument
        ' Returns the results of SQL text as schema-less XML with root NewDataSet. On any
        ' exception the XmlDocument comes back with no content instead of an error.
        DS = New DataSet
        Dim xmlDoc As XmlDocument = New XmlDocument
        Try
            MakeConnect()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
            xmlDoc.LoadXml(DS.GetXml)
        Catch ex As Exception
            DisposeConnect()
            StrQry = ""
        End Try
        DisposeConnect()
        StrQry = ""
        Return xmlDoc
    End Function

    <WebMethod(EnableSession:=True)> _
    Public Function ReturnDatasetFromQuery(ByVal StrQry As String) As DataSet
        ' Same as ExecuteQuery but returns the DataSet itself. An exception is swallowed and the
        ' DataSet is returned in whatever state it is in.
        DS = New DataSet
        Try
            MakeConnect()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
        Catch ex As Exception
            DisposeConnect()
            StrQry = ""
        End Try
        DisposeConnect()
        StrQry = ""
        Return DS
    End Function

    <WebMethod()> _
    Public Function ExecuteQueryNew(ByVal StrQry As String) As String
        ' Runs non-query SQL text inside a transaction and reports the outcome as the text of a
        ' Boolean.
        DS = New DataSet
        Dim strchk As String
        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            Dim cmdQuery As New SqlCommand(StrQry, SqlCon, sqlTran)

            cmdQuery.ExecuteNonQuery()
            sqlTran.Commit()
            strchk = "Saved"
        Catch ex As Exception
            sqlTran.Rollback()
            strchk = ex.Message
            DisposeConnect()
            StrQry = ""
        End Try
        DisposeConnect()
        StrQry = ""
        ' strchk is either "Saved" or the exception message, so the result is "True" after a
        ' commit and "False" after any failure; the message itself is dropped.
        Return CStr(strchk = "Saved")
    End Function
    <WebMethod()> _
    Public Function RemoteQuery(ByVal StrQry As String, ByVal UseWeb As Boolean, ByVal Connection As String, ByVal DataBase As String) _
    As XmlDocument
        ' The local SqlCon hides the class field, so this method opens and closes its own
        ' connection and MakeConnect and DisposeConnect play no part.
        DS = New DataSet
        Dim SqlCon As SqlConnection
        Dim StrConn As String
        Dim tmp_Ds As New DataSet
        Dim xRow As DataRow
        Dim dtTable As New DataTable("Error")
        dtTable.Columns.Add("Message")
        Dim xmlDoc As New XmlDocument
        Dim xmlDoc2 As New XmlDocument
        Try
            ' UseWeb picks the service's ConnectionString setting. Otherwise Connection and
            ' DataBase are simply joined, so together they must form a full connection string,
            ' e.g. "Data Source=X;Initial Catalog=" followed by "Stock".
            If UseWeb = True Then
                StrConn = ConfigurationSettings.AppSettings("ConnectionString")
                SqlCon = New SqlConnection(StrConn)
            Else
                StrConn = Connection & DataBase
                SqlCon = New SqlConnection(StrConn)
            End If
            SqlCon.Open()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
            ' On success the results come back as NewDataSet XML from GetXml.
            xmlDoc2.LoadXml(DS.GetXml)
        Catch ex As Exception
            ' A failure comes back as data, not an exception: a document NewDataSet/Error/Message
            ' holding the exception text. The connection is closed first if it was created.
            Try
                xRow = dtTable.NewRow
                xRow.Item("Message") = ex.Message
                dtTable.Rows.Add(xRow)
                tmp_Ds.Tables.Add(dtTable)
                xmlDoc.LoadXml(tmp_Ds.GetXml)
                If SqlCon IsNot Nothing Then SqlCon.Close()
                Return xmlDoc
            Catch ex2 As Exception
            End Try
            SqlCon.Close()
            SqlCon = Nothing
        End Try
        SqlCon.Close()
        SqlCon = Nothing
        Return xmlDoc2
    End Function

    <WebMethod()> _
    Public Function ExecuteQuery_M(ByVal StrQry As String) As XmlDocument
        ' Gives the same success and error XML as RemoteQuery, but on the class connection and the
        ' class DS: on failure an Error table with the message is added to DS and returned.
        DS = New DataSet
        Dim xRow As DataRow
        Dim dtTable As New DataTable("Error")
        dtTable.Columns.Add("Message")
        Dim xmlDoc As New XmlDocument
        Dim xmlDoc2 As New XmlDocument
        Try
            MakeConnect()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
            xmlDoc2.LoadXml(DS.GetXml)
        Catch ex As Exception
            Try
                xRow = dtTable.NewRow
                xRow.Item("Message") = ex.Message
                dtTable.Rows.Add(xRow)
                DS.Tables.Add(dtTable)
                xmlDoc.LoadXml(DS.GetXml)
                Return xmlDoc
            Catch ex2 As Exception
            End Try
        Finally
            ' The Finally block releases the connection on both paths, including after the Return
            ' inside the Catch.
            DisposeConnect()
        End Try
        Return xmlDoc2
    End Function

    <WebMethod()> _
    Public Function ReadFile(ByVal FileName As String) As Byte()
        ' The stream is opened before the Try, so a missing file raises straight to the caller.
        Dim fs As FileStream = New FileStream(FileName, FileMode.Open)
        Try
            ' An upper bound of Length - 1 sizes the array to exactly Length bytes. A file longer
            ' than Integer.MaxValue makes CInt overflow, which the Catch turns into a Nothing
            ' result.
            Dim arrFile(CInt(fs.Length) - 1) As Byte
            fs.Read(arrFile, 0, fs.Length)
            fs.Close()
            fs = Nothing
            Return arrFile
        Catch ex As Exception
            fs.Close()
            fs = Nothing
        End Try
        Return Nothing
    End Function
    <WebMethod()> _
    Public Function WriteFile(ByVal Arr As Byte(), ByVal FileName As String) As String
        Try
            ' An existing file is deleted first, because FileMode.CreateNew fails on an existing
            ' file. A failed delete returns its message without writing.
            Dim fi As New FileInfo(FileName)
            If fi.Exists = True Then fi.Delete()
            fi = Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
        Dim fs As New FileStream(FileName, FileMode.CreateNew)
        Try
            ' On success the function ends without a Return and yields Nothing, so Nothing means
            ' written and any text is an error message.
            fs.Write(Arr, 0, Arr.Length)
            fs.Close()
            fs = Nothing
        Catch ex As Exception
            fs.Close()
            fs = Nothing
            Return ex.Message
        End Try
    End Function
#End Region

#Region "Material Request"
    '<-- Description     : sp for Fabric Request's -->
    '<-- Purpose         : for Fabric Request's-->
    '<-- End of Description -->
    <WebMethod(Description:="Fabric Requisation Details")> _
    Public Function FabricRequest(ByVal strOrderId As Long, ByVal intcolor As Integer, ByVal strSource As String, ByVal Approved As String) As XmlDocument
        ' Fetches fabric requisition data for an order and colour through the FabricRequest
        ' procedure and returns it via GetXMLDoc. An SqlException is only written to debug output,
        ' and the method then returns Nothing because XMLdoc was never assigned.
        Dim dsFabric As New DataSet("Details")
        Dim XMLdoc As XmlDocument
        Dim sqlDa As New SqlDataAdapter
        Dim cmdFabric As New SqlCommand
        Dim parameter As New SqlParameter
        Try
            MakeConnect()
            With cmdFabric
                .Connection = SqlCon
                .CommandText = "FabricRequest"
                .CommandType = CommandType.StoredProcedure
            End With
            parameter = cmdFabric.Parameters.Add("@OrderId", Val(strOrderId))
            parameter = cmdFabric.Parameters.Add("@IntColor", Val(intcolor))
            parameter = cmdFabric.Parameters.Add("@strSource", Trim(strSource))
            parameter = cmdFabric.Parameters.Add("@Approved", Trim(Approved))
            sqlDa.SelectCommand = cmdFabric
            sqlDa.Fill(dsFabric)
            XMLdoc = New XmlDocument
            XMLdoc = GetXMLDoc(dsFabric)
        Catch Exsql As SqlException
            Debug.Write(Exsql.Message)
        Finally
            DisposeConnect()
        End Try
        Return XMLdoc
    End Function
    <WebMethod(Description:="WorkOrderRequisition Requisation Details")> _
    Public Function WorkOrderRequest(ByVal lngWONO As Long, ByVal Type As String) As XmlDocument
        ' Same pattern as FabricRequest for a work order: an SqlException is logged to debug
        ' output and the result is Nothing.
        Dim dsWork As New DataSet("Details")
        Dim sqlDa As New SqlDataAdapter
        Dim cmdWork As New SqlCommand
        Dim parameter As New SqlParameter
        Dim xmldoc As XmlDocument
        Try
            MakeConnect()
            With cmdWork
                .Connection = SqlCon
                .CommandText = "WorkOrderRequest"
                .CommandType = CommandType.StoredProcedure
            End With
            parameter = cmdWork.Parameters.Add("@WONO", Val(lngWONO))
            ' Type arrives as text but goes through Val, so "2" is sent as 2 and non-numeric text
            ' as 0.
            parameter = cmdWork.Parameters.Add("@Type", Val(Type))
            sqlDa.SelectCommand = cmdWork
            sqlDa.Fill(dsWork)
            xmldoc = New XmlDocument
            xmldoc = GetXMLDoc(dsWork)
        Catch Exsql As SqlException
            Debug.Write(Exsql.Message)
        Finally
            DisposeConnect()
        End Try
        Return xmldoc
    End Function
#End Region

#Region "Trim Request"

    <WebMethod(Description:="Trim Requisation Details")> _
    Public Function TrimRequest(ByVal strOrderId As Long, ByVal IntColor As Integer, ByVal strSource As String, ByVal strItemType As String, ByVal Approved As String) As XmlDocument
        ' Like FabricRequest with an extra strItemType argument. The string arguments are trimmed,
        ' and an SqlException yields Nothing.
        Dim dsTrim As New DataSet("Details")
        Dim sqlDa As New SqlDataAdapter
        Dim cmdTrim As New SqlCommand
        Dim parameter As New SqlParameter
        Dim xmldoc As XmlDocument
        Try
            MakeConnect()
            With cmdTrim
                .Connection = SqlCon
                .CommandText = "TrimRequest"
                .CommandType = CommandType.StoredProcedure
            End With
            parameter = cmdTrim.Parameters.Add("@OrderId", Val(strOrderId))
            parameter = cmdTrim.Parameters.Add("@intColor", Val(IntColor))
            parameter = cmdTrim.Parameters.Add("@StrSource", Trim(strSource))
            parameter = cmdTrim.Parameters.Add("@strItemType", Trim(strItemType))
            parameter = cmdTrim.Parameters.Add("@Approved", Trim(Approved))
            sqlDa.SelectCommand = cmdTrim
            sqlDa.Fill(dsTrim)
            xmldoc = New XmlDocument
            xmldoc = GetXMLDoc(dsTrim)
        Catch ExSql As SqlException
            Debug.Write(ExSql.Message)
        Finally
            DisposeConnect()
        End Try
        Return xmldoc
    End Function

#End Region

End Class
