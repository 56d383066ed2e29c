Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.Math
Imports Microsoft.VisualBasic

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

#End Region

    '************************************
    ' Method for Save LcRequest
    '***********************************
    <WebMethod(Description:="LCRequest Save")> _
    Public Function LCRequestSave(ByVal xmlDoc As XmlDocument) As String
        ' Saves an LC request header and its detail rows in one transaction and returns the header
        ' id as text, or the exception message on failure. cnvtToDs turns the XML into tables;
        ' tblLCRequestHdr row 0 goes to LCRequestHeaderSave, whose @LCRequestID parameter yields
        ' the key, and each tblLCRequestDtl row then goes to LCRequestDetailSave under that key.
        Dim sqlcomm As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim intRecCnt As Integer
        Dim DS As DataSet
        Dim strMsg As String
        ' Local sqlTran and DS hide the class-level fields of the same names, keeping this
        ' transaction private to the call.
        Dim sqlTran As SqlTransaction
        Dim LcRequestIdNo As Integer
        Dim strLcref As String
        Dim lng As Long
        Dim intLcRequestId As Integer
        Dim sqlParamBag As New SqlParameter
        DS = New DataSet

        ' The DataSet created just above is replaced by the converted one.
        DS = cnvtToDs(xmlDoc)

        Try

            Call MakeConnect()
            ' The transaction begins before the table check, so an XML document without tables
            ' commits nothing and the method returns "0".
            sqlTran = SqlCon.BeginTransaction


            Dim dr As DataRow


            If DS.Tables.Count <> 0 Then
                sqlcomm = New SqlCommand
                sqlParam = New SqlParameter


                With sqlcomm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "LCRequestHeaderSave"
                    .Transaction = sqlTran
                End With

                ' Only the first header row is read; a missing header table throws and the outer
                ' Catch rolls back.
                dr = DS.Tables("tblLCRequestHdr").Rows(0)

                ' CStr then Trim sends each text column without leading or trailing spaces; CStr
                ' raises an exception on a DBNull value, which aborts the whole save.
                sqlParam = sqlcomm.Parameters.Add("@LCRequestDate", Trim(CStr(dr("LCRequestDate"))))

                sqlParam = sqlcomm.Parameters.Add("@CompanyId", Val(dr("CompanyId")))
                sqlParam = sqlcomm.Parameters.Add("@FactoryId", Val(dr("FactoryId")))
                sqlParam = sqlcomm.Parameters.Add("@LCExpiryDateNeeded", Trim(CStr(dr("LCExpiryDateNeeded"))))

                sqlParam = sqlcomm.Parameters.Add("@Currency", Trim(CStr(dr("Currency"))))
                ' Val reads leading numeric characters only: "1500.50" becomes 1500.5 and "abc"
                ' becomes 0.
                sqlParam = sqlcomm.Parameters.Add("@LCValue", Val(dr("LCValue")))
                sqlParam = sqlcomm.Parameters.Add("@ShipDate", Trim(CStr(dr("ShipDate"))))
                sqlParam = sqlcomm.Parameters.Add("@PresentationPeriod", Trim(CStr(dr("PresentationPeriod"))))

                sqlParam = sqlcomm.Parameters.Add("@BankId", Val(dr("BankId")))

                sqlParam = sqlcomm.Parameters.Add("@GoodsDesc", Trim(CStr(dr("GoodsDesc"))))
                sqlParam = sqlcomm.Parameters.Add("@AttnPerson ", Trim(CStr(dr("AttnPerson"))))
                sqlParam = sqlcomm.Parameters.Add("@Payment", Trim(CStr(dr("Payment"))))

                sqlParam = sqlcomm.Parameters.Add("@BuyerBankId", Val(dr("BuyerBankId")))

                sqlParam = sqlcomm.Parameters.Add("@Header", Trim(CStr(dr("Header"))))
                sqlParam = sqlcomm.Parameters.Add("@Footer", Trim(CStr(dr("Footer"))))
                sqlParam = sqlcomm.Parameters.Add("@Subject", Trim(CStr(dr("Subject"))))
                sqlParam = sqlcomm.Parameters.Add("@CreatedBy", Trim(CStr(dr("CreatedBy"))))
                sqlParam = sqlcomm.Parameters.Add("@CreatedDate", Trim(CStr(dr("CreatedDate"))))

                sqlParam = sqlcomm.Parameters.Add("@ModifiedBy ", Trim(CStr(dr("ModifiedBy"))))
                sqlParam = sqlcomm.Parameters.Add("@ModifiedDate", Trim(CStr(dr("ModifiedDate"))))
                sqlParam = sqlcomm.Parameters.Add("@BuyerId", Val(dr("BuyerId")))
                sqlParam = sqlcomm.Parameters.Add("@LCRequestRcd", Trim(CStr(dr("LCRequestRcd"))))

                sqlParam = sqlcomm.Parameters.Add("@StrCond", Trim(CStr(dr("StrCond"))))
                sqlParam = sqlcomm.Parameters.Add("@OpType", Trim(CStr(dr("OpType"))))
                ' Added last so sqlParam refers to it when the next two lines switch it to an
                ' InputOutput Int that the procedure can overwrite with the new id.
                sqlParam = sqlcomm.Parameters.Add("@LCRequestID", Val(dr("LCRequestID")))

                sqlParam.Direction = ParameterDirection.InputOutput
                sqlParam.SqlDbType = SqlDbType.Int
                sqlcomm.ExecuteNonQuery()

                ' For OpType New the id written back by the procedure is used; otherwise the id
                ' already in the row is kept. Example: New with a returned 104 gives 104; Edit
                ' with LCRequestID "98" gives 98.
                If Trim(dr("Optype")) = "New" Then
                    LcRequestIdNo = sqlParam.Value
                Else
                    LcRequestIdNo = Val(dr("LCRequestID"))
                End If
                dr = Nothing


                Try
                    ' For a Delete request only the header procedure is called, and no detail rows
                    ' are written.
                    If Trim(DS.Tables("tblLCRequestHdr").Rows(0).Item("Optype")) <> "Delete" Then
                        ' If tblLCRequestDtl is absent, DS.Tables returns Nothing and .Rows raises
                        ' NullReferenceException; the inner Catch swallows it, so the header is
                        ' still committed.
                        If DS.Tables("tblLCRequestDtl").Rows.Count <> 0 Then

                            Dim dtComp As DataTable
                            dtComp = DS.Tables("tblLCRequestDtl")

                            ' Each detail row gets its own command on the shared connection and
                            ' transaction, so a failure on any row rolls back the header too.
                            For intRecCnt = 0 To dtComp.Rows.Count - 1
                                sqlcomm = New SqlCommand
                                sqlParam = New SqlParameter
                                sqlcomm.Connection = SqlCon
                                sqlcomm.CommandText = "LCRequestDetailSave"
                                sqlcomm.CommandType = CommandType.StoredProcedure
                                sqlcomm.Transaction = sqlTran
                                ' Detail rows are linked to the key resolved above, not to an id
                                ' taken from the detail table.
                                sqlParam = sqlcomm.Parameters.Add("@LCRequestID", Val(LcRequestIdNo))
                                sqlParam = sqlcomm.Parameters.Add("@LCRequestDetailID", Val(dtComp.Rows(intRecCnt).Item("LCRequestDetailID")))
                                sqlParam = sqlcomm.Parameters.Add("@OrderId", Val(dtComp.Rows(intRecCnt).Item("OrderId")))
                                sqlParam = sqlcomm.Parameters.Add("@GoodsDescription", Trim(CStr(dtComp.Rows(intRecCnt).Item("GoodsDescription"))))

                                sqlParam = sqlcomm.Parameters.Add("@Dest", Trim(CStr(dtComp.Rows(intRecCnt).Item("Dest"))))
                                sqlParam = sqlcomm.Parameters.Add("@ModeofShipment", Trim(CStr(dtComp.Rows(intRecCnt).Item("ModeofShipment"))))
                                sqlParam = sqlcomm.Parameters.Add("@FOB", Val(dtComp.Rows(intRecCnt).Item("FOB")))
                                sqlParam = sqlcomm.Parameters.Add("@FactoryFOB", Val(dtComp.Rows(intRecCnt).Item("FactoryFOB")))
                                sqlParam = sqlcomm.Parameters.Add("@OrderQty", Val(dtComp.Rows(intRecCnt).Item("OrderQty")))

                                sqlParam = sqlcomm.Parameters.Add("@Amount", Val(dtComp.Rows(intRecCnt).Item("Amount")))
                                sqlParam = sqlcomm.Parameters.Add("@FactoryAmount", Val(dtComp.Rows(intRecCnt).Item("FactoryAmount")))
                                sqlParam = sqlcomm.Parameters.Add("@Slno", Val(dtComp.Rows(intRecCnt).Item("Slno")))
                                sqlcomm.ExecuteNonQuery()
                            Next
                            dtComp = Nothing

                        End If
                    End If
                Catch xmlEx As System.NullReferenceException
                End Try
            End If
            ' Reached after every write succeeds, or after the inner Catch swallows a
            ' NullReferenceException.
            sqlTran.Commit()
            ' Assigning to the function name sets the return value; the Finally block below does
            ' not alter it.
            LCRequestSave = CStr(LcRequestIdNo)
        Catch sqlEx As Exception
            ' The Nothing check covers failures in MakeConnect or BeginTransaction before sqlTran
            ' has been set.
            If Not sqlTran Is Nothing Then sqlTran.Rollback()
            LCRequestSave = sqlEx.Message
        Finally
            Call DisposeConnect()
            sqlTran = Nothing
            sqlcomm = Nothing
            sqlParam = Nothing
            DS = Nothing
        End Try
    End Function
    '*************************************
    'WebMethod for LCRequest Details To Get
    '*************************************
    <WebMethod(Description:=" LCRequest Details To Get")> _
   Public Function LCRequestRetrive(ByVal lngLcRequestNo As Long) As DataSet
        ' Loads one LC request by id from LCRequestRetrive into the class-level DS field and
        ' returns it; the connection is released on both paths, and errors are rethrown to the
        ' caller.
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim intRecCnt As Integer
        DS = New DataSet
        Call MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "LCRequestRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val converts the Long id, so 98 is sent as 98.0.
            sqlParam = sqlCmd.Parameters.Add("@LCREQUESTID", Val(lngLcRequestNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            Return DS
        Catch sqlex As Exception
            Call DisposeConnect()
            Throw
        End Try
    End Function

    '*************************************
    'WebMethod for Getting LCRequest Details
    '*************************************


    <WebMethod(Description:=" LCRequest Details To Get")> _
    Public Function Logistics_LCRequestRetrive(ByVal lngLcRequestNo As Long, ByVal StrCond As String) As DataSet
        ' Calls the same LCRequestRetrive procedure as LCRequestRetrive but also passes a trimmed
        ' @StrCOnd value alongside the id, with the same connection handling and rethrow.
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim intRecCnt As Integer
        DS = New DataSet
        Call MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "LCRequestRetrive"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@LCREQUESTID", Val(lngLcRequestNo))
            sqlParam = sqlCmd.Parameters.Add("@StrCOnd", Trim(StrCond))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            Return DS
        Catch sqlex As Exception
            Call DisposeConnect()
            Throw
        End Try
    End Function

    '*************************************
    'WebMethod for LCRequest Details To Get
    '*************************************
    <WebMethod(Description:=" LCRequest Details To Get")> _
   Public Function LCRequestPrint(ByVal lngLcRequestNo As Long) As DataSet
        ' Fetches the print data for one LC request from LCRequestPrint, releasing the connection
        ' on both paths and rethrowing errors as LCRequestRetrive does.
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim intRecCnt As Integer
        DS = New DataSet
        Call MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "LCRequestPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@LCREQUESTID", Val(lngLcRequestNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            Return DS
        Catch sqlex As Exception
            Call DisposeConnect()
            Throw
        End Try
    End Function

    '*************************************
    'WebMethod for LCRequest Details To Get
    '*************************************

    <WebMethod(Description:=" LCRequest Order Details To Get")> _
    Public Function LCRequestOrderPrint(ByVal lngLcRequestNo As Long) As DataSet
        ' Fetches the order lines of one LC request for printing from LCRequestOrderPrint, with
        ' the id sent through Val as a Double.
        Dim sqlCmd As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim intRecCnt As Integer

        DS = New DataSet
        Call MakeConnect()
        Try
            sqlCmd = New SqlCommand
            sqlParam = New SqlParameter
            With sqlCmd
                .Connection = SqlCon
                .CommandText = "LCRequestOrderPrint"
                .CommandType = CommandType.StoredProcedure
            End With
            sqlParam = sqlCmd.Parameters.Add("@LcRequestId", Val(lngLcRequestNo))
            SqlDataAdap = New SqlDataAdapter(sqlCmd)
            SqlDataAdap.Fill(DS)
            Call DisposeConnect()
            Return DS
        Catch sqlex As Exception
            Call DisposeConnect()
            Throw
        End Try
    End Function
    '************************************
    ' Method for Save LC Transfer 
    '***********************************
    <WebMethod(Description:="LC Transfer SAVE")> _
    Public Function BLCTransferSave(ByVal xmlDoc As XmlDocument) As String
        ' Saves every row of tblLog_LCTransferDtl through BLCTransferSave in one transaction;
        ' there is no header row here and no id is read back.
        Dim sqlcomm As SqlCommand
        Dim sqlParam As New SqlParameter
        Dim lng As Long
        Dim DS As New DataSet
        ' RetDataSet, not cnvtToDs, builds the tables for this method.
        DS = RetDataSet(xmlDoc)
        Try
            Call MakeConnect()
            ' This transaction is stored in the class-level sqlTran field rather than in a local.
            sqlTran = SqlCon.BeginTransaction
            ' An absent tblLog_LCTransferDtl makes DS.Tables return Nothing and .Rows raise
            ' NullReferenceException; only SqlException is caught below, so that exception leaves
            ' the method after Finally runs.
            If DS.Tables("tblLog_LCTransferDtl").Rows.Count <> 0 Then
                Dim dtComp As DataTable
                dtComp = DS.Tables("tblLog_LCTransferDtl")
                ' lng is a Long; Rows(lng) accepts it through implicit narrowing under Option
                ' Strict Off.
                For lng = 0 To dtComp.Rows.Count - 1
                    sqlcomm = New SqlCommand
                    sqlParam = New SqlParameter

                    sqlcomm.Connection = SqlCon
                    sqlcomm.CommandText = "BLCTransferSave"
                    sqlcomm.CommandType = CommandType.StoredProcedure
                    sqlcomm.Transaction = sqlTran
                    sqlParam = sqlcomm.Parameters.Add("@LCTransferDate", Trim(CStr(dtComp.Rows(lng).Item("LCTransferDate"))))
                    ' CompanyId is sent as trimmed text, while BuyerId, LCTransferID, LCMasterId
                    ' and FactoryId go through Val as numbers.
                    sqlParam = sqlcomm.Parameters.Add("@CompanyId", Trim(CStr(dtComp.Rows(lng).Item("CompanyId"))))
                    sqlParam = sqlcomm.Parameters.Add("@BuyerId", Val(dtComp.Rows(lng).Item("BuyerId")))
                    sqlParam = sqlcomm.Parameters.Add("@LCTransferID", Val(dtComp.Rows(lng).Item("LCTransferID")))
                    sqlParam = sqlcomm.Parameters.Add("@ILCNo", Trim(CStr(dtComp.Rows(lng).Item("ILCNo"))))
                    sqlParam = sqlcomm.Parameters.Add("@CreatedBy", Trim(CStr(dtComp.Rows(lng).Item("CreatedBy"))))
                    sqlParam = sqlcomm.Parameters.Add("@CreatedDate", Trim(CStr(dtComp.Rows(lng).Item("CreatedDate"))))
                    sqlParam = sqlcomm.Parameters.Add("@ModifiedBy", Trim(CStr(dtComp.Rows(lng).Item("ModifiedBy"))))
                    sqlParam = sqlcomm.Parameters.Add("@ModifiedDate", Trim(CStr(dtComp.Rows(lng).Item("ModifiedDate"))))
                    sqlParam = sqlcomm.Parameters.Add("@LCMasterId", Val(dtComp.Rows(lng).Item("LCMasterId")))
                    sqlParam = sqlcomm.Parameters.Add("@FactoryId", Val(dtComp.Rows(lng).Item("FactoryId")))
                    sqlParam = sqlcomm.Parameters.Add("@LCTransferValue", Val(dtComp.Rows(lng).Item("LCTransferValue")))
                    sqlParam = sqlcomm.Parameters.Add("@OpType", Trim(CStr(dtComp.Rows(lng).Item("OpType"))))
                    ' Every row runs in the shared transaction, so one failing row undoes all rows
                    ' written before it.
                    sqlcomm.ExecuteNonQuery()
                Next
                dtComp = Nothing
            End If
            ' No value is assigned to the function on success, so the caller receives Nothing; a
            ' SqlException returns its message instead.
            sqlTran.Commit()
        Catch sqlEx As SqlException
            sqlTran.Rollback()
            BLCTransferSave = sqlEx.Message
        Finally
            sqlParam = Nothing
            sqlTran = Nothing
            sqlParam = Nothing
            ' The connection is released on every path, including after an uncaught exception.
            Call DisposeConnect()
        End Try
    End Function

End Class
