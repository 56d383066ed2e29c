' These web methods run SQL Server stored procedures for trim purchase orders and fabric spec
' lookups, and return each result set as an XmlDocument built by GetXMLDoc. The retrieval methods
' all follow one path: MakeConnect opens the class-level SqlCon, a stored-procedure command is
' built on it, SqlDataAdap fills the class-level DS, DisposeConnect closes the connection, and DS
' is converted to XML. Saving goes the other way. cnvtToDs turns the posted XmlDocument into a
' DataSet, the header is inserted first to fix the PO number, then each detail row is inserted and
' TrimPurUpdDtl runs before and after. Every call reassigns DS and SqlDataAdap.
Imports System.Web.Services
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs bTrimPurRetDel for one PO and operation type. Any exception is swallowed, so the caller
    ''' then gets Nothing instead of a document.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Details to Get")> _
    Public Function bTrimPurRet(ByVal lngPono As Long, ByVal Optype As String) As XmlDocument
        Dim SqlCommand As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Dim intCount As Long
        Dim XmlDoc As XmlDocument
        Try
            SqlCommand = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "bTrimPurRetDel"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Parameters.Add(name, value) infers the SQL type from the value. Val turns the Long
            ' into a Double, so @Pono is sent as a floating value.
            Param = SqlCommand.Parameters.Add("@Pono", Val(lngPono))
            Param = SqlCommand.Parameters.Add("@Optype", Optype)
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            ' The connection is closed before conversion, because GetXMLDoc works only on the
            ' filled in-memory DataSet.
            Call DisposeConnect()
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Expects a tbltrimPurHdr table, of which only row 0 is read, and a tblTrimPurDtl table. The
    ''' header must be saved first, because the detail inserts need the PO number it yields.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Save")> _
    Public Function bTrimPurchaseSave(ByVal XmlDoc As XmlDocument) As String
        Dim strEmpcode As String
        Dim lngPONO As Long
        Dim SqlCommand As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        Dim intCount As Integer
        Dim Param1 As SqlClient.SqlParameter
        Param1 = New SqlClient.SqlParameter
        Dim DSSave As New DataSet
        ' The XML is converted before any connection is opened, so a bad document fails without
        ' touching the database.
        DSSave = cnvtToDs(XmlDoc)
        Call MakeConnect()
        Try
            ' A table looked up by a name that does not exist comes back as Nothing. Rows(0) then
            ' raises a NullReferenceException, which the outer handlers catch.
            If DSSave.Tables.Count <> 0 Then
                SqlCommand = New SqlClient.SqlCommand
                Param = New SqlClient.SqlParameter
                Param1 = New SqlClient.SqlParameter
                With SqlCommand
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "bTrimPurHdrInsert"
                End With
                With DSSave.Tables("tbltrimPurHdr").Rows(0)
                    ' @Pono is an InputOutput Int, so bTrimPurHdrInsert can write back a newly
                    ' assigned PO number in place of the value sent from the row.
                    Param1 = SqlCommand.Parameters.Add("@Pono", Trim(.Item("Pono")))
                    Param1.Direction = ParameterDirection.InputOutput
                    Param1.SqlDbType = SqlDbType.Int
                    Param = SqlCommand.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    Param = SqlCommand.Parameters.Add("@Podt", Trim(.Item("Podt")))
                    Param = SqlCommand.Parameters.Add("@Deldt", Trim(.Item("Deldt")))
                    Param = SqlCommand.Parameters.Add("@Potype", Trim(.Item("Potype")))
                    Param = SqlCommand.Parameters.Add("@VendorId", Val(.Item("VendorId")))
                    Param = SqlCommand.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    Param = SqlCommand.Parameters.Add("@Purtype", Trim(.Item("Purtype")))
                    Param = SqlCommand.Parameters.Add("@Source", Val(.Item("Source")))
                    SqlCommand.ExecuteNonQuery()
                    ' For a "New" header the number comes from the procedure's output. Otherwise
                    ' the row's own Pono is used; for example, Pono "1045" with Optype "Edit"
                    ' gives lngPONO = 1045.
                    If Trim(.Item("Optype")) = "New" Then
                        lngPONO = Param1.Value
                    Else
                        lngPONO = Val(.Item("Pono"))
                    End If

                    ' For an existing PO, TrimPurUpdDtl runs with Type 0 before the detail rows
                    ' are inserted. Type 1 runs after them, so the order of these two calls
                    ' matters.
                    If Trim(.Item("Optype")) <> "New" Then
                        TrimPurUpdDtl(lngPONO, 0)
                    End If
                End With
            End If
            Try
                ' This lookup and the With below spell the table name differently. Both resolve,
                ' because DataSet table lookup falls back to a case-insensitive match when only
                ' one table fits.
                If DSSave.Tables("tblTrimPurdtl").Rows.Count <> 0 Then
                    With DSSave.Tables("tblTrimPurDtl")

                        ' Each detail row gets its own command and its own round trip. Every row
                        ' is stamped with the header's lngPONO, whatever Pono the row carries, but
                        ' each row sends its own Optype.
                        For intCount = 0 To .Rows.Count - 1

                            SqlCommand = New SqlClient.SqlCommand
                            Param = New SqlClient.SqlParameter
                            SqlCommand.Connection = SqlCon
                            SqlCommand.CommandText = "bTrimPurDtlInsert"
                            SqlCommand.CommandType = CommandType.StoredProcedure
                            Param = SqlCommand.Parameters.Add("@Optype", Trim(.Rows(intCount).Item("Optype")))
                            Param = SqlCommand.Parameters.Add("@Pono", Val(lngPONO))
                            Param = SqlCommand.Parameters.Add("@TrimId", Val(.Rows(intCount).Item("TrimId")))
                            Param = SqlCommand.Parameters.Add("@Allow", Val(.Rows(intCount).Item("Allow")))
                            Param = SqlCommand.Parameters.Add("@nQty", Val(.Rows(intCount).Item("nQty")))
                            Param = SqlCommand.Parameters.Add("@nRate", Val(.Rows(intCount).Item("nRate")))
                            Param = SqlCommand.Parameters.Add("@Amount", Val(.Rows(intCount).Item("Amount")))
                            Param = SqlCommand.Parameters.Add("@Unit", Trim(.Rows(intCount).Item("Unit")))
                            Param = SqlCommand.Parameters.Add("@Tspno", Val(.Rows(intCount).Item("Tspno")))
                            Param = SqlCommand.Parameters.Add("@PoSlno", Val(.Rows(intCount).Item("PoSlno")))
                            SqlCommand.ExecuteNonQuery()
                        Next intCount
                        ' Called once, after all detail rows are in, with Type 1.
                        TrimPurUpdDtl(lngPONO, 1)

                    End With
                End If
            Catch exempdtl As NullReferenceException
                ' A failure in the detail stage shows its message and leaves the function, and no
                ' value is returned. Header work already executed is not undone here.
                MsgBox(exempdtl.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Trims Purchase")
                Exit Function
            Catch exempdtl As Exception
                MsgBox(exempdtl.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Trims Purchase")
                Exit Function
            End Try
        Catch ex1 As NullReferenceException
            MsgBox(ex1.Message, MsgBoxStyle.Critical, "Trims Purchase")
            Exit Function
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Trims Purchase")
            Exit Function
        Finally
            ' Finally runs even after Exit Function in any of the handlers above, so the
            ' connection opened at the top is always passed to DisposeConnect.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' A public helper, not exposed as a web method, that runs bTrimPurDtlUpdate for a PO with a
    ''' Type flag and returns its result as XML. It calls MakeConnect but never DisposeConnect, so
    ''' closing is left to the caller, as bTrimPurchaseSave does in its Finally. It also replaces
    ''' the class-level DS.
    ''' </summary>
    Public Function TrimPurUpdDtl(ByVal lngPoNO As Long, ByVal Type As Integer) As XmlDocument
        Dim SqlCommand As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Dim intCount As Long
        Dim XmlDoc As XmlDocument

        Try
            SqlCommand = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "bTrimPurDtlUpdate"
                .CommandType = CommandType.StoredProcedure
            End With

            Param = SqlCommand.Parameters.Add("@PONO", Val(lngPoNO))
            ' The Integer Type flag goes through Val, so it is sent as a Double. bTrimPurchaseSave
            ' passes 0 or 1.
            Param = SqlCommand.Parameters.Add("@Type", Val(Type))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Same retrieval pattern as bTrimPurRet, but KTrimGenPurRet_New takes only the PO number.
    ''' </summary>
    <WebMethod(Description:="Trim General Purchase Details to Get")> _
    Public Function KTrimGenPurRet(ByVal lngPono As Long) As XmlDocument
        Dim SqlCommand As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        DS = New DataSet
        Call MakeConnect()

        Dim XmlDoc As XmlDocument
        Try
            SqlCommand = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "KTrimGenPurRet_New"
                .CommandType = CommandType.StoredProcedure
            End With
            Param = SqlCommand.Parameters.Add("@Pono", Val(lngPono))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Passes six lookup inputs to kfabpurdtl and returns whatever result sets it produces. On any
    ''' exception it returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Spec Retrieve for Purchase")> _
    Public Function SpecRet(ByVal Type As Long, ByVal lngIPONO As Long, ByVal lngOrderId As Integer, ByVal strCond As String, ByVal strSource As String, ByVal ProcType As String) As XmlDocument
        Dim SqlCommand As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter
        Param = New SqlClient.SqlParameter
        DS = New DataSet
        Call MakeConnect()
        Dim XmlDoc As XmlDocument
        Try
            SqlCommand = New SqlClient.SqlCommand
            Param = New SqlClient.SqlParameter
            With SqlCommand
                .Connection = SqlCon
                .CommandText = "kfabpurdtl"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The numeric inputs go through Val, and the strings are trimmed, before they become
            ' parameters whose types are inferred from those values.
            Param = SqlCommand.Parameters.Add("@IPONO", Val(lngIPONO))
            Param = SqlCommand.Parameters.Add("@OrderId", Val(lngOrderId))
            Param = SqlCommand.Parameters.Add("@StrCond", Trim(strCond))
            Param = SqlCommand.Parameters.Add("@StrSource", Trim(strSource))
            Param = SqlCommand.Parameters.Add("@Type", Val(Type))
            Param = SqlCommand.Parameters.Add("@ProcType", Trim(ProcType))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCommand)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            XmlDoc = New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
        End Try
    End Function

End Class
