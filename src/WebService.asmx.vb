' Exposes order assortments through SOAP web methods on WovenService, in two parallel families:
' one calls the rAssort stored procedures and the other the bCAssort cut-assortment procedures.
' Write methods take an XmlDocument, turn it into a DataSet with cnvtToDs, and send each header
' row and each detail row through stored procedures inside one transaction on the class-level
' SqlCon, with update calls around the inserts. Read methods fill the class-level DS from a
' retrieve procedure and return it as XML through GetXMLDoc. Every method opens the connection
' with MakeConnect and calls DisposeConnect in Finally, and the transactional methods also clear
' the shared sqlTran field there.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region " Assortment "

    ''' <summary>
    ''' Writes one order's assortment in a single transaction. Unless the first detail row's Optype
    ''' is "New", rAssortUpdate is first called with Optype "Del". Then every tblAssortHdr row goes
    ''' to rAssortHdrInsert and every tblAssortDtl row to rAssortDtlnsert. Finally rAssortUpdate
    ''' runs again with the row's own Optype. The function returns Nothing when everything commits,
    ''' or the exception message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Assortment Insert")> _
    Public Function rAssortmentInsert(ByVal XmlDoc As XmlDocument) As String
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        Dim dsAssort As DataSet
        Dim objSqlCmdDtl As SqlCommand
        Dim objSqlParamDtl As New SqlClient.SqlParameter
        dsAssort = New DataSet
        ' cnvtToDs's result replaces the DataSet created on the line above. The call sits outside
        ' Try, so a document it cannot convert raises to the caller instead of returning a
        ' message.
        dsAssort = cnvtToDs(XmlDoc)
        Try
            Dim lngCount As Long
            MakeConnect()
            Dim rowCount As Integer
            ' The transaction lives in the class-level sqlTran so that every command below can
            ' enlist in it. Each command must set .Transaction, because SqlClient refuses to run a
            ' command on a connection with a pending local transaction unless the command is
            ' enlisted.
            sqlTran = SqlCon.BeginTransaction
            ' If the converted document has no tables, nothing is executed, the empty transaction
            ' commits and the function returns Nothing.
            If dsAssort.Tables.Count <> 0 Then
                ' The order id and Optype for both update calls come from the first detail row
                ' only. If tblAssortDtl is missing or empty, this line throws, the catch rolls
                ' back and the message is returned.
                With dsAssort.Tables("tblAssortDtl").Rows(0)
                    ' Trim turns the cell into a string. Any value other than "New" after
                    ' trimming, such as "Edit" or a blank, runs the pre-step.
                    If Trim(.Item("Optype")) <> "New" Then
                        objSqlCmdDtl = New SqlCommand
                        objSqlParamDtl = New SqlParameter
                        With objSqlCmdDtl
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "rAssortUpdate"
                            .Transaction = sqlTran
                        End With
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        ' The pre-step always sends the literal "Del" rather than the row's
                        ' Optype, and it runs before any header or detail insert of this call.
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", "Del")
                        objSqlCmdDtl.ExecuteNonQuery()
                    End If
                End With
                ' Each header row becomes one rAssortHdrInsert call on a fresh command. Text
                ' columns go through Trim and numeric columns through Val.
                For rowCount = 0 To dsAssort.Tables("tblAssortHdr").Rows.Count - 1
                    With dsAssort.Tables("tblAssortHdr").Rows(rowCount)
                        objSqlCmd = New SqlCommand
                        objSqlParam = New SqlParameter
                        With objSqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "rAssortHdrInsert"
                            .Transaction = sqlTran
                        End With
                        objSqlParam = objSqlCmd.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Color", Trim(.Item("Color")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ColorSlNo", Trim(.Item("ColorSlNo")))
                        ' Val parses the leading number of the cell's text and yields a Double.
                        ' For example, "120 pcs" sends 120 and an empty cell sends 0.
                        ' Parameters.Add(name, value) infers the parameter type from that Double.
                        objSqlParam = objSqlCmd.Parameters.Add("@Qty", Val(.Item("Qty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@OrderQty", Val(.Item("OrderQty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Allow", Val(.Item("Allow")))
                        objSqlParam = objSqlCmd.Parameters.Add("@AssortType", Trim(.Item("AssortType")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Rate", Val(.Item("Rate")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ColorId", Val(.Item("ColorId")))
                        objSqlParam = objSqlCmd.Parameters.Add("@AssortId", Val(.Item("AssortId")))
                        objSqlCmd.ExecuteNonQuery()
                    End With

                Next
                ' Details are inserted only after every header. Because they share the
                ' transaction, the procedure already sees this call's header rows.
                For rowCount = 0 To dsAssort.Tables("tblAssortDtl").Rows.Count - 1
                    With dsAssort.Tables("tblAssortDtl").Rows(rowCount)
                        objSqlCmdDtl = New SqlCommand
                        objSqlParamDtl = New SqlParameter
                        With objSqlCmdDtl
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "rAssortDtlnsert"
                            .Transaction = sqlTran
                        End With
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Color", Trim(.Item("Color")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ColorSlNo", Trim(.Item("ColorSlNo")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Qty", Val(.Item("Qty")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@OrderQty", Val(.Item("OrderQty")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ASize", Trim(.Item("ASize")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@SizeSlNo", Trim(.Item("SizeSlNo")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Ratio", Val(.Item("Ratio")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ColorId", Val(.Item("ColorId")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@SizeId", Val(.Item("SizeId")))
                        objSqlCmdDtl.ExecuteNonQuery()
                    End With
                Next
                ' The closing rAssortUpdate has the same shape as the pre-step but sends the first
                ' detail row's real Optype, after all inserts. For a "New" document it is the only
                ' update call.
                With dsAssort.Tables("tblAssortDtl").Rows(0)
                    objSqlCmdDtl = New SqlCommand
                    objSqlParamDtl = New SqlParameter
                    With objSqlCmdDtl
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "rAssortUpdate"
                        .Transaction = sqlTran
                    End With
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    objSqlCmdDtl.ExecuteNonQuery()
                End With
            End If


            ' Commit is reached only if every procedure succeeded. Any failure above jumps to the
            ' catch with nothing committed.
            sqlTran.Commit()
        Catch exp As Exception
            ' Finally clears sqlTran after every call, so it is Nothing when MakeConnect or
            ' BeginTransaction failed. This check avoids calling Rollback when no transaction
            ' exists.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' Callers tell failure from success by the returned string: the message text on error,
            ' Nothing otherwise.
            Return exp.Message
        Finally
            objSqlCmdDtl = Nothing
            objSqlParamDtl = Nothing
            objSqlCmd = Nothing
            objSqlParam = Nothing
            sqlTran = Nothing
            ' DisposeConnect runs on every exit path, including the Return inside the catch.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one order's assortment through rAssortRetrieve and returns what the procedure yields
    ''' as an XmlDocument built by GetXMLDoc. The intermediate DataSet is kept in the class-level
    ''' DS.
    ''' </summary>
    <WebMethod(Description:="Assort Details to Get")> _
    Public Function AssortRet(ByVal lngOrderid As Long, ByVal Optype As String) As XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        DS = New DataSet
        ' MakeConnect sits outside Try, so a connection failure propagates to the caller instead
        ' of reaching the empty handler below.
        MakeConnect()
        Try
            objSqlCmd = New SqlCommand
            objSqlParam = New SqlClient.SqlParameter
            With objSqlCmd
                .Connection = SqlCon
                .CommandText = "rAssortRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val widens the Long to a Double, so 1042 is sent as 1042.0, and the inferred
            ' parameter type follows that Double.
            objSqlParam = objSqlCmd.Parameters.Add("@Orderid", Val(lngOrderid))
            objSqlParam = objSqlCmd.Parameters.Add("@Optype", Trim(Optype))
            SqlDataAdap = New SqlClient.SqlDataAdapter(objSqlCmd)
            ' Fill adds one table to DS per result set, named Table, Table1 and so on. No
            ' transaction is opened, because this method only reads.
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument()
            ' GetXMLDoc's result replaces the XmlDocument created on the line above.
            xmlDoc = GetXMLDoc(DS)
            Return (xmlDoc)
        Catch exp As Exception
        Finally
            ' The handler above is empty, so after any exception inside Try the function ends
            ' without a Return and the caller receives Nothing instead of a document.
            ' DisposeConnect still runs.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs rAssortDelete for one order id in its own transaction. It returns Nothing after a
    ''' commit, or the message after a SqlException rollback.
    ''' </summary>
    <WebMethod(Description:="Assort Details to Delete")> _
    Public Function AssortDel(ByVal lngOrderid As Long) As String
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        Try
            Dim lngCount As Long
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            objSqlCmd = New SqlCommand
            objSqlParam = New SqlClient.SqlParameter
            With objSqlCmd
                .Connection = SqlCon
                .CommandText = "rAssortDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            objSqlParam = objSqlCmd.Parameters.Add("@Orderid", Val(lngOrderid))
            objSqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch exp As SqlException
            ' Only SqlException is handled here. Other exception types pass to the caller after
            ' Finally has cleared sqlTran and called DisposeConnect.
            sqlTran.Rollback()
            Return exp.Message
        Finally
            sqlTran = Nothing
            objSqlCmd = Nothing
            objSqlParam = Nothing
            DisposeConnect()
        End Try
    End Function


#End Region

#Region " Cut Assortment "

    ''' <summary>
    ''' Cut-assortment counterpart of AssortDel. bCAssortDelete takes four keys, Ipono, OrderId,
    ''' OrderSlno and ConSlno, each sent as a Double through Val, with the same commit, rollback and
    ''' return conventions.
    ''' </summary>
    <WebMethod(Description:="Assort Details to Delete")> _
    Public Function CAssortDel(ByVal lngIpono As Long, ByVal lngOrderid As Long, ByVal lngOrderSlno As Long, ByVal lngConSlno As Long) As String
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        Try
            Dim lngCount As Long
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            objSqlCmd = New SqlCommand
            objSqlParam = New SqlClient.SqlParameter
            With objSqlCmd
                .Connection = SqlCon
                .CommandText = "bCAssortDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            objSqlParam = objSqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            objSqlParam = objSqlCmd.Parameters.Add("@OrderId", Val(lngOrderid))
            objSqlParam = objSqlCmd.Parameters.Add("@OrderSlno", Val(lngOrderSlno))
            objSqlParam = objSqlCmd.Parameters.Add("@ConSlno", Val(lngConSlno))

            objSqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch exp As SqlException
            sqlTran.Rollback()
            Return exp.Message
        Finally
            sqlTran = Nothing
            objSqlCmd = Nothing
            objSqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Assortment Insert")> _
    Public Function bCAssortmentInsert(ByVal XmlDoc As XmlDocument) As String
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        Dim dsAssort As DataSet
        Dim objSqlCmdDtl As SqlCommand
        Dim objSqlParamDtl As New SqlClient.SqlParameter
        dsAssort = New DataSet
        dsAssort = cnvtToDs(XmlDoc)
        Try
            Dim lngCount As Long
            MakeConnect()
            Dim rowCount As Integer
            sqlTran = SqlCon.BeginTransaction
            If dsAssort.Tables.Count <> 0 Then
                ' If tblAssortHdr is missing or has no rows, this line throws, and the catch rolls
                ' back and returns the message.
                With dsAssort.Tables("tblAssortHdr").Rows(0)
                    If Trim(.Item("Optype")) <> "New" Then
                        objSqlCmdDtl = New SqlCommand
                        objSqlParamDtl = New SqlParameter
                        With objSqlCmdDtl
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bCAssortUpdate"
                            .Transaction = sqlTran
                        End With
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Ipono", Val(.Item("Ipono")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@OrderSlno", Val(.Item("OrderSlno")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ConSlno", Val(.Item("ConSlno")))
                        ' The two bCAssortUpdate calls send identical arguments apart from this
                        ' value. For a "New" document this one is skipped, so only the RowNo 1
                        ' call reaches the procedure.
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@RowNo", 0)
                        objSqlCmdDtl.ExecuteNonQuery()
                    End If
                End With
                For rowCount = 0 To dsAssort.Tables("tblAssortHdr").Rows.Count - 1
                    With dsAssort.Tables("tblAssortHdr").Rows(rowCount)
                        objSqlCmd = New SqlCommand
                        objSqlParam = New SqlParameter
                        With objSqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bCAssortHdrInsert"
                            .Transaction = sqlTran
                        End With
                        objSqlParam = objSqlCmd.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Color", Trim(.Item("Color")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ColorSlNo", Trim(.Item("ColorSlNo")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Qty", Val(.Item("Qty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@OrderQty", Val(.Item("OrderQty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Allow", Val(.Item("Allow")))
                        objSqlParam = objSqlCmd.Parameters.Add("@AssortType", Trim(.Item("AssortType")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Rate", Val(.Item("Rate")))
                        objSqlParam = objSqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        ' Cut-assortment headers also carry OrderSlno, ConSlno and the cancel,
                        ' hold and ship quantities, but no AssortId, unlike rAssortHdrInsert.
                        objSqlParam = objSqlCmd.Parameters.Add("@OrderSlno", Val(.Item("OrderSlno")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ConSlno", Val(.Item("ConSlno")))
                        objSqlParam = objSqlCmd.Parameters.Add("@CancelQty", Val(.Item("CancelQty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@HoldQty", Val(.Item("HoldQty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ShipQty", Val(.Item("ShipQty")))
                        objSqlParam = objSqlCmd.Parameters.Add("@ColorId", Val(.Item("ColorId")))
                        objSqlCmd.ExecuteNonQuery()
                    End With

                Next
                ' Details are inserted after all headers. Each row carries OrderSlno and ConSlno
                ' but no SizeId, unlike rAssortDtlnsert.
                For rowCount = 0 To dsAssort.Tables("tblAssortDtl").Rows.Count - 1
                    With dsAssort.Tables("tblAssortDtl").Rows(rowCount)
                        objSqlCmdDtl = New SqlCommand
                        objSqlParamDtl = New SqlParameter
                        With objSqlCmdDtl
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bCAssortDtlnsert"
                            .Transaction = sqlTran
                        End With
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Color", Trim(.Item("Color")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ColorSlNo", Trim(.Item("ColorSlNo")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Qty", Val(.Item("Qty")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@OrderQty", Val(.Item("OrderQty")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ASize", Trim(.Item("ASize")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@SizeSlNo", Trim(.Item("SizeSlNo")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Ratio", Val(.Item("Ratio")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", Trim(.Item("Optype")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@OrderSlno", Val(.Item("OrderSlno")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ConSlno", Val(.Item("ConSlno")))
                        objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ColorId", Val(.Item("ColorId")))
                        objSqlCmdDtl.ExecuteNonQuery()
                    End With
                Next
                ' The closing bCAssortUpdate reads Ipono, OrderSlno and ConSlno from the first
                ' header row, so those columns must be present there, or Val and Trim fail and the
                ' transaction rolls back.
                With dsAssort.Tables("tblAssortHdr").Rows(0)
                    objSqlCmdDtl = New SqlCommand
                    objSqlParamDtl = New SqlParameter
                    With objSqlCmdDtl
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "bCAssortUpdate"
                        .Transaction = sqlTran
                    End With
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Orderid", Trim(.Item("Orderid")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@Ipono", Val(.Item("Ipono")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@OrderSlno", Val(.Item("OrderSlno")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@ConSlno", Val(.Item("ConSlno")))
                    objSqlParamDtl = objSqlCmdDtl.Parameters.Add("@RowNo", 1)
                    objSqlCmdDtl.ExecuteNonQuery()
                End With
            End If

            sqlTran.Commit()
        Catch exp As Exception
            ' The same null check as in rAssortmentInsert, covering a failure before
            ' BeginTransaction assigned sqlTran.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return exp.Message
        Finally
            objSqlCmdDtl = Nothing
            objSqlParamDtl = Nothing
            objSqlCmd = Nothing
            objSqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Reads cut-assortment data through bCAssortRetrieve, filtered by OrderSlno and ConSlno as
    ''' well as order id and Optype, and converts the filled class-level DS to XML. As in AssortRet,
    ''' an exception inside Try ends the call with Nothing.
    ''' </summary>
    <WebMethod(Description:="Assort Details to Get")> _
    Public Function bCAssortRet(ByVal lngOrderid As Long, ByVal LngOrderSlno As Long, ByVal lngConSlno As Long, ByVal Optype As String) As XmlDocument
        Dim objSqlCmd As SqlCommand
        Dim objSqlParam As New SqlClient.SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            objSqlCmd = New SqlCommand
            objSqlParam = New SqlClient.SqlParameter
            With objSqlCmd
                .Connection = SqlCon
                .CommandText = "bCAssortRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With
            objSqlParam = objSqlCmd.Parameters.Add("@Orderid", Val(lngOrderid))
            objSqlParam = objSqlCmd.Parameters.Add("@OrderSlno", Val(LngOrderSlno))
            objSqlParam = objSqlCmd.Parameters.Add("@ConSlno", Val(lngConSlno))
            objSqlParam = objSqlCmd.Parameters.Add("@Optype", Trim(Optype))
            SqlDataAdap = New SqlClient.SqlDataAdapter(objSqlCmd)
            ' Each result set of bCAssortRetrieve becomes a table in DS named Table, Table1 and so
            ' on, and GetXMLDoc receives the DataSet in that form.
            SqlDataAdap.Fill(DS)
            Dim xmlDoc As New XmlDocument()
            xmlDoc = GetXMLDoc(DS)
            Return (xmlDoc)
        Catch exp As Exception
        Finally
            DisposeConnect()
        End Try
    End Function


#End Region

End Class
