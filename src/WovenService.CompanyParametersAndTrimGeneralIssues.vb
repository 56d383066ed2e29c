' Exposes web methods that save and read company parameters, read and save trim general issues,
' and return fabric receipt print data, all through stored procedures on the shared connection
' that MakeConnect opens and DisposeConnect closes. Incoming XML becomes a DataSet through
' RetDataSet, and the columns of its header row are bound as procedure parameters. Outgoing
' DataSets become XML again through GetXMLDoc. The trim issue save runs its header, detail and
' follow-up calls in one transaction held in the class-level sqlTran field, and TrimGenIssUpd
' joins that transaction, so the helper only works while a save has it open. The print methods
' keep their DataSet and adapter in the fields DS and SqlDataAdap rather than in locals.
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data
Imports System.Web
Imports System.Management
Imports System.Math
Imports System.Configuration.ConfigurationSettings

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Parameters"

    ''' <summary>
    ''' Binds the columns of the first row of the first table to sSaveParameters and ignores any
    ''' other rows. Returns Nothing on success and the exception message when any step in the Try
    ''' fails, so callers must treat a non-empty reply as an error.
    ''' </summary>
    <WebMethod(Description:="Save Company Parameters")> _
    Public Function SaveParameters(ByVal xmlDOC As XmlDocument) As String
        Dim DSet As New DataSet
        Dim Msg As String
        Dim SqlCom As New SqlCommand
        Dim Sqlparam As New SqlParameter
        Try
            MakeConnect()
            SqlCom.Connection = SqlCon
            SqlCom.CommandText = "sSaveParameters"
            SqlCom.CommandType = CommandType.StoredProcedure

            ' A missing table, row or column throws here, before ExecuteNonQuery runs, so nothing
            ' is written and the reply is that exception's message.
            DSet = RetDataSet(xmlDOC)
            With DSet.Tables(0).Rows(0)
                SqlCom.Parameters.Add("@CompanyId", Trim(.Item("CompanyId")))
                ' Add(String, Object) infers the SQL type from the value, so Val columns go as
                ' Float and Trim columns go as strings. Val reads only a leading number, so
                ' "12abc" becomes 12 and "abc" or a blank becomes 0.
                SqlCom.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                SqlCom.Parameters.Add("@FabPoDays", Trim(.Item("FabPoDays")))
                SqlCom.Parameters.Add("@FabFstDays", Trim(.Item("FabFstDays")))
                SqlCom.Parameters.Add("@FabSndDays", Trim(.Item("FabSndDays")))
                SqlCom.Parameters.Add("@TrimPoDays", Trim(.Item("TrimPoDays")))
                SqlCom.Parameters.Add("@TrimFstDays", Trim(.Item("TrimFstDays")))
                SqlCom.Parameters.Add("@TrimSndDays", Trim(.Item("TrimSndDays")))
                SqlCom.Parameters.Add("@FabCode", Trim(.Item("FabCode")))
                SqlCom.Parameters.Add("@TrimCode", Trim(.Item("TrimCode")))
                SqlCom.Parameters.Add("@PackCode", Trim(.Item("PackCode")))
                SqlCom.Parameters.Add("@OtherCode", Trim(.Item("OtherCode")))
                SqlCom.Parameters.Add("@FabApp", Trim(.Item("FabApp")))
                SqlCom.Parameters.Add("@TrimApp", Trim(.Item("TrimApp")))
                SqlCom.Parameters.Add("@FabPoAllow", Trim(.Item("FabPoAllow")))
                SqlCom.Parameters.Add("@TrimPoAllow", Trim(.Item("TrimPoAllow")))
                SqlCom.Parameters.Add("@FabRecAllow", Trim(.Item("FabRecAllow")))
                ' FRecDays, TRecDays and Pcs_UomId below go through Val like Finyear, so a blank
                ' in any of them is sent as 0, not as text.
                SqlCom.Parameters.Add("@FRecDays", Val(.Item("FRecDays")))
                SqlCom.Parameters.Add("@TRecDays", Val(.Item("TRecDays")))
                SqlCom.Parameters.Add("@TrimRecAllow", Trim(.Item("TrimRecAllow")))
                SqlCom.Parameters.Add("@FabIssAllow", Trim(.Item("FabIssAllow")))
                SqlCom.Parameters.Add("@TrimIssAllow", Trim(.Item("TrimIssAllow")))
                SqlCom.Parameters.Add("@OtherIssAllow", Trim(.Item("OtherIssAllow")))
                SqlCom.Parameters.Add("@InvCode", Trim(.Item("InvCode")))
                SqlCom.Parameters.Add("@ProCode", Trim(.Item("ProCode")))
                SqlCom.Parameters.Add("@SampCode", Trim(.Item("SampCode")))
                SqlCom.Parameters.Add("@ProEfficiency", Trim(.Item("ProEfficiency")))
                SqlCom.Parameters.Add("@FabLockDays", Trim(.Item("FabLockDays")))
                SqlCom.Parameters.Add("@FabPOLockDays", Trim(.Item("FabPOLockDays")))
                SqlCom.Parameters.Add("@TrimLockDays", Trim(.Item("TrimLockDays")))
                SqlCom.Parameters.Add("@TrimPOLockDays", Trim(.Item("TrimPOLockDays")))
                SqlCom.Parameters.Add("@FabBuyCode", Trim(.Item("FabBuyCode")))
                SqlCom.Parameters.Add("@TrimBuycode", Trim(.Item("TrimBuycode")))
                SqlCom.Parameters.Add("@FabPoCode", Trim(.Item("FabPoCode")))
                SqlCom.Parameters.Add("@TrimPocode", Trim(.Item("TrimPocode")))
                SqlCom.Parameters.Add("@FabPoNoPrefix", Trim(.Item("FabPoNoPrefix")))
                SqlCom.Parameters.Add("@TrimPoNoPrefix", Trim(.Item("TrimPoNoPrefix")))
                SqlCom.Parameters.Add("@FAutoT", Trim(.Item("FAutoT")))
                SqlCom.Parameters.Add("@TAutoT", Trim(.Item("TAutoT")))
                SqlCom.Parameters.Add("@FSecStock", Trim(.Item("FSecStock")))
                SqlCom.Parameters.Add("@TSecStock", Trim(.Item("TSecStock")))
                SqlCom.Parameters.Add("@ProcApp", Trim(.Item("ProcApp")))
                SqlCom.Parameters.Add("@PreCostApp", Trim(.Item("PreCostApp")))
                SqlCom.Parameters.Add("@CostUnApproval", Trim(.Item("CostUnApproval")))
                SqlCom.Parameters.Add("@BudgetApp", Trim(.Item("BudgetApp")))
                SqlCom.Parameters.Add("@InvAuto", Trim(.Item("InvAuto")))
                SqlCom.Parameters.Add("@ProdSeq", Trim(.Item("ProdSeq")))
                SqlCom.Parameters.Add("@Pcs_UomId", Val(.Item("Pcs_UomId")))
                SqlCom.Parameters.Add("@FabCostingApprovalRequired", Trim(.Item("FabCostingApprovalRequired")))
            End With
            SqlCom.ExecuteNonQuery()
        Catch Excep As Exception
            Msg = Excep.Message
        Finally
            ' Runs after both success and failure, so the connection is already closed when Msg is
            ' returned.
            DisposeConnect()
        End Try
        Return Msg
    End Function
    ''' <summary>
    ''' Fills a DataSet from sReturnParameters for one company and returns it as XML. Only a
    ''' SqlException is caught; its message goes to debug output and the function returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Return Company parameters")> _
    Public Function RetParameters(ByVal CompanyID As Long) As XmlDocument
        Dim DSet As New DataSet("Parameters")
        Dim sqlAdapt As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim Sqlparam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "sReturnParameters"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so the parameter is inferred as Float, not BigInt.
            Sqlparam = SqlCom.Parameters.Add("@CompanyID", Val(CompanyID))
            sqlAdapt.SelectCommand = SqlCom
            sqlAdapt.Fill(DSet)
            RetParameters = New XmlDocument
            RetParameters = GetXMLDoc(DSet)
        Catch SqlException As SqlException
            Debug.Write(SqlException.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Trim Issue"
    ''' <summary>
    ''' Follows the same pattern as RetParameters for one issue number from sReturnTrimGeneralIssue:
    ''' a SqlException is written to debug output and the result is Nothing.
    ''' </summary>
    <WebMethod(Description:="Retrieve Trim General Issues")> _
    Public Function RetTrimGeneralIssue(ByVal IssueNo As Long) As XmlDocument
        Dim DSet As New DataSet("Details")
        Dim sqlAdapt As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "sReturnTrimGeneralIssue"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCom.Parameters.Add("@Issueno", Val(IssueNo))
            sqlAdapt.SelectCommand = SqlCom
            sqlAdapt.Fill(DSet)
            RetTrimGeneralIssue = New XmlDocument
            RetTrimGeneralIssue = GetXMLDoc(DSet)
        Catch SqlException As SqlException
            Debug.Write(SqlException.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Writes one trim general issue, header and then details, and returns the issue number as
    ''' text, or "Error" after a SqlException rollback. With no tables in the DataSet nothing is
    ''' written, the empty transaction commits, and "0" comes back because lngIssueNo keeps its
    ''' default.
    ''' </summary>
    <WebMethod(Description:="Save Trim General Issues")> _
    Public Function SaveTrimGeneralIssues(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCom As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DSet As New DataSet
        Dim Msg, OpType As String
        Dim lngIssueNo As Long
        ' RetDataSet, MakeConnect and BeginTransaction run before the Try, so their exceptions
        ' reach the caller directly rather than producing the "Error" reply.
        DSet = RetDataSet(XmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If DSet.Tables.Count <> 0 Then
                SqlCom = New SqlCommand
                SqlParam = New SqlParameter
                With SqlCom
                    .Connection = SqlCon
                    .Transaction = sqlTran
                    .CommandText = "sInsertTrimGeneralIssuehdr"
                    .CommandType = CommandType.StoredProcedure
                End With
                ' The header always comes from row 0 of the table named tblTrimIssueHdr. It reads
                ' both an IssuesNo column and an IssueNo column, and only IssueNo goes back and
                ' forth through the output parameter.
                With DSet.Tables("tblTrimIssueHdr").Rows(0)
                    SqlCom.Parameters.Add("@IssuesNo", Val(.Item("IssuesNo")))
                    SqlCom.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    SqlCom.Parameters.Add("@UnitId", Trim(.Item("UnitId")))
                    SqlCom.Parameters.Add("@CompanyId", Trim(.Item("CompanyId")))
                    SqlCom.Parameters.Add("@Pupose", Trim(.Item("Pupose")))
                    SqlCom.Parameters.Add("@IssueDt", Trim(.Item("IssueDt")))
                    SqlCom.Parameters.Add("@RefNo", Val(.Item("RefNo")))
                    SqlCom.Parameters.Add("@RefType", Trim(.Item("RefType")))
                    SqlCom.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    SqlCom.Parameters.Add("@ctype", Trim(.Item("ctype")))
                    OpType = .Item("OpType")
                    SqlParam = SqlCom.Parameters.Add("@OpType", OpType)
                    ' The existing number goes in, and the procedure may write a value back, which
                    ' is read only for a new issue.
                    With SqlCom.Parameters.Add("@IssueNo", Val(.Item("IssueNo")))
                        .Direction = ParameterDirection.InputOutput
                        .SqlDbType = SqlDbType.Int
                    End With
                    SqlCom.ExecuteNonQuery()
                    ' The test trims OpType, but @OpType above was sent untrimmed, so "New " is
                    ' treated as new here while the procedure receives the trailing space.
                    If Trim(.Item("OpType")) = "New" Then
                        lngIssueNo = SqlCom.Parameters("@IssueNo").Value
                    Else
                        ' For an edit, TrimGenIssUpd with type 0 and sUpdateTrimIssueDtl with type
                        ' 1 run while the old detail rows still exist. sDelTrimIssueDtl then
                        ' clears those rows so the loop below inserts the full new set instead of
                        ' adding to the old one. If the delete came first, those two calls would
                        ' run against an issue with no detail rows.
                        Call TrimGenIssUpd(Val(.Item("IssueNo")), 0, Val(.Item("RefNo")), Trim(.Item("RefType")))
                        lngIssueNo = Val(.Item("IssueNo"))
                        SqlCom = New SqlCommand
                        SqlParam = New SqlParameter
                        With SqlCom
                            .Connection = SqlCon
                            .Transaction = sqlTran
                            .CommandText = "sUpdateTrimIssueDtl"
                            .CommandType = CommandType.StoredProcedure
                        End With
                        With DSet.Tables("tblTrimIssueHdr").Rows(0)
                            SqlCom.Parameters.Add("@IssueNo", lngIssueNo)
                            SqlCom.Parameters.Add("@Type", 1)
                            SqlCom.ExecuteNonQuery()
                        End With
                        SqlCom = New SqlCommand
                        SqlParam = New SqlParameter
                        With SqlCom
                            .Connection = SqlCon
                            .CommandText = "sDelTrimIssueDtl"
                            .Transaction = sqlTran
                            .CommandType = CommandType.StoredProcedure
                        End With
                        SqlCom.Parameters.Add("@IssueNo", lngIssueNo)
                        SqlCom.ExecuteNonQuery()
                    End If
                End With

                ' Details are written only when the DataSet has a second table, looked up by the
                ' name tblTrimIssueDtl. Each row is inserted under lngIssueNo, so the lines of a
                ' new issue attach to the number the header procedure just produced.
                If DSet.Tables.Count > 1 Then
                    Dim I As Integer
                    For I = 0 To DSet.Tables("tblTrimIssueDtl").Rows.Count - 1
                        With DSet.Tables("tblTrimIssueDtl").Rows(I)
                            SqlCom = New SqlCommand
                            SqlParam = New SqlParameter
                            SqlCom.Connection = SqlCon
                            SqlCom.CommandText = "sInsertTrimIssueDtl"
                            SqlCom.Transaction = sqlTran
                            SqlCom.CommandType = CommandType.StoredProcedure
                            SqlCom.Parameters.Add("@IssueNo", lngIssueNo)
                            SqlCom.Parameters.Add("@SlNo", Val(.Item("SlNo")))
                            SqlCom.Parameters.Add("@TrimId", Trim(.Item("TrimId")))
                            SqlCom.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            SqlCom.Parameters.Add("@nQty", Trim(.Item("nQty")))
                            ' The column IssQtyA feeds the parameter spelled @ISsqtyA, and both
                            ' quantities go through Val, so a blank is sent as 0.
                            SqlCom.Parameters.Add("@ISsqtyA", Val(.Item("IssQtyA")))
                            SqlCom.Parameters.Add("@IssQtyB", Val(.Item("IssQtyB")))
                            SqlCom.Parameters.Add("@SPNO", Val(.Item("SPNO")))
                            SqlCom.Parameters.Add("@StyleNo", Trim(.Item("StyleNo")))
                            SqlCom.Parameters.Add("@StylishId", Val(.Item("StylishId")))
                            SqlCom.Parameters.Add("@Ref1", Trim(.Item("Ref1")))
                            SqlCom.Parameters.Add("@Ref2", Trim(.Item("Ref2")))
                            SqlCom.Parameters.Add("@Qty_UomId", Val(.Item("Qty_UomId")))
                            SqlCom.ExecuteNonQuery()
                        End With
                    Next
                End If
            ' For new and edited issues alike, sUpdateTrimIssueDtl with type 2 and TrimGenIssUpd
            ' with type 1 run after the details are in place. Both run inside the transaction, so
            ' if either fails the header and detail writes roll back too.
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .Transaction = sqlTran
                .CommandText = "sUpdateTrimIssueDtl"
                .CommandType = CommandType.StoredProcedure
            End With
            With DSet.Tables("tblTrimIssueHdr").Rows(0)
                SqlCom.Parameters.Add("@IssueNo", lngIssueNo)
                SqlCom.Parameters.Add("@Type", 2)
                SqlCom.ExecuteNonQuery()
            End With
            Call TrimGenIssUpd(lngIssueNo, 1, Val(DSet.Tables("tblTrimIssueHdr").Rows(0).Item("RefNo")), Trim(DSet.Tables("tblTrimIssueHdr").Rows(0).Item("RefType")))
            End If
            ' The commit comes only after every call has succeeded. For example, if the procedure
            ' assigns 1045 to a new issue, the reply is "1045"; an edit returns the issue's own
            ' number.
            sqlTran.Commit()
            Msg = lngIssueNo.ToString
        Catch SqlException As SqlException
            sqlTran.Rollback()
            Msg = "Error"
        Finally
            ' Clearing the shared field means it no longer refers to this finished transaction
            ' once the connection is closed.
            sqlTran = Nothing
            DisposeConnect()
        End Try

        Return Msg
    End Function
    ''' <summary>
    ''' Exceptions are passed back to the calling save, which then stops instead of carrying on to
    ''' its next step. Nothing is ever returned.
    ''' </summary>
    Private Function TrimGenIssUpd(ByVal lngIssueNo As Long, ByVal IntType As Short, ByVal lngRefNo As Long, ByVal strRefType As String) As String
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter
        Dim Msg As String
        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KTrimGenIssUpdate"
                .CommandType = CommandType.StoredProcedure
                ' The connection holds a pending local transaction, and SqlClient refuses a
                ' command on it unless Transaction is set. So this helper can only run in the
                ' middle of SaveTrimGeneralIssues, and any failure is rethrown into that save's
                ' rollback handling.
                .Transaction = sqlTran
            End With
            SqlParam = SqlCom.Parameters.Add("@IssueNo", Val(lngIssueNo))
            SqlParam = SqlCom.Parameters.Add("@intType", Val(IntType))
            SqlParam = SqlCom.Parameters.Add("@RefNo", Val(lngRefNo))
            SqlParam = SqlCom.Parameters.Add("@RefType", Trim(strRefType))
            SqlCom.ExecuteNonQuery()
            SqlCom = Nothing
            SqlParam = Nothing
        Catch Excep As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Fabric Receipt Print"
    ''' <summary>
    ''' Fills the shared DS field from kFabRecPrint for one receipt number and returns it as XML. On
    ''' any exception the message goes to debug output and the result is Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Receipt Print")> _
    Public Function FabRecPrint(ByVal lngRecNo As Long) As XmlDocument
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter

        ' DS is replaced on each call, so no tables carry over from an earlier print. MakeConnect
        ' sits outside the Try, so a connection failure reaches the caller.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "kFabRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCom.Parameters.Add("@RecNO", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            ' The connection closes as soon as the data is in DS, before the XML is built. The
            ' Catch closes it again for failures that happen before this point.
            DisposeConnect()
            FabRecPrint = New XmlDocument
            FabRecPrint = GetXMLDoc(DS)
            Return FabRecPrint
        Catch Excep As Exception
            Debug.Write(Excep.Message)
            DisposeConnect()
        End Try
    End Function

#End Region

#Region "Fabric General Print"
    <WebMethod(Description:="Fabric General Print")> _
    Public Function MultiPOFabGenRecPrint(ByVal lngGrNO As Long, ByVal RecType As String) As XmlDocument
        Dim SqlCom As New SqlCommand
        Dim SqlParam As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            SqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "sh_kFabMultiGenRecPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCom.Parameters.Add("@RecNO", Val(lngGrNO))
            SqlParam = SqlCom.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            MultiPOFabGenRecPrint = New XmlDocument
            MultiPOFabGenRecPrint = GetXMLDoc(DS)
            Return MultiPOFabGenRecPrint
        Catch Excep As Exception
            Debug.Write(Excep.Message)
            DisposeConnect()
        End Try
    End Function
#End Region
End Class
