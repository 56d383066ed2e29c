Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Configuration
Imports System.Text
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Plan "

    ''' <summary>
    ''' Replaces the process assignments of one order inside a single transaction. An "Edit" request
    ''' first clears the order's existing assignments, then each row of tblProcessAssign is saved,
    ''' and finally the order is flagged "Y". The XML must convert to a DataSet with a Head table
    ''' whose first row carries Optype and OrderId. A SqlException rolls back and returns its
    ''' message; after a commit no value is set, so the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Saving of Assigned Process")> _
    Public Function ProcessAssignSave(ByVal XmlDoc As XmlDocument) As String

        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Cmd = New SqlCommand
        Dim Param As New SqlParameter

        Dim strMsg As String
        Dim intCounter As Integer
        Dim Tbl As DataTable
        Dim Tr As SqlTransaction = Nothing

        Try
            ' MakeConnect must run first, because the transaction is begun on SqlCon and every
            ' command below is bound to that same connection and transaction.
            MakeConnect()
            Tr = SqlCon.BeginTransaction()

            ' Only the first Head row is read, so an empty Head table makes the row lookup throw
            ' before any command runs.
            Ds = cnvtToDs(XmlDoc)

            With Ds
                ' Any other Optype, for example "Add", skips the delete, so the saved rows are
                ' added to whatever assignments the order already has.
                If .Tables("Head").Rows(0).Item("Optype") = "Edit" Then

                    Tbl = Ds.Tables("Head")
                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        .Connection = SqlCon
                        .Transaction = Tr
                        .CommandText = "rProcessAssignDelete"
                    End With

                    ' Here OrderID is passed as it is stored in the DataSet, whereas the saves
                    ' below pass it through Val.
                    Param = Cmd.Parameters.Add("@Orderid", Tbl.Rows(0).Item("OrderID"))
                    Cmd.ExecuteNonQuery()

                    Tbl = Nothing
                End If

                Tbl = Ds.Tables("tblProcessAssign")

                ' A fresh command for each row keeps each row's three parameters from piling onto
                ' one Parameters collection. With zero rows the loop is skipped and only the flag
                ' update runs.
                For intCounter = 0 To Tbl.Rows.Count - 1
                    Cmd = New SqlCommand
                    Param = New SqlParameter
                    With Cmd
                        .CommandType = CommandType.StoredProcedure
                        .Connection = SqlCon
                        .Transaction = Tr
                        .CommandText = "rProcessAssignSave"
                    End With
                    ' Val reads leading digits and ignores what follows, so "125A" becomes 125 and
                    ' a non-numeric id becomes 0.
                    Param = Cmd.Parameters.Add("@OrderId", Val(Ds.Tables("Head").Rows(0).Item("OrderId")))
                    Param = Cmd.Parameters.Add("@ProcessId", Val(Tbl.Rows(intCounter).Item("ProcessID")))
                    ' Trim strips surrounding spaces from Type, so " P " is stored as "P".
                    Param = Cmd.Parameters.Add("@Type", Trim(Tbl.Rows(intCounter).Item("Type")))
                    Cmd.ExecuteNonQuery()
                Next intCounter
                Tbl = Nothing

                Cmd = New SqlCommand
                Param = New SqlParameter
                With Cmd
                    .CommandType = CommandType.StoredProcedure
                    .Connection = SqlCon
                    .Transaction = Tr
                    .CommandText = "rProcessAssignUpdate"
                End With
                Param = Cmd.Parameters.Add("@OrderId", Val(Ds.Tables("Head").Rows(0).Item("OrderId")))
                ' "Y" marks the order as having assignments; ProcessAssignDelete writes "N" for
                ' the opposite case.
                Param = Cmd.Parameters.Add("@Type", "Y")
                Cmd.ExecuteNonQuery()
            End With
            ' Commit happens only after the delete, every row save and the flag update have
            ' succeeded, so a SqlException in any of them leaves the order as it was.
            Tr.Commit()

        Catch Exp As SqlException
            If Not Tr Is Nothing Then Tr.Rollback()
            strMsg = Exp.Message
            Return strMsg
        Finally
            Cmd = Nothing
            Param = Nothing
            ' Runs on both the error-message path and the normal path, after the rollback in the
            ' catch.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Reads the processes for one garment type through rPurProcessLoad and returns every result
    ''' set that Fill created, as XML built by GetXMLDoc.
    ''' </summary>
    <WebMethod(Description:="Load Process aginst the Garment Type")> _
    Public Function rPurProcessLoad(ByVal GarmentType As Char) As XmlDocument

        Dim Da As SqlDataAdapter
        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Cmd = New SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()

            With Cmd
                .Connection = SqlCon
                .CommandText = "rPurProcessLoad"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Trim turns the Char into a String, so a space character becomes an empty string.
            Param = Cmd.Parameters.Add("@GarmentType", Trim(GarmentType))

            Da = New SqlDataAdapter(Cmd)
            Da.Fill(Ds)

            ' The new XmlDocument is immediately replaced by the result of GetXMLDoc.
            rPurProcessLoad = New XmlDocument
            rPurProcessLoad = GetXMLDoc(Ds)

        Catch Exp As Exception
            ' Rethrowing keeps the original exception for the caller, while the Finally block
            ' still releases the connection.
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves process assignment rows one statement at a time, with no transaction. Each row
    ''' supplies its own OrderID and OpType, so rows for several orders and operations can arrive in
    ''' one call. Any exception stops the loop and returns its message, and rows already executed
    ''' stay written; a full run returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function tProcessAssignSave(ByVal XmlDoc As XmlDocument) As String

        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Dim Param As SqlParameter

        Dim strMsg As String
        Dim intCounter As Integer
        Dim Tbl As DataTable

        Try
            MakeConnect()

            Ds = cnvtToDs(XmlDoc)

            Tbl = Ds.Tables("tblProcessAssign")

            For intCounter = 0 To Tbl.Rows.Count - 1

                Cmd = New SqlCommand
                Param = New SqlParameter
                With Cmd
                    .CommandType = CommandType.StoredProcedure
                    .Connection = SqlCon
                    .CommandText = "tProcessAssignSave"
                End With
                ' Values go to the procedure as stored in the DataSet, without the Val and Trim
                ' conversion that ProcessAssignSave applies.
                Param = Cmd.Parameters.Add("@Orderid", Tbl.Rows(intCounter).Item("OrderID"))
                Param = Cmd.Parameters.Add("@ProcessId", Tbl.Rows(intCounter).Item("ProcessID"))
                Param = Cmd.Parameters.Add("@Type", Tbl.Rows(intCounter).Item("Type"))
                Param = Cmd.Parameters.Add("@OpType", Tbl.Rows(intCounter).Item("OpType"))
                Cmd.ExecuteNonQuery()
            Next intCounter
            Tbl = Nothing

        Catch Exp As Exception
            strMsg = Exp.Message
            Return strMsg
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Returns the assignments of one order from rProcessAssignRet as XML. The parameter is a Long
    ''' here, while tProcessAssignRet takes an Integer.
    ''' </summary>
    <WebMethod(Description:="Description of Process Assigned")> _
    Public Function ProcessAssignRet(ByVal lngOrderId As Long) As XmlDocument

        Dim Da As SqlDataAdapter
        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Cmd = New SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()

            With Cmd
                .Connection = SqlCon
                .CommandText = "rProcessAssignRet"
                .CommandType = CommandType.StoredProcedure
            End With

            Param = Cmd.Parameters.Add("@OrderId", lngOrderId)

            Da = New SqlDataAdapter(Cmd)
            Da.Fill(Ds)

            ProcessAssignRet = New XmlDocument
            ' GetXMLDoc receives every table the procedure returned, in the order Fill created
            ' them.
            ProcessAssignRet = GetXMLDoc(Ds)

        Catch Exp As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Follows the same flow as ProcessAssignRet but calls tProcessAssignRet, which pairs it with
    ''' the rows written through tProcessAssignSave.
    ''' </summary>
    <WebMethod()> _
    Public Function tProcessAssignRet(ByVal OrderId As Integer) As XmlDocument

        Dim Da As SqlDataAdapter
        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Cmd = New SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()

            With Cmd
                .Connection = SqlCon
                .CommandText = "tProcessAssignRet"
                .CommandType = CommandType.StoredProcedure
            End With

            Param = Cmd.Parameters.Add("@OrderId", OrderId)

            Da = New SqlDataAdapter(Cmd)
            Da.Fill(Ds)

            tProcessAssignRet = New XmlDocument
            tProcessAssignRet = GetXMLDoc(Ds)

        Catch Exp As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Removes all assignments of an order and flags it "N", the reverse of ProcessAssignSave. The
    ''' two procedures run without a transaction, so if the update fails the delete has already
    ''' taken effect. A SqlException returns its message; success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Deletion of Assigned Process")> _
    Public Function ProcessAssignDelete(ByVal lngOrderId As String) As String

        Dim Cmd As SqlCommand
        Dim Ds As New DataSet
        Cmd = New SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()

            With Cmd
                .CommandType = CommandType.StoredProcedure
                .Connection = SqlCon
                .CommandText = "rProcessAssignDelete"
            End With

            ' The order id arrives as text and Val converts it, so "42" becomes 42 and text
            ' without leading digits becomes 0.
            Param = Cmd.Parameters.Add("@Orderid", Val(lngOrderId))
            Cmd.ExecuteNonQuery()

            Cmd = New SqlCommand
            Param = New SqlParameter
            With Cmd
                .CommandType = CommandType.StoredProcedure
                .Connection = SqlCon
                .CommandText = "rProcessAssignUpdate"
            End With
            Param = Cmd.Parameters.Add("@OrderId", Val(lngOrderId))
            Param = Cmd.Parameters.Add("@Type", "N")
            Cmd.ExecuteNonQuery()

        Catch Exp As SqlException
            Dim strMsg As String
            strMsg = Exp.Message
            Return strMsg
        Finally
            Cmd = Nothing
            Param = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region

#Region " Critical Path Public "
#Region " Critical Path Save - Public "

    ''' <summary>
    ''' Rewrites an existing critical path on one transaction. It updates the header row keyed by
    ''' CriticalPathNo, deletes its tblCPdtl and tblCPuserdtl rows, then has InsertDetails write the
    ''' details again. Only the first row of the Header table is used. Returns True after commit,
    ''' and False after any exception, which rolls back.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateCriticalPath(ByVal CriticalPathS As DataSet) As Boolean
        Dim Sql As StringBuilder
        Dim Tr As SqlTransaction
        ' Unlike the process methods, this opens its own connection from the ConnectionString app
        ' setting rather than using SqlCon.
        Dim Cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        Dim Cmd As SqlCommand

        Cn.Open()
        Cmd = New SqlCommand()
        Sql = New StringBuilder

        'For Header table
        Sql.Append(" update tblcphdr set TADt = @TADt,CompanyId = @CompanyId,BuyerId = @BuyerId,")
        Sql.Append(" OrderNo = @OrderNo,Style = @Style,Type = @Type,Ipono = @Ipono,SampleId = @SampleId, ")
        Sql.Append(" PlanDtBasedOn = @PlanDtBasedOn,PlanDtType = @PlanDtType,PlanBaseDate = @PlanBaseDate,EntryUserId = @EntryUserId, ")
        Sql.Append(" EntryDt = @EntryDt,LstModifyId = @LstModifyId,LstUpdDt = @LstUpdDt,Closed = @Closed,Template_Type = @Template_Type ")
        Sql.Append(" where TANo = @TANo ")

        Tr = Cn.BeginTransaction
        Try
            Cmd.Connection = Cn
            Cmd.Transaction = Tr
            Cmd.CommandText = Sql.ToString
            Cmd.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0)("CriticalPathNo"))
            Cmd.Parameters.AddWithValue("@TADt", CriticalPathS.Tables("Header").Rows(0)("CriticalPathDate"))
            Cmd.Parameters.AddWithValue("@CompanyId", CriticalPathS.Tables("Header").Rows(0)("CompanyID"))
            Cmd.Parameters.AddWithValue("@BuyerId", CriticalPathS.Tables("Header").Rows(0)("BuyerID"))
            Cmd.Parameters.AddWithValue("@OrderNo", CriticalPathS.Tables("Header").Rows(0)("OrderNo"))
            Cmd.Parameters.AddWithValue("@Style", CriticalPathS.Tables("Header").Rows(0)("Style"))

            ' The Boolean flag becomes a one-letter type: True gives "B" and False gives "S".
            If CriticalPathS.Tables("Header").Rows(0)("OrderTypeIsBulk") Then
                Cmd.Parameters.AddWithValue("@Type", "B")
            Else
                Cmd.Parameters.AddWithValue("@Type", "S")
            End If

            Cmd.Parameters.AddWithValue("@Ipono", CriticalPathS.Tables("Header").Rows(0)("IpoNo"))
            Cmd.Parameters.AddWithValue("@SampleId", CriticalPathS.Tables("Header").Rows(0)("sampleID"))

            ' PlanDateBasedOn picks both the code and the base date. 0 gives "O" with OrderDate, 1
            ' gives "S" with ShipDate, and any other value, such as 2, gives "C" with
            ' PlanBasedOnDate.
            If CriticalPathS.Tables("Header").Rows(0)("PlanDateBasedOn") = 0 Then
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "O")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("OrderDate"))
            ElseIf CriticalPathS.Tables("Header").Rows(0)("PlanDateBasedOn") = 1 Then
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "S")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("ShipDate"))
            Else
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "C")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("PlanBasedOnDate"))
            End If

            ' True stores "F" and False stores "B" in PlanDtType.
            If CriticalPathS.Tables("Header").Rows(0)("PlanDateIsForward") Then
                Cmd.Parameters.AddWithValue("@PlanDtType", "F")
            Else
                Cmd.Parameters.AddWithValue("@PlanDtType", "B")
            End If

            Cmd.Parameters.AddWithValue("@EntryUserId", CriticalPathS.Tables("Header").Rows(0)("CreatorID"))
            Cmd.Parameters.AddWithValue("@EntryDt", CriticalPathS.Tables("Header").Rows(0)("CreationDate"))
            Cmd.Parameters.AddWithValue("@LstModifyId", CriticalPathS.Tables("Header").Rows(0)("LastUpdaterID"))
            Cmd.Parameters.AddWithValue("@LstUpdDt", CriticalPathS.Tables("Header").Rows(0)("LastUpdationDate"))
            Cmd.Parameters.AddWithValue("@Closed", CriticalPathS.Tables("Header").Rows(0)("Closed"))
            Cmd.Parameters.AddWithValue("@Template_Type", CriticalPathS.Tables("Header").Rows(0)("Template"))
            ' ExecuteScalar is called for the statement's side effect; no value is read back.
            Cmd.ExecuteScalar()

            ' Clearing the builder lets the same StringBuilder hold each later statement.
            Sql.Remove(0, Sql.Length)
            ' The details are deleted before InsertDetails runs, so the saved details replace the
            ' old ones wholesale rather than being merged with them.
            Sql.Append(" delete from tblCPdtl where TAno = @TANo ")
            Cmd = New SqlCommand()
            Cmd.Connection = Cn
            Cmd.Transaction = Tr
            Cmd.CommandText = Sql.ToString
            Cmd.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0)("CriticalPathNo"))
            Cmd.ExecuteScalar()

            Sql.Remove(0, Sql.Length)
            Sql.Append(" delete from tblCPuserdtl where TAno = @TANo ")
            Cmd = New SqlCommand()
            Cmd.Connection = Cn
            Cmd.Transaction = Tr
            Cmd.CommandText = Sql.ToString
            Cmd.Parameters.AddWithValue("@TANo", CriticalPathS.Tables("Header").Rows(0)("CriticalPathNo"))
            Cmd.ExecuteScalar()

            ' InsertDetails gets the open connection, the transaction and the last command. Commit
            ' follows only if it returns without throwing.
            InsertDetails(CriticalPathS, Cn, Tr, Cmd)
            Tr.Commit()

            Return True
        Catch ex As Exception
            ' Rollback discards the header update and both deletes, so the stored critical path is
            ' unchanged whenever False is returned.
            Tr.Rollback()
            Return False
        Finally
            Cn.Close()
        End Try
    End Function
#End Region

#Region " Critical Path Save - Public "

    ''' <summary>
    ''' Creates a critical path on one transaction. It inserts the header, stores the new identity
    ''' back into the Header row as CriticalPathNo, writes the details through InsertDetails, then
    ''' marks the source order or sample with TAStatus 'Y'. Returns the new number, or 0 after any
    ''' exception, which rolls back.
    ''' </summary>
    <WebMethod()> _
    Public Function InsertCriticalPath(ByVal CriticalPathS As DataSet) As Integer
        Dim Sql As StringBuilder
        Dim Tr As SqlTransaction
        Dim Cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        Dim Cmd As SqlCommand

        Cn.Open()
        Cmd = New SqlCommand()
        Sql = New StringBuilder

        'For Header table
        Sql.Append("insert into tblCPhdr(TADt,CompanyId,BuyerId,OrderNo,Style,Type,")
        Sql.Append("Ipono,SampleId,PlanDtBasedOn,PlanDtType,PlanBaseDate,EntryUserId,EntryDt,LstModifyId,")
        Sql.Append("LstUpdDt,Closed,Template_Type)")
        Sql.Append("values(@TADt,@CompanyId,@BuyerId,@OrderNo,@Style,@Type,")
        Sql.Append("@Ipono,@SampleId,@PlanDtBasedOn,@PlanDtType,@PlanBaseDate,@EntryUserId,@EntryDt,@LstModifyId,")
        Sql.Append("@LstUpdDt,@Closed,@Template_Type) ")
        ' The batch ends with select @@Identity, so the same ExecuteScalar that inserts the row
        ' also returns the identity value generated in this session.
        Sql.Append(" select @@Identity ")

        Tr = Cn.BeginTransaction
        Try
            Cmd.Connection = Cn
            Cmd.Transaction = Tr
            Cmd.CommandText = Sql.ToString
            Cmd.Parameters.AddWithValue("@TADt", CriticalPathS.Tables("Header").Rows(0)("CriticalPathDate"))
            Cmd.Parameters.AddWithValue("@CompanyId", CriticalPathS.Tables("Header").Rows(0)("CompanyID"))
            Cmd.Parameters.AddWithValue("@BuyerId", CriticalPathS.Tables("Header").Rows(0)("BuyerID"))
            Cmd.Parameters.AddWithValue("@OrderNo", CriticalPathS.Tables("Header").Rows(0)("OrderNo"))
            Cmd.Parameters.AddWithValue("@Style", CriticalPathS.Tables("Header").Rows(0)("Style"))

            If CriticalPathS.Tables("Header").Rows(0)("OrderTypeIsBulk") Then
                Cmd.Parameters.AddWithValue("@Type", "B")
            Else
                Cmd.Parameters.AddWithValue("@Type", "S")
            End If

            Cmd.Parameters.AddWithValue("@Ipono", CriticalPathS.Tables("Header").Rows(0)("IpoNo"))
            Cmd.Parameters.AddWithValue("@SampleId", CriticalPathS.Tables("Header").Rows(0)("sampleID"))

            If CriticalPathS.Tables("Header").Rows(0)("PlanDateBasedOn") = 0 Then
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "O")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("OrderDate"))
            ElseIf CriticalPathS.Tables("Header").Rows(0)("PlanDateBasedOn") = 1 Then
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "S")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("ShipDate"))
            Else
                Cmd.Parameters.AddWithValue("@PlanDtBasedOn", "C")
                Cmd.Parameters.AddWithValue("@PlanBaseDate", CriticalPathS.Tables("Header").Rows(0)("PlanBasedOnDate"))
            End If

            If CriticalPathS.Tables("Header").Rows(0)("PlanDateIsForward") Then
                Cmd.Parameters.AddWithValue("@PlanDtType", "F")
            Else
                Cmd.Parameters.AddWithValue("@PlanDtType", "B")
            End If

            Cmd.Parameters.AddWithValue("@EntryUserId", CriticalPathS.Tables("Header").Rows(0)("CreatorID"))
            Cmd.Parameters.AddWithValue("@EntryDt", CriticalPathS.Tables("Header").Rows(0)("CreationDate"))
            Cmd.Parameters.AddWithValue("@LstModifyId", CriticalPathS.Tables("Header").Rows(0)("LastUpdaterID"))
            Cmd.Parameters.AddWithValue("@LstUpdDt", CriticalPathS.Tables("Header").Rows(0)("LastUpdationDate"))
            Cmd.Parameters.AddWithValue("@Closed", CriticalPathS.Tables("Header").Rows(0)("Closed"))
            Cmd.Parameters.AddWithValue("@Template_Type", CriticalPathS.Tables("Header").Rows(0)("Template"))
            ' The number is written into the DataSet before InsertDetails is called, so the detail
            ' step receives the new header's CriticalPathNo.
            CriticalPathS.Tables("Header").Rows(0)("CriticalPathNo") = Cmd.ExecuteScalar()

            InsertDetails(CriticalPathS, Cn, Tr, Cmd)

            Sql.Remove(0, Sql.Length)
            ' Bulk orders are flagged in tblorderhdr by IpoNo and sample orders in tblsamplehdr by
            ' SampNo, matching the "B" or "S" type written to the header.
            If CriticalPathS.Tables("Header").Rows(0)("OrderTypeIsBulk") Then
                Sql.Append("update tblorderhdr set TAStatus = 'Y' where IpoNo = @IpoNo")
            Else
                Sql.Append("update tblsamplehdr set TAStatus = 'Y' where SampNo = @SampleID")
            End If

            Cmd = New SqlCommand()
            Cmd.Connection = Cn
            Cmd.Transaction = Tr
            Cmd.CommandText = Sql.ToString
            If CriticalPathS.Tables("Header").Rows(0)("OrderTypeIsBulk") Then
                Cmd.Parameters.AddWithValue("@IpoNo", CriticalPathS.Tables("Header").Rows(0)("IpoNo"))
            Else
                Cmd.Parameters.AddWithValue("@SampleID", CriticalPathS.Tables("Header").Rows(0)("SampleId"))
            End If
            Cmd.ExecuteScalar()

            Tr.Commit()

            ' @@Identity comes back as a Decimal, which is converted to the Integer return type;
            ' for example, 1057 returns 1057.
            Return CriticalPathS.Tables("Header").Rows(0)("CriticalPathNo")
        Catch ex As Exception
            Tr.Rollback()
            Return 0
        Finally
            Cn.Close()
        End Try
    End Function
#End Region

#End Region
End Class
