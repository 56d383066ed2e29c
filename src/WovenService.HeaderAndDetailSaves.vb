#Region "Imports"
Imports System
Imports System.Data
Imports System.Xml
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.sql
Imports System.Data.Sqlclient
Imports System.Math
#End Region

Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region " Class Member Declarations "
#End Region

#Region "Shipment New TRetrir info"
    ''' <summary>
    ''' Runs the stored procedure PostShipmentRetrive for one invoice and returns every result set
    ''' it produces as a table of a DataSet. The connection opens before the Try, so a failure in
    ''' MakeConnect reaches the caller without DisposeConnect being run.
    ''' </summary>
    <WebMethod(Description:=" Post Shipment Details To Get")> _
    Public Function PostShipmentRetrive(ByVal lnginvoiceId As Long) As DataSet
        Dim cmd As New SqlCommand
        Dim Param As New SqlParameter
        ' DS is not declared in this method, so it is held outside the call. It is replaced with a
        ' new DataSet here so that tables from an earlier call are not returned again.
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "PostShipmentRetrive"
                .CommandType = CommandType.StoredProcedure
            End With

            'SQL
            Param = cmd.Parameters.Add("@InvoiceId", Val(lnginvoiceId))
            ' The @InvoiceId value added above comes from Val, which yields a Double, so ADO.NET
            ' infers a float parameter and SQL Server converts it to the procedure's declared
            ' type.
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' There is no Finally block, so the connection is released here on success and again
            ' in the Catch on failure.
            DisposeConnect()
            Return DS
        Catch et As Exception
            Dim sqlQuery As String = cmd.CommandText
            Dim qry As Long
            qry = 1
            DisposeConnect()
            ' Throw without an argument passes the original exception on with its stack trace
            ' unchanged.
            Throw
        End Try
    End Function

#End Region

#Region "LCMASTER Retrive info"

    ''' <summary>
    ''' This is the same shape as the shipment read, for one record through LCMASTEREDIT. The
    ''' Integer id also goes through Val and is sent as a Double.
    ''' </summary>
    <WebMethod(Description:=" LCRetrive Details To Get")> _
    Public Function LCMasterRetrive(ByVal lngLcMasterId As Integer) As DataSet
        Dim cmd As New SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "LCMASTEREDIT"
                .CommandType = CommandType.StoredProcedure
            End With

            'SQL
            Param = cmd.Parameters.Add("@LCMASTERID", Val(lngLcMasterId))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch et As Exception
            Dim sqlQuery As String = cmd.CommandText
            Dim qry As Long
            qry = 1
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region

#Region "USP_RetrieveProcessName"
    ''' <summary>
    ''' Returns the result of USP_RetrieveProcessName for one cost number. Unlike the reads above,
    ''' it uses only local objects and opens the connection inside the Try, so Finally releases it
    ''' even when MakeConnect or Fill fails.
    ''' </summary>
    <WebMethod()> _
    Public Function RetrieveProcessName(ByVal CostNo As Integer) As DataSet

        ' The DataSet name becomes the root element when the DataSet is serialized in the web
        ' service reply.
        Dim dsBuyerMaster As New DataSet("BuyerMaster")
        Dim sdaBuyerMaster As New SqlDataAdapter
        Dim scmBuyerMaster As New SqlCommand
        Dim spaBuyerMaster As New SqlParameter

        Try
            MakeConnect()

            With scmBuyerMaster
                .Connection = SqlCon
                .CommandText = "USP_RetrieveProcessName"
                .CommandType = CommandType.StoredProcedure
            End With

            ' CostNo is added as an Integer without Val, so this parameter is inferred as int.
            spaBuyerMaster = scmBuyerMaster.Parameters.Add("@CostNo", CostNo)
            sdaBuyerMaster.SelectCommand = scmBuyerMaster

            sdaBuyerMaster.Fill(dsBuyerMaster)
            Return dsBuyerMaster

        Catch ex As Exception
            Throw ex
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "HeaderAndDetail_Save"
    ''' <summary>
    ''' Saves a header table and its detail tables in one transaction, calling one procedure per
    ''' table in the DataSet's table order. A table named T calls USP_T. The result is the new
    ''' header id as text on success, or the SQL Server message on a SqlException, so callers tell
    ''' the two apart by content.
    ''' </summary>
    <WebMethod(Description:="HeaderAndDetail_Save Save")> _
    Public Function BasicTrimTemplate_HeaderAndDetail_Save(ByVal GetDS As DataSet, ByVal MaxIDColName As String, ByVal OpType As String) As String
        Dim scmCommand As New SqlCommand
        Dim sprmParam As New SqlParameter
        Dim dmax As Long
        dmax = 0
        Try
            MakeConnect()
            ' sqlTran is held outside the method and is shared by all the save methods here.
            sqlTran = SqlCon.BeginTransaction()
            For Cnt As Integer = 0 To GetDS.Tables.Count - 1
                ' Tables from index 1 onward get the id returned for table 0 written into
                ' MaxIDColName on every row before their procedure runs. For example, if table 0's
                ' procedure returns 57, every detail row is set to 57. Each detail table must
                ' therefore have that column.
                If Cnt > 0 Then
                    For i As Integer = 0 To GetDS.Tables(Cnt).Rows.Count - 1
                        GetDS.Tables(Cnt).Rows(i).Item(MaxIDColName) = dmax
                    Next
                End If
                scmCommand = New SqlCommand
                sprmParam = New SqlParameter
                With scmCommand
                    .Connection = SqlCon
                    .CommandText = "USP_" & GetDS.Tables(Cnt).TableName
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                ' GetXml serializes the whole DataSet, not only the current table, so each
                ' procedure receives all tables. Tables later than the current one still hold the
                ' ids they were posted with.
                sprmParam = scmCommand.Parameters.AddWithValue("@GetDoc", GetDS.GetXml)
                sprmParam = scmCommand.Parameters.AddWithValue("@OpType", OpType)
                ' Every table needs a Rows(0). An empty table raises IndexOutOfRangeException,
                ' which is not a SqlException, so Rollback is not called here and the exception
                ' reaches the caller after Finally runs.
                sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", Val(GetDS.Tables(Cnt).Rows(0).Item(MaxIDColName)))

                ' sprmParam now refers to @AutoGenrateId, the last parameter added. Making it
                ' InputOutput Int lets the procedure hand back the generated id.
                sprmParam.Direction = ParameterDirection.InputOutput
                sprmParam.SqlDbType = SqlDbType.Int
                scmCommand.ExecuteNonQuery()
                If Cnt = 0 Then
                    ' Only the header's output is kept, and values written back by detail
                    ' procedures do not change dmax. A NULL output cannot convert to Long and
                    ' raises InvalidCastException.
                    dmax = sprmParam.Value
                End If

            Next
            sqlTran.Commit()

        Catch SqlEx As SqlException
            ' Rollback undoes every procedure already run in this call, so a failure in any detail
            ' procedure also undoes the header save.
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            sprmParam = Nothing
            sqlTran = Nothing
            sprmParam = Nothing
            DisposeConnect()
        End Try
        DisposeConnect()
        Return dmax.ToString
    End Function
#End Region

#Region "Size Details"
    ''' <summary>
    ''' Runs bSpecOrderColorSizeRetSum for one order and returns its result sets as XML built by
    ''' GetXMLDoc. The string arguments are trimmed and passed as parameter values.
    ''' </summary>
    <WebMethod(Description:="Color & Size Details to Get")> _
    Public Function ColorSizeRetSum(ByVal lngIpono As Long, ByVal SizeIds As String, ByVal StrCond As String, ByVal StrOptype As String) As XmlDocument
        Dim cmd As New SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "bSpecOrderColorSizeRetSum"
                .CommandType = CommandType.StoredProcedure
            End With
            'SQL
            Param = cmd.Parameters.Add("@Ipono", Val(lngIpono))
            Param = cmd.Parameters.Add("@SizeIds", Trim(SizeIds))
            Param = cmd.Parameters.Add("@StrCond", Trim(StrCond))
            Param = cmd.Parameters.Add("@OpType", Trim(StrOptype))

            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML is built, because the filled DataSet no
            ' longer needs it.
            DisposeConnect()
            Dim xmlD1 As New XmlDocument
            xmlD1 = GetXMLDoc(DS)
            Return xmlD1
        Catch et As Exception
            Dim sqlQuery As String = cmd.CommandText
            Dim qry As Long
            qry = 1
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

#Region "Trims_HeaderAndDetail_Save"
    ''' <summary>
    ''' Saves a trim purchase together with its terms template, document attachments and delivery
    ''' addresses in one transaction. It then marks the purchase's trims through
    ''' Common_Columns_Update. For "New" only the marking after the save runs. Any other OpType
    ''' first clears the mark (type 0) on the posted Trim_Po_Id, and "Delete" skips the marking
    ''' afterwards. The result is the purchase id as text, or the SQL Server message.
    ''' </summary>
    <WebMethod(Description:=" TRIMS HeaderAndDetail_Save Save")> _
    Public Function Trims_HeaderAndDetail_Save(ByVal GetDS As DataSet, ByVal OpType As String) As String
        Dim scmCommand As New SqlCommand
        Dim sprmParam As New SqlParameter
        Dim dPoId As Long, nDocAttachId As Integer, dTermstemplateNid As Long, dRewiseId As Long
        dPoId = 0
        dRewiseId = 0
        dTermstemplateNid = 0
        nDocAttachId = 0
        Try

            If OpType <> "New" Then
                ' This runs in its own transaction inside Common_Columns_Update and is committed
                ' before the main transaction begins. A later Rollback therefore does not undo it,
                ' which is why the Catch marks the trims again.
                Common_Columns_Update("USP_Update_Ordered_TrimSpec", "@Trim_Po_Id", "@IntOptype", Val(GetDS.Tables("tblTrimPurchaseHdr").Rows(0).Item("Trim_Po_Id")), 0)
            End If

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            For nCnt As Integer = 0 To GetDS.Tables.Count - 1
                ' Three ids are carried forward, each read from the output of tbltermstemplate,
                ' tbldocattach or tbltrimpurchasehdr and written into later tables. The table
                ' order must put each source table before the tables that use its id, or those
                ' rows get 0. Table 0 is never stamped.
                If nCnt > 0 Then
                    For i As Integer = 0 To GetDS.Tables(nCnt).Rows.Count - 1
                        ' Names are compared in lower case, so the posted table names match
                        ' regardless of case.
                        Select Case GetDS.Tables(nCnt).TableName.ToLower
                            Case "tbltermstemplatedtl"
                                GetDS.Tables(nCnt).Rows(i).Item("Terms_Template_Id") = dTermstemplateNid
                            Case "tbldocattachdtl"
                                GetDS.Tables(nCnt).Rows(i).Item("DocAttachId") = nDocAttachId
                            Case "tbldeliveryaddress", "tbltrimpurchasedtl"
                                GetDS.Tables(nCnt).Rows(i).Item("Trim_Po_Id") = dPoId
                            Case "tbltrimpurchasehdr"
                                GetDS.Tables(nCnt).Rows(i).Item("Terms_Template_Id") = dTermstemplateNid
                                GetDS.Tables(nCnt).Rows(i).Item("DocAttachId") = nDocAttachId
                        End Select
                    Next
                End If
                scmCommand = New SqlCommand
                sprmParam = New SqlParameter
                With scmCommand
                    .Connection = SqlCon
                    .CommandText = "USP_" & GetDS.Tables(nCnt).TableName
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                sprmParam = scmCommand.Parameters.AddWithValue("@GetDoc", GetDS.GetXml)
                sprmParam = scmCommand.Parameters.AddWithValue("@OpType", OpType)
                ' Every table must fall into one of these groups, because the lines after the
                ' Select set direction and type on whatever sprmParam last refers to.
                Select Case LCase(GetDS.Tables(nCnt).TableName)
                    Case "tbltermstemplate", "tbltermstemplatedtl"
                        sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", Val(GetDS.Tables(nCnt).Rows(0).Item("Terms_Template_Id")))
                    Case "tbldocattach", "tbldocattachdtl"
                        sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", Val(GetDS.Tables(nCnt).Rows(0).Item("DocAttachId")))
                    Case "tbldeliveryaddress", "tbltrimpurchasehdr", "tbltrimpurchasedtl"
                        sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", Val(GetDS.Tables(nCnt).Rows(0).Item("Trim_Po_Id")))
                End Select

                sprmParam.Direction = ParameterDirection.InputOutput
                sprmParam.SqlDbType = SqlDbType.Int
                scmCommand.ExecuteNonQuery()
                Select Case LCase(GetDS.Tables(nCnt).TableName)
                    Case "tbltrimpurchasehdr"
                        dPoId = sprmParam.Value
                        ' dRewiseId is both the returned value and the id marked after the save.
                        ' It stays 0 when no tbltrimpurchasehdr table is posted.
                        dRewiseId = dPoId
                    Case "tbltermstemplate"
                        dTermstemplateNid = sprmParam.Value
                    Case "tbldocattach"
                        nDocAttachId = sprmParam.Value
                End Select
            Next
            sqlTran.Commit()

        Catch SqlEx As SqlException
            sqlTran.Rollback()
            If OpType <> "New" Then
                ' The purchase stays as it was, so its trims are marked as ordered again.
                DisposeConnect()
                ' The connection was released just before this call because Common_Columns_Update
                ' calls MakeConnect and replaces the shared sqlTran with its own transaction.
                Common_Columns_Update("USP_Update_Ordered_TrimSpec", "@Trim_Po_Id", "@IntOptype", Val(GetDS.Tables("tblTrimPurchaseHdr").Rows(0).Item("Trim_Po_Id")), 1)
            End If
            Return SqlEx.Message
        Finally
            sprmParam = Nothing
            sqlTran = Nothing
            sprmParam = Nothing
            DisposeConnect()
        End Try
        DisposeConnect()
        ' For example, OpType "Edit" on purchase 12 clears the mark on 12 before the save and sets
        ' it on the returned id afterwards. "Delete" clears the mark and leaves it cleared.
        If OpType <> "Delete" Then
            Common_Columns_Update("USP_Update_Ordered_TrimSpec", "@Trim_Po_Id", "@IntOptype", dRewiseId, 1)
        End If
        Return dRewiseId.ToString
    End Function
#End Region

#Region "Common Update Columns"

    ''' <summary>
    ''' Runs any named stored procedure with two named parameters, an id and a type, inside its own
    ''' transaction. A SqlException returns its message. On success no Return is reached, so the
    ''' caller receives Nothing. Trims_HeaderAndDetail_Save calls it on USP_Update_Ordered_TrimSpec
    ''' with types 0 and 1.
    ''' </summary>
    <WebMethod(Description:="Common Update Columns")> _
    Public Function Common_Columns_Update(ByVal ProcedureName As String, ByVal Parameter_Name1 As String, ByVal Parameter_Name2 As String, ByVal Update_ID As Long, ByVal Update_Type As Short) As String
        Dim scmCommand As New SqlCommand
        Dim sprmParam As New SqlParameter
        Dim dpoid As Long
        dpoid = 0
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            scmCommand = New SqlCommand
            sprmParam = New SqlParameter
            With scmCommand
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The parameter names come from the caller and must include the @ prefix the procedure
            ' declares, as in "@Trim_Po_Id".
            sprmParam = scmCommand.Parameters.AddWithValue(Parameter_Name1, Update_ID)
            sprmParam = scmCommand.Parameters.AddWithValue(Parameter_Name2, Update_Type)
            scmCommand.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            sprmParam = Nothing
            sqlTran = Nothing
            sprmParam = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "INVOICE_MST_SAVE"

    ''' <summary>
    ''' This follows the same header-then-details save as BasicTrimTemplate_HeaderAndDetail_Save.
    ''' The difference is that every detail procedure receives OpType "New", whatever the caller
    ''' sent.
    ''' </summary>
    <WebMethod(Description:="HeaderAndDetail_Save Save")> _
    Public Function HeaderAndDetail_Save(ByVal GetDS As DataSet, ByVal MaxIDColName As String, ByVal OpType As String) As String
        Dim scmCommand As New SqlCommand
        Dim sprmParam As New SqlParameter
        Dim dmax As Long
        dmax = 0
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            For Cnt As Integer = 0 To GetDS.Tables.Count - 1
                If Cnt > 0 Then
                    For i As Integer = 0 To GetDS.Tables(Cnt).Rows.Count - 1
                        GetDS.Tables(Cnt).Rows(i).Item(MaxIDColName) = dmax
                    Next
                    ' For example, an "Edit" call sends "Edit" to table 0's procedure and "New" to
                    ' every later table's procedure.
                    OpType = "New"
                End If
                scmCommand = New SqlCommand
                sprmParam = New SqlParameter
                With scmCommand
                    .Connection = SqlCon
                    .CommandText = "USP_" & GetDS.Tables(Cnt).TableName
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                sprmParam = scmCommand.Parameters.AddWithValue("@GetDoc", GetDS.GetXml)
                sprmParam = scmCommand.Parameters.AddWithValue("@OpType", OpType)
                sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", Val(GetDS.Tables(Cnt).Rows(0).Item(MaxIDColName)))

                sprmParam.Direction = ParameterDirection.InputOutput
                sprmParam.SqlDbType = SqlDbType.Int
                scmCommand.ExecuteNonQuery()
                If Cnt = 0 Then
                    dmax = sprmParam.Value
                End If

            Next
            sqlTran.Commit()

        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            sprmParam = Nothing
            sqlTran = Nothing
            sprmParam = Nothing
            DisposeConnect()
        End Try
        DisposeConnect()
        ' dmax is a Long converted implicitly to the String return type, which gives the same
        ' digits: 57 becomes "57".
        Return dmax
    End Function

#End Region

#Region "Master Save"

    ''' <summary>
    ''' Runs one caller-named procedure with the posted DataSet as XML inside a transaction. Success
    ''' returns an empty string rather than the generated id, and a SqlException returns its
    ''' message.
    ''' </summary>
    <WebMethod(Description:="Master Save")> _
    Public Function MasterSave(ByVal ProcName As String, ByVal GetDocXMll As DataSet, ByVal AutoGenrateId As Long, ByVal OpType As String) As String
        Dim scmCommand As New SqlCommand
        Dim sprmParam As New SqlParameter
        Dim dAutoGen As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            With scmCommand
                .Connection = SqlCon
                .CommandText = ProcName
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            sprmParam = scmCommand.Parameters.AddWithValue("@GetDoc", GetDocXMll.GetXml)
            sprmParam = scmCommand.Parameters.AddWithValue("@OpType", OpType)
            sprmParam = scmCommand.Parameters.AddWithValue("@AutoGenrateId", AutoGenrateId)

            sprmParam.Direction = ParameterDirection.InputOutput
            ' The Long value was added before SqlDbType became Int, so AutoGenrateId must fit in a
            ' 32-bit integer when the command runs.
            sprmParam.SqlDbType = SqlDbType.Int
            scmCommand.ExecuteNonQuery()
            sqlTran.Commit()
            dAutoGen = sprmParam.Value
            Return ""
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            sprmParam = Nothing
            sqlTran = Nothing
            sprmParam = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Connection_Informations"
    '
    'This webmethod get connection information.
    '
    <WebMethod(Description:=" Connection Informations")> _
Public Function Connection_Informations() As String()
        Try
            MakeConnect()
            ' Splitting on ";" gives one "key=value" entry per element. For example, "Data
            ' Source=a;Initial Catalog=b;" yields three elements, the last of them empty.
            Return SqlCon.ConnectionString.Split(";")
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
End Class
