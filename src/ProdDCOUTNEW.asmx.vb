Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Runs kPDCOUTUpdate inside the caller's open connection and transaction and returns its
    ''' result set as XML. It never calls MakeConnect, so SqlCon must already be open and sqlTran
    ''' already begun. StrType is accepted but never sent to the procedure.
    ''' </summary>
    Public Function DCOUTUpdDtl(ByVal lngDcNO As Long, ByVal Type As Integer, ByVal StrType As String) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        ' DS is a class-level field, so each call replaces the DataSet that any earlier method on
        ' this instance filled.
        DS = New DataSet
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "kPDCOUTUpdate"
                .CommandType = CommandType.StoredProcedure
                ' Binding to sqlTran is required: a command on a connection with a pending
                ' transaction must enlist in it, or execution fails.
                .Transaction = sqlTran
            End With
            ' Val turns the Long into a Double, so ADO.NET infers a float parameter type and the
            ' procedure converts it to its declared type.
            Param = SqlCom.Parameters.Add("@DcOutNO", Val(lngDcNO))
            Param = SqlCom.Parameters.Add("@IntType", Val(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            ' Fill opens nothing here because the connection is already open, and the DataSet is
            ' converted by GetXMLDoc into the returned document.
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads an existing process DC OUT for editing by running KPDCOUTEdit with the DC number and a
    ''' type string, returning the result set as XML. It opens its own connection and always
    ''' releases it in Finally, even when the procedure throws.
    ''' </summary>
    <WebMethod(Description:="Process DC OUT Edit")> Public Function PDCOUTEdit(ByVal lngDcNO As Long, ByVal StrType As String) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KPDCOUTEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCom.Parameters.Add("@DcOutNO", Val(lngDcNO))
            ' Trim removes surrounding spaces from the type text, so "  E " reaches the procedure
            ' as "E".
            Param = SqlCom.Parameters.Add("@Type", Trim(StrType))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace intact,
            ' after Finally has released the connection.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Fetches data for a new garment DC OUT by purchase order number through KGPDCOUTNew,
    ''' returning the result set as XML. It follows the same open, fill, convert and dispose
    ''' sequence as the other read methods, with no transaction.
    ''' </summary>
    <WebMethod(Description:="Garment Process DC OUT")> Public Function GPDCOUTNew(ByVal lngPONO As Long) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KGPDCOUTNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCom.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one garment DC OUT from an XML DataSet: header first, then each detail row, all in one
    ''' transaction. It returns the DC number as text on success, or the SqlException message text
    ''' on database failure, so callers must tell the two apart by content. Example: OpType "New"
    ''' with DcOutNo 0, and the procedure sets the output to 125. Detail rows are then saved under
    ''' 125 and the method returns "125".
    ''' </summary>
    <WebMethod(Description:="Garment PROCESS DCOUT Save")> Public Function ProdDCOutSave(ByVal xmldoc As XmlDocument) As String
        Dim cnt As Integer
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        Dim ParamOut As SqlParameter
        Dim dsDc As New DataSet("tblDc")
        ' The DataSet built in the line above is discarded; only the tables RetDataSet produces
        ' from the incoming XML are used.
        dsDc = RetDataSet(xmldoc)
        MakeConnect()
        ' sqlTran is a class-level field, which lets GDCOUTUpdDtl enlist its command in this same
        ' transaction.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' An Integer compared with Nothing compares with 0, so this only checks that at least
            ' one table came through.
            If dsDc.Tables.Count <> Nothing Then
                SqlCom = New SqlCommand
                Param = New SqlParameter
                With SqlCom
                    .Connection = SqlCon
                    .CommandText = "kGPDCOuthdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' The header must be row 0 of tblDcHdr. A missing table or row throws outside the
                ' SqlException handler, so that error propagates instead of being returned as
                ' text.
                With dsDc.Tables("tblDcHdr").Rows(0)
                    ' The same parameter carries the existing number in and the number assigned by
                    ' the procedure out. For edits it holds the current DC number; for new DCs the
                    ' incoming value is replaced.
                    ParamOut = SqlCom.Parameters.Add("@DcoutNo", Val(.Item("DcOutNo")))
                    ParamOut.Direction = ParameterDirection.InputOutput
                    ' Setting the type to Int after adding overrides the float type inferred from
                    ' Val, so the output value comes back as an integer.
                    ParamOut.SqlDbType = SqlDbType.Int
                    Param = SqlCom.Parameters.Add("@finyear", Val(.Item("Finyear")))
                    Param = SqlCom.Parameters.Add("@sDCOutNo", Val(.Item("sDcOutNo")))
                    Param = SqlCom.Parameters.Add("@VendorId", Val(.Item("VendorID")))
                    Param = SqlCom.Parameters.Add("@DcOutDt", Trim(.Item("DcOutDt")))
                    Param = SqlCom.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    Param = SqlCom.Parameters.Add("@companyId", Val(.Item("CompanyId")))
                    Param = SqlCom.Parameters.Add("@UserID", Val(.Item("UserID")))
                    Param = SqlCom.Parameters.Add("@ProcessID", Val(.Item("ProcessID")))
                    Param = SqlCom.Parameters.Add("@Type", Trim(.Item("type")))
                    Param = SqlCom.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    Param = SqlCom.Parameters.Add("@CType", Trim(.Item("Ctype")))
                    Param = SqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' For any operation other than New, the DC number already exists. GDCOUTUpdDtl
                    ' is run with type 0 before the header procedure rewrites anything, using the
                    ' same transaction.
                    If Trim(.Item("OpType")) <> "New" Then
                        cnt = Val(.Item("DcOutNo"))
                        GDCOUTUpdDtl(cnt, 0)
                    End If
                    SqlCom.ExecuteNonQuery()
                    ' Only a New save takes its number from the output parameter, and only after
                    ' ExecuteNonQuery has filled it. Reading it earlier would still give the input
                    ' value.
                    If Trim(.Item("OpType")) = "New" Then cnt = ParamOut.Value
                End With
                ' A missing tblDcDtl makes Tables("tblDcDtl") return Nothing, and .Rows then
                ' throws NullReferenceException. The empty Catch below lets a header-only document
                ' still commit.
                Try
                    If dsDc.Tables("tblDcDtl").Rows.Count <> Nothing Then
                        With dsDc.Tables("tblDcDtl")
                            Dim intI As Integer
                            For intI = 0 To .Rows.Count - 1
                                SqlCom = New SqlCommand
                                Param = New SqlParameter
                                SqlCom.Connection = SqlCon
                                SqlCom.CommandText = "kGPDCOutDtlSave"
                                SqlCom.CommandType = CommandType.StoredProcedure
                                SqlCom.Transaction = sqlTran
                                ' Every detail row is tied to cnt, so new DCs use the number just
                                ' assigned and edits use the existing one.
                                Param = SqlCom.Parameters.Add("@DcOutNo", Val(cnt))
                                Param = SqlCom.Parameters.Add("@DcSLNO", Trim(.Rows(intI).Item("DcSLNO")))
                                Param = SqlCom.Parameters.Add("@PoNo", Val(.Rows(intI).Item("PoNo")))
                                Param = SqlCom.Parameters.Add("@SlNo", Val(.Rows(intI).Item("SlNo")))
                                Param = SqlCom.Parameters.Add("@DcQty", Val(.Rows(intI).Item("DcQty")))
                                Param = SqlCom.Parameters.Add("@Unit", Trim(.Rows(intI).Item("Unit")))
                                Param = SqlCom.Parameters.Add("@OpType", Trim(.Rows(intI).Item("OpType")))
                                SqlCom.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                ' Type 1 runs after all detail rows are written, in the same transaction. A Delete
                ' skips it, leaving type 0 as the only call for deletions.
                If Trim(dsDc.Tables("tblDcHdr").Rows(0).Item("OpType")) <> "Delete" Then GDCOUTUpdDtl(cnt, 1)
            End If
            ' cnt is an Integer assigned to a String return value, so 125 becomes "125".
            ProdDCOutSave = cnt
            ' Commit runs after the return value is set. Any SqlException from the header, detail
            ' or GDCOUTUpdDtl calls lands in the Catch and rolls everything back together.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            sqlTran.Rollback()
            ' The error text replaces the return value, so a failure comes back as an ordinary
            ' string and not as a SOAP fault.
            ProdDCOutSave = SqlExp.Message
        Finally
            SqlCom = Nothing
            ' Clearing the shared transaction field keeps later methods on this instance from
            ' enlisting commands in a finished transaction.
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' The garment counterpart of DCOUTUpdDtl: it runs kGPDCOUTUpdate with the DC number and an
    ''' integer type, within the caller's connection and transaction. ProdDCOutSave calls it with 0
    ''' before the header save and 1 after the details, and discards the returned XML.
    ''' </summary>
    Public Function GDCOUTUpdDtl(ByVal lngDcNO As Long, ByVal Type As Integer) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "kGPDCOUTUpdate"
                .CommandType = CommandType.StoredProcedure
                ' Without this binding the command would fail, because the connection already has
                ' ProdDCOutSave's transaction pending.
                .Transaction = sqlTran
            End With
            Param = SqlCom.Parameters.Add("@DcOutNO", Val(lngDcNO))
            Param = SqlCom.Parameters.Add("@IntType", Val(Type))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a garment DC OUT for editing through KGPDCOUTEdit. Unlike PDCOUTEdit, the type arrives
    ''' as a Long and is sent as a number through Val.
    ''' </summary>
    <WebMethod(Description:="Process DC OUT Edit")> Public Function GPDCOUTEdit(ByVal lngDcNO As Long, ByVal Strtype As Long) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KGPDCOUTEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCom.Parameters.Add("@DcOutNO", Val(lngDcNO))
            ' Val of a Long gives a Double, so a value such as 2 reaches @Strtype as the float 2.
            Param = SqlCom.Parameters.Add("@Strtype", Val(Strtype))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Fetches data for a new process DC IN by purchase order number through KPDCINNew, using the
    ''' same connection lifetime and XML conversion as the other read methods.
    ''' </summary>
    <WebMethod(Description:="Process DC IN")> Public Function PDCINNew(ByVal lngPONO As Long) As XmlDocument
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCom = New SqlCommand
            Param = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "KPDCINNew"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCom.Parameters.Add("@PONO", Val(lngPONO))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            Dim Xmldoc As New XmlDocument
            Xmldoc = GetXMLDoc(DS)
            Return Xmldoc
        Catch Ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Saves one process DC IN in three phases: the header, then the detail rows, then the takka
    ''' rows, all under one transaction. It returns the DC IN number as text, or the SqlException
    ''' message after rollback. Either row table may be absent without stopping the save.
    ''' </summary>
    <WebMethod(Description:="PROCESS DCIN Save")> Public Function ProcDCInSave(ByVal xmldoc As XmlDocument) As String
        Dim cnt As Integer
        Dim SqlCom As SqlCommand
        Dim Param As New SqlParameter
        Dim ParamOut As SqlParameter
        Dim dsDc As New DataSet("tblDc")
        dsDc = RetDataSet(xmldoc)
        MakeConnect()
        ' DCINUpdDtl depends on this transaction being stored in the shared sqlTran field before
        ' it is called below.
        sqlTran = SqlCon.BeginTransaction
        Try
            If dsDc.Tables.Count <> Nothing Then
                SqlCom = New SqlCommand
                Param = New SqlParameter
                With SqlCom
                    .Connection = SqlCon
                    .CommandText = "kPDCInhdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With dsDc.Tables("tblDcHdr").Rows(0)
                    ' Output works as in the DC OUT save: the input number goes in, and the
                    ' procedure's number is read back only for New.
                    ParamOut = SqlCom.Parameters.Add("@DcInNo", Val(.Item("DcInNo")))
                    ParamOut.Direction = ParameterDirection.InputOutput
                    ParamOut.SqlDbType = SqlDbType.Int
                    Param = SqlCom.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                    Param = SqlCom.Parameters.Add("@sDCInNo", Trim(.Item("sDcInNo")))
                    Param = SqlCom.Parameters.Add("@VendorId", Val(.Item("VendorID")))
                    Param = SqlCom.Parameters.Add("@DcInDt", Trim(.Item("DcInDt")))
                    Param = SqlCom.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    Param = SqlCom.Parameters.Add("@companyId", Val(.Item("CompanyId")))
                    Param = SqlCom.Parameters.Add("@UserID", Val(.Item("UserID")))
                    Param = SqlCom.Parameters.Add("@ProcessID", Val(.Item("ProcessID")))
                    Param = SqlCom.Parameters.Add("@Type", Trim(.Item("Type")))
                    Param = SqlCom.Parameters.Add("@CurrUnit", Val(.Item("CurrUnit")))
                    Param = SqlCom.Parameters.Add("@CType", Trim(.Item("CType")))
                    Param = SqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' DataRow lookups fall back to a case-insensitive match, so "DcINNo" finds the
                    ' "DcInNo" column used above.
                    If Trim(.Item("OpType")) <> "New" Then
                        cnt = Val(.Item("DcINNo"))
                        DCINUpdDtl(cnt, 0)
                    End If
                    SqlCom.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then cnt = ParamOut.Value
                End With
                ' Each row table sits in its own Try. A missing tblDcDtl is skipped without
                ' stopping the takka rows below it.
                Try
                    If dsDc.Tables("tblDcDtl").Rows.Count <> Nothing Then
                        With dsDc.Tables("tblDcDtl")
                            Dim intI As Integer
                            For intI = 0 To .Rows.Count - 1
                                SqlCom = New SqlCommand
                                Param = New SqlParameter
                                SqlCom.Connection = SqlCon
                                SqlCom.CommandText = "kPDCInDtlSave"
                                SqlCom.CommandType = CommandType.StoredProcedure
                                SqlCom.Transaction = sqlTran
                                Param = SqlCom.Parameters.Add("@DcInNo", Val(cnt))
                                Param = SqlCom.Parameters.Add("@DcInSLNO", Trim(.Rows(intI).Item("DcInSLNO")))
                                ' Here the outgoing DC reference is passed as trimmed text, unlike
                                ' the numeric DC OUT numbers in the header save.
                                Param = SqlCom.Parameters.Add("@sDcOutNO", Trim(.Rows(intI).Item("SDcOutNo")))
                                Param = SqlCom.Parameters.Add("@PoNo", Val(.Rows(intI).Item("PoNo")))
                                Param = SqlCom.Parameters.Add("@PoSlNo", Val(.Rows(intI).Item("POSlNo")))
                                Param = SqlCom.Parameters.Add("@SpNo", Val(.Rows(intI).Item("SpNo")))
                                Param = SqlCom.Parameters.Add("@ItemID", Val(.Rows(intI).Item("ITemID")))
                                Param = SqlCom.Parameters.Add("@DcQty", Val(.Rows(intI).Item("DcQty")))
                                Param = SqlCom.Parameters.Add("@ExcessQty", Val(.Rows(intI).Item("ExcessQty")))
                                Param = SqlCom.Parameters.Add("@ShrinkQty", Val(.Rows(intI).Item("ShrinkQty")))
                                Param = SqlCom.Parameters.Add("@RetQty", Val(.Rows(intI).Item("RetQty")))
                                Param = SqlCom.Parameters.Add("@Unit", Trim(.Rows(intI).Item("Unit")))
                                Param = SqlCom.Parameters.Add("@OpType", Trim(.Rows(intI).Item("OpType")))
                                SqlCom.ExecuteNonQuery()
                            Next
                        End With
                    End If

                Catch ex As NullReferenceException
                End Try
                ' Takka rows are written after the detail rows and keyed by cnt and DcInSlNo. A
                ' missing tblProcInTakkaDtl is likewise swallowed by its empty
                ' NullReferenceException handler.
                Try
                    If dsDc.Tables("tblProcInTakkaDtl").Rows.Count <> Nothing Then
                        With dsDc.Tables("tblProcInTakkaDtl")
                            Dim intI As Integer
                            For intI = 0 To .Rows.Count - 1
                                SqlCom = New SqlCommand
                                Param = New SqlParameter
                                SqlCom.Connection = SqlCon
                                SqlCom.CommandText = "kFabDCINTakaSave"
                                SqlCom.CommandType = CommandType.StoredProcedure
                                SqlCom.Transaction = sqlTran
                                Param = SqlCom.Parameters.Add("@DcInNo", Val(cnt))
                                ' DcInSlNo goes through Val here but through Trim as text in the
                                ' detail loop, so the two procedures receive different parameter
                                ' types.
                                Param = SqlCom.Parameters.Add("@DcInSlNo", Val(.Rows(intI).Item("DcInSlNo")))
                                Param = SqlCom.Parameters.Add("@Shade", Trim(.Rows(intI).Item("Shade")))
                                ' The totals and serial number are sent as trimmed strings,
                                ' leaving the procedure to convert them.
                                Param = SqlCom.Parameters.Add("@TotalTakka", Trim(.Rows(intI).Item("TotalTakka")))
                                Param = SqlCom.Parameters.Add("@TotalQty", Trim(.Rows(intI).Item("TotalQty")))
                                Param = SqlCom.Parameters.Add("@TakkaSNo", Trim(.Rows(intI).Item("TakkaSno")))
                                Param = SqlCom.Parameters.Add("@OpType", Trim(.Rows(intI).Item("OpType")))
                                SqlCom.ExecuteNonQuery()
                            Next
                        End With
                    End If

                Catch ex As NullReferenceException
                End Try
                ' The closing DCINUpdDtl call with type 1 runs after both row loops have finished
                ' and is skipped for Delete, mirroring the DC OUT save.
                If Trim(dsDc.Tables("tblDcHdr").Rows(0).Item("OpType")) <> "Delete" Then DCINUpdDtl(cnt, 1)
            End If
            ProcDCInSave = cnt
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' Rollback undoes the header, both row loops and both DCINUpdDtl calls together,
            ' because all of them share this transaction.
            sqlTran.Rollback()
            ProcDCInSave = SqlExp.Message
        Finally
            SqlCom = Nothing
            sqlTran = Nothing
            Param = Nothing
            DisposeConnect()
        End Try
    End Function
End Class
