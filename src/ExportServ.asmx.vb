Imports System.Web.Services
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' Web service class whose web methods connect to SQL Server, call stored procedures and exchange
''' data with callers as XML. Save methods turn the incoming XmlDocument into a DataSet with
''' cnvtToDs, pass its column values as procedure parameters inside one transaction, and return a
''' key or an error message as text. Retrieve methods fill a DataSet from a procedure and return it
''' as XML through GetXMLDoc. Every database method brackets its work with MakeConnect and
''' DisposeConnect on the shared SqlCon field.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/Callavel.Quasanix.Dotnet.WebService/ExportServ")> _
Public Class ExportServ
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Runs InitializeComponent so the components container exists before any web method runs.
    ''' Dispose later relies on that container.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disposes the designer container only when called with disposing True, then always passes the
    ''' call to the base class.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Holds the single open connection for the current call. MakeConnect replaces it and
    ''' DisposeConnect closes it. InvUpdate uses it without opening it, so it only works while a
    ''' save method holds the connection open.
    ''' </summary>
    Dim SqlCon As SqlConnection
    Dim SqlCmd As SqlCommand
    Dim DS As DataSet
    Dim SqlDataAdap As SqlDataAdapter
    ''' <summary>
    ''' Holds the transaction of the save that is running. It is a field rather than a local so that
    ''' InvUpdate can enlist its command in the transaction kINVSave started. Save methods set it
    ''' back to Nothing in their Finally blocks. Retrieve methods attach it to their commands, where
    ''' Nothing means the command runs outside any transaction.
    ''' </summary>
    Dim sqlTran As SqlTransaction
    ''' <summary>
    ''' Used only by InvoiceCourierHdr. id keeps the courier number that arrived in the XML, and
    ''' TranNo keeps the number handed back to the caller.
    ''' </summary>
    Dim TranNo As Integer, id As Integer
    ''' <summary>
    ''' Status of the last FillDatasetFromProcedure call, which sets both fields.
    ''' InvoiceCourierDelete also sets ERR. The fields are read through the Result and ErrMes
    ''' properties.
    ''' </summary>
    Dim RES As Boolean
    Dim ERR As String
    ''' <summary>
    ''' Returns Nothing until a method sets ERR. After a successful FillDatasetFromProcedure it
    ''' returns an empty string, and after a failed one it returns the exception message.
    ''' </summary>
    Public ReadOnly Property ErrMes() As String
        Get
            Return ERR
        End Get
    End Property
    ''' <summary>
    ''' True only after FillDatasetFromProcedure reaches its end without an exception. It is False
    ''' after a failure and also before any call.
    ''' </summary>
    Public ReadOnly Property Result() As Boolean
        Get
            Return RES
        End Get
    End Property
    ''' <summary>
    ''' Creates and opens a new connection on every call and overwrites SqlCon without closing the
    ''' previous one. Each call must therefore be paired with DisposeConnect, which the web methods
    ''' do in their Finally blocks.
    ''' </summary>
    Public Sub MakeConnect()
        ' The connection string comes from the ConnectionString key in appSettings. If the key is
        ' missing, the connection has no connection string and Open throws.
        SqlCon = New SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCon.Open()
    End Sub
    ''' <summary>
    ''' Closes the connection and drops the reference. Closing rolls back any transaction that was
    ''' not committed. When SqlCon is already Nothing, the NullReferenceException is swallowed by
    ''' the empty Catch, so a second call has no effect.
    ''' </summary>
    Public Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch ex As Exception
        End Try
    End Sub
#Region "Generic functions to interact with SQL Server"
    ''' <summary>
    ''' Runs any named stored procedure with the caller's parameters and returns every result set as
    ''' XML. It also records success in RES and the failure text in ERR before rethrowing, so
    ''' in-process callers can read Result and ErrMes. The shared DS and SqlDataAdap fields are
    ''' overwritten.
    ''' </summary>
    <WebMethod()> _
    Public Function FillDatasetFromProcedure(ByVal ProcedureName As String, ByRef Parameters() As SqlParameter) As XmlDocument
        ' Resets the status first, so a failure cannot leave Result or ErrMes showing an earlier
        ' call's outcome.
        ERR = ""
        RES = False
        Dim ps As SqlParameter
        Dim prm As New SqlParameter
        Dim Cmd As SqlCommand
        DS = New DataSet
        MakeConnect()
        Try
            Cmd = New SqlCommand
            prm = New SqlParameter

            With Cmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            ' A Nothing array runs the procedure with no parameters. An empty array does the same
            ' through a loop that runs zero times.
            If Not Parameters Is Nothing Then
                For Each ps In Parameters
                    ' Each caller-supplied SqlParameter object becomes owned by this command's
                    ' collection. Adding the same object to another command's collection later
                    ' throws ArgumentException, so callers need fresh parameter objects for each
                    ' call.
                    Cmd.Parameters.Add(ps)
                Next
            End If

            SqlDataAdap = New SqlDataAdapter(Cmd)

            ' Fill adds one DataTable per result set, named Table, Table1 and so on. A procedure
            ' that returns no rows still yields a table with columns but no row elements in the
            ' XML.
            SqlDataAdap.Fill(DS)
            FillDatasetFromProcedure = New XmlDocument

            ' Replaces the empty document from the line above with the serialised DataSet.
            FillDatasetFromProcedure = GetXMLDoc(DS)

            RES = True
        Catch ex As Exception
            RES = False
            ERR = ex.Message
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Passes the three arguments straight to a new WovenService instance and returns its document
    ''' unchanged. The Catch only rethrows, so any exception reaches the caller as raised.
    ''' </summary>
    <WebMethod(Description:="STOCK CHECK")> _
    Public Function StockCheck(ByVal lngIssNo As Long, ByVal lngWONo As Long, ByVal OpType As String) As XmlDocument
        Try
            Return New WovenService().StockCheck(lngIssNo, lngWONo, OpType)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the received document to one fixed file on the server's disk. XmlDocument.Save
    ''' replaces any existing file of that name, so each call overwrites the previous export. The
    ''' folder must already exist, or Save throws.
    ''' </summary>
    <WebMethod()> _
    Public Sub CreateXMLFile(ByVal xmlDoc As XmlDocument)
        Dim sExportXmlFile As String = "C:\Target Transaction Files\COMFile.xml"
        xmlDoc.Save(sExportXmlFile)
    End Sub
    ''' <summary>
    ''' Thin wrapper over cnvtToDs. Most save methods use it to turn their XML argument into tables.
    ''' </summary>
    Public Function RetDataSet(ByVal XDOC As XmlDocument) As DataSet
        Return cnvtToDs(XDOC)
    End Function
    ''' <summary>
    ''' Serialises a DataSet as XML without its schema, so column types are lost and every value
    ''' becomes element text. The root element takes the DataSet name, NewDataSet by default. Each
    ''' row becomes an element named after its table, with one child element per non-null column;
    ''' null columns are left out of the row element.
    ''' </summary>
    Public Function GetXMLDoc(ByVal AdoDs As DataSet) As XmlDocument
        GetXMLDoc = New XmlDocument
        ' An empty DataSet produces a document that holds only the root element, and callers
        ' receive that rather than Nothing.
        GetXMLDoc.LoadXml(AdoDs.GetXml)
    End Function
    ''' <summary>
    ''' Reverses the shape GetXMLDoc produces. Each element under the root becomes one row in a
    ''' table named after the element, and each child of that element becomes a string column. For
    ''' example, a root holding tblA with x=1,y=2 and then tblA with x=3,z=4 gives one table tblA
    ''' with columns x, y and z. Its rows are (1, 2, DBNull) and (3, DBNull, 4). Save methods then
    ''' read rows by table and column name.
    ''' </summary>
    Public Function cnvtToDs(ByVal xdoc As XmlDocument) As DataSet
        Dim DS As New DataSet
        Dim xNodes As XmlNode
        Dim xNode As XmlNode, counter As Long
        Dim xDT As DataTable
        Dim ChildXRow As DataRow
        Dim FirstStr As String
        ' A root with no children returns a DataSet with zero tables, which is why save methods
        ' test Tables.Count before reading a header. A document with no root element fails here
        ' with a NullReferenceException.
        If xdoc.DocumentElement.HasChildNodes Then
            For Each xNodes In xdoc.DocumentElement.ChildNodes
                ' The first element with a given name creates the table and takes its column list
                ' from that element's children, in document order.
                If Not DS.Tables.Contains(xNodes.Name) Then
                    FirstStr = xNodes.Name
                    xDT = New DataTable(FirstStr)
                    ChildXRow = xDT.NewRow
                    For counter = 0 To xNodes.ChildNodes.Count - 1
                        xNode = xNodes.ChildNodes.Item(counter)
                        ' No Contains check is made on this first pass, so two children with the
                        ' same name inside the first element make Columns.Add throw a
                        ' DuplicateNameException. Columns added by name alone are of type String.
                        xDT.Columns.Add(xNode.Name)
                        ' Stores the trimmed InnerText. A child that has nested elements
                        ' contributes all their text run together, and an empty child becomes an
                        ' empty string rather than DBNull.
                        ChildXRow(xNode.Name) = Trim(xNodes.ChildNodes(counter).InnerText)
                    Next
                    xDT.Rows.Add(ChildXRow)
                    DS.Tables.Add(xDT)
                Else
                    ' Later elements with the same name add rows to the existing table. A child
                    ' name not seen before adds a column, and earlier rows hold DBNull in it. A
                    ' column this element lacks is also left DBNull, and the save methods' Trim
                    ' calls fail on that DBNull.
                    xDT = DS.Tables(xNodes.Name)
                    ChildXRow = xDT.NewRow
                    For counter = 0 To xNodes.ChildNodes.Count - 1
                        xNode = xNodes.ChildNodes.Item(counter)
                        ' Here a repeated child name inside one element does not throw; the later
                        ' child's text overwrites the earlier one in the same row.
                        If Not xDT.Columns.Contains(xNode.Name) Then xDT.Columns.Add(xNode.Name)
                        ChildXRow(xNode.Name) = Trim(xNodes.ChildNodes(counter).InnerText)
                    Next
                    xDT.Rows.Add(ChildXRow)
                End If

            Next
        End If
        Return DS
    End Function
#End Region
#Region "Negotiation Save"
    ''' <summary>
    ''' Saves a negotiation header and its detail rows in one transaction. The XML is expected to
    ''' hold a tblNegHdr element and optional tblNegDtl elements. The header goes to kNetHdrSave and
    ''' each detail row to kNegDtlSave. It returns Nothing on success and the SQL error message
    ''' after a rollback.
    ''' </summary>
    <WebMethod(Description:="Negotiation Save")> _
   Public Function kNegSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblNeg")

        ' The XML is converted before the connection is opened and outside the Try. Malformed
        ' input therefore throws straight to the caller with no connection or transaction to clean
        ' up.
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        ' The transaction starts before the Try, so the SqlException handler can always roll it
        ' back.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' An XML root with no child elements yields zero tables. Nothing is executed, and the
            ' empty transaction is committed.
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kNetHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only the first header row is used, and any further tblNegHdr elements are
                ' ignored. If the table is missing, the NullReferenceException is not caught by
                ' the SqlException handler. It propagates after the Finally block closes the
                ' connection, which discards the transaction.
                With xds.Tables("tblNegHdr").Rows(0)
                    ' Column lookup by name falls back to a case-insensitive match, so BillNO
                    ' finds the BillNo element. Val reads the leading number of the text, so
                    ' "12.5x" gives 12.5 and "" gives 0. The result is a Double, which makes the
                    ' parameter a float. Trim on a DBNull column throws InvalidCastException.
                    PR = SqlCmd.Parameters.Add("@BillNo", Val(.Item("BillNO")))
                    PR = SqlCmd.Parameters.Add("@NegDt", Trim(.Item("NegDt")))
                    PR = SqlCmd.Parameters.Add("@DueDt", Trim(.Item("DueDt")))
                    PR = SqlCmd.Parameters.Add("@Days", Val(.Item("Days")))
                    PR = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    PR = SqlCmd.Parameters.Add("@BankID", Val(.Item("BankID")))
                    PR = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    PR = SqlCmd.Parameters.Add("@CommFreight", Val(.Item("CommFreight")))
                    PR = SqlCmd.Parameters.Add("@PTCharge", Val(.Item("PTCharge")))
                    PR = SqlCmd.Parameters.Add("@IntIncome", Val(.Item("IntIncome")))
                    PR = SqlCmd.Parameters.Add("@TotAmt", Val(.Item("Totamt")))
                    PR = SqlCmd.Parameters.Add("@AmtDebit", Val(.Item("AmtDebit")))
                    PR = SqlCmd.Parameters.Add("@AmtCredit", Trim(.Item("AmtCredit")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With
                ' The inner Try lets a header-only document commit. When tblNegDtl is absent,
                ' Tables returns Nothing and the NullReferenceException from .Rows is swallowed. A
                ' NullReferenceException raised part-way through the rows is swallowed the same
                ' way, keeping the rows already executed.
                Try
                    If xds.Tables("tblNegDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblNegDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                ' A fresh command for every row means no parameter list has to be
                                ' cleared between executions.
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kNegDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BillNo", Val(.Rows(Counter2).Item("billNo")))
                                PR = SqlCmd.Parameters.Add("@InvID", Val(.Rows(Counter2).Item("InvID")))
                                PR = SqlCmd.Parameters.Add("@ExRate", Val(.Rows(Counter2).Item("ExRate")))
                                PR = SqlCmd.Parameters.Add("@InrValue", Val(.Rows(Counter2).Item("InrValue")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException
                End Try

            End If
            ' Reached only when nothing failed. The function value is never assigned on this path,
            ' so the caller receives Nothing.
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            ' Resetting the shared transaction field keeps later commands on this instance from
            ' being attached to a finished transaction.
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Fetches a negotiation by bill number through KNegRet and returns all its result sets as XML.
    ''' No transaction is open here, so the sqlTran attached below is normally Nothing.
    ''' </summary>
    <WebMethod(Description:="Negotiation Retrieve")> _
    Public Function NegReT(ByVal lngBillNo As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KNegRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val on a Long first formats the number as text and then parses it back into a
            ' Double. A bill number such as 1042 is therefore sent as the float 1042.
            PR = SqlCmd.Parameters.Add("@BillNo", Val(lngBillNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region
#Region "Realisation"
    ''' <summary>
    ''' Saves one realisation record taken from the first row of tblRealDTL through the kRealSave
    ''' procedure. Further rows are ignored. It returns Nothing on success and the SQL message after
    ''' a rollback.
    ''' </summary>
    <WebMethod(Description:="Realisation Save")> _
    Public Function kRealSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblReal")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kRealSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' The table name tblRealDTL also matches an element spelled tblRealDtl, because
                ' table lookup by name falls back to a case-insensitive match.
                With xds.Tables("tblRealDTL").Rows(0)
                    PR = SqlCmd.Parameters.Add("@BillNo", Val(.Item("BillNo")))
                    PR = SqlCmd.Parameters.Add("@RealisedDt", Trim(.Item("RealisedDt")))
                    PR = SqlCmd.Parameters.Add("@RealisedAmt", Val(.Item("RealisedAmt")))
                    PR = SqlCmd.Parameters.Add("@RealisedchqNo", Trim(.Item("RealisedChqNo")))
                    PR = SqlCmd.Parameters.Add("@RealisedType", Trim(.Item("RealisedType")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Courier Invoice Delete"
    ''' <summary>
    ''' Runs usp_InvoiceCourierDelete once for each TblICDelete row inside one transaction, so
    ''' either every row's call commits or, on a SQL error, none does. The error text is stored in
    ''' ERR and also returned.
    ''' </summary>
    <WebMethod(Description:="InvoiceCourier Delete")> _
    Public Function InvoiceCourierDelete(ByVal XmlDoc As XmlDocument) As String
        ' One command object is reused for all rows, which is why its parameters are cleared after
        ' each execution.
        Dim SqlCmd As New SqlCommand
        Dim sds As New DataSet
        Dim counter As Integer
        sds = RetDataSet(XmlDoc)
        Try
            Dim PR As SqlParameter
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "usp_InvoiceCourierDelete"
                .Transaction = sqlTran
            End With
            ' A missing TblICDelete table raises a NullReferenceException, which the SqlException
            ' handler does not catch. An empty table runs no calls and commits an empty
            ' transaction.
            With sds.Tables("TblICDelete")
                For counter = 0 To .Rows.Count - 1
                    PR = New SqlParameter

                    PR = SqlCmd.Parameters.Add("@CourierNo", Val(.Rows(counter).Item("CourierNo")))
                    PR = SqlCmd.Parameters.Add("@SlNo", Val(.Rows(counter).Item("SlNo")))
                    PR = SqlCmd.Parameters.Add("@CartNo", Trim(.Rows(counter).Item("CartNo")))
                    PR = SqlCmd.Parameters.Add("@Desc", Trim(.Rows(counter).Item("Desc")))
                    PR = SqlCmd.Parameters.Add("@Qty", Val(.Rows(counter).Item("Qty")))
                    PR = SqlCmd.Parameters.Add("@Rate", Val(.Rows(counter).Item("Rate")))
                    PR = SqlCmd.Parameters.Add("@Amount", Val(.Rows(counter).Item("Amount")))
                    SqlCmd.ExecuteNonQuery()
                    ' Without this Clear, the second row would add a second @CourierNo and every
                    ' other parameter again, and the procedure call would fail.
                    SqlCmd.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            ERR = exp.Message
            Return exp.Message

        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try

    End Function
#End Region
#Region "Execute Query"
    ''' <summary>
    ''' Runs the given SQL text as a text command and returns every result set as XML. There is no
    ''' Catch, so errors reach the caller. The Finally block closes the connection before the XML is
    ''' built, which works because GetXml reads the DataSet held in memory.
    ''' </summary>
    <WebMethod()> _
    Public Function ExecuteQuery(ByVal StrQry As String) As XmlDocument
        DS = New DataSet
        DS.Clear()
        MakeConnect()
        Try
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
        Finally
            DisposeConnect()
        End Try
        Dim XmlDoc As New XmlDocument

        XmlDoc.LoadXml(DS.GetXml)

        Return XmlDoc
    End Function
#End Region
#Region "Annex Load"
    ''' <summary>
    ''' Passes one trimmed condition string to bAnnexLoad and returns its result sets as XML. No
    ''' transaction is attached to this command.
    ''' </summary>
    <WebMethod(Description:="Load Invoicde Details to Get")> _
    Public Function bAnnexLoad(ByVal StrCond As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bAnnexLoad"
                .CommandType = CommandType.StoredProcedure
            End With
            PR = SqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Annex Delete"
    ''' <summary>
    ''' Calls bAnnexDel with the operation type and annexure number in its own transaction. It
    ''' returns Nothing on success and the SQL message after a rollback. Optype is sent exactly as
    ''' received, without Trim.
    ''' </summary>
    <WebMethod(Description:="Annexture Details to Delete")> _
    Public Function bAnnexDel(ByVal lngAnnexid As Long, ByVal Optype As String) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bAnnexDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@Optype", Optype)
            PR = SqlCmd.Parameters.Add("@Annno", Val(lngAnnexid))
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message

        Finally
            sqlTran = Nothing
            SqlCmd = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Annex Save"
    ''' <summary>
    ''' Saves an annexure header and its detail rows in one transaction. The header's key comes back
    ''' through an InputOutput parameter, and the details use that key. It returns the key as text
    ''' on success, or any exception's message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Annex Save")> _
    Public Function bAnnexSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim Ds As New DataSet
        Dim counter As Integer, Counter2 As Integer, Counter3 As Long
        Dim ParamPk As SqlClient.SqlParameter, AnnPk As Integer
        ' This local sqlTran hides the shared field. This method therefore never touches the
        ' field, and anything that reads the field during this call would see Nothing.
        Dim sqlTran As SqlTransaction
        ParamPk = New SqlClient.SqlParameter
        ' Conversion happens before the Try, so malformed XML reaches the caller without a
        ' connection being opened.
        Ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With Ds
                If .Tables.Count <> 0 Then
                    SqlCmd = New SqlCommand
                    PR = New SqlParameter
                    With SqlCmd
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "bAnnexHdrInsert"
                        .Transaction = sqlTran
                    End With
                    With .Tables("tblAnnextureHdr").Rows(0)
                        ' The date columns are passed as raw column values, which are strings from
                        ' cnvtToDs, without Trim or Val. The server-side parameter types decide
                        ' how they are read.
                        PR = SqlCmd.Parameters.Add("@AnnDt", .Item("AnnDt"))
                        PR = SqlCmd.Parameters.Add("@Cert", Trim(.Item("Cert")))
                        PR = SqlCmd.Parameters.Add("@InvId", Val(.Item("InvId")))
                        PR = SqlCmd.Parameters.Add("@CatCode", Trim(.Item("CatCode")))
                        PR = SqlCmd.Parameters.Add("@MadeFor", Trim(.Item("MadeFor")))
                        PR = SqlCmd.Parameters.Add("@Desc", Trim(.Item("Desc")))
                        PR = SqlCmd.Parameters.Add("@Fabtype", Trim(.Item("Fabtype")))
                        PR = SqlCmd.Parameters.Add("@Grno", Trim(.Item("Grno")))
                        PR = SqlCmd.Parameters.Add("@GrDt", .Item("GrDt"))
                        PR = SqlCmd.Parameters.Add("@RbiNo", Trim(.Item("RbiNo")))
                        PR = SqlCmd.Parameters.Add("@RbiDt", .Item("RbiDt"))
                        PR = SqlCmd.Parameters.Add("@ExpDt", .Item("ExpDt"))
                        PR = SqlCmd.Parameters.Add("@ValidDt", .Item("ValidDt"))
                        PR = SqlCmd.Parameters.Add("@PayType", Trim(.Item("PayType")))
                        PR = SqlCmd.Parameters.Add("@Contype", Trim(.Item("Contype")))
                        PR = SqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        ' PR must hold @Annno when the next lines run, so @Annno has to stay the
                        ' last parameter added to this command. Adding another parameter after it
                        ' would turn that one into the InputOutput Int parameter instead.
                        PR = SqlCmd.Parameters.Add("@Annno", Val(.Item("Annno")))
                        PR.Direction = ParameterDirection.InputOutput
                        PR.SqlDbType = SqlDbType.Int
                        SqlCmd.ExecuteNonQuery()
                        ' The comparison is case-sensitive, so only the exact text New reads the
                        ' key the procedure wrote back. Any other operation type keeps the number
                        ' sent in the XML.
                        If Trim(.Item("Optype")) = "New" Then
                            ' The procedure's output value is converted to Integer. A DBNull
                            ' output makes CType throw, which the general Catch turns into a
                            ' rollback and a returned message.
                            AnnPk = CType(PR.Value, Integer)
                        Else
                            AnnPk = Val(.Item("Annno"))
                        End If
                    End With
                    Try
                        If .Tables("tblAnnextureDtl").Rows.Count <> 0 Then
                            With .Tables("tblAnnextureDtl")
                                For counter = 0 To .Rows.Count - 1
                                    SqlCmd = New SqlCommand
                                    PR = New SqlParameter
                                    With SqlCmd
                                        .Connection = SqlCon
                                        .CommandText = "bAnnexDtlInsert"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    ' Every detail row is tied to the header key chosen above, not
                                    ' to any annexure number in the detail row itself.
                                    PR = SqlCmd.Parameters.Add("@AnnNo", Val(AnnPk))
                                    PR = SqlCmd.Parameters.Add("@InvId", Val(.Rows(counter).Item("InvId")))
                                    PR = SqlCmd.Parameters.Add("@QtyPcs", Val(.Rows(counter).Item("QtyPcs")))
                                    PR = SqlCmd.Parameters.Add("@FobRate", Val(.Rows(counter).Item("FobRate")))
                                    PR = SqlCmd.Parameters.Add("@InvValue", Val(.Rows(counter).Item("InvValue")))
                                    PR = SqlCmd.Parameters.Add("@ShipQty", Val(.Rows(counter).Item("ShipQty")))
                                    PR = SqlCmd.Parameters.Add("@Desc", Trim(.Rows(counter).Item("Desc")))
                                    PR = SqlCmd.Parameters.Add("@OrderId", Val(.Rows(counter).Item("OrderId")))
                                    PR = SqlCmd.Parameters.Add("@Slno", Val(.Rows(counter).Item("Slno")))
                                    SqlCmd.ExecuteNonQuery()
                                Next
                            End With

                        End If
                    Catch exp As NullReferenceException
                    End Try
                End If
            End With

            ' An empty document skips both saves and returns "0", because AnnPk keeps its default.
            sqlTran.Commit()
            Return AnnPk
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
            sqlTran = Nothing
            SqlCmd = Nothing
            PR = Nothing
            Ds = Nothing
        End Try
    End Function
#End Region
#Region "Annex Retrieve"
    ''' <summary>
    ''' Returns the annexure with the given number through bAnnexRet as XML. The long number is sent
    ''' through Val, so it arrives as a float.
    ''' </summary>
    <WebMethod(Description:="Annexture Details To Get")> _
    Public Function bAnnexRet(ByVal lngAnnno As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bAnnexRet"
                .CommandType = CommandType.StoredProcedure
            End With
            PR = SqlCmd.Parameters.Add("@AnnNo", Val(lngAnnno))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "BOE Report Retrieve"
    ''' <summary>
    ''' Calls KBillExchange with bill, company and buyer numbers, each converted through Val, and
    ''' returns all result sets as XML. Exceptions are rethrown after the connection closes.
    ''' </summary>
    <WebMethod(Description:="BOE Report Retrieve")> _
    Public Function BOERepRet(ByVal lngBillNo As Long, ByVal lngCompanyID As Long, ByVal lngBuyerId As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "KBillExchange"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@BillNo", Val(lngBillNo))
            PR = SqlCmd.Parameters.Add("@CompanyID", Val(lngCompanyID))
            PR = SqlCmd.Parameters.Add("@BuyerID", Val(lngBuyerId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Shipment Save or Edit"
    ''' <summary>
    ''' Calls AShipmentInsertOrUpdate once per row of the first table in the XML, whatever its
    ''' element name, inside one transaction. Each row carries its own Optype. Any exception rolls
    ''' back every row and is returned as text.
    ''' </summary>
    <WebMethod(Description:="Shipment Save or Edit")> _
       Public Function AShipmentSaveOrEdit(ByVal xmlDoc As XmlDocument) As String
        Dim XmlDocument As New XmlDocument
        Dim SqlCmd As New SqlCommand
        Dim PR As New SqlClient.SqlParameter
        Dim DS As New DataSet
        Dim counter As Integer
        Try
            ' The conversion sits inside the Try here, but it still runs before the transaction
            ' starts.
            DS = RetDataSet(xmlDoc)

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            With DS
                ' Tables(0) is the table of the first element under the root. An empty document
                ' makes Tables(0) throw, and the general Catch rolls back and returns that error.
                For counter = 0 To .Tables(0).Rows.Count - 1
                    SqlCmd = New SqlCommand
                    PR = New SqlClient.SqlParameter

                    With SqlCmd
                        .Connection = SqlCon
                        .CommandText = "AShipmentInsertOrUpdate"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    With .Tables(0).Rows(counter)
                        PR = SqlCmd.Parameters.Add("@invNo", Val(.Item("InvNo")))
                        PR = SqlCmd.Parameters.Add("@Grno", Trim(.Item("GrNo")))
                        PR = SqlCmd.Parameters.Add("@GrDt", Trim(.Item("GrDt")))
                        PR = SqlCmd.Parameters.Add("@ShipBillNo", Trim(.Item("ShipBillNo")))
                        PR = SqlCmd.Parameters.Add("@ShipBillDt", Trim(.Item("shipBillDt")))
                        PR = SqlCmd.Parameters.Add("@AirBillNo", Trim(.Item("AirBillNo")))
                        PR = SqlCmd.Parameters.Add("@AirBillDt", Trim(.Item("AirBillDt")))
                        PR = SqlCmd.Parameters.Add("@InsNo", Trim(.Item("InsNo")))
                        PR = SqlCmd.Parameters.Add("@InsDt", Trim(.Item("InsDt")))
                        PR = SqlCmd.Parameters.Add("@ShipValue", Val(.Item("ShipValue")))
                        PR = SqlCmd.Parameters.Add("@ExRate", Val(.Item("ExRate")))
                        PR = SqlCmd.Parameters.Add("@DrNo", Trim(.Item("DrNo")))
                        PR = SqlCmd.Parameters.Add("@DrDt", Trim(.Item("DrDt")))
                        PR = SqlCmd.Parameters.Add("@AdvNo", Trim(.Item("AdvNo")))
                        PR = SqlCmd.Parameters.Add("@AdvDt", Trim(.Item("AdvDt")))
                        PR = SqlCmd.Parameters.Add("@ECGNo", Trim(.Item("ECGNo")))
                        PR = SqlCmd.Parameters.Add("@ECGDt", Trim(.Item("ECGDt")))
                        PR = SqlCmd.Parameters.Add("@CIFVal", Val(.Item("CIFVal")))
                        PR = SqlCmd.Parameters.Add("@FOBBank", Val(.Item("FOBBank")))
                        PR = SqlCmd.Parameters.Add("@FreightValue", Val(.Item("FreightValue")))
                        PR = SqlCmd.Parameters.Add("@Comm", Val(.Item("Comm")))
                        PR = SqlCmd.Parameters.Add("@Discount", Val(.Item("Discount")))
                        PR = SqlCmd.Parameters.Add("@ConvrtCurr", Trim(.Item("ConvrtCurr")))
                        PR = SqlCmd.Parameters.Add("@OtherDed", Val(.Item("OtherDed")))
                        PR = SqlCmd.Parameters.Add("@GoodDesc", Trim(.Item("GoodDesc")))
                        PR = SqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    End With
                    SqlCmd.ExecuteNonQuery()
                Next
            End With
            sqlTran.Commit()
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.ToString
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

#End Region
#Region "Flight Dtl Save or Edit"
    ''' <summary>
    ''' Calls AFlightDtlInsertOrUpdate for each row of the first table in the XML inside one
    ''' transaction. Every failure type rolls back all rows and returns the full exception text.
    ''' </summary>
    <WebMethod(Description:="Flight Save or Edit")> _
    Public Function AFlightSaveOrEdit(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        Dim PR As New SqlClient.SqlParameter
        Dim DS As New DataSet
        Dim counter As Integer

        Try
            DS = RetDataSet(xmlDoc)

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            With DS
                For counter = 0 To .Tables(0).Rows.Count - 1
                    SqlCmd = New SqlCommand
                    PR = New SqlClient.SqlParameter

                    With SqlCmd
                        .Connection = SqlCon
                        .CommandText = "AFlightDtlInsertOrUpdate"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    With .Tables(0).Rows(counter)
                        PR = SqlCmd.Parameters.Add("@invId", Val(.Item("InvId")))
                        PR = SqlCmd.Parameters.Add("@Dest", Trim(.Item("Dest")))
                        PR = SqlCmd.Parameters.Add("@LetterRef ", Trim(.Item("LetterRef")))
                        PR = SqlCmd.Parameters.Add("@LetterDt", Trim(.Item("LetterDt")))
                        PR = SqlCmd.Parameters.Add("@AirDet", Trim(.Item("AirDet")))
                        PR = SqlCmd.Parameters.Add("@FlightDet", Trim(.Item("FlightDet")))
                        PR = SqlCmd.Parameters.Add("@CourNo", Trim(.Item("CourNo")))
                        PR = SqlCmd.Parameters.Add("@CourDt", Trim(.Item("CourDt")))
                        PR = SqlCmd.Parameters.Add("@ShipFrom", Trim(.Item("ShipFrom")))
                        PR = SqlCmd.Parameters.Add("@Streamer", Trim(.Item("Streamer")))
                        PR = SqlCmd.Parameters.Add("@Container", Trim(.Item("Container")))
                        PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                        PR = SqlCmd.Parameters.Add("@Ship2", Trim(.Item("Ship2")))
                        PR = SqlCmd.Parameters.Add("@Ship3", Trim(.Item("Ship3")))
                        PR = SqlCmd.Parameters.Add("@Dest2", Trim(.Item("Dest2")))
                        PR = SqlCmd.Parameters.Add("@Dest3", Trim(.Item("Dest3")))
                    End With
                    SqlCmd.ExecuteNonQuery()
                Next
            End With
            sqlTran.Commit()
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.ToString
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

#End Region

#Region "Shipment Delete"
    ''' <summary>
    ''' Calls AShipMentDeleteRetrive with the invoice number and the trimmed operation type as a
    ''' non-query, so no rows are read back. It returns Nothing on success and the SQL message after
    ''' a rollback.
    ''' </summary>
    <WebMethod(Description:="Shipment Delete")> _
    Public Function AShipmentDelete(ByVal intInvId As Integer, ByVal Optype As String) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "AShipMentDeleteRetrive"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvNo", Val(intInvId))
            PR = SqlCmd.Parameters.Add("@OpType", Trim(Optype))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message

        Finally
            sqlTran = Nothing
            PR = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Flight Delete"
    ''' <summary>
    ''' Calls AFlightDtlRetrieveorDelete as a non-query in its own transaction, so any rows the
    ''' procedure selects are not read. It returns Nothing on success or the SQL message after a
    ''' rollback.
    ''' </summary>
    <WebMethod(Description:="Flight")> _
   Public Function AFlightDtlRetrieveorDelete(ByVal intInvId As Integer, ByVal Optype As String) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "AFlightDtlRetrieveorDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvId", Val(intInvId))
            PR = SqlCmd.Parameters.Add("@OpType", Trim(Optype))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message

        Finally
            sqlTran = Nothing
            PR = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region
#Region "BCL Save"
    <WebMethod(Description:="BCL Save")> _
       Public Function kBCLSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblBL")
        Dim PK As Integer, paramPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kBCLHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblBCLHdr").Rows(0)
                    ' The key parameter is kept in its own variable, so more parameters can be
                    ' added after it without losing the reference used to read the output.
                    paramPK = SqlCmd.Parameters.Add("@BCLNO", Val(.Item("BCLNO")))
                    paramPK.Direction = ParameterDirection.InputOutput
                    paramPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@BillNo", Val(.Item("BillNo")))
                    PR = SqlCmd.Parameters.Add("@EPCAC", Trim(.Item("EPCAC")))
                    PR = SqlCmd.Parameters.Add("@CurrAc", Trim(.Item("CurrAC")))
                    PR = SqlCmd.Parameters.Add("@PCFCAC", Trim(.Item("PCFCAC")))
                    PR = SqlCmd.Parameters.Add("@NCDraft", Trim(.Item("NCDraft")))
                    PR = SqlCmd.Parameters.Add("@NCBL", Trim(.Item("NCBL")))
                    PR = SqlCmd.Parameters.Add("@NCINV", Trim(.Item("NCINV")))
                    PR = SqlCmd.Parameters.Add("@NCIns", Trim(.Item("NcINs")))
                    PR = SqlCmd.Parameters.Add("@NcPCk", Trim(.Item("NcPck")))
                    PR = SqlCmd.Parameters.Add("@NCCO", Trim(.Item("NCCO")))
                    PR = SqlCmd.Parameters.Add("@NCGSP", Trim(.Item("NCGSP")))
                    PR = SqlCmd.Parameters.Add("@NCWT", Trim(.Item("NCWT")))
                    PR = SqlCmd.Parameters.Add("@NCBC", Trim(.Item("NCBC")))
                    PR = SqlCmd.Parameters.Add("@EnCl", Trim(.Item("EnCl")))
                    PR = SqlCmd.Parameters.Add("@FrwdRef", Trim(.Item("FrwdRef")))
                    PR = SqlCmd.Parameters.Add("@REimRef", Trim(.Item("ReimRef")))
                    PR = SqlCmd.Parameters.Add("@FirNo", Trim(.Item("FirNo")))
                    PR = SqlCmd.Parameters.Add("@FirDt", Trim(.Item("FirDt")))
                    PR = SqlCmd.Parameters.Add("@FiAmt", Val(.Item("FiAmt")))
                    PR = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                    ' Works out the key used for details. For example, OpType New with BCLNO 0
                    ' takes the value the procedure wrote back, say 57, and every detail row then
                    ' gets 57. OpType Edit with BCLNO 12 keeps 12.
                    If Trim(.Item("OpType")) = "New" Then
                        ' The Object output value is converted to Integer on assignment, and a
                        ' DBNull output would throw.
                        PK = paramPK.Value
                    Else
                        PK = Val(.Item("BcLNO"))
                    End If

                End With
                Try
                    ' Each detail table has its own Try, so a missing tblBLGRDtl skips only these
                    ' rows and the ship and bill detail tables are still saved.
                    If xds.Tables("tblBLGRDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblBLGRDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBLGRDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BCLNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@FOB", Val(.Rows(Counter2).Item("Fob")))
                                PR = SqlCmd.Parameters.Add("@Freight", Trim(.Rows(Counter2).Item("Freight")))
                                PR = SqlCmd.Parameters.Add("@Insur", Trim(.Rows(Counter2).Item("Insur")))
                                PR = SqlCmd.Parameters.Add("@Comm", Trim(.Rows(Counter2).Item("Comm")))
                                PR = SqlCmd.Parameters.Add("@Oth", Trim(.Rows(Counter2).Item("Oth")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException
                End Try
                Try
                    ' The ship detail rows go through kBankShipDtlSave with the same header key.
                    ' They are skipped on their own when the table is absent.
                    If xds.Tables("tblBLSHIPDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblBLSHIPDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBankShipDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BcLNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@Vessel", Trim(.Rows(Counter2).Item("Vessel")))
                                PR = SqlCmd.Parameters.Add("@Mode", Trim(.Rows(Counter2).Item("Mode")))
                                PR = SqlCmd.Parameters.Add("@HAWBNO", Trim(.Rows(Counter2).Item("HAWBNO")))
                                PR = SqlCmd.Parameters.Add("@BLDt", Trim(.Rows(Counter2).Item("BLDt")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException
                End Try
                Try
                    ' The bill detail rows go through kBankBillDtlSave. The amount is sent as
                    ' trimmed text rather than through Val.
                    If xds.Tables("tblBLBillDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblBLBillDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBankBillDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BcLNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@GrNo", Trim(.Rows(Counter2).Item("GRno")))
                                PR = SqlCmd.Parameters.Add("@SbNo", Trim(.Rows(Counter2).Item("SbNo")))
                                PR = SqlCmd.Parameters.Add("@SbDt", Trim(.Rows(Counter2).Item("SBdt")))
                                PR = SqlCmd.Parameters.Add("@Custno", Trim(.Rows(Counter2).Item("CustNo")))
                                PR = SqlCmd.Parameters.Add("@Amount", Trim(.Rows(Counter2).Item("Amount")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException
                End Try
                ' The return value is set before Commit. If Commit raises a SqlException, the
                ' Return in the handler replaces it with the error message.
                kBCLSave = PK
            End If

            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region
#Region "BCL Retrieve"
    ''' <summary>
    ''' Returns the bank covering letter with the given number through kBCLret as XML. The attached
    ''' transaction is normally Nothing here.
    ''' </summary>
    <WebMethod(Description:="BCL Retrieve")> _
    Public Function BCLRet(ByVal lngBClno As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kBCLret"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@BcLNO", Val(lngBClno))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Bill of Exchange Save"
    <WebMethod(Description:="Bill of Exchange Save")> _
    Public Function kBOESave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblBOE")
        Dim PK As Integer, paramPK As SqlClient.SqlParameter

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kBOEhdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblBHdr").Rows(0)
                    paramPK = SqlCmd.Parameters.Add("@BillNo", Val(.Item("BillNo")))
                    paramPK.Direction = ParameterDirection.InputOutput
                    paramPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                    PR = SqlCmd.Parameters.Add("@LcID", Val(.Item("LcID")))
                    PR = SqlCmd.Parameters.Add("@RefNo", Trim(.Item("RefNO")))
                    PR = SqlCmd.Parameters.Add("@RefDt", Trim(.Item("RefDt")))
                    PR = SqlCmd.Parameters.Add("@BillType", Trim(.Item("BillType")))
                    PR = SqlCmd.Parameters.Add("@SplIns", Trim(.Item("SplIns")))
                    PR = SqlCmd.Parameters.Add("@AddCert", Trim(.Item("AddCert")))
                    PR = SqlCmd.Parameters.Add("@BankID", Val(.Item("BankID")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    PR = SqlCmd.Parameters.Add("@TotAmount", Val(.Item("TotAmount")))
                    PR = SqlCmd.Parameters.Add("@FrwdCargo", Trim(.Item("FrwdCargo")))
                    ' For existing bills the key is taken before the header call. It is the same
                    ' value the call receives, so the order does not change the result.
                    If Trim(.Item("OpType")) <> "New" Then
                        PK = Val(.Item("BillNo"))
                    End If
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        PK = paramPK.Value
                    End If
                End With
                Try
                    If xds.Tables("tblBDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblBDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBOEDTLSAVE"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                ' Each detail row sends its own BlNo together with the header key,
                                ' so one bill can list several bills of lading.
                                PR = SqlCmd.Parameters.Add("@BLNo", Val(.Rows(Counter2).Item("BlNo")))
                                PR = SqlCmd.Parameters.Add("@BillNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@InvID", Val(.Rows(Counter2).Item("InvID")))
                                PR = SqlCmd.Parameters.Add("@Curr", Trim(.Rows(Counter2).Item("Curr")))
                                PR = SqlCmd.Parameters.Add("@ExRate", Val(.Rows(Counter2).Item("ExRate")))
                                PR = SqlCmd.Parameters.Add("@Amount", Val(.Rows(Counter2).Item("Amount")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException

                End Try
                ' An empty document leaves the function value unset, so the caller gets Nothing.
                kBOESave = PK

            End If

            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Bill of Exchange Report"
    ''' <summary>
    ''' Returns the bill of exchange with the given number through kBOERET as XML. Errors are
    ''' rethrown after the connection is closed.
    ''' </summary>
    <WebMethod(Description:="Bill Of Exchange Retrieve")> _
    Public Function BOERET(ByVal lngBillNo As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kBOERET"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@BillNo", Val(lngBillNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Bill of Lading"
    <WebMethod(Description:="BILL OF LADING Save")> _
Public Function kBLSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblBL"), PK As Integer
        Dim Optype As String
        Dim paramPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)

        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kBLHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblBLHdr").Rows(0)
                    paramPK = SqlCmd.Parameters.Add("@BLNO", Val(.Item("BLNO")))
                    paramPK.Direction = ParameterDirection.InputOutput
                    paramPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@SBLNO", Val(.Item("SBLNO")))
                    PR = SqlCmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                    PR = SqlCmd.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                    PR = SqlCmd.Parameters.Add("@LcID", Val(.Item("LcId")))
                    PR = SqlCmd.Parameters.Add("@SBLDt", Trim(.Item("SBLDt")))
                    PR = SqlCmd.Parameters.Add("@SBNO", Trim(.Item("SBNO")))
                    PR = SqlCmd.Parameters.Add("@MAWB", Trim(.Item("MAWB")))
                    PR = SqlCmd.Parameters.Add("@MAWBDT", Trim(.Item("MAWBDT")))
                    PR = SqlCmd.Parameters.Add("@HAWB", Trim(.Item("HAWB")))
                    PR = SqlCmd.Parameters.Add("@HAWBDT", Trim(.Item("HAWBDT")))
                    PR = SqlCmd.Parameters.Add("@Frieght", Val(.Item("Frieght")))
                    PR = SqlCmd.Parameters.Add("@Insur", Val(.Item("Insur")))
                    PR = SqlCmd.Parameters.Add("@Mode", Trim(.Item("Mode")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' The header's operation type is kept so that the detail blocks can be skipped
                    ' when the whole bill is being deleted.
                    Optype = Trim(.Item("OpType"))
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        PK = paramPK.Value
                    Else
                        PK = Val(.Item("BLNO"))
                    End If

                End With
                Try
                    ' And evaluates both operands. A missing detail table therefore throws on
                    ' .Rows before the Optype test matters, and that error is swallowed below.
                    ' When Optype is Delete, no detail rows are sent.
                    If xds.Tables("tblBLINVDtl").Rows.Count <> 0 And Optype <> "Delete" Then
                        With xds.Tables("tblBLINVDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBLInvDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BLNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@InvID", Val(.Rows(Counter2).Item("InvId")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@SBNO", Trim(.Rows(Counter2).Item("SBNO")))
                                PR = SqlCmd.Parameters.Add("@SBDt", Trim(.Rows(Counter2).Item("SBdt")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch exp As NullReferenceException
                End Try
                Try
                    ' Shipment rows follow the same rule as the invoice rows. They are saved
                    ' through kBLShipDtlSave only when the table exists and the header is not
                    ' being deleted.
                    If xds.Tables("tblBLSHIPDtl").Rows.Count <> 0 And Optype <> "Delete" Then
                        With xds.Tables("tblBLSHIPDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kBLShipDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@BLNo", Val(PK))
                                PR = SqlCmd.Parameters.Add("@Vessel", Trim(.Rows(Counter2).Item("Vessel")))
                                PR = SqlCmd.Parameters.Add("@Mode", Trim(.Rows(Counter2).Item("Mode")))
                                PR = SqlCmd.Parameters.Add("@ETALOC", Trim(.Rows(Counter2).Item("ETALOC")))
                                PR = SqlCmd.Parameters.Add("@ETADT", Trim(.Rows(Counter2).Item("ETADT")))
                                PR = SqlCmd.Parameters.Add("@ETDLOC", Trim(.Rows(Counter2).Item("ETDLOC")))
                                PR = SqlCmd.Parameters.Add("@ETDDT", Trim(.Rows(Counter2).Item("ETDDt")))
                                PR = SqlCmd.Parameters.Add("@SLNO", Val(.Rows(Counter2).Item("SLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch exp As NullReferenceException
                End Try
                ' The returned key is the stored number for existing records and the procedure's
                ' output for New ones.
                kBLSave = PK

            End If

            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region
#Region "Bill of Lading Retrieve"
    <WebMethod(Description:="Bill of Lading Retrieve")> _
    Public Function BLRet(ByVal lngBillno As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kBLEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@BLNO", Val(lngBillno))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Negotiation Save"
    ''' <summary>
    ''' Saves negotiation details for a bill from the first tblNeg row through kNegSAVE. There are
    ''' no detail rows here, unlike kNegSave. It returns Nothing on success and the SQL message
    ''' after a rollback.
    ''' </summary>
    <WebMethod(Description:="Negotiation Save")> _
      Public Function kNegoSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblNeg")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kNegSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblNeg").Rows(0)
                    PR = SqlCmd.Parameters.Add("@BillNo", Val(.Item("billNo")))
                    PR = SqlCmd.Parameters.Add("@NegDt", Trim(.Item("NegDt")))
                    PR = SqlCmd.Parameters.Add("@DueDt", Trim(.Item("DueDt")))
                    PR = SqlCmd.Parameters.Add("@Days", Val(.Item("Days")))
                    PR = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    PR = SqlCmd.Parameters.Add("@ExRate", Val(.Item("ExRate")))
                    PR = SqlCmd.Parameters.Add("@IntPer", Val(.Item("IntPer")))
                    PR = SqlCmd.Parameters.Add("@IntIncome", Val(.Item("IntIncome")))
                    PR = SqlCmd.Parameters.Add("@NegValue", Val(.Item("NegValue")))
                    PR = SqlCmd.Parameters.Add("@NRemarks", Trim(.Item("NRemarks")))
                    PR = SqlCmd.Parameters.Add("@BankRefNo", Trim(.Item("BankRefNo")))
                    PR = SqlCmd.Parameters.Add("@BankRefDt", Trim(.Item("BankRefDt")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Custom To Document"
    ''' <summary>
    ''' Saves one customs document record from the first tblCdDTL row through kCdSAVE in its own
    ''' transaction. It returns Nothing on success.
    ''' </summary>
    <WebMethod(Description:="Custom to document Save")> _
    Public Function kCdSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblCD")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kCdSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Values for missing columns are not defaulted. A column absent from the XML makes
                ' Item throw an ArgumentException, which is not caught here.
                With xds.Tables("tblCdDTL").Rows(0)
                    PR = SqlCmd.Parameters.Add("@InvID", Val(.Item("InvID")))
                    PR = SqlCmd.Parameters.Add("@CDate", Trim(.Item("CDate")))
                    PR = SqlCmd.Parameters.Add("@AgentId", Val(.Item("AgentID")))
                    PR = SqlCmd.Parameters.Add("@TruckLR", Trim(.Item("truckLR")))
                    PR = SqlCmd.Parameters.Add("@TruckRecDt", Trim(.Item("TruckRecDt")))
                    PR = SqlCmd.Parameters.Add("@RoadLines", Trim(.Item("RoadLines")))
                    PR = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Draw Back"
    ''' <summary>
    ''' Saves one drawback record from the first tblDBDTL row through kDBSAVE. Numeric fields pass
    ''' through Val and text fields through Trim. It returns Nothing on success or the SQL message.
    ''' </summary>
    <WebMethod(Description:="Draw Back Save")> _
     Public Function kDBSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblDB")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kDBSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblDBDTL").Rows(0)
                    PR = SqlCmd.Parameters.Add("@InvID", Val(.Item("InvID")))
                    PR = SqlCmd.Parameters.Add("@DBPERKG", Val(.Item("DBPerKg")))
                    PR = SqlCmd.Parameters.Add("@DBDt", Trim(.Item("DBDt")))
                    PR = SqlCmd.Parameters.Add("@DBAmt", Val(.Item("DBAmt")))
                    PR = SqlCmd.Parameters.Add("@BankID", Val(.Item("BankID")))
                    PR = SqlCmd.Parameters.Add("@AgentID", Val(.Item("AgentID")))
                    PR = SqlCmd.Parameters.Add("@Celling", Val(.Item("Celling")))
                    PR = SqlCmd.Parameters.Add("@DbType", Trim(.Item("DbType")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    PR = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    SqlCmd.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns the drawback data for an invoice through kDBEdit as XML, with the invoice number
    ''' sent as a float through Val.
    ''' </summary>
    <WebMethod(Description:="Draw Back Retrieve")> _
    Public Function DBRet(ByVal lngInvID As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kDBEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvID", Val(lngInvID))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Draw Back Realisation"
    <WebMethod(Description:="DBR Save")> _
     Public Function kDBRSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblDBR")
        Dim PK As Integer
        Dim ParamPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kDBRhdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblDBRHdr").Rows(0)
                    ParamPK = SqlCmd.Parameters.Add("@RecId", Val(.Item("Recid")))
                    ParamPK.Direction = ParameterDirection.InputOutput
                    ParamPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@BankID", Val(.Item("BankId")))
                    PR = SqlCmd.Parameters.Add("@ChqNo", Trim(.Item("ChqNo")))
                    PR = SqlCmd.Parameters.Add("@ChqDt", Trim(.Item("ChqDt")))
                    PR = SqlCmd.Parameters.Add("@ChqAmt", Val(.Item("Chqamt")))
                    PR = SqlCmd.Parameters.Add("@RcdDt", Trim(.Item("RcdDt")))
                    PR = SqlCmd.Parameters.Add("@RecAmt", Val(.Item("RecAmt")))
                    PR = SqlCmd.Parameters.Add("@agentID", Val(.Item("AgentID")))
                    PR = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        PK = ParamPK.Value
                    Else
                        ' For operations other than New, the key read here is the RecID from the
                        ' XML. The lookup is case-insensitive, so it finds the Recid column used
                        ' above.
                        PK = Val(.Item("RecID"))
                    End If

                End With
                Try
                    If xds.Tables("tblDBRDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblDBRDtl")
                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kDBRDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@RecID", Val(PK))
                                PR = SqlCmd.Parameters.Add("@InvId", Val(.Rows(Counter2).Item("InvID")))
                                PR = SqlCmd.Parameters.Add("@RcdValue", Val(.Rows(Counter2).Item("RcdValue")))
                                PR = SqlCmd.Parameters.Add("@Remarks", Trim(.Rows(Counter2).Item("Remarks")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException
                End Try
                kDBRSave = PK
            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region
#Region "EP"
    <WebMethod(Description:="EP Save")> _
    Public Function kEPSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long

        Dim xds As New DataSet("tblEP")
        Dim PK As Long
        Dim ParamPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kEPSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblEPDTL").Rows(0)
                    ParamPK = SqlCmd.Parameters.Add("@EPId", Val(.Item("EPid")))
                    ParamPK.Direction = ParameterDirection.InputOutput
                    ParamPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@InvID", Val(.Item("InvID")))
                    PR = SqlCmd.Parameters.Add("@MatRecNo", Trim(.Item("MatRecNo")))
                    PR = SqlCmd.Parameters.Add("@Matdt", Trim(.Item("MatDt")))
                    PR = SqlCmd.Parameters.Add("@EpRecDt", Trim(.Item("EpRecDt")))
                    PR = SqlCmd.Parameters.Add("@AgentID", Val(.Item("AgentId")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("Optype")) = "New" Then
                        PK = ParamPK.Value
                    Else
                        PK = Val(.Item("EPID"))
                    End If
                    ' The return value is set inside the header block, so an empty document
                    ' returns Nothing.
                    kEPSave = PK
                End With
            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Licence"
    <WebMethod(Description:="Licence Save")> _
    Public Function kLICSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long

        Dim xds As New DataSet("tblLIC")
        Dim PK As Long
        Dim ParamPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kLICSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblLICDTL").Rows(0)
                    ParamPK = SqlCmd.Parameters.Add("@LICId", Val(.Item("LICid")))
                    ParamPK.Direction = ParameterDirection.InputOutput
                    ParamPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@LICNO", Trim(.Item("LicNo")))
                    PR = SqlCmd.Parameters.Add("@LicDt", Trim(.Item("LicDt")))
                    PR = SqlCmd.Parameters.Add("@LicVal", Val(.Item("LicVal")))
                    PR = SqlCmd.Parameters.Add("@LICHName", Trim(.Item("LICHName")))
                    PR = SqlCmd.Parameters.Add("@LicAdd1", Trim(.Item("LicAdd1")))
                    PR = SqlCmd.Parameters.Add("@LicAdd2", Trim(.Item("LICAdd2")))
                    PR = SqlCmd.Parameters.Add("@LIcAdd3", Trim(.Item("LICAdd3")))
                    PR = SqlCmd.Parameters.Add("@EOBlVal", Val(.Item("EoblVal")))
                    PR = SqlCmd.Parameters.Add("@EOBlPeriod", Trim(.Item("EOBLPeriod")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("Optype")) = "New" Then
                        PK = ParamPK.Value
                    Else
                        PK = Val(.Item("LicID"))
                    End If
                    kLICSave = PK
                End With
            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Obligation Save"
    ''' <summary>
    ''' Links licences to invoices by calling kOblSave once per tblO row in one transaction. There
    ''' is no header, and a missing tblO table raises a NullReferenceException that this handler
    ''' does not catch. It returns Nothing on success.
    ''' </summary>
    <WebMethod(Description:="Obligation Save")> _
    Public Function kOblSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblOBL")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables("tblO").Rows.Count <> 0 Then
                With xds.Tables("tblO")
                    For Counter2 = 0 To .Rows.Count - 1
                        SqlCmd = New SqlCommand
                        PR = New SqlParameter
                        With SqlCmd

                            .Connection = SqlCon
                            .CommandText = "kOblSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        PR = SqlCmd.Parameters.Add("@LicID", Val(.Rows(Counter2).Item("LICID")))
                        PR = SqlCmd.Parameters.Add("@InvID", Val(.Rows(Counter2).Item("InvID")))
                        PR = SqlCmd.Parameters.Add("@SlNo", Val(.Rows(Counter2).Item("SlNo")))
                        SqlCmd.ExecuteNonQuery()

                    Next
                End With
            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Realisation Save"
    ''' <summary>
    ''' Saves realisation details for a bill through kRealisationSAVE, reading the first row of a
    ''' table named tblNeg. It returns Nothing on success and the SQL message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Realisation Save")> _
    Public Function kRealisationSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblNeg")

        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd

                    .Connection = SqlCon
                    .CommandText = "kRealisationSAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblNeg").Rows(0)
                    PR = SqlCmd.Parameters.Add("@BillNo", Val(.Item("billNo")))
                    PR = SqlCmd.Parameters.Add("@RealisedDt", Trim(.Item("RealisedDt")))
                    PR = SqlCmd.Parameters.Add("@RealisedAmt", Val(.Item("RealisedAmt")))
                    PR = SqlCmd.Parameters.Add("@RealiRemarks", Trim(.Item("RealiRemarks")))
                    PR = SqlCmd.Parameters.Add("@ExRate", Val(.Item("exRate")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Invoice Courier Hdr Save"
    ''' <summary>
    ''' Saves one courier header through usp_InvoiceCourierHdr and returns its courier number as
    ''' text. A CourierNo of 0 in the XML means a new record, whose number comes back through the
    ''' InputOutput parameter. The operation type comes from the argument, not from the XML.
    ''' </summary>
    <WebMethod(Description:="Invoice Courier Hdr")> _
    Public Function InvoiceCourierHdr(ByVal XmlDoc As XmlDocument, ByVal OpType As String) As String
        Dim SqlCmd As New SqlCommand
        Dim PR As SqlClient.SqlParameter, ds As New DataSet("ICHdrDS")
        Dim ParamPK As SqlClient.SqlParameter
        PR = New SqlParameter
        ParamPK = New SqlParameter
        ds = RetDataSet(XmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "usp_InvoiceCourierHdr"
                .Transaction = sqlTran
            End With
            With ds.Tables("TblICHdr").Rows(0)
                ' The incoming number is kept in the shared id field so that it can decide, after
                ' the call, where the returned number comes from.
                id = Val(.Item("CourierNo"))
                ParamPK = SqlCmd.Parameters.Add("@CourierNo", Val(.Item("CourierNo")))
                ParamPK.Direction = ParameterDirection.InputOutput
                ParamPK.SqlDbType = SqlDbType.Int
                PR = SqlCmd.Parameters.Add("@OpType", Trim(OpType))
                PR = SqlCmd.Parameters.Add("@CId", Val(.Item("CompanyId")))
                PR = SqlCmd.Parameters.Add("@BId", Val(.Item("BuyerId")))
                PR = SqlCmd.Parameters.Add("@CDt", Trim(.Item("CourierDt")))
                PR = SqlCmd.Parameters.Add("@Sal", Trim(.Item("Salute")))
                PR = SqlCmd.Parameters.Add("@Att", Trim(.Item("Attention")))
                PR = SqlCmd.Parameters.Add("@ONo", Trim(.Item("OrderNo")))
                PR = SqlCmd.Parameters.Add("@Sty", Trim(.Item("Style")))
                PR = SqlCmd.Parameters.Add("@Rem", Trim(.Item("Remarks")))
                PR = SqlCmd.Parameters.Add("@VId", Val(.Item("VendorId")))
                PR = SqlCmd.Parameters.Add("@Cty", Trim(.Item("Country")))
                PR = SqlCmd.Parameters.Add("@Cur", Trim(.Item("Curr")))
                PR = SqlCmd.Parameters.Add("@CAN", Trim(.Item("CustAccNo")))
                PR = SqlCmd.Parameters.Add("@BNo", Trim(.Item("BillNo")))
                PR = SqlCmd.Parameters.Add("@Wgt", Val(.Item("Weight")))
                PR = SqlCmd.Parameters.Add("@Chg", Val(.Item("Charges")))
                PR = SqlCmd.Parameters.Add("@Amt", Val(.Item("Amount")))
                SqlCmd.ExecuteNonQuery()
                ' For example, CourierNo 0 makes the procedure write the new number, say 315, and
                ' 315 is returned. CourierNo 44 returns 44 whatever the procedure writes back.
                If id = 0 Then
                    TranNo = ParamPK.Value
                Else
                    TranNo = id
                End If
                ' Commit happens inside the header block, right after the single call, so nothing
                ' after it can roll the header back.
                sqlTran.Commit()
            End With
            SqlCmd.Parameters.Clear()
            ' TranNo is an Integer and is converted to text by the String return type.
            Return TranNo
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function
#End Region
#Region "Invoice Courier Detail Save/Update"
    ''' <summary>
    ''' Saves every TblICDtl row through usp_InvoiceCourierDtl with the same operation type, inside
    ''' one transaction. Any SQL error rolls back all rows and returns the message. The command is
    ''' reused, so its parameters are cleared after each row.
    ''' </summary>
    <WebMethod(Description:="InvoiceCourier Detail")> _
    Public Function InvoiceCourierDetail(ByVal XmlDoc As XmlDocument, ByVal OpType As String) As String
        Dim SqlCmd As New SqlCommand
        Dim PrmIC As SqlClient.SqlParameter
        Dim counter As Integer
        Dim ds As New DataSet
        ds = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "usp_InvoiceCourierDtl"
                .Transaction = sqlTran
            End With
            With ds.Tables("TblICDtl")
                For counter = 0 To .Rows.Count - 1
                    PrmIC = New SqlParameter
                    PrmIC = SqlCmd.Parameters.Add("@OpType", Trim(OpType))
                    PrmIC = SqlCmd.Parameters.Add("@CourierNo", Val(.Rows(counter).Item("CourierNo")))
                    PrmIC = SqlCmd.Parameters.Add("@SlNo", Val(.Rows(counter).Item("SlNo")))
                    PrmIC = SqlCmd.Parameters.Add("@CartNo", Trim(.Rows(counter).Item("CartNo")))
                    PrmIC = SqlCmd.Parameters.Add("@Desc", Trim(.Rows(counter).Item("Desc")))
                    PrmIC = SqlCmd.Parameters.Add("@Qty", Val(.Rows(counter).Item("Qty")))
                    PrmIC = SqlCmd.Parameters.Add("@Rate", Val(.Rows(counter).Item("Rate")))
                    PrmIC = SqlCmd.Parameters.Add("@Amount", Val(.Rows(counter).Item("Amount")))
                    SqlCmd.ExecuteNonQuery()
                    SqlCmd.Parameters.Clear()
                Next
            End With
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function
#End Region

#Region "LCSave"
    <WebMethod(Description:="Letter of Credit Save")> _
       Public Function kLOCSave(ByVal xmldoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long

        Dim xds As New DataSet("tblLC"), PK As Integer
        Dim paramPK As SqlClient.SqlParameter
        xds = RetDataSet(xmldoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kLOCHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblLCHdr").Rows(0)
                    paramPK = SqlCmd.Parameters.Add("@LCID", Val(.Item("LCID")))
                    paramPK.Direction = ParameterDirection.InputOutput
                    paramPK.SqlDbType = SqlDbType.Int
                    PR = SqlCmd.Parameters.Add("@LcNo", Trim(.Item("LcNO")))
                    PR = SqlCmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                    PR = SqlCmd.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                    PR = SqlCmd.Parameters.Add("@LcDt", Trim(.Item("LcDt")))
                    PR = SqlCmd.Parameters.Add("@DocType", Trim(.Item("DocType")))
                    PR = SqlCmd.Parameters.Add("@EntryDt", Trim(.Item("EntryDt")))
                    PR = SqlCmd.Parameters.Add("@ExpDt", Trim(.Item("ExpDt")))
                    PR = SqlCmd.Parameters.Add("@ShipMode", Trim(.Item("ShipMode")))
                    PR = SqlCmd.Parameters.Add("@ShipFrom", Trim(.Item("ShipFrom")))
                    ' BankID and AgentID are passed as trimmed text rather than through Val as in
                    ' other methods, so the values reach the procedure as strings.
                    PR = SqlCmd.Parameters.Add("@BankID", Trim(.Item("BankID")))
                    PR = SqlCmd.Parameters.Add("@AgentID", Trim(.Item("AgentID")))
                    PR = SqlCmd.Parameters.Add("@FabricDesc", Trim(.Item("FabricDesc")))
                    PR = SqlCmd.Parameters.Add("@PayTerms", Trim(.Item("PayTerms")))
                    PR = SqlCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    PR = SqlCmd.Parameters.Add("@OrgValue", Val(.Item("OrgValue")))
                    PR = SqlCmd.Parameters.Add("@EnhValue", Val(.Item("EnhValue")))
                    PR = SqlCmd.Parameters.Add("@Availed", Val(.Item("Availed")))
                    PR = SqlCmd.Parameters.Add("@LCType", Trim(.Item("LcType")))
                    PR = SqlCmd.Parameters.Add("@LCTerms", Trim(.Item("LcTerms")))
                    PR = SqlCmd.Parameters.Add("@Freight", Trim(.Item("Freight")))
                    PR = SqlCmd.Parameters.Add("@Insurance", Trim(.Item("Insurance")))
                    PR = SqlCmd.Parameters.Add("@ShipDt", Trim(.Item("ShipDt")))
                    PR = SqlCmd.Parameters.Add("@PartShip", Trim(.Item("PartShip")))
                    PR = SqlCmd.Parameters.Add("@TransShip", Trim(.Item("TranShip")))
                    PR = SqlCmd.Parameters.Add("@ThShip", Trim(.Item("ThShip")))
                    PR = SqlCmd.Parameters.Add("@Marks", Trim(.Item("Marks")))
                    PR = SqlCmd.Parameters.Add("@TransFrom", Trim(.Item("TransFrom")))
                    PR = SqlCmd.Parameters.Add("@ConsDet", Trim(.Item("ConsDet")))
                    PR = SqlCmd.Parameters.Add("@OrdDesc", Trim(.Item("OrdDesc")))
                    PR = SqlCmd.Parameters.Add("@BuyerBank", Trim(.Item("BuyerBank")))
                    PR = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    PR = SqlCmd.Parameters.Add("@Amdno", Val(.Item("AmdNo")))
                    PR = SqlCmd.Parameters.Add("@CountryID", Val(.Item("CountryID")))
                    PR = SqlCmd.Parameters.Add("@LcApplicant", Trim(.Item("LCApplicant")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For existing credits the key is set before the call from the XML value,
                    ' which is also what the procedure receives in @LCID.
                    If Trim(.Item("OpType")) <> "New" Then
                        PK = Val(.Item("LCID"))
                    End If
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        PK = paramPK.Value
                    End If

                End With

                Try
                    ' Order lines are sent through kLOCDTLSAVE. A missing tblLCDtl table skips
                    ' them without affecting the amendment block below.
                    If xds.Tables("tblLCDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblLCDtl")

                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kLOCDTLSAVE"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@LCID", Val(PK))
                                PR = SqlCmd.Parameters.Add("@OrderID", Val(.Rows(Counter2).Item("OrderID")))
                                PR = SqlCmd.Parameters.Add("@CatCode", Trim(.Rows(Counter2).Item("CatCode")))
                                PR = SqlCmd.Parameters.Add("@LcRate", Val(.Rows(Counter2).Item("LcRate")))
                                PR = SqlCmd.Parameters.Add("@ShipMode", Trim(.Rows(Counter2).Item("ShipMode")))
                                PR = SqlCmd.Parameters.Add("@ShipDays", Val(.Rows(Counter2).Item("ShipDays")))
                                PR = SqlCmd.Parameters.Add("@ShipTo", Trim(.Rows(Counter2).Item("ShipTo")))
                                PR = SqlCmd.Parameters.Add("@QtyPcs", Val(.Rows(Counter2).Item("QtyPcs")))
                                PR = SqlCmd.Parameters.Add("@Amount", Val(.Rows(Counter2).Item("Amount")))
                                PR = SqlCmd.Parameters.Add("@LCSLNO", Val(.Rows(Counter2).Item("LCSLNO")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                PR = SqlCmd.Parameters.Add("@LcShipDt", Trim(.Rows(Counter2).Item("LcShipDt")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException

                End Try
                Try
                    ' Amendment rows go through HLCAmendDtlSave with the header key. They are
                    ' skipped on their own when tblLCAmendDtl is absent.
                    If xds.Tables("tblLCAmendDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblLCAmendDtl")

                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "HLCAmendDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@LCID", Val(PK))
                                PR = SqlCmd.Parameters.Add("@AmendNo", Trim(.Rows(Counter2).Item("AmendNo")))
                                PR = SqlCmd.Parameters.Add("@AmendDt", Trim(.Rows(Counter2).Item("AmendDt")))
                                PR = SqlCmd.Parameters.Add("@ShipDt", Trim(.Rows(Counter2).Item("ShipDt")))
                                PR = SqlCmd.Parameters.Add("@OrgValue", Val(.Rows(Counter2).Item("OrgValue")))
                                PR = SqlCmd.Parameters.Add("@AmdAmt", Val(.Rows(Counter2).Item("AmdAmt")))
                                PR = SqlCmd.Parameters.Add("@ExpDt", Trim(.Rows(Counter2).Item("ExpDt")))
                                PR = SqlCmd.Parameters.Add("@OrderDtls", Trim(.Rows(Counter2).Item("OrderDtls")))
                                PR = SqlCmd.Parameters.Add("@AmendSNo", Val(.Rows(Counter2).Item("AmendSNo")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException

                End Try
                kLOCSave = PK
            End If
            sqlTran.Commit()

        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "LCRet"
    ''' <summary>
    ''' Loads a letter of credit through kLCEdit with its number and a trimmed type string, and
    ''' returns all result sets as XML. No transaction is attached to this command.
    ''' </summary>
    <WebMethod(Description:="Letter of Credit Retrieve")> _
        Public Function LCEdit(ByVal LngLCNo As Long, ByVal Type As String) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kLCEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            PR = SqlCmd.Parameters.Add("@LCID", Val(LngLCNo))
            PR = SqlCmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument

            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "InvSave"
    <WebMethod(Description:="Invoice Save")> _
                           Public Function kINVSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        Dim counter As Integer, Counter2 As Integer, counter3 As Long
        Dim xds As New DataSet("tblInvoice"), PK As Integer
        Dim paramPK As SqlClient.SqlParameter
        xds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If xds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                PR = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kInvHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With xds.Tables("tblInvoiceHdr").Rows(0)
                    paramPK = SqlCmd.Parameters.Add("@InvID", Val(.Item("InvID")))
                    paramPK.Direction = ParameterDirection.InputOutput
                    paramPK.SqlDbType = SqlDbType.Int

                    PR = SqlCmd.Parameters.Add("@InvNo", Trim(.Item("InvNO")))
                    PR = SqlCmd.Parameters.Add("@InvDt", Trim(.Item("InvDt")))
                    PR = SqlCmd.Parameters.Add("@Consgn1", Trim(.Item("Consgn1")))
                    PR = SqlCmd.Parameters.Add("@Consgn2", Trim(.Item("Consgn2")))
                    PR = SqlCmd.Parameters.Add("@GoodDesc", Trim(.Item("GoodDesc")))
                    PR = SqlCmd.Parameters.Add("@OtherRef", Trim(.Item("OtherRef")))
                    PR = SqlCmd.Parameters.Add("@ExportRef", Trim(.Item("ExportRef")))
                    PR = SqlCmd.Parameters.Add("@PreCar", Trim(.Item("PreCar")))
                    PR = SqlCmd.Parameters.Add("@VesFL", Trim(.Item("VesFL")))
                    PR = SqlCmd.Parameters.Add("@PDis", Trim(.Item("PDis")))
                    PR = SqlCmd.Parameters.Add("@PLoad", Trim(.Item("PLoad")))
                    PR = SqlCmd.Parameters.Add("@PReceipt", Trim(.Item("PReceipt")))
                    PR = SqlCmd.Parameters.Add("@FinalDest", Trim(.Item("FinalDest")))
                    PR = SqlCmd.Parameters.Add("@CountryOrigin", Trim(.Item("CountryOrigin")))
                    PR = SqlCmd.Parameters.Add("@FinalDestCountry", Trim(.Item("FinalDestCountry")))
                    PR = SqlCmd.Parameters.Add("@QtyUnit", Trim(.Item("QtyUnit")))
                    PR = SqlCmd.Parameters.Add("@Marks", Trim(.Item("Marks")))
                    PR = SqlCmd.Parameters.Add("@LCNo", Trim(.Item("LcNO")))
                    PR = SqlCmd.Parameters.Add("@Note1", Trim(.Item("Note1")))
                    PR = SqlCmd.Parameters.Add("@Note2", Trim(.Item("Note2")))
                    PR = SqlCmd.Parameters.Add("@Terms", Trim(.Item("Terms")))
                    PR = SqlCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    PR = SqlCmd.Parameters.Add("@Cartons", Trim(.Item("Cartons")))
                    PR = SqlCmd.Parameters.Add("@InvValue", Val(.Item("InvValue")))
                    PR = SqlCmd.Parameters.Add("@WithLC", Trim(.Item("WithLC")))
                    PR = SqlCmd.Parameters.Add("@BuyerOrderNo", Trim(.Item("BuyerOrderNo")))
                    PR = SqlCmd.Parameters.Add("@KindPack", Trim(.Item("KindPack")))
                    PR = SqlCmd.Parameters.Add("@NetWgt", Val(.Item("NetWgt")))
                    PR = SqlCmd.Parameters.Add("@GrossWgt", Val(.Item("GrossWgt")))
                    PR = SqlCmd.Parameters.Add("@ExRate", Val(.Item("ExRate")))
                    PR = SqlCmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                    PR = SqlCmd.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                    PR = SqlCmd.Parameters.Add("@LCID", Val(.Item("LCID")))
                    PR = SqlCmd.Parameters.Add("@DocID", Val(.Item("DocID")))
                    PR = SqlCmd.Parameters.Add("@ConsType", Trim(.Item("ConsType")))
                    PR = SqlCmd.Parameters.Add("@CountryID", Val(.Item("CountryID")))
                    PR = SqlCmd.Parameters.Add("@ConsigneeID", Val(.Item("ConsigneeID")))
                    PR = SqlCmd.Parameters.Add("@ProdUnit", Trim(.Item("ProdUnit")))
                    PR = SqlCmd.Parameters.Add("@TotQty", Val(.Item("TotQty")))
                    PR = SqlCmd.Parameters.Add("@Assurance", Trim(.Item("Assurance")))
                    PR = SqlCmd.Parameters.Add("@Volume", Trim(.Item("volume")))
                    PR = SqlCmd.Parameters.Add("@VolumeWt", Trim(.Item("VolumeWt")))
                    PR = SqlCmd.Parameters.Add("@YearID", Val(.Item("YearID")))
                    PR = SqlCmd.Parameters.Add("@LessAmt", Val(.Item("LessAmt")))
                    PR = SqlCmd.Parameters.Add("@Term2", Trim(.Item("Term2")))
                    PR = SqlCmd.Parameters.Add("@Dimen", Trim(.Item("Dimen")))
                    PR = SqlCmd.Parameters.Add("@PreFix", Trim(.Item("Prefix")))
                    PR = SqlCmd.Parameters.Add("@TotAmt", Val(.Item("TotAmt")))
                    PR = SqlCmd.Parameters.Add("@htscode", Trim(.Item("htsCode")))
                    PR = SqlCmd.Parameters.Add("@GSPDecl", Trim(.Item("GSPDecl")))
                    PR = SqlCmd.Parameters.Add("@VesName", Trim(.Item("VesName")))
                    PR = SqlCmd.Parameters.Add("@SBNO", Trim(.Item("SBNO")))
                    PR = SqlCmd.Parameters.Add("@BlNo", Trim(.Item("BlNo")))
                    PR = SqlCmd.Parameters.Add("@InvType", Trim(.Item("InvType")))
                    PR = SqlCmd.Parameters.Add("@Freight", Val(.Item("Freight")))
                    PR = SqlCmd.Parameters.Add("@Insurance", Val(.Item("Insurance")))
                    PR = SqlCmd.Parameters.Add("@commissionAmt", Val(.Item("CommissionAmt")))
                    PR = SqlCmd.Parameters.Add("@OtherDisc", Val(.Item("OtherDisc")))
                    PR = SqlCmd.Parameters.Add("@CtnDim", Trim(.Item("CtnDim")))
                    PR = SqlCmd.Parameters.Add("@EPCG", Trim(.Item("EPCG")))
                    PR = SqlCmd.Parameters.Add("@DrawBack", Trim(.Item("DrawBack")))
                    PR = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For an existing invoice, InvUpdate runs with type 0 before the header is
                    ' rewritten. This runs on the same connection and transaction, so it is rolled
                    ' back together with the save.
                    If Trim(.Item("OpType")) <> "New" Then
                        PK = Val(.Item("InvID"))
                        InvUpdate(PK, 0, Val(.Item("LCID")))
                    End If

                    ' The header call comes after that first InvUpdate, so kInvUpdate sees the
                    ' invoice as it was before this save.
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        ' New invoices skip the first InvUpdate because no key exists yet. The key
                        ' becomes available only after this call.
                        PK = paramPK.Value
                    End If

                End With
                Try
                    ' Detail lines are sent whatever the header's operation, including Delete. A
                    ' missing tblInvoiceDtl table skips them.
                    If xds.Tables("tblInvoiceDtl").Rows.Count <> 0 Then
                        With xds.Tables("tblInvoiceDtl")

                            For Counter2 = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                PR = New SqlParameter
                                With SqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kInvDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                PR = SqlCmd.Parameters.Add("@InvID", Val(PK))
                                PR = SqlCmd.Parameters.Add("@InvSLNO", Val(.Rows(Counter2).Item("InvSLNO")))
                                PR = SqlCmd.Parameters.Add("@OrderID", Val(.Rows(Counter2).Item("OrderID")))
                                PR = SqlCmd.Parameters.Add("@CatCode", Trim(.Rows(Counter2).Item("CatCode")))
                                PR = SqlCmd.Parameters.Add("@GarmentDesc", Trim(.Rows(Counter2).Item("GarmentDesc")))
                                PR = SqlCmd.Parameters.Add("@CountryId", Val(.Rows(Counter2).Item("CountryID")))
                                PR = SqlCmd.Parameters.Add("@FOBRate", Val(.Rows(Counter2).Item("FOBRate")))
                                PR = SqlCmd.Parameters.Add("@nQTy", Val(.Rows(Counter2).Item("nQty")))
                                PR = SqlCmd.Parameters.Add("@Others", Trim(.Rows(Counter2).Item("Others")))
                                PR = SqlCmd.Parameters.Add("@OtherRate", Val(.Rows(Counter2).Item("OtherRate")))
                                PR = SqlCmd.Parameters.Add("@OtherAmt", Val(.Rows(Counter2).Item("OtherAmt")))
                                PR = SqlCmd.Parameters.Add("@Amount", Val(.Rows(Counter2).Item("Amount")))
                                PR = SqlCmd.Parameters.Add("@NetAmount", Val(.Rows(Counter2).Item("NetAmount")))
                                PR = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(Counter2).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With

                    End If
                Catch exp As NullReferenceException

                End Try
                ' After the details are saved, InvUpdate runs with type 1 for every operation
                ' except Delete, using the key chosen above. For New invoices this is the first
                ' InvUpdate call.
                If Trim(xds.Tables("tblInvoiceHdr").Rows(0).Item("OpType")) <> "Delete" Then
                    InvUpdate(PK, 1, Val(xds.Tables("tblInvoiceHdr").Rows(0).Item("LCID")))
                End If
                kINVSave = PK
            End If
            sqlTran.Commit()
        Catch exp As SqlClient.SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            PR = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Invupdate"
    ''' <summary>
    ''' Calls kInvUpdate with an invoice key, a numeric type and a credit key, and returns any
    ''' result as XML. It neither opens nor closes a connection, so it needs SqlCon open and, inside
    ''' kINVSave, sqlTran active. Called on its own, SqlCon is Nothing and the command cannot run.
    ''' It overwrites the shared DS and SqlDataAdap fields.
    ''' </summary>
    Public Function InvUpdate(ByVal lngInvID As Long, ByVal Type As Integer, ByVal lngLCNO As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kInvUpdate"
                .CommandType = CommandType.StoredProcedure
                ' Enlisting in the shared transaction is required because a command on a
                ' connection with an active transaction must carry that transaction or it fails.
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvID", Val(lngInvID))
            PR = SqlCmd.Parameters.Add("@IntType", Val(Type))
            PR = SqlCmd.Parameters.Add("@LcID", Val(lngLCNO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill runs the procedure inside the caller's transaction. kINVSave discards the
            ' returned document, so only the procedure's side effects matter there.
            SqlDataAdap.Fill(DS)

            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "InvRet"
    ''' <summary>
    ''' Loads an invoice for editing through kInvEdit and returns all result sets as XML. Errors are
    ''' rethrown after DisposeConnect runs.
    ''' </summary>
    <WebMethod(Description:="Invoice Retrieve")> _
Public Function InvRet(ByVal lngInvID As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kInvEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvID", Val(lngInvID))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "LCInvoiceRet"
    <WebMethod(Description:="LC-Invoice Retrieve")> _
Public Function LCInvoiceRet(ByVal lngLCID As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kLCInvoiceDet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@LCID", Val(lngLCID))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "KDOCRET"
    ''' <summary>
    ''' Returns the document record for the given number through kDocRet as XML. The number is sent
    ''' as a float because of Val.
    ''' </summary>
    <WebMethod(Description:="Doc Retrieve")> _
    Public Function DocRet(ByVal lngDocID As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "kDocRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@DocID", Val(lngDocID))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Invoice Report Retrieve"
    ''' <summary>
    ''' Returns invoice report data for one invoice through the InvReport procedure. Every result
    ''' set becomes a table element in the returned XML.
    ''' </summary>
    <WebMethod(Description:="Invoice Report Retrieve")> _
Public Function InvRepRet(ByVal lngInvID As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "InvReport"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@InvID", Val(lngInvID))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Courier Print"
    ''' <summary>
    ''' Returns courier print data through CourierPrint for the given courier number. No transaction
    ''' is involved, because sqlTran is Nothing outside save methods.
    ''' </summary>
    <WebMethod(Description:="Courier Report")> _
Public Function CourierRep(ByVal lngCourierNo As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "CourierPrint"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            PR = SqlCmd.Parameters.Add("@CourierNo", Val(lngCourierNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Packing List Report"
    ''' <summary>
    ''' Returns packing list report data through brptPackRet for an invoice and packing number, both
    ''' sent through Val. The connection is closed in the Finally block whether or not the fill
    ''' succeeds.
    ''' </summary>
    <WebMethod(Description:="Packing List Report Details to Get")> _
    Public Function bRptPackRet(ByVal lngInvId As Long, ByVal lngPackNo As Long) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim PR As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            PR = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "brptPackRet"
                .CommandType = CommandType.StoredProcedure
            End With
            PR = SqlCmd.Parameters.Add("@InvId", Val(lngInvId))
            PR = SqlCmd.Parameters.Add("@PackNo", Val(lngPackNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
End Class
