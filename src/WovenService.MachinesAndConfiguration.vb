Imports System.Configuration
Imports System.Web.Services
Imports Callavel.Quasanix.Dotnet.Common.WebControls.CommonWebServiceFunctions
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Management

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Saving  Falt Description Master
    ' Return Value     : String 
    ' Function Name    : FlatDescMasterSave
    ' Created On       : 07/04/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Falt Description Master Save")> _
  Public Function FlatDescMasterSave(ByVal XmlDoc As XmlDocument) As String
        ' Saves one description row from the first table of the XML through vFaltDescMaster inside
        ' a transaction. Success returns Nothing; an SqlException is rolled back and its message
        ' returned.
        Dim Cmd As New SqlCommand
        Dim Ds As DataSet
        Dim Param As SqlParameter
        Ds = New DataSet
        ' The data set built here replaces the empty one from the line above. Only
        ' Tables(0).Rows(0) is read, so the table's name in the XML does not matter here, unlike
        ' in LOTSave.
        Ds = RetDataSet(XmlDoc)

        Try
            ' MakeConnect is inside Try in these saves, so DisposeConnect in Finally runs even
            ' when connecting fails.
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            With Cmd
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "vFaltDescMaster"
                .Transaction = sqlTran

            End With
            ' Only the first row is used. Descid and partid pass through Val, so blank values are
            ' sent as 0, and Description is trimmed before sending.
            With Ds.Tables(0).Rows(0)
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Cmd.Parameters.Add("@Descid", Val(.Item("Descid")))
                Param = Cmd.Parameters.Add("@partid", Val(.Item("partid")))
                Param = Cmd.Parameters.Add("@Description", Trim(.Item("Description")))
                Cmd.ExecuteNonQuery()
            End With
            ' Nothing is assigned to the function name on this path, so a successful save returns
            ' Nothing.
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            FlatDescMasterSave = Sqlex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function


    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Saving Part Master
    ' Return Value     : String 
    ' Function Name    : PartMasterSave
    ' Created On       : 09/04/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Part Master Save")> _
 Public Function PartMasterSave(ByVal XmlDoc As XmlDocument) As String
        ' This is the same single-row transactional save as FlatDescMasterSave, sent here to
        ' vPartMaster.
        Dim Cmd As New SqlCommand
        Dim Ds As DataSet
        Dim Param As SqlParameter
        Ds = New DataSet
        Ds = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            With Cmd
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "vPartMaster"
                .Transaction = sqlTran

            End With
            With Ds.Tables(0).Rows(0)
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Cmd.Parameters.Add("@partid", Val(.Item("partid")))
                Param = Cmd.Parameters.Add("@PartName", Trim(.Item("Partname")))
                ' Cost goes through Trim rather than Val, so it reaches the procedure as a text
                ' parameter, not a number.
                Param = Cmd.Parameters.Add("@Cost", Trim(.Item("Cost")))
                Param = Cmd.Parameters.Add("@Description", Trim(.Item("Description")))
                Cmd.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            PartMasterSave = Sqlex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Saving  Machine Service
    ' Return Value     : String 
    ' Function Name    : MachineServiceSave
    ' Created On       : 12/04/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Machine Service Save")> _
    Public Function MachineServiceSave(ByVal xmlDoc As XmlDocument) As String
        ' Saves a machine-service header and its detail rows in one transaction. Tables(0) row 0
        ' is the header and Tables(1) holds the details. The header procedure hands the service id
        ' back through @ServiceId, and every detail row is written with that id. A Delete runs
        ' only the header procedure.
        Dim Cmd As New SqlCommand
        Dim Param, AIparam As SqlParameter
        Dim ds As DataSet
        Dim i As Integer
        Dim ServiceId As Long
        ds = New DataSet
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            Cmd = New SqlCommand
            With Cmd  'Header 
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HMachServiceHdrSave"
                .Transaction = sqlTran
            End With
            With ds.Tables(0).Rows(0)
                ' @ServiceId carries the id in and out. Unlike the challan saves, the value read
                ' back is used for every OpType, not only for New.
                AIparam = Cmd.Parameters.Add("@ServiceId", Val(.Item("ServiceId")))
                AIparam.Direction = ParameterDirection.InputOutput
                AIparam.SqlDbType = SqlDbType.Int
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Cmd.Parameters.Add("@ServiceDate", Trim(.Item("ServiceDate")))
                Param = Cmd.Parameters.Add("@RequestId", Val(.Item("RequestId")))
                Param = Cmd.Parameters.Add("@RespPerId", Val(.Item("RespPerId")))
                Param = Cmd.Parameters.Add("@ServPerId", Val(.Item("ServPerId")))
                Param = Cmd.Parameters.Add("@TotalCost", Val(.Item("TotalCost")))
                Cmd.ExecuteNonQuery()
                ' The procedure must leave a number in @ServiceId for this assignment to succeed.
                ' For example, a new service sent with id 0 that the procedure sets to 12 gives
                ' all detail rows 12.
                ServiceId = AIparam.Value
            End With
            If ds.Tables(0).Rows(0)("OpType") <> "Delete" Then
                Cmd = New SqlCommand   ' Details
                With Cmd
                    .Connection = sqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "HMachServiceDtlSave"
                    .Transaction = sqlTran
                End With
                ' Tables(1) must exist whenever OpType is not Delete. With zero detail rows the
                ' loop does nothing, and the header alone is committed.
                With ds.Tables(1)
                    For i = 0 To .Rows.Count - 1
                        Param = New SqlParameter
                        Param = Cmd.Parameters.Add("@ServiceId", Val(ServiceId))
                        Param = Cmd.Parameters.Add("@UnitId", Val(.Rows(i)("UnitId")))
                        Param = Cmd.Parameters.Add("@LineId", Val(.Rows(i)("LineId")))
                        Param = Cmd.Parameters.Add("@MachineId", Val(.Rows(i)("MachineId")))
                        Param = Cmd.Parameters.Add("@RefNo", Trim(.Rows(i)("RefNo")))
                        Param = Cmd.Parameters.Add("@PartId", Val(.Rows(i)("PartId")))
                        Param = Cmd.Parameters.Add("@DescId", Val(.Rows(i)("DescId")))
                        Param = Cmd.Parameters.Add("@Nos", Val(.Rows(i)("Nos")))
                        Param = Cmd.Parameters.Add("@Cost", Val(.Rows(i)("Cost")))
                        Param = Cmd.Parameters.Add("@ServiceType", Trim(.Rows(i)("ServiceType")))
                        Param = Cmd.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                        Cmd.ExecuteNonQuery()
                        ' The same command is reused for every row, so its parameters are cleared
                        ' after each call. Without this, the second row would add a second set of
                        ' parameters with the same names.
                        Cmd.Parameters.Clear()
                    Next
                End With
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            ' Rollback undoes the header and any detail rows already written before the failing
            ' call.
            sqlTran.Rollback()
            MachineServiceSave = ex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function


    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Bind Machine Serice Request details
    ' Return Value     : XmlDocument 
    ' Function Name    : ServiceDtlRet
    ' Created On       : 13/04/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Machine Service Details to Get")> _
   Public Function ServiceDtlRet(ByVal ServiceId As Long) As XmlDocument
        ' Reads one machine service by id through HMachServiceRet and returns its result sets as
        ' XML.
        Dim Cmd As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            Cmd = New SqlCommand
            Param = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "HMachServiceRet"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = Cmd.Parameters.Add("@ServiceId", Val(ServiceId))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)
            Dim XMLDoc As New XmlDocument()
            XMLDoc = GetXMLDoc(DS)
            Return XMLDoc
        Catch exp As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
       ' Functionality    :  Saving  Servicec  Request Hdr and DTL 
       ' Return Value     : String 
       ' Function Name    : ServiceReqSave
       ' Created On       : 16/06/2010
       '--------------------------------------------------------------------------------------------------

    <WebMethod(Description:="Service Request Save")> _
    Public Function ServiceReqSave(ByVal xmlDoc As XmlDocument) As String
        ' This uses the same header-and-detail pattern as MachineServiceSave, for a service
        ' request. The header procedure returns the request id through @RequestId, and detail rows
        ' from Tables(1) are written with it unless OpType is Delete.
        Dim Cmd As New SqlCommand
        Dim Param, AIparam As SqlParameter
        Dim ds As DataSet
        Dim i As Integer
        Dim RequestId As Long

        ds = New DataSet
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            Cmd = New SqlCommand
            With Cmd  'Header 
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HServiceReqHdrSave"
                .Transaction = sqlTran
            End With
            With ds.Tables(0).Rows(0)
                AIparam = Cmd.Parameters.Add("@RequestId", Val(.Item("RequestId")))
                AIparam.Direction = ParameterDirection.InputOutput
                AIparam.SqlDbType = SqlDbType.Int
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Cmd.Parameters.Add("@RequestDate", Trim(.Item("RequestDate")))
                Param = Cmd.Parameters.Add("@RespPerId", Val(.Item("RespPerId")))
                ' ApprovedDate and Approved are sent as trimmed text, and each detail row below
                ' also carries its own Approved value.
                Param = Cmd.Parameters.Add("@ApprovedDate", Trim(.Item("ApprovedDate")))
                Param = Cmd.Parameters.Add("@Approved", Trim(.Item("Approved")))
                Param = Cmd.Parameters.Add("@ApprovedBy", Val(.Item("ApprovedBy")))
                Param = Cmd.Parameters.Add("@TotalCost", Val(.Item("TotalCost")))
                Cmd.ExecuteNonQuery()
                RequestId = AIparam.Value
            End With
            If ds.Tables(0).Rows(0)("OpType") <> "Delete" Then
                Cmd = New SqlCommand   'Details
                With Cmd
                    .Connection = sqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "HServiceReqDtlSave"
                    .Transaction = sqlTran
                End With
                With ds.Tables(1)
                    For i = 0 To .Rows.Count - 1
                        Param = New SqlParameter
                        Param = Cmd.Parameters.Add("@RequestId", Val(RequestId))
                        Param = Cmd.Parameters.Add("@UnitId", Val(.Rows(i)("UnitId")))
                        Param = Cmd.Parameters.Add("@LineId", Val(.Rows(i)("LineId")))
                        Param = Cmd.Parameters.Add("@MachineId", Val(.Rows(i)("MachineId")))
                        Param = Cmd.Parameters.Add("@RefNo", Trim(.Rows(i)("RefNo")))
                        Param = Cmd.Parameters.Add("@PartId", Val(.Rows(i)("PartId")))
                        Param = Cmd.Parameters.Add("@DescId", Val(.Rows(i)("DescId")))
                        Param = Cmd.Parameters.Add("@Nos", Val(.Rows(i)("Nos")))
                        Param = Cmd.Parameters.Add("@Cost", Val(.Rows(i)("Cost")))
                        Param = Cmd.Parameters.Add("@Approved", Trim(.Rows(i)("Approved")))
                        Param = Cmd.Parameters.Add("@ServiceType", Trim(.Rows(i)("ServiceType")))
                        Param = Cmd.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                        Cmd.ExecuteNonQuery()
                        ' Parameters are cleared after each row for the same reason as in
                        ' MachineServiceSave, since one command serves all detail rows.
                        Cmd.Parameters.Clear()
                    Next
                End With
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            ServiceReqSave = ex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function

    <WebMethod(Description:="Machine Master Save")> _
   Public Function MachineMasterSave(ByVal XmlDoc As XmlDocument) As String
        ' Saves a single machine master row through HMachineMaster, committed or rolled back as a
        ' whole, returning Nothing on success and the SQL message on failure.
        Dim Cmd As New SqlCommand
        Dim Ds As DataSet
        Dim Param As SqlParameter
        Ds = New DataSet
        Ds = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            With Cmd
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HMachineMaster"
                .Transaction = sqlTran

            End With
            With Ds.Tables(0).Rows(0)
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Param = Cmd.Parameters.Add("@MachTypeId", Val(.Item("MachTypeId")))
                Param = Cmd.Parameters.Add("@MachineName", Trim(.Item("MachineName")))
                Param = Cmd.Parameters.Add("@MachineId", Val(.Item("MachineId")))
                Param = Cmd.Parameters.Add("@Brand", Trim(.Item("Brand")))
                Param = Cmd.Parameters.Add("@Model", Trim(.Item("Model")))
                Param = Cmd.Parameters.Add("@Way", Trim(.Item("Way")))
                ' Both dates go through Trim, so the procedure receives them as text parameters,
                ' not as date values.
                Param = Cmd.Parameters.Add("@PurchaseDt", Trim(.Item("PurchaseDt")))
                Param = Cmd.Parameters.Add("@ExpDt", Trim(.Item("ExpDt")))
                Param = Cmd.Parameters.Add("@Store", Trim(.Item("Store")))
                Cmd.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            MachineMasterSave = Sqlex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Saving  Thread 
    ' Return Value     : String 
    ' Function Name    : ThreadSave
    ' Created On       : 08/06/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Thread Save")> _
    Public Function ThreadSave(ByVal XmlDoc As XmlDocument) As String
        ' This is the same single-row save, sent here to HThreadSave with the thread name, its id
        ' and OpType.
        Dim Cmd As New SqlCommand
        Dim Ds As DataSet
        Dim Param As SqlParameter
        Ds = New DataSet
        Ds = RetDataSet(XmlDoc)

        Try
            MakeConnect()
            sqlTran = sqlCon.BeginTransaction
            With Cmd
                .Connection = sqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HThreadSave"
                .Transaction = sqlTran

            End With
            With Ds.Tables(0).Rows(0)
                Param = Cmd.Parameters.Add("@Thread", Trim(.Item("Thread")))
                Param = Cmd.Parameters.Add("@ThreadId", Val(.Item("ThreadId")))
                Param = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                Cmd.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            ThreadSave = Sqlex.Message
        Finally
            DisposeConnect()
            Cmd = Nothing
        End Try
    End Function

    <WebMethod(Description:="GetConfiguration")> _
    Public Function GetConfiguration() As String
        ' If the ConnectionString key is absent, concatenating Nothing acts as an empty string, so
        ' only the line feed and " From : WovenService" come back.
        GetConfiguration = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString") & vbLf & " From : WovenService"
    End Function

    ''' <summary>
    ''' Rewrites the ConnectionString entry in the application's Web.config and saves the file. It
    ''' returns an empty string on success, or the exception message on any failure, including a
    ''' missing configuration or appSettings element. Saving Web.config makes ASP.NET restart the
    ''' application, as any change to that file does.
    ''' </summary>
    <WebMethod(Description:="SetConfiguration")> _
    Public Function SetConfiguration(ByVal ConnectionString As String) As String

        Try

            Dim intFlag As Integer
            Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim webservicename As String = assem.Location()
            Dim tmp As String = webservicename
            tmp = Path.GetDirectoryName(webservicename)
            ' Server.MapPath turns the virtual path "~/Web.config" into the physical path of the
            ' application root's Web.config.
            Dim file As New FileInfo(Server.MapPath("~/Web.config"))

            Dim doc As New XmlDocument()
            doc.Load(file.FullName)

            'find the key/value pairs and then assign the new values
            'here I iterate through all the key/value pairs
            For Each node As XmlNode In doc("configuration")("appSettings")
                'based on the data provided I try to find the key/value pairs to modify
                'the name of the element is add so I check for that
                If node.Name = "add" Then
                    ' Assigning the Boolean comparison to an Integer gives -1 for True and 0 for
                    ' False, and If treats any nonzero value as true, so the key
                    ' "ConnectionString" gives -1 and its value is replaced. An add element
                    ' without a key attribute makes GetNamedItem return Nothing, and the resulting
                    ' exception returns a message before anything is saved.
                    intFlag = node.Attributes.GetNamedItem("key").Value = "ConnectionString"

                    If intFlag Then
                        ' Every add entry whose key matches is updated, so duplicate
                        ' ConnectionString keys all receive the new value.
                        node.Attributes.GetNamedItem("value").Value = ConnectionString
                    End If
                End If
            Next

            ' The document is edited in memory and written only here, after the loop, so an
            ' exception part-way through leaves Web.config unchanged on disk.
            doc.Save(file.FullName)
        Catch exp As Exception
            ' Exit Function skips the assignment below, so the caller receives the message instead
            ' of the empty success string.
            SetConfiguration = exp.Message
            Exit Function
        End Try
        SetConfiguration = ""

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Bind Unit Head Details
    ' Return Value     : XmlDocument 
    ' Function Name    : UnitwiseStatusRet
    ' Created On       : 23/07/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Unit Details to Get")> _
   Public Function UnitwiseStatusRet(ByVal lnglineid As Long) As XmlDocument
        ' Reads machine details for one line id through vGetUnitMachDtl and returns them as XML.
        Dim Cmd As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            Cmd = New SqlCommand
            Param = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "vGetUnitMachDtl "
                .CommandType = CommandType.StoredProcedure
            End With
            Param = Cmd.Parameters.Add("@lineid", Val(lnglineid))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)
            Dim XMLDoc As New XmlDocument()
            XMLDoc = GetXMLDoc(DS)
            Return XMLDoc
        Catch exp As Exception

        Finally
            DisposeConnect()
        End Try
    End Function


    '--------------------------------------------------------------------------------------------------
    ' Functionality    : Bind Machine Details
    ' Return Value     : XmlDocument 
    ' Function Name    : MachineDtlRet
    ' Created On       : 23/07/2010
    '--------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Machine Details to Get")> _
     Public Function MachineDtlRet(ByVal lngUnitid As Long) As XmlDocument
        ' Reads machine details for one unit through vGetMachineDtl, in the same flow as
        ' UnitwiseStatusRet but with @Unitid in place of @lineid.
        Dim Cmd As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            Cmd = New SqlCommand
            Param = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "vGetMachineDtl"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = Cmd.Parameters.Add("@Unitid", Val(lngUnitid))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            SqlDataAdap.Fill(DS)
            Dim XMLDoc As New XmlDocument()
            XMLDoc = GetXMLDoc(DS)
            Return XMLDoc
        Catch exp As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

End Class
