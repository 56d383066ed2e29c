Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Page that performs only the costing approval update, without copying prices into work orders or
''' LC requests.
''' </summary>
Public Class ApprovalHandlerFactoryCosting
    Inherits System.Web.UI.Page
    Private sqlConString As String
    ''' <summary>
    ''' Opened in Page_Load, closed by UpdateFactoryCosting and set to Nothing by DisposeConnect.
    ''' </summary>
    Private SqlCon As SqlConnection
    Dim sqlTran As SqlTransaction


    ''' <summary>
    ''' Updates happen only when TrasactionId is present, since a missing key compares equal to "".
    ''' The Finally releases the connection even if an update throws.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Label3.Text = "hello world"
        SqlCon = New SqlConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        SqlCon.Open()
        Dim TransId As String
        Dim UserDate As String
        Dim UserId As String


        Try
        If Request.QueryString("TrasactionId") <> "" Then
            TransId = Request.QueryString("TrasactionId").ToString()

            If Request.QueryString("UserId") <> "" Then
                UserId = Request.QueryString("UserId").ToString()
            End If


            If Request.QueryString("UserDate") <> "" Then
                UserDate = Request.QueryString("UserDate").ToString()
            End If

            ' A missing UserId becomes 0 and a missing UserDate becomes NULL. Narrowing the Long
            ' values to Integer parameters throws OverflowException outside the Int32 range, and
            ' non-numeric text throws FormatException.
            Getupdatestatus(Convert.ToInt64(TransId), Convert.ToInt64(UserId), Convert.ToString(UserDate))

        End If
        Finally
            DisposeConnect()
        End Try
    End Sub

    ''' <summary>
    ''' Approves CostNo = transId with the approver id and date and returns the rows changed. It
    ''' needs SqlCon open and leaves it closed.
    ''' </summary>
    Private Function UpdateFactoryCosting(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String) As Integer

        Dim RowsAffected As Integer = 0
        Dim txtName As String = "update tblFactoryCostHdr set Approved ='Y' , App_UserId=@txtUserId ,AppDt=@txtUserDate where CostNo=@txt_name"

        Dim insertCommand As New SqlCommand(txtName, SqlCon)
        insertCommand.Parameters.AddWithValue("@txt_name", transId)
        insertCommand.Parameters.AddWithValue("@txtUserId", UserId)
        insertCommand.Parameters.AddWithValue("@txtUserDate", UserDate)
        ' A Nothing value would not be sent to SQL Server, so DBNull makes the column NULL
        ' instead.
        For Each param As SqlParameter In insertCommand.Parameters
            If (param.Value Is Nothing) Then
                param.Value = DBNull.Value
            End If
        Next

        RowsAffected = insertCommand.ExecuteNonQuery()
        SqlCon.Close()
        Return RowsAffected
    End Function
    ''' <summary>
    ''' Runs an approval update for one fixed CostNo in a transaction on the shared connection, then
    ''' closes the connection and calls DisposeConnect.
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
    ''' Swallows exceptions, so calling it when SqlCon is already Nothing does not throw.
    ''' </summary>
    Public Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the session success message only when at least one costing row changed, then redirects.
    ''' Passing False lets Page_Load's Finally run without a thread abort.
    ''' </summary>
    Private Sub Getupdatestatus(ByVal transId As Integer, ByVal UserId As Integer, ByVal UserDate As String)

        Dim rowsAffect As Integer
        rowsAffect = 0
        rowsAffect = UpdateFactoryCosting(transId, UserId, UserDate)

        If rowsAffect > 0 Then
            Session("targetmessage") = "Factroy costing Approved Successfully"
        End If

        Response.Redirect("MailMessage.aspx", False)

    End Sub


End Class
