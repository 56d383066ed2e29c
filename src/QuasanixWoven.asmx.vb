Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.HttpContext

Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "ISSUE REGULAR"
#Region "Trim"
    <WebMethod(Description:="Trim Regular Issues Retrieve")> Public Function TrimRegIssuesRet(ByVal lngIssueNo As Long) As XmlDocument


        Dim SqlCom As SqlCommand
        Dim SqlPara As New SqlParameter
        ' DS here is the class-level field, not a local, so each call replaces whatever dataset
        ' that field held before.
        DS = New DataSet

        ' MakeConnect runs outside the Try, so a failure there leaves the method as an exception
        ' instead of being caught below.
        Call MakeConnect()

        Dim lngUserId As Long
        Try
            Dim RetDoc As XmlDocument
            SqlCom = New SqlCommand
            SqlPara = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "rTrimRegIssueRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Parameters.Add with a name and a value infers the SQL type from the value. Val
            ' returns a Double, so the procedure receives a float parameter: 42 is sent as 42.0.
            SqlPara = SqlCom.Parameters.Add("@IssueNo", Val(lngIssueNo))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            ' Fill adds one DataTable per result set the procedure returns, so the XML built from
            ' DS can hold several tables.
            SqlDataAdap.Fill(DS)
            ' The connection is released before the XML is built, because everything needed is
            ' already in DS.
            DisposeConnect()
            RetDoc = New XmlDocument
            RetDoc = GetXMLDoc(DS)
            ' When any exception is caught below, no Return is reached, so the function yields
            ' Nothing instead of a document.
            Return RetDoc
        Catch ex As Exception

        End Try
    End Function
#End Region
#End Region


    ''' <summary>
    ''' Saves every row of table TblTest from the posted XML through usp_Testsave inside one
    ''' transaction. Success returns Nothing, and a SqlException returns its message after rollback.
    ''' </summary>
    <WebMethod(Description:="Test Save")> Public Function TestSave(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCom As New SqlCommand
        Dim SqlPara As SqlParameter
        ' This local DS hides the class-level field. The named empty set created here is replaced
        ' at once by the dataset RetDataSet builds from the XML.
        Dim DS As New DataSet("DSTest")
        DS = RetDataSet(XmlDoc)
        Dim i As Integer
        Try
            Call MakeConnect()
            ' SqlCon must be open when BeginTransaction runs, which is why MakeConnect comes
            ' first. The transaction is kept in the shared field sqlTran so the Catch can roll it
            ' back.
            sqlTran = SqlCon.BeginTransaction()
            With SqlCom
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "usp_Testsave"
                .Transaction = sqlTran
            End With

            ' When the XML has no TblTest table this yields Nothing. The resulting error is not a
            ' SqlException, so it leaves through Finally without passing the Catch.
            With DS.Tables("TblTest")
                For i = 0 To .Rows.Count - 1
                    SqlPara = New SqlParameter
                    ' Columns are read by name, and Trim turns each field into a string, so dates
                    ' and text reach the procedure as strings.
                    SqlPara = SqlCom.Parameters.Add("@ONo", Val(.Rows(i)("OrderNO")))
                    SqlPara = SqlCom.Parameters.Add("@OName", Trim(.Rows(i)("OrderName")))
                    SqlPara = SqlCom.Parameters.Add("@ODate", Trim(.Rows(i)("OrderDate")))
                    SqlPara = SqlCom.Parameters.Add("@OStyle", Trim(.Rows(i)("Style")))
                    SqlPara = SqlCom.Parameters.Add("@OArt", Trim(.Rows(i)("Art")))
                    SqlCom.ExecuteNonQuery()
                    ' One command object is reused for all rows. Clearing its parameters lets the
                    ' next row add @ONo and the rest again without duplicate names; otherwise the
                    ' second row would find five parameters already present.
                    SqlCom.Parameters.Clear()
                Next
            End With
            ' The commit comes only after the last row, so a failure on row 3 of 5 also rolls back
            ' rows 1 and 2.
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            ' Finally runs on success, on a returned message and on an uncaught exception alike,
            ' so DisposeConnect is reached on every path.
            DisposeConnect()
            SqlCom = Nothing
        End Try
    End Function
#Region "Purchase Planning"
    'this method is used for save purchase planning if it is locked only need to insert planfab information if it is not locked information should be delete then insert
    <WebMethod(Description:="Purchase Planning Save")> Public Function PurPlanSave(ByVal XmlDoc As XmlDocument) As String
        Dim DS As New DataSet
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter
        Dim DsDes As New DataSet

        Dim lngOrderId As Long
        Dim StrType As String
        Dim StrOp As String
        Dim i As Integer
        Dim lngrefid As Integer
        Dim cntr As Integer
        Dim strrefType As String
        ' The mail reference id is read before the connection and transaction are opened, as the
        ' largest stored Refid or 1 when the table is empty. With Refid values 4 and 9 stored,
        ' lngrefid becomes 9, and every mail detail row saved below gets that same value.
        DsDes = cnvtToDs(ExecuteQuery("select isnull(max(Refid),1) from tblcmnfiremaildtl"))
        lngrefid = DsDes.Tables(0).Rows(0)(0)
        Try
            Call MakeConnect()
            DS = RetDataSet(XmlDoc)

            If DS.Tables.Count > 0 Then
                ' i has not been assigned yet and is still 0, so OrderId, Type and OpType come
                ' from the first row of tblPurPlanDtl and stand for the whole batch. An empty or
                ' absent tblPurPlanDtl fails here with an error that is not a SqlException.
                lngOrderId = Val(DS.Tables("tblPurPlanDtl").Rows(i)("OrderId"))
                StrType = Trim(DS.Tables("tblPurPlanDtl").Rows(i)("Type"))
                StrOp = Trim(DS.Tables("tblPurPlanDtl").Rows(i)("OpType"))
                SqlCom = New SqlCommand
                SqlPara = New SqlParameter

                ' All deletes, inserts and mail rows below share this transaction, so the commit
                ' near the end applies them together.
                sqlTran = SqlCon.BeginTransaction()
                ' The comparison is exact and case-sensitive after Trim. "Lock" skips the delete,
                ' while "lock" or any other value takes the delete-then-insert path.
                If StrOp <> "Lock" Then

                    SqlCom = New SqlCommand
                    SqlPara = New SqlParameter

                    With SqlCom
                        .Connection = SqlCon
                        .CommandText = "aPurPlanDelete"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    SqlPara = SqlCom.Parameters.Add("@OrderId", lngOrderId)
                    SqlPara = SqlCom.Parameters.Add("@Type", StrType)
                    ' OpType "Del" clears the existing plan for this order and type before the
                    ' rows are inserted again. The same procedure is called later with "Upd".
                    SqlPara = SqlCom.Parameters.Add("@Optype", "Del")
                    SqlCom.ExecuteNonQuery()
                End If

                With DS.Tables("tblPurPlanDtl")
                    For i = 0 To .Rows.Count - 1

                        ' A fresh command is built for each row, so parameters never pile up
                        ' between rows even without Parameters.Clear.
                        SqlCom = New SqlCommand
                        SqlPara = New SqlParameter

                        With SqlCom
                            .Connection = SqlCon
                            .CommandText = "aPurPlanInsert"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With

                        ' Each row sends its own OrderId and Type, while the delete above used
                        ' only the first row's values.
                        SqlPara = SqlCom.Parameters.Add("@OrderId", Val(.Rows(i)("OrderId")))

                        ' Locked batches are inserted with OpType "Lock" and all others with
                        ' "Upd", which is how the insert procedure can tell the two cases apart.
                        If StrOp = "Lock" Then
                            SqlPara = SqlCom.Parameters.Add("@OpType", "Lock")
                        Else
                            SqlPara = SqlCom.Parameters.Add("@OpType", "Upd")
                        End If

                        SqlPara = SqlCom.Parameters.Add("@Type", Trim(.Rows(i)("Type")))
                        SqlPara = SqlCom.Parameters.Add("@PlanDt", Trim(.Rows(i)("PlanDt")))
                        SqlPara = SqlCom.Parameters.Add("@ItemId", Val(.Rows(i)("ItemId")))
                        SqlPara = SqlCom.Parameters.Add("@PlanPoDays", Val(.Rows(i)("PlanPoDays")))
                        SqlPara = SqlCom.Parameters.Add("@PlanPoDt", Trim(.Rows(i)("PlanPoDt")))
                        SqlPara = SqlCom.Parameters.Add("@PlanFstRecDays", Val(.Rows(i)("PlanFstRecDays")))
                        SqlPara = SqlCom.Parameters.Add("@PlanFstRecDt", Trim(.Rows(i)("PlanFstRecDt")))
                        SqlPara = SqlCom.Parameters.Add("@PlanSndRecDays", Val(.Rows(i)("PlanSndRecDays")))
                        SqlPara = SqlCom.Parameters.Add("@PlanSndRecDt", Trim(.Rows(i)("PlanSndRecDt")))
                        SqlPara = SqlCom.Parameters.Add("@PoDeptRcdDt", Trim(.Rows(i)("PoDeptRcdDt")))
                        SqlPara = SqlCom.Parameters.Add("@PurLockDt", Trim(.Rows(i)("PurLockDt")))
                        SqlPara = SqlCom.Parameters.Add("@RcdUser", Trim(.Rows(i)("RcdUser")))
                        SqlPara = SqlCom.Parameters.Add("@Spno", Val(.Rows(i)("Spno")))
                        SqlCom.ExecuteNonQuery()
                    Next
                End With

                ' For saves that are not locked, aPurPlanDelete runs a second time with OpType
                ' "Upd", after all inserts. Exceptions from this call are caught and dropped, so
                ' the save goes on to the mail step and the commit.
                If StrOp <> "Lock" Then

                    Try
                        SqlCom = New SqlCommand
                        SqlPara = New SqlParameter
                        SqlCom.Connection = SqlCon
                        SqlCom.CommandText = "aPurPlanDelete"
                        SqlCom.CommandType = CommandType.StoredProcedure
                        SqlCom.Transaction = sqlTran

                        SqlPara = SqlCom.Parameters.Add("@Orderid", Val(lngOrderId))
                        SqlPara = SqlCom.Parameters.Add("@Type", Trim(StrType))
                        SqlPara = SqlCom.Parameters.Add("@Optype", "Upd")
                        SqlCom.ExecuteNonQuery()


                    Catch n As NullReferenceException
                    Catch ex As Exception
                    End Try
                End If
                ' The mail reference type is built from the plan type and the order id. Str puts a
                ' leading space before positive numbers, which Trim removes, so type "F" and order
                ' 123 give "F123".
                strrefType = Trim(StrType) + Trim(Str(lngOrderId))
                Try
                    ' Mail rows are optional: without a tblcmnfiremaildtl table neither loop runs.
                    ' Any exception in this block is swallowed and the plan data still commits; a
                    ' missing tblcmnfiremailhdr table, for example, ends the block after the
                    ' detail rows are saved.
                    If DS.Tables.Contains("tblcmnfiremaildtl") Then
                        For cntr = 0 To DS.Tables("tblcmnfiremaildtl").Rows.Count - 1
                            Dim DR As DataRow = DS.Tables("tblcmnfiremaildtl").Rows(cntr)
                            SqlCom = New SqlCommand
                            SqlPara = New SqlParameter
                            SqlCom.Connection = SqlCon
                            SqlCom.CommandText = "mpsavefiremaildtl"
                            SqlCom.CommandType = CommandType.StoredProcedure
                            SqlCom.Transaction = sqlTran
                            SqlPara = SqlCom.Parameters.Add("@slno", DR("slno"))
                            SqlPara = SqlCom.Parameters.Add("@RPerson", Val(DR("RPerson")))
                            SqlPara = SqlCom.Parameters.Add("@TMail", DR("TMail"))
                            ' The XML column SentBefore feeds @IntBefore. Values not wrapped in
                            ' Val or Trim are passed as the raw DataRow field objects.
                            SqlPara = SqlCom.Parameters.Add("@IntBefore", DR("SentBefore"))
                            SqlPara = SqlCom.Parameters.Add("@Refid", lngrefid)
                            SqlPara = SqlCom.Parameters.Add("@Reftype", strrefType)
                            SqlPara = SqlCom.Parameters.Add("@Sup", DR("Sup"))
                            SqlCom.ExecuteNonQuery()
                        Next
                        For cntr = 0 To DS.Tables("tblcmnfiremailhdr").Rows.Count - 1
                            Dim DR As DataRow = DS.Tables("tblcmnfiremailhdr").Rows(cntr)
                            SqlCom = New SqlCommand
                            SqlPara = New SqlParameter
                            SqlCom.Connection = SqlCon
                            SqlCom.CommandType = CommandType.StoredProcedure
                            SqlCom.CommandText = "mpsavefiremailhdr"
                            SqlCom.Transaction = sqlTran
                            SqlPara = SqlCom.Parameters.Add("@Process", DR("Process"))
                            ' The header's RefType goes through Val, while the detail rows use the
                            ' string built from type and order id.
                            SqlPara = SqlCom.Parameters.Add("@RefType", Val(DR("RefType")))
                            SqlPara = SqlCom.Parameters.Add("@FMail", DR("FMail"))
                            SqlPara = SqlCom.Parameters.Add("@Subject", DR("Subject"))
                            SqlPara = SqlCom.Parameters.Add("@Body", DR("Body"))
                            SqlPara = SqlCom.Parameters.Add("@DateToSent", DR("DateToSent"))
                            SqlPara = SqlCom.Parameters.Add("@Remarks", DR("Remarks"))
                            SqlCom.ExecuteNonQuery()
                        Next
                    End If

                Catch ex As Exception
                End Try
                ' The commit is reached only when no exception escaped the unguarded delete and
                ' insert steps. The mail block cannot block it, because its errors are swallowed.
                sqlTran.Commit()

            End If
            SqlPara = Nothing

        Catch ex As SqlException
            ' Rolls back the shared transaction so neither the deletes nor the inserts of this
            ' call persist. Success, and a posted set with no tables, both return Nothing.
            sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
            SqlCom = Nothing
            SqlPara = Nothing
        End Try
    End Function

#Region "Fab Purchase Planning"
    ''' <summary>
    ''' Deletes the purchase plan of one order and type through aPurPlanDelete with OpType "Del", in
    ''' its own transaction. Returns Nothing on success and the SqlException message on failure.
    ''' </summary>
    <WebMethod(Description:="Purchase Planning Delete")> Public Function PurPlanDelete(ByVal lngOrderId As Long, ByVal StrType As String) As String
        Dim SqlCom As SqlCommand
        Dim SqlPara As New SqlParameter

        ' MakeConnect and BeginTransaction sit outside the Try, so errors in them escape without
        ' the Finally cleanup running.
        Call MakeConnect()
        Dim lngAftRow As Integer
        sqlTran = SqlCon.BeginTransaction()
        Try

            SqlCom = New SqlCommand
            SqlPara = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "aPurPlanDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPara = SqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlPara = SqlCom.Parameters.Add("@Type", Trim(StrType))
            SqlPara = SqlCom.Parameters.Add("@OpType", "Del")
            SqlCom.ExecuteNonQuery()
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            SqlPara = Nothing
            SqlCom = Nothing
            ' sqlTran is cleared before DisposeConnect, so the shared field no longer refers to
            ' the finished transaction once this call ends.
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Returns the fabric purchase plan for an order from bPurPlanFabRet, filtered by OpType. A
    ''' SqlException is written to debug output, which appears only in debug builds, and the caller
    ''' gets Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Purchase Planning to Retrive to Get")> Public Function PurPlanFabRetrive(ByVal lngOrderId As Integer, ByVal Optype As String) As XmlDocument
        Dim DS As New DataSet("Retrive")
        Dim SqlDatAdp As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter

        Try
            Call MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "bPurPlanFabRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlPara = SqlCom.Parameters.Add("@OpType", Trim(Optype))
            ' The adapter uses SqlCom as its select command, so Fill runs the procedure with the
            ' two parameters just added.
            SqlDatAdp.SelectCommand = SqlCom
            SqlDatAdp.Fill(DS)

            Dim RetDoc As New XmlDocument
            RetDoc = GetXMLDoc(DS)
            Return RetDoc
        Catch ex As SqlException
            Debug.Write(ex.Message)
        Finally
            ' DisposeConnect is in Finally, so it runs after the return value is computed as well
            ' as after an error.
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as the fabric retrieval, but bPurPlanTrimRet supplies the trim
    ''' purchase plan.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Planning to Retrive to Get")> Public Function PurPlanTrimRetrive(ByVal lngOrderId As Integer, ByVal Optype As String) As XmlDocument
        Dim DS As New DataSet("Retrive")
        Dim SqlDatAdp As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter

        Try
            Call MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "bPurPlanTrimRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlPara = SqlCom.Parameters.Add("@OpType", Trim(Optype))
            SqlDatAdp.SelectCommand = SqlCom
            SqlDatAdp.Fill(DS)

            Dim RetDoc As New XmlDocument
            RetDoc = GetXMLDoc(DS)
            Return RetDoc
        Catch ex As SqlException
            Debug.Write(ex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:="Fabric Purchase Planning to Retrive to Get")> Public Function PurPlanFabRptRetrive(ByVal lngIpono As Integer, ByVal Optype As String) As XmlDocument
        Dim DS As New DataSet("Retrive")
        Dim SqlDatAdp As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter

        Try
            Call MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "bFabPurplanRptRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Integer into a Double before it is sent, as in the other retrievals.
            SqlPara = SqlCom.Parameters.Add("@Ipono", Val(lngIpono))
            SqlDatAdp.SelectCommand = SqlCom
            SqlDatAdp.Fill(DS)

            Dim RetDoc As New XmlDocument
            RetDoc = GetXMLDoc(DS)
            Return RetDoc
        Catch ex As SqlException
            Debug.Write(ex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' This is the trim counterpart of the fabric report retrieval and runs bPurPlanTrimRptRet for
    ''' the same key.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Planning to Retrive to Get")> Public Function PurPlanTrimRptRetrive(ByVal lngIpono As Integer, ByVal Optype As String) As XmlDocument
        Dim DS As New DataSet("Retrive")
        Dim SqlDatAdp As New SqlDataAdapter
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter

        Try
            Call MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "bPurPlanTrimRptRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlCom.Parameters.Add("@Ipono", Val(lngIpono))
            SqlDatAdp.SelectCommand = SqlCom
            SqlDatAdp.Fill(DS)

            Dim RetDoc As New XmlDocument
            RetDoc = GetXMLDoc(DS)
            Return RetDoc
        Catch ex As SqlException
            Debug.Write(ex.Message)
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Updates one user's password through aUserPasswordUpdate. The password is trimmed first, so
    ''' leading and trailing spaces never reach the procedure. Any exception returns its message,
    ''' and success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Password to Update ")> Public Function UserPasswordUpdate(ByVal lngUserId As Long, ByVal StrPassword As String) As String
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter

        SqlCom = New SqlCommand
        SqlPara = New SqlParameter
        Try
            Call MakeConnect()
            With SqlCom
                .Connection = SqlCon
                .CommandText = "aUserPasswordUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPara = SqlCom.Parameters.Add("@UserId", Val(lngUserId))
            SqlPara = SqlCom.Parameters.Add("@Password", Trim(StrPassword))
            SqlCom.ExecuteNonQuery()
            SqlCom = Nothing
            SqlPara = Nothing
        Catch ex As Exception
            Return ex.Message
        Finally
            ' The connection is disposed even when the Catch has already chosen the message to
            ' return.
            DisposeConnect()
        End Try

    End Function
#Region "Po Rate Approval"
    ''' <summary>
    ''' Posts the actual purchase placement for one order by running rPurActualPlaced without a
    ''' transaction. Only a SqlException becomes a returned message; success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Purchase Actual Posting")> Public Function PostAcutalPoPlaced(ByVal lngOrderId As Long) As String
        Dim SqlCom As New SqlCommand
        Dim SqlPara As New SqlParameter
        Try
            Call MakeConnect()
            SqlCom = New SqlCommand
            SqlCom = New SqlCommand
            With SqlCom
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "rPurActualPlaced"
            End With
            SqlPara = SqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlCom.ExecuteNonQuery()
        Catch ex As SqlException
            Return ex.Message
        Finally
            DisposeConnect()
            SqlCom = Nothing
            SqlPara = Nothing

        End Try
    End Function
#End Region
#Region "PoTaxPo"
    ''' <summary>
    ''' Retrieves tax details for one PO through rPoTaxPoDtlRet and returns them as XML, following
    ''' the same steps and shared DS field as TrimRegIssuesRet.
    ''' </summary>
    <WebMethod(Description:="Po Tax Details To Get")> Public Function PoTaxDetRet(ByVal lngPoNo As Long) As XmlDocument


        Dim SqlCom As SqlCommand
        Dim SqlPara As New SqlParameter
        DS = New DataSet

        Call MakeConnect()

        Dim lngUserId As Long
        Try
            Dim RetDoc As XmlDocument
            SqlCom = New SqlCommand
            SqlPara = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "rPoTaxPoDtlRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlPara = SqlCom.Parameters.Add("@PoNo", Val(lngPoNo))
            ' @PoType is fixed to "T", so this method only ever asks the procedure for that one PO
            ' type.
            SqlPara = SqlCom.Parameters.Add("@PoType", "T")
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            RetDoc = New XmlDocument
            ' The XmlDocument created on the line above is replaced by the one GetXMLDoc returns.
            RetDoc = GetXMLDoc(DS)
            Return RetDoc
        Catch ex As Exception

        End Try
    End Function
#End Region

End Class
