Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Page that approves a factory costing from query-string values, then copies that costing's final
''' factory price into work-order detail rates and LC request detail rows.
''' </summary>
Public Class ApprovalHandler
    Inherits System.Web.UI.Page
    Private sqlConString As String
    ''' <summary>
    ''' Shared connection. Page_Load opens it, each update method closes it after running its
    ''' command, and DisposeConnect sets it to Nothing. So every method after the first has to
    ''' reopen it.
    ''' </summary>
    Private SqlCon As SqlConnection
    ''' <summary>
    ''' Transaction holder, used only by updateapproval.
    ''' </summary>
    Dim sqlTran As SqlTransaction


    ''' <summary>
    ''' Runs the approval chain only when TrasactionId is present. The Finally releases the
    ''' connection whether or not the updates throw.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Label1.Text = "hello world"
        SqlCon = New SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCon.Open()
        Try
        Dim TransId As String
        Dim UserDate As String
        Dim UserId As String
        ' A missing query-string key yields Nothing, which VB compares as equal to "", so an
        ' absent TrasactionId skips every update.
        If Request.QueryString("TrasactionId") <> "" Then
            TransId = Request.QueryString("TrasactionId").ToString()

            If Request.QueryString("UserId") <> "" Then
                UserId = Request.QueryString("UserId").ToString()
            End If


            If Request.QueryString("UserDate") <> "" Then
                UserDate = Request.QueryString("UserDate").ToString()
            End If

            ' A missing UserId stays Nothing and Convert.ToInt64 turns it into 0, while a missing
            ' UserDate stays Nothing and reaches the command as NULL. The Long results are
            ' narrowed to Integer parameters, so ids outside the Int32 range throw
            ' OverflowException, and non-numeric text throws FormatException.
            Getupdatestatus(Convert.ToInt64(TransId), Convert.ToInt64(UserId), Convert.ToString(UserDate))

        End If
        Finally
            DisposeConnect()
        End Try
    End Sub

    ''' <summary>
    ''' Sets Approved to 'Y' and stamps the approver id and date on the costing whose CostNo equals
    ''' transId. It returns the rows changed, which Getupdatestatus uses to decide on the success
    ''' message. It expects SqlCon open and leaves it closed.
    ''' </summary>
    Private Function UpdateFactoryCosting(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String) As Integer
        Dim RowsAffected As Integer = 0
        Dim txtName As String = "update tblFactoryCostHdr set Approved ='Y', App_UserId=@txtUserId ,AppDt=@txtUserDate where CostNo=@txt_name"
        Dim insertCommand As New SqlCommand(txtName, SqlCon)
        insertCommand.Parameters.AddWithValue("@txt_name", transId)
        insertCommand.Parameters.AddWithValue("@txtUserId", UserId)
        insertCommand.Parameters.AddWithValue("@txtUserDate", UserDate)
        ' A parameter whose value is Nothing is not sent to SQL Server, so replacing it with
        ' DBNull stores NULL instead. For example, with no UserDate in the query string, AppDt
        ' becomes NULL.
        For Each param As SqlParameter In insertCommand.Parameters
            If (param.Value Is Nothing) Then
                param.Value = DBNull.Value
            End If
        Next

        RowsAffected = insertCommand.ExecuteNonQuery()
        ' Closing here is why UpdateFOS and UpdateLCRequest reopen the connection.
        SqlCon.Close()
        Return RowsAffected
    End Function

    Private Function UpdateFOS(ByVal transId As Integer) As Integer
        ' Reopened because UpdateFactoryCosting closed it.
        SqlCon.Open()

        Dim RowsAffected As Integer

        Dim txtName As String
        ' The subquery rounds FinFactoryPrice to two decimals and falls back to 0 when it is NULL,
        ' so 12.345 becomes 12.35. Work-order headers join order headers on Ipono, order headers
        ' join pre-costs on F_CostNO, and pre-costs join factory costs on Ref_CostNo, limited to
        ' CostNo = transId.
        txtName = " Update tblWoDtl set Rate=(Select isnull(ROUND( F.FinFactoryPrice,2),0) as FinFactoryPrice from  tblOrderDtl as O,tblOrderHdr as H ,tblPreCostHdr as P Left Outer Join tblFactoryCostHdr as F on (P.CostSno = F.Ref_CostNo)" & _
            " Where O.Ipono = H.Ipono And H.F_CostNO = P.CostNO and F.CostNo=@txt_name" & _
            " Group by F.FinFactoryPrice,P.CostNo) from tblWoHdr as W  Left Outer Join tblWoDtl as WD on (W.WoNo=WD.WoNo), " & _
            "tblOrderDtl as O,tblOrderHdr as H ,tblPreCostHdr as P Left Outer Join tblFactoryCostHdr as F on (P.CostSno = F.Ref_CostNo)" & _
            "  Where O.Ipono = H.Ipono And H.F_CostNO = P.CostNO   and W.Ipono = H.Ipono and F.CostNo=@txt_name"

        Dim insertCommand As New SqlCommand(txtName, SqlCon)
        insertCommand.Parameters.AddWithValue("@txt_name", transId)
        For Each param As SqlParameter In insertCommand.Parameters
            If (param.Value Is Nothing) Then
                param.Value = DBNull.Value
            End If
        Next

        insertCommand.ExecuteNonQuery()
        SqlCon.Close()

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Writes the approved costing's FinFactoryPrice into FactoryFOB of the LC request detail rows
    ''' reached through order detail, order header and pre-cost.
    ''' </summary>
    Private Function UpdateLCRequest(ByVal transId As Integer) As Integer
        SqlCon.Open()

        Dim RowsAffected As Integer

        Dim txtName As String
        ' The WHERE filter on fh.CostNo drops rows with no matching factory costing, so only LC
        ' details linked to this costing change despite the left joins.
        txtName = " update tblLCRequestDtl set FactoryFOB = fh.FinFactoryPrice " & _
                  " from tblLCRequestDtl as Ld left outer join tblorderdtl as od" & _
                  " on  od.OrderId=Ld.OrderId left outer join tblorderhdr as oh" & _
                  " on od.IpoNo=oh.IpoNo left outer join tblPreCostHdr as ph" & _
                  " on oh.F_CostNO=ph.CostNo left outer join tblfactoryCostHdr as fh" & _
                  " on ph.CostsNo= fh.Ref_CostNo   where  fh.CostNo=@txt_name"

        Dim insertCommand As New SqlCommand(txtName, SqlCon)
        insertCommand.Parameters.AddWithValue("@txt_name", transId)
        For Each param As SqlParameter In insertCommand.Parameters
            If (param.Value Is Nothing) Then
                param.Value = DBNull.Value
            End If
        Next

        insertCommand.ExecuteNonQuery()
        SqlCon.Close()

        Return RowsAffected
    End Function

    ''' <summary>
    ''' Runs an approval update for one fixed CostNo inside a transaction begun on the shared
    ''' connection and returns the rows changed. It closes the connection itself and then calls
    ''' DisposeConnect.
    ''' </summary>
    Private Function updateapproval(ByVal transId As Integer) As Integer
        Dim returnValue As Integer

        Try
            Dim sqlpara As New SqlParameter()
            Dim Query As String

            Dim TrnNo As Long
            Dim RowsAffect As Integer = 0
            sqlTran = SqlCon.BeginTransaction()
            Dim sqlCmd As New SqlCommand()

            Dim sqlPar As New SqlParameter()

            Query = "update tblFactoryCostHdr set Approved ='Y' where CostNo=28120"

            Using SqlComm As New SqlCommand(Query, SqlCon, sqlTran)


                SqlComm.CommandType = CommandType.Text


                RowsAffect = SqlComm.ExecuteNonQuery()
                SqlCon.Close()
            End Using
            returnValue = RowsAffect
        Catch SqlEX As SqlException
            returnValue = SqlEX.Message
        Finally
            DisposeConnect()
        End Try
        Return returnValue

    End Function
    ''' <summary>
    ''' Any exception is swallowed, including when SqlCon is already Nothing, so calling it twice
    ''' does not throw.
    ''' </summary>
    Public Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the approval first, then the work-order rate copy, then the LC price copy, each
    ''' reopening the connection the previous one closed. The price copies run whatever the approval
    ''' returns, and only the success message depends on it.
    ''' </summary>
    Private Sub Getupdatestatus(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String)

        Dim rowsAffect As Integer
        rowsAffect = 0
        rowsAffect = UpdateFactoryCosting(transId, UserId, UserDate)
        UpdateFOS(transId)
        UpdateLCRequest(transId)
        If rowsAffect > 0 Then
            Session("targetmessage") = "Factroy costing Approved Successfully"
        End If
        ' Passing False returns control to Page_Load without a thread abort, so its Finally runs
        ' normally.
        Response.Redirect("MailMessage.aspx", False)

    End Sub


End Class
