Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Unit Of Measurement"
    ''' <summary>
    ''' Saves one unit-of-measurement record by passing the first row of table tblUOMMst to the
    ''' RUOMMstSave stored procedure inside a transaction. On success no return value is assigned,
    ''' so the caller receives Nothing. A SqlException is rolled back and its message returned
    ''' instead, and that is how callers tell failure from success.
    ''' </summary>
    <WebMethod(Description:="UOM Master Save")> _
    Public Function rUOMSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet
        ' RetDataSet turns the posted XML into a DataSet. It is called before the Try, so anything
        ' it throws reaches the caller without touching the connection.
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            ' sqlTran and SqlCon are class-level fields used by every method here. MakeConnect
            ' must leave SqlCon open, because BeginTransaction fails on a closed connection.
            sqlTran = SqlCon.BeginTransaction()
            ' The guard only checks that some table arrived. The table must still be named
            ' tblUOMMst and hold at least one row, and only that first row is sent. With no tables
            ' at all, the empty transaction is simply committed.
            If ds.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                Param = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "RUOMMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("tblUOMMst").Rows(0)
                    ' Val parses the leading number of the text and yields a Double, so "12" and
                    ' "12abc" both send 12 and an empty string sends 0. The parameter type is
                    ' inferred from that Double.
                    Param = sqlComm.Parameters.Add("@UOMId", Val(.Item("UOMId")))
                    Param = sqlComm.Parameters.Add("@UOMCode", Trim(.Item("UOMCode")))
                    Param = sqlComm.Parameters.Add("@UOMDesc", Trim(.Item("UOMDesc")))
                    Param = sqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlComm.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch sqlExec As SqlException
            ' Only SqlException is caught here. Any other exception leaves through the Finally
            ' block without an explicit rollback call and propagates to the web service caller.
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            ' Finally runs on both success and failure. It clears the shared transaction field and
            ' calls DisposeConnect, so the next call starts again from MakeConnect.
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as rUOMSave for categories. The first row of tblCatMst goes to
    ''' RCategoryMstSave with its id, description and OpType. Success returns Nothing, while a
    ''' SqlException returns its message.
    ''' </summary>
    <WebMethod(Description:="Category Master Save")> _
    Public Function rCatSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                Param = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "RCategoryMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("tblCatMst").Rows(0)
                    Param = sqlComm.Parameters.Add("@CatId", Val(.Item("CatId")))
                    Param = sqlComm.Parameters.Add("@CatDesc", Trim(.Item("CatDesc")))
                    Param = sqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlComm.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one unit of measurement by id through rUOMDelete in its own transaction. The integer
    ''' id passes through Val and so reaches the procedure as a Double, for example 7 becomes 7.0.
    ''' </summary>
    <WebMethod(Description:="UOM Master Delete")> _
    Public Function rUOMDelete(ByVal intUOMId As Integer) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlComm = New SqlCommand
            Param = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "rUOMDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = sqlComm.Parameters.Add("@UOMId", Val(intUOMId))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Cat Master Delete")> _
    Public Function rCatDelete(ByVal intUOMId As Integer) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlComm = New SqlCommand
            Param = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "rCatDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = sqlComm.Parameters.Add("@CatId", Val(intUOMId))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves one unit conversion rule through R_UOMConvertMstSave, linking a base unit id and a
    ''' target unit id with an operator text and a numeric value. Only the first row of
    ''' tblUOMConvertMst is used.
    ''' </summary>
    <WebMethod(Description:="UOM Converter Save")> _
    Public Function rUOMConvSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                Param = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "R_UOMConvertMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("tblUOMConvertMst").Rows(0)
                    Param = sqlComm.Parameters.Add("@UOMConverterId", Val(.Item("UOMConverterId")))
                    Param = sqlComm.Parameters.Add("@Base_UOMID", Val(.Item("Base_UOMID")))
                    Param = sqlComm.Parameters.Add("@Target_UOMId", Val(.Item("Target_UOMId")))
                    Param = sqlComm.Parameters.Add("@ToConvertOpr", Trim(.Item("ToConvertOpr")))
                    ' Val always reads a period as the decimal point and stops at the first other
                    ' character. So "2.5" sends 2.5 while "2,5" sends 2, which means this value's
                    ' text must use a period.
                    Param = sqlComm.Parameters.Add("@ToConvertValue", Val(.Item("ToConvertValue")))
                    Param = sqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlComm.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one conversion rule by its id through rUOMConvDelete. It returns Nothing on success,
    ''' or the SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:="UOM Converter Delete")> _
    Public Function rUOMConvDelete(ByVal IntUOMConverterId As Integer) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlComm = New SqlCommand
            Param = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandText = "rUOMConvDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = sqlComm.Parameters.Add("@UOMConverterId", Val(IntUOMConverterId))
            SqlDataAdap = New SqlDataAdapter(sqlComm)
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlExec As SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Common Chat Message Alert"
    ''' <summary>
    ''' Inserts every row of tblalertmsg as a message through ProcChatInsert, all inside one
    ''' transaction. A failure on any row undoes the rows already inserted: with four rows and an
    ''' error on the third, none of the four remain.
    ''' </summary>
    <WebMethod(Description:="Alert Message Save")> _
    Public Function ChartMsgInsert(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet("tblalertmsg")
        ' The named DataSet built on the line above is discarded here; only the DataSet returned
        ' by RetDataSet is used.
        ds = RetDataSet(xmlDoc)
        ' Unlike the master saves, connecting and starting the transaction happen before the Try.
        ' A failure there skips the Finally block, so this method does not call DisposeConnect for
        ' it.
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If ds.Tables.Count <> 0 Then
                ' Each row gets its own new command, so parameters added for earlier rows never
                ' carry over into later calls.
                For cnt_Chat As Integer = 0 To ds.Tables("tblalertmsg").Rows.Count - 1
                    sqlComm = New SqlCommand
                    Param = New SqlParameter
                    With sqlComm
                        .Connection = SqlCon
                        .CommandText = "ProcChatInsert"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    Dim Cnt_Inst As Integer = 1
                    With ds.Tables("tblalertmsg").Rows(cnt_Chat)
                        ' UserId goes through Trim and is sent as text, while FromUserId goes
                        ' through Val and is sent as a number.
                        Param = sqlComm.Parameters.Add("@UserId", Trim(.Item("UserId")))
                        Param = sqlComm.Parameters.Add("@FromUserId", Val(.Item("FromUserId")))
                        Param = sqlComm.Parameters.Add("@Msg", Trim(.Item("Msg")))
                        sqlComm.ExecuteNonQuery()
                    End With
                Next
            End If
            sqlTran.Commit()
        Catch sqlExec As SqlClient.SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlComm = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Alert Message Save")> _
    Public Function KAlertMessageSend(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ParamAlertId As SqlParameter
        Dim AltertId As Long
        Dim ds As New DataSet("tblalertmsg")
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = SqlCon.BeginTransaction()
        Try
            If ds.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                Param = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "kAlertHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("tblalertmsg").Rows(0)
                    Dim cnt_Inst As Integer = 1
                    ' @AltertId is an Int parameter with InputOutput direction, seeded with 1.
                    ' Whatever value kAlertHdrSave leaves in it after execution becomes the id
                    ' used for every detail row.
                    ParamAlertId = sqlComm.Parameters.Add("@AltertId", cnt_Inst)
                    ParamAlertId.Direction = ParameterDirection.InputOutput
                    ParamAlertId.SqlDbType = SqlDbType.Int
                    Param = sqlComm.Parameters.Add("@AlMsg", Trim(.Item("AlertMsg")))
                    Param = sqlComm.Parameters.Add("@AlPriority", Val(.Item("Alertpriority")))
                    Param = sqlComm.Parameters.Add("@AlCrBy", Val(.Item("AlertCrby")))
                    Param = sqlComm.Parameters.Add("@AlSubj", Trim(.Item("AlertSubj")))
                    Param = sqlComm.Parameters.Add("@AlLifeTime", Val(.Item("AlertLifeTime")))
                    Param = sqlComm.Parameters.Add("@PAlertId", Val(.Item("PAlertId")))
                    sqlComm.ExecuteNonQuery()
                    ' The value is read only after ExecuteNonQuery returns; reading it earlier
                    ' would give the seed value 1.
                    AltertId = ParamAlertId.Value
                End With
                ' Recipients are optional. With no detail table, or an empty one, only the header
                ' is saved and committed.
                If ds.Tables.Contains("tblalertmsgDtl") AndAlso ds.Tables("tblalertmsgDtl").Rows.Count <> 0 Then
                    With ds.Tables("tblalertmsgDtl")
                        For cnt As Integer = 0 To .Rows.Count - 1
                            sqlComm = New SqlCommand
                            Param = New SqlParameter
                            sqlComm.Connection = SqlCon
                            sqlComm.CommandText = "kAlertDtlsave"
                            sqlComm.CommandType = CommandType.StoredProcedure
                            sqlComm.Transaction = sqlTran
                            ' For example, if the header call leaves 57 in @AltertId and the
                            ' detail table has three users, three kAlertDtlsave calls each receive
                            ' @AltertId 57 plus one UserId.
                            Param = sqlComm.Parameters.Add("@AltertId", Val(AltertId))
                            Param = sqlComm.Parameters.Add("@UserId", Val(.Rows(cnt)("UserId")))
                            sqlComm.ExecuteNonQuery()
                        Next
                    End With
                End If
            End If
            ' The id is assigned before Commit, so if Commit raises a SqlException, the Return in
            ' the Catch replaces it with the error message. When no tables arrived, AltertId is
            ' still 0 and the function returns "0".
            KAlertMessageSend = AltertId
            sqlTran.Commit()
        Catch sqlExec As SqlClient.SqlException
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            sqlComm = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region
#Region "Customersize"
    ''' <summary>
    ''' Saves every row of tblSizeMst through HSizeMstSave in one transaction. Each row carries its
    ''' size text, id, serial number and OpType.
    ''' </summary>
    <WebMethod(Description:="Size Master Save")> _
    Public Function bSizeSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlComm As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet
        Dim cnt As Long
        ds = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' Unlike the single-row saves, this checks for the named table and a non-empty row
            ' set. An XML document without size rows therefore just commits an empty transaction.
            If ds.Tables.Contains("tblSizeMst") AndAlso ds.Tables("tblSizeMst").Rows.Count <> 0 Then
                With ds.Tables("tblSizeMst")
                    ' Each row gets a fresh command joined to the shared transaction, so every
                    ' execution belongs to the same unit of work.
                    For cnt = 0 To .Rows.Count - 1
                        sqlComm = New SqlCommand
                        Param = New SqlParameter
                        sqlComm.Connection = SqlCon
                        sqlComm.CommandText = "HSizeMstSave"
                        sqlComm.CommandType = CommandType.StoredProcedure
                        sqlComm.Transaction = sqlTran
                        Param = sqlComm.Parameters.Add("@Sizes", Trim(.Rows(cnt)("Sizes")))
                        Param = sqlComm.Parameters.Add("@SizeId", Val(.Rows(cnt)("SizeId")))
                        Param = sqlComm.Parameters.Add("@SizeSlNo", Val(.Rows(cnt)("SizeSlNo")))
                        Param = sqlComm.Parameters.Add("@OpType", Trim(.Rows(cnt)("OpType")))
                        sqlComm.ExecuteNonQuery()
                    Next
                End With
            End If
            ' Committing once after the loop keeps the batch all-or-nothing. If the third of five
            ' rows fails, the Catch rolls back the first two as well.
            sqlTran.Commit()
        Catch sqlExec As SqlClient.SqlException
            ' As in the other saves, success leaves the return value unset, so the caller receives
            ' Nothing. Only a SqlException yields a message string.
            sqlTran.Rollback()
            Return sqlExec.Message
        Finally
            Param = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

End Class
