Option Strict Off
Imports System.xml
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Contexts
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.SqlServer.Server
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Deletes one division through the rDivisionDel procedure inside a transaction held in the
    ''' class-level sqlTran field. It returns Nothing when the procedure succeeds and the server's
    ''' message text when a SqlException is raised, so a result that is not Nothing means failure.
    ''' Other exception types are not caught: they leave the method after the Finally block has run.
    ''' </summary>
    <WebMethod(Description:="Division Delete")> _
    Public Function rDivisionDel(ByVal intDivId As Integer) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Divid As Integer

        Try
            MakeConnect()
            ' BeginTransaction needs the connection that MakeConnect sets up in SqlCon, so these
            ' two calls must run in this order. The command must be enlisted in the same
            ' transaction below, or SqlClient refuses to run it on that connection.
            sqlTran = SqlCon.BeginTransaction()
            sqlCom = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rDivisionDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Integer into a Double, and this Add overload infers the parameter's
            ' SQL type from the value it is given, so an id of 7 is sent as the floating value 7.
            sqlPara = sqlCom.Parameters.Add("@DivId", Val(intDivId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            sqlCom.ExecuteNonQuery()
            sqlTran.Commit()

        Catch SqlExc As SqlException
            ' Rolling back undoes whatever the procedure wrote before it raised the error. The
            ' message is then returned as the method's result instead of being rethrown.
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            ' The Finally block runs on success and on failure, clearing the shared transaction
            ' field and calling DisposeConnect, so each web call pairs one MakeConnect with one
            ' DisposeConnect.
            sqlTran = Nothing
            sqlCom = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Adds, changes or removes a content master row, as the OpType value sent to the procedure
    ''' decides. RetDataSet turns the XML document into a DataSet, and only the first row of its
    ''' tblContentMst table goes to rContentSave. The result is Nothing on success and the SQL error
    ''' text on a SqlException, the same as the delete methods.
    ''' </summary>
    <WebMethod(Description:="Content Save")> _
    Public Function rContentSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim ParaCnt As Long

        ' RetDataSet runs before the Try, so an exception while reading the XML is not turned into
        ' a returned message, and no connection has been opened yet at that point.
        ds = RetDataSet(xmlDoc)

        Try
            MakeConnect()


            sqlTran = SqlCon.BeginTransaction()
            ' When the XML yields no tables, nothing is executed. The empty transaction is still
            ' committed and the call reports success by returning Nothing.
            If ds.Tables.Count <> 0 Then
                sqlCom = New SqlCommand
                sqlPara = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandText = "rContentSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' The tblContentMst table must exist and hold at least one row, and any further
                ' rows are ignored. Text fields are trimmed, so " Cotton " becomes "Cotton", while
                ' ContentId goes through Val, so an empty or non-numeric id becomes 0.
                With ds.Tables("tblContentMst").Rows(0)
                    sqlPara = sqlCom.Parameters.Add("@Content", Trim(.Item("Content")))
                    sqlPara = sqlCom.Parameters.Add("@ContentId", Val(.Item("ContentId")))
                    sqlPara = sqlCom.Parameters.Add("@Type", Trim(.Item("Type")))
                    sqlPara = sqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    
                    sqlCom.ExecuteNonQuery()
                End With

            End If
            ' Commit is reached only if no SqlException occurred, so the save is all-or-nothing
            ' for this single procedure call.
            sqlTran.Commit()

        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlPara = Nothing
            sqlTran = Nothing
            sqlCom = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a content master row by id using the rContentDel procedure, with the same
    ''' transaction, cleanup and return pattern as rDivisionDel.
    ''' </summary>
    <WebMethod(Description:="Content Delete")> _
    Public Function rContentDel(ByVal intContentId As Integer) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Divid As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCom = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rContentDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = sqlCom.Parameters.Add("@ContentId", Val(intContentId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            sqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlTran = Nothing
            sqlCom = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Component Save")> _
   Public Function rComponentSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        Dim ParaCnt As Long

        ds = RetDataSet(xmlDoc)

        Try
            MakeConnect()


            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                sqlCom = New SqlCommand
                sqlPara = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandText = "rComponentSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With ds.Tables("tblComponentMst").Rows(0)
                    sqlPara = sqlCom.Parameters.Add("@Component", Trim(.Item("Component")))
                    sqlPara = sqlCom.Parameters.Add("@ComponentId", Val(.Item("ComponentId")))
                    sqlPara = sqlCom.Parameters.Add("@type", Trim(.Item("Type")))
                    sqlPara = sqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlCom.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlTran = Nothing
            sqlPara = Nothing
            sqlCom = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Component Delete")> _
    Public Function rComponentDel(ByVal intComponentId As Integer, ByVal tval As String) As String

        Dim sqlTran As SqlTransaction
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Divid As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCom = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rComponentDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = sqlCom.Parameters.Add("@ComponentId", Val(intComponentId))
            sqlPara = sqlCom.Parameters.Add("@ctype", tval)
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            sqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExc As SqlException
            ' The Nothing check covers a SqlException raised before BeginTransaction has assigned
            ' the local variable, such as one thrown from MakeConnect, so Rollback is only called
            ' on a real transaction.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlpara = Nothing
            sqlCom = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves the first row of tblTrackMst through rTrackSave. A track carries only a name, an id
    ''' and the OpType, so three parameters are sent.
    ''' </summary>
    <WebMethod(Description:="Track Save")> _
  Public Function rTrackSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ParaCnt As Long
        Dim ds As New DataSet
        ds = RetDataSet(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            If ds.Tables.Count <> 0 Then
                sqlCom = New SqlCommand
                sqlPara = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandText = "rTrackSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' TrackName is trimmed and TrackId passes through Val, so "12" becomes 12 and a
                ' blank id becomes 0.
                With ds.Tables("tblTrackMst").Rows(0)
                    sqlPara = sqlCom.Parameters.Add("@TrackName", Trim(.Item("TrackName")))
                    sqlPara = sqlCom.Parameters.Add("@TrackId", Val(.Item("TrackId")))
                    sqlPara = sqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlCom.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlPara = Nothing
            sqlTran = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Removes a track by id inside a transaction. It returns Nothing on success, or the
    ''' SqlException message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Track Deletion")> _
   Public Function rTrackDel(ByVal intTrackId As Integer) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Divid As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCom = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rTrackDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = sqlCom.Parameters.Add("@TrackId", Val(intTrackId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            sqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlCom = Nothing
            sqlTran = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one count master row from tblCountMst. Counts, CntCns, Reed and Pick are all sent as
    ''' trimmed text, so any numeric meaning they carry is left to the rCountSave procedure; only
    ''' CountId is converted with Val.
    ''' </summary>
    <WebMethod(Description:="Counts Save")> _
   Public Function rCountSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim ds As New DataSet
        ds = RetDataSet(xmlDoc)
        Dim ParaCnt As Long

        Try
            MakeConnect()


            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                sqlCom = New SqlCommand
                sqlPara = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandText = "rCountSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 is used, so a document carrying several count rows still saves just
                ' the first one.
                With ds.Tables("tblCountMst").Rows(0)
                    sqlPara = sqlCom.Parameters.Add("@Counts", Trim(.Item("Counts")))
                    sqlPara = sqlCom.Parameters.Add("@CntCns", Trim(.Item("CntCns")))
                    sqlPara = sqlCom.Parameters.Add("@Reed", Trim(.Item("Reed")))
                    sqlPara = sqlCom.Parameters.Add("@Pick", Trim(.Item("Pick")))
                    sqlPara = sqlCom.Parameters.Add("@CountId", Val(.Item("CountId")))
                    sqlPara = sqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    sqlCom.ExecuteNonQuery()
                End With

            End If
            sqlTran.Commit()

        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlTran = Nothing
            sqlCom = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a count master row by id through rCountDel, with the same commit, rollback and
    ''' cleanup sequence as the other delete methods in this class.
    ''' </summary>
    <WebMethod(Description:="Counts Delete")> _
      Public Function rCountDel(ByVal intCountId As Integer) As String
        Dim sqlCom As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim Divid As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            sqlCom = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rCountDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = sqlCom.Parameters.Add("@CountId", Val(intCountId))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            sqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            sqlTran = Nothing
            sqlCom = Nothing
            sqlPara = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
