Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Mail
Imports System.Xml
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "TrimGreyPurchase"


    ''' <summary>
    ''' Saves one trim purchase order from an XML document and returns the order number as a string,
    ''' or the exception message if any step fails. The header, the detail rows, the tax rows and
    ''' both KTrimGreyUpdate calls all run on one connection inside one transaction. Either
    ''' everything is committed or everything is rolled back.
    ''' </summary>
    <WebMethod(Description:="Trim Purchase Saving")> Public Function KTrimGreyPurSave(ByVal xmlDoc As Xml.XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim PurChaseNo As String
        Dim Slno As Integer

        Dim Output As New SqlParameter
        Dim sqlPara As New SqlParameter
        Dim DS As New DataSet
        ' RetDataSet turns the incoming XML into tables. This method reads three of them by name:
        ' tblTrimPurHdr, tblGreyPurDtl and tblPoTaxDtl.
        DS = RetDataSet(xmlDoc)
        Dim lngPONo As Long
        MakeConnect()
        ' The transaction is kept in the shared sqlTran field rather than a local.
        ' GreyTrimPurchaseUpdate reads that field, so it must be set here before that method is
        ' called.
        sqlTran = SqlCon.BeginTransaction
        Try
            sqlCmd = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "rTrimPurHdrSave"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Only the first header row is read. Numeric fields go through Val, which reads
            ' leading digits and gives 0 for text that does not start with a number, so "12abc" is
            ' sent as 12 and "abc" as 0. Text fields are trimmed.
            With DS.Tables("tblTrimPurHdr").Rows(0)
                sqlPara = sqlCmd.Parameters.Add("@Finyear", Val(.Item("Finyear")))
                sqlPara = sqlCmd.Parameters.Add("@PODt", .Item("PoDt"))
                sqlPara = sqlCmd.Parameters.Add("@DelDt", .Item("DelDt"))
                sqlPara = sqlCmd.Parameters.Add("@PoType", Trim(.Item("Potype")))
                sqlPara = sqlCmd.Parameters.Add("@VendorID", Val(.Item("VendorID")))
                sqlPara = sqlCmd.Parameters.Add("@Reference", Trim(.Item("Reference")))
                sqlPara = sqlCmd.Parameters.Add("@CompanyID", Val(.Item("CompanyID")))
                sqlPara = sqlCmd.Parameters.Add("@PurType", Trim(.Item("PurType")))
                sqlPara = sqlCmd.Parameters.Add("@BDetails", Trim(.Item("BDetails")))
                sqlPara = sqlCmd.Parameters.Add("@MDetails", Trim(.Item("MDetails")))
                sqlPara = sqlCmd.Parameters.Add("@PDestination", Trim(.Item("PDestination")))
                sqlPara = sqlCmd.Parameters.Add("@POrigin", Trim(.Item("POrigin")))
                sqlPara = sqlCmd.Parameters.Add("@FShip1", Trim(.Item("FShip1")))
                sqlPara = sqlCmd.Parameters.Add("@FShip2", Trim(.Item("FShip2")))
                sqlPara = sqlCmd.Parameters.Add("@FPMTBY", Trim(.Item("FPMTBY")))
                sqlPara = sqlCmd.Parameters.Add("@FTerms", Trim(.Item("FTerms")))
                sqlPara = sqlCmd.Parameters.Add("@FpTransmit", Trim(.Item("FpTransmit")))
                sqlPara = sqlCmd.Parameters.Add("@FMode", Trim(.Item("FMode")))
                sqlPara = sqlCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                sqlPara = sqlCmd.Parameters.Add("@Source", Trim(.Item("Source")))
                sqlPara = sqlCmd.Parameters.Add("@ProcessPoNo", Val(.Item("ProcessPoNo")))
                sqlPara = sqlCmd.Parameters.Add("@TaxID", Val(.Item("TaxID")))
                sqlPara = sqlCmd.Parameters.Add("@SurPer", Val(.Item("SurPer")))
                sqlPara = sqlCmd.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                sqlPara = sqlCmd.Parameters.Add("@TaxAmt", Val(.Item("TaxAmt")))
                sqlPara = sqlCmd.Parameters.Add("@SurAmt", Val(.Item("SurAmt")))
                sqlPara = sqlCmd.Parameters.Add("@NetAmt", Val(.Item("NetAmt")))
                sqlPara = sqlCmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                sqlPara = sqlCmd.Parameters.Add("@TotAmt", Val(.Item("TotAmt")))
                sqlPara = sqlCmd.Parameters.Add("@ToUnit", Val(.Item("ToUnit")))
                sqlPara = sqlCmd.Parameters.Add("@Type", Trim(.Item("Type")))
                sqlPara = sqlCmd.Parameters.Add("@OrderID", Val(.Item("OrderID")))
                sqlPara = sqlCmd.Parameters.Add("@ExRate", Val(.Item("ExRate")))
                sqlPara = sqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                sqlPara = sqlCmd.Parameters.Add("@OtherTaxCap", Trim(.Item("OtherTaxCap")))
                sqlPara = sqlCmd.Parameters.Add("@OtherTaxAmt", Val(.Item("OtherTaxAmt")))
                sqlPara = sqlCmd.Parameters.Add("@AdjCap", Trim(.Item("AdjCap")))
                sqlPara = sqlCmd.Parameters.Add("@RndAmt", Val(.Item("RndAmt")))
                sqlPara = sqlCmd.Parameters.Add("@SampleNO", Val(.Item("SampleNO")))
                sqlPara = sqlCmd.Parameters.Add("@ProcPurNo", Trim(.Item("ProcPurNo")))
                sqlPara = sqlCmd.Parameters.Add("@ProcPoNo", Val(.Item("ProcPoNo")))
                sqlPara = sqlCmd.Parameters.Add("@ETA", Trim(.Item("ETA")))
                sqlPara = sqlCmd.Parameters.Add("@ETD", Trim(.Item("ETD")))
                sqlPara = sqlCmd.Parameters.Add("@PartShip", Trim(.Item("PartShip")))
                sqlPara = sqlCmd.Parameters.Add("@TranShip", Trim(.Item("TranShip")))
                sqlPara = sqlCmd.Parameters.Add("@ExcessQty", Trim(.Item("ExcessQty")))
                sqlPara = sqlCmd.Parameters.Add("@DrawBack", Trim(.Item("DrawBack")))
                sqlPara = sqlCmd.Parameters.Add("@TestRpt", Trim(.Item("TestRpt")))
                sqlPara = sqlCmd.Parameters.Add("@EntryId", Val(.Item("EntryId")))
                sqlPara = sqlCmd.Parameters.Add("@BankID", Val(.Item("BankId")))
                sqlPara = sqlCmd.Parameters.Add("@Process", Trim(.Item("Process")))
                sqlPara = sqlCmd.Parameters.Add("@ToSupp", Trim(.Item("ToSupp")))
                ' The order number is sent InputOutput as an Int. For a new order the procedure
                ' writes the allocated number back; for other operations the value from the header
                ' row is passed through.
                sqlPara = sqlCmd.Parameters.Add("@PONo", Val(.Item("PONo")))
                sqlPara.Direction = ParameterDirection.InputOutput
                sqlPara.SqlDbType = SqlDbType.Int
                ' The purchase number starts as an empty string and is declared InputOutput
                ' VarChar, so the procedure can return it after execution.
                Output = sqlCmd.Parameters.Add("@PurNo", "")
                Output.Direction = ParameterDirection.InputOutput
                Output.SqlDbType = SqlDbType.VarChar
                sqlCmd.ExecuteNonQuery()
                ' The OpType text selects the branch. For "New", the PO number comes back from the
                ' procedure's output. For any other value, the number is taken from the header row
                ' and KTrimGreyUpdate runs with Type 0. That call happens after the header save
                ' and before any detail row is written.
                If Trim(.Item("OpType")) = "New" Then
                    lngPONo = sqlPara.Value()
                    PurChaseNo = Output.Value
                Else
                    lngPONo = Val(.Item("PONo"))
                    GreyTrimPurchaseUpdate(lngPONo, 0)
                End If
            End With
            Dim tblTrimDtl As DataTable
            ' Each detail row is saved with its own command but on the same transaction. Each row
            ' carries its own OpType. Every row uses lngPONo, so rows of a new order are linked to
            ' the number the header procedure just allocated.
            tblTrimDtl = DS.Tables("tblGreyPurDtl")
            For Slno = 0 To tblTrimDtl.Rows.Count - 1
                With tblTrimDtl
                    sqlCmd = New SqlCommand
                    sqlPara = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "KTrimProcDtlSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    sqlPara = sqlCmd.Parameters.Add("@OpType", Trim(.Rows(Slno).Item("OpType")))
                    sqlPara = sqlCmd.Parameters.Add("@PONo", Val(lngPONo))
                    sqlPara = sqlCmd.Parameters.Add("@TrimId", Val(.Rows(Slno).Item("TrimId")))
                    sqlPara = sqlCmd.Parameters.Add("@SALLOW", Val(.Rows(Slno).Item("SALLOW")))
                    sqlPara = sqlCmd.Parameters.Add("@WALLOW", Val(.Rows(Slno).Item("WALLOW")))
                    sqlPara = sqlCmd.Parameters.Add("@nQty", Val(.Rows(Slno).Item("nQty")))
                    sqlPara = sqlCmd.Parameters.Add("@nRate", Val(.Rows(Slno).Item("nRate")))
                    sqlPara = sqlCmd.Parameters.Add("@Amount", Val(.Rows(Slno).Item("Amount")))
                    sqlPara = sqlCmd.Parameters.Add("@Unit", Trim(.Rows(Slno).Item("Unit")))
                    sqlPara = sqlCmd.Parameters.Add("@SpNo", Val(.Rows(Slno).Item("SpNo")))
                    sqlPara = sqlCmd.Parameters.Add("@SDelDt", Trim(.Rows(Slno).Item("SDelDt")))
                    sqlPara = sqlCmd.Parameters.Add("@Remarks", Trim(.Rows(Slno).Item("Remarks")))
                    sqlPara = sqlCmd.Parameters.Add("@POSLNO", Val(.Rows(Slno).Item("POSLNO")))
                    ' @ActConvQty is filled from the same nQty column as @nQty, so both parameters
                    ' receive the same value.
                    sqlPara = sqlCmd.Parameters.Add("@ActConvQty", Val(.Rows(Slno).Item("nQty")))
                    sqlPara = sqlCmd.Parameters.Add("@RowType", Val(.Rows(Slno).Item("RowType")))
                    sqlCmd.ExecuteNonQuery()
                End With
            Next
            Dim tblData As DataTable
            ' When the tax table reports row errors, no tax rows are saved and the method goes
            ' straight to the final KTrimGreyUpdate step.
            If Not DS.Tables("tblPoTaxDtl").HasErrors Then
                tblData = DS.Tables("tblPoTaxDtl")
                For Slno = 1 To tblData.Rows.Count - 1
                    sqlCmd = New SqlCommand
                    sqlPara = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "rPoTaxDtlSave"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    With tblData
                        ' Tax rows are keyed by the same lngPONo as the header and detail rows, so
                        ' a new order's taxes attach to the newly allocated number.
                        sqlPara = sqlCmd.Parameters.Add("@PoNo", Val(lngPONo))
                        sqlPara = sqlCmd.Parameters.Add("@TaxName1", Trim(.Rows(Slno).Item("TaxName1")))
                        sqlPara = sqlCmd.Parameters.Add("@TaxName2", Trim(.Rows(Slno).Item("TaxName2")))
                        sqlPara = sqlCmd.Parameters.Add("@PoType", Trim(.Rows(Slno).Item("PoType")))
                        sqlPara = sqlCmd.Parameters.Add("@TaxPer1", Val(.Rows(Slno).Item("TaxPer1")))
                        sqlPara = sqlCmd.Parameters.Add("@TaxPer2", Val(.Rows(Slno).Item("TaxPer2")))
                        sqlPara = sqlCmd.Parameters.Add("@TaxAmt1", Val(.Rows(Slno).Item("TaxAmt1")))
                        sqlPara = sqlCmd.Parameters.Add("@TaxAmt2", Val(.Rows(Slno).Item("TaxAmt2")))
                        sqlPara = sqlCmd.Parameters.Add("@SlNo", Val(.Rows(Slno).Item("SlNo")))
                        sqlCmd.ExecuteNonQuery()
                    End With
                Next
            End If

            ' KTrimGreyUpdate runs with Type 1 unless the operation is "Delete". Worked cases:
            ' "New" gets only the Type 1 call, "Edit" gets Type 0 and then Type 1, and "Delete"
            ' gets only the Type 0 call made earlier.
            If Trim(DS.Tables("tblTrimPurHdr").Rows(0).Item("OpType")) <> "Delete" Then
                GreyTrimPurchaseUpdate(lngPONo, 1)
            End If

            ' The Long order number is converted to the String return value, so 1045 is returned
            ' as "1045". The result is assigned before the commit.
            KTrimGreyPurSave = lngPONo
            sqlTran.Commit()

        Catch ex As SqlClient.SqlException
            ' A database error and any other error are handled the same way. The transaction is
            ' rolled back and the message text becomes the return value, so callers tell success
            ' from failure by the content of the returned string.
            sqlTran.Rollback()
            KTrimGreyPurSave = ex.Message
        Catch ex As Exception
            sqlTran.Rollback()
            KTrimGreyPurSave = ex.Message
        Finally
            ' The connection is released on every path, and the shared transaction field is
            ' cleared so later calls do not reuse it.
            DisposeConnect()
            sqlTran = Nothing
            sqlPara = Nothing
            sqlCmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the KTrimGreyUpdate procedure for one PO number and a Type flag, on the shared
    ''' connection and transaction. It therefore only works while KTrimGreyPurSave has an open
    ''' transaction. It returns True when the procedure completes. When a SqlException occurs, the
    ''' function keeps its default value of False.
    ''' </summary>
    Public Function GreyTrimPurchaseUpdate(ByVal lngPoNO As Long, ByVal [Type] As Integer) As Boolean
        Dim sqlCmd As SqlCommand
        Dim sqlPara As New SqlParameter
        Dim lngOrderId As Long
        DS = New DataSet
        Try
            sqlCmd = New SqlCommand
            sqlPara = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "KTrimGreyUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            sqlPara = sqlCmd.Parameters.Add("@PONO", Val(lngPoNO))
            ' The Type flag is passed through Val unchanged. KTrimGreyPurSave passes 0 before
            ' rewriting an order's rows and 1 after saving them.
            sqlPara = sqlCmd.Parameters.Add("@Type", Val([Type]))
            sqlCmd.ExecuteNonQuery()
            GreyTrimPurchaseUpdate = True
        Catch ex As SqlClient.SqlException
        End Try
    End Function

#End Region
#Region "Order Completion Report"
    ''' <summary>
    ''' Runs the bOrdercomplrpt procedure for one order id and returns every result set as an XML
    ''' document built by GetXMLDoc. It fills the shared DS field, which is reset to an empty
    ''' DataSet first. No transaction is attached to the command.
    ''' </summary>
    <WebMethod(Description:="Order Completion Report")> Public Function OCRPrint(ByVal lngOrderId As Long) As Xml.XmlDocument
        Dim sqlCmd As SqlCommand
        Dim sqlPara As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlPara = New SqlParameter
            SqlDataAdap = New SqlDataAdapter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "bOrdercomplrpt"
                .CommandType = CommandType.StoredProcedure

            End With
            sqlPara = sqlCmd.Parameters.Add("@Orderid", Val(lngOrderId))
            ' Fill runs on a connection that is already open, so the connection stays open until
            ' DisposeConnect. When the procedure returns several result sets, they become separate
            ' tables in DS.
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is closed right after the fill, before the XML conversion, because
            ' GetXMLDoc works only on the in-memory DataSet.
            DisposeConnect()
            OCRPrint = New Xml.XmlDocument
            OCRPrint = GetXMLDoc(DS)
            Return OCRPrint

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function
#End Region

#Region "BuyerOrder Amendment"
    ''' <summary>
    ''' Returns the result of the SH_BuyerOrdAmend procedure as an XML document, passing the whole
    ''' StrCond text as a single parameter. The local DS hides the shared field, so this method does
    ''' not disturb data held there. If anything in the Try fails, the function returns Nothing. The
    ''' connection is closed in every case.
    ''' </summary>
    <WebMethod(Description:="Buyer Order Amendment Report")> Public Function SH_BuyerOrdAmend(ByVal StrCond As String) As Xml.XmlDocument
        Dim sqlCmd As New SqlCommand
        Dim sqlPara As New SqlParameter
        Dim DS As New DataSet
        sqlCmd = New SqlCommand
        sqlPara = New SqlParameter
        Try
            MakeConnect()
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "SH_BuyerOrdAmend"
                .CommandType = CommandType.StoredProcedure
                ' The command is attached to whatever the shared sqlTran field holds at the time
                ' of the call.
                .Transaction = sqlTran
            End With
            ' StrCond is trimmed before it is sent, so "  x  " arrives as "x" and a blank
            ' condition arrives as an empty string.
            sqlPara = sqlCmd.Parameters.Add("@StrCond", Trim(StrCond))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            SH_BuyerOrdAmend = New Xml.XmlDocument
            SH_BuyerOrdAmend = GetXMLDoc(DS)
            sqlCmd = Nothing
            sqlPara = Nothing
        Catch ex As Exception
        Finally
            DisposeConnect()
        End Try
    End Function

#End Region

End Class
