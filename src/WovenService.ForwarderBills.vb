Imports System
Imports System.Data.SqlClient ' Provider for Sql Server.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Xml
Imports System.Net.Mail
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Management


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Modules for FORWARDER BILL ENTRY "
    ''' <summary>
    ''' Saves one forwarder bill from an XML document in a single transaction. cnvtToDs turns the
    ''' document into a DataSet whose first table holds the header row and whose second table holds
    ''' the order lines. Returns the bill id as a string on success, or the exception message
    ''' followed by "~" after rolling back.
    ''' </summary>
    <WebMethod()> _
    Public Function ForwarderBillEntrySave(ByVal XmlDoc As XmlDocument) As String
        Dim DsXml As New DataSet
        Dim sqlComm As New SqlCommand
        Dim Param As SqlParameter
        Dim retStr As String
        Dim Idx As Integer
        Dim FBID As Long
        Dim OpType As String
        Dim ScreenName As String
        Dim DgName As String

        Dim dParam As New SqlParameter
        Dim UC As New SqlParameter

        ' The conversion runs before the Try block, so a failure here reaches the caller as an
        ' exception rather than as a "~" message, and no transaction has started yet.
        DsXml = cnvtToDs(XmlDoc)
        Try
            '*************************
            Call MakeConnect()
            ' sqlTran is not declared in this method, so it is a class member (VB names ignore
            ' case). It is set here and cleared in Finally.
            sqlTran = SqlCon.BeginTransaction
            '*************************
            '--- Saving Master Data ---
            With DsXml.Tables(0).Rows(0)
                sqlComm = New SqlCommand()
                Param = New SqlParameter()
                With sqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USPTblForwarderBillHeaderSave"
                    .Transaction = sqlTran
                End With
                Param = sqlComm.Parameters.Add("@FBNO", Val(.Item("FBNO")))
                Param = sqlComm.Parameters.Add("@FBDate", Trim(.Item("FBDate")))
                Param = sqlComm.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                Param = sqlComm.Parameters.Add("@ForwarderID", Val(.Item("ForwarderID")))
                Param = sqlComm.Parameters.Add("@BillType", Trim(.Item("BillType")))
                Param = sqlComm.Parameters.Add("@Currency", Trim(.Item("Currency")))
                Param = sqlComm.Parameters.Add("@FBInvoiceNo", Trim(.Item("FBInvoiceNo")))
                Param = sqlComm.Parameters.Add("@FBInvoiceDate", Trim(.Item("FBInvoiceDate")))
                Param = sqlComm.Parameters.Add("@FactoryID", Val(.Item("FactoryID")))
                Param = sqlComm.Parameters.Add("@BuyerID", Val(.Item("BuyerID")))
                Param = sqlComm.Parameters.Add("@BillAmount", Convert.ToDouble(.Item("BillAmount")))
                Param = sqlComm.Parameters.Add("@DueDate", Trim(.Item("DueDate")))
                Param = sqlComm.Parameters.Add("@TotalAmount", Trim(.Item("TotalAmount")))
                Param = sqlComm.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                Param = sqlComm.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                Param = sqlComm.Parameters.Add("@ModifiedBy", Val(.Item("ModifiedBy")))
                Param = sqlComm.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                Param = sqlComm.Parameters.Add("@TotalShipQty", Convert.ToDouble(.Item("TotalShipQty")))
                Param = sqlComm.Parameters.Add("@RatePerPcs", Convert.ToDouble(.Item("RatePerPcs")))
                Param = sqlComm.Parameters.Add("@ConvertRate", Convert.ToDouble(.Item("ConvertRate")))
                Param = sqlComm.Parameters.Add("@TotalRate", Convert.ToDouble(.Item("TotalRate")))
                Param = sqlComm.Parameters.Add("@PaidBy", Trim(.Item("PaidBy")))
                Param = sqlComm.Parameters.Add("@EtdDate", Trim(.Item("EtdDate")))
                Param = sqlComm.Parameters.Add("@Optype", Trim(.Item("Optype")))
                ' @FBID is added last, so Param ends up referring to it. Making it an integer
                ' input/output parameter lets the procedure hand back the id it assigns to a new
                ' bill.
                Param = sqlComm.Parameters.Add("@FBID", Val(.Item("FBID")))
                ' The header's operation is stored once and reused for every detail line below.
                OpType = Trim(.Item("Optype"))
                'Return parameter
                Param.Direction = ParameterDirection.InputOutput
                Param.SqlDbType = SqlDbType.Int
                ' For any operation other than New, the caller's FBID is kept and the output value
                ' is ignored. For example, an edit of bill 42 saves its lines under 42.
                If Trim(.Item("OpType")) <> "New" Then
                    FBID = Val(.Item("FBID"))
                End If
                sqlComm.ExecuteNonQuery()
                ' For New, the id comes back from the procedure. If FBID is sent as 0 and 57 is
                ' returned, the lines are saved under 57 and "57" is returned.
                If Trim(.Item("OpType")) = "New" Then
                    FBID = Param.Value
                End If
            End With
            '--- Saving  Child Data ---
            With DsXml.Tables(1)
                ' Tables(1) must exist; if the XML yields only a header table, the index access
                ' throws and the header save is rolled back. A second table with zero rows is
                ' allowed and saves only the header.
                For Idx = 0 To .Rows.Count - 1
                    sqlComm = New SqlCommand()
                    Param = New SqlParameter()
                    With sqlComm
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "USPTblForwarderBillDetailSave"
                        .Transaction = sqlTran
                    End With
                    ' Every line is tied to the header by FBID and saved with the header's OpType
                    ' rather than a per-row value.
                    Param = sqlComm.Parameters.Add("@FBID", Val(FBID))
                    Param = sqlComm.Parameters.Add("@InvoiceId", Val(.Rows(Idx).Item("InvoiceId")))
                    Param = sqlComm.Parameters.Add("@OrderId", Val(.Rows(Idx).Item("OrderId")))
                    Param = sqlComm.Parameters.Add("@OrderNo", Trim(.Rows(Idx).Item("OrderNo")))
                    Param = sqlComm.Parameters.Add("@OrderDate", Trim(.Rows(Idx).Item("OrderDate")))
                    Param = sqlComm.Parameters.Add("@OrderQty", Convert.ToDouble(.Rows(Idx).Item("OrderQty")))
                    Param = sqlComm.Parameters.Add("@ShippedQty", Convert.ToDouble(.Rows(Idx).Item("ShippedQty")))
                    Param = sqlComm.Parameters.Add("@RatePerPcs", Convert.ToDouble(.Rows(Idx).Item("RatePerPcs")))
                    Param = sqlComm.Parameters.Add("@Amount", Convert.ToDouble(.Rows(Idx).Item("Amount")))
                    Param = sqlComm.Parameters.Add("@BuyerID", Trim(.Rows(Idx).Item("BuyerID")))
                    Param = sqlComm.Parameters.Add("@Optype", OpType)
                    sqlComm.ExecuteNonQuery()
                Next
            End With
            '*************************
            sqlTran.Commit()
            ' The Long id is converted implicitly to its decimal string form.
            retStr = FBID
        Catch ex As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            retStr = ex.Message & "~"
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            retStr = ex.Message & "~"
        Finally
            sqlTran = Nothing
            sqlComm = Nothing
            Param = Nothing
            ' Runs after either commit or rollback, so the connection is released whatever the
            ' outcome.
            Call DisposeConnect()
        End Try
        ForwarderBillEntrySave = retStr
    End Function


    ''' <summary>
    ''' Saves a forwarder bill payment in the same way as ForwarderBillEntrySave. The first table's
    ''' header row goes to the payment header procedure, and each row of the second table becomes a
    ''' payment line against one bill. Returns the payment id, or the error message followed by "~"
    ''' after a rollback.
    ''' </summary>
    <WebMethod()> _
    Public Function ForwarderBillPaymentSave(ByVal XmlDoc As XmlDocument) As String
        Dim DsXml As New DataSet
        Dim sqlComm As New SqlCommand
        Dim Param As SqlParameter
        Dim retStr As String
        Dim Idx As Integer
        Dim PaymentID As Long
        Dim OpType As String
        Dim ScreenName As String
        Dim DgName As String

        Dim dParam As New SqlParameter
        Dim UC As New SqlParameter

        DsXml = cnvtToDs(XmlDoc)
        Try
            '*************************
            Call MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            '*************************
            '--- Saving Master Data ---
            With DsXml.Tables(0).Rows(0)
                sqlComm = New SqlCommand()
                Param = New SqlParameter()
                With sqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USPTblForwarderBillPaymentHeaderSave"
                    .Transaction = sqlTran
                End With
                Param = sqlComm.Parameters.Add("@PaymentNO", Val(.Item("PaymentNO")))
                Param = sqlComm.Parameters.Add("@PaymentDate", Trim(.Item("PaymentDate")))
                Param = sqlComm.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                Param = sqlComm.Parameters.Add("@ForwarderID", Val(.Item("ForwarderID")))
                Param = sqlComm.Parameters.Add("@Paymode", Trim(.Item("Paymode")))
                Param = sqlComm.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                Param = sqlComm.Parameters.Add("@TotalAmount", Convert.ToDouble(.Item("TotalAmount")))
                Param = sqlComm.Parameters.Add("@Balance", Convert.ToDouble(.Item("Balance")))
                Param = sqlComm.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                Param = sqlComm.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                Param = sqlComm.Parameters.Add("@ModifiedBy", Val(.Item("ModifiedBy")))
                Param = sqlComm.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                Param = sqlComm.Parameters.Add("@Optype", Trim(.Item("Optype")))
                ' @PaymentID is the last parameter, so Param refers to it. It is made an integer
                ' input/output parameter to receive the id of a new payment.
                Param = sqlComm.Parameters.Add("@PaymentID", Val(.Item("PaymentID")))
                OpType = Trim(.Item("Optype"))
                'Return parameter
                Param.Direction = ParameterDirection.InputOutput
                Param.SqlDbType = SqlDbType.Int
                ' For New, the id returned by the procedure is used; for any other operation, the
                ' PaymentID from the XML is kept. Either way it keys every line below.
                If Trim(.Item("OpType")) <> "New" Then
                    PaymentID = Val(.Item("PaymentID"))
                End If
                sqlComm.ExecuteNonQuery()
                If Trim(.Item("OpType")) = "New" Then
                    PaymentID = Param.Value
                End If
            End With
            '--- Saving  Child Data ---
            With DsXml.Tables(1)
                For Idx = 0 To .Rows.Count - 1
                    sqlComm = New SqlCommand()
                    Param = New SqlParameter()
                    With sqlComm
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "USPTblForwarderBillPaymentDetailSave"
                        .Transaction = sqlTran
                    End With
                    Param = sqlComm.Parameters.Add("@PaymentID", Val(PaymentID))
                    ' Each line names the bill it pays through FBID, while PaymentID links it to
                    ' this payment header.
                    Param = sqlComm.Parameters.Add("@FBID", Val(.Rows(Idx).Item("FBID")))
                    Param = sqlComm.Parameters.Add("@FBAmount", Convert.ToDouble(.Rows(Idx).Item("FBAmount")))
                    Param = sqlComm.Parameters.Add("@AlreadyPaid", Val(.Rows(Idx).Item("AlreadyPaid")))
                    Param = sqlComm.Parameters.Add("@PayNow", Convert.ToDouble(.Rows(Idx).Item("PayNow")))
                    Param = sqlComm.Parameters.Add("@Balance", Val(.Rows(Idx).Item("Balance")))
                    Param = sqlComm.Parameters.Add("@PaidOn", Trim(.Rows(Idx).Item("PaidOn")))
                    Param = sqlComm.Parameters.Add("@Remarks", Trim(.Rows(Idx).Item("Remarks")))
                    ' Every line is saved with the header's operation rather than a per-row value.
                    Param = sqlComm.Parameters.Add("@Optype", OpType)
                    sqlComm.ExecuteNonQuery()
                Next
            End With
            '*************************
            sqlTran.Commit()
            retStr = PaymentID
        Catch ex As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            retStr = ex.Message & "~"
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            retStr = ex.Message & "~"
        Finally
            sqlTran = Nothing
            sqlComm = Nothing
            Param = Nothing
            Call DisposeConnect()
        End Try
        ForwarderBillPaymentSave = retStr
    End Function

#End Region

    ''' <summary>
    ''' Value type with six fields. As a Structure it is copied on assignment and when passed ByVal.
    ''' strType holds a single Char.
    ''' </summary>
    Public Structure DailyProdType
        Dim WoNo As Long
        Dim ProdProcessId As Long
        Dim PrevColNameRet As String
        Dim CurColName As String
        Dim strType As Char
        Dim ProdNo As Long
    End Structure

End Class
