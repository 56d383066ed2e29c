Imports System.Web.Services
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region " Trim Purchase Module SkipTo 7710"
    ''' <summary>
    ''' These web methods save, delete and read trim purchase orders in the database through stored
    ''' procedures, with XML documents as the input and output format. The save path turns the
    ''' posted XmlDocument into a DataSet. It writes the header row, then every detail row, then the
    ''' tax rows, all under one transaction, so either all of them commit or none do. It returns the
    ''' order number as a string, "Error", or an exception message. The read methods fill a DataSet
    ''' from one procedure and hand it to GetXMLDoc. Each method relies on MakeConnect,
    ''' DisposeConnect and the class-level SqlCon and sqlTran, so each call opens and releases its
    ''' own connection.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Saving")> Public Function TrimPurchaseSaveNew(ByVal xmlDoc As System.Xml.XmlDocument) As String


        Dim trimParam As New SqlParameter
        Dim SqlCom As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim intCnt As Integer
        Dim dsData As New DataSet
        Dim lng As Long
        ' The rest of the method reads the tables tblTrimPurHdr, tblTrimPurDtl and tblPoTaxDtl
        ' from this DataSet. A missing header table or header row makes the indexers throw, which
        ' the generic Catch turns into a rollback and a returned message.
        dsData = RetDataSet(xmlDoc)
        Call MakeConnect()
        Dim StrPkgPoNo As Long
        Dim StrPurNo As String
        Dim k As Integer
        ' BeginTransaction needs SqlCon to be open, so MakeConnect has to run first. Every command
        ' below is bound to this one transaction, so the header, detail and tax writes commit or
        ' roll back together.
        sqlTran = SqlCon.BeginTransaction
        Try
            SqlCom = New SqlClient.SqlCommand
            SqlPara = New SqlParameter

            With SqlCom
                .Connection = SqlCon
                .CommandText = "rTrimPurHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Only the first header row is used. Numeric fields go through Val, which reads the
            ' leading number and yields a Double, so "12.5kg" becomes 12.5 and a blank becomes 0.
            ' Text fields are trimmed before they are sent.
            With dsData.Tables("tblTrimPurHdr").Rows(0)
                SqlPara = SqlCom.Parameters.Add("@PODt", .Item("PoDt"))
                SqlPara = SqlCom.Parameters.Add("@DelDt", .Item("DelDt"))
                SqlPara = SqlCom.Parameters.Add("@PoType", Trim(.Item("Potype")))
                SqlPara = SqlCom.Parameters.Add("@VendorID", Val(.Item("VendorID")))
                SqlPara = SqlCom.Parameters.Add("@Reference", Trim(.Item("Reference")))
                SqlPara = SqlCom.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                SqlPara = SqlCom.Parameters.Add("@PurType", Trim(.Item("PurType")))
                SqlPara = SqlCom.Parameters.Add("@BDetails", Trim(.Item("BDetails")))
                SqlPara = SqlCom.Parameters.Add("@MDetails", Trim(.Item("MDetails")))
                SqlPara = SqlCom.Parameters.Add("@PDestination", Trim(.Item("PDestination")))
                SqlPara = SqlCom.Parameters.Add("@POrigin", Trim(.Item("POrigin")))
                SqlPara = SqlCom.Parameters.Add("@FShip1", Trim(.Item("FShip1")))
                SqlPara = SqlCom.Parameters.Add("@FShip2", Trim(.Item("FShip2")))
                SqlPara = SqlCom.Parameters.Add("@FPMTBY", Trim(.Item("FPMTBY")))
                SqlPara = SqlCom.Parameters.Add("@FTerms", Trim(.Item("FTerms")))
                SqlPara = SqlCom.Parameters.Add("@FpTransmit", Trim(.Item("FpTransmit")))
                SqlPara = SqlCom.Parameters.Add("@FMode", Trim(.Item("FMode")))
                SqlPara = SqlCom.Parameters.Add("@Curr", Trim(.Item("Curr")))
                SqlPara = SqlCom.Parameters.Add("@Source", Trim(.Item("Source")))
                SqlPara = SqlCom.Parameters.Add("@ProcessPoNo", Val(.Item("ProcessPoNo")))
                SqlPara = SqlCom.Parameters.Add("@TaxID", Val(.Item("TaxID")))
                SqlPara = SqlCom.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                SqlPara = SqlCom.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                SqlPara = SqlCom.Parameters.Add("@TaxAmt", Val(.Item("TaxAmt")))
                SqlPara = SqlCom.Parameters.Add("@SurAmt", Val(.Item("SurAmt")))
                SqlPara = SqlCom.Parameters.Add("@NetAmt", Val(.Item("NetAmt")))
                SqlPara = SqlCom.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                SqlPara = SqlCom.Parameters.Add("@TotAmt", Val(.Item("TotAmt")))
                SqlPara = SqlCom.Parameters.Add("@ToUnit", Val(.Item("ToUnit")))
                SqlPara = SqlCom.Parameters.Add("@Type", Trim(.Item("Type")))
                SqlPara = SqlCom.Parameters.Add("@OrderID", Val(.Item("OrderID")))
                SqlPara = SqlCom.Parameters.Add("@ExRate", Val(.Item("ExRate")))
                SqlPara = SqlCom.Parameters.Add("@OpType", Trim(.Item("OpType")))
                SqlPara = SqlCom.Parameters.Add("@OtherTaxCap", Trim(.Item("OtherTaxCap")))
                SqlPara = SqlCom.Parameters.Add("@OtherTaxAmt", Val(.Item("OtherTaxAmt")))
                SqlPara = SqlCom.Parameters.Add("@AdjCap", Trim(.Item("AdjCap")))
                SqlPara = SqlCom.Parameters.Add("@RndAmt", Val(.Item("RndAmt")))
                SqlPara = SqlCom.Parameters.Add("@SampleNO", Val(.Item("SampleNO")))
                SqlPara = SqlCom.Parameters.Add("@ProcPurNo", Trim(.Item("ProcPurNo")))
                SqlPara = SqlCom.Parameters.Add("@ProcPoNo", Val(.Item("ProcPoNo")))
                SqlPara = SqlCom.Parameters.Add("@ETA", Trim(.Item("ETA")))
                SqlPara = SqlCom.Parameters.Add("@ETD", Trim(.Item("ETD")))
                SqlPara = SqlCom.Parameters.Add("@PartShip", Trim(.Item("PartShip")))
                SqlPara = SqlCom.Parameters.Add("@TranShip", Trim(.Item("TranShip")))
                SqlPara = SqlCom.Parameters.Add("@ExcessQty", Trim(.Item("ExcessQty")))
                SqlPara = SqlCom.Parameters.Add("@DrawBack", Trim(.Item("DrawBack")))
                SqlPara = SqlCom.Parameters.Add("@BankID", Val(.Item("BankID")))
                SqlPara = SqlCom.Parameters.Add("@TestRpt", Trim(.Item("TestRpt")))
                SqlPara = SqlCom.Parameters.Add("@EntryId", Trim(.Item("EntryId")))
                SqlPara = SqlCom.Parameters.Add("@ToSupp", Trim(.Item("ToSupp")))
                SqlPara = SqlCom.Parameters.Add("@Process", Trim(.Item("Process")))
                ' @PONo is the last parameter added before execution, so SqlPara still points at
                ' it afterwards. It is switched to an Int InputOutput parameter so that the
                ' procedure can write the order number back into it.
                SqlPara = SqlCom.Parameters.Add("@PONo", Val(.Item("PONo")))
                SqlPara.Direction = ParameterDirection.InputOutput
                SqlPara.SqlDbType = SqlDbType.Int
                ' @PurNo starts empty and is InputOutput, so the procedure can return a purchase
                ' number string alongside the numeric one.
                trimParam = SqlCom.Parameters.Add("@PurNo", "")
                trimParam.Direction = ParameterDirection.InputOutput
                trimParam.SqlDbType = SqlDbType.VarChar
                SqlCom.ExecuteNonQuery()


                ' For a new order, the number comes back from the procedure through @PONo. For any
                ' other OpType, the existing PONo in the header row is reused, and
                ' TrimPurchaseUpdateNew runs with flag 0 before any detail rows are written. The
                ' same routine runs again with flag 1 once the rows are saved.
                If Trim(.Item("OpType")) = "New" Then
                    lng = SqlPara.Value
                    StrPurNo = trimParam.Value
                Else
                    lng = Val(.Item("PONo"))
                    Call TrimPurchaseUpdateNew(lng, 0)
                End If
            End With

            ' A zero here means either that the procedure returned no number for a new order, or
            ' that an edit came in with a blank or zero PONo. No detail or tax rows are written in
            ' that case, and the caller gets "Error".
            If lng <> 0 Then

                Dim dt As DataTable
                dt = dsData.Tables("tblTrimPurDtl")
                ' There is one procedure call per detail row, and each carries its own OpType.
                ' Every row is tied to the header through lng rather than any PO number in the row
                ' itself. An empty detail table makes no calls.
                For k = 0 To dt.Rows.Count - 1
                    SqlCom = New SqlClient.SqlCommand
                    SqlPara = New SqlParameter
                    SqlCom.Connection = SqlCon
                    SqlCom.CommandText = "rTrimPurDtlSaveDummy"
                    SqlCom.CommandType = CommandType.StoredProcedure
                    SqlCom.Transaction = sqlTran

                    SqlPara = SqlCom.Parameters.Add("@OpType", Trim(dt.Rows(k)("OpType")))
                    SqlPara = SqlCom.Parameters.Add("@PONo", Val(lng))
                    SqlPara = SqlCom.Parameters.Add("@TrimId", Val(dt.Rows(k)("TrimId")))
                    SqlPara = SqlCom.Parameters.Add("@ALLOW", Val(dt.Rows(k)("ALLOW")))
                    SqlPara = SqlCom.Parameters.Add("@nQty", Val(dt.Rows(k)("nQty")))
                    SqlPara = SqlCom.Parameters.Add("@nRate", Val(dt.Rows(k)("nRate")))
                    SqlPara = SqlCom.Parameters.Add("@Amount", Val(dt.Rows(k)("Amount")))
                    SqlPara = SqlCom.Parameters.Add("@Unit", Trim(dt.Rows(k)("Unit")))
                    SqlPara = SqlCom.Parameters.Add("@SDelDt", Trim(dt.Rows(k)("SDelDt")))
                    SqlPara = SqlCom.Parameters.Add("@SpNo", Val(dt.Rows(k)("SpNo")))
                    SqlPara = SqlCom.Parameters.Add("@POSLNO", Val(dt.Rows(k)("POSLNO")))
                    SqlPara = SqlCom.Parameters.Add("@ActConvQty", Val(dt.Rows(k)("ActConvQty")))
                    SqlPara = SqlCom.Parameters.Add("@FstConvQty", Val(dt.Rows(k)("FstConvQty")))
                    SqlPara = SqlCom.Parameters.Add("@FstUnit", Trim(dt.Rows(k)("FstUnit")))
                    SqlPara = SqlCom.Parameters.Add("@FstActQty", Val(dt.Rows(k)("FstActQty")))
                    SqlPara = SqlCom.Parameters.Add("@SndConvQty", Val(dt.Rows(k)("SndConvQty")))
                    SqlPara = SqlCom.Parameters.Add("@SndUnit", Trim(dt.Rows(k)("SndUnit")))
                    SqlPara = SqlCom.Parameters.Add("@SndActQty", Val(dt.Rows(k)("SndActQty")))

                    SqlPara = SqlCom.Parameters.Add("@Color", Trim(dt.Rows(k)("Color")))
                    SqlPara = SqlCom.Parameters.Add("@Remarks", Trim(dt.Rows(k)("Remarks")))
                    SqlPara = SqlCom.Parameters.Add("@ASize", Trim(dt.Rows(k)("ASize")))
                    SqlPara = SqlCom.Parameters.Add("@RowType", Val(dt.Rows(k)("RowType")))
                    SqlPara = SqlCom.Parameters.Add("@Pkg", Trim(dt.Rows(k)("Pkg")))
                    SqlPara = SqlCom.Parameters.Add("@QtyPerPkg", Val(dt.Rows(k)("QtyPerPkg")))
                    SqlPara = SqlCom.Parameters.Add("@UnitId", Val(dt.Rows(k)("UnitId")))
                    SqlPara = SqlCom.Parameters.Add("@Already", Val(dt.Rows(k)("Already")))

                    SqlCom.ExecuteNonQuery()

                Next
                dt = Nothing
                ' HasErrors is true when any row in the tax table is marked with an error, and
                ' then no tax lines are sent. If the table is absent, Tables returns Nothing, this
                ' line throws, and the transaction is rolled back in the Catch.
                If Not dsData.Tables("tblPoTaxDtl").HasErrors() Then
                    Dim dt1 As DataTable
                    dt1 = dsData.Tables("tblPoTaxDtl")
                    For k = 1 To dt1.Rows.Count - 1
                        SqlCom = New SqlClient.SqlCommand
                        SqlPara = New SqlParameter
                        SqlCom.Connection = SqlCon
                        SqlCom.CommandText = "rPoTaxDtlSave"
                        SqlCom.CommandType = CommandType.StoredProcedure
                        SqlCom.Transaction = sqlTran

                        ' Tax lines are linked to the same order number as the header and detail
                        ' rows, so a rollback removes all three levels together.
                        SqlPara = SqlCom.Parameters.Add("@PoNo", Val(lng))
                        SqlPara = SqlCom.Parameters.Add("@TaxName1", Trim(dt1.Rows(k)("TaxName1")))
                        SqlPara = SqlCom.Parameters.Add("@TaxName2", Trim(dt1.Rows(k)("TaxName2")))
                        SqlPara = SqlCom.Parameters.Add("@PoType", Trim(dt1.Rows(k)("PoType")))
                        SqlPara = SqlCom.Parameters.Add("@TaxPer1", Val(dt1.Rows(k)("TaxPer1")))
                        SqlPara = SqlCom.Parameters.Add("@TaxPer2", Val(dt1.Rows(k)("TaxPer2")))
                        SqlPara = SqlCom.Parameters.Add("@TaxAmt1", Val(dt1.Rows(k)("TaxAmt1")))
                        SqlPara = SqlCom.Parameters.Add("@TaxAmt2", Val(dt1.Rows(k)("TaxAmt2")))
                        SqlPara = SqlCom.Parameters.Add("@SlNo", Val(dt1.Rows(k)("SlNo")))
                        SqlCom.ExecuteNonQuery()
                    Next
                    dt1 = Nothing
                End If

                ' The second call, with flag 1, comes after all detail and tax rows are written
                ' but before Commit, so any work it does is part of the same commit.
                Call TrimPurchaseUpdateNew(lng, 1)
                ' The Long is converted implicitly to the String return type, so order 1234
                ' returns "1234". Callers can tell success apart from "Error" or an exception
                ' message by whether the text is numeric.
                TrimPurchaseSaveNew = lng
                sqlTran.Commit()
            Else
                sqlTran.Rollback()
                TrimPurchaseSaveNew = "Error"
            End If

        Catch SqlEx As SqlException
            ' Failures are reported by returning the message text rather than rethrowing, so the
            ' caller must inspect the returned string.
            sqlTran.Rollback()

            TrimPurchaseSaveNew = SqlEx.Message
        Catch Ex As Exception
            sqlTran.Rollback()

            TrimPurchaseSaveNew = Ex.Message
        Finally
            ' The Finally runs on success and on failure alike. It releases the connection and
            ' clears sqlTran, so a later call starts with no transaction left over from this one.
            Call DisposeConnect()
            sqlTran = Nothing
            SqlPara = Nothing
            SqlCom = Nothing
        End Try
    End Function
    <WebMethod(Description:="Trim Purchase Delete")> Public Function TrimPurchaseDelete(ByVal lngPoNo As Long) As String
        Dim SqlCom As SqlCommand
        Dim SqlPara As New SqlParameter
        Dim intCnt As Integer
        Try
            Call MakeConnect()
            ' Both the update call and the delete procedure below run after the transaction
            ' begins. The update with flag 0 runs before the rows are removed.
            sqlTran = SqlCon.BeginTransaction
            Call TrimPurchaseUpdate(lngPoNo, 0)
            SqlCom = New SqlClient.SqlCommand
            SqlPara = New SqlParameter
            With SqlCom

                .Connection = SqlCon
                .CommandText = "rTrimPurDel"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlPara = SqlCom.Parameters.Add("@PoNo", Val(lngPoNo))
            SqlCom.ExecuteNonQuery()
            sqlTran.Commit()
            ' An empty string signals success. A SqlException returns its message instead, after
            ' the transaction has been rolled back.
            TrimPurchaseDelete = ""
        Catch sqlX As SqlException
            sqlTran.Rollback()
            TrimPurchaseDelete = sqlX.Message
        Finally
            SqlPara = Nothing
            SqlCom = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' SqlDataAdapter.Fill adds one table to the "Details" DataSet for each result set the
    ''' procedure returns. If a SqlException is caught, the function result is never assigned, so
    ''' the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Details To Get")> Public Function TrimPurchaseRet(ByVal lngPoNo As Integer) As XmlDocument
        Dim dsDetails As New DataSet("Details")
        Dim sap As New SqlDataAdapter
        Dim slCom As New SqlCommand
        Dim slPar As New SqlParameter

        Try
            Call MakeConnect()
            With slCom
                .Connection = SqlCon
                .CommandText = "rTrimPurRet"
                .CommandType = CommandType.StoredProcedure
            End With
            slPar = slCom.Parameters.Add("@PoNo", Val(lngPoNo))
            sap.SelectCommand = slCom
            sap.Fill(dsDetails)

            ' The empty document is replaced at once by whatever GetXMLDoc builds from the filled
            ' DataSet.
            TrimPurchaseRet = New XmlDocument
            TrimPurchaseRet = GetXMLDoc(dsDetails)

        Catch sqlX As SqlException
            Debug.Write(sqlX.Message)

        Finally
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' This is identical to TrimPurchaseRet except for the procedure name. Its procedure shares the
    ''' Dummy suffix with the one the save path uses for detail rows.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Details To Get")> Public Function TrimPurchaseRetNew(ByVal lngPoNo As Integer) As XmlDocument
        Dim dsDetails As New DataSet("Details")
        Dim sap As New SqlDataAdapter
        Dim slCom As New SqlCommand
        Dim slPar As New SqlParameter

        Try
            Call MakeConnect()
            With slCom
                .Connection = SqlCon
                .CommandText = "rTrimPurRetDummy"
                .CommandType = CommandType.StoredProcedure
            End With
            slPar = slCom.Parameters.Add("@PoNo", Val(lngPoNo))
            sap.SelectCommand = slCom
            sap.Fill(dsDetails)

            TrimPurchaseRetNew = New XmlDocument
            TrimPurchaseRetNew = GetXMLDoc(dsDetails)

        Catch sqlX As SqlException
            Debug.Write(sqlX.Message)

        Finally
            Call DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Trim Purchase Costing Details To Get")> Public Function TrimPurchaseCostDet(ByVal lngOrderId As Integer) As XmlDocument
        Dim dsDetails As New DataSet("Details")
        Dim sap As New SqlDataAdapter
        Dim slCom As New SqlCommand
        Dim slPar As New SqlParameter

        Try
            Call MakeConnect()
            With slCom
                .Connection = SqlCon
                .CommandText = "rTrimPurCostDet"
                .CommandType = CommandType.StoredProcedure
            End With
            slPar = slCom.Parameters.Add("@OrderId", Val(lngOrderId))
            sap.SelectCommand = slCom
            sap.Fill(dsDetails)

            TrimPurchaseCostDet = New XmlDocument
            TrimPurchaseCostDet = GetXMLDoc(dsDetails)

        Catch sqlX As SqlException
            Debug.Write(sqlX.Message)

        Finally
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other readers, this one fills the class-level DS and SqlDataAdap fields. DS is
    ''' replaced with a new DataSet on every call.
    ''' </summary>
    <WebMethod(Description:="For Order Id Against to Get")> Public Function TrimPurNewRet(ByVal lngOrderId As Long) As XmlDocument
        Dim SqlPara As New SqlParameter
        Dim SqlCom As SqlCommand
        Dim intCnt As Long
        DS = New DataSet
        Call MakeConnect()

        Try
            SqlCom = New SqlClient.SqlCommand
            SqlPara = New SqlParameter
            With SqlCom
                .Connection = SqlCon
                .CommandText = "rTrimPurRetNew"
                .CommandType = CommandType.StoredProcedure
            End With

            SqlPara = SqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            SqlDataAdap = New SqlDataAdapter(SqlCom)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as Fill finishes. GetXMLDoc then works only on
            ' the DataSet already in memory.
            Call DisposeConnect()
            TrimPurNewRet = New XmlDocument
            TrimPurNewRet = GetXMLDoc(DS)
        Catch Ex As Exception

        End Try
    End Function

#End Region

End Class
