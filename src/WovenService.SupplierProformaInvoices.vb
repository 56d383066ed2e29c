Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Management

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "PI Module"

    ''' <summary>
    ''' Saves one supplier proforma invoice as a header plus its lines in a single transaction. Row
    ''' 0 of table 0 feeds the header procedure, and every row of table 1 feeds the detail procedure
    ''' with the header's id. On success it returns the id as plain digits. On failure it rolls back
    ''' and returns the exception message followed by "~", so callers tell the two apart by the
    ''' trailing tilde.
    ''' </summary>
    <WebMethod()> Public Function SupplierPISave(ByVal XmlDoc As Xml.XmlDocument) As String
        Dim Ds As New DataSet
        Dim Cmd As New SqlCommand
        Dim Parms1 As New SqlParameter
        Dim Parms As New SqlParameter
        Dim I As Integer
        Dim ultrbid As Long
        Dim TransValue, ActionType, EnquiryNo, EnquiryNo1 As String
        Dim PIID As Long

        ' The conversion runs before the Try, so an exception from cnvtToDs reaches the caller
        ' directly instead of becoming a "~" message.
        Ds = cnvtToDs(XmlDoc)
        Try
            'Connected State to The SQL SERVER
            MakeConnect()
            'SQL TRANSACTION STARTING

            sqlTran = SqlCon.BeginTransaction
            ' Only the first row of table 0 is read, and extra header rows are ignored; a missing
            ' row throws into the generic handler below, which rolls back.
            With Ds.Tables(0).Rows(0)
                Cmd = New SqlCommand
                Parms = New SqlParameter

                With Cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USPTblSupplierPIHeaderSave"
                    .Transaction = sqlTran
                End With


                ' Val reads only the leading numeric part of the text, so "12A" becomes 12 and
                ' text with no leading number becomes 0 rather than failing.
                Parms = Cmd.Parameters.Add("@PINO", Val(.Item("PINO")))
                Parms = Cmd.Parameters.Add("@PIDate", Trim(.Item("PIDate")))
                Parms = Cmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                Parms = Cmd.Parameters.Add("@SupplierID", Val(.Item("SupplierID")))
                Parms = Cmd.Parameters.Add("@Currency", Trim(.Item("Currency")))
                Parms = Cmd.Parameters.Add("@DeliveryDate", Trim(.Item("DeliveryDate")))
                Parms = Cmd.Parameters.Add("@DueDate", Trim(.Item("DueDate")))
                Parms = Cmd.Parameters.Add("@PaymentTerms", Trim(.Item("PaymentTerms")))
                Parms = Cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))


                Parms = Cmd.Parameters.Add("@FactoryId", Val(.Item("FactoryId")))
                Parms = Cmd.Parameters.Add("@BuyerId", Val(.Item("BuyerID")))

                Parms = Cmd.Parameters.Add("@TotalAmount", Convert.ToDouble(.Item("TotalAmount")))
                Parms = Cmd.Parameters.Add("@TotalPOQty", Convert.ToDouble(.Item("TotalPOQty")))
                Parms = Cmd.Parameters.Add("@TotalAdjustAmount", Convert.ToDouble(.Item("TotalAdjustAmount")))

                Parms = Cmd.Parameters.Add("@SupplierPINO", Trim(.Item("SupplierPINO")))
                Parms = Cmd.Parameters.Add("@SupplierPIDate", Trim(.Item("SupplierPIDate")))
                Parms = Cmd.Parameters.Add("@BillAmount", Convert.ToDouble(.Item("BillAmount")))
                Parms = Cmd.Parameters.Add("@RatePerPcs", Convert.ToDouble(.Item("RatePerPcs")))
                Parms = Cmd.Parameters.Add("@ConvertRate", Convert.ToDouble(.Item("ConvertRate")))
                Parms = Cmd.Parameters.Add("@TotalRate", Convert.ToDouble(.Item("TotalRate")))

                Parms = Cmd.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                Parms = Cmd.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                Parms = Cmd.Parameters.Add("@ModifiedBy", Val(.Item("ModifiedBy")))
                Parms = Cmd.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                Parms = Cmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                Parms = Cmd.Parameters.Add("@ETDDate", Trim(.Item("ETDDate")))
                ' @PIID must be the last parameter added, because Parms still refers to it when
                ' the block below marks it InputOutput Int and lets the procedure hand back an id.
                Parms = Cmd.Parameters.Add("@PIID", Val(.Item("PIID")))
                ActionType = Trim(.Item("Optype"))
                With Parms
                    .Direction = ParameterDirection.InputOutput
                    .SqlDbType = SqlDbType.Int
                End With
                ' For any OpType other than "New", the caller's PIID is the id. For example,
                ' OpType "Edit" with PIID 42 sets ultrbid to 42, and the output value is never
                ' read.
                If Not Trim(.Item("OpType")) = "New" Then
                    ultrbid = Val(.Item("PIID"))
                End If
                Cmd.ExecuteNonQuery()
                ' For "New", the id arrives through the output parameter after execution. For
                ' example, PIID 0 is sent in and 317 comes back; 317 is then used for the detail
                ' rows and as the return value.
                If Trim(.Item("OpType")) = "New" Then
                    ultrbid = Parms.Value
                End If
            End With
            ' Each detail row gets a new command on the same connection and transaction, so a
            ' failure in any row rolls back the header and all earlier rows together.
            With Ds.Tables(1)
                For I = 0 To .Rows.Count - 1
                    Cmd = New SqlCommand
                    Parms = New SqlParameter

                    With Cmd
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "USPTblSupplierPIDetailSave"
                        .Transaction = sqlTran
                    End With

                    ' Every line is linked to ultrbid, the header id worked out above, and never
                    ' to a PIID column of the detail table.
                    Parms = Cmd.Parameters.Add("@PIID", Val(ultrbid))
                    Parms = Cmd.Parameters.Add("@ProductId", Val(.Rows(I).Item("ProductId")))
                    Parms = Cmd.Parameters.Add("@IpoNO", Val(.Rows(I).Item("IpoNO")))
                    Parms = Cmd.Parameters.Add("@OrderId", Val(.Rows(I).Item("OrderId")))
                    Parms = Cmd.Parameters.Add("@OrderNo", Trim(.Rows(I).Item("OrderNo")))
                    Parms = Cmd.Parameters.Add("@OrderDate", Trim(.Rows(I).Item("OrderDate")))
                    Parms = Cmd.Parameters.Add("@OrderQty", Convert.ToDouble(.Rows(I).Item("OrderQty")))
                    Parms = Cmd.Parameters.Add("@RatePerPcs", Convert.ToDouble(.Rows(I).Item("RatePerPcs")))
                    Parms = Cmd.Parameters.Add("@Amount", Convert.ToDouble(.Rows(I).Item("Amount")))
                    Parms = Cmd.Parameters.Add("@AdjustRate", Convert.ToDouble(.Rows(I).Item("AdjustRate")))
                    Parms = Cmd.Parameters.Add("@AdjustAmount", Convert.ToDouble(.Rows(I).Item("AdjustAmount")))
                    Parms = Cmd.Parameters.Add("@POQty", Convert.ToDouble(.Rows(I).Item("POQty")))
                    Parms = Cmd.Parameters.Add("@Remarks", Trim(.Rows(I).Item("Remarks")))
                    ' The header's OpType is passed to every line, so all lines of one call share
                    ' the header's operation.
                    Parms = Cmd.Parameters.Add("@Optype", ActionType)
                    Cmd.ExecuteNonQuery()
                Next
            End With
            ' The commit runs only after the header and all lines have executed without an
            ' exception.
            sqlTran.Commit()
            ' Assigning the Long to a String gives plain digits, for example "317".
            TransValue = ultrbid

        Catch SqlExc As SqlException
            'ROLLBACK OF TRANSACTION

            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' SQL errors and other errors produce the same "message~" shape; the rollback is
            ' skipped only when no transaction object exists.
            TransValue = SqlExc.Message & "~"

        Catch ex As Exception
            'ROLLBACK OF TRANSACTION

            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            TransValue = ex.Message & "~"


        Finally
            ' Clearing the class-level sqlTran keeps later calls from seeing a transaction that
            ' has already been committed or rolled back.
            sqlTran = Nothing
            Cmd = Nothing
            Parms = Nothing
            ' DisposeConnect runs on every path, after either the commit or the rollback.
            DisposeConnect()
        End Try
        SupplierPISave = TransValue
    End Function

    ''' <summary>
    ''' Records one supplier payment. Row 0 of table 0 is the payment header, and each row of table
    ''' 1 allocates part of the payment to one proforma invoice through the detail procedure. It
    ''' follows the same transaction, id-return and "~" error conventions as SupplierPISave, with
    ''' PaymentID in place of PIID.
    ''' </summary>
    <WebMethod()> Public Function SupplierPIPaymentSave(ByVal XmlDoc As Xml.XmlDocument) As String
        Dim Ds As New DataSet
        Dim Cmd As New SqlCommand
        Dim Parms1 As New SqlParameter
        Dim Parms As New SqlParameter
        Dim I As Integer
        Dim ultrbid As Long
        Dim TransValue, ActionType, EnquiryNo, EnquiryNo1 As String
        Dim PaymentID As Long

        Ds = cnvtToDs(XmlDoc)
        Try
            'Connected State to The SQL SERVER
            MakeConnect()
            'SQL TRANSACTION STARTING

            sqlTran = SqlCon.BeginTransaction
            With Ds.Tables(0).Rows(0)
                Cmd = New SqlCommand
                Parms = New SqlParameter

                With Cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USPTblSupplierPIPaymentHeaderSave"
                    .Transaction = sqlTran
                End With


                Parms = Cmd.Parameters.Add("@PaymentNO", Val(.Item("PaymentNO")))
                Parms = Cmd.Parameters.Add("@PaymentDate", Trim(.Item("PaymentDate")))
                Parms = Cmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                Parms = Cmd.Parameters.Add("@SupplierID", Val(.Item("SupplierID")))

                Parms = Cmd.Parameters.Add("@Paymode", Trim(.Item("Paymode")))

                Parms = Cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))

                Parms = Cmd.Parameters.Add("@TotalAmount", Convert.ToDouble(.Item("TotalAmount")))

                Parms = Cmd.Parameters.Add("@Balance", Convert.ToDouble(.Item("Balance")))

                Parms = Cmd.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                Parms = Cmd.Parameters.Add("@CreatedDate", Trim(.Item("CreatedDate")))
                Parms = Cmd.Parameters.Add("@ModifiedBy", Val(.Item("ModifiedBy")))
                Parms = Cmd.Parameters.Add("@ModifiedDate", Trim(.Item("ModifiedDate")))
                Parms = Cmd.Parameters.Add("@Optype", Trim(.Item("Optype")))
                ' As with @PIID in SupplierPISave, @PaymentID must be the last parameter added so
                ' that Parms points at it when it is made InputOutput Int.
                Parms = Cmd.Parameters.Add("@PaymentID", Val(.Item("PaymentID")))
                ActionType = Trim(.Item("Optype"))

                With Parms
                    .Direction = ParameterDirection.InputOutput
                    .SqlDbType = SqlDbType.Int
                End With
                ' An existing payment keeps the caller's PaymentID; for "New", the value the
                ' header procedure writes back after execution is used instead.
                If Not Trim(.Item("OpType")) = "New" Then
                    PaymentID = Val(.Item("PaymentID"))
                End If
                Cmd.ExecuteNonQuery()
                If Trim(.Item("OpType")) = "New" Then
                    PaymentID = Parms.Value
                End If
            End With
            With Ds.Tables(1)
                For I = 0 To .Rows.Count - 1
                    Cmd = New SqlCommand
                    Parms = New SqlParameter

                    With Cmd
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "USPTblSupplierPIPaymentDetailSave"
                        .Transaction = sqlTran
                    End With

                    Parms = Cmd.Parameters.Add("@PaymentID", Val(PaymentID))
                    ' Unlike the payment id, each line's PIID comes from its own row and names the
                    ' invoice that this part of the payment settles.
                    Parms = Cmd.Parameters.Add("@PIID", Val(.Rows(I).Item("PIID")))
                    Parms = Cmd.Parameters.Add("@PIAmount", Convert.ToDouble(.Rows(I).Item("PIAmount")))
                    Parms = Cmd.Parameters.Add("@AlreadyPaid", Val(.Rows(I).Item("AlreadyPaid")))
                    Parms = Cmd.Parameters.Add("@PayNow", Convert.ToDouble(.Rows(I).Item("PayNow")))
                    Parms = Cmd.Parameters.Add("@Balance", Val(.Rows(I).Item("Balance")))
                    Parms = Cmd.Parameters.Add("@Remarks", Trim(.Rows(I).Item("Remarks")))
                    Parms = Cmd.Parameters.Add("@PaidOn", Trim(.Rows(I).Item("PaidOn")))
                    ' The header's OpType applies to every allocation line.
                    Parms = Cmd.Parameters.Add("@Optype", ActionType)
                    Cmd.ExecuteNonQuery()
                Next
            End With
            ' The header and all allocation lines are committed together, and any failure before
            ' this point rolls all of them back.
            sqlTran.Commit()
            ' A new payment returns the id written back by the procedure; an existing one returns
            ' the id the caller sent.
            TransValue = PaymentID

        Catch SqlExc As SqlException
            'ROLLBACK OF TRANSACTION

            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            TransValue = SqlExc.Message & "~"

        Catch ex As Exception
            'ROLLBACK OF TRANSACTION

            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            TransValue = ex.Message & "~"


        Finally
            sqlTran = Nothing
            Cmd = Nothing
            Parms = Nothing
            DisposeConnect()
        End Try
        SupplierPIPaymentSave = TransValue
    End Function

#End Region

End Class
