Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Management
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Bill Pass"
    ''' <summary>
    ''' Runs the stored procedure kBillPassEdit for one bill number and returns every result set it
    ''' produces as an XmlDocument built by GetXMLDoc. MakeConnect opens the connection and
    ''' DisposeConnect releases it before the XML is built, so the conversion works only on the
    ''' filled DataSet. If any step throws, the exception text is shown through MsgBox and the
    ''' function ends without a Return, so the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Bill Pass  Edit")> Public Function BillPassEdit(ByVal lngBillNo As Long) As XmlDocument
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        ' DS is a class-level DataSet shared with the other methods here. It is replaced on each
        ' call so that rows from an earlier request never mix into this result.
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With cmd
                .Connection = SqlCon
                .CommandText = "kBillPassEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = Me.sqlTran
            End With
            ' Val turns the bill number into a Double, so Parameters.Add infers a floating-point
            ' SQL type for @BillNO from that value rather than an integer type.
            p = cmd.Parameters.Add("@BillNO", Val(lngBillNo))
            SqlDataAdap = New SqlDataAdapter(cmd)
            ' Fill adds one DataTable for each result set the procedure returns. An empty result
            ' still yields a DataSet, and GetXMLDoc receives whatever tables were produced.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDocument As New XmlDocument
            objXmlDocument = GetXMLDoc(DS)
            Return objXmlDocument
        Catch tExc As Exception
            MsgBox(tExc.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as BillPassEdit but calls kTrimBillPassEdit, so any change to the
    ''' fetch or error handling in one should be weighed for the other.
    ''' </summary>
    <WebMethod(Description:="Trim Bill Pass  Edit")> Public Function TrimBillPassEdit(ByVal lngBillNo As Long) As XmlDocument
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With cmd
                .Connection = SqlCon
                .CommandText = "kTrimBillPassEdit"
                .CommandType = CommandType.StoredProcedure
                .Transaction = Me.sqlTran
            End With
            p = cmd.Parameters.Add("@BillNO", Val(lngBillNo))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDocument As New XmlDocument
            objXmlDocument = GetXMLDoc(DS)
            Return objXmlDocument
        Catch tExc As Exception
            MsgBox(tExc.ToString)
        End Try
    End Function
#End Region

#Region "Grey Purchase"
    ''' <summary>
    ''' Runs KGreyClubQty with the order id, a numeric type selector and a condition string, and
    ''' returns the result sets as XML. On any exception it shows the message and returns Nothing.
    ''' Unlike the bill pass fetches, this command is not attached to Me.sqlTran.
    ''' </summary>
    <WebMethod(Description:="Grey Fill Order Qty")> Public Function GreyFillOrderDtl(ByVal lngOrderID As Long, ByVal Type As Integer, ByVal strcond As String, ByVal strType As String) As XmlDocument
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With cmd
                .Connection = SqlCon
                .CommandText = "KGreyClubQty"
                .CommandType = CommandType.StoredProcedure
            End With
            p = cmd.Parameters.Add("@OrderID", Val(lngOrderID))
            p = cmd.Parameters.Add("@Type", Val(Type))
            ' The condition text is trimmed before it is sent, so leading or trailing spaces from
            ' the client do not reach the procedure.
            p = cmd.Parameters.Add("@strCond", Trim(strcond))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDocument As New XmlDocument
            objXmlDocument = GetXMLDoc(DS)
            Return objXmlDocument
        Catch tExc As Exception
            MsgBox(tExc.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Saves a grey fabric purchase order sent as XML. It writes the header through kFabPurHdr,
    ''' then detail rows through kGreyPurDtlsave, then tax rows through rPoTaxDtlSave, and calls
    ''' KFabGreyUpdate around them. On success it returns the PO number as a string. On a
    ''' SqlException it returns the message followed by "~", which lets the caller tell an error
    ''' from a number. If the XML yields no tables, it returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Sample Save")> Public Function kGreyPurSave(ByVal xmlDoc As XmlDocument) As String
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        Dim dsFabPur As New DataSet("tblFabPur")
        ' RetDataSet turns the posted XML back into tables. The code expects tables named
        ' tblFabPurHdr, tblGreyPurDtl and tblPoTaxDtl, with the header in the first row of
        ' tblFabPurHdr.
        dsFabPur = RetDataSet(xmlDoc)
        Me.MakeConnect()
        Dim lngSlNo As Integer
        Dim lngPoNo As Integer
        Dim p1 As SqlParameter
        Try
            Dim drHDR As DataRow
            Dim dt As DataTable
            ' With no tables there is nothing to save, so the connection is only released and no
            ' return value is assigned.
            If dsFabPur.Tables.Count <> 0 Then
                cmd = New SqlCommand
                p = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandText = "kFabPurHdr"
                    .CommandType = CommandType.StoredProcedure
                End With
                drHDR = dsFabPur.Tables("tblFabPurHdr").Rows(0)
                p = cmd.Parameters.Add("@Purno", Trim(drHDR.Item("PurNo")))
                p = cmd.Parameters.Add("@FinYear", Val(drHDR.Item("FinYear")))
                ' @PONo is the only InputOutput parameter, so the procedure can write back the
                ' number it assigns. Its Int type is set explicitly because Val alone would have
                ' made it a Double.
                p1 = cmd.Parameters.Add("@PONo", Val(drHDR.Item("PONo")))
                p1.Direction = ParameterDirection.InputOutput
                p1.SqlDbType = SqlDbType.Int
                p = cmd.Parameters.Add("@PODt", drHDR.Item("PoDt"))
                p = cmd.Parameters.Add("@DelDt", drHDR.Item("DelDt"))
                p = cmd.Parameters.Add("@PoType", Trim(drHDR.Item("Potype")))
                p = cmd.Parameters.Add("@VendorID", Val(drHDR.Item("VendorID")))
                p = cmd.Parameters.Add("@Reference", Trim(drHDR.Item("Reference")))
                p = cmd.Parameters.Add("@CompanyID", Val(drHDR.Item("CompanyID")))
                p = cmd.Parameters.Add("@PurType", Trim(drHDR.Item("PurType")))
                p = cmd.Parameters.Add("@BDetails", Trim(drHDR.Item("BDetails")))
                p = cmd.Parameters.Add("@MDetails", Trim(drHDR.Item("MDetails")))
                p = cmd.Parameters.Add("@PDestination", Trim(drHDR.Item("PDestination")))
                p = cmd.Parameters.Add("@POrigin", Trim(drHDR.Item("POrigin")))
                p = cmd.Parameters.Add("@FShip1", Trim(drHDR.Item("FShip1")))
                p = cmd.Parameters.Add("@FShip2", Trim(drHDR.Item("FShip2")))
                p = cmd.Parameters.Add("@FPMTBY", Trim(drHDR.Item("FPMTBY")))
                p = cmd.Parameters.Add("@FTerms", Trim(drHDR.Item("FTerms")))
                p = cmd.Parameters.Add("@FpTransmit", Trim(drHDR.Item("FpTransmit")))
                p = cmd.Parameters.Add("@FMode", Trim(drHDR.Item("FMode")))
                p = cmd.Parameters.Add("@Curr", Trim(drHDR.Item("Curr")))
                p = cmd.Parameters.Add("@Source", Trim(drHDR.Item("Source")))
                p = cmd.Parameters.Add("@ProcessPoNo", Val(drHDR.Item("ProcessPoNo")))
                p = cmd.Parameters.Add("@TaxID", Val(drHDR.Item("TaxID")))
                p = cmd.Parameters.Add("@SurPer", Val(drHDR.Item("SurPer")))
                p = cmd.Parameters.Add("@TaxPer", Val(drHDR.Item("TaxPer")))
                p = cmd.Parameters.Add("@TaxAmt", Val(drHDR.Item("TaxAmt")))
                p = cmd.Parameters.Add("@SurAmt", Val(drHDR.Item("SurAmt")))
                p = cmd.Parameters.Add("@NetAmt", Val(drHDR.Item("NetAmt")))
                p = cmd.Parameters.Add("@Remarks", Trim(drHDR.Item("Remarks")))
                p = cmd.Parameters.Add("@TotAmt", Val(drHDR.Item("TotAmt")))
                p = cmd.Parameters.Add("@ToUnit", Val(drHDR.Item("ToUnit")))
                p = cmd.Parameters.Add("@Type", Trim(drHDR.Item("Type")))
                p = cmd.Parameters.Add("@OrderID", Val(drHDR.Item("OrderID")))
                p = cmd.Parameters.Add("@ExRate", Val(drHDR.Item("ExRate")))
                p = cmd.Parameters.Add("@ETA", Trim(drHDR.Item("ETA")))
                p = cmd.Parameters.Add("@ETD", Trim(drHDR.Item("ETD")))
                p = cmd.Parameters.Add("@PartShip", Trim(drHDR.Item("PartShip")))
                p = cmd.Parameters.Add("@TranShip", Trim(drHDR.Item("TranShip")))
                p = cmd.Parameters.Add("@ExcessQty", Trim(drHDR.Item("ExcessQty")))
                p = cmd.Parameters.Add("@DrawBack", Trim(drHDR.Item("DrawBack")))
                p = cmd.Parameters.Add("@TestRpt", Trim(drHDR.Item("TestRpt")))
                p = cmd.Parameters.Add("@BankId", Val(drHDR.Item("BankID")))
                p = cmd.Parameters.Add("@Process", Trim(drHDR.Item("Process")))
                p = cmd.Parameters.Add("@ToSupp", Trim(drHDR.Item("ToSupp")))
                p = cmd.Parameters.Add("@OpType", Trim(drHDR.Item("OpType")))
                p = cmd.Parameters.Add("@EntryId", Val(drHDR.Item("EntryId")))
                ' The header must be written before any detail or tax row, because those rows are
                ' keyed by the PO number this call settles.
                cmd.ExecuteNonQuery()
                ' For OpType "New" the PO number comes from the output parameter. For example, a
                ' header sent with PONo 0 gets back the number the procedure created, say 512, and
                ' every later row uses 512. For any other OpType the client's PONo is kept, and
                ' KFabGreyUpdate runs with Type 0 before the detail rows are rewritten.
                If Trim(drHDR.Item("OpType")) = "New" Then
                    lngPoNo = p1.Value
                Else
                    lngPoNo = Val(drHDR.Item("PONo"))
                    Call GreyFabPurchaseUpdate(lngPoNo, 0)
                End If
                drHDR = Nothing
                ' If tblGreyPurDtl is absent, Tables returns Nothing and reading Rows raises a
                ' NullReferenceException. It is caught here so that the save goes on to the tax
                ' rows.
                Try
                    If dsFabPur.Tables("tblGreyPurDtl").Rows.Count <> 0 Then
                        dt = dsFabPur.Tables("tblGreyPurDtl")
                        For lngSlNo = 0 To dt.Rows.Count - 1
                            cmd = New SqlCommand
                            p = New SqlParameter
                            cmd.Connection = SqlCon
                            cmd.CommandText = "kGreyPurDtlsave"
                            cmd.CommandType = CommandType.StoredProcedure
                            ' Each detail row gets its own command and is linked to the header
                            ' only through lngPoNo. The row's own OpType is passed so the
                            ' procedure can treat each line separately.
                            p = cmd.Parameters.Add("@PONo", Val(lngPoNo))
                            p = cmd.Parameters.Add("@POSLNO", Trim(dt.Rows(lngSlNo)("POSLNO")))
                            p = cmd.Parameters.Add("@FabID", Val(dt.Rows(lngSlNo)("FabID")))
                            p = cmd.Parameters.Add("@SPNO", Val(dt.Rows(lngSlNo)("SPNO")))
                            p = cmd.Parameters.Add("@SALLOW", Val(dt.Rows(lngSlNo)("SALLOW")))
                            p = cmd.Parameters.Add("@WALLOW", Val(dt.Rows(lngSlNo)("WALLOW")))
                            p = cmd.Parameters.Add("@Rate", Val(dt.Rows(lngSlNo)("Rate")))
                            p = cmd.Parameters.Add("@nQty", Val(dt.Rows(lngSlNo)("nQty")))
                            p = cmd.Parameters.Add("@Amount", Val(dt.Rows(lngSlNo)("Amount")))
                            p = cmd.Parameters.Add("@Unit", Trim(dt.Rows(lngSlNo)("Unit")))
                            p = cmd.Parameters.Add("@SDelDt", Trim(dt.Rows(lngSlNo)("SDelDt")))
                            p = cmd.Parameters.Add("@RowType", Trim(dt.Rows(lngSlNo)("RowType")))
                            p = cmd.Parameters.Add("@OpType", Trim(dt.Rows(lngSlNo)("OpType")))
                            cmd.ExecuteNonQuery()
                        Next
                        dt = Nothing
                    End If
                Catch exp As System.NullReferenceException

                End Try
                ' HasErrors reports whether any row in the table carries a row error. Only a table
                ' free of them is sent to rPoTaxDtlSave.
                If Not dsFabPur.Tables("tblPoTaxDtl").HasErrors Then
                    dt = dsFabPur.Tables("tblPoTaxDtl")
                    For lngSlNo = 1 To dt.Rows.Count - 1
                        cmd = New SqlCommand
                        p = New SqlParameter
                        cmd.Connection = SqlCon
                        cmd.CommandText = "rPoTaxDtlSave"
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Transaction = Me.sqlTran
                        p = cmd.Parameters.Add("@PoNo", Val(lngPoNo))
                        p = cmd.Parameters.Add("@TaxName1", Trim(dt.Rows(lngSlNo)("TaxName1")))
                        p = cmd.Parameters.Add("@TaxName2", Trim(dt.Rows(lngSlNo)("TaxName2")))
                        p = cmd.Parameters.Add("@PoType", Trim(dt.Rows(lngSlNo)("PoType")))
                        p = cmd.Parameters.Add("@TaxPer1", Val(dt.Rows(lngSlNo)("TaxPer1")))
                        p = cmd.Parameters.Add("@TaxPer2", Val(dt.Rows(lngSlNo)("TaxPer2")))
                        p = cmd.Parameters.Add("@TaxAmt1", Val(dt.Rows(lngSlNo)("TaxAmt1")))
                        p = cmd.Parameters.Add("@TaxAmt2", Val(dt.Rows(lngSlNo)("TaxAmt2")))
                        p = cmd.Parameters.Add("@SlNo", Val(dt.Rows(lngSlNo)("SlNo")))
                        cmd.ExecuteNonQuery()
                    Next
                    dt = Nothing
                End If
                ' After the rows are written, KFabGreyUpdate runs with Type 1 for every operation
                ' except "Delete". An edit therefore triggers it twice, with Type 0 before the
                ' rows and Type 1 after them, while a new order triggers only Type 1.
                If Trim(dsFabPur.Tables("tblFabPurHdr").Rows(0).Item("OpType")) <> "Delete" Then
                    Call GreyFabPurchaseUpdate(lngPoNo, 1)
                End If
                ' Assigning the Integer to the String return value converts it to its text form,
                ' so a new order numbered 512 returns "512".
                kGreyPurSave = lngPoNo
            End If
            Me.DisposeConnect()
        Catch exp As SqlClient.SqlException
            ' The "~" suffix marks the text as an error message. Only SqlException is caught here,
            ' so other exception types raised outside the detail loop leave the method.
            kGreyPurSave = exp.Message & "~"
        End Try
    End Function
    ''' <summary>
    ''' Runs KFabGreyUpdate for one PO number, with a Type of 0 or 1 chosen by kGreyPurSave. It
    ''' opens no connection and relies on SqlCon having been opened by the caller. It returns True
    ''' when the command runs. A SqlException is swallowed and the result stays at the default
    ''' False, which kGreyPurSave does not read.
    ''' </summary>
    Function GreyFabPurchaseUpdate(ByVal lngPoNO As Long, ByVal Type As Integer) As Boolean
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        ' Resetting DS here also discards any rows a caller may have placed in the shared DataSet.
        DS = New DataSet
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "KFabGreyUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = Me.sqlTran
            End With
            p = cmd.Parameters.Add("@PONO", Val(lngPoNO))
            p = cmd.Parameters.Add("@Type", Val(Type))
            cmd.ExecuteNonQuery()
            GreyFabPurchaseUpdate = True
        Catch exp As SqlClient.SqlException
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs KUpdateClose for an order with an integer type and returns its result sets as XML. On
    ''' any exception the message is shown and Nothing is returned.
    ''' </summary>
    <WebMethod(Description:="Update Close")> Public Function UpdateClose(ByVal lngOrderID As Long, ByVal intType As Integer) As XmlDocument
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With cmd
                .Connection = SqlCon
                .CommandText = "KUpdateClose"
                .CommandType = CommandType.StoredProcedure
            End With
            p = cmd.Parameters.Add("@OrderID", Val(lngOrderID))
            p = cmd.Parameters.Add("@IntType", Val(intType))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDocument As New XmlDocument
            objXmlDocument = GetXMLDoc(DS)
            Return objXmlDocument
        Catch tExc As Exception
            MsgBox(tExc.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Retrieves one purchase order through kGreyPurRet and returns its result sets as XML. Any
    ''' exception is caught and ignored, so the caller receives Nothing with no message shown,
    ''' unlike the other fetch methods.
    ''' </summary>
    <WebMethod(Description:="Fabric Purchase Retrieve")> Public Function GreyPurRet(ByVal lngPoNo As Integer) As XmlDocument
        Dim cmd As SqlCommand
        Dim p As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            cmd = New SqlCommand
            p = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "kGreyPurRet"
                .CommandType = CommandType.StoredProcedure
            End With
            p = cmd.Parameters.Add("@PONO", Val(lngPoNo))
            SqlDataAdap = New SqlDataAdapter(cmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim objXmlDocument As New XmlDocument
            objXmlDocument = GetXMLDoc(DS)
            Return objXmlDocument
        Catch exp As Exception
        End Try
    End Function

End Class
