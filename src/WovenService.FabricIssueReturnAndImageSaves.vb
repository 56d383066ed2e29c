Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System
Imports System.Web
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports System.Convert
Imports System.Web.Mail
Imports System.Object
Imports System.Data
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves one fabric issue from the client's XML in a single transaction. The header is saved
    ''' first, then every detail row under the id that the header save yields. Returns that id as
    ''' text, or the SQL error message after a rollback. If the document yields no tables, the empty
    ''' transaction is committed and "0" is returned, because retval keeps its default value.
    ''' </summary>
    <WebMethod(Description:="Fabric Issue Save ")> _
 Public Function FabricIssueSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        Dim dsData As New DataSet
        Dim retval As Long, Idx As Long
        Dim i As Integer
        dsData = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            ' The transaction is stored in the shared sqlTran field. Every command below is bound
            ' to it, and Finally clears it again.
            sqlTran = SqlCon.BeginTransaction
            If dsData.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "uspFabricIssueHeaderSave"
                    .Transaction = sqlTran
                End With

                ' Idx is never assigned, so it stays 0 and only the first header row is read.
                With dsData.Tables("tblFabricIssueHdr").Rows(Idx)
                    param = SqlCmd.Parameters.Add("@Company_id", Val(.Item("Company_id")))
                    param = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    param = SqlCmd.Parameters.Add("@Issue_To", Trim(.Item("Issue_To")))
                    param = SqlCmd.Parameters.Add("@Gdn_date", Trim(.Item("Gdn_date")))
                    param = SqlCmd.Parameters.Add("@Gdn_no", Val(.Item("Gdn_no")))
                    param = SqlCmd.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    param = SqlCmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    param = SqlCmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    param = SqlCmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    param = SqlCmd.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    param = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                    ' For OpType "New" the procedure writes the id it assigns back into this
                    ' parameter. For other operations the parameter carries the existing id in.
                    ' Int32 makes the value read back an integer rather than the Double that Val
                    ' gives.
                    param = SqlCmd.Parameters.Add("@FabricIssue_id", Val(.Item("FabricIssue_id")))
                    param.Direction = ParameterDirection.InputOutput
                    param.DbType = DbType.Int32

                    ' The output value can be read only after this call. That is why the detail
                    ' rows, which all need the id, are saved after the header.
                    SqlCmd.ExecuteNonQuery()
                    ' Example: a new issue posted with FabricIssue_id 0 that the procedure numbers
                    ' 42 makes retval 42. An edit of issue 17 keeps the 17 taken from the XML.
                    If Trim(.Item("OpType")) = "New" Then
                        retval = param.Value
                    Else
                        retval = Val(.Item("FabricIssue_id"))
                    End If

                End With
                Dim Done() As Byte
                ReDim Done(0)
                Done(0) = 0
                Try

                    ' If tblFabricIssueDtl is missing, Tables(...) returns Nothing and .Rows
                    ' throws NullReferenceException. The empty catch below then skips the details,
                    ' and the header is still committed.
                    If dsData.Tables("tblFabricIssueDtl").Rows.Count <> 0 Then
                        With dsData.Tables("tblFabricIssueDtl")
                            For i = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                param = New SqlParameter
                                SqlCmd.Connection = SqlCon
                                SqlCmd.CommandText = "uspFabricIssueDetailSave"
                                SqlCmd.CommandType = CommandType.StoredProcedure
                                SqlCmd.Transaction = sqlTran
                                ' Val(retval) ties each detail row to the header id found above.
                                param = SqlCmd.Parameters.Add("@FabricIssue_id", Val(retval))

                                param = SqlCmd.Parameters.Add("@Challan_Ref", Trim(.Rows(i).Item("Challan_Ref")))
                                param = SqlCmd.Parameters.Add("@FabRecid", Val(.Rows(i).Item("FabRecId")))
                                param = SqlCmd.Parameters.Add("@FabRecDtlid", Val(.Rows(i).Item("FabRecDtlid")))

                                param = SqlCmd.Parameters.Add("@Qty_Received", Val(.Rows(i).Item("Qty_Received")))

                                param = SqlCmd.Parameters.Add("@Issue_Qty", Val(.Rows(i).Item("Issue_Qty")))
                                param = SqlCmd.Parameters.Add("@Issue_To_Ipo", Trim(.Rows(i).Item("Issue_To_Ipo")))
                                param = SqlCmd.Parameters.Add("@Issue_To_Style", Trim(.Rows(i).Item("Issue_To_Style")))
                                param = SqlCmd.Parameters.Add("@Remarks", Trim(.Rows(i).Item("Remarks")))
                                param = SqlCmd.Parameters.Add("@Fbarcode", Trim(.Rows(i).Item("Fbarcode")))
                                param = SqlCmd.Parameters.Add("@Optype", Trim(.Rows(i).Item("Optype")))
                                SqlCmd.ExecuteNonQuery()


                            Next
                        End With
                    End If

                Catch ex As System.NullReferenceException
                End Try
            End If
            ' This commit is also reached when a missing detail table was skipped. In that case
            ' only the header is saved.
            sqlTran.Commit()
            Return retval
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            param = Nothing
            ' Cleared so that later commands on this instance do not attach to a transaction that
            ' has already finished.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Stores one image byte array against a fabric receipt id and serial number through
    ''' FabricRecImageSave, without a transaction. Returns the SQL error message on failure. On
    ''' success no value is assigned, so the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Approve Save")> _
Public Function FabricImageSave(ByVal swatimage As Byte(), ByVal Sno As Integer, ByVal FabRecid As Long) As String
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            param = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "FabricRecImageSave"
                .CommandType = CommandType.StoredProcedure
            End With

            param = SqlCmd.Parameters.Add("@SwatImage", swatimage)
            param = SqlCmd.Parameters.Add("@Sno", Sno)
            param = SqlCmd.Parameters.Add("@FabRecId", FabRecid)
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            Return ex.Message
        Finally
            ' Runs on both paths, so the connection opened by MakeConnect is released even after a
            ' SqlException.
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves a trim unit return from XML in one transaction. The header is saved first, then the
    ''' detail rows under the return number, then the reference update with type 0. Returns
    ''' "RetNo~RetSno", the SQL error message after a rollback, or Nothing when the document yields
    ''' no tables.
    ''' </summary>
    <WebMethod(Description:="Trim Unit Return Save")> _
Public Function VTrimUnitRetSave(ByVal xmlDoc As XmlDocument, ByVal type As String) As String
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        Dim dsData As New DataSet("tblTrimUnitRet")
        Dim Idx As Integer, AutoNo As Long
        Dim RetNo As Integer, RetSno As Integer
        Dim AutoNoParam As SqlParameter
        Dim AutoSnoParam As New SqlParameter
        dsData = RetDataSet(xmlDoc)
        ' The connection and transaction are started before Try. A failure here therefore reaches
        ' the caller directly instead of the rollback path.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If dsData.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "VTrimUnitRetHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim Status As String
                With dsData.Tables("tblTrimUnitRetHdr").Rows(0)
                    ' Both numbers are in/out parameters. For "New" the procedure fills them in;
                    ' otherwise they carry the existing return's numbers in. SqlDbType.Int keeps
                    ' the values read back as integers.
                    AutoNoParam = SqlCmd.Parameters.Add("@RetNo", Val(.Item("RetNo")))
                    AutoNoParam.Direction = ParameterDirection.InputOutput
                    AutoNoParam.SqlDbType = SqlDbType.Int
                    AutoSnoParam = SqlCmd.Parameters.Add("@RetSno", Val(.Item("RetSno")))
                    AutoSnoParam.Direction = ParameterDirection.InputOutput
                    AutoSnoParam.SqlDbType = SqlDbType.Int


                    param = SqlCmd.Parameters.Add("@RetDt", Trim(.Item("RetDt")))
                    param = SqlCmd.Parameters.Add("@DcNo", Trim(.Item("DcNo")))
                    param = SqlCmd.Parameters.Add("@DcDt", Trim(.Item("DcDt")))
                    param = SqlCmd.Parameters.Add("@FinYear", Trim(.Item("FinYear")))
                    param = SqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                    param = SqlCmd.Parameters.Add("@RefType", Trim(.Item("RefType")))
                    param = SqlCmd.Parameters.Add("@RefNo", Val(.Item("RefNo")))
                    param = SqlCmd.Parameters.Add("@UnitId", Val(.Item("UnitId")))
                    param = SqlCmd.Parameters.Add("@Wono", Val(.Item("Wono")))
                    param = SqlCmd.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                    param = SqlCmd.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    param = SqlCmd.Parameters.Add("@CType", Trim(.Item("CType")))
                    param = SqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    param = SqlCmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    param = SqlCmd.Parameters.Add("@Userid", Val(.Item("Userid")))
                    param = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))


                    ' The operation is kept in Status so the check after the detail loop can still
                    ' see it once the With block has ended.
                    Status = Trim(.Item("OpType"))
                    ' Example: Type "R" with RefType "P" and RefNo 120 passes 120 to
                    ' VTrimUnitRetUpdDtl. Any other combination of Type and RefType passes 0.
                    If Trim(.Item("Type")) = "R" And Trim(.Item("RefType")) = "P" Then
                        AutoNo = Val(.Item("RefNo"))
                    Else
                        AutoNo = 0
                    End If
                    ' For an edit or a delete, the update runs with type 1 against the stored
                    ' return before the header is rewritten. A new return has no number yet, so
                    ' this step is skipped. The integer flag is converted to the string parameter
                    ' of VTrimUnitRetUpdDtl.
                    If Trim(.Item("OpType")) <> "New" Then
                        RetNo = Val(.Item("RetNo"))
                        RetSno = Val(.Item("RetSno"))
                        VTrimUnitRetUpdDtl(RetNo, AutoNo, 1)
                    End If

                    ' The in/out values are readable only after execution, so the detail rows
                    ' below must follow this call.
                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        RetNo = AutoNoParam.Value
                        RetSno = AutoSnoParam.Value
                    End If

                End With


                Try
                    ' A missing tblTrimUnitRetDtl table makes .Rows throw NullReferenceException.
                    ' The catch below treats that as no rows to save.
                    If dsData.Tables("tblTrimUnitRetDtl").Rows.Count <> 0 Then
                        With dsData.Tables("tblTrimUnitRetDtl")
                            Dim i As Integer
                            For i = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                param = New SqlParameter
                                SqlCmd.Connection = SqlCon
                                SqlCmd.CommandText = "VTrimUnitRetDtlSave"
                                SqlCmd.CommandType = CommandType.StoredProcedure
                                SqlCmd.Transaction = sqlTran
                                ' Every detail row uses the number read back from the header save,
                                ' or carried into it.
                                param = SqlCmd.Parameters.Add("@RetNo", Val(RetNo))
                                param = SqlCmd.Parameters.Add("@TrimId", Val(.Rows(i).Item("TrimId")))
                                param = SqlCmd.Parameters.Add("@nQty", Val(.Rows(i).Item("nQty")))
                                param = SqlCmd.Parameters.Add("@Unit", Trim(.Rows(i).Item("Unit")))
                                param = SqlCmd.Parameters.Add("@LotNo", Trim(.Rows(i).Item("LotNo")))
                                param = SqlCmd.Parameters.Add("@SpNo", Val(.Rows(i).Item("SpNo")))
                                param = SqlCmd.Parameters.Add("@BalNo", Trim(.Rows(i).Item("BalNo")))
                                param = SqlCmd.Parameters.Add("@Slno", Val(.Rows(i).Item("Slno")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try

                ' Type 0 runs once the rows are saved. A delete skips it, so for a delete only the
                ' earlier type 1 step has run.
                If Status <> "Delete" Then
                    VTrimUnitRetUpdDtl(RetNo, AutoNo, 0)
                End If
                ' Example: RetNo 15 and RetSno 3 give "15~3".
                VTrimUnitRetSave = RetNo.ToString & "~" & RetSno.ToString
            End If


            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            param = Nothing
            DisposeConnect()

        End Try
    End Function
    ''' <summary>
    ''' Saves a fabric return from XML in one transaction. The header is saved first, then the
    ''' detail rows under the return number, then RetUpdDtl with type 1. Type is passed on to
    ''' RetUpdDtl, where it selects the update procedure. Returns the return number as text, the SQL
    ''' error message after a rollback, or Nothing when the document yields no tables.
    ''' </summary>
    <WebMethod(Description:="Fabric Return Save")> _
    Public Function kFabRetSave(ByVal xmlDoc As XmlDocument, ByVal Type As Integer) As String
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        Dim AutoNoParam As SqlParameter
        Dim dsData As New DataSet("tblFabRet")
        Dim Idx As Integer, AutoNo As Long
        Dim RetNo As Integer
        dsData = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            If dsData.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "kFabRetHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With dsData.Tables("tblFabRetHdr").Rows(0)
                    param = SqlCmd.Parameters.Add("@RetSNo", Val(.Item("RetsNo")))
                    param = SqlCmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    ' For "New" the procedure fills this parameter with the number it assigns;
                    ' otherwise it carries the existing number in. It is typed Int so the value
                    ' read back fits RetNo.
                    AutoNoParam = SqlCmd.Parameters.Add("@RetNo", Val(.Item("RetNo")))
                    AutoNoParam.Direction = ParameterDirection.InputOutput
                    AutoNoParam.SqlDbType = SqlDbType.Int

                    param = SqlCmd.Parameters.Add("@RecNo", Val(.Item("RecNO")))
                    ' The value is passed without Val or Trim, so the column's own value reaches
                    ' the procedure.
                    param = SqlCmd.Parameters.Add("@RetDt", .Item("RetDt"))
                    param = SqlCmd.Parameters.Add("@Purpose", Trim(.Item("Purpose")))
                    param = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For an edit or a delete, RetUpdDtl runs with type 0 against the stored
                    ' return before the header changes. A new return skips this step because it
                    ' has no number yet.
                    If Trim(.Item("OpType")) <> "New" Then
                        RetNo = Val(.Item("RetNo"))
                        RetUpdDtl(RetNo, 0, Val(.Item("RecNO")), Type)
                    End If

                    SqlCmd.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        ' The assigned number can be read only after execution. Every detail row
                        ' below depends on it.
                        RetNo = AutoNoParam.Value
                    End If

                End With

                Try

                    ' A missing tblFabRetDtl table makes .Rows throw NullReferenceException. The
                    ' catch below treats that as no rows to save.
                    If dsData.Tables("tblFabRetDtl").Rows.Count <> 0 Then
                        With dsData.Tables("tblFabRetDtl")
                            Dim i As Integer
                            For i = 0 To .Rows.Count - 1
                                SqlCmd = New SqlCommand
                                param = New SqlParameter
                                SqlCmd.Connection = SqlCon
                                SqlCmd.CommandText = "kFabretDtlsave"
                                SqlCmd.CommandType = CommandType.StoredProcedure
                                SqlCmd.Transaction = sqlTran
                                param = SqlCmd.Parameters.Add("@RetNo", Val(RetNo))
                                param = SqlCmd.Parameters.Add("@SLNO", Trim(.Rows(i).Item("SLNO")))
                                param = SqlCmd.Parameters.Add("@RecSLNO", Val(.Rows(i).Item("RecSLNO")))
                                param = SqlCmd.Parameters.Add("@RetQty", Val(.Rows(i).Item("RetQty")))
                                param = SqlCmd.Parameters.Add("@Unit", Trim(.Rows(i).Item("Unit")))
                                param = SqlCmd.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                                SqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try

                ' This runs for every operation, delete included, after the rows are saved. RecNO
                ' is read again from the first header row.
                RetUpdDtl(RetNo, 1, Val(dsData.Tables("tblFabRetHdr").Rows(0).Item("RecNO")), Type)
                ' With Option Strict Off, the integer RetNo is converted implicitly to the String
                ' result.
                kFabRetSave = RetNo
            End If

            ' The commit is reached even when the detail table was missing, in which case only the
            ' header and the two updates are kept.
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlCmd = Nothing
            sqlTran = Nothing
            param = Nothing
            DisposeConnect()

        End Try
    End Function
    Function RetUpdDtl(ByVal lngRetNO As Long, ByVal Type As Integer, lngRecNO As Long, RetType As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        DS = New DataSet

        Try
            SqlCmd = New SqlCommand
            param = New SqlParameter
            With SqlCmd
                ' RetType 1 selects kMultiFabRetUpdate and any other value selects kFabRetUpdate.
                ' For example, kFabRetSave called with Type 1 sends both of its updates through
                ' kMultiFabRetUpdate.
                If RetType = 1 Then
                    .Connection = SqlCon
                    .CommandText = "kMultiFabRetUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                Else
                    .Connection = SqlCon
                    .CommandText = "kFabRetUpdate"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End If

            End With
            ' Val turns each Long into a Double. The procedure receives numeric values, not the
            ' Long type.
            param = SqlCmd.Parameters.Add("@RetNO", Val(lngRetNO))
            param = SqlCmd.Parameters.Add("@IntType", Val(Type))
            param = SqlCmd.Parameters.Add("@RecNO", Val(lngRecNO))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The bare Throw keeps the original stack, and a SqlException still reaches the
            ' calling save method's rollback.
            Throw
        End Try

    End Function
End Class
