' Saves fabric purchase orders sent as XML and returns purchase, rate and process lookups as XML,
' all through stored procedures. kFabPurSave turns the XML into a DataSet with RetDataSet, opens
' the shared SqlCon with MakeConnect, and writes the header, detail rows and tax rows inside one
' sqlTran, calling UpdDtl before and after on that same connection and transaction. UpdDtl does
' not open a connection of its own, so it only works while kFabPurSave has SqlCon and sqlTran
' open. Each lookup method fills the class-level DS through SqlDataAdap, converts it with
' GetXMLDoc and calls DisposeConnect in Finally. SqlCon, sqlTran, DS and SqlDataAdap are class
' fields shared by every method here.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Management
Imports System.Xml.Serialization
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Sampling "

    <WebMethod(Description:="Sample Save")> _
    Public Function kFabPurSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlCom As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim MasterDS As New DataSet("tblFabPur")
        Dim strOrderID As String
        Dim dblOrderID As Integer

        ' RetDataSet replaces the empty dataset created above. The code below reads the tables
        ' named tblFabPurHdr, tblFabPurDtl and tblPoTaxDtl from its result.
        MasterDS = RetDataSet(xmlDoc)
        MakeConnect()

        ' The transaction starts before the Try. Every command below, including the ones UpdDtl
        ' runs, is attached to sqlTran, so the header, detail, tax and detail-update writes commit
        ' or roll back as one unit.
        sqlTran = SqlCon.BeginTransaction
        Try

            If Not MasterDS.Tables.Count = 0 Then
                sqlCom = New SqlCommand
                sqlParam = New SqlParameter
                With sqlCom
                    .Connection = SqlCon
                    .CommandText = "kFabPurHdr"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only the first header row is read. Numeric fields go through Val, which reads
                ' leading digits and gives 0 for text with none, so "12abc" becomes 12 and "abc"
                ' becomes 0.
                Dim dr As DataRow = MasterDS.Tables("tblFabPurHdr").Rows(0)
                ' @PONo is an InputOutput Int. For an existing order it carries the current number
                ' in. For a New order the code reads the value back after the procedure runs and
                ' uses it as the order's number.
                Dim paramPONo As SqlParameter = sqlCom.Parameters.Add("@PONo", Val(dr("PONo")))
                paramPONo.Direction = ParameterDirection.InputOutput
                paramPONo.SqlDbType = SqlDbType.Int
                sqlParam = sqlCom.Parameters.Add("@PurNo", dr("PurNo"))
                sqlParam = sqlCom.Parameters.Add("@FinYear", dr("FinYear"))
                sqlParam = sqlCom.Parameters.Add("@PODt", dr("PoDt"))
                sqlParam = sqlCom.Parameters.Add("@DelDt", dr("DelDt"))
                sqlParam = sqlCom.Parameters.Add("@PoType", Trim(dr("Potype")))
                sqlParam = sqlCom.Parameters.Add("@VendorID", Val(dr("VendorID")))
                sqlParam = sqlCom.Parameters.Add("@Reference", Trim(dr("Reference")))
                sqlParam = sqlCom.Parameters.Add("@CompanyID", Val(dr("CompanyID")))
                sqlParam = sqlCom.Parameters.Add("@PurType", Trim(dr("PurType")))
                sqlParam = sqlCom.Parameters.Add("@BDetails", Trim(dr("BDetails")))
                sqlParam = sqlCom.Parameters.Add("@MDetails", Trim(dr("MDetails")))
                sqlParam = sqlCom.Parameters.Add("@PDestination", Trim(dr("PDestination")))
                sqlParam = sqlCom.Parameters.Add("@POrigin", Trim(dr("POrigin")))
                sqlParam = sqlCom.Parameters.Add("@FShip1", Trim(dr("FShip1")))
                sqlParam = sqlCom.Parameters.Add("@FShip2", Trim(dr("FShip2")))
                sqlParam = sqlCom.Parameters.Add("@FPMTBY", Trim(dr("FPMTBY")))
                sqlParam = sqlCom.Parameters.Add("@FTerms", Trim(dr("FTerms")))
                sqlParam = sqlCom.Parameters.Add("@FpTransmit", Trim(dr("FpTransmit")))
                sqlParam = sqlCom.Parameters.Add("@FMode", Trim(dr("FMode")))
                sqlParam = sqlCom.Parameters.Add("@Curr", Trim(dr("Curr")))
                sqlParam = sqlCom.Parameters.Add("@Source", Trim(dr("Source")))
                sqlParam = sqlCom.Parameters.Add("@ProcessPoNo", Val(dr("ProcessPoNo")))
                sqlParam = sqlCom.Parameters.Add("@TaxID", Val(dr("TaxID")))
                sqlParam = sqlCom.Parameters.Add("@SurPer", Val(dr("SurPer")))
                sqlParam = sqlCom.Parameters.Add("@TaxPer", Val(dr("TaxPer")))
                sqlParam = sqlCom.Parameters.Add("@TaxAmt", Val(dr("TaxAmt")))
                sqlParam = sqlCom.Parameters.Add("@SurAmt", Val(dr("SurAmt")))
                sqlParam = sqlCom.Parameters.Add("@NetAmt", Val(dr("NetAmt")))
                sqlParam = sqlCom.Parameters.Add("@Remarks", Trim(dr("Remarks")))
                sqlParam = sqlCom.Parameters.Add("@TotAmt", Val(dr("TotAmt")))
                sqlParam = sqlCom.Parameters.Add("@ToUnit", Val(dr("ToUnit")))
                sqlParam = sqlCom.Parameters.Add("@Type", Trim(dr("Type")))
                sqlParam = sqlCom.Parameters.Add("@OrderID", Val(dr("OrderID")))
                sqlParam = sqlCom.Parameters.Add("@ExRate", Val(dr("ExRate")))
                sqlParam = sqlCom.Parameters.Add("@ETA", Trim(dr("ETA")))
                sqlParam = sqlCom.Parameters.Add("@ETD", Trim(dr("ETD")))
                sqlParam = sqlCom.Parameters.Add("@PartShip", Trim(dr("PartShip")))
                sqlParam = sqlCom.Parameters.Add("@TranShip", Trim(dr("TranShip")))
                sqlParam = sqlCom.Parameters.Add("@ExcessQty", Trim(dr("ExcessQty")))
                sqlParam = sqlCom.Parameters.Add("@DrawBack", Trim(dr("DrawBack")))
                sqlParam = sqlCom.Parameters.Add("@TestRpt", Trim(dr("TestRpt")))
                sqlParam = sqlCom.Parameters.Add("@BankID", Val(dr("BankID")))
                sqlParam = sqlCom.Parameters.Add("@Process", Trim(dr("Process")))
                sqlParam = sqlCom.Parameters.Add("@ToSupp", Trim(dr("ToSupp")))
                sqlParam = sqlCom.Parameters.Add("@EntryId", Trim(dr("EntryId")))
                sqlParam = sqlCom.Parameters.Add("@OpType", Trim(dr("OpType")))
                ' For anything other than an exact "New", rFabPurDtlUpdate runs with Type 0 before
                ' the header procedure. UpdDtl passes its errors on, so a SQL failure there rolls
                ' back the save.
                If Not Trim(dr("OpType")) = "New" Then
                    dblOrderID = Val(dr("PONo"))
                    UpdDtl(dblOrderID, 0)
                End If
                ' A New order skips the Type 0 UpdDtl call, so for a new order the header
                ' procedure is the first write in the transaction.
                sqlCom.ExecuteNonQuery()
                If Trim(dr("OpType")) = "New" Then
                    ' For any OpType other than "New", dblOrderID keeps the header's own PONo. For
                    ' example, an "Edit" header with PONo "105" gives 105, and every detail and
                    ' tax row below is saved under 105.
                    dblOrderID = paramPONo.Value
                End If
                dr = Nothing

                ' If tblFabPurDtl is absent from the dataset, Tables returns Nothing and reading
                ' Rows throws a NullReferenceException. That exception is swallowed here, so the
                ' save goes on to the tax rows. SqlExceptions still reach the outer handler and
                ' roll back.
                Try
                    If Not MasterDS.Tables("tblFabPurDtl").Rows.Count = 0 Then
                        Dim dtDetl As DataTable = MasterDS.Tables("tblFabPurDtl")
                        Dim dtRow As Integer
                        ' Each detail row is a separate kFabPurDtlsave call under the same order
                        ' number. The row's own OpType and RowType are passed so that the
                        ' procedure can treat each line on its own.
                        For dtRow = 0 To dtDetl.Rows.Count - 1
                            sqlCom = New SqlCommand
                            sqlParam = New SqlParameter
                            With sqlCom
                                .Connection = SqlCon
                                .CommandText = "kFabPurDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With

                            sqlParam = sqlCom.Parameters.Add("@PONo", Val(dblOrderID))
                            sqlParam = sqlCom.Parameters.Add("@POSLNO", Trim(dtDetl.Rows(dtRow)("POSLNO")))
                            sqlParam = sqlCom.Parameters.Add("@FabID", Val(dtDetl.Rows(dtRow)("FabID")))
                            sqlParam = sqlCom.Parameters.Add("@SPNO", Val(dtDetl.Rows(dtRow)("SPNO")))
                            sqlParam = sqlCom.Parameters.Add("@ALLOW", Val(dtDetl.Rows(dtRow)("ALLOW")))
                            sqlParam = sqlCom.Parameters.Add("@Rate", Val(dtDetl.Rows(dtRow)("Rate")))
                            sqlParam = sqlCom.Parameters.Add("@nQty", Val(dtDetl.Rows(dtRow)("nQty")))
                            sqlParam = sqlCom.Parameters.Add("@Amount", Val(dtDetl.Rows(dtRow)("Amount")))
                            sqlParam = sqlCom.Parameters.Add("@Unit", Trim(dtDetl.Rows(dtRow)("Unit")))
                            sqlParam = sqlCom.Parameters.Add("@SDelDt", Trim(dtDetl.Rows(dtRow)("SDelDt")))
                            sqlParam = sqlCom.Parameters.Add("@OpType", Trim(dtDetl.Rows(dtRow)("OpType")))
                            sqlParam = sqlCom.Parameters.Add("@RowType", Val(dtDetl.Rows(dtRow)("RowType")))
                            sqlCom.ExecuteNonQuery()
                        Next
                        dtDetl = Nothing
                    End If
                Catch NullEx As NullReferenceException
                End Try

                ' Tax rows are written only when the table reports no row errors. This block sits
                ' outside the NullReferenceException handler used for the detail rows.
                If Not MasterDS.Tables("tblPoTaxDtl").HasErrors Then
                    Dim dtDetl As DataTable = MasterDS.Tables("tblPoTaxDtl")
                    Dim dtRow As Integer
                    ' The loop starts at index 1, so row 0 of tblPoTaxDtl is never sent. With
                    ' three rows, only indexes 1 and 2 are saved, and an empty or one-row table
                    ' writes nothing.
                    For dtRow = 1 To dtDetl.Rows.Count - 1
                        sqlCom = New SqlCommand
                        sqlParam = New SqlParameter
                        With sqlCom
                            .Connection = SqlCon
                            .CommandText = "rPoTaxDtlSave"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        sqlParam = sqlCom.Parameters.Add("@PoNo", Val(dblOrderID))
                        sqlParam = sqlCom.Parameters.Add("@TaxName1", Trim(dtDetl.Rows(dtRow)("TaxName1")))
                        sqlParam = sqlCom.Parameters.Add("@TaxName2", Trim(dtDetl.Rows(dtRow)("TaxName2")))
                        sqlParam = sqlCom.Parameters.Add("@PoType", Trim(dtDetl.Rows(dtRow)("PoType")))
                        sqlParam = sqlCom.Parameters.Add("@TaxPer1", Val(dtDetl.Rows(dtRow)("TaxPer1")))
                        sqlParam = sqlCom.Parameters.Add("@TaxPer2", Val(dtDetl.Rows(dtRow)("TaxPer2")))
                        sqlParam = sqlCom.Parameters.Add("@TaxAmt1", Val(dtDetl.Rows(dtRow)("TaxAmt1")))
                        sqlParam = sqlCom.Parameters.Add("@TaxAmt2", Val(dtDetl.Rows(dtRow)("TaxAmt2")))
                        sqlParam = sqlCom.Parameters.Add("@SlNo", Val(dtDetl.Rows(dtRow)("SlNo")))
                        sqlCom.ExecuteNonQuery()
                    Next
                    dtDetl = Nothing
                End If

                ' OpType is read again from the header table because dr was cleared above. Taken
                ' together, an edited order gets UpdDtl Type 0 before the writes and Type 1 after
                ' them, a New order gets only Type 1, and a Delete gets only Type 0.
                If Not Trim(MasterDS.Tables("tblFabPurHdr").Rows(0)("OpType")) = "Delete" Then
                    UpdDtl(dblOrderID, 1)
                End If

                ' The Integer is converted implicitly to its decimal text, so 105 becomes "105".
                ' This is the success value returned to the caller.
                strOrderID = dblOrderID

            End If
            sqlTran.Commit()
        Catch sqlExec As SqlException
            ' After the rollback, the error message takes the place of the order number, so the
            ' caller tells success from failure by what the returned string contains.
            sqlTran.Rollback()
            strOrderID = sqlExec.Message
        Finally
            sqlCom = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            ' sqlTran is cleared so that the shared field does not keep a finished transaction,
            ' and DisposeConnect releases SqlCon on success and on failure alike.
            DisposeConnect()
        End Try

        Return strOrderID
    End Function

    <WebMethod(Description:="Get")> _
    Public Function PurUpd(ByVal lngPONo As Integer) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "kPurchaseUpdate"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@PONO", Val(lngPONo))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)
            ' The connection is released in the Finally clause. The XML is built from the
            ' in-memory dataset.

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch Ex As Exception

        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Depends on the connection and transaction opened by kFabPurSave. Every exception is
    ''' passed on to the caller, and the function returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Get")> _
    Public Function UpdDtl(ByVal lngPONO As Integer, ByVal Type As Integer) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "rFabPurDtlUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlParam = sqlCom.Parameters.Add("@PONO", Val(lngPONO))
            sqlParam = sqlCom.Parameters.Add("@Type", Val(Type))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            ' Only the procedure's side effects matter here: no result set is read, and the return
            ' value stays Nothing.
            sqlCom.ExecuteNonQuery()
        Catch Ex As Exception
            Throw
        End Try
    End Function

    <WebMethod(Description:="Fabric Purchase Retrieve")> _
    Public Function FabPurRet(ByVal lngPoNo As Integer) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "kFabPurRet"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@PONO", Val(lngPoNo))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch Ex As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Retrieve Previous Rate")> _
    Public Function PrevRate(ByVal lngfabID As Integer, ByVal Type As String) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "kFabPrevRate"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@FabID", Val(lngfabID))
            sqlParam = sqlCom.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch Ex As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Retrieve Costing Rate")> _
    Public Function KRateRet(ByVal lngOrderID As Integer) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "kRateRet"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@OrderID", Val(lngOrderID))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch Ex As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Retrieve Budget Rate")> _
    Public Function KBudgetRate(ByVal lngIPONO As Integer, ByVal strStyle As String, ByVal Type As String) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "kBudgetRate"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@IPONO", Val(lngIPONO))
            sqlParam = sqlCom.Parameters.Add("@Style", Trim(strStyle))
            sqlParam = sqlCom.Parameters.Add("@Type", Trim(Type))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch Ex As Exception

        Finally
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Process New Retrieve")> _
    Public Function ProcessNew(ByVal lngOrderId As Long, ByVal lngType As Long) As Xml.XmlDocument
        Dim sqlCom As SqlCommand
        Dim xmlDoc As Xml.XmlDocument
        Dim sqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCom = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With sqlCom
                .Connection = SqlCon
                .CommandText = "KProcessNew"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCom.Parameters.Add("@OrderId", Val(lngOrderId))
            sqlParam = sqlCom.Parameters.Add("@lngType", Val(lngType))
            SqlDataAdap = New SqlDataAdapter(sqlCom)
            SqlDataAdap.Fill(DS)

            xmlDoc = New Xml.XmlDocument
            xmlDoc = GetXMLDoc(DS)
            Return xmlDoc
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function


#End Region

End Class
