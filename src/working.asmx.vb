Imports System.Web.Services
Imports System.Xml
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Proforma"

#Region "PROFORMA Save"

    '===================
    'NAME : PROFORMA Save
    'DESCRIPTION : IT IS USED TO SAVE THE PROFORMA DETAIL INTO TABLE
    'OUTPUT: RETURN PROFORMAID IS SAVED SUCCESSFULLY
    '        ELSE IT RETURNS THE ERROR MESSAGE
    'CREATION DATE :07/12/2008
    '====================
    <WebMethod(Description:="PROFORMA Save")> Public Function ProformaSave(ByVal xmlDoc As XmlDocument) As String
        ' Left unassigned until BeginTransaction succeeds, so the Catch block can test it for
        ' Nothing and skip the rollback when opening the connection or starting the transaction
        ' fails.
        Dim sqlTran As SqlTransaction
        Dim sqlcmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' Starts at 0 and is only set inside the header block, so a document that converts to a
        ' dataset with no tables ends with 0 being committed and returned as the string "0".
        Dim lngProformaId As System.Int32
        Dim DsProformaValues As New DataSet
        Dim icnt As Integer
        DsProformaValues = New DataSet
        ' The rest of the method expects this dataset to hold a table named tblProformaInvoiceHdr
        ' with at least one row, and optionally tblProformaInvoiceDtl for the line items.
        DsProformaValues = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            ' Every command run on SqlCon while this transaction is pending must have its
            ' Transaction property set to sqlTran, or SqlClient throws InvalidOperationException,
            ' which is why both the header and detail commands assign it.
            sqlTran = SqlCon.BeginTransaction
            ' With no tables there is nothing to save, so the header and detail steps are skipped
            ' and control goes straight to the commit.
            If DsProformaValues.Tables.Count <> 0 Then
                sqlcmd = New SqlCommand
                SqlPar = New SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "ProformaHeaderSave"
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read; any further rows in the header table are
                ' ignored.
                With DsProformaValues.Tables("tblProformaInvoiceHdr").Rows(0)
                    ' Numeric columns pass through Val and text columns through Trim, so each
                    ' parameter's SQL type is inferred from the resulting .NET value (a Double for
                    ' Val, a String for Trim) rather than declared.
                    SqlPar = sqlcmd.Parameters.Add("@ProformaNo", Val(.Item("ProformaNo")))
                    SqlPar = sqlcmd.Parameters.Add("@ProromaDate", Trim(.Item("ProromaDate")))
                    SqlPar = sqlcmd.Parameters.Add("@FactoryId", Val(.Item("FactoryId")))
                    SqlPar = sqlcmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    SqlPar = sqlcmd.Parameters.Add("@SecondBeneficary", Trim(.Item("SecondBeneficary")))
                    SqlPar = sqlcmd.Parameters.Add("@BankId", Val(.Item("BankId")))
                    SqlPar = sqlcmd.Parameters.Add("@Currency", Trim(.Item("Currency")))
                    SqlPar = sqlcmd.Parameters.Add("@FromDocCredit", Trim(.Item("FromDocCredit")))
                    SqlPar = sqlcmd.Parameters.Add("@AvailWithBy", Trim(.Item("AvailWithBy")))
                    SqlPar = sqlcmd.Parameters.Add("@DraftatDrawnon ", Trim(.Item("DraftatDrawnon")))
                    SqlPar = sqlcmd.Parameters.Add("@PartialShipments", Trim(.Item("PartialShipments")))
                    SqlPar = sqlcmd.Parameters.Add("@TranShipments", Trim(.Item("TranShipments")))
                    SqlPar = sqlcmd.Parameters.Add("@DeliveryTerms", Trim(.Item("DeliveryTerms")))
                    SqlPar = sqlcmd.Parameters.Add("@ModeofShipment", Trim(.Item("ModeofShipment")))
                    SqlPar = sqlcmd.Parameters.Add("@Shipment", Trim(.Item("Shipment")))
                    SqlPar = sqlcmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    SqlPar = sqlcmd.Parameters.Add("@CreatedBy", Trim(.Item("CreatedBy")))
                    SqlPar = sqlcmd.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                    SqlPar = sqlcmd.Parameters.Add("@ModifiedBy ", Trim(.Item("ModifiedBy")))
                    SqlPar = sqlcmd.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                    SqlPar = sqlcmd.Parameters.Add("@LCId", Val(.Item("LCId")))
                    SqlPar = sqlcmd.Parameters.Add("@Total_ProformaQty", Val(.Item("Total_ProformaQty")))
                    SqlPar = sqlcmd.Parameters.Add("@ProromaDateRev", Trim(.Item("ProromaDateRev")))
                    SqlPar = sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' Added last so that SqlPar still refers to this parameter after the Add
                    ' calls, letting the next two lines change its direction and type and the code
                    ' below read it back after execution.
                    SqlPar = sqlcmd.Parameters.Add("@ProformaId", Val(.Item("ProformaId")))
                    ' InputOutput lets the procedure receive the existing id and hand back a
                    ' value. SqlDbType is forced to Int because the Double from Val would
                    ' otherwise be inferred as a float parameter.
                    SqlPar.Direction = ParameterDirection.InputOutput
                    SqlPar.SqlDbType = SqlDbType.Int
                    sqlcmd.ExecuteNonQuery()
                    ' For a "New" header the id is whatever the procedure left in the output
                    ' parameter. For any other OpType the id sent in the XML is reused. For
                    ' example, OpType "New" with ProformaId 0 comes back as the value the
                    ' procedure assigned, while OpType "Edit" with ProformaId 57 keeps 57.
                    If Trim(.Item("Optype")) = "New" Then
                        lngProformaId = SqlPar.Value

                    Else
                        lngProformaId = Val(.Item("ProformaId"))
                    End If
                End With
                ' This inner Try covers only the detail save. A NullReferenceException raised here
                ' is caught and dropped, so control still reaches the commit, whereas any other
                ' exception propagates to the outer Catch and rolls back the header as well.
                Try


                    ' A "Delete" header saves no detail rows; only the header procedure runs for
                    ' it.
                    If DsProformaValues.Tables("tblProformaInvoiceHdr").Rows(0).Item("OpType") <> "Delete" Then
                        ' DataTableCollection returns Nothing for a table name it does not hold,
                        ' so a document without tblProformaInvoiceDtl raises a
                        ' NullReferenceException on this line, which the inner Catch absorbs; the
                        ' header alone is then committed.
                        If DsProformaValues.Tables("tblProformaInvoiceDtl").Rows.Count <> 0 Then
                            With DsProformaValues.Tables("tblProformaInvoiceDtl")
                                ' A fresh command and parameter set are built for each detail row,
                                ' because parameters added to one command cannot be reused across
                                ' executions with different values here.
                                For icnt = 0 To .Rows.Count - 1
                                    sqlcmd = New SqlCommand
                                    SqlPar = New SqlParameter
                                    With sqlcmd
                                        .Connection = SqlCon
                                        .CommandText = "ProformaDetailSave"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    ' Uses the header id worked out above rather than the row's
                                    ' own column, so detail rows of a new proforma attach to the
                                    ' header the procedure just created in the same transaction.
                                    SqlPar = sqlcmd.Parameters.Add("@ProformaId", Val(lngProformaId))
                                    SqlPar = sqlcmd.Parameters.Add("@ProformaInvoiceDetailId", Val(.Rows(icnt).Item("ProformaInvoiceDetailId")))
                                    SqlPar = sqlcmd.Parameters.Add("@LCDetailID", Val(.Rows(icnt).Item("LCDetailID")))
                                    SqlPar = sqlcmd.Parameters.Add("@Style", Trim(.Rows(icnt).Item("Style")))
                                    SqlPar = sqlcmd.Parameters.Add("@GoodsDescription", Trim(.Rows(icnt).Item("GoodsDescription")))
                                    SqlPar = sqlcmd.Parameters.Add("@SizeRange", Trim(.Rows(icnt).Item("SizeRange")))
                                    SqlPar = sqlcmd.Parameters.Add("@Quantity", Val(.Rows(icnt).Item("Quantity")))
                                    SqlPar = sqlcmd.Parameters.Add("@FactoryPrice", Val(.Rows(icnt).Item("FactoryPrice")))
                                    SqlPar = sqlcmd.Parameters.Add("@Amount", Val(.Rows(icnt).Item("Amount")))
                                    SqlPar = sqlcmd.Parameters.Add("@Slno", Val(.Rows(icnt).Item("Slno")))
                                    ' Each detail row carries its own OpType, independent of the
                                    ' header's, so one save can mix different kinds of line
                                    ' changes.
                                    SqlPar = sqlcmd.Parameters.Add("@OpType", Trim(.Rows(icnt).Item("OpType")))
                                    sqlcmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    End If
                Catch ex As System.NullReferenceException

                End Try
            End If
            ' The commit comes only after the header and all detail rows have been executed. An
            ' exception anywhere before it (other than the absorbed NullReferenceException) leaves
            ' everything uncommitted.
            sqlTran.Commit()
            ' The Int32 id is implicitly converted to the String return type, e.g. 57 becomes
            ' "57". Callers must tell this apart from the error text returned by the Catch block.
            Return lngProformaId
        Catch ex As Exception
            ' Rollback undoes both the header and any detail rows already executed on this
            ' transaction.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' Errors are reported as the exception's message text instead of being thrown, so the
            ' client receives a normal string result in both outcomes.
            Return ex.Message
        Finally
            ' Finally runs after either Return, so the connection is released whether the save
            ' committed or rolled back.
            DisposeConnect()
            sqlTran = Nothing
            sqlcmd = Nothing
            SqlPar = Nothing
            DsProformaValues = Nothing
        End Try
    End Function

#End Region

#Region " PINo Details To Get"
    '----------------------------------------------
    'Name         -: PINo Details to Get
    'Inputs       -: PINo
    'Returns      -: DataSet 
    'Description  -: PINoRetrive
    'Date         -: 18/12/2008/
    '--------------------------------------------------------------

    <WebMethod(Description:=" PINo Details To Get")> Public Function BPINoRetrive(ByVal lngPINo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' DS is not declared in this method. It is state kept at class level and replaced on each
        ' call, and the same holds for SqlDataAdap below.
        DS = New DataSet

        ' MakeConnect is called before the Try, so if it fails the exception reaches the caller
        ' directly and the Catch block's DisposeConnect does not run.
        MakeConnect()

        Try

            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "BPINORETRIVE"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so the procedure receives @PROFORMAID as a
            ' float-typed value.
            SqlPar = SqlCmd.Parameters.Add("@PROFORMAID", Val(lngPINo))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill adds one table to DS for each result set the procedure returns, so callers
            ' address the tables by index or by their default names.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            ' The bare Throw rethrows the original exception with its stack intact after the
            ' connection has been released, so the web service client sees it as a fault rather
            ' than an empty dataset.
            Throw
        End Try

    End Function

#End Region

#Region " PINO Header Print"
    '----------------------------------------------
    'Name         -: PINO Header Print
    'Inputs       -: PINO
    'Returns      -: DataSet 
    'Description  -: ProformaHeaderPrint
    'Date         -: 18/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" PINO Header Print")> Public Function ProformaHeaderPrint(ByVal lngPINo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' Same retrieval pattern as the PI number lookup: the shared DS is replaced, filled from
        ' one stored procedure keyed by proforma id, and returned.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "BProformaHeaderPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The proforma id is the only input. The header print procedure is expected to return
            ' everything the printed header needs in its result sets.
            SqlPar = SqlCmd.Parameters.Add("@PROFORMAID", Val(lngPINo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Data is fully loaded into memory by Fill, which is why the connection can be
            ' released before the dataset is returned.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try


    End Function

#End Region

#Region " PINO Detail Print"
    '----------------------------------------------
    'Name         -:  PINO Detail Print
    'Inputs       -:  PINO
    'Returns      -: DataSet 
    'Description  -: ProformaDetailPrint
    'Date         -: 18/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" PINO Detail Print")> Public Function ProformaDetailPrint(ByVal lngPINo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' Mirrors the header print method, with the detail print procedure returning the line data
        ' for the same proforma id.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "BProformaDetailPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Same parameter name and conversion as the header print, so both print calls can be
            ' made with one proforma id.
            SqlPar = SqlCmd.Parameters.Add("@PROFORMAID", Val(lngPINo))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try


    End Function

#End Region

#Region " PI Terms Print"
    '----------------------------------------------
    'Name         -: PI Terms Print
    'Inputs       -: lngCompanyId
    'Returns      -: DataSet 
    'Description  -: PITermsPrint
    'Date         -: 20/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" PI Terms Print")> Public Function PITermsPrint(ByVal lngCompanyId As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "BPITERMSPRINT"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Keyed by company rather than by proforma, so the terms returned depend only on the
            ' company id passed in.
            SqlPar = SqlCmd.Parameters.Add("@COMPANYID", Val(lngCompanyId))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception

        End Try


    End Function

#End Region

#End Region

#Region "INSPECTION"


#Region "INSPECTION Save"

    '===================
    'NAME : INSPECTION Save
    'DESCRIPTION : IT IS USED TO SAVE THE INSPECTION DETAIL INTO TABLE
    'OUTPUT: RETURN INSPECTIONID IS SAVED SUCCESSFULLY
    '        ELSE IT RETURNS THE ERROR MESSAGE
    '====================
    <WebMethod(Description:="INSPECTION Save")> Public Function InspectionSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlTran As SqlTransaction
        Dim sqlcmd As SqlCommand
        Dim SqlPar As New SqlParameter
        ' Remains 0 unless a header row is processed, so an input with no tables commits nothing
        ' and returns "0".
        Dim lngInspectionId As System.Int32
        Dim DsInspectionValues As New DataSet
        DsInspectionValues = New DataSet
        ' The dataset is expected to hold a table named tblInspectionHdr. Unlike the proforma
        ' save, no detail table is read.
        DsInspectionValues = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables the transaction is committed empty and the default id is returned.
            If DsInspectionValues.Tables.Count <> 0 Then
                sqlcmd = New SqlCommand
                SqlPar = New SqlParameter
                With sqlcmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "InspectionHeaderSave"
                    .Transaction = sqlTran
                End With
                ' Only the first header row is used. Numeric fields go through Val and text or
                ' date fields through Trim, as in the proforma save.
                With DsInspectionValues.Tables("tblInspectionHdr").Rows(0)
                    SqlPar = sqlcmd.Parameters.Add("@InspectionNo", Val(.Item("InspectionNo")))
                    SqlPar = sqlcmd.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                    SqlPar = sqlcmd.Parameters.Add("@ForwarderId", Val(.Item("ForwarderId")))
                    SqlPar = sqlcmd.Parameters.Add("@InspectionDate", Trim(.Item("InspectionDate")))
                    SqlPar = sqlcmd.Parameters.Add("@InvoiceId", Val(.Item("InvoiceId")))
                    SqlPar = sqlcmd.Parameters.Add("@Result", Trim(.Item("Result")))
                    SqlPar = sqlcmd.Parameters.Add("@Factory_InvoiceNo", Trim(.Item("Factory_InvoiceNo")))
                    SqlPar = sqlcmd.Parameters.Add("@CreatedBy", Trim(.Item("CreatedBy")))
                    SqlPar = sqlcmd.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                    SqlPar = sqlcmd.Parameters.Add("@ModifiedBy ", Trim(.Item("ModifiedBy")))
                    SqlPar = sqlcmd.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                    SqlPar = sqlcmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlPar = sqlcmd.Parameters.Add("@BlDate", Trim(.Item("BlDate")))
                    ' Added last, then switched to InputOutput Int, so the procedure can return a
                    ' new inspection id through the same parameter it receives the existing id in.
                    SqlPar = sqlcmd.Parameters.Add("@InspectionId", Val(.Item("InspectionId")))
                    SqlPar.Direction = ParameterDirection.InputOutput
                    SqlPar.SqlDbType = SqlDbType.Int
                    sqlcmd.ExecuteNonQuery()
                    ' "New" reads the id the procedure returned; any other OpType reuses the
                    ' InspectionId from the input row.
                    If Trim(.Item("Optype")) = "New" Then
                        lngInspectionId = SqlPar.Value
                    Else
                        lngInspectionId = Val(.Item("InspectionId"))
                    End If
                End With

            End If
            ' The header insert or update becomes permanent only here. An exception before this
            ' point is rolled back in the Catch block and reported as its message text.
            sqlTran.Commit()
            Return lngInspectionId
        Catch ex As Exception
            ' The check for Nothing covers failures that happen before BeginTransaction has
            ' assigned the transaction.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
            sqlTran = Nothing
            sqlcmd = Nothing
            SqlPar = Nothing
            DsInspectionValues = Nothing
        End Try
    End Function

#End Region
#Region "Inspection Creative Retrive"
    '----------------------------------------------
    'Name         -:  Inspection Creative Retrive
    'Inputs       -: LngICId
    'Returns      -: DataSet 
    'Description  -: InspectionCreationRetrive
    '--------------------------------------------------------------

    <WebMethod(Description:=" Inspection Creative RETREIVE")> Public Function InspectionCreationRetrive(ByVal LngICId As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet

        MakeConnect()

        Try

            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "InspectionCreationRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            ' The inspection id is sent as a Double from Val, keyed the same way as the inspection
            ' certificate print procedures below.
            SqlPar = SqlCmd.Parameters.Add("@InspectionId", Val(LngICId))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function

#End Region

#Region " Inspection Certificate Print"
    '----------------------------------------------
    'Name         -:  Inspection Certificate Print
    'Inputs       -:  LngICNo
    'Returns      -: DataSet 
    'Description  -: InspectionCertificatePrint
    'Date         -: 18/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" Inspection Certificate Print")> Public Function InspectionCertificatePrint(ByVal LngICNo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "InspectionCertificatePrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Takes the same inspection id as the creation retrieval and the other certificate
            ' prints, so one id drives every certificate dataset.
            SqlPar = SqlCmd.Parameters.Add("@InspectionId", Val(LngICNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception

        End Try


    End Function

#End Region
#Region " InspectionCertificate OrderNo Print"
    '----------------------------------------------
    'Name         -:   InspectionCertificate OrderNo Print
    'Inputs       -: LngICNo
    'Returns      -: DataSet 
    'Description  -: InspectionCertificateOrderNoPrint
    'Date         -: 18/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" InspectionCertificate OrderNo Print")> Public Function InspectionCertificateOrderNoPrint(ByVal LngICNo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "InspectionCertificateOrderNoPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Same inspection id key as the certificate print; this procedure's result sets form
            ' the order-number section of the certificate.
            SqlPar = SqlCmd.Parameters.Add("@InspectionId", Val(LngICNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception

        End Try


    End Function

#End Region

#Region " InspectionCertificate StyleNo Print"
    '----------------------------------------------
    'Name         -:  InspectionCertificate StyleNo Print
    'Inputs       -: LngICNo
    'Returns      -: DataSet 
    'Description  -: InspectionCertificateStyleNoPrint
    'Date         -: 18/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:=" InspectionCertificate StyleNo Print")> Public Function InspectionCertificateStyleNoPrint(ByVal LngICNo As Long) As DataSet
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "InspectionCertificateStyleNoPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Same inspection id key again; this procedure supplies the style-number section of
            ' the certificate.
            SqlPar = SqlCmd.Parameters.Add("@InspectionId", Val(LngICNo))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception

        End Try


    End Function

#End Region


#Region " Factory Details To Get"
    '----------------------------------------------
    'Name         -: Factory Details to Get
    'Inputs       -: FactoryId
    'Returns      -: XmlDocument 
    'Description  -: FactoryRet
    'Date         -: 20/11/2008
    '--------------------------------------------------------------

    <WebMethod(Description:="Factory Details To Get")> Public Function FactoryRet(ByVal lngFactoryId As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlPar As New SqlParameter
        DS = New DataSet

        MakeConnect()

        Try

            SqlCmd = New SqlCommand
            SqlPar = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "FactoryDet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val converts the Integer factory id to a Double before it is bound, as in the other
            ' lookups.
            SqlPar = SqlCmd.Parameters.Add("@FactoryId", Val(lngFactoryId))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as Fill finishes, before the dataset is turned
            ' into XML, because the conversion works only on the in-memory data.
            DisposeConnect()
            Dim XmlDoc As New XmlDocument
            ' Unlike the other lookups, this one returns the factory data as an XmlDocument built
            ' from DS by GetXMLDoc rather than as the DataSet itself.
            XmlDoc = GetXMLDoc(DS)
            Return XmlDoc

        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try

    End Function

#End Region

#Region "Factory Password to Update "
    '----------------------------------------------
    'Name         -: Factory Password to Update 
    'Inputs       -: FactoryId,StrPassword
    'Returns      -: String
    'Description  -: FactoryPasswordUpdate
    'Date         -:16/12/2008
    '--------------------------------------------------------------

    <WebMethod(Description:="Factory Password to Update ")> Public Function FactoryPasswordUpdate(ByVal lngFactoryId As Long, ByVal StrPassword As String) As String
        Dim sqlcmd As New SqlCommand
        Dim SqlPar As New SqlParameter
        sqlcmd = New SqlCommand
        SqlPar = New SqlParameter
        Try

            ' The connection is opened inside the Try here, so a failure to connect is returned as
            ' message text like any other error.
            MakeConnect()
            With sqlcmd
                .Connection = SqlCon
                .CommandText = "FactoryPasswordUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SqlPar = sqlcmd.Parameters.Add("@FactoryId", Val(lngFactoryId))
            ' The password is trimmed before it is sent, so leading and trailing spaces are never
            ' stored; for example, " abc " is saved as "abc".
            SqlPar = sqlcmd.Parameters.Add("@Password", Trim(StrPassword))

            sqlcmd.ExecuteNonQuery()
            sqlcmd = Nothing
            SqlPar = Nothing
        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#End Region

End Class
