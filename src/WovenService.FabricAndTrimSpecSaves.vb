' Exposes web methods that save designation, production-plan target, fabric specification and trim
' specification data posted as XML. Each method turns the XmlDocument into a DataSet, opens the
' SqlCon connection through MakeConnect and starts one sqlTran transaction. It then runs stored
' procedures or batched SQL inside that transaction, so all rows of a request commit or roll back
' together. The methods share the connection and transaction, so each one clears sqlTran and calls
' DisposeConnect in its Finally block. Results come back as strings: an id, a status word or an
' empty string on success, and the database error text when a SqlException is caught.
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Web
Imports system.Math
Imports System.Xml


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function SaveDesgination(ByVal XmlDoc As System.Xml.XmlDocument) As String
        Dim desgId As Long, SqlComm As SqlClient.SqlCommand, Param As SqlClient.SqlParameter, ds As New DataSet, r As Integer
        SqlComm = New SqlClient.SqlCommand
        Dim ParamDesgid As New SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        ds = cnvtToDs(XmlDoc)
        Dim Optype As String
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 And ds.Tables(0).Rows.Count > 0 Then
                With ds.Tables(0).Rows(0)
                    SqlComm = New SqlClient.SqlCommand
                    Param = New SqlClient.SqlParameter
                    With SqlComm
                        .Connection = SqlCon
                        .CommandType = Data.CommandType.StoredProcedure
                        .CommandText = "SPSaveDesignationMst"
                        .Transaction = sqlTran
                    End With

                    ' Val turns a blank or non-numeric Desg_id into 0. The parameter is then
                    ' retyped as Int so that the value the procedure writes back can be read after
                    ' execution.
                    ParamDesgid = SqlComm.Parameters.Add("@Desg_id", Val(.Item("Desg_id")))
                    ParamDesgid.Direction = Data.ParameterDirection.InputOutput
                    ParamDesgid.SqlDbType = SqlDbType.Int
                    Param = SqlComm.Parameters.Add("@Description", Trim(.Item("Description")))
                    Param = SqlComm.Parameters.Add("@ManagFlag", Trim(.Item("ManagFlag")))
                    Param = SqlComm.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    SqlComm.ExecuteNonQuery()
                    Optype = Trim(.Item("Optype"))
                    ' Trim lets "New " match. Any other OpType returns the posted id, because the
                    ' procedure's output is only read for new records.
                    If Trim(.Item("OpType")) = "New" Then
                        desgId = ParamDesgid.Value
                    Else
                        desgId = Val(.Item("Desg_id"))
                    End If
                End With
                sqlTran.Commit()
            End If
            ' desgId is a Long that becomes the returned string, for example 42 becomes "42". When
            ' the first table has no rows, nothing is executed and "0" is returned.
            Return desgId
        Catch data_ex As System.Data.SqlClient.SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return data_ex.Message
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            ' Clearing the shared sqlTran here keeps a later call from picking up a transaction
            ' that was already committed or rolled back.
            sqlTran = Nothing
            SqlComm = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Moves a production plan to another line with new start and end dates, then rewrites its
    ''' day-wise targets. A three-statement batch first updates the plan header dates, reassigns the
    ''' plan's line rows to newline and deletes its rows in tbldaywiseplanqty, all keyed by the
    ''' ProdPlanID of the first row. Each row is then passed to VTargetSave. Returns "Moved" on
    ''' success or when the DataSet has no tables, and the SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:="TargetSaveMove")> _
    Public Function TargetSaveMove(ByVal xmlDoc As System.Xml.XmlDocument, ByVal newline As Integer, ByVal stdt As String, ByVal enddt As String) As String
        Dim ds As New DataSet
        Dim SqlComm As SqlClient.SqlCommand
        Dim orderid As Long
        Dim SqlParam As New SqlClient.SqlParameter
        ds = RetDataSet(xmlDoc)

        Dim strsql As String
        MakeConnect()
        Try
            If ds.Tables.Count > 0 Then
                sqlTran = SqlCon.BeginTransaction
                SqlComm = New SqlClient.SqlCommand
                With SqlComm
                    .Connection = SqlCon
                    .Transaction = sqlTran
                    ' ProdPlanID passes through Val before it is concatenated, so only its leading
                    ' number reaches the SQL text, for example "125x" becomes 125. The dates go in
                    ' as the @StartDt and @EndDt parameters instead.
                    strsql = "  update tblProdPlannerHdr set StartDt=@StartDt,EndDt=@EndDt where ProdPlanID=" & Val(ds.Tables(0).Rows(0).Item("ProdPlanID")).ToString
                    strsql = strsql & "  update tblprodplannerlinedtl set lineid=" & newline.ToString & "  where ProdPlanID=" & Val(ds.Tables(0).Rows(0).Item("ProdPlanID")).ToString
                    ' The day-wise rows are deleted before the loop below runs. This way the
                    ' targets saved by VTargetSave replace the old rows rather than being removed
                    ' along with them.
                    strsql = strsql & "  delete from tbldaywiseplanqty where ProdPlanID=" & Val(ds.Tables(0).Rows(0).Item("ProdPlanID")).ToString
                    .CommandText = strsql
                    .CommandType = CommandType.Text
                    ' If(stdt, "") sends an empty string when the caller passes Nothing, so both
                    ' date parameters always carry a value.
                    .Parameters.AddWithValue("@StartDt", If(stdt, ""))
                    .Parameters.AddWithValue("@EndDt", If(enddt, ""))

                End With
                SqlComm.ExecuteNonQuery()

                ' One VTargetSave call is made per row, posting that row's ProdPlanID, Target and
                ' plandt text. Val sends a blank or non-numeric Target as 0.
                For Each eachrow As DataRow In ds.Tables(0).Rows
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    With SqlComm
                        .Connection = SqlCon
                        .Transaction = sqlTran
                        .CommandText = "VTargetSave"
                        .CommandType = CommandType.StoredProcedure
                    End With
                    SqlParam = SqlComm.Parameters.Add("@ProdPlanID", Val(eachrow.Item("ProdPlanID")))
                    SqlParam = SqlComm.Parameters.Add("@Target", Val(eachrow.Item("Target")))
                    SqlParam = SqlComm.Parameters.Add("@pnldt", Trim(eachrow.Item("plandt")))
                    SqlComm.ExecuteNonQuery()
                Next
                sqlTran.Commit()
            End If
        Catch data_ex As System.Data.SqlClient.SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return data_ex.Message
        Finally
            sqlTran = Nothing
            DisposeConnect()
        End Try
        ' Reached after the commit, or directly when the DataSet had no tables, so "Moved" alone
        ' does not show that any rows were written.
        Return "Moved"

    End Function

    ''' <summary>
    ''' Saves every row of the tblFabSpec table through KFabSpecSave, then optionally deletes fabric
    ''' specification rows, all in one transaction. Returns "" on success and the SqlException
    ''' message after rollback.
    ''' </summary>
    <WebMethod(Description:="Saving the Fabric Details")> _
    Public Function FabricSpecSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim SqlComm As SqlClient.SqlCommand, ErrMsg As String, loopVar As Integer, orderid As Long
        Dim SqlParam As SqlClient.SqlParameter, strQry As String, ds As New DataSet, trimId As Long
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With ds.Tables("tblFabSpec")
                For loopVar = 0 To .Rows.Count - 1
                    ' Each row gets a fresh command, so parameters from the previous row are not
                    ' carried over.
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    SqlComm.Connection = SqlCon
                    SqlComm.CommandText = "KFabSpecSave"
                    SqlComm.CommandType = CommandType.StoredProcedure
                    SqlComm.Transaction = sqlTran
                    orderid = Val(.Rows(loopVar).Item("OrderId"))
                    ' Numeric columns go through Val, so a blank or non-numeric cell is sent as 0.
                    ' Text and date columns are sent as trimmed strings.
                    SqlParam = SqlComm.Parameters.Add("@Approved", Trim(.Rows(loopVar).Item("Approved")))
                    SqlParam = SqlComm.Parameters.Add("@Ipono", Val(.Rows(loopVar).Item("Ipono")))
                    SqlParam = SqlComm.Parameters.Add("@SpNo", Val(.Rows(loopVar).Item("SpNo")))
                    SqlParam = SqlComm.Parameters.Add("@InsertId", Val(.Rows(loopVar).Item("InsertId")))
                    SqlParam = SqlComm.Parameters.Add("@FabId", Val(.Rows(loopVar).Item("FabId")))
                    SqlParam = SqlComm.Parameters.Add("@Fabric_ColorId", Val(.Rows(loopVar).Item("Fabric_ColorId")))
                    SqlParam = SqlComm.Parameters.Add("@Ref1", Trim(.Rows(loopVar).Item("Ref1")))
                    SqlParam = SqlComm.Parameters.Add("@StylishId", Val(.Rows(loopVar).Item("StylishId")))
                    SqlParam = SqlComm.Parameters.Add("@OrderId", Val(.Rows(loopVar).Item("OrderId")))
                    SqlParam = SqlComm.Parameters.Add("@Garment_ColorId", Val(.Rows(loopVar).Item("Garment_ColorId")))
                    SqlParam = SqlComm.Parameters.Add("@Garment_SizeId", Val(.Rows(loopVar).Item("Garment_SizeId")))
                    SqlParam = SqlComm.Parameters.Add("@Pos", Trim(.Rows(loopVar).Item("Pos")))
                    SqlParam = SqlComm.Parameters.Add("@QtyPcs", Val(.Rows(loopVar).Item("QtyPcs")))
                    SqlParam = SqlComm.Parameters.Add("@Cons", Val(.Rows(loopVar).Item("Cons")))
                    SqlParam = SqlComm.Parameters.Add("@Allow", Val(.Rows(loopVar).Item("Allow")))
                    SqlParam = SqlComm.Parameters.Add("@Estimate", Val(.Rows(loopVar).Item("Estimate")))
                    SqlParam = SqlComm.Parameters.Add("@Qty_UOMID", Val(.Rows(loopVar).Item("Qty_UOMID")))
                    SqlParam = SqlComm.Parameters.Add("@Rate", Val(.Rows(loopVar).Item("Rate")))
                    SqlParam = SqlComm.Parameters.Add("@Rate_UOMId", Val(.Rows(loopVar).Item("Rate_UOMId")))
                    SqlParam = SqlComm.Parameters.Add("@Amount", Val(.Rows(loopVar).Item("Amount")))
                    SqlParam = SqlComm.Parameters.Add("@Currc", Trim(.Rows(loopVar).Item("Currc")))
                    SqlParam = SqlComm.Parameters.Add("@Source", Trim(.Rows(loopVar).Item("Source")))
                    SqlParam = SqlComm.Parameters.Add("@Suppliedby", Trim(.Rows(loopVar).Item("Suppliedby")))
                    SqlParam = SqlComm.Parameters.Add("@VendorId", Val(.Rows(loopVar).Item("VendorId")))
                    SqlParam = SqlComm.Parameters.Add("@Remarks", Trim(.Rows(loopVar).Item("Remarks")))
                    SqlParam = SqlComm.Parameters.Add("@FabReqMadeDt", Trim(.Rows(loopVar).Item("FabReqMadeDt")))
                    SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Rows(loopVar).Item("OpType")))
                    SqlParam = SqlComm.Parameters.Add("@FabReqDt", Trim(.Rows(loopVar).Item("FabReqDt")))
                    SqlComm.ExecuteNonQuery()

                Next
            End With
            ' The Del table carries one row whose DelId is either "Z", meaning nothing to delete,
            ' or a comma list of SpNo values. The list is normalised by ToSafeIdList, and the
            ' DELETE text runs through rExecuteQry inside the same transaction, after the saves.
            With ds.Tables("Del")
                If Trim(.Rows(0).Item("DelId")) <> "Z" Then
                    strQry = " Delete From tblFabSpec Where SpNo in (" & ToSafeIdList(Trim(.Rows(0).Item("DelId"))) & ")"
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    SqlComm.Connection = SqlCon
                    SqlComm.CommandText = "rExecuteQry"
                    SqlComm.CommandType = CommandType.StoredProcedure
                    SqlComm.Transaction = sqlTran
                    SqlParam = SqlComm.Parameters.Add("@StrText", strQry)
                    SqlComm.ExecuteNonQuery()
                End If
            End With
            ' The commit comes only after the deletes, so a failing delete also undoes every row
            ' saved above.
            sqlTran.Commit()
            Return ""
        Catch data_ex As System.Data.SqlClient.SqlException
            sqlTran.Rollback()
            Return data_ex.Message
        Finally
            DisposeConnect()
            SqlParam = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Saves each row of tblTrimSpec in two steps inside one transaction. bTrimDetGet first
    ''' resolves the row's item description, colour, size, style, type, units, currency and rate to
    ''' a TrimId through an InputOutput parameter. KTrimSpecSave then stores the specification line
    ''' under that id. Rows listed in the Del table are removed afterwards, and the method returns
    ''' "" on success.
    ''' </summary>
    <WebMethod(Description:="Saving the Trim Cancellation")> _
    Public Function TrimSpecSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim SqlComm As SqlClient.SqlCommand, ErrMsg As String, loopVar As Integer, orderid As Long
        Dim SqlParam As SqlClient.SqlParameter, strQry As String, ds As New DataSet, trimId As Long
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With ds.Tables("tblTrimSpec")
                For loopVar = 0 To .Rows.Count - 1
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    With SqlComm
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "bTrimDetGet"
                        .Transaction = sqlTran
                    End With
                    ' Here the item attributes are sent trimmed as text, including Qty_UomID.
                    ' Rate_UomId and Rate go through Val.
                    SqlParam = SqlComm.Parameters.Add("@ItemDesc", Trim(.Rows(loopVar).Item("ItemDesc")))
                    SqlParam = SqlComm.Parameters.Add("@ItColor", Trim(.Rows(loopVar).Item("ItColor")))
                    SqlParam = SqlComm.Parameters.Add("@ItSize", Trim(.Rows(loopVar).Item("ItSize")))
                    SqlParam = SqlComm.Parameters.Add("@ItStyle", Trim(.Rows(loopVar).Item("ItStyle")))
                    SqlParam = SqlComm.Parameters.Add("@ItemType", Trim(.Rows(loopVar).Item("ItemType")))
                    SqlParam = SqlComm.Parameters.Add("@UOMID", Trim(.Rows(loopVar).Item("Qty_UomID")))
                    SqlParam = SqlComm.Parameters.Add("@RateUOMID", Val(.Rows(loopVar).Item("Rate_UomId")))
                    SqlParam = SqlComm.Parameters.Add("@Currency", Trim(.Rows(loopVar).Item("Currc")))
                    SqlParam = SqlComm.Parameters.Add("@Rate", Val(.Rows(loopVar).Item("Rate")))
                    ' The posted TrimId goes in and the procedure's value comes back in the same
                    ' parameter. SqlParam still refers to it after execution because it was the
                    ' last parameter added.
                    SqlParam = SqlComm.Parameters.Add("@TrimId", Val(.Rows(loopVar).Item("TrimId")))
                    SqlParam.Direction = Data.ParameterDirection.InputOutput
                    SqlParam.DbType = Data.DbType.Int32
                    SqlComm.ExecuteNonQuery()
                    trimId = SqlParam.Value
                    ' Clearing the parameters after reading the output leaves nothing attached to
                    ' this command before the next one is built.
                    SqlComm.Parameters.Clear()
                    ' A zero TrimId stops the whole request. The rollback also undoes rows saved
                    ' earlier in the loop, and Finally still releases the connection.
                    If trimId = 0 Then
                        sqlTran.Rollback()
                        Return "Records Not Saving,Because of Data too long"
                    End If
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    SqlComm.Connection = SqlCon
                    SqlComm.CommandText = "KTrimSpecSave"
                    SqlComm.CommandType = CommandType.StoredProcedure
                    SqlComm.Transaction = sqlTran
                    orderid = Val(.Rows(loopVar).Item("OrderId"))
                    SqlParam = SqlComm.Parameters.Add("@Approved", Trim(.Rows(loopVar).Item("Approved")))
                    SqlParam = SqlComm.Parameters.Add("@Ipono", Val(.Rows(loopVar).Item("Ipono")))
                    SqlParam = SqlComm.Parameters.Add("@SpNo", Val(.Rows(loopVar).Item("SpNo")))
                    SqlParam = SqlComm.Parameters.Add("@InsertId", Val(.Rows(loopVar).Item("InsertId")))
                    ' The id from bTrimDetGet replaces the posted TrimId, so a row sent with
                    ' TrimId 0 is saved under the id that procedure produced.
                    SqlParam = SqlComm.Parameters.Add("@TrimId", Val(trimId))
                    SqlParam = SqlComm.Parameters.Add("@StylishId", Val(.Rows(loopVar).Item("StylishId")))
                    SqlParam = SqlComm.Parameters.Add("@OrderId", Val(.Rows(loopVar).Item("OrderId")))
                    SqlParam = SqlComm.Parameters.Add("@Garment_ColorId", Val(.Rows(loopVar).Item("Garment_ColorId")))
                    SqlParam = SqlComm.Parameters.Add("@Garment_SizeId", Val(.Rows(loopVar).Item("Garment_SizeId")))
                    SqlParam = SqlComm.Parameters.Add("@QtyPcs", Val(.Rows(loopVar).Item("QtyPcs")))
                    SqlParam = SqlComm.Parameters.Add("@Cons", Val(.Rows(loopVar).Item("Cons")))
                    SqlParam = SqlComm.Parameters.Add("@Allow", Val(.Rows(loopVar).Item("Allow")))
                    SqlParam = SqlComm.Parameters.Add("@Estimate", Val(.Rows(loopVar).Item("Estimate")))
                    SqlParam = SqlComm.Parameters.Add("@Cons_UOMID", Val(.Rows(loopVar).Item("Cons_UOMID")))
                    SqlParam = SqlComm.Parameters.Add("@Qty_UOMID", Val(.Rows(loopVar).Item("Qty_UOMID")))
                    SqlParam = SqlComm.Parameters.Add("@Rate", Val(.Rows(loopVar).Item("Rate")))
                    SqlParam = SqlComm.Parameters.Add("@Rate_UOMId", Val(.Rows(loopVar).Item("Rate_UOMId")))
                    SqlParam = SqlComm.Parameters.Add("@Amount", Val(.Rows(loopVar).Item("Amount")))
                    SqlParam = SqlComm.Parameters.Add("@Currc", Trim(.Rows(loopVar).Item("Currc")))
                    SqlParam = SqlComm.Parameters.Add("@Source", Trim(.Rows(loopVar).Item("Source")))
                    SqlParam = SqlComm.Parameters.Add("@Suppliedby", Trim(.Rows(loopVar).Item("Suppliedby")))
                    SqlParam = SqlComm.Parameters.Add("@VendorId", Val(.Rows(loopVar).Item("VendorId")))
                    SqlParam = SqlComm.Parameters.Add("@Remarks", Trim(.Rows(loopVar).Item("Remarks")))
                    SqlParam = SqlComm.Parameters.Add("@TrimReqMadeDt", Trim(.Rows(loopVar).Item("TrimReqMadeDt")))
                    SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Rows(loopVar).Item("OpType")))
                    SqlParam = SqlComm.Parameters.Add("@TrimReqDt", Trim(.Rows(loopVar).Item("TrimReqDt")))
                    SqlParam = SqlComm.Parameters.Add("@Slno", Val(.Rows(loopVar).Item("Slno")))
                    SqlComm.ExecuteNonQuery()
                Next
            End With
            ' Uses the same "Z"-or-list convention as the fabric save, applied to tblTrimSpec and
            ' run before the single commit.
            With ds.Tables("Del")
                If Trim(.Rows(0).Item("DelId")) <> "Z" Then
                    strQry = " Delete From tblTrimSpec Where SpNo in (" & ToSafeIdList(Trim(.Rows(0).Item("DelId"))) & ")"
                    SqlComm = New SqlClient.SqlCommand
                    SqlParam = New SqlClient.SqlParameter
                    SqlComm.Connection = SqlCon
                    SqlComm.CommandText = "rExecuteQry"
                    SqlComm.CommandType = CommandType.StoredProcedure
                    SqlComm.Transaction = sqlTran
                    SqlParam = SqlComm.Parameters.Add("@StrText", strQry)
                    SqlComm.ExecuteNonQuery()
                End If
            End With
            sqlTran.Commit()
            Return ""
        Catch data_ex As System.Data.SqlClient.SqlException
            sqlTran.Rollback()
            Return data_ex.Message
        Finally
            DisposeConnect()
            SqlParam = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalises a comma-separated id list into numbers joined by commas for an IN clause. Blank
    ''' entries are dropped, single quotes are removed, and Val reduces each item to its leading
    ''' number, formatted with the invariant culture so decimals keep a dot. Example: "12,
    ''' 7,,'3',ab" splits into "12", " 7", "", "'3'" and "ab". The blank is skipped and the rest
    ''' give "12,7,3,0", because Val ignores spaces and yields 0 for text.
    ''' </summary>
    Private Shared Function ToSafeIdList(ByVal idList As String) As String
        Dim ids As New List(Of String)
        For Each item As String In Split(idList, ",")
            If Trim(item) <> "" Then
                ids.Add(Val(Replace(item, "'", "")).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return Join(ids.ToArray, ",")
    End Function

End Class
