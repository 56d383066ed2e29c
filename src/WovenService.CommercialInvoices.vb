Option Strict Off
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Data.sqlClient
Imports Microsoft.VisualBasic
Imports System.Web.HttpApplication
Imports System.Math
Imports System.Management
Imports System.Xml.Serialization

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves a commercial invoice header and, unless OpType is "Delete", its order lines, all
    ''' inside one transaction. It returns the invoice id as text, or an exception message. cnvtToDs
    ''' turns the XML into tables tblCommercialInvoiceHdr and tblInvoiceOrderDtl, and only row 0 of
    ''' the header is read. Any exception in the outer block rolls back and returns ex.Message
    ''' without the "~" marker used by the costing save.
    ''' </summary>
    <WebMethod(Description:="COMMERCIAL INVOICE Save")> _
    Public Function CommercialInvoiceSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, DSXML As DataSet, _
            intreturn As Integer, strreturn As String, i As Integer = 0, ObjTrans As SqlClient.SqlTransaction
        Dim CiParam As New SqlClient.SqlParameter
        DSXML = New DataSet
        DSXML = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            ' ObjTrans stays Nothing if MakeConnect or BeginTransaction throws, and the rollback
            ' check below relies on that.
            ObjTrans = SqlCon.BeginTransaction
            ' With no tables, the empty transaction is committed and the method returns "0", the
            ' default value of intreturn.
            If DSXML.Tables.Count <> 0 Then
                SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
                'HDR Sert
                With SqlCmd
                    ' Every command here carries ObjTrans. SqlClient will not run a command on
                    ' this connection while its transaction is pending unless the command is
                    ' enlisted in it.
                    .Connection = SqlCon : .CommandType = CommandType.StoredProcedure : .CommandText = "CommercialInvoiceHdrSave"
                    .Transaction = ObjTrans
                End With

                ' Inside this block, .Item reads columns of header row 0. Val yields 0 for text
                ' with no leading number, and Trim strips surrounding spaces.
                With DSXML.Tables("tblCommercialInvoiceHdr").Rows(0)
                    SqlParam = SqlCmd.Parameters.Add("@InvoiceNo", Trim(.Item("InvoiceNo")))
                    SqlParam = SqlCmd.Parameters.Add("@InvoiceDate", Trim(.Item("InvoiceDate")))
                    SqlParam = SqlCmd.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))
                    SqlParam = SqlCmd.Parameters.Add("@Factory_InvoiceNo", Trim(.Item("Factory_InvoiceNo")))
                    SqlParam = SqlCmd.Parameters.Add("@LcId", Val(.Item("LcId")))
                    SqlParam = SqlCmd.Parameters.Add("@Place_of_Loading", Trim(.Item("Place_of_Loading")))
                    SqlParam = SqlCmd.Parameters.Add("@Final_Destination", Trim(.Item("Final_Destination")))
                    SqlParam = SqlCmd.Parameters.Add("@Payment_Mode", Trim(.Item("Payment_Mode")))
                    SqlParam = SqlCmd.Parameters.Add("@Currc", Trim(.Item("Currc")))
                    SqlParam = SqlCmd.Parameters.Add("@ExRate_USD", Val(.Item("ExRate_USD")))
                    SqlParam = SqlCmd.Parameters.Add("@ExRate_Euro", Val(.Item("ExRate_Euro")))
                    SqlParam = SqlCmd.Parameters.Add("@ExRate_GBP", Val(.Item("ExRate_GBP")))
                    SqlParam = SqlCmd.Parameters.Add("@Composition", Trim(.Item("Composition")))
                    SqlParam = SqlCmd.Parameters.Add("@Desc_Of_Goods", Trim(.Item("Desc_Of_Goods")))
                    SqlParam = SqlCmd.Parameters.Add("@Country_of_Origin_Id", Val(.Item("Country_of_Origin_Id")))
                    SqlParam = SqlCmd.Parameters.Add("@Total_Ctn", Trim(.Item("Total_Ctn")))
                    SqlParam = SqlCmd.Parameters.Add("@Vat_On_TotalInvoice_Percent", Val(.Item("Vat_On_TotalInvoice_Percent")))
                    SqlParam = SqlCmd.Parameters.Add("@Vat_On_TotalInvoice_Value", Val(.Item("Vat_On_TotalInvoice_Value")))
                    SqlParam = SqlCmd.Parameters.Add("@Duty_On_TotalInvoice_Percent", Val(.Item("Duty_On_TotalInvoice_Percent")))
                    SqlParam = SqlCmd.Parameters.Add("@Duty_On_TotalInvoice_Value", Val(.Item("Duty_On_TotalInvoice_Value")))
                    SqlParam = SqlCmd.Parameters.Add("@Discount_On_TotalInvoice_Percent", Val(.Item("Discount_On_TotalInvoice_Percent")))
                    SqlParam = SqlCmd.Parameters.Add("@Discount_On_TotalInvoice_Value", Val(.Item("Discount_On_TotalInvoice_Value")))
                    SqlParam = SqlCmd.Parameters.Add("@Remarks ", Trim(.Item("Remarks")))
                    SqlParam = SqlCmd.Parameters.Add("@Invoice_Value", Val(.Item("Invoice_Value")))
                    SqlParam = SqlCmd.Parameters.Add("@CreatedBy", Trim(.Item("CreatedBy")))
                    SqlParam = SqlCmd.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                    SqlParam = SqlCmd.Parameters.Add("@ModifiedBy ", Trim(.Item("ModifiedBy")))
                    SqlParam = SqlCmd.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                    SqlParam = SqlCmd.Parameters.Add("@FactoryId", Val(.Item("FactoryId")))
                    SqlParam = SqlCmd.Parameters.Add("@Total_BuyerValue", Val(.Item("Total_BuyerValue")))
                    SqlParam = SqlCmd.Parameters.Add("@Payment", Trim(.Item("Payment")))
                    SqlParam = SqlCmd.Parameters.Add("@AlreadyExist", Val(.Item("AlreadyExist")))
                    SqlParam = SqlCmd.Parameters.Add("@FactoryInvoiceDt", Trim(.Item("FactoryInvoiceDt")))
                    SqlParam = SqlCmd.Parameters.Add("@Mode_of_Shipment", Trim(.Item("Mode_of_Shipment")))
                    SqlParam = SqlCmd.Parameters.Add("@By_Mode_Of_Shipment", Trim(.Item("By_Mode_Of_Shipment")))
                    SqlParam = SqlCmd.Parameters.Add("@Companyid", Val(.Item("Companyid")))
                    SqlParam = SqlCmd.Parameters.Add("@DueDateFrom", Trim(.Item("DueFrom")))
                    SqlParam = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' @InvoiceId is added last so that SqlParam still refers to it when its
                    ' direction and type are set and when its value is read back. InputOutput
                    ' carries an existing id in and a new id out.
                    SqlParam = SqlCmd.Parameters.Add("@InvoiceId", Val(.Item("InvoiceId")))
                    SqlParam.Direction = ParameterDirection.InputOutput
                    SqlParam.SqlDbType = SqlDbType.Int
                    SqlCmd.ExecuteNonQuery()
                    ' Column lookup falls back to a case-insensitive match, so "Optype" finds the
                    ' OpType column. For "New", the id set by the procedure is used; for example,
                    ' 0 is sent in and 312 comes back. Any other value reuses the id sent in.
                    If Trim(.Item("Optype")) = "New" Then
                        intreturn = SqlParam.Value
                    Else
                        intreturn = Val(.Item("InvoiceId"))
                    End If
                End With
                ' To avoid web barrad execution due blank row in dataset
                Try
                    ' Option Strict Off lets this Object value be compared with a string. For
                    ' "Delete", the header procedure is the only call made.
                    If DSXML.Tables("tblCommercialInvoiceHdr").Rows(0).Item("Optype") <> "Delete" Then
                        ' If the detail table is missing, Tables(...) returns Nothing. The
                        ' resulting NullReferenceException is swallowed by the handler below, so
                        ' the header alone is committed.
                        If DSXML.Tables("tblInvoiceOrderDtl").Rows.Count <> 0 Then
                            With DSXML.Tables("tblInvoiceOrderDtl")
                                ' Each line gets a fresh command, enlisted in the same transaction
                                ' and tied to intreturn, the id just saved or assigned. A
                                ' NullReferenceException raised partway through the loop is also
                                ' swallowed, and the lines already written are committed.
                                For i = 0 To .Rows.Count - 1
                                    SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
                                    With SqlCmd
                                        .Connection = SqlCon : .CommandText = "CommercialInvoiceDtlSave"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = ObjTrans
                                    End With
                                    SqlParam = SqlCmd.Parameters.Add("@InvoiceId", Val(intreturn))
                                    SqlParam = SqlCmd.Parameters.Add("@Invoice_Detail_id", Val(.Rows(i).Item("Invoice_Detail_id")))
                                    SqlParam = SqlCmd.Parameters.Add("@LCRequestDetailID", Val(.Rows(i).Item("LCRequestDetailID")))
                                    SqlParam = SqlCmd.Parameters.Add("@OrderId", Val(.Rows(i).Item("OrderId")))
                                    SqlParam = SqlCmd.Parameters.Add("@GoodsDescription", Trim(.Rows(i).Item("GoodsDescription")))
                                    SqlParam = SqlCmd.Parameters.Add("@CM_Cost", Val(.Rows(i).Item("CM_Cost")))
                                    SqlParam = SqlCmd.Parameters.Add("@Ship_Qty", Val(.Rows(i).Item("Ship_Qty")))
                                    SqlParam = SqlCmd.Parameters.Add("@Buyer_Price", Val(.Rows(i).Item("Buyer_Price")))
                                    SqlParam = SqlCmd.Parameters.Add("@Revised_Price", Val(.Rows(i).Item("Revised_Price")))
                                    SqlParam = SqlCmd.Parameters.Add("@Actual_Factory_Value", Val(.Rows(i).Item("Actual_Factory_Value")))
                                    SqlParam = SqlCmd.Parameters.Add("@Revised_Factory_Value", Val(.Rows(i).Item("Revised_Factory_Value")))
                                    SqlParam = SqlCmd.Parameters.Add("@Adjustment", Val(.Rows(i).Item("Adjustment")))
                                    SqlParam = SqlCmd.Parameters.Add("@InvPrice", Val(.Rows(i).Item("InvPrice")))
                                    SqlParam = SqlCmd.Parameters.Add("@InvValue", Val(.Rows(i).Item("InvValue")))
                                    SqlParam = SqlCmd.Parameters.Add("@BRevised_Price", Val(.Rows(i).Item("BRevised_Price")))
                                    SqlParam = SqlCmd.Parameters.Add("@Revised_Buyer_Value", Val(.Rows(i).Item("Revised_Buyer_Value")))
                                    SqlParam = SqlCmd.Parameters.Add("@FactoryFOB", Val(.Rows(i).Item("FactoryFOB")))
                                    SqlParam = SqlCmd.Parameters.Add("@HSCode", Trim(.Rows(i).Item("HSCode")))
                                    SqlParam = SqlCmd.Parameters.Add("@Category", Trim(.Rows(i).Item("Category")))
                                    SqlCmd.ExecuteNonQuery()

                                Next
                            End With
                        End If
                    End If
                Catch ex As NullReferenceException
                End Try
            End If
            ' The commit runs after the header and any lines succeed, including when the line step
            ' was skipped or cut short by the inner handler.
            ObjTrans.Commit()
            CommercialInvoiceSave = intreturn
        Catch ex As Exception
            If ObjTrans IsNot Nothing Then ObjTrans.Rollback()
            ' Every exception type lands here, including conversion errors raised while reading
            ' header or line fields, and the whole transaction is undone.
            CommercialInvoiceSave = ex.Message
        Finally
            ' The connection is released before the locals are cleared, on every path.
            Call DisposeConnect()
            ObjTrans = Nothing
            SqlCmd = Nothing
            SqlParam = Nothing
            DSXML = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the DataSet filled by commercialInvoiceRetrive for one invoice id, stored in the
    ''' shared DS member before it is returned. DisposeConnect is called on both the success path
    ''' and the error path, and the error is then rethrown unchanged.
    ''' </summary>
    <WebMethod(Description:=" Comecial Invoice Details To Get")> _
        Public Function ComecialInvoiceRetrive(ByVal lnginvoiceId As Long) As DataSet

        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, strsql As String, DSTable As DataSet
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = SqlCon : .CommandText = "commercialInvoiceRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so the parameter is inferred as a floating-point
            ' value and is converted to the procedure's declared type on the server.
            SqlParam = SqlCmd.Parameters.Add("@InvoiceId", Val(lnginvoiceId))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The release sits in each branch rather than in a Finally block, so any new exit path
            ' must call DisposeConnect itself.
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:=" For New Mode in  Comecial Invoice To Get")> _
       Public Function RetriveAgainstLCNO(ByVal lngLCId As Long) As DataSet

        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, strsql As String, DSTable As DataSet
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = SqlCon : .CommandText = "RetriveAgainstLCNO"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@lcid", Val(lngLCId))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:=" Commercial Invoice Header Print")> _
        Public Function CommercialHeaderPrint(ByVal lnginvoiceno As Long, ByVal BuyerGroupNeed As Char) As DataSet

        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, strsql As String, DSTable As DataSet
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = SqlCon : .CommandText = "CommercialHeaderPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@InvoiceId", Val(lnginvoiceno))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    <WebMethod(Description:=" Commercial Invoice Detail Print")> _
        Public Function CommercialDetailPrint(ByVal lnginvoiceno As Long) As DataSet

        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, strsql As String, DSTable As DataSet
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = SqlCon : .CommandText = "CommercialDetailPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@InvoiceId", Val(lnginvoiceno))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
    <WebMethod(Description:=" LCNo Details To Get")> _
        Public Function BLCNoRetrive(ByVal lngLcEntryNo As Long) As DataSet

        Dim SqlCmd As SqlClient.SqlCommand, SqlParam As New SqlClient.SqlParameter, strsql As String, DSTable As DataSet
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlClient.SqlCommand : SqlParam = New SqlClient.SqlParameter
            With SqlCmd
                .Connection = SqlCon : .CommandText = "BLCNoRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@LCID", Val(lngLcEntryNo))
            SqlDataAdap = New SqlClient.SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Return DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
End Class
