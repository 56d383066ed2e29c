Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports System.Math
Imports System.Globalization.CultureInfo
Imports System.Security.Cryptography


Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "Woven-Woven_BOM"
    ''' <summary>
    ''' Web methods for BOM issue, return and receipt documents, plus a BOM print and a user-rights
    ''' lookup, all exposed over the shared SqlCon connection. The retrieve methods fill a DataSet
    ''' from one stored procedure and return it as XML through GetXMLDoc. The save and delete
    ''' methods take a Type code from 1 to 6 that picks the procedure family. They share sqlTran
    ''' with BOMFabTrimUpdate, which they call with flag 0 against an existing document before
    ''' changing it. A save calls it again with flag 1 after the new detail rows are written, so a
    ''' rollback undoes the whole sequence together.
    ''' </summary>
    <WebMethod(Description:="Retrieve BOM Iss New")> _
    Public Function kBomISsNew(ByVal lngWONO As Long, ByVal Type As Long) As XmlDocument
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet("Details")
        Dim oParam As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "rBomFabIssRetNew"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so this Add(name, value) overload infers the
            ' parameter's SQL type from a Double rather than an integer.
            oParam = cmd.Parameters.Add("@Wono", Val(lngWONO))
            oParam = cmd.Parameters.Add("@Type", Val(Type))
            da.SelectCommand = cmd
            da.Fill(ds)
            kBomISsNew = New XmlDocument
            kBomISsNew = GetXMLDoc(ds)
        Catch eSql As SqlException
            Debug.Write(eSql.Message)
            ' Only SqlException is logged before it is rethrown to the client. In every case the
            ' Finally block releases the connection.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Retrieve BOM Iss Edit")> _
    Public Function kBomIssEdit(ByVal lngBomIssNo As Long, ByVal Type As Long) As XmlDocument
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet("Details")
        Dim oParam As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "kBomIssEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            oParam = cmd.Parameters.Add("@BomIssNo", Val(lngBomIssNo))
            oParam = cmd.Parameters.Add("@Type", Val(Type))
            da.SelectCommand = cmd
            da.Fill(ds)
            kBomIssEdit = New XmlDocument
            kBomIssEdit = GetXMLDoc(ds)
        Catch eSql As SqlException
            Debug.Write(eSql.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="BOM Fabric Issue Save")> _
    Public Function BOMIssueRetSave(ByVal xmlDoc As XmlDocument) As String
        Dim cmd As SqlCommand
        Dim MstParam As SqlParameter = New SqlParameter
        Dim ds As DataSet = New DataSet("tblBOMFabIssue")
        Dim lngBOMIssNo As Long
        Dim dtDetail As DataTable
        Dim i As Long

        ' Parsing, connecting and starting the transaction happen before Try, so a failure here
        ' reaches the caller without a rollback.
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            cmd = New SqlCommand
            MstParam = New SqlParameter

            With cmd
                .Connection = SqlCon
                ' The trimmed text is compared with integer cases. Codes 1 and 3 share a
                ' procedure, as do 2 and 4, and 5 and 6.
                Select Case Trim(ds.Tables(0).Rows(0).Item("Type"))
                    Case 1, 3
                        .CommandText = "rBOMIssueHdrSave"
                    Case 2, 4
                        .CommandText = "rBOMRetHdrSave"
                    Case 5, 6
                        .CommandText = "rBOMRecHdrSave"
                End Select
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            With ds.Tables(0).Rows(0)
                MstParam = cmd.Parameters.Add("@IssueDt", .Item("IssueDt"))
                MstParam = cmd.Parameters.Add("@WoNo", Val(.Item("WoNo")))
                MstParam = cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                MstParam = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))

                ' Within each pair the codes differ only in the @Type letter. Codes 1, 2 and 5
                ' send F, and codes 3, 4 and 6 send T.
                Select Case Val(Trim(ds.Tables(0).Rows(0).Item("Type")))
                    Case 1, 2, 5
                        MstParam = cmd.Parameters.Add("@Type", Trim("F"))
                    Case 3, 4, 6
                        MstParam = cmd.Parameters.Add("@Type", Trim("T"))
                End Select

                Select Case Val(Trim(ds.Tables(0).Rows(0).Item("Type")))
                    Case 1, 3
                        ' Return documents reuse the BOMIssNo column for their number, so it is
                        ' read from there under the name @BOMRetNo.
                        MstParam = cmd.Parameters.Add("@BOMIssNo", Val(.Item("BOMIssNo")))
                    Case 2, 4
                        MstParam = cmd.Parameters.Add("@BOMRetNo", Val(.Item("BOMIssNo")))
                    Case 5, 6
                        MstParam = cmd.Parameters.Add("@IssueNo", Val(.Item("IssueNo")))
                        MstParam = cmd.Parameters.Add("@BOMRecNo", Val(.Item("BOMRecNo")))
                End Select
                ' MstParam is whichever parameter the Select above added last, so for codes 5 and
                ' 6 it is @BOMRecNo that becomes the InputOutput Int, not @IssueNo.
                MstParam.Direction = ParameterDirection.InputOutput
                MstParam.SqlDbType = SqlDbType.Int
                ' For an edit, the stored number is read from BomRecNo for codes 5 and 6, or from
                ' BOMIssNo otherwise. BOMFabTrimUpdate then runs with flag 0 on it before the
                ' header is rewritten.
                If Not (Trim(.Item("OpType")) = "New") Then
                    If Val(ds.Tables(0).Rows(0).Item("Type")) = 5 Or Val(ds.Tables(0).Rows(0).Item("Type")) = 6 Then
                        lngBOMIssNo = Val(.Item("BomRecNo"))
                    Else
                        lngBOMIssNo = Val(.Item("BOMIssNo"))
                    End If
                    BOMFabTrimUpdate(lngBOMIssNo, Val(Trim(ds.Tables(0).Rows(0).Item("Type"))), 0)
                End If
                cmd.ExecuteNonQuery()

                ' A new document's number exists only after the header procedure runs. It comes
                ' back through the InputOutput parameter, and every detail row is keyed on it.
                If Trim(.Item("OpType")) = "New" Then
                    lngBOMIssNo = MstParam.Value
                End If
            End With
            dtDetail = ds.Tables(1)

            cmd = New SqlCommand
            MstParam = New SqlParameter
            cmd.Connection = SqlCon
            Select Case Trim(ds.Tables(0).Rows(0).Item("Type"))
                Case 1, 3
                    cmd.CommandText = "rBOMIssueDtlSave"
                Case 2, 4
                    cmd.CommandText = "rBOMRetDtlSave"
                Case 5, 6
                    cmd.CommandText = "rBOMRecDtlSave"
            End Select
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Transaction = sqlTran

            ' One command is reused for every row. Parameters are rebuilt per row and cleared
            ' after each execute, since adding a name twice would fail.
            For i = 0 To dtDetail.Rows.Count - 1
                With ds.Tables(0).Rows(0)
                    Select Case Val(Trim(ds.Tables(0).Rows(0).Item("Type")))
                        Case 1, 3
                            MstParam = cmd.Parameters.Add("@BOMIssNo", Val(lngBOMIssNo))
                        Case 2, 4
                            MstParam = cmd.Parameters.Add("@BOMRetNo", Val(lngBOMIssNo))
                        Case 5, 6
                            MstParam = cmd.Parameters.Add("@BOMRecNo", Val(lngBOMIssNo))
                    End Select
                End With
                With dtDetail.Rows(i)
                    MstParam = cmd.Parameters.Add("@SlNo", Val(.Item("SlNo")))
                    MstParam = cmd.Parameters.Add("@nQty", Val(.Item("nQty")))
                    MstParam = cmd.Parameters.Add("@ItemId", Val(.Item("ItemId")))
                    MstParam = cmd.Parameters.Add("@SpNo", Val(.Item("SpNo")))

                End With

                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' Flag 1 runs once after all rows, for new and edited documents alike. Inside sqlTran
            ' it commits or rolls back with them.
            BOMFabTrimUpdate(lngBOMIssNo, Val(Trim(ds.Tables(0).Rows(0).Item("Type"))), 1)
            BOMIssueRetSave = lngBOMIssNo
            sqlTran.Commit()
        Catch eSql As SqlException
            ' Rollback also undoes any BOMFabTrimUpdate work because it shares sqlTran.
            sqlTran.Rollback()
            BOMIssueRetSave = eSql.Message
        Finally
            MstParam = Nothing
            cmd = Nothing
            ' sqlTran is a shared field, so it is cleared here so that later calls on this
            ' instance do not pick up a finished transaction.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


    Public Function BOMFabTrimUpdate(ByVal lngSplNo As Long, ByVal TransType As Int16, ByVal Type As Int16) As String
        Dim Cmd As SqlCommand
        Dim MstParam As SqlParameter
        Dim eSql As SqlException
        Try
            Cmd = New SqlCommand
            MstParam = New SqlParameter
            With Cmd
                .Connection = SqlCon
                Select Case TransType
                    Case 1
                        .CommandText = "rBOMFabIssueUpdate"
                    Case 2
                        .CommandText = "rBOMFabRetUpdate"
                    Case 3
                        .CommandText = "rBOMTrimIssueUpdate"
                    Case 4
                        .CommandText = "rBOMTrimRetUpdate"
                    Case 5
                        .CommandText = "rBOMFabRecUpdate"
                    Case 6
                        .CommandText = "rBOMTrimRecUpdate"
                End Select
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            MstParam = Cmd.Parameters.Add("@SplNo", Val(lngSplNo))
            MstParam = Cmd.Parameters.Add("@Type", Val(Type))
            Cmd.ExecuteNonQuery()
        Catch eSql
            ' The exception is rethrown, so the caller's own Catch decides whether to roll back
            ' and which message to return.
            BOMFabTrimUpdate = eSql.Message
            Throw
        Finally
            MstParam = Nothing
            Cmd = Nothing
        End Try
    End Function

    <WebMethod(Description:="Bom Rec Delete")> _
    Public Function KBomRecDel(ByVal lngRecNo As Long, ByVal StrType As Long) As String
        Dim Cmd As SqlCommand
        Dim MstParam As SqlParameter = New SqlParameter
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            Cmd = New SqlCommand
            MstParam = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "KBomRecDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The flag 0 update runs before the delete in the same transaction, so either both
            ' persist or neither does.
            BOMFabTrimUpdate(Val(lngRecNo), Val(StrType), 0)
            MstParam = Cmd.Parameters.Add("@BomRecNo", Val(lngRecNo))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            Cmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch eSql As SqlException
            sqlTran.Rollback()
            KBomRecDel = eSql.Message
        Finally
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Bom Rec Delete")> _
    Public Function KBomIssDel(ByVal lngIssueNo As Long, ByVal StrType As Long) As String
        Dim Cmd As SqlCommand
        Dim MstParam As SqlParameter = New SqlParameter
        MakeConnect()
        Try
            Cmd = New SqlCommand
            MstParam = New SqlParameter
            With Cmd
                .Connection = SqlCon
                .CommandText = "KBomIssDel"
                .CommandType = CommandType.StoredProcedure
            End With
            BOMFabTrimUpdate(Val(lngIssueNo), Val(StrType), 0)
            MstParam = Cmd.Parameters.Add("@BomIssNo", Val(lngIssueNo))
            MstParam = Cmd.Parameters.Add("@Type", Val(StrType))
            SqlDataAdap = New SqlDataAdapter(Cmd)
            Cmd.ExecuteNonQuery()
        Catch eSql As SqlException
            KBomIssDel = eSql.Message
        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="BOM Transactions Delete")> _
    Public Function BOMTransactionDelete(ByVal XmlDoc As XmlDocument) As String
        Dim Cmd As SqlCommand
        Dim MstParam As SqlParameter = New SqlParameter
        Dim ds As New DataSet
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction
        Try
            ds = RetDataSet(XmlDoc)
            With ds.Tables(0).Rows(0)
                BOMFabTrimUpdate(Val(.Item("BOMIssNo")), Val(.Item("Type")), 0)
            End With
            Cmd = New SqlCommand
            MstParam = New SqlParameter
            Cmd.Connection = SqlCon
            Select Case Val(ds.Tables(0).Rows(0).Item("Type"))
                Case 1, 3
                    Cmd.CommandText = "rBOMIssueDelete"
                Case 2, 4
                    Cmd.CommandText = "rBOMRetDelete"
                Case 5, 6
                    Cmd.CommandText = "rBOMRecDelete"
            End Select
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.Transaction = sqlTran

            With ds.Tables(0).Rows(0)
                ' Every family's delete receives the number from the BOMIssNo column as @SplNo,
                ' including receipts, whose save path reads BomRecNo instead.
                MstParam = Cmd.Parameters.Add("@SplNo", Val(.Item("BOMIssNo")))
            End With
            Cmd.ExecuteNonQuery()
            sqlTran.Commit()

        Catch eSql As SqlException
            sqlTran.Rollback()
            BOMTransactionDelete = eSql.Message
        Finally
            MstParam = Nothing
            Cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Woven Report"
    <WebMethod(Description:="Bom Print")> _
    Public Function BomPrint(ByVal lngNo As Long, ByVal Type As Long) As XmlDocument
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet("Details")
        Dim oParam As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "KBomPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            oParam = cmd.Parameters.Add("@lngNo", Val(lngNo))
            oParam = cmd.Parameters.Add("@Type", Val(Type))
            da.SelectCommand = cmd
            da.Fill(ds)
            BomPrint = New XmlDocument
            BomPrint = GetXMLDoc(ds)
        Catch eSql As SqlException
            Debug.Write(eSql.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

    <WebMethod()> _
    Public Function sGetUserRights(ByVal UserID As Integer, ByVal Product As String) As XmlDocument
        Dim ds As New DataSet("Default")
        Dim da As New SqlDataAdapter
        Dim ParamM As New SqlParameter
        Dim cmd As New SqlCommand
        Try
            MakeConnect()
            With cmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sGetUserRights"
                .Connection = SqlCon
            End With
            ParamM = cmd.Parameters.Add("@UserID", UserID)
            ParamM = cmd.Parameters.Add("@Product", Product)
            da.SelectCommand = cmd
            da.Fill(ds)
            Return (GetXMLDoc(ds))
        Catch e As Exception
            Throw e
        Finally
            DisposeConnect()
        End Try
    End Function

End Class
