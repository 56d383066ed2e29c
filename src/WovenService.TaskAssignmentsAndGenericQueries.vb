Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "User Rights"

    ''' <summary>
    ''' Replaces one user's rights for one product in a single transaction: it deletes the existing
    ''' set, then inserts one record per row of table 0. It is declared without As, so it returns
    ''' Object: Nothing on success, or the exception message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Save User Rights")> _
  Public Function sSaveUserRights(ByVal xmlDOC As System.Xml.XmlDocument)
        Dim DataSet As New DataSet
        ' This local SqlTran hides the class-level sqlTran inside the method, since VB names are
        ' case-insensitive, so other methods cannot see this transaction.
        Dim SqlTran As SqlTransaction = Nothing
        Try
            MakeConnect()
            ' The transaction starts before the XML is converted, so a conversion failure also
            ' goes through the rollback handler.
            SqlTran = SqlCon.BeginTransaction()
            DataSet = RetDataSet(xmlDOC)
            Dim SqlCom As New SqlCommand
            Dim SqlParam As New SqlParameter

            SqlCom.Connection = SqlCon
            SqlCom.CommandText = "sDeleteUserRights"
            SqlCom.Transaction = SqlTran
            SqlCom.CommandType = CommandType.StoredProcedure

            ' Only the first row's UserId and Product are cleared; rows carrying other values are
            ' inserted without a prior delete.
            With (DataSet.Tables(0).Rows(0))
                SqlCom.Parameters.Add("@UserId", Trim(.Item("UserId")))
                SqlCom.Parameters.Add("@Product", Trim(.Item("Product")))

            End With
            SqlCom.ExecuteNonQuery()

            ' The same table drives both steps, so the first row is both the delete key and the
            ' first insert.
            With (DataSet.Tables(0))

                Dim lCount As Integer
                For lCount = 0 To .Rows.Count - 1
                    SqlCom = New SqlCommand
                    SqlParam = New SqlParameter

                    SqlCom.Connection = SqlCon
                    SqlCom.CommandText = "sSaveUserRights"
                    SqlCom.Transaction = SqlTran
                    SqlCom.CommandType = CommandType.StoredProcedure

                    With (.Rows.Item(lCount))
                        SqlCom.Parameters.Add("@UserId", Trim(.Item("UserId")))
                        SqlCom.Parameters.Add("@MenuName", Trim(.Item("MenuName")))
                        SqlCom.Parameters.Add("@Enable", Trim(.Item("Enable")))
                        SqlCom.Parameters.Add("@Visible", Trim(.Item("Visible")))
                        SqlCom.Parameters.Add("@New", Trim(.Item("New")))
                        SqlCom.Parameters.Add("@Edit", Trim(.Item("Edit")))
                        SqlCom.Parameters.Add("@Del", Trim(.Item("Del")))
                        SqlCom.Parameters.Add("@Search", Trim(.Item("Search")))
                        SqlCom.Parameters.Add("@Cancel", Trim(.Item("Cancel")))
                        SqlCom.Parameters.Add("@SlNo", Trim(.Item("SlNo")))
                        SqlCom.Parameters.Add("@Print", Trim(.Item("Print")))
                        SqlCom.Parameters.Add("@Save", Trim(.Item("Save")))
                        SqlCom.Parameters.Add("@Product", Trim(.Item("Product")))
                        SqlCom.Parameters.Add("@DisplayName", Trim(.Item("DisplayName")))
                        SqlCom.Parameters.Add("@ModifyId", Val(.Item("ModifyId")))
                    End With
                    ' Each insert runs in the same transaction as the delete; if any insert fails,
                    ' the delete is undone and the old rights remain.
                    SqlCom.ExecuteNonQuery()
                Next
            End With

            SqlTran.Commit()
            DisposeConnect()
        Catch e As Exception
            ' SqlTran.Connection becomes Nothing once the transaction has completed. This check
            ' therefore skips the rollback when the failure came after Commit, for example from
            ' DisposeConnect, and also when MakeConnect failed before any transaction existed.
            If SqlTran IsNot Nothing AndAlso SqlTran.Connection IsNot Nothing Then SqlTran.Rollback()
            DisposeConnect()
            Return e.Message
        End Try
    End Function

#End Region

#Region "Add TA Detail"

    <WebMethod()> _
       Public Function SaveTrackAssignment(ByVal Data As String) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "sSaveTrackAssignMent"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlCom.Parameters.Add("@Doc", Data)
            SqlCom.Connection = SqlCon
            SqlCom.ExecuteNonQuery()
        Catch e As Exception
            DisposeConnect()
            Return e.Message
        End Try
        DisposeConnect()
        Return ""
    End Function


    ''' <summary>
    ''' Lists every track assignment with its track name and the name of the track it depends on,
    ''' ordered by slNo, as XML built by GetXMLDoc.
    ''' </summary>
    <WebMethod()> _
Public Function GetTaskAssignMent() As XmlDocument
        Dim Xmldoc As XmlDocument
        Dim DataSet As New DataSet("Default")
        Dim SqlDa As New SqlDataAdapter
        Dim SqlParam As New SqlParameter
        Dim SqlCom As New SqlCommand
        Try
            MakeConnect()
            With SqlCom
                .CommandType = CommandType.Text
                ' *= is the old T-SQL outer-join form, so assignments whose DependID matches no
                ' track still appear; isnull turns their missing name into ''.
                .CommandText = " select A.TrackId ,A.Type,B.TrackName ,A.DependID,isnull(D.TrackName,'') as Depend,A.Days  from  tblTrackAssign A , tblTrackMst B,tblTrackMSt D  where A.TrackID = B.TrackID  And A.DependID*=D.TrackID Order by slNo"
                .Connection = SqlCon
            End With
            SqlDa.SelectCommand = SqlCom
            SqlDa.Fill(DataSet)
            Xmldoc = New XmlDocument
            Xmldoc = GetXMLDoc(DataSet)
        Catch ex As Exception
            ' Failures reach the caller as exceptions rather than as an error table, and the
            ' connection is released in Finally either way.
            Throw (ex)
        Finally
            DisposeConnect()
        End Try
        Return Xmldoc
    End Function


#End Region

#Region "Task Assignment TA new"
    <WebMethod()> _
     Public Function SheduleTA(ByVal Data As String, ByVal TaNO As String, ByVal Mode As String) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Dim pTA As SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "sSaveSheduleTA"
                .CommandType = CommandType.StoredProcedure
            End With
            pTA = New SqlParameter
            pTA.Direction = ParameterDirection.InputOutput
            pTA.ParameterName = "@TANO"
            pTA.SqlDbType = SqlDbType.Int
            ' Val turns an empty or non-numeric TaNO into 0 before it is sent, and because the
            ' parameter is InputOutput the procedure may write a different number back.
            pTA.Value = Val(TaNO)

            SqlCom.Parameters.Add("@Doc", Data)
            ' pTA is the same object the command holds, so after ExecuteNonQuery its Value is
            ' whatever the procedure assigned.
            SqlCom.Parameters.Add(pTA)
            SqlCom.Parameters.Add("@Mode", Mode)
            SqlCom.Connection = SqlCon
            SqlCom.ExecuteNonQuery()
            ' The connection is released before the output is read; Value is already stored on the
            ' parameter object.
            DisposeConnect()
            Return pTA.Value.ToString
        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try
    End Function

#End Region

#Region "EcecuteProcedure"
    ''' <summary>
    ''' Runs a named stored procedure with the caller's SqlParameter objects added as they are, so
    ''' their directions, types and output values are kept. Returns "" on success or the bare
    ''' exception message.
    ''' </summary>
    <WebMethod()> Public Function EcecuteProcedure(ByVal ProcedureName As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With

            If Not Parameters Is Nothing Then
                ' A SqlParameter can belong to only one command's collection, so passing the same
                ' objects to another call afterwards throws ArgumentException.
                For Each SqlParam In Parameters
                    SqlCom.Parameters.Add(SqlParam)
                Next SqlParam
            End If
            SqlCom.Connection = SqlCon
            SqlCom.ExecuteNonQuery()
        Catch ex As Exception
            DisposeConnect()
            Return ex.Message
        End Try
        DisposeConnect()
        Return ""
    End Function
#End Region

#Region "Execute Procedure"
    ''' <summary>
    ''' Works like EcecuteProcedure, but copies only each parameter's name and value through
    ''' AddWithValue. Directions and explicit types are dropped, so no output value returns to the
    ''' caller. Errors are prefixed with "Error: ".
    ''' </summary>
    <WebMethod()> Public Function ExecuteProcedure(ByVal ProcedureName As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With

            If Not Parameters Is Nothing Then
                For Each SqlParam In Parameters
                    SqlCom.Parameters.AddWithValue(SqlParam.ParameterName, SqlParam.Value)
                Next SqlParam
            End If
            SqlCom.ExecuteNonQuery()
            ' Parameters is ByRef, so on success the caller's array variable is set to Nothing; on
            ' failure it is left as it was.
            Parameters = Nothing
        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try
        DisposeConnect()
        Return ""
    End Function
#End Region

#Region " Save Delete History "

    <WebMethod()> Public Function SaveDeleteHistory(ByVal DOc As String, ByVal TranNo As Long) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter

        Try
            MakeConnect()

            With SqlCom
                .Connection = SqlCon
                .CommandText = "MsaveDelhistory"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCom.Parameters.Add("@HeaderDoc", DOc)
            ' SqlParam is left pointing at @TranNO, the last parameter added, which is why the
            ' direction, the type and the final return all read from it.
            SqlParam = SqlCom.Parameters.Add("@TranNO", TranNo)
            SqlParam.Direction = ParameterDirection.InputOutput
            ' The type is set to Int after a Long value was added, so a TranNo outside the Int
            ' range fails when the command runs.
            SqlParam.SqlDbType = SqlDbType.Int
            SqlCom.ExecuteNonQuery()
        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try
        DisposeConnect()
        ' The value is converted to String on return; it is the procedure's output and need not
        ' equal the TranNo that was sent in.
        Return SqlParam.Value
    End Function

#End Region

#Region "Execute Query"

    ''' <summary>
    ''' Runs caller-supplied SQL text with the caller's parameter objects and returns "" or the bare
    ''' exception message. The one-collection rule from EcecuteProcedure applies to these parameters
    ''' too.
    ''' </summary>
    <WebMethod()> Public Function EcecuteQuery(ByVal Query As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = Query
                .CommandType = CommandType.Text
            End With

            If Not Parameters Is Nothing Then
                For Each SqlParam In Parameters
                    SqlCom.Parameters.Add(SqlParam)
                Next SqlParam
            End If
            SqlCom.Connection = SqlCon
            SqlCom.ExecuteNonQuery()
        Catch ex As Exception
            DisposeConnect()
            Return ex.Message
        End Try
        DisposeConnect()
        Return ""
    End Function

#End Region

#Region "Fill Dataset"

    ''' <summary>
    ''' Runs caller-supplied SQL text and returns every result set as XML via GetXMLDoc. Errors do
    ''' not throw; instead an "Error" table holding one Message row is appended, and that data set
    ''' is returned.
    ''' </summary>
    <WebMethod()> Public Function FillDatasetFromQuery(ByVal Query As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As System.Xml.XmlDocument
        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        ' DS and SqlDataAdap are class-level fields, so this method replaces whatever an earlier
        ' call left in them.
        DS = New DataSet
        ' MakeConnect sits outside the Try, so a connect failure reaches the caller as an
        ' exception rather than as an Error table.
        MakeConnect()

        Try
            SqlCom = New SqlCommand()
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = Query
                .CommandType = CommandType.Text
            End With
            If Not Parameters Is Nothing Then
                For Each SqlParam In Parameters
                    SqlCom.Parameters.Add(SqlParam)
                Next SqlParam
            End If
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as Fill returns, because building the XML needs
            ' only the in-memory data set.
            DisposeConnect()
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)

            Return Xmldoc
        Catch exp As Exception
            DisposeConnect()
            Dim dtt As DataTable
            Dim drr As DataRow
            dtt = New DataTable("Error")
            ' If building the error document itself fails, the inner handler swallows the
            ' exception and the function ends without a Return, giving Nothing.
            Try
                dtt.Columns.Add("Message", Type.GetType("System.String"))
                drr = dtt.NewRow()
                drr("Message") = exp.Message
                dtt.Rows.Add(drr)
                ' The Error table is added to the same DS, so any tables Fill had loaded before it
                ' failed are returned alongside it.
                DS.Tables.Add(dtt)
                Dim Xmldoc As New XmlDocument
                Xmldoc = GetXMLDoc(DS)
                Return Xmldoc
            Catch exp1 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as FillDatasetFromProcedure, but returns the DataSet itself rather
    ''' than XML. It always returns a local data set, so the class-level DS is left untouched.
    ''' Parameters are copied by name and value only.
    ''' </summary>
    <WebMethod()> Public Function ReturnDatasetFromProcedure(ByVal ProcedureName As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As System.Data.DataSet
        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim SqlAdap As SqlDataAdapter
        Dim TmpDataSet As New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand()
            SqlParam = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With

            If Not Parameters Is Nothing Then
                For Each SqlParam In Parameters
                    SqlCom.Parameters.AddWithValue(SqlParam.ParameterName, SqlParam.Value)
                Next SqlParam
            End If

            SqlAdap = New SqlDataAdapter(SqlCom)
            SqlAdap.Fill(TmpDataSet)

            DisposeConnect()

            ReturnDatasetFromProcedure = New DataSet
            ReturnDatasetFromProcedure = TmpDataSet
            ' The ByRef array is cleared only on success.
            Parameters = Nothing

        Catch exp As Exception
            DisposeConnect()
            Dim dtt As DataTable
            Dim drr As DataRow
            dtt = New DataTable("Error")
            Try
                dtt.Columns.Add("Message", Type.GetType("System.String"))
                drr = dtt.NewRow()
                drr("Message") = exp.Message
                dtt.Rows.Add(drr)
                ' An "Error" table with the message is appended to whatever was already filled, so
                ' callers detect failure by looking for a table named Error.
                TmpDataSet.Tables.Add(dtt)
                ReturnDatasetFromProcedure = TmpDataSet
            Catch exp1 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs a stored procedure by name, copying only the names and values of the caller's
    ''' parameters, and returns its result sets as XML. A failure produces an XML document
    ''' containing an "Error" table with the message instead of an exception.
    ''' </summary>
    <WebMethod()> Public Function FillDatasetFromProcedure(ByVal ProcedureName As String, ByRef Parameters() As System.Data.SqlClient.SqlParameter) As System.Xml.XmlDocument
        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim SqlAdap As SqlDataAdapter
        Dim TmpDataSet As New DataSet

        MakeConnect()

        Try
            SqlCom = New SqlCommand()
            SqlParam = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With

            If Not Parameters Is Nothing Then
                For Each SqlParam In Parameters
                    SqlCom.Parameters.AddWithValue(SqlParam.ParameterName, SqlParam.Value)
                Next SqlParam
            End If

            SqlAdap = New SqlDataAdapter(SqlCom)
            SqlAdap.Fill(TmpDataSet)

            DisposeConnect()
            Dim Xmldoc As New XmlDocument

            Xmldoc = GetXMLDoc(TmpDataSet)
            ' Parameters is passed ByRef, so on success the caller's array variable is set to
            ' Nothing.
            Parameters = Nothing
            Return Xmldoc

        Catch exp As Exception
            DisposeConnect()
            Dim dtt As DataTable
            Dim drr As DataRow
            dtt = New DataTable("Error")
            Try
                dtt.Columns.Add("Message", Type.GetType("System.String"))
                drr = dtt.NewRow()
                drr("Message") = exp.Message
                dtt.Rows.Add(drr)
                ' Tables filled before the failure stay in the data set next to the Error table.
                TmpDataSet.Tables.Add(dtt)
                Dim Xmldoc As New XmlDocument
                Xmldoc = GetXMLDoc(TmpDataSet)
                Return Xmldoc
            Catch exp1 As Exception
            End Try
        End Try
    End Function

#End Region

End Class
