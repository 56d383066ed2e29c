Option Strict Off
Imports System
Imports System.Xml
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.EventArgs
Imports Microsoft.VisualBasic
Partial Public Class WovenService
    Inherits System.Web.Services.WebService
#Region "CostHdrRet"
    ''' <summary>
    ''' Exposes web methods that read costing, photo and print data from SQL Server stored
    ''' procedures, plus one method that saves a costing record with its process lines. Each read
    ''' method follows the same path: reset the class-level DS, open the shared connection with
    ''' MakeConnect, run one stored procedure keyed by a cost or sample number, fill DS, close with
    ''' DisposeConnect, and return either DS or an XmlDocument built by GetXMLDoc. Because DS,
    ''' SqlCon, SqlDataAdap and sqlTran are shared members, every method closes the connection on
    ''' both its success and failure paths. KPCostSave converts posted XML to a DataSet with
    ''' cnvtToDs and writes the header and its detail rows inside one transaction, returning the
    ''' cost number or an error message.
    ''' </summary>
    <WebMethod(Description:="Pre Costing Details To Get")> _
    Public Function CostHdrRet(ByVal lngCostno As Long) As System.Xml.XmlDocument

        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        ' Replacing the shared DS drops tables left by an earlier call, so only this procedure's
        ' result sets reach GetXMLDoc.
        DS = New DataSet()
        ' MakeConnect runs before the Try, so if opening fails the exception propagates without
        ' DisposeConnect being called here.
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bCostHdrDet"
                .CommandType = CommandType.StoredProcedure
            End With

            ' Val then CDbl turns the key into a Double, so ADO.NET infers a float parameter; for
            ' example 1042 is sent as 1042.0.
            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))

            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            ' Each result set returned by the procedure becomes its own table in DS, named Table,
            ' Table1 and so on by default.
            SqlDataAdap.Fill(DS)

            ' GetXMLDoc is given only DS, so the connection is no longer needed after Fill and is
            ' closed first.
            DisposeConnect()
            Dim xmlDoc As XmlDocument
            ' This assignment to the function name is not what callers get; the explicit Return of
            ' xmlDoc below supplies the result.
            CostHdrRet = New System.Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc 'Returning a well-formed XML document
        Catch ex As Exception
            DisposeConnect()
            ' The original exception is rethrown after closing, so the web service reports the
            ' database error to the caller.
            Throw
        End Try

    End Function
#End Region
#Region "KCostPhotoRetrieve"
    <WebMethod(Description:="Cost Photo Retrive")> _
    Public Function KCostPhotoRetrieve(ByVal lngCostNo As Integer) As DataSet
        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        ' The DataSet itself is returned instead of XML, and the web service serialises it for the
        ' caller.
        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KCostPhotoRetrieve"
                .CommandType = CommandType.StoredProcedure
                ' If the shared sqlTran is Nothing, the command runs outside any transaction.
                .Transaction = sqlTran
            End With

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostNo)))
            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#Region "CostHdrDet"
    ''' <summary>
    ''' Has no WebMethod attribute, so it is not exposed as a service operation; it runs the same
    ''' bCostHdrDet procedure as CostHdrRet and returns the same shape.
    ''' </summary>
    Public Function CostHdrDet(ByVal lngCostno As Long) As System.Xml.XmlDocument

        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bCostHdrDet"
                .CommandType = CommandType.StoredProcedure
            End With

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))


            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As XmlDocument
            CostHdrDet = New System.Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc 'Returning a well-formed XML document
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#Region "CostDtlRet"
    <WebMethod(Description:="Pre Costing dtl To Get")> _
    Public Function CostDtlRet(ByVal lngCostno As Long) As System.Xml.XmlDocument

        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bCostDtlRet"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The same procedure is called three times with @Type values T, F and P, each filling
            ' a separately named table.
            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            par = sqlCmd.Parameters.Add("@Type", "T")

            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            ' Naming the table puts this call's first result set in tblTrim instead of the default
            ' Table.
            SqlDataAdap.Fill(DS, "tblTrim")
            ' The command object is reused, so without clearing it would carry two @CostNo and two
            ' @Type parameters on the next call.
            sqlCmd.Parameters.Clear()
            par = New System.Data.SqlClient.SqlParameter

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            par = sqlCmd.Parameters.Add("@Type", "F")

            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblFabric")
            sqlCmd.Parameters.Clear()


            par = New System.Data.SqlClient.SqlParameter

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            par = sqlCmd.Parameters.Add("@Type", "P")

            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            ' This is the last pass, so the parameters are left in place because the command is
            ' not used again.
            SqlDataAdap.Fill(DS, "tblProcess")

            DisposeConnect()
            Dim xmlDoc As XmlDocument
            CostDtlRet = New System.Xml.XmlDocument
            ' At this point DS holds tblTrim, tblFabric and tblProcess, in that order.
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc 'Returning a well-formed XML document
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#Region "CostPrintRet"
    <WebMethod(Description:="Costing Print Retrieve")> _
    Public Function CostPrintRet(ByVal lngCostno As Long, ByVal LngAmendNo As Long) As System.Xml.XmlDocument


        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KCostingPrint"
                .CommandType = CommandType.StoredProcedure
            End With

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            ' Both the cost number and the amendment number go to KCostingPrint as Doubles.
            par = sqlCmd.Parameters.Add("@AmendNo", CDbl(Val(LngAmendNo)))
            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            DisposeConnect()
            Dim xmlDoc As XmlDocument
            CostPrintRet = New System.Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc 'Returning a well-formed XML document
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#Region "CostingPhotoRetrive"
    <WebMethod(Description:="Costing Photo Retrive")> _
    Public Function CostingPhotoRetrive(ByVal lngCostno As Integer) As DataSet
        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                ' Uses the same pattern as KCostPhotoRetrieve but calls SH_ImageRet with the cost
                ' number.
                .CommandText = "SH_ImageRet"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            SqlDataAdap = New SqlClient.SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region
#Region "CostAmend"
    <WebMethod(Description:="Cost Amend Save")> _
    Public Function CostAmend(ByVal lngCostno As Integer) As System.Xml.XmlDocument

        Dim sqlCmd As SqlClient.SqlCommand
        Dim par As SqlClient.SqlParameter = New SqlClient.SqlParameter

        DS = New DataSet()
        MakeConnect()
        Try
            sqlCmd = New SqlClient.SqlCommand
            par = New SqlClient.SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "kCostAmend"
                .CommandType = CommandType.StoredProcedure

            End With

            par = sqlCmd.Parameters.Add("@CostNo", CDbl(Val(lngCostno)))
            ' kCostAmend is run only for its effect. The function never assigns a return value, so
            ' callers receive Nothing.
            sqlCmd.ExecuteNonQuery()

            DisposeConnect()
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region
#Region "CostSave"
    <WebMethod(Description:="Costing Save")> _
    Public Function KPCostSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlpar As SqlClient.SqlParameter = New SqlClient.SqlParameter
        ' The local DS and sqlTran hide the class-level fields of the same names, so this save
        ' transaction is not seen by the read methods.
        Dim DS As DataSet
        Dim I As Integer
        Dim strMsg As String
        Dim lngCostNo As Integer
        Dim sqlTran As SqlClient.SqlTransaction
        Dim par As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter

        DS = New DataSet

        ' cnvtToDs replaces the empty DataSet created above. It runs outside the Try, so a
        ' conversion error is thrown rather than returned as a message.
        DS = cnvtToDs(xmlDoc)
        Try
            Call MakeConnect()
            ' Every command below is enlisted in this transaction, so the header and process rows
            ' commit or roll back together.
            sqlTran = SqlCon.BeginTransaction

            ' With no tables, nothing is written, the empty transaction is committed and "0" is
            ' returned, because lngCostNo keeps its default.
            If DS.Tables.Count <> 0 Then
                sqlcmd = New SqlClient.SqlCommand
                sqlpar = New SqlClient.SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "KPCostSave"
                    .Transaction = sqlTran
                End With
                ' Only the first row of tblCostHdr is read. A missing table or an empty row set
                ' throws, and the outer handler then rolls back and returns the message.
                With DS.Tables("tblCostHdr").Rows(0)
                    ' Numeric fields pass through Val, so a blank or non-numeric value becomes 0
                    ' instead of failing; for example "12.5kg" gives 12.5.
                    sqlpar = sqlcmd.Parameters.Add("@OrderId", CDbl(Val(.Item("OrderId"))))
                    sqlpar = sqlcmd.Parameters.Add("@ExRate", CDbl(Val(.Item("ExRate"))))
                    sqlpar = sqlcmd.Parameters.Add("@ArrivedPrice", CDbl(Val(.Item("ArrivedPrice"))))
                    sqlpar = sqlcmd.Parameters.Add("@CostDt", .Item("CostDt"))
                    sqlpar = sqlcmd.Parameters.Add("@FabricCost", CDbl(Val(.Item("FabricCost"))))
                    sqlpar = sqlcmd.Parameters.Add("@TrimCost ", CDbl(Val(.Item("TrimCost"))))
                    sqlpar = sqlcmd.Parameters.Add("@ProcessCost", CDbl(Val(.Item("ProcessCost"))))
                    sqlpar = sqlcmd.Parameters.Add("@OverHeadPer", CDbl(Val(.Item("OverHeadPer"))))
                    sqlpar = sqlcmd.Parameters.Add("@OverHead", CDbl(Val(.Item("OverHead"))))
                    sqlpar = sqlcmd.Parameters.Add("@RejectionPer", CDbl(Val(.Item("RejectionPer"))))
                    sqlpar = sqlcmd.Parameters.Add("@Rejection", CDbl(Val(.Item("Rejection"))))
                    sqlpar = sqlcmd.Parameters.Add("@InterestPer", CDbl(Val(.Item("InterestPer"))))
                    sqlpar = sqlcmd.Parameters.Add("@Interest", CDbl(Val(.Item("Interest"))))
                    sqlpar = sqlcmd.Parameters.Add("@Freight", CDbl(Val(.Item("Freight"))))
                    sqlpar = sqlcmd.Parameters.Add("@OthExp", CDbl(Val(.Item("OthExp"))))
                    sqlpar = sqlcmd.Parameters.Add("@ProfitPer", CDbl(Val(.Item("ProfitPer"))))
                    sqlpar = sqlcmd.Parameters.Add("@Profit", CDbl(Val(.Item("Profit"))))
                    sqlpar = sqlcmd.Parameters.Add("@AgentComPer", CDbl(Val(.Item("AgentComPer"))))
                    sqlpar = sqlcmd.Parameters.Add("@AgentCom", CDbl(Val(.Item("AgentCom"))))
                    sqlpar = sqlcmd.Parameters.Add("@AdjOper", Trim(.Item("AdjOper")))
                    sqlpar = sqlcmd.Parameters.Add("@Adjvalue", Trim(.Item("AdjValue")))
                    sqlpar = sqlcmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                    sqlpar = sqlcmd.Parameters.Add("@Courier", CDbl(Val(.Item("Courier"))))
                    sqlpar = sqlcmd.Parameters.Add("@ShipQty", CDbl(Val(.Item("ShipQty"))))
                    sqlpar = sqlcmd.Parameters.Add("@QtyUnit", Trim(.Item("qtyUnit")))
                    sqlpar = sqlcmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    ' @PCostNo is added last so that sqlpar still refers to it when its direction
                    ' and type are changed below.
                    sqlpar = sqlcmd.Parameters.Add("@PCostNo", CDbl(Val(.Item("PCostNo"))))
                    ' InputOutput lets the procedure write back the cost number it assigns while
                    ' still receiving the incoming one.
                    sqlpar.Direction = ParameterDirection.InputOutput
                    sqlpar.SqlDbType = System.Data.SqlDbType.Int
                    sqlcmd.ExecuteNonQuery()
                    ' The comparison is case-sensitive under the default binary compare. For
                    ' "New", if the procedure sets @PCostNo to 1043, then lngCostNo becomes 1043;
                    ' any other Optype keeps the posted PCostNo.
                    If Trim(.Item("Optype")) = "New" Then
                        lngCostNo = sqlpar.Value
                    Else
                        lngCostNo = Val(.Item("PCostNo"))
                    End If
                End With

                ' Only NullReferenceException is swallowed here. A missing tblCostProcessDetails
                ' table makes DS.Tables return Nothing, so the detail loop is skipped and the
                ' header still commits.
                Try
                    If DS.Tables("tblCostProcessDetails").Rows.Count <> 0 Then
                        With DS.Tables("tblCostProcessDetails")
                            For I = 0 To .Rows.Count - 1
                                ' A fresh command is built for each row, so parameters never
                                ' accumulate across iterations.
                                sqlcmd = New SqlClient.SqlCommand
                                sqlpar = New SqlClient.SqlParameter
                                sqlcmd.Connection = SqlCon
                                sqlcmd.CommandText = "kPCostProcessSave"
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.Transaction = sqlTran
                                ' Every detail row uses the cost number resolved above, so the
                                ' rows of a new header get the newly assigned key.
                                sqlpar = sqlcmd.Parameters.Add("@PCostNo", CDbl(Val(lngCostNo)))
                                sqlpar = sqlcmd.Parameters.Add("@SLNO", CDbl(Val(.Rows(I).Item("SLNO"))))
                                sqlpar = sqlcmd.Parameters.Add("@Amount", CDbl(Val(.Rows(I).Item("Amount"))))
                                sqlpar = sqlcmd.Parameters.Add("@ProcessID", CDbl(Val(.Rows(I).Item("ProcessID"))))
                                ' Each detail row passes its own trimmed OpType, which is
                                ' independent of the header's Optype.
                                sqlpar = sqlcmd.Parameters.Add("@OpType", Trim(.Rows(I).Item("OpType")))
                                sqlcmd.ExecuteNonQuery()
                            Next

                        End With
                    End If


                Catch e As System.NullReferenceException

                End Try
            End If

            ' Commit is reached only after the header and every detail row have executed without
            ' error.
            sqlTran.Commit()
            ' Under Option Strict Off the Integer is converted implicitly to String, so the caller
            ' receives text such as "1043".
            Return lngCostNo
        Catch ex As Exception
            ' On failure the error text is returned as a normal result rather than a fault, so
            ' callers must tell a numeric cost number from a message. If the transaction was never
            ' begun, rollback is skipped.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            ' Runs after commit, rollback or early return, so the connection is closed on every
            ' path through the method.
            Call DisposeConnect()
            sqlTran = Nothing
            sqlcmd = Nothing
            sqlpar = Nothing
            DS = Nothing
        End Try

    End Function

#End Region
#Region "SampROOMPHOTORETRIEVE"
    <WebMethod(Description:="SAMPLE PHOTO RETRIVE")> _
    Public Function KSamplePhotoRetrieve(ByVal lngSampleNo As Integer) As DataSet
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlpar As SqlClient.SqlParameter = New SqlClient.SqlParameter

        ' Visual Basic identifiers are case-insensitive, so makeconnect, sqlcon and sqltran here
        ' are the same shared members used by the other methods.
        DS = New Dataset()
        Call makeconnect()

        Try
            sqlcmd = New SqlClient.SqlCommand
            sqlpar = New SqlClient.SqlParameter
            With sqlcmd
                .Connection = sqlcon
                .CommandText = "KSamplePhotoRetrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqltran
            End With
            ' The sample number is sent as a Double through the same Val and CDbl conversion used
            ' for cost numbers.
            sqlpar = sqlcmd.Parameters.Add("@SampNo", CDbl(Val(lngSampleNo)))
            SqlDataAdap = New sqlclient.SqlDataAdapter(sqlcmd)
            SqlDataAdap.Fill(DS)

            Call Disposeconnect()
            Return DS
        Catch e As Exception
            Call Disposeconnect()
            Throw
        End Try
    End Function
#End Region


End Class
