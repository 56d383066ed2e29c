Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "MarketingOnsite"


#Region "Order Recons"

    ''' <summary>
    ''' This method saves one order reconciliation as a header row followed by its expense detail
    ''' rows.
    ''' </summary>
    <WebMethod(Description:="Order Recons Save")> _
    Public Function OrderReconsSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim lngRetVal As Long
        Dim sqlParam As New SqlParameter
        Dim Row As DataRow
        Dim RetDS As New DataSet("tblORHDR")

        ' RetDataSet rebuilds the DataSet from the XML and replaces the one created above. The
        ' header is read from tblORHdr and the optional details from tblORDtl.
        RetDS = RetDataSet(xmlDoc)

        MakeConnect()
        Dim iCount As Integer
        Dim lngOrderRecNo, lngReqNo As Long
        ' The header and all detail saves run on the shared sqlTran field. It is committed only
        ' after the last detail row has been saved.
        sqlTran = SqlCon.BeginTransaction
        Try
            ' When the XML yields no tables, nothing is executed, the empty transaction is
            ' committed and the function returns Nothing.
            If RetDS.Tables.Count <> 0 Then

                sqlCmd = New SqlCommand
                sqlParam = New SqlParameter

                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kORhdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                ' Only the first header row is sent to kORhdrSave.
                Row = RetDS.Tables("tblORHdr").Rows(0)

                ' Numeric columns go through Val, so text such as "12.5" becomes 12.5 and text
                ' with no leading number becomes 0.
                sqlParam = sqlCmd.Parameters.Add("@OrderId", Val(Row("OrderID")))
                sqlParam = sqlCmd.Parameters.Add("@FGConsCost", Val(Row("FGConsCost")))
                sqlParam = sqlCmd.Parameters.Add("@FReqmtrs", Val(Row("FReqmtrs")))
                sqlParam = sqlCmd.Parameters.Add("@FOrd", Val(Row("FOrd")))
                sqlParam = sqlCmd.Parameters.Add("@FSE", Val(Row("FSE")))
                sqlParam = sqlCmd.Parameters.Add("@FSEPER", Val(Row("FSEPER")))
                sqlParam = sqlCmd.Parameters.Add("@FREC", Val(Row("FREC")))
                sqlParam = sqlCmd.Parameters.Add("@FSERQ", Val(Row("FSERQ")))
                sqlParam = sqlCmd.Parameters.Add("@FRECPER", Val(Row("FRECPER")))
                sqlParam = sqlCmd.Parameters.Add("@Fiss", Val(Row("Fiss")))
                sqlParam = sqlCmd.Parameters.Add("@GQcut", Val(Row("GQCut")))
                sqlParam = sqlCmd.Parameters.Add("@GQIssSew", Val(Row("GQIssSew")))
                sqlParam = sqlCmd.Parameters.Add("@GQIssPer", Val(Row("GQIssPer")))
                sqlParam = sqlCmd.Parameters.Add("@GCutRejPer", Val(Row("GCutRejPer")))
                sqlParam = sqlCmd.Parameters.Add("@GISSFIN", Val(Row("GISSFIN")))
                sqlParam = sqlCmd.Parameters.Add("@GSE", Val(Row("GSE")))
                sqlParam = sqlCmd.Parameters.Add("@GREJPER", Val(Row("GREJPER")))
                sqlParam = sqlCmd.Parameters.Add("@GSQTY", Val(Row("GSQTY")))
                sqlParam = sqlCmd.Parameters.Add("@GSES", Val(Row("GSES")))
                sqlParam = sqlCmd.Parameters.Add("@GFPREJPER", Val(Row("GFPREJPER")))
                sqlParam = sqlCmd.Parameters.Add("@GNREJ", Val(Row("GNREJ")))
                sqlParam = sqlCmd.Parameters.Add("@GNREJPER", Val(Row("GNREJPER")))
                ' SBDT and SADT are sent as trimmed text without conversion, so the procedure
                ' receives the date strings exactly as posted, minus padding.
                sqlParam = sqlCmd.Parameters.Add("@SBDT", Trim(Row("SBDT")))
                sqlParam = sqlCmd.Parameters.Add("@SADT", Trim(Row("SADT")))
                sqlParam = sqlCmd.Parameters.Add("@SDD", Val(Row("SDD")))
                sqlParam = sqlCmd.Parameters.Add("@SFLTP", Val(Row("SFLTP")))
                sqlParam = sqlCmd.Parameters.Add("@SFLTA", Val(Row("SFLTA")))
                sqlParam = sqlCmd.Parameters.Add("@SFDevPer", Val(Row("SFDEVPER")))
                sqlParam = sqlCmd.Parameters.Add("@SPLTP", Val(Row("SPLTP")))
                sqlParam = sqlCmd.Parameters.Add("@SPLTA", Val(Row("SPLTA")))
                sqlParam = sqlCmd.Parameters.Add("@SPDevPer", Val(Row("SPDEVPER")))
                sqlParam = sqlCmd.Parameters.Add("@SBORDQTy", Val(Row("SBORDQTY")))
                sqlParam = sqlCmd.Parameters.Add("@SASHIPQTY", Val(Row("SASHIPQTY")))
                sqlParam = sqlCmd.Parameters.Add("@SEPER", Val(Row("SEPER")))
                sqlParam = sqlCmd.Parameters.Add("@SENOTI", Val(Row("SENOTI")))
                sqlParam = sqlCmd.Parameters.Add("@SENOTB", Val(Row("SENOTB")))
                sqlParam = sqlCmd.Parameters.Add("@PSQTY", Val(Row("PSQTY")))
                sqlParam = sqlCmd.Parameters.Add("@PGARCOST", Val(Row("PGARCOST")))
                sqlParam = sqlCmd.Parameters.Add("@PIVE", Val(Row("PIVE")))
                sqlParam = sqlCmd.Parameters.Add("@PIDD", Val(Row("PIDD")))
                sqlParam = sqlCmd.Parameters.Add("@TOTEXP", Val(Row("TOTEXP")))
                sqlParam = sqlCmd.Parameters.Add("@totExpAct", Val(Row("totExpAct")))
                sqlParam = sqlCmd.Parameters.Add("@EDEVPLAN", Val(Row("EDEVPLAN")))
                sqlParam = sqlCmd.Parameters.Add("@EPL", Val(Row("EPL")))
                sqlParam = sqlCmd.Parameters.Add("@CGSAM", Val(Row("CGSAM")))
                sqlParam = sqlCmd.Parameters.Add("@CSE", Val(Row("CSE")))
                sqlParam = sqlCmd.Parameters.Add("@CNWM", Val(Row("CNWM")))
                sqlParam = sqlCmd.Parameters.Add("@CNP", Val(Row("CNP")))
                sqlParam = sqlCmd.Parameters.Add("@CCMD", Val(Row("CCMD")))
                sqlParam = sqlCmd.Parameters.Add("@CMT", Val(Row("CMT")))
                sqlParam = sqlCmd.Parameters.Add("@ACGSAM", Val(Row("ACGSAM")))
                sqlParam = sqlCmd.Parameters.Add("@ACSE", Val(Row("ACSE")))
                sqlParam = sqlCmd.Parameters.Add("@ACNWM", Val(Row("ACNWM")))
                sqlParam = sqlCmd.Parameters.Add("@ACNP", Val(Row("ACNP")))
                sqlParam = sqlCmd.Parameters.Add("@ACCMD", Val(Row("ACCMD")))
                sqlParam = sqlCmd.Parameters.Add("@ACMT", Val(Row("ACMT")))
                ' The row's OpType selects the operation kORhdrSave performs for this order.
                sqlParam = sqlCmd.Parameters.Add("@OpType", Trim(Row("OpType")))
                sqlCmd.ExecuteNonQuery()
                Row = Nothing


                Try
                    If RetDS.Tables("tblORDtl").Rows.Count <> 0 Then

                        With RetDS.Tables("tblORDtl")
                            ' Each detail row carries its own OpType, which is passed to
                            ' kORDTLSAVE along with the order id and serial number.
                            For iCount = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand
                                sqlParam = New SqlParameter

                                With sqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kORDTLSAVE"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                sqlParam = sqlCmd.Parameters.Add("@OrderID", Val(.Rows(iCount)("ORderID")))
                                sqlParam = sqlCmd.Parameters.Add("@SLNO", Val(.Rows(iCount)("SLNO")))
                                sqlParam = sqlCmd.Parameters.Add("@Expen", Trim(.Rows(iCount)("Expen")))
                                sqlParam = sqlCmd.Parameters.Add("@AMT", Val(.Rows(iCount)("AMT")))
                                sqlParam = sqlCmd.Parameters.Add("@CAMT", Val(.Rows(iCount)("CAMT")))
                                sqlParam = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(iCount)("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nu As NullReferenceException
                    'If there is no Child Table, This Error will Generate. Do nothing on this error

                End Try

            End If
            ' On success the function reaches its end without a Return, so it gives Nothing. Only
            ' a SqlException produces a returned message.
            sqlTran.Commit()

        Catch sqlex As SqlException
            sqlTran.Rollback()
            ' Returning inside Catch still runs Finally, which closes the connection after the
            ' rollback.
            Return sqlex.Message
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            DisposeConnect()

        End Try

    End Function


    ''' <summary>
    ''' This method reads one order's reconciliation back through KORREdit for editing.
    ''' </summary>
    <WebMethod(Description:="Order Recons Edit")> _
 Public Function OrderReconsEdit(ByVal lngOrderID As Long) As XmlDocument

        Dim sqlCmd As New SqlCommand
        Dim SqlParam As New SqlParameter

        DS = New DataSet

        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter


            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KORREdit"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The order id is the only input. Every result set of KORREdit becomes part of the
            ' document.
            SqlParam = sqlCmd.Parameters.Add("@OrderID", Val(lngOrderID))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            Dim doc As New XmlDocument
            doc = New XmlDocument
            doc = GetXMLDoc(DS)
            Return doc

        Catch ex As Exception
            ' Finally closes the connection on both paths. On success this happens after GetXMLDoc
            ' has built the document.
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

#End Region


#Region "PDCOUT_SD"

    ''' <summary>
    ''' This method returns the procedure's data for a purchase order and type, ahead of creating a
    ''' process DC out.
    ''' </summary>
    <WebMethod(Description:="Process DC OUT")> _
    Public Function PDCOUTNew(ByVal lngPONO As Long, ByVal StrType As String) As XmlDocument

        Dim sqlCmd As New SqlCommand
        Dim SqlParam As New SqlParameter

        DS = New DataSet

        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter


            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KPDCOUTNew"
                .CommandType = CommandType.StoredProcedure
            End With

            ' The purchase order number goes through Val, and the trimmed type string is sent with
            ' it.
            SqlParam = sqlCmd.Parameters.Add("@PONO", Val(lngPONO))
            SqlParam = sqlCmd.Parameters.Add("@Type", Trim(StrType))

            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)

            Dim doc As New XmlDocument
            doc = New XmlDocument
            doc = GetXMLDoc(DS)
            Return doc

        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try
    End Function


#Region "PROC DCOut Save"
    <WebMethod(Description:="PROCESS DCOUT Save")> _
    Public Function ProcDCOutSave(ByVal xmldoc As XmlDocument, ByVal strType As String) As String
        Dim sqlCmd As SqlCommand
        Dim lngRetVal As Long
        Dim SqlParam As New SqlParameter
        Dim SqlParamDcNo As SqlParameter
        Dim Row As DataRow
        ' As New Integer gives both variables 0. If no header is processed, DCNo stays 0 and the
        ' method returns "0".
        Dim lngColDif, DCNo As New Integer

        Dim RetDS As New DataSet("tblDc")

        ' RetDataSet rebuilds the posted XML. The header is read from tblDcHdr, the details from
        ' tblDcDtl, and the takka rows from tblProcOutTakkaDtl.
        RetDS = RetDataSet(xmldoc)

        MakeConnect()
        Dim iCount, i, OrderSl, iOrderID As Integer
        Dim lngOrderRecNo, lngReqNo As Long
        ' The header, detail and takka saves are all run on this transaction, which is committed
        ' once at the end.
        sqlTran = SqlCon.BeginTransaction

        Try
            If RetDS.Tables.Count <> 0 Then

                sqlCmd = New SqlCommand
                SqlParam = New SqlParameter

                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kPDCOuthdrsave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                Row = RetDS.Tables("tblDcHdr").Rows(0)

                ' @DcoutNo is an Int InputOutput parameter. For an existing DC it carries the
                ' number in; for OpType New, the value the procedure writes back is read after
                ' execution.
                SqlParamDcNo = sqlCmd.Parameters.Add("@DcoutNo", Val(Row("DcOutNo")))
                SqlParamDcNo.Direction = ParameterDirection.InputOutput
                SqlParamDcNo.SqlDbType = SqlDbType.Int
                SqlParam = sqlCmd.Parameters.Add("@sDCOutNo", Val(Row("sDcOutNo")))
                SqlParam = sqlCmd.Parameters.Add("@Finyear", Val(Row("Finyear")))
                SqlParam = sqlCmd.Parameters.Add("@VendorId", Val(Row("VendorID")))
                SqlParam = sqlCmd.Parameters.Add("@DcOutDt", Trim(Row("DcOutDt")))
                SqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(Row("Remarks")))
                SqlParam = sqlCmd.Parameters.Add("@companyId", Val(Row("CompanyId")))
                SqlParam = sqlCmd.Parameters.Add("@UserID", Val(Row("UserID")))
                SqlParam = sqlCmd.Parameters.Add("@ProcessID", Val(Row("ProcessID")))
                SqlParam = sqlCmd.Parameters.Add("@Type", Trim(Row("type")))
                SqlParam = sqlCmd.Parameters.Add("@CurrUnit", Val(Row("CurrUnit")))
                SqlParam = sqlCmd.Parameters.Add("@CType", Trim(Row("CType")))
                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(Row("OpType")))

                ' For any OpType other than New, DCNo comes from the row and DCOUTUpdDtl runs with
                ' flag 0 before the header procedure. For example, editing DC 57 first calls
                ' DCOUTUpdDtl(57, 0, strType).
                If Not Trim(Row("OpType")) = "New" Then
                    DCNo = Val(Row("DcOutNo"))
                    DCOUTUpdDtl(DCNo, 0, strType)
                End If

                sqlCmd.ExecuteNonQuery()

                If Trim(Row("OpType")) = "New" Then
                    ' For New, the number assigned by kPDCOuthdrsave is read from the output
                    ' parameter. For example, input 0 and output 58 make DCNo 58, and every detail
                    ' and takka row then uses 58.
                    DCNo = SqlParamDcNo.Value

                End If


                Row = Nothing

                Try
                    ' Details are written only when tblDcDtl exists and has rows. If the table is
                    ' missing, the NullReferenceException catch skips this step.
                    If Not RetDS.Tables("tblDcDtl").Rows.Count = 0 Then
                        With RetDS.Tables("tblDcDtl")


                            For iCount = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand
                                SqlParam = New SqlParameter

                                With sqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kPDCOutDtlSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' DCNo is used here, not a value from the detail row, so each
                                ' detail attaches to the header just saved or newly numbered.
                                SqlParam = sqlCmd.Parameters.Add("@DcOutNo", Val(DCNo))
                                ' DcSLNO is sent here as trimmed text, while the takka rows below
                                ' send DcSlNo through Val as a number.
                                SqlParam = sqlCmd.Parameters.Add("@DcSLNO", Trim(.Rows(iCount)("DcSLNO")))
                                SqlParam = sqlCmd.Parameters.Add("@PoNo", Val(.Rows(iCount)("PoNo")))
                                SqlParam = sqlCmd.Parameters.Add("@PoSlNo", Val(.Rows(iCount)("POSlNo")))
                                SqlParam = sqlCmd.Parameters.Add("@SpNo", Val(.Rows(iCount)("SpNo")))
                                SqlParam = sqlCmd.Parameters.Add("@ItemID", Val(.Rows(iCount)("ITemID")))
                                SqlParam = sqlCmd.Parameters.Add("@DcQty", Val(.Rows(iCount)("DcQty")))
                                SqlParam = sqlCmd.Parameters.Add("@Unit", Trim(.Rows(iCount)("Unit")))
                                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(iCount)("OpType")))
                                sqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nu As NullReferenceException

                End Try

                Try
                    ' Takka rows are optional. A missing tblProcOutTakkaDtl table is handled like
                    ' an empty one through the NullReferenceException catch.
                    If Not RetDS.Tables("tblProcOutTakkaDtl").Rows.Count = 0 Then
                        With RetDS.Tables("tblProcOutTakkaDtl")


                            For iCount = 0 To .Rows.Count - 1
                                sqlCmd = New SqlCommand
                                SqlParam = New SqlParameter

                                With sqlCmd
                                    .Connection = SqlCon
                                    .CommandText = "kFabDCOUTTakaSave"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                SqlParam = sqlCmd.Parameters.Add("@DcOutNo", Val(DCNo))
                                SqlParam = sqlCmd.Parameters.Add("@DcSlNo", Val(.Rows(iCount)("DcSlNo")))
                                SqlParam = sqlCmd.Parameters.Add("@Shade", Trim(.Rows(iCount)("Shade")))
                                ' TotalTakka, TotalQty and TakkaSno are sent as trimmed strings,
                                ' not converted numbers.
                                SqlParam = sqlCmd.Parameters.Add("@TotalTakka", Trim(.Rows(iCount)("TotalTakka")))
                                SqlParam = sqlCmd.Parameters.Add("@TotalQty", Trim(.Rows(iCount)("TotalQty")))
                                SqlParam = sqlCmd.Parameters.Add("@TakkaSNo", Trim(.Rows(iCount)("TakkaSno")))
                                SqlParam = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(iCount)("OpType")))

                                sqlCmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch nu As NullReferenceException

                End Try

                ' DCOUTUpdDtl runs with flag 1 after the details unless the header OpType is
                ' Delete. So an edit calls it with 0 then 1, New only with 1, and Delete only with
                ' 0.
                If Not Trim(RetDS.Tables("tblDcHdr").Rows(0)("OpType")) = "Delete" Then

                    DCOUTUpdDtl(DCNo, 1, strType)

                End If

            End If

            ' Assigning to the function name sets the return value before Commit. The caller gets
            ' the DC number as text on success, or the SQL error message from the Catch.
            ProcDCOutSave = CStr(DCNo)
            sqlTran.Commit()

        Catch sqlex As SqlException
            ' Rollback undoes the commands run on sqlTran, including the header save that may have
            ' created a new DC number.
            sqlTran.Rollback()
            Return sqlex.Message
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            DisposeConnect()

        End Try

    End Function

#End Region

#End Region

End Class
