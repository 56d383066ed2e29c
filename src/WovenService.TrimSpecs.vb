' Saves and retrieves trim and fabric specification data as ASMX web methods that call SQL Server
' stored procedures. The three save methods turn the posted XmlDocument into a DataSet with
' cnvtToDs and open SqlCon with MakeConnect. They run every call of a request inside one
' transaction held in the non-local sqlTran, so a SqlException or a zero trim id rolls back
' everything written in that request. For each spec row they first call bTrimDetGet to resolve a
' trim id from the matching detail row, then write the spec. The four retrieval methods fill the
' non-local DS through SqlDataAdapter, close the connection with DisposeConnect and return the
' result converted by GetXMLDoc.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Xml
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' The function name is assigned only on failure, so it returns Nothing when every row is saved
    ''' and otherwise the SqlException text or the data-too-long message. Table 0 holds spec rows
    ''' and table 1 trim detail rows, paired by index, so table 1 needs at least as many rows as
    ''' table 0.
    ''' </summary>
    <WebMethod(Description:="TrimSpec Save")> _
   Public Function bTrimSpecSave(ByVal XmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim DSTemp As New DataSet

        ' The conversion runs before the Try, so a failure here leaves the method before any
        ' connection is opened.
        DSTemp = cnvtToDs(XmlDoc)

        Try

            MakeConnect()
            ' Every command below is given this transaction, which SqlClient requires for commands
            ' on a connection with a pending local transaction.
            sqlTran = SqlCon.BeginTransaction
            ' With no tables the loop is skipped and an empty transaction is committed, so the
            ' call still returns Nothing, the success result.
            If DSTemp.Tables.Count <> 0 Then
                Dim TrimId As Long
                Dim RecCnt As Long
                With DSTemp.Tables(0).Rows
                    For RecCnt = 0 To .Count - 1

                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimDetGet"
                            .Transaction = sqlTran
                        End With
                        ' Row RecCnt of table 1 supplies the detail for row RecCnt of table 0; a
                        ' shorter table 1 raises IndexOutOfRangeException, which the SqlException
                        ' handler below does not catch.
                        With DSTemp.Tables(1).Rows(RecCnt)
                            ' Val reads leading digits and gives 0 for empty or non-numeric text,
                            ' e.g. "12" gives 12 and "abc" gives 0; Trim strips surrounding spaces
                            ' from the text columns.
                            sqlParam = sqlCmd.Parameters.Add("@TypeId", Val(.Item("TypeId")))
                            sqlParam = sqlCmd.Parameters.Add("@ContentId", Val(.Item("ContentId")))
                            sqlParam = sqlCmd.Parameters.Add("@UserCode", Trim(.Item("UserCode")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemDesc", Trim(.Item("ItemDesc")))
                            sqlParam = sqlCmd.Parameters.Add("@ItColor", Trim(.Item("ItColor")))
                            sqlParam = sqlCmd.Parameters.Add("@ItSize", Trim(.Item("ItSize")))
                            sqlParam = sqlCmd.Parameters.Add("@ItStyle", Trim(.Item("ItStyle")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemType", Trim(.Item("ItemType")))
                            sqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            sqlParam = sqlCmd.Parameters.Add("@ConvCalc", Val(.Item("ConvCalc")))
                            ' @TrimId is added last because Direction and DbType are set through
                            ' sqlParam, which holds the parameter added most recently; its value
                            ' after execution replaces the one sent.
                            sqlParam = sqlCmd.Parameters.Add("@TrimId", Val(.Item("TrimId")))
                            sqlParam.Direction = ParameterDirection.InputOutput
                            ' Int32 overrides the Double type inferred from Val, so the id travels
                            ' as a 32-bit integer in both directions.
                            sqlParam.DbType = DbType.Int32
                            sqlCmd.ExecuteNonQuery()
                            ' The output must be read before Parameters.Clear; the conversion to
                            ' Long is implicit.
                            TrimId = sqlParam.Value
                            sqlCmd.Parameters.Clear()
                        End With
                        ' A zero id counts as a failed detail write: the whole request is rolled
                        ' back and a fixed message returned. Exit Function inside the Try still
                        ' runs Finally, so the connection is disposed.
                        If TrimId = 0 Then
                            sqlTran.Rollback()
                            bTrimSpecSave = "Records Not Saving,Because of Data too long"
                            Exit Function
                        End If


                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimSpecSave"
                            .Transaction = sqlTran
                        End With
                        ' Spec fields come from row RecCnt of table 0, with the resolved trim id
                        ' taking the place of any id in the row.
                        With DSTemp.Tables(0).Rows(RecCnt)
                            sqlParam = sqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                            sqlParam = sqlCmd.Parameters.Add("@Approved", Trim(.Item("Approved")))
                            sqlParam = sqlCmd.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                            sqlParam = sqlCmd.Parameters.Add("@Spno", Val(.Item("Spno")))
                            ' Val turns the Long into a Double, so this parameter is typed from
                            ' that Double.
                            sqlParam = sqlCmd.Parameters.Add("@TrimId", Val(TrimId))
                            sqlParam = sqlCmd.Parameters.Add("@Color", Trim(.Item("Color")))
                            sqlParam = sqlCmd.Parameters.Add("@ASize", Trim(.Item("ASize")))
                            sqlParam = sqlCmd.Parameters.Add("@Qtypcs", Val(.Item("QtyPcs")))
                            sqlParam = sqlCmd.Parameters.Add("@Cons", Val(.Item("Cons")))
                            sqlParam = sqlCmd.Parameters.Add("@Allow", Val(.Item("Allow")))
                            sqlParam = sqlCmd.Parameters.Add("@Estimate", Val(.Item("Estimate")))
                            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                            sqlParam = sqlCmd.Parameters.Add("@Source", Trim(.Item("Source")))
                            sqlParam = sqlCmd.Parameters.Add("@Processtext", Trim(.Item("Processtext")))
                            sqlParam = sqlCmd.Parameters.Add("@Process", Trim(.Item("Process")))
                            sqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                            sqlParam = sqlCmd.Parameters.Add("@Vendorid", Val(.Item("VendorId")))
                            sqlParam = sqlCmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                            sqlParam = sqlCmd.Parameters.Add("@InsertId", Val(.Item("InsertId")))
                            sqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            ' The date is sent as trimmed text, leaving conversion to the
                            ' procedure's parameter type.
                            sqlParam = sqlCmd.Parameters.Add("@TrimReqDt", Trim(.Item("TrimReqDt")))
                            sqlParam = sqlCmd.Parameters.Add("@Divide", Val(.Item("Divide")))

                            sqlCmd.ExecuteNonQuery()

                        End With
                    Next
                End With
            End If
            ' Commit happens once after all rows, so a failure on a later row also undoes earlier
            ' ones.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' Only SqlException reaches this rollback; any other exception propagates after the
            ' Finally block runs.
            sqlTran.Rollback()
            bTrimSpecSave = SqlExp.Message
        Finally
            ' Finally runs on success, failure and the early Exit Function, and clearing sqlTran
            ' keeps a finished transaction out of the shared field.
            sqlCmd = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Same detail resolution and transaction handling as bTrimSpecSave, but the spec write hands
    ''' the whole request to the bTrimSpecSave procedure as XML instead of one parameter per column;
    ''' it returns Nothing on success.
    ''' </summary>
    <WebMethod(Description:="TrimSpec Save")> _
 Public Function MTrimSpecSavenew(ByVal XmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim DSTemp As New DataSet

        DSTemp = cnvtToDs(XmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DSTemp.Tables.Count <> 0 Then
                Dim TrimId As Long
                Dim RecCnt As Long
                With DSTemp.Tables(0).Rows
                    For RecCnt = 0 To .Count - 1

                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimDetGet"
                            .Transaction = sqlTran
                        End With
                        ' Table 1 rows pair with table 0 rows by index, as in bTrimSpecSave.
                        With DSTemp.Tables(1).Rows(RecCnt)
                            sqlParam = sqlCmd.Parameters.Add("@TypeId", Val(.Item("TypeId")))
                            sqlParam = sqlCmd.Parameters.Add("@ContentId", Val(.Item("ContentId")))
                            sqlParam = sqlCmd.Parameters.Add("@UserCode", Trim(.Item("UserCode")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemDesc", Trim(.Item("ItemDesc")))
                            sqlParam = sqlCmd.Parameters.Add("@ItColor", Trim(.Item("ItColor")))
                            sqlParam = sqlCmd.Parameters.Add("@ItSize", Trim(.Item("ItSize")))
                            sqlParam = sqlCmd.Parameters.Add("@ItStyle", Trim(.Item("ItStyle")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemType", Trim(.Item("ItemType")))
                            sqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            sqlParam = sqlCmd.Parameters.Add("@ConvCalc", Val(.Item("ConvCalc")))
                            sqlParam = sqlCmd.Parameters.Add("@TrimId", Val(.Item("TrimId")))
                            sqlParam.Direction = ParameterDirection.InputOutput
                            sqlParam.DbType = DbType.Int32
                            sqlCmd.ExecuteNonQuery()
                            TrimId = sqlParam.Value
                            sqlCmd.Parameters.Clear()
                        End With
                        ' Same zero-id rule: roll back the request and return the fixed message.
                        If TrimId = 0 Then
                            sqlTran.Rollback()
                            MTrimSpecSavenew = "Records Not Saving,Because of Data too long"
                            Exit Function
                        End If


                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimSpecSave"
                            .Transaction = sqlTran
                        End With

                        ' @Optype always comes from the first row of table 0, and @DetailDoc is
                        ' the whole DataSet as XML; the resolved trim id is not sent. The call is
                        ' inside the loop, so with three rows in table 0 the same document is sent
                        ' three times.
                        sqlParam = sqlCmd.Parameters.Add("@Optype", Trim(DSTemp.Tables(0).Rows(0).Item("Optype")))
                        sqlParam = sqlCmd.Parameters.Add("@DetailDoc", DSTemp.GetXml)
                        sqlCmd.ExecuteNonQuery()
                    Next
                End With
            End If
            ' One commit covers every detail lookup and document write of the request.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            sqlTran.Rollback()
            MTrimSpecSavenew = SqlExp.Message
        Finally
            sqlCmd = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="TrimSpec Save")> _
    Public Function bTrimSpecSaveNew(ByVal XmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim DSTemp As New DataSet

        DSTemp = cnvtToDs(XmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DSTemp.Tables.Count <> 0 Then
                Dim TrimId As Long
                Dim RecCnt As Long
                With DSTemp.Tables(0).Rows
                    For RecCnt = 0 To .Count - 1

                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimDetGet"
                            .Transaction = sqlTran
                        End With
                        With DSTemp.Tables(1).Rows(RecCnt)
                            sqlParam = sqlCmd.Parameters.Add("@TypeId", Val(.Item("TypeId")))
                            sqlParam = sqlCmd.Parameters.Add("@ContentId", Val(.Item("ContentId")))
                            sqlParam = sqlCmd.Parameters.Add("@UserCode", Trim(.Item("UserCode")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemDesc", Trim(.Item("ItemDesc")))
                            sqlParam = sqlCmd.Parameters.Add("@ItColor", Trim(.Item("ItColor")))
                            sqlParam = sqlCmd.Parameters.Add("@ItSize", Trim(.Item("ItSize")))
                            sqlParam = sqlCmd.Parameters.Add("@ItStyle", Trim(.Item("ItStyle")))
                            sqlParam = sqlCmd.Parameters.Add("@ItemType", Trim(.Item("ItemType")))
                            sqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Item("Unit")))
                            sqlParam = sqlCmd.Parameters.Add("@ConvCalc", Val(.Item("ConvCalc")))
                            sqlParam = sqlCmd.Parameters.Add("@TrimId", Val(.Item("TrimId")))
                            sqlParam.Direction = ParameterDirection.InputOutput
                            sqlParam.DbType = DbType.Int32
                            sqlCmd.ExecuteNonQuery()
                            ' The id returned by bTrimDetGet decides both the rollback check and
                            ' the @TrimId sent to the spec write.
                            TrimId = sqlParam.Value
                            sqlCmd.Parameters.Clear()
                        End With
                        If TrimId = 0 Then
                            sqlTran.Rollback()
                            bTrimSpecSaveNew = "Records Not Saving,Because of Data too long"
                            Exit Function
                        End If


                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCmd
                            .Connection = SqlCon
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "bTrimSpecSaveNew"
                            .Transaction = sqlTran
                        End With
                        With DSTemp.Tables(0).Rows(RecCnt)
                            sqlParam = sqlCmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                            sqlParam = sqlCmd.Parameters.Add("@Approved", Trim(.Item("Approved")))
                            sqlParam = sqlCmd.Parameters.Add("@Orderid", Val(.Item("Orderid")))
                            sqlParam = sqlCmd.Parameters.Add("@Spno", Val(.Item("Spno")))
                            ' The resolved id replaces any TrimId present in the spec row.
                            sqlParam = sqlCmd.Parameters.Add("@TrimId", Val(TrimId))
                            sqlParam = sqlCmd.Parameters.Add("@Color", Trim(.Item("Color")))
                            sqlParam = sqlCmd.Parameters.Add("@ASize", Trim(.Item("ASize")))
                            sqlParam = sqlCmd.Parameters.Add("@Qtypcs", Val(.Item("QtyPcs")))
                            sqlParam = sqlCmd.Parameters.Add("@Cons", Val(.Item("Cons")))
                            sqlParam = sqlCmd.Parameters.Add("@Allow", Val(.Item("Allow")))
                            sqlParam = sqlCmd.Parameters.Add("@Estimate", Val(.Item("Estimate")))
                            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                            sqlParam = sqlCmd.Parameters.Add("@Source", Trim(.Item("Source")))
                            sqlParam = sqlCmd.Parameters.Add("@Processtext", Trim(.Item("Processtext")))
                            sqlParam = sqlCmd.Parameters.Add("@Process", Trim(.Item("Process")))
                            sqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                            sqlParam = sqlCmd.Parameters.Add("@Vendorid", Val(.Item("VendorId")))
                            sqlParam = sqlCmd.Parameters.Add("@Slno", Val(.Item("Slno")))
                            sqlParam = sqlCmd.Parameters.Add("@InsertId", Val(.Item("InsertId")))
                            ' UnitId goes through Trim as text, not through Val.
                            sqlParam = sqlCmd.Parameters.Add("@UnitId", Trim(.Item("UnitId")))
                            sqlParam = sqlCmd.Parameters.Add("@TrimReqDt", Trim(.Item("TrimReqDt")))
                            sqlParam = sqlCmd.Parameters.Add("@Divide", Val(.Item("Divide")))

                            ' Pkg is text; QtyPerPkg and TotalQty go through Val, so blank values
                            ' arrive as 0 rather than null.
                            sqlParam = sqlCmd.Parameters.Add("@Pkg", Trim(.Item("Pkg")))
                            sqlParam = sqlCmd.Parameters.Add("@QtyPerPkg", Val(.Item("QtyPerPkg")))
                            sqlParam = sqlCmd.Parameters.Add("@TotalQty", Val(.Item("TotalQty")))
                            sqlCmd.ExecuteNonQuery()

                        End With
                    Next
                End With
            End If
            ' Commit runs only after every row has passed the zero-id check and both procedure
            ' calls.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            sqlTran.Rollback()
            bTrimSpecSaveNew = SqlExp.Message
        Finally
            sqlCmd = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Runs bFabricSpecRet for one Ipono and returns all its result sets as XML. On any exception
    ''' inside the Try the connection is closed and the function ends without a Return, so the
    ''' caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Fabric Spec Details to Get")> _
   Public Function bFabSpecRet(ByVal lngIpono As Long) As XmlDocument

        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lngRecAdded As Long

        ' DS lives outside the method and is replaced on each call, so tables from an earlier call
        ' are not carried over.
        DS = New DataSet
        ' MakeConnect sits outside the Try, so a connection failure propagates to the caller
        ' instead of producing Nothing.
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bFabricSpecRet"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val widens the Long to a Double, and the parameter type is inferred from that
            ' Double.
            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            ' Fill uses the already open SqlCon and leaves it open, which is why DisposeConnect
            ' follows; each result set becomes its own table in DS.
            SqlDataAdap.Fill(DS)
            ' The connection is released before building the XML, which needs only the filled
            ' DataSet.
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)

            Return XmlDoc
        Catch ex As Exception
            ' After closing the connection the method falls out of the Try with no Return, so it
            ' returns Nothing.
            DisposeConnect()


        End Try

    End Function
    ''' <summary>
    ''' Same pattern as bFabSpecRet, but reads through the bTrimSpecRet procedure.
    ''' </summary>
    <WebMethod(Description:="Trim Spec Details to Get")> _
   Public Function bTrimSpecRet(ByVal lngIpono As Long) As XmlDocument

        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lngRecAdded As Long

        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bTrimSpecRet"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The Ipono is the only filter sent to the procedure.
            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)

            Return XmlDoc
        Catch ex As Exception
            ' Any exception yields Nothing after the connection is closed.
            DisposeConnect()


        End Try

    End Function
    ''' <summary>
    ''' Same pattern as bTrimSpecRet, but the stored procedure is bTrimSpecRetrieve.
    ''' </summary>
    <WebMethod(Description:="Trim Spec Details to Get")> _
   Public Function bTrimSpecRetFormSampleReq(ByVal lngIpono As Long) As XmlDocument

        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lngRecAdded As Long

        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bTrimSpecRetrieve"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Same single Ipono filter as bTrimSpecRet.
            sqlParam = sqlCmd.Parameters.Add("@Ipono", Val(lngIpono))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' A failed fill or conversion returns Nothing after the connection is closed.
            DisposeConnect()


        End Try

    End Function
    ''' <summary>
    ''' Retrieves trim specs through bTrimSpecRetDelNew, keyed by order id rather than Ipono; errors
    ''' inside the Try return Nothing.
    ''' </summary>
    <WebMethod(Description:="Trim Spec Details to Get")> _
   Public Function bTrimSpecRetNew(ByVal lngOrderid As Long, ByVal Optype As String) As XmlDocument

        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lngRecAdded As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bTrimSpecRetDelNew"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@Orderid", Val(lngOrderid))
            ' The procedure always receives the literal "Ret" as @Optype and an empty @StrCond.
            sqlParam = sqlCmd.Parameters.Add("@Optype", "Ret")
            sqlParam = sqlCmd.Parameters.Add("@StrCond", "")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            ' Each result set of the procedure becomes a table in the non-local DS that GetXMLDoc
            ' then converts.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            ' The connection is closed and the method returns Nothing.
            DisposeConnect()


        End Try

    End Function
End Class
