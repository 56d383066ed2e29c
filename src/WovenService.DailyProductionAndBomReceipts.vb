Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Xml
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Reads the first row of the first table that RetDataSet builds from the request and passes
    ''' five of its fields to rDlyProdColorRet. Numeric fields go through Val, so a blank or
    ''' non-numeric value is sent as 0, and a value such as "12abc" is sent as 12. Every result set
    ''' is filled into the "Details" DataSet and turned into XML by GetXMLDoc. A SqlException is
    ''' written to debug output and rethrown to the caller, and Finally releases the class-level
    ''' connection on both paths.
    ''' </summary>
    <WebMethod(Description:="Retrieve Daily Production Color Wise")> _
    Public Function DlyProdColorRet(ByVal xmlDoc As XmlDocument) As XmlDocument
        Dim Ds As New DataSet("Details")
        Dim RecDs As New DataSet
        Dim SqlAda As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        ' RetDataSet runs before the Try, so a malformed request fails before any connection is
        ' opened.
        RecDs = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdColorRet"
                .CommandType = CommandType.StoredProcedure
            End With
            With RecDs.Tables(0).Rows(0)
                parm = cmd.Parameters.Add("@ProdNo", Val(.Item("ProdNo")))
                parm = cmd.Parameters.Add("@CurProdProcessId", Val(.Item("CurProdProcessId")))
                parm = cmd.Parameters.Add("@PrevProdProcessId", Val(.Item("PrevProdProcessId")))
                parm = cmd.Parameters.Add("@WoNo", Val(.Item("WoNo")))
                parm = cmd.Parameters.Add("@FstProc", Trim(.Item("FstProc")))
            End With
            SqlAda.SelectCommand = cmd
            SqlAda.Fill(Ds)
            DlyProdColorRet = New XmlDocument
            DlyProdColorRet = GetXMLDoc(Ds)
        Catch SqlError As SqlException
            Debug.Write(SqlError.Message)
            Throw
        Finally
            cmd = Nothing
            parm = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as the colour-wise retrieval, but the request also supplies Color, which
    ''' is trimmed, and the rows come from rDlyProdSizeRet.
    ''' </summary>
    <WebMethod(Description:="Retrieve Daily Production Size Wise")> _
    Public Function DlyProdSizeRet(ByVal xmlDoc As XmlDocument) As XmlDocument
        Dim Ds As New DataSet("Details")
        Dim RecDs As New DataSet
        Dim SqlAda As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        RecDs = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdSizeRet"
                .CommandType = CommandType.StoredProcedure
            End With
            With RecDs.Tables(0).Rows(0)
                parm = cmd.Parameters.Add("@ProdNo", Val(.Item("ProdNo")))
                parm = cmd.Parameters.Add("@Color", Trim(.Item("Color")))
                parm = cmd.Parameters.Add("@WoNo", Val(.Item("WoNo")))
                parm = cmd.Parameters.Add("@FstProc", Trim(.Item("FstProc")))
                parm = cmd.Parameters.Add("@CurProdProcessId", Val(.Item("CurProdProcessId")))
                parm = cmd.Parameters.Add("@PrevProdProcessId", Val(.Item("PrevProdProcessId")))
            End With
            SqlAda.SelectCommand = cmd
            SqlAda.Fill(Ds)
            DlyProdSizeRet = New XmlDocument
            DlyProdSizeRet = GetXMLDoc(Ds)
        Catch SqlError As SqlException
            Debug.Write(SqlError.Message)
            Throw
        Finally
            cmd = Nothing
            parm = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a daily production entry inside the class-level transaction sqlTran, which the
    ''' helper calls below also use. A SqlException rolls back and returns its message. A failed
    ''' next-process check rolls back and returns "Next Process Has Been Made".
    ''' </summary>
    <WebMethod(Description:=" Daily Production Delete")> _
    Public Function NewDailyProdDel(ByVal XmlDoc As XmlDocument, ByVal ColorCond As String) As String
        Dim SqlAda As New SqlDataAdapter
        Dim MySet As DataSet
        Dim SqlRecSet As DataSet
        Dim cmd As SqlCommand
        Dim parm As SqlParameter
        MySet = New DataSet
        parm = New SqlParameter
        SqlRecSet = New DataSet("tblProdDtl")
        SqlRecSet = RetDataSet(XmlDoc)
        Try
            MakeConnect()
            ' PostActProdDate and CheckForDeletion attach their commands to sqlTran, so it must be
            ' started here before they run. All the work from this point to Commit is then undone
            ' together on a rollback.
            sqlTran = SqlCon.BeginTransaction
            With SqlRecSet.Tables(0).Rows(0)
                ' NewUpdateDailyProd is called with 0 as its fourth argument, and it runs before
                ' rDlyProdDelete removes the entry.
                NewUpdateDailyProd(Val(.Item("ProdNo")), Val(.Item("ProdProcessId")), Val(.Item("PrevProdProcessId")), 0, Trim(.Item("FirstProc")))
            End With
            cmd = New SqlCommand
            parm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
                parm = .Parameters.Add("@ProdNo", Val(SqlRecSet.Tables(0).Rows(0).Item("ProdNo")))
                cmd.ExecuteNonQuery()
            End With
            With SqlRecSet.Tables(0).Rows(0)
                PostActProdDate(Val(.Item("WoNo")))
                ' The next-process check runs only when NextProc is "N", and it runs only after
                ' the delete and the date posting. A failed check therefore has to roll back work
                ' already done in this transaction.
                If Trim(.Item("NextProc")) = "N" Then
                    ' For example, if rDlyProdCheckForDeletion reports Nos = 2, CheckForDeletion
                    ' returns False. The transaction is then rolled back, and the caller gets the
                    ' message instead of a committed delete.
                    If CheckForDeletion(Val(SqlRecSet.Tables(0).Rows(0).Item("WoNo")), Val(SqlRecSet.Tables(0).Rows(0).Item("ProdProcessId")), Val(SqlRecSet.Tables(0).Rows(0).Item("NextProdProcessId")), Trim(ColorCond), Trim(SqlRecSet.Tables(0).Rows(0).Item("FirstProc"))) = False Then
                        sqlTran.Rollback()
                        NewDailyProdDel = "Next Process Has Been Made"
                        Exit Function
                    End If
                End If
            End With
            sqlTran.Commit()
        Catch SqlError As SqlException
            ' Only a SqlException is rolled back here. Any other exception leaves through Finally,
            ' which still clears sqlTran and releases the connection.
            sqlTran.Rollback()
            NewDailyProdDel = SqlError.Message
        Finally
            parm = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs rPostProdDt for one work order on the current sqlTran. Callers must already have begun
    ''' that transaction on SqlCon.
    ''' </summary>
    Private Sub PostActProdDate(ByVal lngWoNo As Long)
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        With cmd
            .Connection = SqlCon
            .CommandText = "rPostProdDt"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With
        parm = cmd.Parameters.Add("@WoNo", Val(lngWoNo))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Asks rDlyProdCheckForDeletion, inside the current sqlTran, whether entries exist that stop
    ''' this process from being removed. FstProc defaults to "N" when a caller omits it. The
    ''' procedure's first result set decides the answer.
    ''' </summary>
    Private Function CheckForDeletion(ByVal lngWoNo As Long, ByVal lngCurProdProcessId As Long, ByVal lngNextProdProcessId As Long, ByVal ColorCond As String, Optional ByVal FstProc As String = "N") As Boolean
        Dim cmd As New SqlCommand
        Dim ds As New DataSet
        Dim parm As New SqlParameter
        Dim adp As New SqlDataAdapter
        With cmd
            .Connection = SqlCon
            .CommandText = "rDlyProdCheckForDeletion"
            .CommandType = CommandType.StoredProcedure
            .Transaction = sqlTran
        End With
        parm = cmd.Parameters.Add("@WoNo", Val(lngWoNo))
        parm = cmd.Parameters.Add("@CurProdProcessId", Val(lngCurProdProcessId))
        parm = cmd.Parameters.Add("@NextProdProcessId", Val(lngNextProdProcessId))
        parm = cmd.Parameters.Add("@FstProc", Trim(FstProc))
        parm = cmd.Parameters.Add("@ColorCond", Trim(ColorCond))
        adp.SelectCommand = cmd
        adp.Fill(ds)
        ' Deletion is allowed when there is no row, or when the first row's Nos is 0 (a
        ' non-numeric Nos also counts as 0 through Val). Any other Nos value blocks it.
        If ds.Tables(0).Rows.Count <> 0 Then
            If Val(ds.Tables(0).Rows(0).Item("Nos")) <> 0 Then
                CheckForDeletion = False
            Else
                CheckForDeletion = True
            End If
        Else
            CheckForDeletion = True
        End If
    End Function
    ''' <summary>
    ''' Brackets a name when it contains any character other than letters, digits, underscore or
    ''' dot, and doubles each closing bracket. For example, "Cut Qty" becomes "[Cut Qty]" and "a]b"
    ''' becomes "[a]]b]". "CutQty" and an empty string come back unchanged.
    ''' </summary>
    Private Function SafeColumnName(ByVal ColName As String) As String
        If ColName Like "*[!A-Za-z0-9_.]*" Then
            SafeColumnName = "[" & Replace(ColName, "]", "]]") & "]"
        Else
            SafeColumnName = ColName
        End If
    End Function
    ''' <summary>
    ''' Adds detail quantities to, or subtracts them from, two caller-named columns of tblWoDtl for
    ''' one production number. It uses the current sqlTran, so callers must have begun it.
    ''' </summary>
    Private Sub Update_DailyProd(ByVal Post As DailyProdType)
        Dim StrCmd, PlusMinInd As String
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Dim parm As SqlParameter
        ' A strType of "Y" adds the detail quantities to the work-order columns; any other value
        ' subtracts them.
        If Post.strType = "Y" Then
            PlusMinInd = "+"
        Else
            PlusMinInd = "-"
        End If
        ' Column names cannot be passed as SQL parameters, so they go through SafeColumnName, and
        ' the numeric keys go through Val so that only numbers are concatenated. For example,
        ' CurColName "CutQty", PrevColNameRet "RetCut" and strType "N" give "CutQty = CutQty -
        ' D.nQty, RetCut = RetCut - D.RetQty". This applies to each tblWoDtl row that matches a
        ' detail row on WoNo, Color and ASize.
        StrCmd = " Update tblWoDtl Set  " & _
                 SafeColumnName(Post.CurColName) & " = " & SafeColumnName(Post.CurColName) & Space(1) & PlusMinInd & " D.nQty, " & _
                 SafeColumnName(Post.PrevColNameRet) & " = " & SafeColumnName(Post.PrevColNameRet) & Space(1) & PlusMinInd & " D.RetQty " & _
                 " From  tblWoDtl W, tblDailyProdDtl D Where " & _
                 " W.WoNo = D.WoNo And W.Color = D.Color  And W.ASize = D.ASize And D.ProdProcessId = " & Val(Post.ProdProcessId) & " And W.WoNo = " & _
                 Val(Post.WoNo) & " And D.ProdNo = " & Val(Post.ProdNo)
        cmd = New SqlCommand
        ds = New DataSet
        parm = New SqlParameter
        With cmd
            .Connection = SqlCon
            .CommandText = StrCmd
            .CommandType = CommandType.Text
            .Transaction = sqlTran
        End With
        ' The UPDATE takes its quantities from tblDailyProdDtl, so it only changes anything while
        ' detail rows for this ProdNo and ProdProcessId exist.
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Saves one production header and its size rows in a single sqlTran and keeps the tblWoDtl
    ''' totals in step. On success it returns the production number as text. On a SqlException it
    ''' rolls back and returns the error message instead.
    ''' </summary>
    <WebMethod(Description:="Daily Production Save")> _
    Public Function DailyProdSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlAda As New SqlDataAdapter
        Dim MySet As DataSet
        Dim SqlRecSet As DataSet
        Dim cmd As SqlCommand
        Dim lngProdNo, ndx As Long
        Dim parm As SqlParameter
        Dim Post As DailyProdType
        MySet = New DataSet
        parm = New SqlParameter
        SqlRecSet = New DataSet("tblProdDtl")
        SqlRecSet = RetDataSet(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            cmd = New SqlCommand
            parm = New SqlParameter
            SqlAda = New SqlDataAdapter
            Post.WoNo = Val(SqlRecSet.Tables(0).Rows(0).Item("WoNo"))
            Post.ProdProcessId = Val(SqlRecSet.Tables(0).Rows(0).Item("ProdProcessId"))
            Post.CurColName = Trim(SqlRecSet.Tables(0).Rows(0).Item("CurColName"))
            Post.PrevColNameRet = Trim(SqlRecSet.Tables(0).Rows(0).Item("PrevColNameRet"))
            ' An Optype of "New" takes its number from the MaxProdNo column of rDlyProdMaxNo. Any
            ' other value edits the ProdNo given in the request.
            If SqlRecSet.Tables(0).Rows(0).Item("Optype") = "New" Then
                With cmd
                    .Connection = SqlCon
                    .CommandText = "rDlyProdMaxNo"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                SqlAda.SelectCommand = cmd
                SqlAda.Fill(MySet)
                lngProdNo = Val(MySet.Tables(0).Rows(0).Item("MaxProdNo"))
            Else
                lngProdNo = Val(SqlRecSet.Tables(0).Rows(0).Item("ProdNo"))
                Post.ProdNo = lngProdNo
                ' The old quantities are subtracted before rDlyProdDtlDel removes the old detail
                ' rows, because Update_DailyProd reads those rows. In the reverse order the
                ' subtraction would match nothing, and the old figures would stay in the totals.
                Post.strType = "N"
                Update_DailyProd(Post)
                With cmd
                    .Connection = SqlCon
                    .CommandText = "rDlyProdDtlDel"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                    parm = .Parameters.Add("@ProdNo", SqlRecSet.Tables(0).Rows(0).Item("ProdNo"))
                    cmd.ExecuteNonQuery()
                    .ExecuteNonQuery()
                End With
            End If
            cmd = New SqlCommand
            parm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdDtlSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Each detail row supplies its own size, quantity, return quantity and serial number.
            ' WoNo, Color, ProdProcessId, ProdDt and Remarks are repeated from the header row for
            ' every row.
            For ndx = 0 To SqlRecSet.Tables(1).Rows.Count - 1
                With SqlRecSet.Tables(1).Rows(ndx)
                    parm = cmd.Parameters.Add("@WoNo", Val(SqlRecSet.Tables(0).Rows(0).Item("WoNo")))
                    parm = cmd.Parameters.Add("@Color", Trim(SqlRecSet.Tables(0).Rows(0).Item("Color")))
                    parm = cmd.Parameters.Add("@ASize", Trim(.Item("ASize")))
                    parm = cmd.Parameters.Add("@nQty", Val(.Item("nQty")))
                    parm = cmd.Parameters.Add("@ProdNo", Val(lngProdNo))
                    parm = cmd.Parameters.Add("@SlNo", Val(.Item("SlNo")))
                    parm = cmd.Parameters.Add("@ProdProcessId", Val(SqlRecSet.Tables(0).Rows(0).Item("ProdProcessId")))
                    parm = cmd.Parameters.Add("@RetQty", Val(.Item("RetQty")))
                    parm = cmd.Parameters.Add("@ProdDt", SqlRecSet.Tables(0).Rows(0).Item("ProdDt"))
                    parm = cmd.Parameters.Add("@Remarks", Trim(SqlRecSet.Tables(0).Rows(0).Item("Remarks")))
                    cmd.ExecuteNonQuery()
                    ' The same command is reused for every row, so its parameters are cleared
                    ' after each execute. Otherwise the next row would add a second set of
                    ' parameters with the same names.
                    cmd.Parameters.Clear()
                End With
            Next
            ' Once all rows are inserted, their quantities are added back with strType "Y". For an
            ' edit, this completes the subtract-then-add replacement of the old figures.
            Post.ProdNo = Val(lngProdNo)
            Post.strType = "Y"
            Update_DailyProd(Post)
            sqlTran.Commit()
            ' On success the return value is the production number. On failure it is a message, so
            ' callers tell the two apart by the content of the string.
            DailyProdSave = lngProdNo
        Catch SqlError As SqlException
            sqlTran.Rollback()
            DailyProdSave = SqlError.Message
        Finally
            parm = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Removes a production entry's detail rows after subtracting their quantities from tblWoDtl.
    ''' Both steps run in one sqlTran and are rolled back together on a SqlException, in which case
    ''' the message is returned.
    ''' </summary>
    <WebMethod(Description:=" Daily Production Delete")> _
    Public Function DailyProdDel(ByVal XmlDoc As XmlDocument) As String
        Dim SqlAda As New SqlDataAdapter
        Dim MySet As DataSet
        Dim SqlRecSet As DataSet
        Dim cmd As SqlCommand
        Dim parm As SqlParameter
        Dim Post As DailyProdType
        MySet = New DataSet
        parm = New SqlParameter
        SqlRecSet = New DataSet("tblProdDtl")
        SqlRecSet = RetDataSet(XmlDoc)
        ' The Post fields are read before the Try, so a request that lacks any of these columns
        ' fails before a connection or transaction exists.
        Post.WoNo = Val(SqlRecSet.Tables(0).Rows(0).Item("WoNo"))
        Post.ProdProcessId = Val(SqlRecSet.Tables(0).Rows(0).Item("ProdProcessId"))
        Post.CurColName = Trim(SqlRecSet.Tables(0).Rows(0).Item("CurColName"))
        Post.PrevColNameRet = Trim(SqlRecSet.Tables(0).Rows(0).Item("PrevColNameRet"))
        Post.ProdNo = Val(SqlRecSet.Tables(0).Rows(0).Item("ProdNo"))
        Post.strType = "N"
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' The subtraction has to run before rDlyProdDtlDel, because Update_DailyProd reads the
            ' detail rows that the procedure then deletes.
            Update_DailyProd(Post)

            cmd = New SqlCommand
            parm = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "rDlyProdDtlDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
                parm = .Parameters.Add("@ProdNo", SqlRecSet.Tables(0).Rows(0).Item("ProdNo"))
                cmd.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlError As SqlException
            sqlTran.Rollback()
            DailyProdDel = SqlError.Message
        Finally
            parm = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Returns the production entries recorded for one work order as XML, built from the two result
    ''' sets of rWoProductionRet.
    ''' </summary>
    <WebMethod(Description:="Production Process Entries Made")> _
    Public Function ProdProcessSummary(ByVal lngWoNo As Integer) As XmlDocument
        Dim Ds As New DataSet("Details")
        Dim RecDs As New DataSet
        Dim SqlAda As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "rWoProductionRet"
                .CommandType = CommandType.StoredProcedure
            End With
            parm = cmd.Parameters.Add("@WoNo", Val(lngWoNo))
            SqlAda.SelectCommand = cmd
            SqlAda.Fill(Ds)
            ' Renaming the first two tables fixes the element names that GetXMLDoc produces. If
            ' the procedure returns fewer than two result sets, this line throws, and the general
            ' handler logs the exception and rethrows it.
            Ds.Tables(0).TableName = "ProcessMst"
            Ds.Tables(1).TableName = "tblWoDtl"
            ProdProcessSummary = New XmlDocument
            ProdProcessSummary = GetXMLDoc(Ds)
        Catch SqlError As SqlException
            Debug.Write(SqlError.Message)
            Throw
        Catch ex As Exception
            Debug.Write(ex.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Passes the issue number and the trimmed Type to KBomRecNew and returns every result set as
    ''' XML. A SqlException is logged and rethrown.
    ''' </summary>
    <WebMethod(Description:="Retrieve BOM Rec New")> _
    Public Function kBomRecNew(ByVal IssueNo As Long, ByVal Type As String) As XmlDocument
        Dim Ds As New DataSet("Details")
        Dim SqlAda As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "KBomRecNew"
                .CommandType = CommandType.StoredProcedure
            End With
            parm = cmd.Parameters.Add("@Issueno", Val(IssueNo))
            parm = cmd.Parameters.Add("@Type", Trim(Type))
            SqlAda.SelectCommand = cmd
            SqlAda.Fill(Ds)
            kBomRecNew = New XmlDocument
            kBomRecNew = GetXMLDoc(Ds)
        Catch SqlError As SqlException
            Debug.Write(SqlError.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
        ' This line is reached only when no exception occurred, because the failure path rethrows.
        Return kBomRecNew
    End Function
    ''' <summary>
    ''' Fetches an existing BOM receipt by its number through KBomRecEdit, using the same flow as
    ''' the new-receipt retrieval.
    ''' </summary>
    <WebMethod(Description:="Retrieve BOM Rec Edit")> _
    Public Function kBomRecEdit(ByVal RecNo As Long, ByVal Type As String) As XmlDocument
        Dim Ds As New DataSet("Details")
        Dim SqlAda As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim parm As New SqlParameter
        Try
            MakeConnect()
            With cmd
                .Connection = SqlCon
                .CommandText = "KBomRecEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            parm = cmd.Parameters.Add("@BomRecNo", Val(RecNo))
            parm = cmd.Parameters.Add("@Type", Trim(Type))
            SqlAda.SelectCommand = cmd
            SqlAda.Fill(Ds)
            kBomRecEdit = New XmlDocument
            kBomRecEdit = GetXMLDoc(Ds)
        Catch SqlError As SqlException
            Debug.Write(SqlError.Message)
            Throw
        Finally
            DisposeConnect()
        End Try
        Return kBomRecEdit
    End Function
End Class
