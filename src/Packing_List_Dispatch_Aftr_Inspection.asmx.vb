Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService



    ''' <summary>
    ''' Saves fabric specification rows and their count rows from one XML payload inside a single
    ''' transaction. It returns "1" on success or the exception message on failure. On failure the
    ''' rollback undoes every row already executed in either loop.
    ''' </summary>
    <WebMethod()> _
    Public Function tFabricSpec(ByVal xmlDoc As XmlDocument) As String
        Dim cmdInsert As New SqlClient.SqlCommand
        Dim cmdInsertCnt As New SqlClient.SqlCommand
        Dim i As Int16
        Dim DS As DataSet
        Dim Param As New SqlClient.SqlParameter
        Dim ParamCnt As New SqlClient.SqlParameter
        Dim SqlDatAdap As New SqlClient.SqlDataAdapter
        DS = New DataSet

        ' MakeConnect sits outside the Try, so a connection failure reaches the caller as a SOAP
        ' fault instead of a returned message string, and the Finally's DisposeConnect is not run
        ' for it.
        MakeConnect()
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            ' Both procedures below are bound to this transaction, so fabric rows and count rows
            ' are committed together or not at all.
            tran = SqlCon.BeginTransaction()
            With cmdInsert
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tFabricSpec"
                .Connection = SqlCon
                .Transaction = tran
            End With

            ' RetDataSet turns the posted XML into tables. If tblFabSpec is absent, the With
            ' yields Nothing, touching .Rows throws, and the whole call rolls back.
            DS = RetDataSet(xmlDoc)
            With DS.Tables("tblFabSpec")
                For i = 0 To .Rows.Count - 1
                    ' Each row supplies fourteen named values; a column missing from the table
                    ' makes Item throw, which rolls back every row written so far.
                    Param = cmdInsert.Parameters.Add("@OrderId", .Rows(i).Item("OrderId"))
                    Param = cmdInsert.Parameters.Add("@ProcessId", .Rows(i).Item("ProcessId"))
                    Param = cmdInsert.Parameters.Add("@SPNo", .Rows(i).Item("SpNo"))
                    Param = cmdInsert.Parameters.Add("@InsertedId", .Rows(i).Item("InsertedId"))
                    Param = cmdInsert.Parameters.Add("@Cons", .Rows(i).Item("Cons"))
                    Param = cmdInsert.Parameters.Add("@FabId", .Rows(i).Item("FabId"))
                    Param = cmdInsert.Parameters.Add("@Color", .Rows(i).Item("Color"))
                    Param = cmdInsert.Parameters.Add("@Position", .Rows(i).Item("Position"))
                    Param = cmdInsert.Parameters.Add("@Width", .Rows(i).Item("Width"))
                    Param = cmdInsert.Parameters.Add("@Estimate", .Rows(i).Item("Estimate"))

                    Param = cmdInsert.Parameters.Add("@VendorId", .Rows(i).Item("VendorId"))
                    Param = cmdInsert.Parameters.Add("@QtyPcs", .Rows(i).Item("QtyPcs"))
                    Param = cmdInsert.Parameters.Add("@Remarks", .Rows(i).Item("Remarks"))
                    Param = cmdInsert.Parameters.Add("@OpType", .Rows(i).Item("OpType"))
                    cmdInsert.ExecuteNonQuery()
                    ' Add appends to the command's collection, so clearing after each execute lets
                    ' the next row reuse the same parameter names; without it the second call
                    ' would send duplicate parameters.
                    cmdInsert.Parameters.Clear()
                Next
            End With
            With cmdInsertCnt
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tCntCns"
                .Connection = SqlCon
                .Transaction = tran
            End With

            With DS.Tables("tblCntCns")
                ' Counts are written only when the dataset holds exactly two tables. Because .Rows
                ' is first touched inside this If, a payload with only tblFabSpec skips the counts
                ' without failing. When two tables arrive, the second must be named tblCntCns for
                ' .Rows to resolve.
                If DS.Tables.Count = 2 Then
                    For i = 0 To .Rows.Count - 1
                        ParamCnt = cmdInsertCnt.Parameters.Add("@OrderId", .Rows(i).Item("OrderId"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@InsertedId", .Rows(i).Item("InsertedId"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@ASize", .Rows(i).Item("Asize"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@Color", .Rows(i).Item("Color"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@Qty", .Rows(i).Item("Qty"))
                        cmdInsertCnt.ExecuteNonQuery()
                        cmdInsertCnt.Parameters.Clear()
                    Next
                End If
            End With
            ' Commit is reached only after every row of both tables executed without error.
            tran.Commit()
        Catch ex As Exception
            ' tran stays Nothing if BeginTransaction itself threw, and its Connection becomes
            ' Nothing once the transaction has completed. This check keeps Rollback from raising a
            ' second exception inside the Catch.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            ' The message is returned rather than rethrown; the Finally still runs DisposeConnect
            ' before the string reaches the caller.
            Return ex.Message()
        Finally
            DisposeConnect()
        End Try
        Return "1"
    End Function

    ''' <summary>
    ''' Runs the delete procedure for one order and process pair outside any transaction, returning
    ''' "1" on success or the exception text.
    ''' </summary>
    <WebMethod()> _
    Public Function tFabSpecDelete(ByVal OrderId As Int32, ByVal ProcessId As Int32) As String
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim Param As New SqlClient.SqlParameter

        Try
            ' Here MakeConnect is inside the Try, so a connection failure is returned as a message
            ' and DisposeConnect still runs.
            MakeConnect()
            With sqlcmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tFabricSpecDelete"
            End With
            Param = sqlcmd.Parameters.Add("@OrderId", OrderId)
            Param = sqlcmd.Parameters.Add("@ProcessId", ProcessId)
            sqlcmd.ExecuteNonQuery()
            Return "1"
        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function


    ''' <summary>
    ''' Returns the result sets of tFabricSpecRet for the order and process as XML. Errors are
    ''' rethrown, and the Finally releases the connection either way.
    ''' </summary>
    <WebMethod()> _
    Public Function tFabricSpecRet(ByVal OrderId As Integer, ByVal ProcessId As Integer) As XmlDocument

        Dim sqlcmd As New SqlClient.SqlCommand
        Dim SqlDatAdap As SqlClient.SqlDataAdapter
        Dim Param As New SqlClient.SqlParameter
        Dim DS As New DataSet
        Dim XmlDoc As XmlDocument

        Try
            MakeConnect()
            With sqlcmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tFabricSpecRet"
                .Connection = SqlCon
            End With
            Param = sqlcmd.Parameters.Add("@OrderId", OrderId)
            Param = sqlcmd.Parameters.Add("@ProcessId", ProcessId)

            SqlDatAdap = New SqlClient.SqlDataAdapter(sqlcmd)
            ' Fill adds one table per result set the procedure returns, and GetXMLDoc receives the
            ' whole dataset, so the document reflects however many tables come back.
            SqlDatAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace; the caller sees a SOAP
            ' fault.
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Looks up fabric ids for an order through tFabricSpecFabricIDsFromSample and returns the
    ''' filled dataset as XML.
    ''' </summary>
    <WebMethod()> _
    Public Function tFabricSpecFabricIDsFromSample(ByVal OrderId As Integer) As XmlDocument
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim prm As New SqlClient.SqlParameter
        Dim xmlDoc As XmlDocument

        Try
            MakeConnect()
            With cmd
                .CommandText = "tFabricSpecFabricIDsFromSample"
                .CommandType = CommandType.StoredProcedure
                .Connection = SqlCon
            End With

            prm = cmd.Parameters.Add("@Orderid", OrderId)
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(ds)
            xmlDoc = New XmlDocument
            xmlDoc = GetXMLDoc(ds)
            ' On success the connection is released by disposing SqlCon directly; the failure path
            ' calls DisposeConnect before rethrowing.
            SqlCon.Dispose()
            Return xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Follows the same transactional pattern as tFabricSpec, but for yarn. tblYarnSpec rows go to
    ''' tYarnSpec with YarnId in place of FabId, and count rows go to tYarnCounts.
    ''' </summary>
    <WebMethod()> _
    Public Function tYarnSpec(ByVal xmlDoc As XmlDocument) As String
        Dim cmdInsert As New SqlClient.SqlCommand
        Dim cmdInsertCnt As New SqlClient.SqlCommand
        Dim i As Int16
        Dim DS As DataSet
        Dim Param As New SqlClient.SqlParameter
        Dim ParamCnt As New SqlClient.SqlParameter
        Dim SqlDatAdap As New SqlClient.SqlDataAdapter
        DS = New DataSet


        MakeConnect()
        Dim tran As SqlClient.SqlTransaction = Nothing
        Try
            tran = SqlCon.BeginTransaction()
            With cmdInsert
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tYarnSpec"
                .Connection = SqlCon
                .Transaction = tran
            End With

            DS = RetDataSet(xmlDoc)
            With DS.Tables("tblYarnSpec")
                For i = 0 To .Rows.Count - 1


                    Param = cmdInsert.Parameters.Add("@OrderId", .Rows(i).Item("OrderId"))
                    Param = cmdInsert.Parameters.Add("@ProcessId", .Rows(i).Item("ProcessId"))
                    Param = cmdInsert.Parameters.Add("@SPNo", .Rows(i).Item("SpNo"))
                    Param = cmdInsert.Parameters.Add("@InsertedId", .Rows(i).Item("InsertedId"))
                    Param = cmdInsert.Parameters.Add("@Cons", .Rows(i).Item("Cons"))
                    Param = cmdInsert.Parameters.Add("@YarnId", .Rows(i).Item("YarnId"))
                    Param = cmdInsert.Parameters.Add("@Color", .Rows(i).Item("Color"))
                    Param = cmdInsert.Parameters.Add("@Position", .Rows(i).Item("Position"))
                    Param = cmdInsert.Parameters.Add("@Width", .Rows(i).Item("Width"))
                    Param = cmdInsert.Parameters.Add("@Estimate", .Rows(i).Item("Estimate"))

                    Param = cmdInsert.Parameters.Add("@VendorId", .Rows(i).Item("VendorId"))
                    Param = cmdInsert.Parameters.Add("@QtyPcs", .Rows(i).Item("QtyPcs"))
                    Param = cmdInsert.Parameters.Add("@Remarks", .Rows(i).Item("Remarks"))
                    Param = cmdInsert.Parameters.Add("@OpType", .Rows(i).Item("OpType"))
                    cmdInsert.ExecuteNonQuery()
                    ' Clearing is required for the same reason as in the fabric loop: the next row
                    ' re-adds the same parameter names.
                    cmdInsert.Parameters.Clear()
                Next
            End With
            With cmdInsertCnt
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tYarnCounts"
                .Connection = SqlCon
                .Transaction = tran
            End With

            With DS.Tables("tblcounts")
                ' As in the fabric save, counts are written only when exactly two tables arrived,
                ' here expected under the name tblcounts.
                If DS.Tables.Count = 2 Then
                    For i = 0 To .Rows.Count - 1
                        ParamCnt = cmdInsertCnt.Parameters.Add("@OrderId", .Rows(i).Item("OrderId"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@InsertedId", .Rows(i).Item("InsertedId"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@ASize", .Rows(i).Item("Asize"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@Color", .Rows(i).Item("Color"))
                        ParamCnt = cmdInsertCnt.Parameters.Add("@Qty", .Rows(i).Item("Qty"))
                        cmdInsertCnt.ExecuteNonQuery()
                        cmdInsertCnt.Parameters.Clear()
                    Next
                End If
            End With
            tran.Commit()
        Catch ex As Exception
            ' A failure on any row rolls back all yarn and count rows written so far in this call.
            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            Return ex.Message()
        Finally
            DisposeConnect()
        End Try
        Return "1"
    End Function

    ''' <summary>
    ''' Deletes yarn specifications for an order and process, with the same "1"-or-message result as
    ''' tFabSpecDelete.
    ''' </summary>
    <WebMethod()> _
    Public Function tYarnSpecDelete(ByVal ORderId As Integer, ByVal ProcessId As Integer) As String

        Dim param As New SqlClient.SqlParameter
        Dim cmd As New SqlClient.SqlCommand
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tYarnSpecDelete"
            End With
            param = cmd.Parameters.Add("@OrderId", ORderId)
            param = cmd.Parameters.Add("@ProcessId", ProcessId)
            cmd.ExecuteNonQuery()
            Return "1"
        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Works as the yarn counterpart of tFabricSpecRet, with identical parameters and error
    ''' handling.
    ''' </summary>
    <WebMethod()> _
    Public Function tYarnSpecRet(ByVal OrderId As Integer, ByVal ProcessId As Integer) As XmlDocument

        Dim SqlCmd As New SqlClient.SqlCommand
        Dim SqlDatAdap As SqlClient.SqlDataAdapter
        Dim Param As New SqlClient.SqlParameter
        Dim DS As New DataSet
        Dim XmlDoc As XmlDocument

        Try
            MakeConnect()
            With SqlCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "tYarnSpecRet"
                .Connection = SqlCon
            End With
            Param = SqlCmd.Parameters.Add("@OrderId", OrderId)
            Param = SqlCmd.Parameters.Add("@ProcessId", ProcessId)

            SqlDatAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDatAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Writes the posted document to an .xml file in the root of drive C on the server, named after
    ''' StrFileName.
    ''' </summary>
    <WebMethod()> _
    Public Sub SaveRestore(ByVal XmlDoc As XmlDocument, _
                              ByVal StrFileName As String)
        ' The name must be a bare file name. GetInvalidFileNameChars includes the directory
        ' separators, and a GetFileName result differing from the input catches other path forms.
        ' Trimming dots and spaces rejects names like "." or "..". For example "report" passes,
        ' while "sub\report" or ".." throws.
        If String.IsNullOrEmpty(StrFileName) OrElse _
           StrFileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse _
           System.IO.Path.GetFileName(StrFileName) <> StrFileName OrElse _
           StrFileName.Trim(New Char() {"."c, " "c}).Length = 0 Then
            Throw New ArgumentException("Invalid file name.", "StrFileName")
        End If
        ' The extension is always appended, so "report" becomes C:\report.xml and "report.xml"
        ' becomes C:\report.xml.xml.
        XmlDoc.Save("C:\" + StrFileName + ".xml")
    End Sub

    ''' <summary>
    ''' Records an approval for one sample through kAppSampSave. Only a SqlException becomes a
    ''' returned message; any other exception propagates after the Finally closes the connection.
    ''' </summary>
    <WebMethod(Description:="Approve Save")> _
    Public Function ApprovedSave(ByVal xmlDoc As XmlDocument, _
                               ByVal StrFilePathName As String) As String

        Dim sqlExcp As SqlClient.SqlException
        Dim cmd As SqlClient.SqlCommand
        Dim param As New SqlClient.SqlParameter
        Dim dsApp As New DataSet
        ' RetDataSet runs before MakeConnect and outside the Try, so malformed XML fails before
        ' any connection is made.
        dsApp = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            ' An empty dataset skips the procedure entirely.
            If dsApp.Tables.Count <> 0 Then
                cmd = New SqlClient.SqlCommand()
                param = New SqlClient.SqlParameter()
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kAppSampSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                ' Only row 0 of tblAppMst is used; any further rows are ignored.
                With dsApp.Tables("tblAppMst").Rows(0)
                    ' Val reads the leading number of the text as a Double: "42" gives 42, "42A"
                    ' gives 42, and text with no leading digits gives 0. The other fields go
                    ' through Trim, so a DBNull value fails the string conversion.
                    param = cmd.Parameters.Add("@SampNo", Val(.Item("SampNo")))
                    param = cmd.Parameters.Add("@Approved", Trim(.Item("Approved")))
                    param = cmd.Parameters.Add("@AppDt", Trim(.Item("AppDt")))
                    param = cmd.Parameters.Add("@AppPerson", Trim(.Item("AppPerson")))
                    param = cmd.Parameters.Add("@AppRemarks", Trim(.Item("AppRemarks")))
                    param = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    cmd.ExecuteNonQuery()
                End With

            End If
        Catch sqlExcp
            ' The Catch reuses the sqlExcp variable declared above and handles SqlException only.
            Return (sqlExcp.Message)
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves footer print lines for one order and type from the first row of tblAppMst through
    ''' KFooterSave. The empty-dataset, catch and connection handling match ApprovedSave.
    ''' </summary>
    <WebMethod(Description:="Footer Save")> _
    Public Function FooterSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlExcp As SqlClient.SqlException
        Dim cmd As SqlClient.SqlCommand
        Dim param As New SqlClient.SqlParameter
        Dim dsApp As New DataSet
        dsApp = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            If dsApp.Tables.Count <> 0 Then
                cmd = New SqlClient.SqlCommand()
                param = New SqlClient.SqlParameter()
                With cmd
                    .Connection = SqlCon
                    .CommandText = "KFooterSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                With dsApp.Tables("tblAppMst").Rows(0)
                    ' IPONO and OrderID go through Val and are sent as Double values; Type and the
                    ' five print texts are sent trimmed.
                    param = cmd.Parameters.Add("@IPONo", Val(.Item("IPONO")))
                    param = cmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    param = cmd.Parameters.Add("@OrderID", Val(.Item("OrderID")))
                    param = cmd.Parameters.Add("@Print1", Trim(.Item("Print1")))

                    param = cmd.Parameters.Add("@Print2", Trim(.Item("Print2")))
                    param = cmd.Parameters.Add("@Print3", Trim(.Item("Print3")))
                    param = cmd.Parameters.Add("@Print4", Trim(.Item("Print4")))
                    param = cmd.Parameters.Add("@Print5", Trim(.Item("Print5")))
                    cmd.ExecuteNonQuery()
                End With

            End If
        Catch sqlExcp
            Return (sqlExcp.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Fetches footer data from kFooterRet for a number and two type strings and returns it as XML.
    ''' </summary>
    <WebMethod(Description:="Footer Retrieve")> _
    Public Function FooterRet(ByVal lngRetNo As Long, _
                      ByVal Type As String, ByVal strType As String) As XmlDocument

        Dim XmlDoc As XmlDocument
        Dim cmd As SqlClient.SqlCommand
        Dim param As New SqlClient.SqlParameter

        ' DS is a class-level field here, not a local, so this call replaces whatever dataset the
        ' instance held.
        DS = New DataSet

        MakeConnect()
        Try
            cmd = New SqlClient.SqlCommand()
            param = New SqlClient.SqlParameter()
            With cmd
                .Connection = SqlCon
                .CommandText = "kFooterRet"
                .CommandType = CommandType.StoredProcedure
                ' The command joins whatever transaction the sqlTran field holds; when that is
                ' Nothing it runs without one.
                .Transaction = sqlTran
            End With
            param = cmd.Parameters.Add("@strType", Trim(strType))
            ' Val of a Long passes through its text form and returns a Double, so 1234 is sent as
            ' 1234.0.
            param = cmd.Parameters.Add("@lngRetNO", Val(lngRetNo))
            param = cmd.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as Fill has copied the rows, before the XML is
            ' built; on failure the Catch releases it instead.
            DisposeConnect()

            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc


        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves job details for one sample from the first row of tblJobMst through kJobSampSave. The
    ''' empty-dataset, SqlException and connection handling match ApprovedSave.
    ''' </summary>
    <WebMethod(Description:="Job Save")> _
       Public Function JobSave(ByVal xmlDoc As XmlDocument, _
                              ByVal StrFilePathName As String) As String

        Dim sqlExcp As SqlClient.SqlException
        Dim cmd As SqlClient.SqlCommand
        Dim param As New SqlClient.SqlParameter
        Dim dsApp As New DataSet
        dsApp = RetDataSet(xmlDoc)
        MakeConnect()
        Try
            If dsApp.Tables.Count <> 0 Then
                cmd = New SqlClient.SqlCommand()
                param = New SqlClient.SqlParameter()
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kJobSampSave"
                    .CommandType = CommandType.StoredProcedure
                End With

                With dsApp.Tables("tblJobMst").Rows(0)
                    ' SampNo is parsed with Val; the job date, accepted-on, revived-by and OpType
                    ' values are sent as trimmed strings.
                    param = cmd.Parameters.Add("@SampNo", Val(.Item("SampNo")))
                    param = cmd.Parameters.Add("@JobDate", Trim(.Item("JobDate")))
                    param = cmd.Parameters.Add("@AcceptedOn", Trim(.Item("AcceptedOn")))
                    param = cmd.Parameters.Add("@RevivedBy", Trim(.Item("RevivedBy")))

                    param = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    cmd.ExecuteNonQuery()
                End With

            End If
        Catch sqlExcp
            Return (sqlExcp.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
End Class
