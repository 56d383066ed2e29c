Imports System.Web.Services
Imports System.ComponentModel
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the rows of kMultiFabQcEdit for one QC number and type as an XmlDocument. The fabric
    ''' QC methods that follow use the same read-only pattern with different procedures.
    ''' </summary>
    <WebMethod(Description:="Fabric Edit Retrieve")> _
    Public Function MultiFabQcEdit(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        ' DS and SqlDataAdap are class-level fields, so each call replaces whatever a previous
        ' call left in them.
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            ' This adapter is replaced a few lines later by one built around sqlCmd; only that
            ' second adapter runs Fill.
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "kMultiFabQcEdit"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long QC number into a Double, so 1024 becomes 1024.0, and the
            ' parameter type is inferred from that value.
            sqlParam = sqlCmd.Parameters.Add("@QcNO", Val(lngQcNo))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(QcType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            MultiFabQcEdit = New XmlDocument
            MultiFabQcEdit = GetXMLDoc(DS)

            Return MultiFabQcEdit
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as MultiFabQcEdit, but through kFabGenQcPrint, returning the data for the
    ''' general QC pass print.
    ''' </summary>
    <WebMethod(Description:="Fabric General QcPass Print")> _
    Public Function FabGenQcPrint(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "kFabGenQcPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@QcNO", Val(lngQcNo))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(QcType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            FabGenQcPrint = New XmlDocument
            FabGenQcPrint = GetXMLDoc(DS)

            Return FabGenQcPrint
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Takka print variant for general QC passes, through KFabGenQCPrintTakka with the same QC
    ''' number and type.
    ''' </summary>
    <WebMethod(Description:="Fabric General QcPass Takka Print")> _
    Public Function FabGenQcPrintTakka(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KFabGenQCPrintTakka"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@QcNO", Val(lngQcNo))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(QcType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            FabGenQcPrintTakka = New XmlDocument
            FabGenQcPrintTakka = GetXMLDoc(DS)

            Return FabGenQcPrintTakka
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Takka print for regular QC passes through KFabQCPrintTakka.
    ''' </summary>
    <WebMethod(Description:="Fabric Reg QcPass Takka Print")> _
    Public Function FabRegQcPrintTakka(ByVal lngQcNo As Long, ByVal QcType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KFabQCPrintTakka"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Only @QcNO is sent; the QcType argument is accepted but not passed to
            ' KFabQCPrintTakka.
            sqlParam = sqlCmd.Parameters.Add("@QcNO", Val(lngQcNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            FabRegQcPrintTakka = New XmlDocument
            FabRegQcPrintTakka = GetXMLDoc(DS)

            Return FabRegQcPrintTakka
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Returns bill pass data for a receipt number and type from kBillPassNew as XML.
    ''' </summary>
    <WebMethod(Description:="Bill Pass  New Retrieve")> _
    Public Function BillPassNew(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "kBillPassNew"
                .CommandType = CommandType.StoredProcedure
                ' The command is bound to the shared sqlTran field, which this method never
                ' begins. The bill save methods below set that field to Nothing when they finish.
                .Transaction = sqlTran
            End With
            sqlParam = sqlCmd.Parameters.Add("@RecNO", Val(lngRecNo))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            BillPassNew = New XmlDocument
            BillPassNew = GetXMLDoc(DS)

            Return BillPassNew
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Trim bill pass counterpart of BillPassNew, through kTrimBillPassNew with the same arguments
    ''' and binding.
    ''' </summary>
    <WebMethod(Description:="Bill Pass Trim New Retrieve")> _
    Public Function TrimBillPassNew(ByVal lngRecNo As Long, ByVal RecType As String) As XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim i As Long
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            SqlDataAdap = New SqlDataAdapter

            With sqlCmd
                .Connection = SqlCon
                .CommandText = "kTrimBillPassNew"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlParam = sqlCmd.Parameters.Add("@RecNO", Val(lngRecNo))
            sqlParam = sqlCmd.Parameters.Add("@Type", Trim(RecType))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            TrimBillPassNew = New XmlDocument
            TrimBillPassNew = GetXMLDoc(DS)

            Return TrimBillPassNew
        Catch ex As Exception
            Throw
        Finally
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Saves a fabric bill header through kFabBillHdrSave and its detail lines through
    ''' kFabBillDtlsave in one transaction. Returns the bill number as text on success or the
    ''' SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:="Fab BILL Save")> _
    Public Function kFabBILLSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim lsqlParam As New SqlParameter
        Dim i As Integer, lngVchNo As Integer
        Dim ds As New DataSet("tblBill")
        ' The DataSet returned by RetDataSet replaces the "tblBill" DataSet created above. Its
        ' tables are then read by the names "tblBillHdr" and "tblBillDtl".
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        ' The transaction is begun before the Try. A failure in MakeConnect or BeginTransaction
        ' therefore reaches the caller without passing through the Catch or the Finally.
        sqlTran = Me.SqlCon.BeginTransaction
        Try
            ' With no tables at all, nothing is saved and lngVchNo stays 0. The method then
            ' commits the empty transaction and returns "0".
            If ds.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                lsqlParam = New SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kFabBillHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim drHdr As DataRow
                drHdr = ds.Tables("tblBillHdr").Rows(0)
                lsqlParam = sqlCmd.Parameters.Add("@BillSNo", Val(drHdr.Item("BillSNo")))
                lsqlParam = sqlCmd.Parameters.Add("@Finyear", Val(drHdr.Item("Finyear")))
                Dim BillNo As SqlParameter
                ' @BillNo is InputOutput Int so the header procedure can write the number of a
                ' newly created bill back into it.
                BillNo = sqlCmd.Parameters.Add("@BillNo", Val(drHdr.Item("BillNo")))
                BillNo.Direction = ParameterDirection.InputOutput
                BillNo.SqlDbType = SqlDbType.Int
                lsqlParam = sqlCmd.Parameters.Add("@BillDt", Trim(drHdr.Item("billDt")))
                lsqlParam = sqlCmd.Parameters.Add("@PINO", Trim(drHdr.Item("PINO")))
                lsqlParam = sqlCmd.Parameters.Add("@PIDT", Trim(drHdr.Item("PIDt")))
                lsqlParam = sqlCmd.Parameters.Add("@PIAmt", Val(drHdr.Item("PIAmt")))
                lsqlParam = sqlCmd.Parameters.Add("@PaymentTerms", Trim(drHdr.Item("PaymentTerms")))
                lsqlParam = sqlCmd.Parameters.Add("@BillAmt", Val(drHdr.Item("BillAmt")))
                lsqlParam = sqlCmd.Parameters.Add("@AmtDiff", Val(drHdr.Item("AmtDiff")))
                lsqlParam = sqlCmd.Parameters.Add("@EnteredBY", Val(drHdr.Item("EnteredBy")))
                lsqlParam = sqlCmd.Parameters.Add("@PassedBy", Trim(drHdr.Item("PassedBy")))
                lsqlParam = sqlCmd.Parameters.Add("@CheckedBy", Trim(drHdr.Item("CheckedBY")))
                lsqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(drHdr.Item("Remarks")))
                lsqlParam = sqlCmd.Parameters.Add("@VendorID", Val(drHdr.Item("VendorID")))
                lsqlParam = sqlCmd.Parameters.Add("@companyID", Val(drHdr.Item("CompanyID")))

                lsqlParam = sqlCmd.Parameters.Add("@OpType", Trim(drHdr.Item("OpType")))
                ' Worked case: OpType "Edit" with BillNo "120" sets lngVchNo to 120 before the
                ' call. OpType "New" with BillNo "0" sends 0, the procedure writes back, say, 305,
                ' and lngVchNo becomes 305 after the call.
                If Trim(drHdr.Item("OpType")) <> "New" Then lngVchNo = Val(drHdr.Item("BillNo"))
                sqlCmd.ExecuteNonQuery()
                If Trim(drHdr.Item("OpType")) = "New" Then lngVchNo = BillNo.Value()
                drHdr = Nothing
                Try
                    ' A missing "tblBillDtl" table makes this access throw NullReferenceException.
                    ' The empty Catch below absorbs it, so a header-only bill still commits.
                    If ds.Tables("tblBillDtl").Rows.Count <> 0 Then
                        Dim dsDtl As DataTable
                        dsDtl = ds.Tables("tblBillDtl")
                        For i = 0 To dsDtl.Rows.Count - 1
                            ' Each detail line gets a new command on the same connection and
                            ' transaction. Its @BillNo comes from lngVchNo, so every line belongs
                            ' to the header just saved.
                            sqlCmd = New SqlCommand
                            lsqlParam = New SqlParameter
                            With sqlCmd
                                .Connection = SqlCon
                                .CommandText = "kFabBillDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            lsqlParam = sqlCmd.Parameters.Add("@BillNo", Val(lngVchNo))
                            ' SLNO and RecNO are sent as trimmed text, while RecSLNO and the
                            ' amounts go through Val and become Doubles.
                            lsqlParam = sqlCmd.Parameters.Add("@SLNO", Trim(dsDtl.Rows(i).Item("SLNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@RecNO", Trim(dsDtl.Rows(i).Item("RecNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@RecSLNO", Val(dsDtl.Rows(i).Item("RecSLNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@ItemID", Val(dsDtl.Rows(i).Item("ItemID")))
                            lsqlParam = sqlCmd.Parameters.Add("@BillQty", Val(dsDtl.Rows(i).Item("Billqty")))
                            lsqlParam = sqlCmd.Parameters.Add("@Rate", Val(dsDtl.Rows(i).Item("Rate")))
                            lsqlParam = sqlCmd.Parameters.Add("@VatPer", Val(dsDtl.Rows(i).Item("VatPer")))
                            lsqlParam = sqlCmd.Parameters.Add("@VatAmt", Val(dsDtl.Rows(i).Item("VatAmt")))
                            lsqlParam = sqlCmd.Parameters.Add("@Tax", Val(dsDtl.Rows(i).Item("Tax")))
                            lsqlParam = sqlCmd.Parameters.Add("@OtherAmt", Val(dsDtl.Rows(i).Item("OtherAmt")))

                            lsqlParam = sqlCmd.Parameters.Add("@Amount", Val(dsDtl.Rows(i).Item("Amount")))
                            lsqlParam = sqlCmd.Parameters.Add("@OpType", Trim(dsDtl.Rows(i).Item("OpType")))
                            sqlCmd.ExecuteNonQuery()
                        Next
                        dsDtl = Nothing

                    End If
                Catch nhdr As NullReferenceException
                End Try
            End If
            ' The Integer bill number is converted to the String return value before Commit, so
            ' 305 becomes "305". If Commit then throws a SqlException, the Catch replaces it with
            ' the error message.
            kFabBILLSave = lngVchNo
            sqlTran.Commit()
        Catch sqlEX As SqlException
            sqlTran.Rollback()
            kFabBILLSave = sqlEX.Message
        Finally
            ' sqlTran is reset to Nothing so the shared field does not keep the finished
            ' transaction for later calls such as BillPassNew.
            sqlCmd = Nothing
            sqlTran = Nothing
            lsqlParam = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Trim bill counterpart of kFabBILLSave, with the same header, numbering and detail flow,
    ''' through kTrimBillHdrSave and kTrimBillDtlsave.
    ''' </summary>
    <WebMethod(Description:="Trim BILL Save")> _
    Public Function kTrimBILLSave(ByVal xmlDoc As XmlDocument) As String

        Dim sqlCmd As SqlCommand
        Dim lsqlParam As New SqlParameter
        Dim i As Integer, lngVchNo As Integer
        Dim ds As New DataSet("tblBill")
        ds = RetDataSet(xmlDoc)
        MakeConnect()
        sqlTran = Me.SqlCon.BeginTransaction
        Try
            If ds.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                lsqlParam = New SqlParameter
                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "kTrimBillHdrSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                Dim drHdr As DataRow
                drHdr = ds.Tables("tblBillHdr").Rows(0)
                ' The header column is read as "BillsNo"; DataColumnCollection falls back to a
                ' case-insensitive match, so "BillSNo" in the document is also found.
                lsqlParam = sqlCmd.Parameters.Add("@BillsNo", Val(drHdr.Item("BillsNo")))
                lsqlParam = sqlCmd.Parameters.Add("@Finyear", Val(drHdr.Item("Finyear")))
                Dim BillNo As SqlParameter
                BillNo = sqlCmd.Parameters.Add("@BillNo", Val(drHdr.Item("BillNo")))
                BillNo.Direction = ParameterDirection.InputOutput
                BillNo.SqlDbType = SqlDbType.Int
                lsqlParam = sqlCmd.Parameters.Add("@BillDt", Trim(drHdr.Item("billDt")))
                lsqlParam = sqlCmd.Parameters.Add("@PINO", Trim(drHdr.Item("PINO")))
                lsqlParam = sqlCmd.Parameters.Add("@PIDT", Trim(drHdr.Item("PIDt")))
                lsqlParam = sqlCmd.Parameters.Add("@PIAmt", Val(drHdr.Item("PIAmt")))
                lsqlParam = sqlCmd.Parameters.Add("@PaymentTerms", Trim(drHdr.Item("PaymentTerms")))
                lsqlParam = sqlCmd.Parameters.Add("@BillAmt", Val(drHdr.Item("BillAmt")))
                lsqlParam = sqlCmd.Parameters.Add("@AmtDiff", Val(drHdr.Item("AmtDiff")))
                lsqlParam = sqlCmd.Parameters.Add("@EnteredBY", Val(drHdr.Item("EnteredBy")))
                lsqlParam = sqlCmd.Parameters.Add("@PassedBy", Trim(drHdr.Item("PassedBy")))
                lsqlParam = sqlCmd.Parameters.Add("@CheckedBy", Trim(drHdr.Item("CheckedBY")))
                lsqlParam = sqlCmd.Parameters.Add("@Remarks", Trim(drHdr.Item("Remarks")))
                lsqlParam = sqlCmd.Parameters.Add("@VendorID", Val(drHdr.Item("VendorID")))
                lsqlParam = sqlCmd.Parameters.Add("@companyID", Val(drHdr.Item("CompanyID")))
                lsqlParam = sqlCmd.Parameters.Add("@OpType", Trim(drHdr.Item("OpType")))
                If Trim(drHdr.Item("OpType")) <> "New" Then lngVchNo = Val(drHdr.Item("BillNo"))
                sqlCmd.ExecuteNonQuery()
                If Trim(drHdr.Item("OpType")) = "New" Then lngVchNo = BillNo.Value()
                drHdr = Nothing
                Try
                    If ds.Tables("tblBillDtl").Rows.Count <> 0 Then
                        Dim dsDtl As DataTable
                        dsDtl = ds.Tables("tblBillDtl")
                        For i = 0 To dsDtl.Rows.Count - 1
                            sqlCmd = New SqlCommand
                            lsqlParam = New SqlParameter
                            With sqlCmd
                                .Connection = SqlCon
                                .CommandText = "kTrimBillDtlsave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            lsqlParam = sqlCmd.Parameters.Add("@BillNo", Val(lngVchNo))
                            lsqlParam = sqlCmd.Parameters.Add("@SLNO", Trim(dsDtl.Rows(i).Item("SLNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@RecNO", Trim(dsDtl.Rows(i).Item("RecNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@RecSLNO", Val(dsDtl.Rows(i).Item("RecSLNO")))
                            lsqlParam = sqlCmd.Parameters.Add("@ItemID", Val(dsDtl.Rows(i).Item("ItemID")))
                            lsqlParam = sqlCmd.Parameters.Add("@BillQty", Val(dsDtl.Rows(i).Item("BillQty")))
                            ' Detail parameters are added in a different order than in the fabric
                            ' save. With CommandType.StoredProcedure, SqlClient passes them by
                            ' name, so the order does not change which procedure argument gets
                            ' each value.
                            lsqlParam = sqlCmd.Parameters.Add("@Tax", Val(dsDtl.Rows(i).Item("Tax")))
                            lsqlParam = sqlCmd.Parameters.Add("@OtherAmt", Val(dsDtl.Rows(i).Item("OtherAmt")))
                            lsqlParam = sqlCmd.Parameters.Add("@Rate", Val(dsDtl.Rows(i).Item("Rate")))
                            lsqlParam = sqlCmd.Parameters.Add("@VatPer", Val(dsDtl.Rows(i).Item("VatPer")))
                            lsqlParam = sqlCmd.Parameters.Add("@VatAmt", Val(dsDtl.Rows(i).Item("VatAmt")))
                            lsqlParam = sqlCmd.Parameters.Add("@Amount", Val(dsDtl.Rows(i).Item("Amount")))
                            lsqlParam = sqlCmd.Parameters.Add("@OpType", Trim(dsDtl.Rows(i).Item("OpType")))
                            sqlCmd.ExecuteNonQuery()
                        Next
                        dsDtl = Nothing
                    End If
                Catch nhdr As NullReferenceException
                End Try
            End If
            kTrimBILLSave = lngVchNo
            sqlTran.Commit()
        Catch sqlEX As SqlException
            sqlTran.Rollback()
            kTrimBILLSave = sqlEX.Message
        Finally
            sqlCmd = Nothing
            sqlTran = Nothing
            lsqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
