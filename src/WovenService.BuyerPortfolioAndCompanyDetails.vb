Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Buyer Port Folio Web Method - 15/3/08"

    ''' <summary>
    ''' Replaces a buyer's portfolio in one transaction. It first calls bBuyerPortFolioRet with type
    ''' "D", then inserts rows for each known section present in the XML, then calls the same
    ''' procedure with type "U", and commits. Errors return the exception message. On success the
    ''' result is never assigned, so the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="Buyer PortFolio Save")> _
    Public Function bBuyerPortFolioSave(ByVal XmlDoc As XmlDocument, ByVal lngBuyid As Long) As String
        Dim DSxml As DataSet
        Dim tblCount As Integer
        Dim strTable As String
        DSxml = New DataSet("tblBuyerPortFolio")
        ' cnvtToDs produces the DataSet that is actually used; the one created on the line above
        ' is replaced.
        DSxml = cnvtToDs(XmlDoc)
        ' MakeConnect runs before the Try, so a connection failure propagates to the caller
        ' instead of becoming a returned message.
        MakeConnect()
        Try
            ' With no tables, the method closes the connection and returns the text "No Records
            ' Found" before any transaction starts.
            If DSxml.Tables.Count = 0 Then bBuyerPortFolioSave = "No Records Found" : DisposeConnect() : Exit Function
            ' Builds a comma-terminated list of table names, e.g.
            ' "tblBuyerContactDtl,tblBuyerLab,", which the sections below search to decide whether
            ' to run. strTable starts as Nothing, which string concatenation treats as empty.
            For tblCount = 0 To DSxml.Tables.Count - 1
                strTable = strTable & DSxml.Tables(tblCount).ToString & ","
            Next
            Dim sqlCmd As SqlCommand
            Dim sqlParam As SqlParameter
            ' One transaction on the shared sqlTran field covers the "D" call, every section
            ' insert and the "U" call, so a failure reported in any section undoes the earlier
            ' steps.
            sqlTran = SqlCon.BeginTransaction
            Try
                sqlCmd = New SqlCommand
                sqlParam = New SqlParameter
                sqlCmd.Connection = SqlCon
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' Type "D" is sent first inside the transaction, before any new rows are inserted.
                sqlCmd.CommandText = "bBuyerPortFolioRet"
                sqlParam = sqlCmd.Parameters.Add("@BuyerId", lngBuyid)
                sqlParam = sqlCmd.Parameters.Add("@Type", "D")
                sqlCmd.Transaction = sqlTran
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                sqlTran.Rollback()
                DisposeConnect()
                bBuyerPortFolioSave = ex.Message.ToString
                Exit Function
            End Try

            ' Each section has its own Try. A NullReferenceException is ignored and processing
            ' moves on to the next section with the transaction still open. Any other exception
            ' rolls back, closes the connection and returns the message.
            Try
                ' InStr does a substring match on the lower-cased list, so a table whose name
                ' merely contains "tblbuyercontactdtl" also enables this section.
                If InStr(LCase(strTable), "tblbuyercontactdtl", CompareMethod.Text) > 0 Then
                    Dim i As Integer
                    ' One new command is built per contact row. Val turns numeric fields into
                    ' Double (e.g. "7" becomes 7.0), and Trim strips surrounding spaces from the
                    ' text fields.
                    For i = 0 To DSxml.Tables("tblBuyerContactDtl").Rows.Count - 1
                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlCmd.Connection = SqlCon
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandText = "bBuyerContactDtlSave"
                        sqlCmd.Transaction = sqlTran
                        Dim dw As DataRow
                        dw = DSxml.Tables("tblBuyerContactDtl").Rows(i)
                        sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(dw("BuyerId")))
                        sqlParam = sqlCmd.Parameters.Add("@ContactName", Trim(dw("ContactName")))
                        sqlParam = sqlCmd.Parameters.Add("@Department", Trim(dw("Department")))
                        sqlParam = sqlCmd.Parameters.Add("@Phone", Trim(dw("Phone")))
                        sqlParam = sqlCmd.Parameters.Add("@Mobile", Trim(dw("Mobile")))
                        sqlParam = sqlCmd.Parameters.Add("@Fax", Trim(dw("Fax")))
                        sqlParam = sqlCmd.Parameters.Add("@MailId", Trim(dw("MailId")))
                        sqlParam = sqlCmd.Parameters.Add("@Slno", Val(dw("Slno")))
                        sqlCmd.ExecuteNonQuery()
                        dw = Nothing
                    Next
                End If
            Catch ex1 As System.NullReferenceException
            Catch ex2 As Exception
                bBuyerPortFolioSave = ex2.Message.ToString
                sqlTran.Rollback()
                DisposeConnect()
                Exit Function
            End Try

            Try
                If InStr(LCase(strTable), "tblbuyernomdtl", CompareMethod.Text) > 0 Then
                    Dim j As Integer
                    ' Nominated-vendor rows go to bBuyerNomVendor one call per row; VendorId is
                    ' sent as trimmed text while BuyerId, DescId and Slno go through Val.
                    For j = 0 To DSxml.Tables("tblBuyerNomDtl").Rows.Count - 1
                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlCmd.Connection = SqlCon
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandText = "bBuyerNomVendor"
                        sqlCmd.Transaction = sqlTran

                        sqlParam = New SqlParameter
                        Dim dw As DataRow
                        dw = DSxml.Tables("tblBuyerNomDtl").Rows(j)
                        sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(dw("BuyerId")))
                        sqlParam = sqlCmd.Parameters.Add("@DescId", Val(dw("DescId")))
                        sqlParam = sqlCmd.Parameters.Add("@VendorId", Trim(dw("VendorId")))
                        sqlParam = sqlCmd.Parameters.Add("@Slno", Val(dw("Slno")))
                        sqlCmd.ExecuteNonQuery()
                        dw = Nothing
                    Next
                End If
            Catch ex1 As System.NullReferenceException
            Catch ex2 As Exception
                bBuyerPortFolioSave = ex2.Message.ToString
                sqlTran.Rollback()
                DisposeConnect()
                Exit Function
            End Try

            Try
                If InStr(LCase(strTable), "tblbuyercheckdtl", CompareMethod.Text) > 0 Then
                    Dim k As Integer
                    ' Each row of tblBuyerCheckDtl becomes one bBuyerAppIns call, with Days and
                    ' the ids as numbers and the stage, person and type fields as trimmed text.
                    For k = 0 To DSxml.Tables("tblBuyerCheckDtl").Rows.Count - 1
                        sqlCmd = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlCmd.Connection = SqlCon
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandText = "bBuyerAppIns"
                        sqlCmd.Transaction = sqlTran

                        Dim dw As DataRow
                        dw = DSxml.Tables("tblBuyerCheckDtl").Rows(k)
                        sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(dw("BuyerId")))
                        sqlParam = sqlCmd.Parameters.Add("@TrackId", Val(dw("TrackId")))
                        sqlParam = sqlCmd.Parameters.Add("@Stage", Trim(dw("Stage")))
                        sqlParam = sqlCmd.Parameters.Add("@PersonName", Trim(dw("PersonName")))
                        sqlParam = sqlCmd.Parameters.Add("@ThirdPerson", Trim(dw("ThirdPerson")))
                        sqlParam = sqlCmd.Parameters.Add("@Days", Val(dw("Days")))
                        sqlParam = sqlCmd.Parameters.Add("@Type", Trim(dw("Type")))
                        sqlParam = sqlCmd.Parameters.Add("@Slno", Val(dw("Slno")))
                        sqlCmd.ExecuteNonQuery()
                        dw = Nothing
                    Next
                End If
            Catch ex1 As System.NullReferenceException
            Catch ex2 As Exception
                bBuyerPortFolioSave = ex2.Message.ToString
                sqlTran.Rollback()
                DisposeConnect()
                Exit Function
            End Try

            Try
                ' The substring test on "tblbuyerlab" enables this section; only the first row of
                ' tblBuyerLab is read and saved.
                If InStr(LCase(strTable), "tblbuyerlab", CompareMethod.Text) > 0 Then
                    sqlCmd = New SqlCommand
                    sqlParam = New SqlParameter
                    sqlCmd.Connection = SqlCon
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.CommandText = "bBuyerLabTest"
                    sqlCmd.Transaction = sqlTran
                    Dim dw As DataRow
                    dw = DSxml.Tables("tblBuyerLab").Rows(0)
                    sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(dw("BuyerId")))
                    sqlParam = sqlCmd.Parameters.Add("@GSM", Trim(dw("GSM")))
                    sqlParam = sqlCmd.Parameters.Add("@Washing", Trim(dw("Washing")))
                    sqlParam = sqlCmd.Parameters.Add("@Staning", Trim(dw("Staning")))
                    sqlParam = sqlCmd.Parameters.Add("@ClrChang", Trim(dw("ClrChang")))
                    sqlParam = sqlCmd.Parameters.Add("@WetRub", Trim(dw("WetRub")))
                    sqlParam = sqlCmd.Parameters.Add("@DryRub", Trim(dw("DryRub")))
                    sqlParam = sqlCmd.Parameters.Add("@Shrink", Trim(dw("Shrink")))
                    sqlParam = sqlCmd.Parameters.Add("@Shdmch", Trim(dw("Shdmch")))
                    sqlParam = sqlCmd.Parameters.Add("@Azo", Trim(dw("Azo")))
                    sqlParam = sqlCmd.Parameters.Add("@Fht", Trim(dw("Fht")))
                    sqlParam = sqlCmd.Parameters.Add("@LedT", Trim(dw("LedT")))
                    sqlParam = sqlCmd.Parameters.Add("@LF", Trim(dw("LF")))
                    sqlCmd.ExecuteNonQuery()
                    dw = Nothing
                End If
            Catch ex1 As System.NullReferenceException
            Catch ex2 As Exception
                bBuyerPortFolioSave = ex2.Message.ToString
                sqlTran.Rollback()
                DisposeConnect()
                Exit Function
            End Try

            Try
                sqlCmd = New SqlCommand
                sqlParam = New SqlParameter
                sqlCmd.Connection = SqlCon
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' Type "U" runs after all sections and before Commit, in the same transaction.
                sqlCmd.CommandText = "bBuyerPortFolioRet"
                sqlParam = sqlCmd.Parameters.Add("@BuyerId", lngBuyid)
                sqlParam = sqlCmd.Parameters.Add("@Type", "U")
                sqlCmd.Transaction = sqlTran
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                sqlTran.Rollback()
                DisposeConnect()
                bBuyerPortFolioSave = ex.Message.ToString
                Exit Function
            End Try
            ' The method reaches Commit only when every section either succeeded or was skipped by
            ' a NullReferenceException.
            sqlTran.Commit()
            DisposeConnect()
        Catch ex As Exception
            DisposeConnect()
            bBuyerPortFolioSave = ex.Message.ToString
        End Try
    End Function

    ''' <summary>
    ''' Reads a buyer's portfolio into the shared DS field by running bBuyerPortFolioRet five times
    ''' on one command, once per type code, and converts the result to an XmlDocument. If anything
    ''' fails, the connection is closed and the result, never assigned, is Nothing.
    ''' </summary>
    <WebMethod(Description:="Buyer PortFolio Details Reterival")> _
    Public Function bBuyerPortFolioReterive(ByVal lngBuyerId As Long) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        DS = New DataSet("tblBuyerPortFolio")
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bBuyerPortFolioRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Each round sets @BuyerId and a @Type code and fills a named table: "C" fills
            ' tblBuyerContactDtl, "N" tblBuyerNomDtl, "A" tblBuyerApp, "I" tblBuyerIns and "L"
            ' tblBuyerLab. The parameters are cleared between rounds because the same command
            ' object is reused.
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "C")
            ' The shared SqlDataAdap field is replaced with a new adapter for each fill, and each
            ' adapter wraps the same command.
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblBuyerContactDtl")
            sqlCmd.Parameters.Clear()
            sqlParam = New SqlParameter
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "N")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblBuyerNomDtl")
            sqlCmd.Parameters.Clear()
            sqlParam = New SqlParameter
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "A")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblBuyerApp")
            sqlCmd.Parameters.Clear()
            sqlParam = New SqlParameter
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "I")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblBuyerIns")
            sqlCmd.Parameters.Clear()
            sqlParam = New SqlParameter
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "L")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS, "tblBuyerLab")
            ' The connection is closed as soon as the last fill is done, before the DataSet is
            ' converted.
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            XmlDoc = GetXMLDoc(DS)
            bBuyerPortFolioReterive = XmlDoc
        Catch ex As Exception
            DisposeConnect()

        End Try
    End Function

    ''' <summary>
    ''' Runs bBuyerPortFolioRet with type "D" directly, with no transaction; this is the same call
    ''' the save method makes as its first step. A SqlException returns its message, and a
    ''' successful call returns Nothing.
    ''' </summary>
    <WebMethod()> Public Function bBuyerPortFolioDelete(ByVal lngBuyerId As Integer) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        MakeConnect()
        Try

            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bBuyerPortFolioRet"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(lngBuyerId))
            sqlParam = sqlCmd.Parameters.Add("@Type", "D")
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            DisposeConnect()
            Return ex.Message
        End Try
        DisposeConnect()
    End Function
#End Region


#Region "Company Bank Assign Web Method - 20/3/08"
    ''' <summary>
    ''' Saves bank assignment rows from the XML, one RSaveBankAssign call per row of
    ''' tblBankAssignDtl, all in one transaction. When the converted DataSet has no tables, the
    ''' transaction commits with nothing done. A SqlException rolls back and returns its message,
    ''' and success returns Nothing. Only SqlException is caught, so other errors, such as a missing
    ''' tblBankAssignDtl while other tables exist, propagate after Finally closes the connection.
    ''' </summary>
    <WebMethod(Description:="Company Save")> _
    Public Function RSaveBankAssign(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim ds1 As New DataSet
        Try
            ds1 = cnvtToDs(xmlDoc)
            MakeConnect()
            ' Unlike in bBuyerPortFolioSave, conversion, MakeConnect and the transaction all sit
            ' inside Try, so Finally closes the connection even if one of them fails.
            sqlTran = SqlCon.BeginTransaction
            If ds1.Tables.Count <> 0 Then
                Dim intRow As Integer
                For intRow = 0 To ds1.Tables("tblBankAssignDtl").Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlParam = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "RSaveBankAssign"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    Dim dw As DataRow
                    dw = ds1.Tables("tblBankAssignDtl").Rows(intRow)
                    sqlParam = sqlCmd.Parameters.Add("@CompanyId", Val(dw("CompanyId")))
                    sqlParam = sqlCmd.Parameters.Add("@BuyerId", Val(dw("BuyerId")))

                    sqlParam = sqlCmd.Parameters.Add("@GenId", Val(dw("GenId")))
                    sqlParam = sqlCmd.Parameters.Add("@BankId", Val(dw("BankId")))

                    ' The account number, SWIFT code, per-currency IBAN codes and sort code are
                    ' sent as trimmed text, while ids and Slno go through Val as Doubles, e.g.
                    ' "12" becomes 12.0.
                    sqlParam = sqlCmd.Parameters.Add("@BAccNo", Trim(dw("BAccNo")))

                    sqlParam = sqlCmd.Parameters.Add("@BSwiftCode", Trim(dw("BSwiftCode")))
                    sqlParam = sqlCmd.Parameters.Add("@BUSDIBANCode", Trim(dw("BUSDIBANCode")))
                    sqlParam = sqlCmd.Parameters.Add("@BEUROIBANCode", Trim(dw("BEUROIBANCode")))
                    sqlParam = sqlCmd.Parameters.Add("@BGBPIBANCode", Trim(dw("BGBPIBANCode")))
                    sqlParam = sqlCmd.Parameters.Add("@SortCode", Trim(dw("SortCode")))
                    sqlParam = sqlCmd.Parameters.Add("@Slno", Val(dw("Slno")))
                    sqlCmd.ExecuteNonQuery()
                    dw = Nothing
                Next
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            ' The Return value is fixed before Finally runs, so the message is still returned
            ' after the connection is closed and the fields are cleared.
            Return ex.Message
        Finally
            ' Clearing sqlTran in Finally keeps the shared field from carrying this finished
            ' transaction into another call.
            sqlParam = Nothing
            sqlCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Follows the RSaveBankAssign pattern for registration, VAT and tax numbers: each row of
    ''' tblRegAndVATDtl goes to RSavetRegAndVAT within one transaction, which commits after the last
    ''' row. Returns Nothing on success and the message on a SqlException after rollback.
    ''' </summary>
    <WebMethod(Description:="Company Save")> _
    Public Function RSaveRegAndVAT(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim ds1 As New DataSet
        Try
            ds1 = cnvtToDs(xmlDoc)
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds1.Tables.Count <> 0 Then
                Dim introw As Integer
                For introw = 0 To ds1.Tables("tblRegAndVATDtl").Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlParam = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "RSavetRegAndVAT"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    Dim dw As DataRow
                    dw = ds1.Tables("tblRegAndVATDtl").Rows(introw)
                    ' CompanyId and Slno go through Val, and the three reference numbers through
                    ' Trim.
                    sqlParam = sqlCmd.Parameters.Add("@CompanyId", Val(dw("CompanyId")))
                    sqlParam = sqlCmd.Parameters.Add("@RegistrationNo", Trim(dw("RegistrationNo")))
                    sqlParam = sqlCmd.Parameters.Add("@VATNo", Trim(dw("VATNo")))
                    sqlParam = sqlCmd.Parameters.Add("@TaxNo", Trim(dw("TaxNo")))
                    sqlParam = sqlCmd.Parameters.Add("@Slno", Val(dw("Slno")))
                    sqlCmd.ExecuteNonQuery()

                    dw = Nothing

                Next
            End If
            sqlTran.Commit()
        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlParam = Nothing
            sqlCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

End Class
