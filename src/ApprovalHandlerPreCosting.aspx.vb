Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Microsoft.VisualBasic

Public Class ApprovalHandlerPreCosting
    Inherits System.Web.UI.Page

    Private sqlConStrings As String

    Private SqlCons As SqlConnection
    Private sqlTrans As SqlTransaction
    ' One approval at a time copies its pre-costing: the copy numbers its header from Max(CostSno) and finds it again by Max(CostNo).
    Private Shared ReadOnly FactoryCostCopyLock As New Object

    ''' <summary>
    ''' Handles each page load: opens SqlCons from the "ConnectionString" app setting, runs the
    ''' approval only when a TrasactionId is supplied, and in every case leaves DisposeConnects in
    ''' the Finally block to close and drop the connection, even after an exception.
    ''' </summary>
    Protected Sub Page_Loads(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Label2.Text = "hello world"
        ' The connection is opened here because UpdatePreCostings runs first and does not open it
        ' itself; each later copy helper reopens it after the previous helper has closed it.
        SqlCons = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCons.Open()
        Try
        Dim TrasactionId As String
        Dim UserDate As String
        Dim UserId As String

        ' A missing key makes QueryString return Nothing, and VB treats Nothing as equal to "", so
        ' an absent TrasactionId behaves like an empty one and nothing but the cleanup runs.
        If Request.QueryString("TrasactionId") <> "" Then
            TrasactionId = Request.QueryString("TrasactionId").ToString
            If Request.QueryString("UserId") <> "" Then
                UserId = Request.QueryString("UserId").ToString
            End If
            If Request.QueryString("UserDate") <> "" Then
                UserDate = Request.QueryString("UserDate").ToString
            End If


            ' A missing UserId leaves the variable Nothing, which Convert.ToInt64 turns into 0. A
            ' missing UserDate stays Nothing and is later stored as NULL. Non-numeric text throws
            ' a FormatException, and a value beyond the Int32 range makes CInt throw an
            ' OverflowException; in both cases the Finally block still runs.
            Getupdatestatuss(CInt(Convert.ToInt64(TrasactionId)), CInt(Convert.ToInt64(UserId)), Convert.ToString(UserDate))

        End If
        Finally
            DisposeConnects()
        End Try

    End Sub

    ''' <summary>
    ''' Marks one pre-costing header approved by CostNo and records the approver and date. It
    ''' returns the number of rows changed, which is 0 when no header matches. It needs SqlCons to
    ''' be already open and closes it when done.
    ''' </summary>
    Private Function UpdatePreCostings(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String) As Integer

        Dim result As Integer = 0

        Dim strInsertQuery As String


        strInsertQuery = "update tblPreCostHdr set AppFlag ='Y' , App_UserId=@txtUserId ,AppDt=@txtUserDate where CostNo=@txt_name"

        Dim InsertCommand As SqlCommand = New SqlCommand(strInsertQuery, SqlCons)
        InsertCommand.Parameters.AddWithValue("@txt_name", transId)
        InsertCommand.Parameters.AddWithValue("@txtUserId", UserId)
        InsertCommand.Parameters.AddWithValue("@txtUserDate", UserDate)

        ' ADO.NET treats a parameter whose Value is Nothing as not supplied, so Nothing is swapped
        ' for DBNull to send SQL NULL instead; with UserDate absent, AppDt becomes NULL.
        For Each parameter As SqlParameter In InsertCommand.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next

        result = InsertCommand.ExecuteNonQuery()
        SqlCons.Close()
        Return result

    End Function

    ''' <summary>
    ''' Copies the pre-costing header into tblFactoryCostHdr. The new CostSno is the current maximum
    ''' plus one (a maximum of 41 gives 42, and an empty table gives 1). Ref_CostNo takes the source
    ''' row's CostSno, FinFactoryPrice starts at 0 and Approved at 'N'. If no pre-costing row has
    ''' this CostNo, nothing is inserted.
    ''' </summary>
    Private Function UpdatePreCostinFactHdr(ByVal transId As Integer) As Integer
        Dim result As Integer
        SqlCons.Open()
        Dim sqlcmd As SqlCommand
        Dim query As String


        query = " INSERT INTO tblFactoryCostHdr (CostSno,CostDt,EnqNo,EnqDt,CostSize,OrderType,GarmentId,SeasonId,BuyerId,Curr,ArrivedPrice_Factory,TargetPrice_Factory,ArrivedPrice_Buyer,TargetPrice_Buyer,OrderNo,Style,FabricCost,TrimCost,ProcessCost,ProfitPer,Profit,Qty,Qty_UOMId,Fabric,Status,WithGSP,Merch_UserId,FinYear,Fabric_AllowPer,Group1_FGTotal,Group2_FGTotal,Group3_FGTotal,Group4_FGTotal,Group1_FNTotal,Group2_FNTotal,Group3_FNTotal,Group4_FNTotal,Trims_GTotal,Trims_NTotal,Trims_AllowPer,Process_GTotal, Process_NTotal,Process_AllowPer,Created_UserId,Created_Date,Modify_UserId,Modify_Date,AdjOper,AdjValue,Amended,cnfGroup,ImageId,DivId,Ref_CostNo,CompanyId,FinFactoryPrice,Approved,FactoryNameId) SELECT ( select  isnull(Max(CostSno),0)+1 as CostSno from tblFactoryCostHdr)  as CostSno ,CostDt,EnqNo,EnqDt,CostSize,OrderType,GarmentId,SeasonId,BuyerId,Curr,ArrivedPrice_Factory,TargetPrice_Factory,ArrivedPrice_Buyer,TargetPrice_Buyer,OrderNo,Style,FabricCost,TrimCost,ProcessCost,ProfitPer,Profit,Qty,Qty_UOMId,Fabric,Status,WithGSP,Merch_UserId,FinYear,Fabric_AllowPer, Group1_FGTotal,Group2_FGTotal,Group3_FGTotal,Group4_FGTotal,Group1_FNTotal,Group2_FNTotal, Group3_FNTotal,Group4_FNTotal,Trims_GTotal,Trims_NTotal,Trims_AllowPer,Process_GTotal, Process_NTotal,Process_AllowPer,Created_UserId,Created_Date,Modify_UserId,Modify_Date, AdjOper,AdjValue,Amended,CnfGroup,ImageId,DivId,CostSno,CompanyId,0 as FinFactoryPrice,'N' as Approved,FactoryNameId from tblPreCostHdr where CostNo=@txt_name"
        sqlcmd = New SqlCommand(query, SqlCons)
        sqlcmd.Parameters.AddWithValue("@txt_name", transId)

        For Each parameter As SqlParameter In sqlcmd.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next
        sqlcmd.ExecuteNonQuery()
        SqlCons.Close()

        Return result


    End Function

    ''' <summary>
    ''' Copies the fabric lines of the pre-costing and tags each with Max(CostNo) from
    ''' tblFactoryCostHdr, meant to be the header just inserted. It must therefore run after
    ''' UpdatePreCostinFactHdr and inside the same lock. On an empty header table the lines get
    ''' CostNo 0.
    ''' </summary>
    Private Function UpdatePreCostinFactFabDtls(ByVal transId As Integer) As Integer
        Dim result As Integer
        SqlCons.Open()
        Dim sqlcmd As SqlCommand
        Dim query As String


        query = " insert into tblFactoryCostFabricDtl(CostNo,FabId,Cons,Cons_UOMId,Rate,Rate_UOMId,Currc,Cost_Dzn,MainFabric,GroupList,Source,SupplierId,Remarks,FromQuasanix,StylishId,Slno) select (select  isnull(Max(CostNo),0) as CostNo  from tblFactoryCostHdr) as CostNo,FabId,Cons,Cons_UOMId,Rate,Rate_UOMId,Currc,Cost_Dzn,MainFabric, GroupList,Source,SupplierId,Remarks,FromQuasanix,StylishId,Slno from tblPreCostFabricDtl where CostNo=@txt_name"
        sqlcmd = New SqlCommand(query, SqlCons)
        sqlcmd.Parameters.AddWithValue("@txt_name", transId)

        For Each parameter As SqlParameter In sqlcmd.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next
        sqlcmd.ExecuteNonQuery()
        SqlCons.Close()

        Return result


    End Function
    ''' <summary>
    ''' Same pattern as the fabric copy, for trim lines: each copied row takes Max(CostNo) of
    ''' tblFactoryCostHdr, so it depends on the header insert having just run.
    ''' </summary>
    Private Function UpdatePreCostinFactTrimDtls(ByVal transId As Integer) As Integer
        Dim result As Integer
        SqlCons.Open()
        Dim sqlcmd As SqlCommand
        Dim query As String


        query = " insert into tblFactoryCostTrimDtl(CostNo,TrimId,Cons,Cons_UOMId,Rate,Rate_UOMId,Currc,Cost_Dzn,Source,SupplierId,Remarks,FromQuasanix,StylishId,Slno,GroupList) Select(select  isnull(Max(CostNo),0) as CostNo  from tblFactoryCostHdr) as CostNo,TrimId,Cons,Cons_UOMId,Rate,Rate_UOMId,Currc,Cost_Dzn,Source,SupplierId,Remarks,FromQuasanix,StylishId,Slno,GroupList from tblPreCostTrimDtl where CostNo=@txt_name"
        sqlcmd = New SqlCommand(query, SqlCons)
        sqlcmd.Parameters.AddWithValue("@txt_name", transId)

        For Each parameter As SqlParameter In sqlcmd.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next
        sqlcmd.ExecuteNonQuery()
        SqlCons.Close()

        Return result


    End Function

    ''' <summary>
    ''' Same pattern for process lines, linked to the newest factory header through Max(CostNo).
    ''' </summary>
    Private Function UpdatePreCostinFactProcessDtls(ByVal transId As Integer) As Integer
        Dim result As Integer
        SqlCons.Open()
        Dim sqlcmd As SqlCommand
        Dim query As String


        query = " insert into tblFactoryCostProcessDtl(CostNo,Process,ProdProcessId,Currc,Cost_Dzn,SupplierId,Remarks,FromQuasanix,StylishId,Slno,GroupList) Select (select  isnull(Max(CostNo),0) as CostNo  from tblFactoryCostHdr) as CostNo,Process,ProdProcessId,Currc,Cost_Dzn,SupplierId,Remarks,FromQuasanix,StylishId,Slno,GroupList  from tblPreCostProcessDtl where CostNo=@txt_name"
        sqlcmd = New SqlCommand(query, SqlCons)
        sqlcmd.Parameters.AddWithValue("@txt_name", transId)

        For Each parameter As SqlParameter In sqlcmd.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next
        sqlcmd.ExecuteNonQuery()
        SqlCons.Close()

        Return result


    End Function

    ''' <summary>
    ''' Same pattern for cost breakdown lines, the last of the four detail copies that follow the
    ''' header insert.
    ''' </summary>
    Private Function UpdatePreCostinFactBreakDownDtls(ByVal transId As Integer) As Integer
        Dim result As Integer
        SqlCons.Open()
        Dim sqlcmd As SqlCommand
        Dim query As String


        query = " insert into tblFactoryCostBreakDownDtl(CostNo,CostBreakDown,Currc,Group1,Group2,Group3,Group4,Cost_Break_Type,Slno) Select(select  isnull(Max(CostNo),0) as CostNo  from tblFactoryCostHdr)as CostNo,CostBreakDown,Currc,Group1,Group2,Group3,Group4,Cost_Break_Type,Slno from tblPreCostBreakDownDtl where CostNo=@txt_name"
        sqlcmd = New SqlCommand(query, SqlCons)
        sqlcmd.Parameters.AddWithValue("@txt_name", transId)

        For Each parameter As SqlParameter In sqlcmd.Parameters
            If parameter.Value Is Nothing Then
                parameter.Value = DBNull.Value
            End If
        Next
        sqlcmd.ExecuteNonQuery()
        SqlCons.Close()

        Return result


    End Function

    ''' <summary>
    ''' Runs one update that sets Approved to 'Y' on tblFactoryCostHdr, inside a transaction begun
    ''' on SqlCons. BeginTransaction needs that connection to be open when this is called. The
    ''' Finally block hands cleanup to DisposeConnects.
    ''' </summary>
    Private Function updateapprovals(ByVal transId As Integer) As Integer

        Try
            Dim sqlInsert As SqlParameter = New SqlParameter()
            Dim result As Integer = 0
            sqlTrans = SqlCons.BeginTransaction()
            Dim cmd As SqlCommand

            cmd = New SqlCommand()

            sqlInsert = New SqlParameter()
            Using InsertCommand As SqlCommand = New SqlCommand("update tblFactoryCostHdr set Approved ='Y' where CostNo=28120", SqlCons, sqlTrans)
                InsertCommand.CommandType = Data.CommandType.Text
                result = InsertCommand.ExecuteNonQuery()
                SqlCons.Close()

                Return result
            End Using

        Catch ex As SqlException
            Return CInt(ex.Message)

        Finally
            DisposeConnects()

        End Try

    End Function
    ''' <summary>
    ''' Closes SqlCons and drops the reference. Any exception is swallowed, so a second call after
    ''' the field is already Nothing does no harm.
    ''' </summary>
    Sub DisposeConnects()
        Try

            SqlCons.Close()
            SqlCons = Nothing

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the approval first, on the connection Page_Loads opened, and then the five copies in a
    ''' fixed order: header, then fabric, trim, process and breakdown details. The success message
    ''' depends only on the approval's row count: 0 rows sets no message, but the page still
    ''' redirects.
    ''' </summary>
    Private Sub Getupdatestatuss(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String)
        Dim resultss As Integer = UpdatePreCostings(transId, UserId, UserDate)
        ' Because the lock object is Shared, every request served by this application's process
        ' waits here in turn, so no other copy's header can become Max(CostNo) between the header
        ' insert and the detail inserts.
        SyncLock FactoryCostCopyLock
            Dim result As Integer = UpdatePreCostinFactHdr(transId)
            Dim fabric As Integer = UpdatePreCostinFactFabDtls(transId)
            Dim trim As Integer = UpdatePreCostinFactTrimDtls(transId)
            Dim Process As Integer = UpdatePreCostinFactProcessDtls(transId)
            Dim BreakDown As Integer = UpdatePreCostinFactBreakDownDtls(transId)
        End SyncLock

        If resultss > 0 Then

            Session("targetmessage") = "Pre costing Approved Successfully"
        End If

        ' Passing False ends the response without throwing ThreadAbortException, so control
        ' returns normally and the Finally block in Page_Loads still closes the connection.
        Response.Redirect("MailMessage.aspx", False)
    End Sub

End Class
